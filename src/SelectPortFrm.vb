''' <summary>
''' Lets the user change the port stored in MainFrm.PortNumber. OK refuses the change while
''' MainFrm.clients has any rows and rejects text that is not a whole port number; in both cases it
''' resets DialogResult to None so the modal dialog stays open.
''' </summary>
Friend Class SelectPortFrm
	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.Hide()
	End Sub

	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
		' A port change is blocked whenever at least one client row exists.
		If MainFrm.clients.Rows.Count <> 0 Then
			MsgBox("Port cannot be updated while a client is connected. Disconnect all clients before changing the port.", MsgBoxStyle.Critical, "BRIRIREX Instrument Server")
			Me.DialogResult = Windows.Forms.DialogResult.None
			Return
		End If
		Try
			' CUShort throws InvalidCastException for non-numeric text such as "abc" and
			' OverflowException outside 0–65535, such as "70000" or "-1"; both handlers below
			' leave the port unchanged.
			MainFrm.PortNumber = CUShort(tbPortNumber.Text)
			Me.Hide()
		Catch ex As InvalidCastException
			MsgBox("Please enter a valid port number (0-65535).", MsgBoxStyle.Exclamation, "BRIRIREX Instrument Server")
			Me.DialogResult = Windows.Forms.DialogResult.None
		Catch ex As OverflowException
			MsgBox("Please enter a valid port number (0-65535).", MsgBoxStyle.Exclamation, "BRIRIREX Instrument Server")
			Me.DialogResult = Windows.Forms.DialogResult.None
		End Try
	End Sub

	Private Sub SelectPortFrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.Icon = My.Resources.NetworkedQ
		' The box starts with the current port, so pressing OK without editing writes back the
		' same value.
		tbPortNumber.Text = (MainFrm.PortNumber).ToString
		Label2.Text = "Normally the default port number (" & (MainFrm.PortNumber).ToString & ") will work. If you experience a port conflict, change the port number below. You also need to change the port number used by the client to match." & vbCrLf & vbCrLf & "When you press ""OK"" the server will close, then reopen using the new port number."
	End Sub
End Class
