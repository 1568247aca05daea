' STAND-IN, NOT THE REAL MULTIVU: MultiVu is the host program that drives the instrument, reached
' on Windows as a COM automation server by its ProgId. There is no COM off Windows, so the build
' compiles these classes into the program itself, where CreateObject finds them by their ProgId
' attribute. They answer only the calls that LocalQDInstrumentClasses makes, from the setpoints
' they were given: a setpoint is read back at once as the present value with a settled status.
' Limits are fixed figures of this stand-in.
Imports System.Runtime.InteropServices
Imports PelroZo.QDInstrumentServer.QDInstrumentBase

''' <summary>
''' What every MultiVu type answers.
''' </summary>
Public MustInherit Class StandInMultiVu

    Public Const MIN_TEMP As Double = 1.8
    Public Const MAX_TEMP As Double = 400.0
    Public Const MIN_TEMP_RATE As Double = 0.01
    Public Const MAX_TEMP_RATE As Double = 20.0
    Public Const MAX_FIELD As Double = 90000.0
    Public Const MIN_FIELD_RATE As Double = 1.0
    Public Const MAX_FIELD_RATE As Double = 200.0

    Protected Temperature As Double = 300.0
    Protected TempRate As Double = 10.0
    Protected TempApproach As TemperatureApproach = TemperatureApproach.FastSettle
    Protected Field As Double = 0.0
    Protected FieldRate As Double = 100.0
    Protected FieldApproachMode As FieldApproach = FieldApproach.Linear
    Protected FieldModeSet As FieldMode = FieldMode.Persistent
    Protected Chamber As ChamberStatus = ChamberStatus.Sealed
    Protected Positions As New Dictionary(Of String, Double)
    Protected LastAxis As String = ""
    Private ReadOnly Started As DateTime = DateTime.Now

    ''' <summary>Every command that SequenceMeasure was sent, LOG commands among them.</summary>
    Public ReadOnly SequenceCommands As New List(Of String)
    Public LastGraph As String = ""

    ''' <summary>
    ''' Rate and Approach are only stored for the setpoint queries here, whereas the real MultiVu
    ''' uses them to ramp the temperature toward the setpoint.
    ''' </summary>
    Public Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer
        If Temperature < MIN_TEMP Or Temperature > MAX_TEMP Then Return 1
        Me.Temperature = Temperature
        TempRate = Rate
        TempApproach = Approach
        Return 0
    End Function

    Public Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer
        Temperature = Me.Temperature
        Status = TemperatureStatus.Stable
        Return 0
    End Function

    Public Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        If Math.Abs(Field) > MAX_FIELD Then Return 1
        Me.Field = Field
        FieldRate = Rate
        FieldApproachMode = Approach
        FieldModeSet = Mode
        Return 0
    End Function

    Public Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer
        Field = Me.Field
        Status = SettledFieldStatus()
        Return 0
    End Function

    Protected Function SettledFieldStatus() As FieldStatus
        If FieldModeSet = FieldMode.Persistent Then Return FieldStatus.StablePersistent
        Return FieldStatus.StableDriven
    End Function

    Public Function SetChamber(ByVal Code As ChamberCommand) As Integer
        Select Case Code
            Case ChamberCommand.Seal
                Chamber = ChamberStatus.Sealed
            Case ChamberCommand.PurgeAndSeal
                Chamber = ChamberStatus.PurgedAndSealed
            Case ChamberCommand.VentAndSeal
                Chamber = ChamberStatus.VentedAndSealed
            Case ChamberCommand.PumpContinuous
                Chamber = ChamberStatus.PumpContinuous
            Case ChamberCommand.VentContinuous
                Chamber = ChamberStatus.VentContinuous
            Case ChamberCommand.HighVacuum
                Chamber = ChamberStatus.HighVac
            Case Else
                Return 1
        End Select
        Return 0
    End Function

    Public Function GetChamber(ByRef Status As ChamberStatus) As Integer
        Status = Chamber
        Return 0
    End Function

    ''' <summary>Torr: pumped states read a vacuum, the others atmosphere.</summary>
    Protected Function Pressure() As Double
        Select Case Chamber
            Case ChamberStatus.HighVac, ChamberStatus.PumpContinuous
                Return 0.001
            Case ChamberStatus.PurgedAndSealed
                Return 5.0
            Case Else
                Return 760.0
        End Select
    End Function

    Public Function GetPressure(ByRef Pressure As Double, ByRef Units As Integer) As Integer
        Pressure = Me.Pressure()
        Units = 0
        Return 0
    End Function

    ''' <summary>
    ''' Speed and Mode are ignored in this stub, whereas the real MultiVu moves the axis at the
    ''' given speed.
    ''' </summary>
    Public Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer
        Positions(Axis) = Position
        LastAxis = Axis
        Return 0
    End Function

    ''' <summary>An axis that was never moved rests at 0.</summary>
    Public Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer
        If Not Positions.TryGetValue(Axis, Position) Then Position = 0.0
        Status = PositionStatus.AtTarget
        Return 0
    End Function

    Public Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
        Temperature = Me.Temperature
        Rate = TempRate
        Approach = TempApproach
        Return 0
    End Function

    Public Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
        Field = Me.Field
        Rate = FieldRate
        Approach = FieldApproachMode
        Mode = FieldModeSet
        Return 0
    End Function

    Public Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        MinTemp = MIN_TEMP
        MaxTemp = MAX_TEMP
        MinRate = MIN_TEMP_RATE
        MaxRate = MAX_TEMP_RATE
        Return 0
    End Function

    Public Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        MaxField = MAX_FIELD
        MinRate = MIN_FIELD_RATE
        MaxRate = MAX_FIELD_RATE
        Return 0
    End Function

    ''' <summary>Every thermometer reads the sample temperature.</summary>
    Public Function GetDiagTemp(ByVal ThermometerNumber As Integer, ByRef Temperature As Double) As Integer
        ' The real MultiVu reads the thermometer whose number it is given; this stub ignores
        ' ThermometerNumber.
        Temperature = Me.Temperature
        Return 0
    End Function

    ''' <summary>The MultiVu clock: seconds since this stand-in was created.</summary>
    Public Function GetTimeStamp() As Double
        Return (DateTime.Now - Started).TotalSeconds
    End Function

    Public Function DisplayGraph(ByVal OptionHandle As Integer, ByVal DataFilePath As String) As Integer
        ' In this stub an existing file is only remembered in LastGraph, whereas the real MultiVu
        ' opens a graph of the data file.
        If Not System.IO.File.Exists(DataFilePath) Then Return 1
        LastGraph = DataFilePath
        Return 0
    End Function

    Public Function SequenceMeasure(ByVal Command As String) As Integer
        ' Commands are only recorded in this stub, whereas the real MultiVu carries them out.
        SequenceCommands.Add(Command)
        Return 0
    End Function

    ''' <summary>VersaLab and SVSM read their setpoints under this name.</summary>
    Public Function GetLastTempSetpoint(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer
        Return GetTemperatureSetpoints(Temperature, Rate, Approach)
    End Function

End Class

<ProgId("QD.MULTIVU.PPMS.1")> _
Public Class StandInPPMS
    Inherits StandInMultiVu

    ''' <summary>Data item bits of module 0.</summary>
    Public Const TEMPERATURE_BIT As Integer = 2, FIELD_BIT As Integer = 4, POSITION_BIT As Integer = 8, PRESSURE_BIT As Integer = 524288

    ''' <summary>Answers the queries that PPMS sends; any other command is refused.</summary>
    Public Function SendPpmsCommand(ByVal Command As String, ByRef Reply As Object, ByRef ErrorReply As Object, ByVal Device As Integer, ByVal Timeout As Double) As Integer
        ' Device and Timeout are ignored and only the queries below get a reply, whereas the real
        ' MultiVu passes any command on to the PPMS controller.
        Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ErrorReply = ""
        Select Case Command.Trim().ToUpperInvariant()
            Case "TEMP?"
                Reply = String.Format(invariant, "{0},{1},{2}", Temperature, TempRate, CInt(TempApproach))
            Case "FIELD?"
                Reply = String.Format(invariant, "{0},{1},{2},{3}", Field, FieldRate, CInt(FieldApproachMode), CInt(FieldModeSet))
            Case "TEMPLIM?"
                Reply = String.Format(invariant, "{0},{1},{2},{3}", MAX_TEMP, MIN_TEMP, MAX_TEMP_RATE, MIN_TEMP_RATE)
            Case "$LIMITS? FIELD 1"
                Reply = String.Format(invariant, "{0},{1}", -MAX_FIELD, MAX_FIELD)
            Case "$LIMITS? FIELD 2"
                Reply = String.Format(invariant, "{0},{1}", MIN_FIELD_RATE, MAX_FIELD_RATE)
            Case "GETDAT? " & PRESSURE_BIT
                Reply = String.Format(invariant, "{0},{1},{2}", PRESSURE_BIT, GetTimeStamp(), Pressure())
            Case Else
                Reply = ""
                ErrorReply = "Unknown command: " & Command
                Return 1
        End Select
        Return 0
    End Function

    ''' <summary>Answers "channel,fast,item,time" for the items kept in module 0.</summary>
    Public LastMask, LastModule As Integer

    Public Function GetPpmsData(ByVal Mask As Integer, ByRef Data As Object, ByVal Fast As Integer, ByVal ModuleNumber As Integer, ByVal Reserved As Integer) As Integer
        Dim item As Double
        Data = ""
        LastMask = Mask
        LastModule = ModuleNumber
        If ModuleNumber <> 0 Then Return 1
        Select Case Mask
            Case TEMPERATURE_BIT
                item = Temperature
            Case FIELD_BIT
                item = Field
            Case POSITION_BIT
                GetPosition(LastAxis, item, PositionStatus.PositionUnknown)
            Case PRESSURE_BIT
                item = Pressure()
            Case Else
                Return 1
        End Select
        Data = String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}", Mask, Fast, item, GetTimeStamp())
        Return 0
    End Function

End Class

<ProgId("QD.MULTIVU.VERSALAB.1")> _
Public Class StandInVersaLab
    Inherits StandInMultiVu

    Public Function GetLastFieldSetpoint(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer
        Return GetFieldSetpoints(Field, Rate, Approach, Mode)
    End Function

End Class

<ProgId("QD.MULTIVU.DYNACOOL.1")> _
Public Class StandInDynaCool
    Inherits StandInMultiVu

    Public FunctionalLogger As String = ""
    ''' <summary>Redirect keys registered, with the thermometer each one names.</summary>
    Public ReadOnly Redirects As New Dictionary(Of UInteger, UInteger)

    Public Function SetFunctionalLogger(ByVal ID As UInteger, ByVal FileAndPath As String) As String
        FunctionalLogger = FileAndPath
        Return FileAndPath
    End Function

    Public Function RegisterRedirectEx(ByVal Key As UInteger, ByVal Reserved As Integer, ByVal SourceCOBID As UInteger, ByVal TargetCOBID As UInteger, ByVal PIDBank As UInteger) As Integer
        Redirects(Key) = SourceCOBID
        Return 0
    End Function

    Public Function UnRegisterRedirect(ByVal Key As UInteger, ByVal Reserved As Integer) As Integer
        If Redirects.Remove(Key) Then Return 0
        Return 1
    End Function

End Class

<ProgId("QD.MULTIVU.OPTICOOL.1")> _
Public Class StandInOptiCool
    Inherits StandInMultiVu

    Private FieldX, FieldY, FieldZ As Double
    Private Cryostat As Integer

    Public Function SetFieldCartesian(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        If Math.Sqrt(X * X + Y * Y + Z * Z) > MAX_FIELD Then Return 1
        FieldX = X
        FieldY = Y
        FieldZ = Z
        Return SetField(Z, Rate, Approach, Mode)
    End Function

    Public Function SetFieldSpherical(ByVal Magnitude As Double, ByVal Theta As Double, ByVal Phi As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        Return SetFieldCartesian(Magnitude * Math.Sin(Theta) * Math.Cos(Phi), Magnitude * Math.Sin(Theta) * Math.Sin(Phi), Magnitude * Math.Cos(Theta), Rate, Approach, Mode)
    End Function

    Public Function GetFieldCartesian(ByRef X As Double, ByRef Y As Double, ByRef Z As Double, ByRef Status As FieldStatus) As Integer
        X = FieldX
        Y = FieldY
        Z = FieldZ
        Status = SettledFieldStatus()
        Return 0
    End Function

    Public Function GetFieldSpherical(ByRef Magnitude As Double, ByRef Theta As Double, ByRef Phi As Double, ByRef Status As FieldStatus) As Integer
        Magnitude = Math.Sqrt(FieldX * FieldX + FieldY * FieldY + FieldZ * FieldZ)
        Theta = If(Magnitude = 0, 0.0, Math.Acos(FieldZ / Magnitude))
        Phi = Math.Atan2(FieldY, FieldX)
        If Phi < 0 Then Phi += 2 * Math.PI
        Status = SettledFieldStatus()
        Return 0
    End Function

    Public Function SetCryostat(ByVal Code As Integer) As Integer
        Cryostat = Code
        Return 0
    End Function

    Public Function GetCryostat(ByRef Status As Integer) As Integer
        Status = Cryostat
        Return 0
    End Function

End Class

<ProgId("QD.MULTIVU.MPMS3.1")> _
Public Class StandInSVSM
    Inherits StandInMultiVu

    Public Function GetFieldLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer
        Return GetMagnetLimits(MaxField, MinRate, MaxRate)
    End Function

    Public Function GetChamberPressure(ByRef Pressure As Double, ByRef Units As Integer) As Integer
        Return GetPressure(Pressure, Units)
    End Function

End Class

''' <summary>MPMS's own members answer truth values and plain readings.</summary>
<ProgId("QD.MultiVu.MPMS.EDC.1")> _
Public Class StandInMPMS
    Inherits StandInMultiVu

    Public MPMSFieldMode As Integer

    Public Overloads Function SetField(ByVal Field As Double, ByVal Mode As Integer, ByVal Wait As Integer) As Boolean
        MPMSFieldMode = Mode
        Return SetField(Field, FieldRate, FieldApproachMode, FieldMode.Persistent) = 0
    End Function

    Public Overloads Function GetField() As Double
        Return Field
    End Function

    Public Function GetFieldStable() As Boolean
        ' Always True in this stub, whereas the real MultiVu reports whether the field has
        ' settled.
        Return True
    End Function

    Public Function SetTemp(ByVal Temperature As Double, ByVal Rate As Double) As Boolean
        Return SetTemperature(Temperature, Rate, TempApproach) = 0
    End Function

    Public Function GetSysTemp() As Double
        Return Temperature
    End Function

    Public Function GetTempDone() As Boolean
        ' Always True in this stub, whereas the real MultiVu reports whether the temperature has
        ' reached its setpoint.
        Return True
    End Function

End Class
