Imports System.ServiceModel

' Define a service contract.
<ServiceContract(namespace:="http://PelroZo.QDInstrumentServer",
    CallbackContract:=GetType(IRemoteQDInstrumentCallback))>
Interface IRemoteQDInstrument

    ' Multivu Instrument
#Region "MultiVu Services"

    '0. Connect to MultiVu
    <OperationContract()>
    Function SetMultiVuType(ByVal IntrumentType As QDInstrumentBase.QDInstrumentType) As Integer

    '1. Set Field
    <OperationContract()>
    Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer

    '2. Get Field
    <OperationContract()>
    Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer


    '3. Set Temperature
    <OperationContract()>
    Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer

    '4. Get Temperature
    <OperationContract()>
    Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer


    '5.Set Chamber State, i.e. Open, Close, Vent/Seal, Pump/Purge
    <OperationContract()>
    Function SetChamber(ByVal Code As Integer) As Integer

    '6.Get Chamber State
    <OperationContract()>
    Function GetChamber(ByRef Status As Integer) As Integer


    '7.Set Position, probably not available soon
    <OperationContract()>
    Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, Mode As QDInstrumentBase.PositionMode) As Integer

    '8.Get Position, probably not available soon
    <OperationContract()>
    Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As QDInstrumentBase.PositionStatus) As Integer

    '9. Wait until conditions are reached, raise events
    <OperationContract()>
    Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean

    '10. Get Instrument State
    <OperationContract()>
    Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer


#End Region

    ' PPMS Term Commands
#Region "PPMS Terminal"

    '11. Send Term Command
    <OperationContract()>
    Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, timeout As Double) As Integer

#End Region

#Region "CANMate"
    '12. Read SDO

    <OperationContract()>
    <FaultContract(GetType(CANFault))>
    Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object

#End Region ' CANBus Data
End Interface

' Define a service callback contract.
Interface IRemoteQDInstrumentCallback
    ''' <summary>
    ''' The service never calls Dummy. SetMultiVuType fetches each client's callback channel and
    ''' passes it in ClientEventArgs, so that channel serves as the client's identity in the connect
    ''' and disconnect events. Because IRemoteQDInstrument names this interface as its
    ''' CallbackContract, the service must be hosted on a duplex-capable binding, and clients must
    ''' supply a callback object when they connect.
    ''' </summary>
    <OperationContract()>
    Sub Dummy()
End Interface
