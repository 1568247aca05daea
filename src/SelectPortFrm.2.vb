Imports System.ServiceModel

Friend Class SelectPortFrm
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The form is hidden rather than closed, so the same instance can be shown again.
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The dialog refuses to change while any client is listed. Setting DialogResult to None
        ' keeps it open, because the designer gives btnOK DialogResult.OK.
        If MainFrm.clients.Rows.Count <> 0 Then
            MsgBox("Port cannot be updated while a client is connected. Disconnect all clients before changing the port.", MsgBoxStyle.Critical, "QD Instrument Server")
            Me.DialogResult = DialogResult.None
            Exit Sub
        Else

            Try
                ' CUShort accepts only 0 to 65535. Non-numeric text throws InvalidCastException,
                ' and out-of-range values throw OverflowException.
                MainFrm.PortNumber = CUShort(tbPortNumber.Text)
                Me.Hide()

            Catch iex As InvalidCastException
                MsgBox("Please enter a valid port number (0-65535).", MsgBoxStyle.Exclamation, "QD Instrument Server")
            Catch oex As OverflowException
                MsgBox("Please enter a valid port number (0-65535).", MsgBoxStyle.Exclamation, "QD Instrument Server")
            End Try

        End If
    End Sub

    Private Sub SelectPortFrm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.NetworkedQ
        tbPortNumber.Text = MainFrm.PortNumber
        Label2.Text = "Normally the default port number (" & MainFrm.PortNumber & ") will work. If you experience a port conflict, change the port number below. You also need to change the port number used by the client to match." & vbNewLine & vbNewLine & _
        "When you press ""OK"" the server will close, then reopen using the new port number."
    End Sub
End Class
