Imports PelroZo.QDInstrumentServer.QDInstrumentBase
Imports PelroZo.QDInstrumentServer.LocalQDInstrumentClasses

''' <summary>An instrument whose MultiVu is not there.</summary>
Friend Class AbsentInstrument
    Inherits LocalQDInstrument

    ''' <summary>
    ''' No class answers to this ProgId, so constructing the instrument fails to connect; the first
    ''' test expects an OLEException here.
    ''' </summary>
    Public Sub New()
        MyBase.New("QD.MULTIVU.ABSENT.1")
    End Sub
End Class

''' <summary>The calls that other code makes on the program's public classes.</summary>
Public Class CodeCallTests

    ''' <summary>
    ''' Casting the COM reference to StandInMultiVu lets a test read the setpoints and commands an
    ''' instrument passed to its MultiVu object.
    ''' </summary>
    Private Shared Function StandIn(ByVal instrument As LocalQDInstrument) As StandInMultiVu
        Return CType(instrument.GetComReference(), StandInMultiVu)
    End Function

    <Fact>
    Public Sub SingletonGivesAnInstrumentOfEachTypeAndRefusesAnAbsentMultiVu()
        Dim expected As New Dictionary(Of QDInstrumentType, Type) From {
            {QDInstrumentType.PPMS, GetType(PPMS)}, {QDInstrumentType.VersaLab, GetType(VersaLab)},
            {QDInstrumentType.DynaCool, GetType(DynaCool)}, {QDInstrumentType.SVSM, GetType(SVSM)},
            {QDInstrumentType.OptiCool, GetType(OptiCool)}}
        Dim temperature As Double, status As TemperatureStatus
        For Each pair In expected
            ' Instance() must return the object InstanceOfType just made, and a 20 K setpoint must
            ' read back as 20 through it.
            Dim instrument As LocalQDInstrument = QDInstSingleton.InstanceOfType(pair.Key)
            Assert.IsType(pair.Value, instrument)
            Assert.Same(instrument, QDInstSingleton.Instance())
            Assert.Equal(0, instrument.SetTemperature(20, 1, TemperatureApproach.FastSettle))
            Assert.Equal(0, instrument.GetTemperature(temperature, status))
            Assert.Equal(20.0, temperature)
        Next
        ' Building the instrument inside the lambda lets Assert.Throws catch the constructor's
        ' exception.
        Dim ex As OLEException = Assert.Throws(Of OLEException)(Function() New AbsentInstrument)
        Assert.Equal("Failed to connect to OLE server QD.MULTIVU.ABSENT.1.", ex.Message)
    End Sub

    <Fact>
    Public Sub SingletonReplacesTheInstrumentOnATypeChange()
        Dim first As LocalQDInstrument = QDInstSingleton.InstanceOfType(QDInstrumentType.DynaCool)
        first.SetTemperature(50, 1, TemperatureApproach.FastSettle)
        ' Switching to VersaLab must give a new MultiVu object: the second instrument reads 300,
        ' the temperature a fresh object starts at, not the 50 sent to the first.
        Dim second As LocalQDInstrument = QDInstSingleton.InstanceOfType(QDInstrumentType.VersaLab)
        Assert.IsType(Of VersaLab)(second)
        Assert.NotSame(StandIn(first), StandIn(second))
        Assert.Same(second, QDInstSingleton.Instance())
        Dim temperature As Double, status As TemperatureStatus
        second.GetTemperature(temperature, status)
        Assert.Equal(300.0, temperature)
        ' An undefined type value such as 42 must give a PPMS.
        Assert.IsType(Of PPMS)(QDInstSingleton.InstanceOfType(CType(42, QDInstrumentType)))
    End Sub

    <Fact>
    Public Sub LoggingSendsTheLogCommandsAndDynaCoolLoadsItsFunctionalLoggerFirst()
        Dim ppms As New PPMS
        ' The expected text shows AppendToFile as 2 after LOG 0, then the first argument, a
        ' doubled space, four fields of 4294967295 (UInteger.MaxValue), the quoted path, title and
        ' comment, and an empty quoted last field; StopLogging adds LOG 1 ''.
        ppms.StartLogging(1, LocalQDInstrument.LogFileAction.AppendToFile, "C:\data\run.dat", "Run", "cool down")
        ppms.StopLogging()
        Assert.Equal({"LOG 0 2 1  4294967295 4294967295 4294967295 4294967295 'C:\data\run.dat' 'Run' 'cool down' ''", "LOG 1 ''"},
                     StandIn(ppms).SequenceCommands)

        Dim dynaCool As New DynaCool
        Dim standInDynaCool As StandInDynaCool = CType(dynaCool.GetComReference(), StandInDynaCool)
        ' For DynaCool, CreateNewFileVersion gives 1, only three 4294967295 fields appear, and the
        ' .BAS file both ends the command and reaches SetFunctionalLogger.
        dynaCool.StartLogging(2, LocalQDInstrument.LogFileAction.CreateNewFileVersion, "run.dat", "T", "C", "logger.BAS")
        Assert.Equal("logger.BAS", standInDynaCool.FunctionalLogger)
        Assert.Equal({"LOG 0 1 2  4294967295 4294967295 4294967295 'run.dat' 'T' 'C' 'logger.BAS'"}, standInDynaCool.SequenceCommands)
    End Sub

    <Fact>
    Public Sub LoggingWithoutABasFileLoadsNoFunctionalLogger()
        Dim dynaCool As New DynaCool
        ' UseCurrentFile gives 0, and the .qmap file still ends the command but sets no functional
        ' logger.
        dynaCool.StartLogging(1, LocalQDInstrument.LogFileAction.UseCurrentFile, "run.dat", "T", "C", "method.qmap")
        Assert.Equal("", CType(dynaCool.GetComReference(), StandInDynaCool).FunctionalLogger)
        Assert.Equal({"LOG 0 0 1  4294967295 4294967295 4294967295 'run.dat' 'T' 'C' 'method.qmap'"}, StandIn(dynaCool).SequenceCommands)
    End Sub

    <Fact>
    Public Sub ExtraReadingsAnswerThroughMultiVu()
        Dim pressure, value, stamp, later As Double
        Dim units As Integer
        Dim ppms As New PPMS
        ppms.SetChamber(ChamberCommand.HighVacuum)
        Assert.Equal(0, ppms.GetPressure(pressure, units))
        Assert.Equal(0.001, pressure)
        Assert.Equal(0, ppms.GetPressureEx(pressure, units, stamp))
        Assert.True(stamp > 0)
        ppms.SetTemperature(42, 1, TemperatureApproach.FastSettle)
        Assert.Equal(0, ppms.GetDiagTemp(1, value))
        Assert.Equal(42.0, value)

        Dim svsm As New SVSM
        svsm.SetChamber(ChamberCommand.PurgeAndSeal)
        Assert.Equal(0, svsm.GetPressure(pressure, units))
        Assert.Equal(5.0, pressure)
        svsm.SetTemperature(80, 1, TemperatureApproach.FastSettle)
        ' CType(Nothing, ...) is not a variable, so VB passes a temporary ByRef and the status
        ' that comes back is dropped; only the value and the stamp are checked.
        Assert.Equal(0, svsm.GetTemperatureEx(value, CType(Nothing, TemperatureStatus), stamp))
        Assert.Equal(80.0, value)
        Assert.Equal(0, svsm.GetFieldEx(value, CType(Nothing, FieldStatus), later))
        Assert.True(later >= stamp)
        Dim chamber As ChamberStatus
        Assert.Equal(0, svsm.GetChamberEx(chamber, stamp))
        Assert.Equal(ChamberStatus.PurgedAndSealed, chamber)
        Assert.Equal(0, svsm.GetDiagTemp(3, value))
        Assert.Equal(80.0, value)

        ' GetTempFileName creates an empty file, so DisplayGraph finds it and returns 0, while the
        ' same name plus .missing does not exist and gives 1.
        Dim graph As String = IO.Path.GetTempFileName()
        Assert.Equal(0, svsm.DisplayGraph(1, graph))
        Assert.Equal(graph, StandIn(svsm).LastGraph)
        Assert.Equal(1, svsm.DisplayGraph(1, graph & ".missing"))
        IO.File.Delete(graph)

        Dim dynaCool As New DynaCool
        ' StartUserTemp(17, 2) must register key 71339 with source 17; the second StopUserTemp
        ' gives 1 because the key is already removed, and SVSM gives 1 for StartUserTemp.
        Assert.Equal(0, dynaCool.StartUserTemp(17, 2))
        Assert.Equal(17UI, CType(dynaCool.GetComReference(), StandInDynaCool).Redirects(71339UI))
        Assert.Equal(0, dynaCool.StopUserTemp())
        Assert.Equal(1, dynaCool.StopUserTemp())
        Assert.Equal(1, svsm.StartUserTemp(17, 2))
    End Sub

    <Fact>
    Public Sub WaitForReturnsAfterTheConditionAndTheDelay()
        Dim ppms As New PPMS
        ppms.SetTemperature(10, 1, TemperatureApproach.FastSettle)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Every condition already holds on this MultiVu object, so the 3 to 5 seconds asserted for
        ' a delay of 1 is time that WaitFor spends by itself.
        Assert.Equal(0, ppms.WaitFor(True, True, True, True, 1, 60))
        Assert.InRange(watch.Elapsed.TotalSeconds, 3.0, 5.0)
    End Sub

    <Fact>
    Public Sub WaitForEndsAtTheTimeoutWhenTheConditionNeverHolds()
        Dim instrument As New StatusPPMS With {.Temperature = TemperatureStatus.Chasing}
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Temperature stays Chasing, so the condition never holds and WaitFor gives 1 at the
        ' 4-second timeout, with 2 seconds of slack allowed.
        Assert.Equal(1, instrument.WaitFor(True, False, False, False, 0, 4))
        Assert.InRange(watch.Elapsed.TotalSeconds, 4.0, 6.0)
    End Sub

    <Fact>
    Public Sub StatusStringsGiveTheDisplayTextsAndOtherForUnusedCodes()
        Dim ppms As New PPMS
        Assert.Equal("Filling Pot", ppms.TemperatureStatusString(TemperatureStatus.Filling))
        Assert.Equal("Holding", ppms.FieldStatusString(FieldStatus.StableDriven))
        Assert.Equal("Flooding", ppms.ChamberStatusString(ChamberStatus.VentContinuous))
        ' Codes outside the display table, such as Unused8, Unused12 or a cast 99, give Other.
        Assert.Equal("Other", ppms.TemperatureStatusString(TemperatureStatus.Unused8))
        Assert.Equal("Other", ppms.FieldStatusString(FieldStatus.Unused12))
        Assert.Equal("Other", ppms.ChamberStatusString(CType(99, ChamberStatus)))
    End Sub

    <Fact>
    Public Sub TypedSDOWrappersRunThroughQdCan()
        Dim instrument As LocalQDInstrument = New VersaLab
        ' Reads through the simulating QdCan must give each type's zero, an empty string or a
        ' one-byte array of 0, with numberOfAttempts at 3; node 40 throws
        ' IndexOutOfRangeException.
        Assert.Equal(0, instrument.ReadSDO_S8(3, &H2000, 1))
        Assert.Equal(0US, instrument.ReadSDO_U16(3, &H2000, 1))
        Assert.Equal(0.0, instrument.ReadSDO_F64(3, &H2000, 1))
        Assert.Equal("", instrument.ReadSDO_String(3, &H2000, 1))
        Assert.Equal(New Byte() {0}, instrument.ReadSDO_BIN(3, &H2000, 1))
        instrument.WriteSDO_U32(3, &H2000, 1, 7UI)
        instrument.WriteSDO_String(3, &H2000, 2, "name")
        Assert.True(QdCan.Instance().IsSimulating)
        Assert.Equal(3, QdCan.Instance().numberOfAttempts)
        Assert.Throws(Of IndexOutOfRangeException)(Function() instrument.ReadSDO_U8(40, &H2000, 1))

        Dim domain As Byte() = Text.Encoding.UTF8.GetBytes("xxname")
        ' Read from offset 2, the domain gives name when no length is passed and na with a length
        ' of 2.
        Assert.Equal("name", QdCan.Instance().GetValueFromDomain(domain, 2, TCanType.STR))
        Assert.Equal("na", QdCan.Instance().GetValueFromDomain(domain, 2, TCanType.STR, 2))
        Dim bigEndian As Byte() = {0, 0, 1, 0}
        ' Bytes 0,0,1,0 read big-endian form 0x00000100, which is 256, and the next assert shows
        ' the array is left in its original order.
        Assert.Equal(256, QdCan.Instance().GetValueFromDomain(bigEndian, 0, TCanType.S32, 0, True))
        Assert.Equal(New Byte() {0, 0, 1, 0}, bigEndian)
        Assert.Equal(CSByte(-1), QdCan.Instance().GetValueFromDomain(New Byte() {&HFF}, 0, TCanType.S8))
        Assert.Equal(28897L, QdCan.Instance().Version)
        ' The board's driver is not here: a value that converts reaches it and fails there.
        Dim board As New QdCan
        ' Each value is the extreme of its type, so a conversion that overflowed would throw
        ' OverflowException instead of the DllNotFoundException expected.
        Assert.Throws(Of DllNotFoundException)(Sub() board.WriteSDO(3, &H2000, 1, UInteger.MaxValue, TCanType.U32))
        Assert.Throws(Of DllNotFoundException)(Sub() board.WriteSDO(3, &H2000, 1, Long.MinValue, TCanType.S64))
        Assert.Throws(Of DllNotFoundException)(Sub() board.WriteSDO(3, &H2000, 1, ULong.MaxValue, TCanType.U64))
    End Sub

End Class
