Option Explicit On
Option Infer On

Imports System
Imports System.Runtime
Imports System.Math
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports PelroZo.QDInstrumentServer.QDInstrumentBase

Friend Module LocalQDInstrumentClasses

#Region "Singleton"

    Friend Class QDInstSingleton

        Private Shared ThisInstance As LocalQDInstrument
        Private Shared InstanceType As QDInstrumentBase.QDInstrumentType

        Public Shared Function InstanceOfType(ByVal InstrumentType As QDInstrumentBase.QDInstrumentType) As LocalQDInstrument

            ' The first call fixes the type. A later call with another type releases the current
            ' COM object and builds a new one, so callers holding the old instance must not use it
            ' afterwards.
            If ThisInstance Is Nothing Then
                ' InstanceType keeps the requested type even when CreateInstance falls back to
                ' PPMS. Repeated calls with that type therefore reuse the PPMS object instead of
                ' rebuilding it.
                InstanceType = InstrumentType
                CreateInstance(InstrumentType)
            ElseIf InstanceType <> InstrumentType Then
                'release the old instrument before creating one of the new type
                ThisInstance.Release()
                InstanceType = InstrumentType
                CreateInstance(InstrumentType)
            End If

            InstanceOfType = ThisInstance

        End Function

        Public Shared Function Instance() As LocalQDInstrument
            ' This returns Nothing until InstanceOfType has been called once.
            Instance = ThisInstance
        End Function

        Private Shared Sub CreateInstance(ByVal InstrumentTYpe As QDInstrumentBase.QDInstrumentType)

            Select Case InstrumentTYpe

                Case QDInstrumentBase.QDInstrumentType.PPMS

                    ThisInstance = New PPMS

                Case QDInstrumentBase.QDInstrumentType.DynaCool

                    ThisInstance = New DynaCool

                Case QDInstrumentBase.QDInstrumentType.VersaLab

                    ThisInstance = New VersaLab

                Case QDInstrumentBase.QDInstrumentType.SVSM

                    ThisInstance = New SVSM

                ' Any type without its own case gets a PPMS connection.
                Case Else

                    ThisInstance = New PPMS

            End Select

        End Sub


    End Class

#End Region

    ' Base class
    Friend MustInherit Class LocalQDInstrument
        Inherits QDInstrumentBase

        Protected MultiVu As Object 'MultiVu application object

        ''' <summary>
        ''' Every one of the 32 bits is set; it appears as 4294967295 in the LOG command.
        ''' </summary>
        Protected Const LOG_ALL_ON_PAGE As UInt32 = UInt32.MaxValue
        Private _NumLoggingPages As Integer
        Protected Const USER_TEMP_KEY As UInt32 = &H116AB
        Public Property NumLoggingPages() As Integer
            Get
                Return _NumLoggingPages
            End Get
            Set(ByVal Value As Integer)
                _NumLoggingPages = Value
            End Set
        End Property

        Public Sub New(ByVal classID As String)
            ' Each subclass overwrites this default after the base constructor returns: PPMS logs
            ' 4 pages and the others 3. If CreateObject throws, the OLEException leaves before
            ' that assignment runs.
            NumLoggingPages = 3
            Try
                ' The MultiVu server is reached by its ProgID, and every later call goes through
                ' late binding on this object.
                MultiVu = CreateObject(classID)
            Catch ex As Exception
                MultiVu = Nothing
                ' Any failure, including an unregistered ProgID, surfaces as OLEException with
                ' only the ProgID in its message.
                Throw New OLEException("Failed to connect to OLE server " & classID & ".")
            End Try
        End Sub

        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            Return CInt(CallByName(MultiVu, "SetTemperature", CallType.Method, Temperature, Rate, Approach))
        End Function

        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {Temperature, Status}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(2)
            ParamsModifiers(0) = True
            ParamsModifiers(1) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            ' InvokeMember writes by-reference outputs back into Args, not into Temperature or
            ' Status, so the values must be copied out of Args after the call. The incoming values
            ' only fill the array before the call.
            Ret = CInt(MultiVu.GetType.InvokeMember("GetTemperature", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            Temperature = CDbl(Args(0))
            Status = CType(Args(1), TemperatureStatus)
            Return Ret
        End Function

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            Return CInt(CallByName(MultiVu, "SetField", CallType.Method, Field, Rate, Approach, Mode))
        End Function

        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {Field, Status}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(2)
            ParamsModifiers(0) = True
            ParamsModifiers(1) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetField", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            Field = CDbl(Args(0))
            Status = CType(Args(1), FieldStatus)
            Return Ret
        End Function

        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            Return CInt(CallByName(MultiVu, "SetChamber", CallType.Method, Code))
        End Function

        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {Status}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(1)
            ParamsModifiers(0) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetChamber", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            Status = CType(Args(0), ChamberStatus)
            Return Ret
        End Function

        Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
            Try
                ' Only COM errors become the failure code 1; other exceptions still reach the
                ' caller.
                SetPosition = CInt(CallByName(MultiVu, "SetPosition", CallType.Method, Axis, Position, Speed, Mode))
            Catch ex As System.Runtime.InteropServices.COMException
                SetPosition = 1
            End Try
        End Function

        Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Try
                Args = New Object() {Axis, Position, Status}

                'Call the com method
                ParamsModifiers = New System.Reflection.ParameterModifier(3)
                ' Axis is an input only, so index 0 stays by-value while position and status come
                ' back through Args.
                ParamsModifiers(0) = False
                ParamsModifiers(1) = True
                ParamsModifiers(2) = True
                Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
                Ret = CInt(MultiVu.GetType.InvokeMember("GetPosition", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
                Position = CDbl(Args(1))
                Status = CType(Args(2), PositionStatus)
                GetPosition = Ret
            Catch ex As System.Runtime.InteropServices.COMException
                GetPosition = 1
            End Try
        End Function

        Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {MaxField, MinRate, MaxRate}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(3)
            ParamsModifiers(0) = True
            ParamsModifiers(1) = True
            ParamsModifiers(2) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetMagnetLimits", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            MaxField = CDbl(Args(0))
            MinRate = CDbl(Args(1))
            MaxRate = CDbl(Args(2))
            Return Ret
        End Function

        Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {MinTemp, MaxTemp, MinRate, MaxRate}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(4)
            ParamsModifiers(0) = True
            ParamsModifiers(1) = True
            ParamsModifiers(2) = True
            ParamsModifiers(3) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetTempLimits", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            MinTemp = CDbl(Args(0))
            MaxTemp = CDbl(Args(1))
            MinRate = CDbl(Args(2))
            MaxRate = CDbl(Args(3))
            Return Ret
        End Function

        Public Function GetDiagTemp(ByVal Therm_Num As Integer, ByRef Temperature As Double) As Integer
            Dim Args As Object()
            Dim Ret As Integer
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier

            Args = New Object() {Therm_Num, Temperature}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(2)
            ParamsModifiers(0) = False
            ParamsModifiers(1) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetDiagTemp", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            Temperature = CDbl(Args(1))
            Return Ret
        End Function

        Public Function GetTimeStamp() As Double
            Return CDbl(CallByName(MultiVu, "GetTimeStamp", CallType.Method))
        End Function

        Public Function DisplayGraph(ByVal OptionHandle As Integer, ByVal DataFilePath As String) As Integer
            Return CInt(CallByName(MultiVu, "DisplayGraph", CallType.Method, OptionHandle, DataFilePath))
        End Function

        Protected Function SequenceMeasure(ByVal cmd As String) As Integer
            Return CInt(CallByName(MultiVu, "SequenceMeasure", CallType.Method, cmd))
        End Function

        Private Function StartLoggingAllPagesString(ByVal NumPages As Integer) As String
            ' Each page adds a space and the all-on mask. With NumPages = 3 the result is "
            ' 4294967295 4294967295 4294967295", with two spaces before the first mask because the
            ' string starts with one.
            Dim Pages As String = " "
            For Page As Integer = 1 To NumPages
                Pages = Pages & " " & CStr(LOG_ALL_ON_PAGE)
            Next
            Return Pages
        End Function

        Public Overridable Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")
            ' The command is LOG 0, the action number, the rate, one mask per page and four
            ' single-quoted strings; for example AppendToFile, rate 1.5 and 3 pages give "LOG 0 2
            ' 1.5  4294967295 ...". The path, title, comment and functional-logger path are each
            ' delimited by single quotes, so none of them may contain one. CStr formats the rate
            ' with the current culture's decimal separator.
            Me.SequenceMeasure("LOG 0 " & CStr(Action) & " " & CStr(LogRate_sec) & StartLoggingAllPagesString(NumLoggingPages) & " '" & FilePathAndName & "' '" & Title & "' '" & Comment & "' '" & QMAPorQFUNCFilePathAndName & "'")
        End Sub

        Public Sub StopLogging()
            SequenceMeasure("LOG 1 ''")
        End Sub

        Public Overridable Function StartUserTemp(ByVal ThermometerCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
            ' The base returns 1 to report that user thermometers are not supported; only DynaCool
            ' overrides this.
            Return 1
        End Function

        Public Overridable Function StopUserTemp() As Integer
            Return 1
        End Function

        Public Sub Release()
            Try
                ' Any error during release is ignored, so switching instruments never fails here.
                ' The object must not be used after this call.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(MultiVu)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' These values go into the LOG command as the numbers 0, 1 and 2, so the members must keep
        ''' their order.
        ''' </summary>
        Public Enum LogFileAction
            UseCurrentFile
            CreateNewFileVersion
            AppendToFile
        End Enum

    End Class

    Friend Class PPMS
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.New("QD.MULTIVU.PPMS.1")
            NumLoggingPages = 4
        End Sub

        Public Overrides Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
            Dim Argument As Integer
            Dim Ret As Integer
            Dim Handle As Integer
            Dim FastInt As Integer
            Dim Args As Object()
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier
            Dim ResultBstring As String = ""
            ' The wrapper makes the reply marshal as a BSTR. The empty string is only the starting
            ' value for the COM method to overwrite.
            Dim WrapResult As New System.Runtime.InteropServices.BStrWrapper(ResultBstring)

            'we want true = 1, and false = 0.
            If Fast = True Then
                FastInt = 1
            Else
                FastInt = 0
            End If

            'the channel scheme for PPMS is complicated
            'here we map from a channel number to an integer argument
            'plus a handle.  Arg < 32 -> Handle = 0, 32 <= Arg < 64->Handle = 1,
            '64 <= arg -> Handle =2
            If (Channel > 63) Then
                ' Channels fall into banks of 32 bits: 0-31 use handle 0, 32-63 use handle 1, and
                ' 64 and above use handle 2. Argument is the bit position inside its bank.
                Argument = Channel - 64
                Handle = 2
            ElseIf (Channel > 31) Then
                Argument = Channel - 32
                Handle = 1
            Else
                Argument = Channel
                Handle = 0
            End If

            ' Only one bit is set in the selector, so each call asks for a single item; for
            ' example channel 70 gives Argument 6, Handle 2 and a selector of 2^6 = 64, and
            ' channel 5 gives a selector of 32 with Handle 0.
            Args = New Object() {CInt((2 ^ Argument)), WrapResult, FastInt, Handle, 0}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(4)
            ' Only the reply at index 1 is marked by-reference, so it is the only argument whose
            ' COM output is copied back into Args.
            ParamsModifiers(1) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("GetPpmsData", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))

            Try
                ' The reply is read as comma-separated text and the value is its third field. A
                ' short, empty or non-numeric reply gives NaN, but the COM return code is still
                ' returned unchanged.
                Result = CDbl(Split(CStr(Args(1)), ",")(2))

            Catch ex As Exception

                Result = Double.NaN

            End Try

            GetPPMSItem = Ret

        End Function

        Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
            Dim Ret As Integer
            Dim Args As Object()
            Dim Mods() As System.Reflection.ParameterModifier
            Dim ParamsModifiers As System.Reflection.ParameterModifier
            Dim PpmsBstringReply As New System.Runtime.InteropServices.BStrWrapper(PpmsReply)
            Dim ErrorBstringReply As New System.Runtime.InteropServices.BStrWrapper(ErrorReply)

            ' Only indices 1 and 2 are by-reference. The command, device and timeout are inputs,
            ' and both replies are read back from Args after the call.
            Args = New Object() {PpmsCommand, PpmsBstringReply, ErrorBstringReply, Device, timeout}

            'Call the com method
            ParamsModifiers = New System.Reflection.ParameterModifier(5)
            ParamsModifiers(1) = True
            ParamsModifiers(2) = True
            Mods = New System.Reflection.ParameterModifier() {ParamsModifiers}
            Ret = CInt(MultiVu.GetType.InvokeMember("SendPpmsCommand", Reflection.BindingFlags.InvokeMethod, Nothing, MultiVu, Args, Mods, Nothing, Nothing))
            PpmsReply = CStr(Args(1))
            ErrorReply = CStr(Args(2))
            SendPPMSCommand = Ret
        End Function

    End Class

    Friend Class VersaLab
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.New("QD.MULTIVU.VERSALAB.1")
            NumLoggingPages = 3
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer

            'Versalab doesn't support persistent mode, but doesn't check this until after it reports success on setting the states
            ' so it reports success and then errors.
            'therefore, lie.  Translate "persistent" into driven, since that's not 
            'dangerous on this instrument.
            If Mode = FieldMode.Persistent Then Mode = FieldMode.Driven

            SetField = MyBase.SetField(Field, Rate, Approach, Mode)
        End Function

    End Class

    Friend Class DynaCool

        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.New("QD.MULTIVU.DYNACOOL.1")
            NumLoggingPages = 3
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer

            'the DynaCool MultiVu doesn't support persistent mode, but doesn't check this until after it reports success on setting the states
            ' so it reports success and then errors.
            'therefore, lie.  Translate "persistent" into driven, since that's not 
            'dangerous on this instrument.
            If Mode = FieldMode.Persistent Then Mode = FieldMode.Driven

            SetField = MyBase.SetField(Field, Rate, Approach, Mode)
        End Function



        Public Overrides Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")

            'the DynaCool can have its functional logger set up separate from where it writes the data logging file.
            If Right(QMAPorQFUNCFilePathAndName, 3).ToUpper = "BAS" Then
                ' The sleep that follows blocks the calling thread for five seconds on every start
                ' with a .bas file.
                SetFunctionalLogger(1, QMAPorQFUNCFilePathAndName)
                'delay to let it load
                System.Threading.Thread.Sleep(5000)
            End If

            MyBase.StartLogging(LogRate_sec, Action, FilePathAndName, Title, Comment, QMAPorQFUNCFilePathAndName)

        End Sub

        Private Function SetFunctionalLogger(ByVal ID As UInteger, ByVal QFuncFileAndPath As String) As String
            Return CStr(CallByName(MultiVu, "SetFunctionalLogger", CallType.Method, ID, QFuncFileAndPath))
        End Function

        'the MVI.ssp use C# files, they auto-insert calls to the C# connect system
        'they relay the temp of type 64 to the VLI.ssp (see DynaCool_VLI.TempControl.ssp for how it handles it
        'DynaCool_VLI.TempControl.ssp tells the DynaCoolMVI.ssp to relay temp type 64 to the C# controller system
        Public Overrides Function StartUserTemp(ByVal ThermometerCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
            ' The same COB-ID is passed for both thermometer arguments. USER_TEMP_KEY is also what
            ' StopUserTemp passes to remove the redirect.
            Return CInt(CallByName(MultiVu, "RegisterRedirectEx", CallType.Method, USER_TEMP_KEY, 0, ThermometerCOBID, ThermometerCOBID, PIDBank))
        End Function

        Public Overrides Function StopUserTemp() As Integer
            Return CInt(CallByName(MultiVu, "UnRegisterRedirect", CallType.Method, USER_TEMP_KEY, 0))
        End Function

    End Class

    Friend Class MPMS
        Inherits LocalQDInstrument

        ''' <summary>
        ''' The members take the values 0, 1 and 2, and these numbers are what MultiVu receives, so
        ''' the order must not change.
        ''' </summary>
        Private Enum MPMSFieldMode
            Oscillate
            NoOvershoot
            Hysteresis
        End Enum

        Public Sub New()
            MyBase.New("QD.MultiVu.MPMS.EDC.1")
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
            'MultiVu set field returns 0 on FAILURE, and -1 on success

            SetField = 1

            Dim MPMSMode As MPMSFieldMode
            ' Driven maps to Hysteresis whatever the approach. Otherwise Linear and unlisted
            ' approaches fall back to NoOvershoot. Rate is never sent to MultiVu here.
            Select Case Mode
                Case FieldMode.Driven
                    MPMSMode = MPMSFieldMode.Hysteresis
                Case Else
                    Select Case Approach
                        Case FieldApproach.Linear
                            MPMSMode = MPMSFieldMode.NoOvershoot
                        Case FieldApproach.NoOvershoot
                            MPMSMode = MPMSFieldMode.NoOvershoot
                        Case FieldApproach.Oscillate
                            MPMSMode = MPMSFieldMode.Oscillate
                        Case Else
                            MPMSMode = MPMSFieldMode.NoOvershoot

                    End Select

            End Select

            Try
                ' A true result becomes 0. A false result or any exception leaves the failure code
                ' 1.
                If CBool(CallByName(MultiVu, "SetField", CallType.Method, Field, MPMSMode, 1)) Then
                    SetField = 0
                End If
            Catch ex As Exception
            End Try

        End Function

        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer

            ' MPMS GetField() works like the other instruments; returns an int error code
            'use MultiVu GetFieldStable to deduce if the magnet is sweeping or persistent

            Try
                Field = CDbl(CallByName(MultiVu, "GetField", CallType.Method, Nothing))
                ' This path never reports a sweeping magnet: anything other than stable is
                ' MagnetUnknown.
                If (CallByName(MultiVu, "GetFieldStable", CallType.Method, Nothing) <> 0) Then
                    Status = FieldStatus.StablePersistent
                Else
                    Status = FieldStatus.MagnetUnknown
                End If
            Catch ex As Exception
                Return 1
            End Try

            Return 0

        End Function


        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
            'MultiVu set temp returns 0 on FAILURE, and -1 on success

            Dim ret As Integer = 1

            Try
                ' Approach is ignored; only temperature and rate reach SetTemp. True maps to 0,
                ' and false or an exception leaves 1.
                If CBool(CallByName(MultiVu, "SetTemp", CallType.Method, Temperature, Rate)) Then
                    ret = 0
                End If
            Catch ex As Exception

            End Try
            Return ret

            'NOTE: MPMS is broken, and reports success on setting temp even if the stage is crazy cold.-nothing to do
        End Function

        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer

            ' MPMS GetTemperature() works like the other instruments; returns an int error code
            Try
                Temperature = CDbl(CallByName(MultiVu, "GetSysTemp", CallType.Method, Nothing))
                ' Any state other than done is reported as TemperatureUnknown.
                If (CallByName(MultiVu, "GetTempDone", CallType.Method, Nothing) <> 0) Then
                    Status = TemperatureStatus.Stable
                Else
                    Status = TemperatureStatus.TemperatureUnknown
                End If
            Catch ex As Exception
                Return 1
            End Try

            Return 0

        End Function

        Public Overrides Function SetChamber(ByVal Code As ChamberCommand) As Integer
            'MPMS SetChamber() is not supported.
            SetChamber = 1
        End Function

        Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer

            'MPMS GetChamber() is not supported.
            Status = ChamberStatus.ChamberUnknown
            GetChamber = 1
        End Function

        ''' <summary>
        ''' Waiting for the chamber is forced off because GetChamber here always fails with
        ''' ChamberUnknown.
        ''' </summary>
        Public Overrides Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
            'MPMS GetChamber() is not supported.
            WaitConditionReached = MyBase.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, False)
        End Function

    End Class

    Friend Class SVSM
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.New("QD.MULTIVU.MPMS3.1")
            NumLoggingPages = 3
        End Sub

    End Class

    Public Class OLEException
        Inherits System.ApplicationException

        Public Sub New(ByVal messageValue As String)

            MyBase.New(messageValue)

        End Sub

    End Class


End Module
