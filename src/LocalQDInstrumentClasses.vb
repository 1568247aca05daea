' Wraps a late-bound COM automation server, created by ProgID, behind the QDInstrumentBase
' interface so callers can set and read temperature, field, chamber, position, pressure and
' logging without compile-time references to the server. QDInstSingleton holds the single current
' LocalQDInstrument: InstanceOfType releases any previous object and builds a new subclass chosen
' by instrument type, and Instance hands back that same object afterwards. LocalQDInstrument
' forwards each call through CallByName or Type.InvokeMember, packing by-reference outputs into an
' object array and copying them back once the call returns. Each subclass supplies its ProgID and
' overrides the calls its server names differently, lacks, or answers as comma-separated text.
' Every forwarding method needs the COM reference created in the constructor and not yet freed by
' Release.
Option Explicit On


Imports System.Windows.Forms
Imports System.Reflection
Public Module LocalQDInstrumentClasses

    ''' <summary>
    ''' Shared state lives in ThisInstance and InstanceType; callers get the object first through
    ''' InstanceOfType and afterwards through Instance.
    ''' </summary>
    Public Class QDInstSingleton
        Private Shared ThisInstance As LocalQDInstrument
        Private Shared InstanceType As QDInstrumentBase.QDInstrumentType

        ''' <summary>
        ''' Always builds a fresh object, even when the requested type matches the current one. The
        ''' old COM reference is released first, and ThisInstance is cleared before construction, so
        ''' a constructor failure leaves it Nothing while the OLEException from
        ''' LocalQDInstrument.New propagates to the caller.
        ''' </summary>
        Public Shared Function InstanceOfType(ByVal InstrumentType As QDInstrumentBase.QDInstrumentType) As LocalQDInstrument
            If ThisInstance IsNot Nothing Then
                ThisInstance.Release()
            End If
            ThisInstance = Nothing
            InstanceType = InstrumentType

            CreateInstance(InstrumentType)
            Return ThisInstance

        End Function

        ''' <summary>
        ''' Returns Nothing until InstanceOfType has succeeded at least once, and also after a
        ''' failed InstanceOfType call.
        ''' </summary>
        Public Shared Function Instance() As LocalQDInstrument
            Return ThisInstance
        End Function

        ''' <summary>
        ''' Maps the instrument type to a concrete subclass; any value without its own case falls
        ''' back to PPMS.
        ''' </summary>
        Private Shared Sub CreateInstance(ByVal InstrumentType As QDInstrumentBase.QDInstrumentType)
            Select Case InstrumentType
                Case QDInstrumentBase.QDInstrumentType.PPMS
                    ThisInstance = New PPMS
                Case QDInstrumentBase.QDInstrumentType.DynaCool
                    ThisInstance = New DynaCool
                Case QDInstrumentBase.QDInstrumentType.VersaLab
                    ThisInstance = New VersaLab
                Case QDInstrumentBase.QDInstrumentType.SVSM
                    ThisInstance = New SVSM
                Case QDInstrumentBase.QDInstrumentType.OptiCool
                    ThisInstance = New OptiCool
                Case Else
                    ThisInstance = New PPMS
            End Select
        End Sub

    End Class

    'All Public methods should be overridden
    Public MustInherit Class LocalQDInstrument
        Inherits QDInstrumentBase
        ''' <summary>
        ''' Late-bound reference to the COM server. Every forwarding call dispatches on its runtime
        ''' type, so it must be non-Nothing, which holds from a successful constructor until
        ''' Release.
        ''' </summary>
        Protected MultiVu As Object
        ''' <summary>
        ''' Appended once per logging page by StartLoggingAllPagesString. String concatenation
        ''' converts it, so its decimal text form, not the hex literal, ends up in the LOG command.
        ''' </summary>
        Protected Const LOG_ALL_ON_PAGE As UInteger = &HFFFFFFFFUI
        ''' <summary>
        ''' Number of page masks put into the LOG command. Subclasses set it in their constructors;
        ''' for example, PPMS uses 4, so its command carries four masks.
        ''' </summary>
        Public Property NumLoggingPages As Integer = 3

        ''' <summary>
        ''' CreateObject resolves the ProgID and starts or attaches to the server. Any failure there
        ''' is turned into an OLEException naming the class ID, so callers only need to catch one
        ''' exception type.
        ''' </summary>
        Public Sub New(ByVal classID As String)
            MultiVu = New Object()

            Try
                MultiVu = CreateObject(classID)
            Catch ex As Exception
                MultiVu = Nothing
                Throw New OLEException("Failed to connect to OLE server " & classID & ".")
            End Try
        End Sub

        ''' <summary>
        ''' Exposes the raw COM object so callers can reach server methods this wrapper does not
        ''' forward.
        ''' </summary>
        Public Function GetComReference() As Object
            GetComReference = MultiVu
        End Function

        ''' <summary>
        ''' Arguments go by value, so no write-back array is needed; the server's return code is
        ''' passed straight through as Integer.
        ''' </summary>
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.TemperatureApproach) As Integer
            Return CInt(CallByName(MultiVu, "SetTemperature", CallType.Method, Temperature, Rate, Approach))
        End Function
        ''' <summary>
        ''' InvokeMember copies by-reference results into the func array, not into the caller's
        ''' variables, so the values must be read back from func after the call. The
        ''' ParameterModifier flags mark both slots by-reference so the binder passes them that way.
        ''' </summary>
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As QDInstrumentBase.TemperatureStatus) As Integer
            Dim func() As Object = {Temperature, Status}
            Dim modif As New System.Reflection.ParameterModifier(2)
            modif(0) = True ' by ref
            modif(1) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetTemperature", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            ' The incoming Temperature and Status only seed the array; whatever the server wrote
            ' replaces them here.
            Temperature = CDbl(func(0))
            Status = CType(func(1), QDInstrumentBase.TemperatureStatus)
            Return ret

        End Function
        ''' <summary>
        ''' Takes the reading and then the server clock in two separate calls, so the timestamp
        ''' comes just after the reading rather than at the same instant. The return code of
        ''' GetTimeStamp is not checked.
        ''' </summary>
        Function GetTemperatureEx(ByRef Temperature As Double, ByRef status As QDInstrumentBase.TemperatureStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer
            ret = GetTemperature(Temperature, status)
            timestamp = GetTimeStamp()
            Return ret
        End Function
        ''' <summary>
        ''' Passes Mode through unchanged. VersaLab, DynaCool and OptiCool override this to turn
        ''' FieldMode.Unused into Driven first, and MPMS replaces it entirely.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer
            Return CInt(CallByName(MultiVu, "SetField", CallType.Method, Field, Rate, Approach, Mode))
        End Function
        ''' <summary>
        ''' Same write-back pattern as GetTemperature: both slots are by-reference and are copied
        ''' out of func after the call.
        ''' </summary>
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As QDInstrumentBase.FieldStatus) As Integer
            Dim func() As Object = {Field, Status}
            Dim modif As New System.Reflection.ParameterModifier(2)
            modif(0) = True ' by ref
            modif(1) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetField", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            Field = CDbl(func(0))
            Status = CType(func(1), QDInstrumentBase.FieldStatus)
            Return ret
        End Function
        Function GetFieldEx(ByRef Field As Double, ByRef Status As QDInstrumentBase.FieldStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer
            ret = GetField(Field, Status)
            timestamp = GetTimeStamp()
            Return ret
        End Function
        Public Overrides Function SetChamber(ByVal Code As QDInstrumentBase.ChamberCommand) As Integer
            Return CInt(CallByName(MultiVu, "SetChamber", CallType.Method, Code))
        End Function
        ''' <summary>
        ''' Uses a single by-reference slot; Status is overwritten with whatever the server wrote
        ''' into func(0).
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As QDInstrumentBase.ChamberStatus) As Integer
            Dim func() As Object = {Status}
            Dim modif As New System.Reflection.ParameterModifier(1)
            modif(0) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetChamber", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))

            Status = CType(func(0), QDInstrumentBase.ChamberStatus)
            Return ret
        End Function
        Function GetChamberEx(ByRef Status As QDInstrumentBase.ChamberStatus, ByRef timestamp As Double) As Integer
            Dim ret As Integer
            ret = GetChamber(Status)
            timestamp = GetTimeStamp()
            Return ret
        End Function
        ''' <summary>
        ''' Only a COMException is mapped to return code 1; an exception of any other type reaches
        ''' the caller.
        ''' </summary>
        Public Overrides Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As QDInstrumentBase.PositionMode) As Integer
            Try
                Return CInt(CallByName(MultiVu, "SetPosition", CallType.Method, Axis, Position, Speed, Mode))
            Catch e As System.Runtime.InteropServices.COMException
                Return 1
            End Try
        End Function
        ''' <summary>
        ''' Axis is the only input, so its slot is flagged by value while Position and Status are
        ''' by-reference. On a COMException the method returns 1 and leaves Position and Status as
        ''' they came in.
        ''' </summary>
        Public Overrides Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As QDInstrumentBase.PositionStatus) As Integer
            Try
                Dim func() As Object = {Axis, Position, Status}
                Dim modif As New System.Reflection.ParameterModifier(3)
                modif(0) = False ' by ref
                modif(1) = True ' by ref
                modif(2) = True ' by ref

                Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetPosition", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
                Position = CDbl(func(1))
                Status = CType(func(2), QDInstrumentBase.PositionStatus)
                Return ret

            Catch e As System.Runtime.InteropServices.COMException
                Return 1
            End Try

        End Function
        ''' <summary>
        ''' Three by-reference outputs are read back from func in slot order. PPMS overrides this
        ''' with a text query, and SVSM with a differently named server method.
        ''' </summary>
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim func() As Object = {MaxField, MinRate, MaxRate}
            Dim modif As New System.Reflection.ParameterModifier(3)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetMagnetLimits", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            MaxField = CDbl(func(0))
            MinRate = CDbl(func(1))
            MaxRate = CDbl(func(2))
            Return ret

        End Function
        ''' <summary>
        ''' Four by-reference outputs. Because the seed values round-trip through func, a server
        ''' that writes nothing leaves each output at the value it was passed in with.
        ''' </summary>
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim func() As Object = {MinTemp, MaxTemp, MinRate, MaxRate}
            Dim modif As New System.Reflection.ParameterModifier(4)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            modif(3) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetTempLimits", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            MinTemp = CDbl(func(0))
            MaxTemp = CDbl(func(1))
            MinRate = CDbl(func(2))
            MaxRate = CDbl(func(3))

            Return ret
        End Function
        ''' <summary>
        ''' Overridable because PPMS answers this through GetPPMSItem. Therm_Num is flagged by
        ''' value, and only Temperature is read back.
        ''' </summary>
        Public Overridable Function GetDiagTemp(ByVal Therm_Num As Integer, ByRef Temperature As Double) As Integer

            Dim func() As Object = {Therm_Num, Temperature}
            Dim modif As New System.Reflection.ParameterModifier(2)
            modif(0) = False ' by ref
            modif(1) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetDiagTemp", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))

            Temperature = CDbl(func(1))
            Return ret
        End Function

        ''' <summary>
        ''' Declared Shadows, so it hides rather than overrides any base-class member of this name.
        ''' The Ex methods call this version directly from inside the class.
        ''' </summary>
        Public Shadows Function GetTimeStamp() As Double
            Return CDbl(CallByName(MultiVu, "GetTimeStamp", CallType.Method))
        End Function

        ''' <summary>
        ''' OptionHandle and DataFilePath are forwarded unchanged, and the server's return value
        ''' comes back as Integer.
        ''' </summary>
        Public Function DisplayGraph(ByVal OptionHandle As Integer, ByVal DataFilePath As String) As Integer
            Return CInt(CallByName(MultiVu, "DisplayGraph", CallType.Method, OptionHandle, DataFilePath))
        End Function

        ''' <summary>
        ''' All logging commands pass through here as one text command string. It is Protected so
        ''' subclasses can send other sequence commands the same way.
        ''' </summary>
        Protected Function SequenceMeasure(ByVal cmd As String) As Integer
            Return CInt(CallByName(MultiVu, "SequenceMeasure", CallType.Method, cmd))
        End Function

        ''' <summary>
        ''' Builds the per-page part of the LOG command. The string starts with one space and each
        ''' page adds a space plus the mask: NumPages 2 gives a leading space followed by two
        ''' space-separated copies of the mask. NumPages 0 or less leaves just the single space.
        ''' </summary>
        Private Function StartLoggingAllPagesString(NumPages As Integer) As String
            Dim cmd_str As String = " "
            For i = 1 To NumPages
                cmd_str += " " & LOG_ALL_ON_PAGE
            Next
            Return cmd_str
        End Function

        ' QMAPorQFUNCFilePathAndName 
        ' if empty, logs all measured parameters
        ' if not empty, logs only the defined ones from contained file
        '   This can be either method (over 2013) or functionality (under 2013) name
        '   Mixed logging file names:
        '    ".bas" means functionality logging file
        '    ".qmap" means method
        Public Enum LogFileAction
            ''' <summary>
            ''' StartLogging concatenates these members into the LOG command as the numbers 0, 1 and
            ''' 2, so reordering them changes what the server receives.
            ''' </summary>
            UseCurrentFile
            CreateNewFileVersion
            AppendToFile
        End Enum
        ''' <summary>
        ''' Example: LogRate_sec 1, CreateNewFileVersion and NumLoggingPages 3 produce "LOG 0 1 1",
        ''' then the page string, then the file, title, comment and map path, each wrapped in single
        ''' quotes. An empty QMAPorQFUNCFilePathAndName still sends a pair of empty quotes as the
        ''' last field.
        ''' </summary>
        Public Overridable Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")

            SequenceMeasure("LOG 0 " & Action & " " & LogRate_sec & StartLoggingAllPagesString(NumLoggingPages) & " '" & FilePathAndName & "' '" & Title & "' '" & Comment & "' '" & QMAPorQFUNCFilePathAndName & "'")
        End Sub
        ''' <summary>
        ''' Sends the LOG 1 form with an empty quoted argument; it does not check whether logging
        ''' was ever started.
        ''' </summary>
        Public Sub StopLogging()
            SequenceMeasure("LOG 1 ''")
        End Sub


        ''' <summary>
        ''' Returns 1 without contacting the server; of the subclasses here, only DynaCool overrides
        ''' it with a real call.
        ''' </summary>
        Public Overridable Function StartUserTemp(ByVal ThermometerCOBID As UInteger, PIDBank As UInteger) As Integer
            Return 1
        End Function

        Public Overridable Function StopUserTemp() As Integer
            Return 1
        End Function


        ''' <summary>
        ''' The same key is passed when DynaCool registers the user thermometer redirect and when it
        ''' unregisters it, so the two calls must use this one value.
        ''' </summary>
        Protected Const USER_TEMP_KEY As UInteger = 71339UI
        ''' <summary>
        ''' Approach comes back as a plain Integer rather than an enum. PPMS, VersaLab and SVSM
        ''' override this with their own queries.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
            Dim func() As Object = {Temperature, Rate, Approach}
            Dim modif As New System.Reflection.ParameterModifier(3)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetTemperatureSetpoints", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            Temperature = CDbl(func(0))
            Rate = CDbl(func(1))
            Approach = CInt(func(2))
            Return ret

        End Function
        ''' <summary>
        ''' Same pattern with four by-reference outputs; Approach and Mode are returned as Integers.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

            Dim func() As Object = {Field, Rate, Approach, Mode}
            Dim modif As New System.Reflection.ParameterModifier(4)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            modif(3) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetFieldSetpoints", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            Field = CDbl(func(0))
            Rate = CDbl(func(1))
            Approach = CInt(func(2))
            Mode = CInt(func(3))
            Return ret

        End Function
        'New Stuff
        Public Overridable Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer

            ' The units code comes back as an Integer beside the pressure. PPMS and SVSM override
            ' this to read pressure in their own way.
            Dim func() As Object = {pressure, units}
            Dim modif As New System.Reflection.ParameterModifier(2)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetPressure", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            pressure = CDbl(func(0))
            units = CInt(func(1))
            Return ret

        End Function
        ''' <summary>
        ''' Same read-then-timestamp sequence as the other Ex methods, but Overridable, so a
        ''' subclass can replace it.
        ''' </summary>
        Public Overridable Function GetPressureEx(ByRef pressure As Double, ByRef units As Integer, ByRef timestamp As Double) As Integer
            Dim ret As Integer
            ret = GetPressure(pressure, units)
            timestamp = GetTimeStamp
            Return ret
        End Function
        ''' <summary>
        ''' FinalReleaseComObject drops every wrapper reference at once, so any other holder of the
        ''' object from GetComReference loses it too. Calling Release a second time passes Nothing,
        ''' and the resulting exception is swallowed here, so MultiVu ends up Nothing either way.
        ''' </summary>
        Public Overrides Sub Release()
            Try
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(MultiVu)
                MultiVu = Nothing
            Catch ex As Exception
                ' does nothing
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Several queries are answered only through text commands, so limits, setpoints, pressure and
    ''' diagnostic temperatures are parsed from the comma-separated replies of SendPPMSCommand.
    ''' </summary>
    Friend Class PPMS
        Inherits LocalQDInstrument

        ''' <summary>
        ''' Uses four logging pages instead of the default three.
        ''' </summary>
        Public Sub New()
            MyBase.new("QD.MULTIVU.PPMS.1")
            NumLoggingPages = 4
        End Sub

        ''' <summary>
        ''' The TEMPLIM? reply lists the maximum before the minimum; for example, "300,2,10,0.1"
        ''' gives MaxTemp 300, MinTemp 2, MaxRate 10 and MinRate 0.1. The return code of
        ''' SendPPMSCommand is ignored, so a failed query shows up only as a parse failure.
        ''' </summary>
        Public Overrides Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer

            Dim strSplit() As String
            Dim ppmsReply As String = ""
            Dim ppmsErrorReply As String = ""

            SendPPMSCommand("TEMPLIM?", ppmsReply, ppmsErrorReply, 0, 0)

            ' Outputs start as NaN, so a reply with too few fields leaves the unparsed ones NaN.
            ' Fields parsed before the failure keep their values even though the method returns 1.
            MinTemp = Double.NaN
            MaxTemp = Double.NaN
            MinRate = Double.NaN
            MaxRate = Double.NaN

            '
            ' Read the parameters.
            '

            Try

                strSplit = Split(ppmsReply, ",")
                MaxTemp = CDbl(strSplit(0))
                MinTemp = CDbl(strSplit(1))
                MaxRate = CDbl(strSplit(2))
                MinRate = CDbl(strSplit(3))
                Return 0
            Catch e As Exception
                Return 1
            End Try

        End Function
        ''' <summary>
        ''' Makes two separate queries: the second field of the first reply is the maximum field,
        ''' and the first two fields of the second reply are the minimum and maximum rate.
        ''' </summary>
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim strSplitField As String()
            Dim strSplitRate As String()
            Dim ppmsReply As String = ""
            Dim ppmsReplyRate As String = ""
            Dim ppmsErrorReply As String = ""

            MaxField = Double.NaN
            MinRate = Double.NaN
            MaxRate = Double.NaN

            SendPPMSCommand("$LIMITS? FIELD 1", ppmsReply, ppmsErrorReply, 0, 0)
            SendPPMSCommand("$LIMITS? FIELD 2", ppmsReplyRate, ppmsErrorReply, 0, 0)

            '
            ' Read the parameters.
            '
            Try
                strSplitField = Split(ppmsReply, ",")
                strSplitRate = Split(ppmsReplyRate, ",")
                MaxField = CDbl(strSplitField(1))
                MinRate = CDbl(strSplitRate(0))
                MaxRate = CDbl(strSplitRate(1))
                Return 0
            Catch e As Exception
                Return 1
            End Try
        End Function


        Public Overrides Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer

            Dim strSplit() As String
            Dim ppmsReply As String = ""
            Dim ppmsErrorReply As String = ""

            ' The TEMP? reply is read as temperature, rate and approach, in that order. Approach
            ' starts at -1 and stays -1 if the parse fails before reaching it.
            SendPPMSCommand("TEMP?", ppmsReply, ppmsErrorReply, 0, 0)
            Temperature = Double.NaN
            Rate = Double.NaN
            Approach = -1

            Try
                strSplit = Split(ppmsReply, ",")

                Temperature = CDbl(strSplit(0))
                Rate = CDbl(strSplit(1))
                Approach = CInt(strSplit(2))

                Return 0
            Catch e As Exception
                Return 1
            End Try

        End Function

        ''' <summary>
        ''' Fetches one data item by channel number. Channels above 63 go to module 2 with 64
        ''' subtracted, channels 32 to 63 go to module 1 with 32 subtracted, and the rest go to
        ''' module 0; the server then receives a single-bit mask 2^channel. Example: Channel 40
        ''' gives intChannel 8, module 1 and mask 256.
        ''' </summary>
        Public Overrides Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
            Dim strBuffer As String = ""
            ' BStrWrapper makes the by-reference string marshal as a COM BSTR; the server writes
            ' its reply into that slot, which is read back as func(1).
            Dim strBuffer_ws As New System.Runtime.InteropServices.BStrWrapper(strBuffer)
            Dim intFast As Integer
            If Fast Then
                intFast = 1
            Else
                intFast = 0
            End If

            Dim intChannel As Integer
            Dim intModule As Integer
            If Channel > 63 Then
                intChannel = Channel - 64
                intModule = 2
            ElseIf Channel > 31 Then
                intChannel = Channel - 32
                intModule = 1
            Else
                intChannel = Channel
                intModule = 0
            End If

            ' Only the reply slot is marked by-reference; the mask, fast flag, module and trailing
            ' 0 go by value.
            Dim func() As Object = {CInt(System.Math.Pow(2, intChannel)), strBuffer_ws, intFast, intModule, 0}
            Dim modif As New System.Reflection.ParameterModifier(5)
            modif(1) = True ' byref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetPpmsData", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))

            ' returns PPMS_Channel,ppms_fast_mode,ppms_item,ppms_time
            Try
                ' Following the reply layout noted above, the item value is the third comma field.
                ' A missing or non-numeric field yields NaN, while the server's return code is
                ' still passed back.
                Result = CDbl(Split(CStr(func(1)), ",")(2))
            Catch ex As Exception
                Result = Double.NaN
            End Try

            Return ret

        End Function
        ''' <summary>
        ''' Every text query of this class goes through here. Both reply strings are wrapped as
        ''' BSTRs and marked by-reference so the server can fill them, then copied from func back
        ''' into the caller's variables.
        ''' </summary>
        Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
            Dim PpmsReply_ws As New System.Runtime.InteropServices.BStrWrapper(PpmsReply)
            Dim ErrorReply_ws As New System.Runtime.InteropServices.BStrWrapper(ErrorReply)

            Dim func() As Object = {PpmsCommand, PpmsReply_ws, ErrorReply_ws, Device, timeout}
            Dim modif As New System.Reflection.ParameterModifier(5)
            modif(1) = True ' byref
            modif(2) = True ' byref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("SendPpmsCommand", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            PpmsReply = CStr(func(1))
            ErrorReply = CStr(func(2))
            Return ret
        End Function
        ''' <summary>
        ''' Treats the thermometer number as a data channel and reads it in fast mode, so Therm_Num
        ''' follows the channel-to-module mapping of GetPPMSItem.
        ''' </summary>
        Public Overrides Function GetDiagTemp(ByVal Therm_Num As Integer, ByRef Temperature As Double) As Integer
            Return GetPPMSItem(Therm_Num, Temperature, True)
        End Function

        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

            Dim strSplit() As String
            Dim ppmsReply As String = ""
            Dim ppmsErrorReply As String = ""

            ' The FIELD? reply is parsed as field, rate, approach and mode. Approach and Mode
            ' start at 0, so on a parse failure they read as 0.
            SendPPMSCommand("FIELD?", ppmsReply, ppmsErrorReply, 0, 0)

            Field = Double.NaN
            Rate = Double.NaN
            Approach = 0
            Mode = 0

            Try
                strSplit = Split(ppmsReply, ",")
                Field = CDbl(strSplit(0))
                Rate = CDbl(strSplit(1))
                Approach = CInt(strSplit(2))
                Mode = CInt(strSplit(3))
                Return 0
            Catch e As Exception
                Return 1
            End Try
        End Function
        ' Overriding as MultiVu does not include pressure
        Public Overrides Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer
            Dim strSplit() As String
            Dim ppmsReply As String = ""
            Dim ppmsErrorReply As String = ""

            ' The pressure is the third comma field of the reply, as in the sample below; units is
            ' set to 0 and never taken from the reply.
            SendPPMSCommand("GETDAT? 524288", ppmsReply, ppmsErrorReply, 0, 0)
            ' returns 1,0,760.0000
            pressure = Double.NaN
            units = 0
            ' Read the parameters.
            Try
                strSplit = Split(ppmsReply, ",")
                pressure = CDbl(strSplit(2))
                Return 0
            Catch e As Exception
                Return 1
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Differs from the base only in its ProgID, the Unused-to-Driven field mode mapping, and
    ''' setpoint queries that call the server's GetLastTempSetpoint and GetLastFieldSetpoint.
    ''' </summary>
    Friend Class VersaLab
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.new("QD.MULTIVU.VERSALAB.1")
            NumLoggingPages = 3

        End Sub
        ''' <summary>
        ''' FieldMode.Unused is replaced by Driven before forwarding, so callers that leave the mode
        ''' unset still send a concrete mode to the server.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer
            If Mode = QDInstrumentBase.FieldMode.Unused Then
                Mode = QDInstrumentBase.FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)

        End Function

        ''' <summary>
        ''' Reads the last requested temperature setpoint from GetLastTempSetpoint; the third output
        ''' fills the same slot that the base method calls Approach.
        ''' </summary>
        Public Overrides Function GetTemperatureSetpoints(ByRef temperature As Double, ByRef rate As Double, ByRef mode As Integer) As Integer


            Dim func() As Object = {temperature, rate, mode}
            Dim modif As New System.Reflection.ParameterModifier(3)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetLastTempSetpoint", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            temperature = CDbl(func(0))
            rate = CDbl(func(1))
            mode = CInt(func(2))
            Return ret

        End Function
        ''' <summary>
        ''' Four by-reference outputs, filled by GetLastFieldSetpoint instead of GetFieldSetpoints.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer

            Dim func() As Object = {Field, Rate, Approach, Mode}
            Dim modif As New System.Reflection.ParameterModifier(4)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            modif(3) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetLastFieldSetpoint", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            Field = CDbl(func(0))
            Rate = CDbl(func(1))
            Approach = CInt(func(2))
            Mode = CInt(func(3))

            Return ret

        End Function

    End Class
    ''' <summary>
    ''' Adds functional-logger setup before logging, user-thermometer redirect calls, and the
    ''' Unused-to-Driven field mode mapping.
    ''' </summary>
    Friend Class DynaCool
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.new("QD.MULTIVU.DYNACOOL.1")
            NumLoggingPages = 3
        End Sub
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer

            If Mode = QDInstrumentBase.FieldMode.Unused Then
                Mode = QDInstrumentBase.FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)

        End Function

        ''' <summary>
        ''' A map path ending in BAS in any letter case, such as "x.bas", is first registered with
        ''' SetFunctionalLogger under ID 1. The calling thread is then blocked for five seconds
        ''' before the LOG command is sent. Any other path, including an empty one, goes straight to
        ''' the base method.
        ''' </summary>
        Public Overrides Sub StartLogging(ByVal LogRate_sec As Single, ByVal Action As LocalQDInstrumentClasses.LocalQDInstrument.LogFileAction, ByVal FilePathAndName As String, ByVal Title As String, ByVal Comment As String, Optional ByVal QMAPorQFUNCFilePathAndName As String = "")

            If Right(QMAPorQFUNCFilePathAndName, 3).ToUpper() = "BAS" Then
                SetFunctionalLogger(1, QMAPorQFUNCFilePathAndName)
                System.Threading.Thread.Sleep(5000)
            End If

            MyBase.StartLogging(LogRate_sec, Action, FilePathAndName, Title, Comment, QMAPorQFUNCFilePathAndName)

        End Sub


        ''' <summary>
        '''  StartLogging did not start the MSP functional logger.
        ''' </summary>
        '''
        Private Function SetFunctionalLogger(ByVal ID As UInteger, ByVal QFuncFileAndPath As String) As String
            ' The server's return value is converted to String, and StartLogging discards it.
            SetFunctionalLogger = CStr(CallByName(MultiVu, "SetFunctionalLogger", CallType.Method, ID, QFuncFileAndPath))
        End Function
        ''' <summary>
        ''' Registers a redirect keyed by USER_TEMP_KEY, passing 0, the thermometer ID twice and the
        ''' PID bank. StopUserTemp undoes it using the same key and 0.
        ''' </summary>
        Public Overrides Function StartUserTemp(ByVal ThermometerCOBID As UInteger, PIDBank As UInteger) As Integer
            Return CInt(CallByName(MultiVu, "RegisterRedirectEx", CallType.Method, USER_TEMP_KEY, 0, ThermometerCOBID, ThermometerCOBID, PIDBank))
        End Function

        Public Overrides Function StopUserTemp() As Integer
            Return CInt(CallByName(MultiVu, "UnRegisterRedirect", CallType.Method, USER_TEMP_KEY, 0))

        End Function
    End Class

    ''' <summary>
    ''' Adds vector field control in Cartesian and spherical form plus cryostat get and set; every
    ''' field setter maps Unused to Driven.
    ''' </summary>
    Friend Class OptiCool
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.new("QD.MULTIVU.OPTICOOL.1")
            NumLoggingPages = 3
        End Sub

        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer
            If Mode = QDInstrumentBase.FieldMode.Unused Then
                Mode = QDInstrumentBase.FieldMode.Driven
            End If
            Return MyBase.SetField(Field, Rate, Approach, Mode)
        End Function

        ''' <summary>
        ''' A direct pass-through apart from the mode mapping; the three components, rate and
        ''' approach reach the server unchanged.
        ''' </summary>
        Public Overrides Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer

            If Mode = QDInstrumentBase.FieldMode.Unused Then
                Mode = QDInstrumentBase.FieldMode.Driven
            End If
            Return CInt(CallByName(MultiVu, "SetFieldCartesian", CallType.Method, fieldX, fieldY, fieldZ, Rate, Approach, Mode))

        End Function

        Public Overrides Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer
            If Mode = QDInstrumentBase.FieldMode.Unused Then
                Mode = QDInstrumentBase.FieldMode.Driven
            End If
            Return CInt(CallByName(MultiVu, "SetFieldSpherical", CallType.Method, fieldMag, theta, phi, Rate, Approach, Mode))

        End Function

        ''' <summary>
        ''' Four by-reference outputs are read back from func; Status is converted to FieldStatus
        ''' from whatever integer the server writes.
        ''' </summary>
        Public Overrides Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As QDInstrumentBase.FieldStatus) As Integer
            Dim func() As Object = {fieldX, fieldY, fieldZ, Status}
            Dim modif As New System.Reflection.ParameterModifier(4)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            modif(3) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetFieldCartesian", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            fieldX = CDbl(func(0))
            fieldY = CDbl(func(1))
            fieldZ = CDbl(func(2))
            Status = CType(func(3), QDInstrumentBase.FieldStatus)
            Return ret

        End Function

        Public Overrides Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As QDInstrumentBase.FieldStatus) As Integer
            Dim func() As Object = {fieldMag, theta, phi, Status}
            Dim modif As New System.Reflection.ParameterModifier(4)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref
            modif(3) = True ' by ref
            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetFieldSpherical", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            fieldMag = CDbl(func(0))
            theta = CDbl(func(1))
            phi = CDbl(func(2))
            Status = CType(func(3), QDInstrumentBase.FieldStatus)
            Return ret

        End Function

        ''' <summary>
        ''' Status is returned as a raw Integer code, with no enum conversion.
        ''' </summary>
        Public Overrides Function GetCryostat(ByRef Status As Integer) As Integer
            Dim func() As Object = {Status}
            Dim modif As New System.Reflection.ParameterModifier(1)
            modif(0) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetCryostat", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            Status = CInt(func(0))
            Return ret
        End Function

        Public Overrides Function SetCryostat(ByVal Code As Integer) As Integer
            Return CInt(CallByName(MultiVu, "SetCryostat", CallType.Method, Code))
        End Function

    End Class

    ''' <summary>
    ''' Its server uses a different method set, so field and temperature calls map onto other server
    ''' methods and turn boolean results into return code 0 for success and 1 otherwise. Chamber
    ''' control is reported as unsupported.
    ''' </summary>
    Friend Class MPMS
        Inherits LocalQDInstrument

        ''' <summary>
        ''' The members take the default values 0, 1 and 2, which are the numbers SetField passes to
        ''' the server.
        ''' </summary>
        Private Enum MPMSFieldMode
            Oscillate
            NoOvershoot
            Hysteresis
        End Enum
        Public Sub New()
            ' There is no NumLoggingPages assignment, so the default of 3 applies.
            MyBase.new("QD.MultiVu.MPMS.EDC.1")
            ' the FieldCommand "FIELD 1234.5, 100, 1" needs 3 inputs and not 4.
        End Sub
        ''' <summary>
        ''' Rate is not sent. Mode Driven always yields Hysteresis; otherwise Approach decides, with
        ''' Linear, NoOvershoot and any unlisted approach all becoming NoOvershoot, and Oscillate
        ''' staying Oscillate. Example: Approach Oscillate with a non-Driven mode sends fmode 0.
        ''' </summary>
        Public Overrides Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.FieldApproach, ByVal Mode As QDInstrumentBase.FieldMode) As Integer


            Dim ret As Integer = 1
            Dim fmode As MPMSFieldMode

            Select Case Mode
                Case QDInstrumentBase.FieldMode.Driven
                    fmode = MPMSFieldMode.Hysteresis
                Case Else
                    Select Case Approach
                        Case QDInstrumentBase.FieldApproach.Linear
                            fmode = MPMSFieldMode.NoOvershoot
                        Case QDInstrumentBase.FieldApproach.NoOvershoot
                            fmode = MPMSFieldMode.NoOvershoot
                        Case QDInstrumentBase.FieldApproach.Oscillate
                            fmode = MPMSFieldMode.Oscillate
                        Case Else
                            fmode = MPMSFieldMode.NoOvershoot
                    End Select
            End Select

            Try
                ' The third argument is fixed at 1. A True result gives 0, while False or any
                ' exception leaves ret at 1.
                If CBool(CallByName(MultiVu, "SetField", CallType.Method, Field, fmode, 1)) Then ret = 0
            Catch e As Exception
                ' return error
            End Try

            Return ret

        End Function
        ''' <summary>
        ''' Field and stability come from two separate server calls; a nonzero stability flag maps
        ''' to StablePersistent and zero maps to MagnetUnknown. If the second call throws, Field is
        ''' already updated even though 1 is returned.
        ''' </summary>
        Public Overrides Function GetField(ByRef Field As Double, ByRef Status As QDInstrumentBase.FieldStatus) As Integer

            Try
                Field = CDbl(CallByName(MultiVu, "GetField", CallType.Method))
                If CallByName(MultiVu, "GetFieldStable", CallType.Method) <> 0 Then
                    Status = QDInstrumentBase.FieldStatus.StablePersistent
                Else
                    Status = QDInstrumentBase.FieldStatus.MagnetUnknown
                End If
                Return 0
            Catch e As Exception
                Return 1
            End Try

        End Function
        ''' <summary>
        ''' Approach is ignored; only temperature and rate reach the server, and a True result maps
        ''' to 0.
        ''' </summary>
        Public Overrides Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As QDInstrumentBase.TemperatureApproach) As Integer
            Dim ret As Integer = 1
            Try
                If CBool(CallByName(MultiVu, "SetTemp", CallType.Method, Temperature, Rate)) Then ret = 0
            Catch e As Exception
                ' return error
            End Try
            Return ret

        End Function
        ''' <summary>
        ''' A nonzero GetTempDone means Stable and zero means TemperatureUnknown. If GetSysTemp
        ''' succeeds but the second call throws, Temperature is already updated even though 1 is
        ''' returned.
        ''' </summary>
        Public Overrides Function GetTemperature(ByRef Temperature As Double, ByRef Status As QDInstrumentBase.TemperatureStatus) As Integer
            Try
                Temperature = CDbl(CallByName(MultiVu, "GetSysTemp", CallType.Method))
                If CallByName(MultiVu, "GetTempDone", CallType.Method) <> 0 Then
                    Status = QDInstrumentBase.TemperatureStatus.Stable
                Else
                    Status = QDInstrumentBase.TemperatureStatus.TemperatureUnknown
                End If
                Return 0
            Catch e As Exception
                Return 1
            End Try

        End Function

        ''' <summary>
        ''' Chamber commands are not forwarded; the method always returns 1.
        ''' </summary>
        Public Overrides Function SetChamber(ByVal Code As QDInstrumentBase.ChamberCommand) As Integer
            Return 1

        End Function
        ''' <summary>
        ''' Reports ChamberUnknown with code 1 without any server call.
        ''' </summary>
        Public Overrides Function GetChamber(ByRef Status As QDInstrumentBase.ChamberStatus) As Integer
            Status = QDInstrumentBase.ChamberStatus.ChamberUnknown
            Return 1
        End Function
        ''' <summary>
        ''' The chamber flag is always passed as False, whatever the caller asks, matching a
        ''' GetChamber that here always reports ChamberUnknown.
        ''' </summary>
        Public Overrides Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
            Return MyBase.WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, False)
        End Function

    End Class
    ''' <summary>
    ''' Uses the server's GetLastTempSetpoint, GetFieldLimits and GetChamberPressure methods in
    ''' place of the base names, and reports field setpoints as unsupported.
    ''' </summary>
    Friend Class SVSM
        Inherits LocalQDInstrument

        Public Sub New()
            MyBase.new("QD.MULTIVU.MPMS3.1")
            NumLoggingPages = 3
        End Sub
        Public Overrides Function GetTemperatureSetpoints(ByRef temperature As Double, ByRef rate As Double, ByRef mode As Integer) As Integer


            Dim func() As Object = {temperature, rate, mode}
            Dim modif As New System.Reflection.ParameterModifier(3)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetLastTempSetpoint", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            temperature = CDbl(func(0))
            rate = CDbl(func(1))
            mode = CInt(func(2))

            Return ret

        End Function
        ''' <summary>
        ''' Returns 1 without contacting the server and leaves all four outputs as they were passed
        ''' in.
        ''' </summary>
        Public Overrides Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
            Return 1
        End Function
        Public Overrides Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
            Dim func() As Object = {MaxField, MinRate, MaxRate}
            Dim modif As New System.Reflection.ParameterModifier(3)
            modif(0) = True ' by ref
            modif(1) = True ' by ref
            modif(2) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetFieldLimits", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            MaxField = CDbl(func(0))
            MinRate = CDbl(func(1))
            MaxRate = CDbl(func(2))

            Return ret
        End Function

        Public Overrides Function GetPressure(ByRef pressure As Double, ByRef units As Integer) As Integer

            Dim func() As Object = {pressure, units}
            Dim modif As New System.Reflection.ParameterModifier(2)
            modif(0) = True ' by ref
            modif(1) = True ' by ref

            Dim ret As Integer = CInt(MultiVu.GetType.InvokeMember("GetChamberPressure", BindingFlags.InvokeMethod, Nothing, (MultiVu), func, {modif}, Nothing, Nothing))
            pressure = CDbl(func(0))
            units = CInt(func(1))

            Return ret

        End Function

    End Class

    ''' <summary>
    ''' Raised by LocalQDInstrument.New when the COM server cannot be created; it carries only the
    ''' message text.
    ''' </summary>
    Public Class OLEException
        Inherits ApplicationException
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class

End Module
