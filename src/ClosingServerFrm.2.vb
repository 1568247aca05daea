Friend Class ClosingServerFrm

    Private Sub ClosingServerFrm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.NetworkedQ
    End Sub
End Class
