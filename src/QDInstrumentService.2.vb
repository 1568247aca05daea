Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Microsoft.VisualBasic.Strings

' Service class which implements the service contract.
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)> _
Class QDInstrumentService
    Implements IRemoteQDInstrument
    ''' <summary>
    ''' With InstanceContextMode.Single, one service object serves every client. This field and
    ''' readCounter are therefore shared, so a SetMultiVuType call from any client replaces the
    ''' instrument for all of them.
    ''' </summary>
    Private Instrument As LocalQDInstrumentClasses.LocalQDInstrument

#Region "MultiVu Services"

    ''' <summary>
    ''' Because the timer raises Tick, it is the Windows Forms timer. It fires only through the
    ''' message loop of the thread that created it, so this object has to be built on the UI
    ''' thread. Example: readInterval 2 gives an interval of 2000 ms.
    ''' </summary>
    Public Sub New()
        commandCountTimer = New Timer
        commandCountTimer.Interval = readInterval * 1000
        commandCountTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Closed and faulted channels both raise ClientDisonnected, so listeners handle one
    ''' disconnect path. The address is left empty because only the connect event carries it.
    ''' </summary>
    Private Sub ClientFaulted(sender As Object, e As EventArgs)
        Dim args As New ClientEventArgs("", DirectCast(sender, IRemoteQDInstrumentCallback))
        RaiseEvent ClientDisonnected(Me, args)
    End Sub

    Private Sub ClientClosed(sender As Object, e As EventArgs)
        Dim args As New ClientEventArgs("", DirectCast(sender, IRemoteQDInstrumentCallback))
        RaiseEvent ClientDisonnected(Me, args)
    End Sub

    '0. Connect to MultiVu
    Function SetMultiVuType(ByVal InstrumentType As QDInstrumentBase.QDInstrumentType) As Integer Implements IRemoteQDInstrument.SetMultiVuType
        ' The previous instrument is released before the new one is created. Since the service
        ' is shared, this also releases the instrument that other clients are using.
        If Not Instrument Is Nothing Then
            Instrument.Release()
        End If

        Select Case InstrumentType
            Case QDInstrumentBase.QDInstrumentType.PPMS
                Instrument = New LocalQDInstrumentClasses.PPMS()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("PPMS"))
            Case QDInstrumentBase.QDInstrumentType.VersaLab
                Instrument = New LocalQDInstrumentClasses.VersaLab()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("VersaLab"))
            Case QDInstrumentBase.QDInstrumentType.DynaCool
                Instrument = New LocalQDInstrumentClasses.DynaCool()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("DynaCool"))
            Case QDInstrumentBase.QDInstrumentType.SVSM
                Instrument = New LocalQDInstrumentClasses.SVSM()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("SVSM"))
            Case QDInstrumentBase.QDInstrumentType.MPMS3
                Instrument = New LocalQDInstrumentClasses.MPMS()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("MPMS"))
            ' An unrecognised type falls back to PPMS, so this call always leaves Instrument
            ' set.
            Case Else
                Instrument = New LocalQDInstrumentClasses.PPMS()
                RaiseEvent MultiVuConnected(Me, New MessageEventArgs("PPMS"))
        End Select

        ' Extract information from the operation context
        Dim opcon As System.ServiceModel.OperationContext = OperationContext.Current
        Dim cmp As MessageProperties = opcon.IncomingMessageProperties
        Dim endpoint As RemoteEndpointMessageProperty = _
            DirectCast(cmp(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
        Dim callbackChannel = opcon.GetCallbackChannel(Of IRemoteQDInstrumentCallback)()

        ' Each call adds another pair of handlers. A client that calls this more than once
        ' gets one disconnect event per call.
        AddHandler opcon.Channel.Closed, AddressOf ClientClosed
        AddHandler opcon.Channel.Faulted, AddressOf ClientFaulted

        'log the client
        Dim args As New ClientEventArgs(endpoint.Address, callbackChannel)
        RaiseEvent ClientConnected(Me, args)
        ' This always returns 0 when the code reaches this point.
        Return 0
    End Function


    '1. Set Field
    Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer Implements IRemoteQDInstrument.SetField
        ' Every operation, set or get, increments readCounter, so the reported rate counts all
        ' commands.
        readCounter += 1
        ' Format only rounds the logged text, for example 12345.678 shows as "12345.68". The
        ' unrounded value is what goes to the instrument.
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetField(" & Format(Field, "0.00") & ", " & Format(Rate, "0.00") & ", " & Approach & ", " & Mode & ")"))
        ' Instrument is Nothing until SetMultiVuType has run, so every operation requires that
        ' call first.
        Return Instrument.SetField(Field, Rate, Approach, Mode)
    End Function

    '2. Get Field
    Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetField
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetField(...)"))
        Return Instrument.GetField(Field, Status)
    End Function


    '3. Set Temperature
    Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer Implements IRemoteQDInstrument.SetTemperature
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetTemperature(" & Format(Temperature, "0.000") & ", " & Format(Rate, "0.000") & ", " & Approach & ")"))
        Return Instrument.SetTemperature(Temperature, Rate, Approach)
    End Function

    '4. Get Temperature
    Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetTemperature
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetTemperature(...)"))
        Return Instrument.GetTemperature(Temperature, Status)
    End Function


    '5.Set Chamber State, i.e. Open, Close, Vent/Seal, Pump/Purge
    Function SetChamber(ByVal Code As Integer) As Integer Implements IRemoteQDInstrument.SetChamber
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetChamber(" & Code & ")"))
        Return Instrument.SetChamber(Code)
    End Function

    '6.Get Chamber State
    Function GetChamber(ByRef Status As Integer) As Integer Implements IRemoteQDInstrument.GetChamber
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetChamber(...)"))
        Return Instrument.GetChamber(Status)
    End Function

    '7.Set Position, probably not available soon
    Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, Mode As QDInstrumentBase.PositionMode) As Integer Implements IRemoteQDInstrument.SetPosition
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SetPosition(...)"))
        Return Instrument.SetPosition(Axis, Position, Speed, Mode)
    End Function

    '8.Get Position, probably not available soon
    Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As QDInstrumentBase.PositionStatus) As Integer Implements IRemoteQDInstrument.GetPosition
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetPosition(...)"))
        Return Instrument.GetPosition(Axis, Position, Status)
    End Function

    '9. Wait until conditions are reached, raise events
    Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean Implements IRemoteQDInstrument.WaitConditionReached
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("WaitConditionReached(" & String.Join(", ", New String() {CStr(WaitForTemperature), CStr(WaitForField), CStr(WaitForPosition), CStr(WaitForChamber)}) & ")"))
        Return Instrument.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
    End Function

    '10. Get Instrument State
    Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, Fast As Boolean) As Integer Implements IRemoteQDInstrument.GetPPMSItem
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("GetPPMSItem(...)"))
        Return Instrument.GetPPMSItem(Channel, Result, Fast)
    End Function

#End Region

    '11. DoPpmsComand
    Function SendPpmsCommand(PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, Device As Integer, timeout As Double) As Integer Implements IRemoteQDInstrument.SendPpmsCommand
        readCounter += 1
        RaiseEvent CommandReceived(Me, New MessageEventArgs("SendPpmsCommand(...)"))
        Return Instrument.SendPPMSCommand(PpmsCommand, PpmsReply, ErrorReply, Device, timeout)
    End Function

#Region "CANMate"

    '12. ReadSDO
    Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object Implements IRemoteQDInstrument.ReadSDO
        readCounter += 1
        ' The log shows indexes in hex. For example, sdIndex 4096 shows as "0x1000" and
        ' sdSubIndex 10 shows as "0xA".
        RaiseEvent CommandReceived(Me, New MessageEventArgs("ReadSDO(" & nodeID & ", " & "0x" & sdIndex.ToString("X4") & ", " & "0x" & sdSubIndex.ToString("X") & ", " & valType.ToString & ")"))

        ' Only CANException is converted to the CANFault declared in the contract, so clients
        ' receive a typed fault. Any other exception is not converted here.
        Try
            Return Instrument.ReadSDO(nodeID, sdIndex, sdSubIndex, valType)
        Catch ex As CANException
            Throw New FaultException(Of CANFault)(New CANFault(ex.Message), ex.Message)
        End Try

    End Function

#End Region
#Region "Service Status event"
    Friend Class MessageEventArgs
        Inherits EventArgs
        Public MessageString As String
        Public Sub New(ByVal inMessage As String)
            MessageString = inMessage
        End Sub
    End Class

    Friend Class ClientEventArgs
        Inherits EventArgs
        Public ipAddress As String
        Public machine As IRemoteQDInstrumentCallback
        Public eventTime As String
        ''' <summary>
        ''' eventTime uses the current culture's short date ("d") and long time ("T") patterns.
        ''' </summary>
        Public Sub New(ByVal inIPAddress As String, ByRef inMachine As IRemoteQDInstrumentCallback)
            ipAddress = inIPAddress
            machine = inMachine
            Dim TimeClient = DateTime.Now
            eventTime = TimeClient.ToString("d") & " " & TimeClient.ToString("T")
        End Sub
    End Class

    Private WithEvents commandCountTimer As Timer
    Private readCounter As UInteger = 0
    ''' <summary>
    ''' Commands are counted over this window, in seconds, before a rate is reported.
    ''' </summary>
    Private Const readInterval = 2
    Friend Event CommandReceived(e As Object, args As MessageEventArgs)
    Friend Event MultiVuConnected(e As Object, args As MessageEventArgs)
    Friend Event CommandCountReady(e As Object, args As MessageEventArgs)
    Friend Event ClientConnected(e As Object, args As ClientEventArgs)
    Friend Event ClientDisonnected(e As Object, args As ClientEventArgs)

    Private Sub commandCountTimer_Tick(sender As Object, e As EventArgs) Handles commandCountTimer.Tick
        'send comands per second count to ui
        Dim CommandCountArgs As New MessageEventArgs(readCounter / readInterval)
        RaiseEvent CommandCountReady(Me, CommandCountArgs)
        'reset countter
        readCounter = 0
    End Sub

#End Region

#Region "CoMagWin"
    Public Sub ReleaseMultiVu()
        Instrument.Release()
    End Sub

#End Region
End Class
