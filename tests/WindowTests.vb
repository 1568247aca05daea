Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WindowTests
    Implements IClassFixture(Of WindowFixture)

    Private ReadOnly Ui As WindowFixture

    Public Sub New(ByVal fixture As WindowFixture)
        Ui = fixture
    End Sub

    Friend Shared Function Listening(ByVal port As Integer) As Boolean
        Try
            Using client As New TcpClient("localhost", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Options > Select Port... with the given text, answered by OK or Cancel.</summary>
    Friend Shared Sub ChoosePort(ByVal Ui As WindowFixture, ByVal text As String, ByVal ok As Boolean)
        Ui.Start(Sub() Ui.Form.SelectPortToolStripMenuItem.PerformClick())
        Ui.WaitUntil(Function() WindowFixture.Forms.SelectPortFrm.Visible, "Select Port dialog")
        Assert.Equal(CStr(Ui.Form.PortNumber), Ui.OnUi(Function() WindowFixture.Forms.SelectPortFrm.tbPortNumber.Text))
        Ui.OnUi(Sub() WindowFixture.Forms.SelectPortFrm.tbPortNumber.Text = text)
        Dim button As Button = Ui.OnUi(Function() If(ok, WindowFixture.Forms.SelectPortFrm.btnOK, WindowFixture.Forms.SelectPortFrm.btnCancel))
        Ui.Start(Sub() button.PerformClick())
    End Sub

    Friend Shared Sub WaitForPortDialogClosed(ByVal Ui As WindowFixture)
        Ui.WaitUntil(Function() Not WindowFixture.Forms.SelectPortFrm.Visible, "Select Port dialog closed")
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowAndListensOnTheDefaultPort()
        Assert.Equal("Not connected. Waiting for client.", Ui.OnUi(Function() Ui.Form.MultiVuDescription))
        Assert.NotNull(Ui.OnUi(Function() Ui.Form.Icon))
        Assert.Equal(0, Ui.OnUi(Function() Ui.Form.dgvClients.Rows.Count))
        Assert.True(Listening(11000))
    End Sub

    <Fact>
    Public Sub SelectPortRefusesBadTextKeepsThePortOnCancelAndReopensTheServerOnANewPort()
        Dim oldPort As Integer = Ui.Form.PortNumber
        Dim newPort As Integer = oldPort + 7

        For Each bad As String In {"abc", "70000"}
            ChoosePort(Ui, bad, True)
            Assert.Equal("BRIRIREX Instrument Server: Please enter a valid port number (0-65535).", Ui.DismissMessageBox())
            WaitForPortDialogClosed(Ui)
            Assert.Equal(oldPort, CInt(Ui.Form.PortNumber))
        Next
        ChoosePort(Ui, CStr(newPort), False)
        WaitForPortDialogClosed(Ui)
        Assert.Equal(oldPort, CInt(Ui.Form.PortNumber))
        Assert.True(Listening(oldPort), "old port before the change")

        ChoosePort(Ui, CStr(newPort), True)
        WaitForPortDialogClosed(Ui)
        Assert.Equal(newPort, CInt(Ui.Form.PortNumber))
        Ui.WaitUntil(Function() Listening(newPort), "server on the new port")
        Assert.False(Listening(oldPort), "old port")
    End Sub

    <Fact>
    Public Sub AboutShowsTheAssemblyAndItsDetails()
        Ui.Start(Sub() Ui.Form.AboutToolStripMenuItem.PerformClick())
        Dim about As AboutBox = Nothing
        Ui.WaitUntil(Function()
                         about = Application.OpenForms.OfType(Of AboutBox)().FirstOrDefault()
                         Return about IsNot Nothing AndAlso about.Visible
                     End Function, "About box")
        Assert.Equal("About BRIRIREX Instrument Server", Ui.OnUi(Function() about.Text))
        Assert.Equal("Version 1.0.0.0", Ui.OnUi(Function() about.LabelVersion.Text))
        Assert.True(Ui.OnUi(Function() about.btnDetails.Visible))

        Ui.OnUi(Sub() about.btnDetails.PerformClick())
        Assert.Contains("PelroZo.QDInstrumentServer    1.0.0.0", Ui.OnUi(Function() about.TextBoxDescription.Text))
        Ui.OnUi(Sub() about.OKButton.PerformClick())
        Ui.WaitUntil(Function() Not about.Visible, "About box closed")
    End Sub

End Class

Public Class ExitTests

    <Fact>
    Public Sub ExitShowsTheClosingFormClosesTheHostAndEndsTheWindowLoop()
        Dim Ui As New WindowFixture
        Dim closingShown As Boolean = False
        Ui.OnUi(Sub() AddHandler WindowFixture.Forms.ClosingServerFrm.Shown, Sub() closingShown = True)
        Assert.True(WindowTests.Listening(11000))

        Ui.Start(Sub() Ui.Form.ExitToolStripMenuItem.PerformClick())
        Assert.True(Ui.Ended(), "the window loop did not end")
        Assert.True(Ui.Form.IsDisposed)
        Assert.True(closingShown)
        Assert.False(WindowTests.Listening(11000))
    End Sub

End Class
