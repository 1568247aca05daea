Option Explicit On
Imports System.ServiceModel

''' <summary>
''' Declaring a callback contract means this service can only be hosted on a binding that supports
''' duplex communication, such as net.tcp or WS dual HTTP. The Namespace value becomes part of every
''' message and of the generated client proxies, so changing it breaks clients built against the
''' current contract. No operation sets IsOneWay, so every call is request-reply. A long
''' WaitConditionReached holds the client's call open until it returns or the binding's timeout
''' expires. Most operations return an Integer status and pass results back through ByRef
''' parameters. WCF sends those values back only in the reply message, never while the call is
''' running. Only ReadSDO declares a fault contract, so only CANFault reaches clients as a typed
''' fault. Other exceptions thrown by the service arrive as generic faults. ReadSDO returns Object,
''' so the serializer must know the runtime type of the value. Primitive types and byte arrays are
''' known by default; any other type would need to be registered as a known type.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IRemoteQDInstrumentCallback), Namespace:="http://PelroZo.QDInstrumentServer")> _
Interface IRemoteQDInstrument

#Region "MultiVu Interface Commands"
    ' Sets the MultiVu Type
    <OperationContract()> _
    Function SetMultiVuType(ByVal IntrumentType As QDInstrumentBase.QDInstrumentType) As Integer
    ' sets the magnetic field.
    '    Field:      Field value
    '    Rate:       Sweep rate
    '    Approach:   set the magnet approach mode
    '    Mode        Symmetry mode of the magnet
    <OperationContract()> _
    Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer


    ' sets the magnetic field in Cartesian coordinates
    '    fieldX:    Field value along x-axis
    '    fieldY:    Field value along y-axis
    '    fieldZ:    Field value along z-axis
    '    Rate:       Sweep rate
    '    Approach:   set the magnet approach mode
    '    Mode:        Symmetry mode of the magnet
    <OperationContract()> _
    Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer

    ' sets the magnetic field in Spherical coordinates
    '    fieldMag:  Magnitude of the field
    '    theta:     Polar angle from Z-axis (unit = rad): between 0 and PI
    '    phi:       Azimuthal angle from X-axis in X-Y plane (unit = rad): between 0 and 2*PI
    '    Rate:       Sweep rate
    '    Approach:   set the magnet approach mode
    '    Mode:        Symmetry mode of the magnet
    <OperationContract()> _
    Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As Integer, ByVal Mode As Integer) As Integer



    '   gets the magnetic field from the system
    '    Field:      Field value
    '    Status      Magnet operating mode
    <OperationContract()> _
    Function GetField(ByRef Field As Double, ByRef Status As Integer) As Integer

    '   gets the magnetic field from the system
    '    fieldX:    Field value in x-axis
    '    fieldY:    Field value in y-axis
    '    fieldZ:    Field value in z-axis
    '    Status      Magnet operating mode
    <OperationContract()> _
    Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As Integer) As Integer

    '   gets the magnetic field from the system
    '    fieldMag:  Magnitude of the field
    '    theta:     Polar angle from Z-axis (unit = rad): between 0 and PI
    '    phi:       Azimuthal angle from X-axis in X-Y plane (unit = rad): between 0 and 2*PI
    '    Status      Magnet operating mode
    <OperationContract()> _
    Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As Integer) As Integer

    ' sets the temperature of the sample chamber
    '      Temperature:    Temperature setpoint
    '      Rate:           Temperature sweep Rate in Kelvin/Minute
    '      Approach        Temperature Approach Mode
    <OperationContract()> _
    Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As Integer) As Integer

    '    gets the temperature from the system
    '    Temperature:    Temperature value
    '    Status      Temperature operating mode
    <OperationContract()> _
    Function GetTemperature(ByRef Temperature As Double, ByRef Status As Integer) As Integer

    ' sets the gas flow mode of the sample chamber
    '    Code:   sets the flow mode
    <OperationContract()> _
    Function SetChamber(ByVal Code As Integer) As Integer

    '    gets the gas flow mode of the sample chamber
    '    Status:   gas flow mode
    <OperationContract()> _
    Function GetChamber(ByRef Status As Integer) As Integer


    ' sets the device motion to a specific position
    '  Axis      Name of axis to move
    '  Position: motion setpoint
    '  Speed     motion speed
    '  Mode      PositionMode enumeration
    <OperationContract()> _
    Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As QDInstrumentBase.PositionMode) As Integer


    ' gets the current position of a device axis
    '  Axis      Axis name
    '  Position  Current Position
    '  Status    Device operating status (PositionStatus enumeration)
    <OperationContract()> _
    Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As QDInstrumentBase.PositionStatus) As Integer


    ' sets the Cryostat transport position
    '  code:   Cryostat position code
    <OperationContract()> _
    Function SetCryostat(ByVal Code As Integer) As Integer

    ' Queries the Cryostat's actual position
    '   Status:	Returns the actual, present position of the Cryostat (same codes as in Set).
    <OperationContract()> _
    Function GetCryostat(ByRef Status As Integer) As Integer


    ' Gets the current setpoints and target state of the temperature controller. Values may
    ' vary during a sweep as they indicate the current state of the internal state machine
    '   Temperature:  Current setpoint value in Kelvin
    '   Rate:         Current sweep rate in Kelvin/Minute
    '   Approach:		  Current approach mode
    <OperationContract()> _
    Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer

    ' Queries the temperature controller's limits.
    ' Parameters:
    '   MinTemp:    Lowest temperature (K)
    '   MaxTemp:    Highest temperature (K)
    '   MinRate:	  Minimum rate (K/min)
    '   MaxRate:	  Maximum rate (K/min)
    <OperationContract()> _
    Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer


    ' Gets the current setpoints and target state of the magnet
    ' Parameters:
    '   Field:    	  Current field setpoint value
    '   Rate:     	  Current sweep rate
    '   Approach:		  Current approach mode
    '   Mode:     	  Current field symmetry mode
    <OperationContract()> _
    Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

    ' Gets the current limits of the magnet
    ' Parameters:
    '   MaxField:     absolute maximum field value allowed
    '   MinRate:	  Minimum sweep rate
    '   MaxRate:	  Maximum sweep rate
    <OperationContract()> _
    Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer


    ' Waits until the chamber, temperature, field and position are at their setpoint values,
    ' as selected by the parameters.
    ' Parameters:
    '  WaitForTemperature  true = wait till temperature setpoint is reached
    '  WaitForField:  true = wait till field setpoint is reached
    '  WaitForPosition	 true = wait till all moving axes stop moving
    '  WaitForChamber  true = wait till chamber setpoint is reached
    <OperationContract()> _
    Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean

    ' Read an instrument item
    '  Channel    Input channel
    '  Result     Returns the readout
    <OperationContract()> _
    Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As String, ByVal Fast As Boolean) As Integer

    'send a PPMS command and get the PPMS reply
    '  PpmsCommand       Ppms command name
    '  PpmsReply      Ppms reply string
    '  ErrorReply     Ppms Error reply
    '  Device         Device number
    '  timeout       Timeout
    <OperationContract()> _
    Function SendPpmsCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, _
                             ByVal Device As Integer, ByVal timeout As Double) As Integer
#End Region


#Region "Versa Canbus Interface"
    ' Reads the value of a can-bus parameter
    '  nodeID = node ID of the intended CANbus device
    '  sdIndex = CANbus index
    '  sdSubIndex = CANbus sub-index
    '  valType = type of the value
    ' Returns the value.
    <OperationContract(), FaultContract(GetType(CANFault))> _
    Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object

#End Region

End Interface


''' <summary>
''' Clients implement this interface and pass an InstanceContext when they create the duplex proxy.
''' The service uses the same channel to call these methods on the client.
''' </summary>
Interface IRemoteQDInstrumentCallback

    ''' <summary>
    ''' IsOneWay is not set, so any call to this method waits for the client to reply. A client must
    ''' still implement it to satisfy the callback contract, even if the body is empty.
    ''' </summary>
    <OperationContract()> _
    Sub Dummy()

End Interface


''' <summary>
''' The fault contract of ReadSDO: it carries the message of the CANException that the CAN bus
''' raised.
''' </summary>
<DataContract(Namespace:="http://PelroZo.QDInstrumentServer")> _
Public Class CANFault

    <DataMember()> _
    Public Message As String

    Public Sub New(ByVal messageValue As String)
        Message = messageValue
    End Sub

End Class
