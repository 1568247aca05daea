' Exposes one LocalQDInstrument as a WCF service. SetMultiVuType creates the concrete instrument,
' releasing any earlier one, and records the calling client's address and callback channel. Every
' other contract method follows one pattern: it increments readCounter, raises CommandReceived
' with a short text of the call, then forwards to the current Instrument and returns its result
' unchanged. A timer fires every readInterval seconds, reports calls per second through
' CommandCountReady and resets the counter. Because the service is single-instance, all clients
' share one Instrument, counter and timer, and SetMultiVuType must run before any forwarding
' method.
Imports PelroZo.QDInstrumentServer.QDInstrumentBase
Imports System.ServiceModel
Imports PelroZo.QDInstrumentServer.LocalQDInstrumentClasses
Imports System.ServiceModel.Channels

''' <summary>
''' Wraps the QDInstrument class as a WCF service
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)> _
Friend Class QDInstrumentService : Implements IRemoteQDInstrument

    ''' <summary>
    ''' Stays Nothing until SetMultiVuType assigns it; the forwarding methods and ReleaseMultiVu use
    ''' it without a check.
    ''' </summary>
    Private Instrument As LocalQDInstrument
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on commandCountTimer_Tick binds to its Tick event.
    ''' </summary>
    Private WithEvents commandCountTimer As New Timer
    ''' <summary>
    ''' Holds the number of forwarded calls since the last tick. It is cleared on each tick, so it
    ''' never holds more than one interval's calls.
    ''' </summary>
    Private readCounter As UInt32 = 0

    ''' <summary>
    ''' Specifies the number of seconds read/writes are counted
    ''' before they are reported
    ''' </summary>
    Const readInterval As Integer = 2

    ''' <summary>
    ''' CommandReceived carries a readable form of each call. MultiVuConnected carries the
    ''' instrument name that SetMultiVuType chose. CommandCountReady carries the calls-per-second
    ''' rate from the timer.
    ''' </summary>
    Friend Event CommandReceived(ByVal e As Object, ByVal args As MessageEventArgs)
    Friend Event MultiVuConnected(ByVal e As Object, ByVal args As MessageEventArgs)
    Friend Event CommandCountReady(ByVal e As Object, ByVal args As MessageEventArgs)

    ''' <summary>
    ''' Carries a single display string for the service's message events.
    ''' </summary>
    Friend Class MessageEventArgs
        Inherits EventArgs
        Public MessageString As String
        Public Sub New(ByVal inMessage As String)
            MessageString = inMessage
        End Sub
    End Class

    ''' <summary>
    ''' Identifies a client in connect and disconnect events, stamped with the time the args object
    ''' was built.
    ''' </summary>
    Friend Class ClientEventArgs
        Inherits EventArgs

        Public ipAddress As String

        Public machine As IRemoteQDInstrumentCallback
        Public eventTime As String

        ''' <summary>
        ''' inMachine is stored as given. On disconnect the address is passed as an empty string,
        ''' because the closing channel does not supply it.
        ''' </summary>
        Public Sub New(ByVal inIPAddress As String, ByRef inMachine As IRemoteQDInstrumentCallback)
            ipAddress = inIPAddress
            machine = inMachine
            Dim currentTime As DateTime = DateTime.Now
            ' Joins the current culture's short date pattern and long time pattern with a space.
            eventTime = currentTime.ToString("d") & " " & currentTime.ToString("T")
        End Sub

    End Class

    Friend Event ClientConnected(ByVal e As Object, ByVal args As ClientEventArgs)
    Friend Event ClientDisonnected(ByVal e As Object, ByVal args As ClientEventArgs)

    Public Sub New()

        ' 2 seconds times 1000 gives a 2000 ms tick, so each CommandCountReady covers two seconds
        ' of calls.
        commandCountTimer.Interval = readInterval * 1000 'ms
        commandCountTimer.Enabled = True

    End Sub


    ''' <summary>
    ''' Runs when a client's channel faults; it has the same effect as ClientClosed. The sender is
    ''' the channel that SetMultiVuType subscribed to, cast to the callback type.
    ''' </summary>
    Private Sub ClientFaulted(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim Client As IRemoteQDInstrumentCallback = sender
        RaiseEvent ClientDisonnected(Me, New ClientEventArgs("", Client))

    End Sub

    Private Sub ClientClosed(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim Client As IRemoteQDInstrumentCallback = sender
        RaiseEvent ClientDisonnected(Me, New ClientEventArgs("", Client))

    End Sub

    ''' <summary>
    ''' Always returns 0. Replaces the shared instrument for every client, not only the caller,
    ''' because the service instance is single.
    ''' </summary>
    Public Function SetMultiVuType(ByVal InstrumentType As QDInstrumentType) As Integer Implements IRemoteQDInstrument.SetMultiVuType

        ' Releases the previous instrument first, so at most one instrument is held at a time.
        If Instrument IsNot Nothing Then Instrument.Release()

        Select Case InstrumentType
            Case QDInstrumentType.PPMS
                Instrument = New PPMS
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("PPMS"))
            Case QDInstrumentType.VersaLab
                Instrument = New VersaLab
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("VersaLab"))
            Case QDInstrumentType.DynaCool
                Instrument = New DynaCool
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("DynaCool"))
            Case QDInstrumentType.SVSM
                Instrument = New SVSM
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("SVSM"))
            Case QDInstrumentType.OptiCool
                Instrument = New OptiCool
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("OptiCool"))
            Case QDInstrumentType.MPMS
                Instrument = New MPMS
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("MPMS"))
            ' An unrecognised type value falls back to PPMS and reports "PPMS", so the method
            ' never leaves Instrument unset.
            Case Else
                Instrument = New PPMS
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("PPMS"))
        End Select

        ' OperationContext.Current is only available while a WCF operation is being handled, so
        ' this method must only be reached through the service.
        Dim opContext As OperationContext = OperationContext.Current
        Dim properties As MessageProperties = opContext.IncomingMessageProperties
        ' When the message carries no remote endpoint property the lookup yields Nothing, and the
        ' reported address becomes an empty string.
        Dim endpoint As RemoteEndpointMessageProperty = properties(RemoteEndpointMessageProperty.Name)
        Dim currentClient As IRemoteQDInstrumentCallback = opContext.GetCallbackChannel(Of IRemoteQDInstrumentCallback)()
        ' Each call adds another pair of Closed/Faulted handlers. A client that calls this twice
        ' on one channel therefore raises ClientDisonnected twice when that channel closes.
        AddHandler opContext.Channel.Closed, AddressOf ClientClosed
        AddHandler opContext.Channel.Faulted, AddressOf ClientFaulted
        RaiseEvent ClientConnected(Me, New ClientEventArgs(If(endpoint Is Nothing, "", endpoint.Address), currentClient))

        Return 0

    End Function

    ''' <summary>
    ''' The set methods log their arguments to two decimals; for example, SetField(5000, 10, 0, 1)
    ''' is logged as "SetField(5000.00, 10.00, 0, 1)". The integer return code comes straight from
    ''' the instrument.
    ''' </summary>
    Public Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteQDInstrument.SetField
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetField(" & Format(Field, "0.00") & ", " & Format(Rate, "0.00") & ", " & Approach & ", " & Mode & ")"))
        Return Instrument.SetField(Field, Rate, Approach, Mode)
    End Function

    Public Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteQDInstrument.SetFieldCartesian
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetFieldCartesian(" & Format(fieldX, "0.00") & ", " & Format(fieldY, "0.00") & ", " & Format(fieldZ, "0.00") & ", " & Format(Rate, "0.00") & ", " & Approach & ", " & Mode & ")"))
        Return Instrument.SetFieldCartesian(fieldX, fieldY, fieldZ, Rate, Approach, Mode)
    End Function

    Public Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteQDInstrument.SetFieldSpherical
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetFieldSpherical(" & Format(fieldMag, "0.00") & ", " & Format(theta, "0.00") & ", " & Format(phi, "0.00") & ", " & Format(Rate, "0.00") & ", " & Approach & ", " & Mode & ")"))
        Return Instrument.SetFieldSpherical(fieldMag, theta, phi, Rate, Approach, Mode)
    End Function

    ''' <summary>
    ''' The get methods log "(...)" because the ByRef outputs are only filled in by the instrument
    ''' call that follows.
    ''' </summary>
    Public Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetField
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetField(...)"))
        Return Instrument.GetField(Field, Status)
    End Function

    Public Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetFieldCartesian
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetFieldCartesian(...)"))
        Return Instrument.GetFieldCartesian(fieldX, fieldY, fieldZ, Status)
    End Function

    Public Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetFieldSpherical
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetFieldSpherical(...)"))
        Return Instrument.GetFieldSpherical(fieldMag, theta, phi, Status)
    End Function

    ''' <summary>
    ''' Temperature values are logged to three decimals, so 1.8 with rate 2 and approach 0 appears
    ''' as "SetTemperature(1.800, 2.000, 0)".
    ''' </summary>
    Public Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer Implements IRemoteQDInstrument.SetTemperature
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetTemperature(" & Format(Temperature, "0.000") & ", " & Format(Rate, "0.000") & ", " & Approach & ")"))
        Return Instrument.SetTemperature(Temperature, Rate, Approach)
    End Function

    Public Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetTemperature
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetTemperature(...)"))
        Return Instrument.GetTemperature(Temperature, Status)
    End Function

    Public Function SetChamber(ByVal Code As Integer) As Integer Implements IRemoteQDInstrument.SetChamber
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetChamber(" & Code & ")"))
        Return Instrument.SetChamber(Code)
    End Function

    Public Function GetChamber(ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetChamber
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetChamber(...)"))
        Return Instrument.GetChamber(Status)
    End Function

    ''' <summary>
    ''' Only "(...)" is logged, so the axis and target position do not appear in CommandReceived.
    ''' </summary>
    Public Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer Implements IRemoteQDInstrument.SetPosition
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetPosition(...)"))
        Return Instrument.SetPosition(Axis, Position, Speed, Mode)
    End Function

    Public Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer Implements IRemoteQDInstrument.GetPosition
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetPosition(...)"))
        Return Instrument.GetPosition(Axis, Position, Status)
    End Function

    Public Function SetCryostat(ByVal Code As Integer) As Integer Implements IRemoteQDInstrument.SetCryostat
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetCryostat(...)"))
        Return Instrument.SetCryostat(Code)
    End Function

    Public Function GetCryostat(ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetCryostat
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetCryostat(...)"))
        Return Instrument.GetCryostat(Status)
    End Function

    Public Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer Implements IRemoteQDInstrument.GetTemperatureSetpoints
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetTemperatureSetpoints(...)"))
        Return Instrument.GetTemperatureSetpoints(Temperature, Rate, Approach)
    End Function

    Public Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer Implements IRemoteQDInstrument.GetFieldSetpoints
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetFieldSetpoints..."))
        Return Instrument.GetFieldSetpoints(Field, Rate, Approach, Mode)
    End Function


    Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteQDInstrument.GetTempLimits
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetTempLimits..."))
        Return Instrument.GetTempLimits(MinTemp, MaxTemp, MinRate, MaxRate)
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer Implements IRemoteQDInstrument.GetMagnetLimits
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetMagnetLimits..."))
        Return Instrument.GetMagnetLimits(MaxField, MinRate, MaxRate)

    End Function

    ''' <summary>
    ''' Each Boolean is converted to its string form for the log, giving for example
    ''' "WaitConditionReached(True, False, False, False)". The Boolean result comes from the
    ''' instrument unchanged.
    ''' </summary>
    Public Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean Implements IRemoteQDInstrument.WaitConditionReached
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("WaitConditionReached(" & String.Join(", ", New String() {WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber}) & ")"))
        Return Instrument.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
    End Function

    ''' <summary>
    ''' Result is a ByRef string filled by the instrument.
    ''' </summary>
    Public Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer Implements IRemoteQDInstrument.GetPPMSItem
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetPPMSItem(...)"))
        Return Instrument.GetPPMSItem(Channel, Result, Fast)
    End Function

    ''' <summary>
    ''' The / operator gives a Double, which is converted to the message string. For example, 5
    ''' calls in a 2-second interval report "2.5".
    ''' </summary>
    Private Sub commandCountTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles commandCountTimer.Tick
        RaiseEvent CommandCountReady(Me, New MessageEventArgs(readCounter / readInterval))
        ' Clearing the counter here starts the next interval's count from zero.
        readCounter = 0
    End Sub

    ''' <summary>
    ''' The command text and the device number are passed through unchanged. Reply and error text
    ''' come back through the ByRef strings.
    ''' </summary>
    Public Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer Implements IRemoteQDInstrument.SendPpmsCommand
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SendPpmsCommand(...)"))
        Return Instrument.SendPPMSCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
    End Function

    ''' <summary>
    ''' Has no Implements clause, so clients cannot call it through the contract. It releases the
    ''' instrument but keeps the reference, so later forwarded calls still go to the released
    ''' object.
    ''' </summary>
    Public Sub ReleaseMultiVu()
        Instrument.Release()
    End Sub

    ''' <summary>
    ''' Returns the value as Object, so its runtime type depends on valType and on the instrument.
    ''' Index and subindex are logged in hex; for example, 4120 and 1 appear as "0x1018" and "0x1".
    ''' </summary>
    Public Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object Implements IRemoteQDInstrument.ReadSDO
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("ReadSDO(" & nodeID & ", 0x" & sdIndex.ToString("X4") & ", 0x" & sdSubIndex.ToString("X") & ", " & valType.ToString & ")"))

        Try
            Return Instrument.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)

        Catch ex As CANException
            ' Wraps a CANException in a typed FaultException so a WCF client receives a CANFault
            ' with the same message. Other exceptions are not caught here.
            Throw New FaultException(Of CANFault)(New CANFault(ex.Message), ex.Message)

        End Try

    End Function

End Class
