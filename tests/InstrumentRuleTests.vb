Imports PelroZo.QDInstrumentServer.QDInstrumentBase
Imports PelroZo.QDInstrumentServer.LocalQDInstrumentClasses

''' <summary>PPMS whose terminal gives the replies it is handed, for the parsing rules.</summary>
Friend Class RepliedPPMS
    Inherits PPMS

    ''' <summary>
    ''' Keyed by the exact command text; a command with no entry makes the indexer throw
    ''' KeyNotFoundException rather than reply.
    ''' </summary>
    Public ReadOnly Replies As New Dictionary(Of String, String)

    Public Overrides Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
        PpmsReply = Replies(PpmsCommand)
        Return 0
    End Function
End Class

''' <summary>PPMS whose readings have the statuses it is handed, for the wait rules.</summary>
Friend Class StatusPPMS
    Inherits PPMS

    ''' <summary>
    ''' The defaults are all settled states, so a test changes one field and only that condition can
    ''' fail.
    ''' </summary>
    Public Temperature As TemperatureStatus = TemperatureStatus.Stable
    Public Field As FieldStatus = FieldStatus.StablePersistent
    Public Position As PositionStatus = PositionStatus.AtTarget
    Public Chamber As ChamberStatus = ChamberStatus.Sealed

    ''' <summary>
    ''' Only the status is set; value keeps whatever the caller passed in.
    ''' </summary>
    Public Overrides Function GetTemperature(ByRef value As Double, ByRef Status As TemperatureStatus) As Integer
        Status = Temperature
        Return 0
    End Function
    Public Overrides Function GetField(ByRef value As Double, ByRef Status As FieldStatus) As Integer
        Status = Field
        Return 0
    End Function
    Public Overrides Function GetPosition(ByVal Axis As String, ByRef value As Double, ByRef Status As PositionStatus) As Integer
        Status = Position
        Return 0
    End Function
    Public Overrides Function GetChamber(ByRef Status As ChamberStatus) As Integer
        Status = Chamber
        Return 0
    End Function
End Class

''' <summary>The rules that the service operations rest on, through the instrument classes.</summary>
Public Class InstrumentRuleTests

    <Fact>
    Public Sub ServiceFallsBackToPPMSForAnUnknownType()
        Dim service As New QDInstrumentService
        Dim shown As String = Nothing
        AddHandler service.MultiVuConnected, Sub(e, args) shown = args.MessageString
        ' A client cannot send an undefined enum value, so the service is called directly; outside a
        ' WCF call there is no operation context, and the call fails once the instrument is chosen.
        Assert.Throws(Of NullReferenceException)(Function() service.SetMultiVuType(CType(42, QDInstrumentType)))
        ' MultiVuConnected is raised before the failure, so the PPMS fallback shows in the message
        ' even though the call throws.
        Assert.Equal("PPMS", shown)
        service.ReleaseMultiVu()
    End Sub

    <Fact>
    Public Sub MPMSFieldModeIsHysteresisWhenDrivenAndOscillateOnlyForTheOscillateApproach()
        Dim instrument As New MPMS
        Dim standIn As StandInMPMS = CType(instrument.GetComReference(), StandInMPMS)
        ' Expected MPMSFieldMode: 2 for Oscillate with Driven, 0 for Oscillate with Persistent,
        ' and 1 for Linear and NoOvershoot whatever the mode.
        For Each c In {(FieldApproach.Oscillate, FieldMode.Driven, 2), (FieldApproach.Oscillate, FieldMode.Persistent, 0),
                       (FieldApproach.Linear, FieldMode.Persistent, 1), (FieldApproach.NoOvershoot, FieldMode.Unused, 1)}
            Assert.Equal(0, instrument.SetField(10, 5, c.Item1, c.Item2))
            Assert.Equal(c.Item3, standIn.MPMSFieldMode)
        Next
        instrument.Release()
    End Sub

    <Fact>
    Public Sub UnusedFieldModeBecomesDriven()
        Dim field, rate, x, y, z As Double
        Dim approach, mode As Integer
        Dim status As FieldStatus
        For Each instrument As LocalQDInstrument In {New VersaLab, New DynaCool, New OptiCool}
            ' FieldMode.Unused must be stored as Driven by VersaLab, DynaCool and OptiCool, as
            ' GetFieldSetpoints then shows.
            Assert.Equal(0, instrument.SetField(100, 10, FieldApproach.Linear, FieldMode.Unused))
            Assert.Equal(0, instrument.GetFieldSetpoints(field, rate, approach, mode))
            Assert.Equal(FieldMode.Driven, CType(mode, FieldMode))
        Next
        Dim optiCool As New OptiCool
        ' After Unused the OptiCool MultiVu object holds Driven, so its settled status reads
        ' StableDriven, not StablePersistent.
        Assert.Equal(0, optiCool.SetFieldCartesian(1, 2, 3, 10, FieldApproach.Linear, FieldMode.Unused))
        optiCool.GetFieldCartesian(x, y, z, status)
        Assert.Equal(FieldStatus.StableDriven, status)
        ' Setting Persistent back first means the spherical check can pass only if
        ' SetFieldSpherical itself turns Unused into Driven.
        optiCool.SetField(0, 10, FieldApproach.Linear, FieldMode.Persistent)
        ' Theta 0 puts the whole magnitude of 1 on z.
        Assert.Equal(0, optiCool.SetFieldSpherical(1, 0, 0, 10, FieldApproach.Linear, FieldMode.Unused))
        optiCool.GetFieldSpherical(x, y, z, status)
        Assert.Equal(FieldStatus.StableDriven, status)
    End Sub

    <Fact>
    Public Sub PPMSShortRepliesGiveNaNAndOne()
        Dim instrument As New RepliedPPMS
        Dim a, b, c, d As Double
        Dim approach, mode As Integer
        ' The TEMPLIM? reply lists the maximum before the minimum, so 400,1.8 gives a minimum of
        ' 1.8 and a maximum of 400; both rate fields are missing, so they read NaN and the call
        ' returns 1.
        instrument.Replies("TEMPLIM?") = "400,1.8"
        Assert.Equal(1, instrument.GetTempLimits(a, b, c, d))
        Assert.Equal({1.8, 400.0}, {a, b})
        Assert.True(Double.IsNaN(c) And Double.IsNaN(d))
        ' A FIELD? reply holding only the field fills it and leaves the rate NaN, again returning
        ' 1.
        instrument.Replies("FIELD?") = "5000"
        Assert.Equal(1, instrument.GetFieldSetpoints(a, b, approach, mode))
        Assert.Equal(5000.0, a)
        Assert.True(Double.IsNaN(b))
        ' An empty TEMP? reply gives NaN for the temperature and -1 for the approach.
        instrument.Replies("TEMP?") = ""
        Assert.Equal(1, instrument.GetTemperatureSetpoints(a, b, approach))
        Assert.True(Double.IsNaN(a))
        Assert.Equal(-1, approach)
        ' The maximum field comes from the second value of $LIMITS? FIELD 1 and both rates from
        ' $LIMITS? FIELD 2; one rate short gives NaN and 1, both present give 0.
        instrument.Replies("$LIMITS? FIELD 1") = "-90000,90000"
        instrument.Replies("$LIMITS? FIELD 2") = "2"
        Assert.Equal(1, instrument.GetMagnetLimits(a, b, c))
        Assert.Equal(90000.0, a)
        Assert.Equal(2.0, b)
        Assert.True(Double.IsNaN(c))
        instrument.Replies("$LIMITS? FIELD 2") = "2,300"
        Assert.Equal(0, instrument.GetMagnetLimits(a, b, c))
        Assert.Equal({90000.0, 2.0, 300.0}, {a, b, c})
        instrument.Release()
    End Sub

    <Fact>
    Public Sub PPMSItemChannelPicksModuleAndBit()
        Dim instrument As New PPMS
        Dim standIn As StandInPPMS = CType(instrument.GetComReference(), StandInPPMS)
        Dim result As Double
        ' Item n goes to module n \ 32 with mask 2 ^ (n Mod 32): 3 gives module 0 and mask 8, 40
        ' gives module 1 and 256, 66 gives module 2 and 4.
        For Each c In {(3, 0, 8), (31 + 9, 1, 256), (64 + 2, 2, 4)}
            instrument.GetPPMSItem(c.Item1, result, False)
            Assert.Equal((c.Item2, c.Item3), (standIn.LastModule, standIn.LastMask))
        Next
        ' The PPMS MultiVu class answers only module 0, so item 66 in module 2 is refused, the
        ' call returns 1 and the result is NaN.
        Assert.Equal(1, instrument.GetPPMSItem(66, result, False))
        Assert.True(Double.IsNaN(result))
        instrument.Release()
    End Sub

    <Fact>
    Public Sub WaitConditionHoldsOnlyForSettledStates()
        Dim instrument As New StatusPPMS
        ' Every value of each enum is tried: only Stable passes for temperature, StablePersistent
        ' or StableDriven for field, and AtTarget for position.
        For Each s As TemperatureStatus In [Enum].GetValues(GetType(TemperatureStatus))
            instrument.Temperature = s
            Assert.Equal(s = TemperatureStatus.Stable, instrument.WaitConditionReached(True, False, False, False))
        Next
        For Each s As FieldStatus In [Enum].GetValues(GetType(FieldStatus))
            instrument.Field = s
            Assert.Equal(s = FieldStatus.StablePersistent Or s = FieldStatus.StableDriven, instrument.WaitConditionReached(False, True, False, False))
        Next
        For Each s As PositionStatus In [Enum].GetValues(GetType(PositionStatus))
            instrument.Position = s
            Assert.Equal(s = PositionStatus.AtTarget, instrument.WaitConditionReached(False, False, True, False))
        Next
        ' Any chamber state outside these six must fail the condition.
        Dim settled As ChamberStatus() = {ChamberStatus.PurgedAndSealed, ChamberStatus.VentedAndSealed, ChamberStatus.Sealed,
                                          ChamberStatus.HighVac, ChamberStatus.PumpContinuous, ChamberStatus.VentContinuous}
        For Each s As ChamberStatus In [Enum].GetValues(GetType(ChamberStatus))
            instrument.Chamber = s
            Assert.Equal(settled.Contains(s), instrument.WaitConditionReached(False, False, False, True))
        Next
        ' With no condition asked for, the wait is reached at once.
        Assert.True(instrument.WaitConditionReached(False, False, False, False))
        instrument.Release()
    End Sub

End Class
