Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests drive the main window's menus and dialogs and check the listening port with raw TCP
''' connects. They share one window through the class fixture.
''' </summary>
Public Class WindowTests
    Implements IClassFixture(Of WindowFixture)

    Private ReadOnly Ui As WindowFixture

    Public Sub New(ByVal fixture As WindowFixture)
        Ui = fixture
    End Sub

    ''' <summary>
    ''' Returns True if a TCP connection to localhost is accepted and False when connecting raises
    ''' SocketException. A successful connection is closed at once by Using.
    ''' </summary>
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
    Friend Shared Function ChoosePort(ByVal Ui As WindowFixture, ByVal text As String, ByVal ok As Boolean) As IAsyncResult
        ' The menu click opens a modal dialog, which would block a synchronous Invoke. It is
        ' started with Start, and the caller later passes the returned handle to Finish.
        Dim menu As IAsyncResult = Ui.Start(Sub() Ui.Form.SelectPortToolStripMenuItem.PerformClick())
        Ui.WaitUntil(Function() WindowFixture.Forms.SelectPortFrm.Visible, "Select Port dialog")
        ' The dialog must open showing the current port before the text is replaced.
        Assert.Equal(CStr(Ui.Form.PortNumber), Ui.OnUi(Function() WindowFixture.Forms.SelectPortFrm.tbPortNumber.Text))
        Ui.OnUi(Sub() WindowFixture.Forms.SelectPortFrm.tbPortNumber.Text = text)
        Dim button As Button = Ui.OnUi(Function() If(ok, WindowFixture.Forms.SelectPortFrm.btnOK, WindowFixture.Forms.SelectPortFrm.btnCancel))
        ' OK may open a message box for bad text, so this click is also started without waiting.
        ' The caller dismisses any message box before calling Finish.
        Ui.Start(Sub() button.PerformClick())
        Return menu
    End Function

    <Fact>
    Public Sub StartOpensTheWindowAndListensOnTheDefaultPort()
        Assert.Equal("Not connected. Waiting for client.", Ui.OnUi(Function() Ui.Form.MultiVuDescription))
        Assert.NotNull(Ui.OnUi(Function() Ui.Form.Icon))
        Assert.Equal(0, Ui.OnUi(Function() Ui.Form.dgvClients.Rows.Count))
        Assert.True(Listening(11000))
    End Sub

    <Fact>
    Public Sub SelectPortRefusesBadTextKeepsThePortOnCancelAndReopensTheServerOnANewPort()
        ' With the default port, newPort is 11007 and the occupied port below is 11003.
        Dim oldPort As Integer = Ui.Form.PortNumber
        Dim newPort As Integer = oldPort + 7

        ' "abc" is not a number and "70000" is above 65535. Both must bring up the same message
        ' and leave the port unchanged.
        For Each bad As String In {"abc", "70000"}
            Dim menu As IAsyncResult = ChoosePort(Ui, bad, True)
            Assert.Equal("BRIRIREX Instrument Server: Please enter a valid port number (0-65535).", Ui.DismissMessageBox())
            Ui.Finish(menu)
            Assert.Equal(oldPort, CInt(Ui.Form.PortNumber))
        Next
        Ui.Finish(ChoosePort(Ui, CStr(newPort), False))
        Assert.Equal(oldPort, CInt(Ui.Form.PortNumber))
        Assert.True(Listening(oldPort), "old port before the change")

        ' Holding oldPort + 3 with a listener on all addresses makes the server's reopen fail. The
        ' failure is expected to appear in the description with that port number.
        Dim taken As New TcpListener(Net.IPAddress.Any, oldPort + 3)
        taken.Start()
        Ui.Finish(ChoosePort(Ui, CStr(oldPort + 3), True))
        Assert.StartsWith("Server could not listen on port " & (oldPort + 3) & ":", Ui.OnUi(Function() Ui.Form.MultiVuDescription))
        taken.Stop()

        ' A successful change must open the new port and release the old one.
        Ui.Finish(ChoosePort(Ui, CStr(newPort), True))
        Assert.Equal(newPort, CInt(Ui.Form.PortNumber))
        Assert.True(Listening(newPort), "new port")
        Assert.False(Listening(oldPort), "old port")
    End Sub

    <Fact>
    Public Sub AboutShowsTheAssemblyAndItsDetails()
        ' The About box is modal, so it is opened with Start and then found among the open forms
        ' once it is visible.
        Dim menu As IAsyncResult = Ui.Start(Sub() Ui.Form.AboutToolStripMenuItem.PerformClick())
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
        Ui.Finish(menu)
        Assert.False(Ui.OnUi(Function() about.Visible))
    End Sub

End Class

''' <summary>
''' Exit ends the UI thread's message loop, so this test builds its own WindowFixture instead of
''' sharing the class fixture, which other tests still need.
''' </summary>
Public Class ExitTests

    <Fact>
    Public Sub ExitShowsTheClosingFormClosesTheHostAndEndsTheWindowLoop()
        Dim Ui As New WindowFixture
        Dim closingShown As Boolean = False
        ' The handler is attached on the UI thread before Exit, so the closing form's Shown event
        ' is recorded when Exit shows it.
        Ui.OnUi(Sub() AddHandler WindowFixture.Forms.ClosingServerFrm.Shown, Sub() closingShown = True)
        Assert.True(WindowTests.Listening(11000))

        ' The Exit click is started but never finished, because its loop ends. Ended joins the UI
        ' thread instead.
        Ui.Start(Sub() Ui.Form.ExitToolStripMenuItem.PerformClick())
        Assert.True(Ui.Ended(), "the window loop did not end")
        Assert.True(Ui.Form.IsDisposed)
        Assert.True(closingShown)
        ' Once the window has closed, the default port 11000 must no longer accept connections.
        Assert.False(WindowTests.Listening(11000))
    End Sub

End Class
