Imports PelroZo.QDInstrumentServer.QDInstrumentBase

''' <summary>A client's side of the duplex contract.</summary>
Friend Class Callback
    Implements IRemoteQDInstrumentCallback

    ''' <summary>
    ''' The duplex channel factory needs a callback object for its InstanceContext; this operation
    ''' does nothing, and the tests never check that it is called.
    ''' </summary>
    Public Sub Dummy() Implements IRemoteQDInstrumentCallback.Dummy
    End Sub
End Class

''' <summary>
''' Each service operation through a WCF client of the running window's service, against the MultiVu stand-in.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of WindowFixture)

    ''' <summary>
    ''' xUnit creates one WindowFixture for this whole class, so every test here talks to the same
    ''' window and server. Rows, port and description carry over from one test to the next.
    ''' </summary>
    Private ReadOnly Ui As WindowFixture

    Public Sub New(ByVal fixture As WindowFixture)
        Ui = fixture
    End Sub

    ''' <summary>
    ''' Opens a client and sets its type. Now and then Mono's net.tcp listener leaves a new
    ''' connection unanswered, where Mono's client waits with no timeout, or closes it during the
    ''' handshake; such an open is given up after 10 s, or on that ProtocolException, and made again.
    ''' </summary>
    Private Function Connect(ByVal type As QDInstrumentType) As IRemoteQDInstrument
        For attempt As Integer = 1 To 3
            ' The address is built from the form's current PortNumber, so clients follow any port
            ' the window tests have moved the server to. Security is off, matching a listener that
            ' is expected to take plain net.tcp.
            Dim factory As New DuplexChannelFactory(Of IRemoteQDInstrument)(New InstanceContext(New Callback), New NetTcpBinding(SecurityMode.None),
                "net.tcp://localhost:" & Ui.Form.PortNumber & "/QDInstrumentServer/Service/QDInstrumentService")
            Dim client As IRemoteQDInstrument = factory.CreateChannel()
            ' BeginOpen is used instead of Open so that the wait below can be bounded by the 10 s
            ' WaitOne.
            Dim opening As IAsyncResult = CType(client, ICommunicationObject).BeginOpen(Nothing, Nothing)
            ' When WaitOne times out, control skips the Try and falls through to Abort, then tries
            ' again. After the third failure the loop ends and TimeoutException is thrown.
            If opening.AsyncWaitHandle.WaitOne(10000) Then
                Try
                    CType(client, ICommunicationObject).EndOpen(opening)
                    ' Only a ProtocolException on attempts 1 and 2 is swallowed. A
                    ' ProtocolException on attempt 3, or an assertion failure on a nonzero
                    ' SetMultiVuType result, propagates to the test.
                    Assert.Equal(0, client.SetMultiVuType(type))
                    Return client
                Catch ex As ProtocolException When attempt < 3
                End Try
            End If
            ' This is reached only after a timed-out or refused open. Aborting drops the half-open
            ' channel at once, with no closing handshake, before a new factory is built.
            Abort(client)
        Next
        Throw New TimeoutException("the service did not answer")
    End Function

    Private Shared Sub Abort(ByVal client As IRemoteQDInstrument)
        ' Every test ends its clients with Abort rather than Close, so no graceful WCF close
        ' exchange is awaited.
        CType(client, ICommunicationObject).Abort()
    End Sub

    <Fact>
    Public Sub ConnectCreatesEachTypeShowsItAndListsTheClient()
        ' Each enum value is tried in turn. rowsBefore is re-read every time round, so the check
        ' holds whether or not the previous aborted client's row is still listed.
        For Each type As QDInstrumentType In [Enum].GetValues(GetType(QDInstrumentType))
            Dim rowsBefore As Integer = Ui.OnUi(Function() Ui.Form.clients.Rows.Count)
            Dim client As IRemoteQDInstrument = Connect(type)
            ' The description is expected to be the enum name itself, e.g. "PPMS" after connecting
            ' as QDInstrumentType.PPMS.
            Assert.Equal(type.ToString, Ui.OnUi(Function() Ui.Form.MultiVuDescription))
            Assert.Equal(rowsBefore + 1, Ui.OnUi(Function() Ui.Form.dgvClients.Rows.Count))
            Abort(client)
        Next
    End Sub

    <Fact>
    Public Sub TemperatureIsSetAndReadBackWithSetpointsAndLimits()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.PPMS)
        Dim temperature, rate, minTemp, maxTemp, minRate, maxRate As Double
        Dim status, approach As Integer
        Assert.Equal(0, client.SetTemperature(150, 10, TemperatureApproach.NoOvershoot))
        Assert.Equal(0, client.GetTemperature(temperature, status))
        Assert.Equal(150.0, temperature)
        Assert.Equal(TemperatureStatus.Stable, CType(status, TemperatureStatus))
        Assert.Equal(0, client.GetTemperatureSetpoints(temperature, rate, approach))
        ' The Integer approach widens to Double inside the array literal, so the arrays compare
        ' element by element. The test expects NoOvershoot to be read back as 1.
        Assert.Equal({150.0, 10.0, 1.0}, {temperature, rate, approach})
        Assert.Equal(0, client.GetTempLimits(minTemp, maxTemp, minRate, maxRate))
        Assert.Equal({1.8, 400.0, 0.01, 20.0}, {minTemp, maxTemp, minRate, maxRate})
        Abort(client)
    End Sub

    <Fact>
    Public Sub FieldIsSetAndReadBackWithSetpointsAndLimits()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.PPMS)
        Dim field, rate, maxField, minRate, maxRate As Double
        Dim status, approach, mode As Integer
        Assert.Equal(0, client.SetField(5000, 50, FieldApproach.Oscillate, FieldMode.Driven))
        Assert.Equal(0, client.GetField(field, status))
        Assert.Equal(5000.0, field)
        Assert.Equal(FieldStatus.StableDriven, CType(status, FieldStatus))
        Assert.Equal(0, client.GetFieldSetpoints(field, rate, approach, mode))
        ' Oscillate and Driven come back as 2 and 1 in the widened array, after the set field and
        ' rate.
        Assert.Equal({5000.0, 50.0, 2.0, 1.0}, {field, rate, approach, mode})
        Assert.Equal(0, client.GetMagnetLimits(maxField, minRate, maxRate))
        Assert.Equal({90000.0, 1.0, 200.0}, {maxField, minRate, maxRate})
        Abort(client)
    End Sub

    <Fact>
    Public Sub VectorFieldIsKeptByOptiCoolAndRefusedByPPMS()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.OptiCool)
        Dim x, y, z, magnitude, theta, phi As Double
        Dim status As Integer
        Assert.Equal(0, client.SetFieldCartesian(300, 0, 400, 10, FieldApproach.Linear, FieldMode.Persistent))
        Assert.Equal(0, client.GetFieldCartesian(x, y, z, status))
        Assert.Equal({300.0, 0.0, 400.0}, {x, y, z})
        Assert.Equal(0, client.GetFieldSpherical(magnitude, theta, phi, status))
        ' For (300, 0, 400) the magnitude is sqrt(300² + 0² + 400²) = 500. The comparison is to 6
        ' decimal places because the value is computed in floating point.
        Assert.Equal(500.0, magnitude, 6)
        ' Theta is measured from z: acos(400 / 500) = acos(0.8).
        Assert.Equal(Math.Acos(0.8), theta, 6)
        ' Magnitude 100 with theta = phi = π/2 points along +y. x and z then come back as tiny
        ' nonzero values (about 1e-15), which is why only y is checked, and to 6 places.
        Assert.Equal(0, client.SetFieldSpherical(100, Math.PI / 2, Math.PI / 2, 10, FieldApproach.Linear, FieldMode.Persistent))
        Assert.Equal(0, client.GetFieldCartesian(x, y, z, status))
        Assert.Equal(100.0, y, 6)
        Abort(client)

        client = Connect(QDInstrumentType.PPMS)
        ' The same vector operations on a PPMS connection are expected to return 1 rather than 0.
        ' Both set and get are refused.
        Assert.Equal(1, client.SetFieldCartesian(300, 0, 400, 10, FieldApproach.Linear, FieldMode.Persistent))
        Assert.Equal(1, client.GetFieldSpherical(magnitude, theta, phi, status))
        Abort(client)
    End Sub

    <Fact>
    Public Sub ChamberCommandLeadsToItsState()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.DynaCool)
        Dim status As Integer
        Assert.Equal(0, client.SetChamber(ChamberCommand.PurgeAndSeal))
        Assert.Equal(0, client.GetChamber(status))
        Assert.Equal(ChamberStatus.PurgedAndSealed, CType(status, ChamberStatus))
        Abort(client)
    End Sub

    <Fact>
    Public Sub PositionIsKeptPerAxis()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.VersaLab)
        Dim position As Double
        Dim status As PositionStatus
        ' The axis is named by string. Setting one axis must leave another at its initial 0, which
        ' the Sample Rotator read checks.
        Assert.Equal(0, client.SetPosition("Horizontal Rotator", 45, 5, PositionMode.MoveToPosition))
        Assert.Equal(0, client.GetPosition("Horizontal Rotator", position, status))
        Assert.Equal(45.0, position)
        Assert.Equal(PositionStatus.AtTarget, status)
        Assert.Equal(0, client.GetPosition("Sample Rotator", position, status))
        Assert.Equal(0.0, position)
        Abort(client)
    End Sub

    <Fact>
    Public Sub CryostatIsKeptByOptiCoolAndRefusedByPPMS()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.OptiCool)
        Dim status As Integer
        ' OptiCool stores the cryostat value and returns it through GetCryostat. A PPMS connection
        ' answers 1 to both calls.
        Assert.Equal(0, client.SetCryostat(2))
        Assert.Equal(0, client.GetCryostat(status))
        Assert.Equal(2, status)
        Abort(client)

        client = Connect(QDInstrumentType.PPMS)
        Assert.Equal(1, client.SetCryostat(2))
        Assert.Equal(1, client.GetCryostat(status))
        Abort(client)
    End Sub

    <Fact>
    Public Sub WaitConditionIsReachedOnceEverythingSettled()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.SVSM)
        ' The return codes are not checked here, and 0 is passed as the approach and mode. The
        ' test needs only that all four subsystems have been commanded before the wait.
        client.SetTemperature(10, 5, 0)
        client.SetField(100, 10, 0, 0)
        client.SetPosition("Horizontal Rotator", 10, 1, PositionMode.MoveToPosition)
        client.SetChamber(ChamberCommand.HighVacuum)
        ' With all four flags set, the wait condition is expected to report True straight away
        ' once the settings above have been made.
        Assert.True(client.WaitConditionReached(True, True, True, True))
        Abort(client)
    End Sub

    <Fact>
    Public Sub PPMSItemReadsTheTemperatureChannel()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.PPMS)
        Dim result As String = Nothing
        client.SetTemperature(77, 10, 0)
        ' Item 1 is expected to return the temperature set just before, formatted with no
        ' decimals: 77 gives "77".
        Assert.Equal(0, client.GetPPMSItem(1, result, False))
        Assert.Equal("77", result)
        Abort(client)
    End Sub

    <Fact>
    Public Sub PPMSTerminalAnswersQueriesAndRefusesOtherCommands()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.PPMS)
        Dim reply As String = Nothing, errorReply As String = Nothing
        client.SetTemperature(200, 2, 0)
        Assert.Equal(0, client.SendPpmsCommand("TEMP?", reply, errorReply, 0, 0))
        ' A TEMP? query returns set temperature, rate and approach joined by commas: 200, 2, 0
        ' gives "200,2,0".
        Assert.Equal("200,2,0", reply)
        Assert.NotEqual(0, client.SendPpmsCommand("BOGUS", reply, errorReply, 0, 0))
        Assert.Equal("Unknown command: BOGUS", errorReply)
        Abort(client)
    End Sub

    <Fact>
    Public Sub ReadSDOAnswersFromTheCANSimulatorAndFaultsBeyondNode32()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.VersaLab)
        Assert.Equal(0, client.ReadSDO(5, &H2000, 1, TCanType.S32))
        Assert.Equal("", client.ReadSDO(5, &H2000, 2, TCanType.STR))
        ' Node 33 lies past the 32 nodes the service answers for, and the error must reach the
        ' client as a FaultException. ThrowsAny also accepts FaultException(Of T).
        Assert.ThrowsAny(Of FaultException)(Function() client.ReadSDO(33, &H2000, 1, TCanType.S32))
        Abort(client)
    End Sub

    <Fact>
    Public Sub ActivityDisplayFollowsTheCalls()
        Dim client As IRemoteQDInstrument = Connect(QDInstrumentType.PPMS)
        Dim temperature As Double, status As Integer
        client.SetTemperature(12.5, 3, 0)
        ' Doubles are shown with three decimals and the approach as a bare integer, e.g. 12.5
        ' becomes "12.500".
        Assert.Equal("SetTemperature(12.500, 3.000, 0)", Ui.OnUi(Function() Ui.Form.LastCommand))
        For i As Integer = 1 To 6
            client.GetTemperature(temperature, status)
        Next
        Assert.Equal("GetTemperature(...)", Ui.OnUi(Function() Ui.Form.LastCommand))
        ' The commands-per-second box is polled for up to 30 s instead of being read once. The six
        ' GetTemperature calls give it traffic to count.
        Ui.WaitUntil(Function() CDbl(Ui.Form.tbNumCmds.Text) > 0, "commands per second")
        Abort(client)
    End Sub

    <Fact>
    Public Sub DisconnectRemovesTheRowAndWithNoneLeftShowsNotConnected()
        Dim first As IRemoteQDInstrument = Connect(QDInstrumentType.DynaCool)
        Dim second As IRemoteQDInstrument = Connect(QDInstrumentType.DynaCool)
        ' Each row's "Session ID" cell holds the client's callback object. These are collected so
        ' that disconnects can be raised directly, without closing a channel. Rows left by earlier
        ' tests in this class are included too.
        Dim callbacks As List(Of IRemoteQDInstrumentCallback) = Ui.OnUi(Function() Ui.Form.clients.Rows.Cast(Of Data.DataRow)().Select(Function(r) CType(r("Session ID"), IRemoteQDInstrumentCallback)).ToList())

        ' While any client is listed, a port change is refused with a message box. The port stays
        ' at 11000 once the menu action has finished.
        Dim menu As IAsyncResult = WindowTests.ChoosePort(Ui, "11050", True)
        Assert.Contains("Port cannot be updated while a client is connected.", Ui.DismissMessageBox())
        Ui.Finish(menu)
        Assert.Equal(11000, CInt(Ui.Form.PortNumber))

        ' Only one row is removed, so callbacks.Count - 1 rows must remain. The description still
        ' shows the last chosen type, DynaCool.
        Ui.Form.HandleClientDisconnected(Nothing, New QDInstrumentService.ClientEventArgs("", callbacks(0)))
        Assert.Equal(callbacks.Count - 1, Ui.OnUi(Function() Ui.Form.clients.Rows.Count))
        Assert.Equal("DynaCool", Ui.OnUi(Function() Ui.Form.MultiVuDescription))
        For Each machine As IRemoteQDInstrumentCallback In callbacks.Skip(1)
            Ui.Form.HandleClientDisconnected(Nothing, New QDInstrumentService.ClientEventArgs("", machine))
        Next
        ' After every collected callback has been disconnected the grid is empty, and the
        ' description falls back to the waiting text.
        Assert.Equal(0, Ui.OnUi(Function() Ui.Form.dgvClients.Rows.Count))
        Assert.Equal("Not connected. Waiting for client.", Ui.OnUi(Function() Ui.Form.MultiVuDescription))
        Abort(first)
        Abort(second)
    End Sub

End Class
