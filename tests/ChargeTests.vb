' Charge and discharge, calibration, capacity and date writes, and the pack-mode, LED and
' temperature steps (JOBS.md 6, 7, 13 and 14).
<Collection("board")>
Public Class ChargeTests
    Inherits BoardTests

    ''' <summary>
    ''' xUnit hands in the Board of the "board" collection, so these tests share it with the other
    ''' classes in that collection and never run in parallel with them.
    ''' </summary>
    Public Sub New(ByVal board As Board)
        MyBase.New(board)
    End Sub

    <Fact>
    Public Sub ChargePassesWhenTheCurrentIsInItsWindowAndTheCapacityRises()
        ' 2000 lies inside the window of 2100 and 1900 passed to ChargeOrDischarge below.
        Board.Word(&HA, 2000)
        ' The second read of word 0x0F is 50 above the first, which is the rise the pass needs;
        ' the next test leaves it out and gets F8408.
        Board.Word(&HF, 3900, 3950)
        Assert.True(Port.ChargeOrDischarge(Box, True, 2000, 12600, 2100, 1900))
        ' The voltage 12600 and current 2000 arguments end up as setpoints 0x0C and 0x0D, in that
        ' order.
        Assert.Equal({12600, 2000}, {Board.Fixture.Setpoints(&HC), Board.Fixture.Setpoints(&HD)})
        Assert.Equal(1, Board.Fixture.Mos(&H18))
        Assert.Equal("", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub ChargeFailsWhenTheCapacityDoesNotRise()
        Board.Word(&HA, 2000)
        Assert.False(Port.ChargeOrDischarge(Box, True, 2000, 12600, 2100, 1900))
        Assert.Equal("F8408,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub DischargePassesWithEvenCells()
        ' The load reads 50 low at first, and is set 50 higher.
        Board.Fixture.Values(5) = New List(Of Integer) From {2950, 3000}
        ' 65536 - 3000 is the 16-bit two's complement of -3000, a discharge current inside the
        ' -2900 to -3100 window.
        Board.Word(&HA, 65536 - 3000)
        Assert.True(Port.ChargeOrDischarge(Box, False, 0, 16800, -2900, -3100, True))
        Assert.Equal(3050, Board.Fixture.Setpoints(&HF))
        Assert.Equal(1, Board.Fixture.Mos(&H17))
        Assert.Equal("", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub DischargeFailsWhenTheCurrentIsOutOfItsWindow()
        ' -500 as a 16-bit word is far short of the -1900 to -2100 window, so F8401 is the only
        ' code recorded.
        Board.Word(&HA, 65536 - 500)
        Assert.False(Port.ChargeOrDischarge(Box, False, 2000, 12000, -1900, -2100))
        Assert.Equal("F8401,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub CellSpreadIsRecorded()
        ' Three cells read 4000 and one reads 3000, a spread of 1000 against the 20 passed to
        ' TvCells, which records F8410.
        Board.Word(&H3B, 4000)
        Board.Word(&H3A, 4000)
        Board.Word(&H39, 4000)
        Board.Word(&H38, 3000)
        Port.TvCells(3, 20)
        Assert.Equal("F8410,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub CurrentAndVoltageCriterionPassesWithinEachOwnCriterion()
        ' Reading 0x15 answers 12009 and current reads -2000 as a 16-bit word; the call must
        ' return 2981 and set ATMin from 28 and ATMax from 22.
        Board.Fixture.Readings(&H15) = New List(Of Integer) From {12009}
        Board.Word(&HA, 65536 - 2000)
        Assert.Equal(2981, Port.ComplitFormAtCurrentAndVoltageCriterion(True, 2000, 8, True, 10))
        Assert.Equal({Port.TempToAT(28), Port.TempToAT(22)}, {Port.ATMin, Port.ATMax})
        Assert.Equal(1, Board.Fixture.Mos(&H17))
        ' With no voltage reply from the board, the voltage check fails.
        Board.Fixture.Readings.Remove(&H15)
        ' A short MaxTime keeps the wait for the now missing voltage reply to 300 ms.
        Port.MaxTime = 300
        Assert.Equal(2, Port.ComplitFormAtCurrentAndVoltageCriterion(False, 2000, 8, True, 10))
    End Sub

    ' An image whose row 0x6C (entries 192 to 207) holds the gains: voltage at 201 and 202,
    ' current at 203 and 204, both 0x4E20 = 20000.
    Private Sub GainImage()
        ' Each byte starts equal to its index, so bytes outside the gain fields have known values
        ' that later tests use, such as 195, 0xF6 and 0xF7.
        Board.Fixture.Image.Clear()
        Board.Fixture.Image.AddRange(Enumerable.Range(0, 256).Select(Function(i) CByte(i)))
        Board.Fixture.Image(201) = &H4E
        Board.Fixture.Image(202) = &H20
        Board.Fixture.Image(203) = &H4E
        Board.Fixture.Image(204) = &H20
        ' Port.EE is built from the same bytes, so the port's copy and the fixture's start out
        ' matching.
        Port.EE = HexOf(Board.Fixture.Image)
    End Sub

    <Fact>
    Public Sub VoltageCalibrationScalesTheGain()
        GainImage()
        ' Reading 0x15 gives 8400 while word 9 reads 8000 and then 8400: the voltage gain goes
        ' from 20000 to 20000 × 8400 / 8000 = 21000 = 0x5208.
        Board.Fixture.Readings(&H15) = New List(Of Integer) From {8400}
        Board.Word(9, 8000, 8400)
        Assert.Equal(0, Port.CalibVoltageBQ2084(10))
        Assert.Equal(New Byte() {&H52, &H8}, {Board.Fixture.Image(201), Board.Fixture.Image(202)})
    End Sub

    <Fact>
    Public Sub CurrentCalibrationScalesItsOwnGain()
        GainImage()
        ' Current reads 1900 twice and then 2000: the current gain becomes 20000 × 2000 / 1900 =
        ' 21052.6, kept as 21052 = 0x523C, while the voltage gain stays 0x4E20.
        Board.Word(&HA, 1900, 1900, 2000)
        Assert.Equal(0, Port.CalibCurrentBQ2084(10))
        Assert.Equal(New Byte() {&H52, &H3C}, {Board.Fixture.Image(203), Board.Fixture.Image(204)})
        Assert.Equal(New Byte() {&H4E, &H20}, {Board.Fixture.Image(201), Board.Fixture.Image(202)})
    End Sub

    <Fact>
    Public Sub DischargeCalibratesTheCurrentOutsideHalfItsWindow()
        GainImage()
        ' The first read of 1800 is 200 short of the 2000 passed in; the gain becomes 20000 × 2000
        ' / 1800 = 22222 = 0x56CE, and then -2000 lies inside the -1900 to -2100 window.
        Board.Word(&HA, 1800, 2000, 65536 - 2000)
        Assert.True(Port.ChargeOrDischarge(Box, False, 2000, 12000, -1900, -2100, CalibDisChargeCurrent:=True))
        Assert.Equal(New Byte() {&H56, &HCE}, {Board.Fixture.Image(203), Board.Fixture.Image(204)})
    End Sub

    <Fact>
    Public Sub CalibrationStopsWhenTheImageDoesNotMatch()
        GainImage()
        ' Image byte 195 holds 195, or 0xC3, so the text "77" makes the two copies disagree and
        ' calibration returns 3.
        Port.EE(195) = "77"
        Board.Fixture.Readings(&H15) = New List(Of Integer) From {8400}
        Board.Word(9, 8000)
        Assert.Equal(3, Port.CalibVoltageBQ2084(10))
    End Sub

    <Fact>
    Public Sub RefreshResetsAndUnsealsOutsideFinal()
        GainImage()
        Port.FormAtMode = SerialPort.Mode.Middle
        Assert.True(Port.RefishBQ2084())
        ' Word 0x5E gets 0, and word 0 gets 0xF6F7, which is image bytes 0xF6 and 0xF7 read high
        ' byte first, since each byte equals its index.
        Assert.Equal(0, Board.Fixture.Words(&H5E)(0))
        Assert.Equal(&HF6F7, Board.Fixture.Words(0)(0))
    End Sub

    <Fact>
    Public Sub RemainingCapacityIsWrittenFromTheVoltage()
        ' Capacity 4400 goes to word 0x0C and 3403 goes to word 0x0F; the 20891 form with a first
        ' argument of 1 writes the same 3403 to word 77.
        Assert.True(Port.WriteRCBack(4400, 12600, 9000, 100, 0))
        Assert.Equal(4400, Board.Fixture.Words(&HC)(0))
        Assert.Equal(3403, Board.Fixture.Words(&HF)(0))
        Assert.True(Port.WriteRCBack20891(1, 4400, 12600, 9000, 100, 0))
        Assert.Equal(3403, Board.Fixture.Words(77)(0))
    End Sub

    <Fact>
    Public Sub EqualRCLimitsRaiseTheError()
        ' Equal limits of 50 and 50 raise Error once, with number 80519 and place WriteRC. The
        ' handler is removed in Finally so later tests on the shared port don't add to this list.
        Dim errors As New List(Of SerialPort.Message)
        AddHandler Port.Error, AddressOf errors.Add
        Try
            Assert.False(Port.WriteRCBack(4400, 12600, 9000, 50, 50))
        Finally
            RemoveHandler Port.Error, AddressOf errors.Add
        End Try
        Assert.Equal(80519, errors.Single.Number)
        Assert.Equal("WriteRC", errors.Single.Where)
    End Sub

    <Fact>
    Public Sub FullChargeCapacityIsWrittenWithinItsLimits()
        Board.Image(256)
        Dim grid As DataGridView = NewGrid()
        ' Row 16 carries the limits 4000 and 4200 in columns 8 and 9; the value written high byte
        ' first at 0x36 must fall between 4000 and 4199.
        grid(8, 16).Value = "4000"
        grid(9, 16).Value = "4200"
        Assert.True(Port.WriteFCC(grid))
        Dim f As List(Of Byte) = Board.Fixture.Image
        Assert.InRange(f(&H36) * 256 + f(&H37), 4000, 4199)
        Assert.True(Port.WriteFCC(1, 4200, 4000))
        Assert.InRange(f(&H52) * 256 + f(&H53), 4000, 4199)
        ' After the call with 1, bytes 0x0C and 0x0D read 0 and 1. The failing call differs from
        ' it both in its first argument and in the order of the limits.
        Assert.Equal(New Byte() {0, 1}, {f(&HC), f(&HD)})
        Assert.False(Port.WriteFCC(2, 4000, 4200))
    End Sub

    <Fact>
    Public Sub RSOC90NeedsAbove90()
        Assert.True(Port.RSOC90())
        ' Word 0x0F must get 51225, with low byte 25 and high byte 200; once word 0x0D reads
        ' exactly 90 the check fails, so 90 itself is not enough.
        Assert.Equal(25 + 200 * 256, Board.Fixture.Words(&HF)(0))
        Board.Word(&HD, 90)
        Assert.False(Port.RSOC90())
    End Sub

    <Fact>
    Public Sub TodayIsWrittenAsTheManufactureDate()
        Board.Image(40)
        Port.WriteDateNow()
        ' The year since 1980 times 512, plus the month times 32, plus the day, as in the FAT date
        ' format, must appear high byte first at 8 and again at 0x16.
        Dim d As Integer = (Today.Year - 1980) * 512 + Today.Month * 32 + Today.Day
        Dim f As List(Of Byte) = Board.Fixture.Image
        Assert.Equal({d \ 256, d Mod 256, d \ 256, d Mod 256}, {CInt(f(8)), f(9), f(&H16), f(&H17)})
    End Sub

    <Fact>
    Public Sub PackModeChangesAreReadBack()
        ' Each step is judged by what word 0x57 then holds: 0x93 after the first pack change, 0x81
        ' after LEDHight and 0x90 after the access command. The calls with the other numbers must
        ' return False.
        Assert.True(Port.ChangePack(1, 12600))
        Assert.Equal(&H93, Board.Fixture.Words(&H57)(0))
        Assert.False(Port.ChangePack(2, 12000))
        Assert.True(Port.ChangeBatteryMode(2, "385"))
        Assert.False(Port.ChangeBatteryMode(1, "385"))
        Port.LEDHight()
        Assert.Equal(&H81, Board.Fixture.Words(&H57)(0))
        Port.AlternateManufacturerAccess(&H90)
        Assert.Equal(&H90, Board.Fixture.Words(&H57)(0))
    End Sub

    <Fact>
    Public Sub LEDConfirmedThenZeroCurrentPasses()
        ' The next message box is answered Yes, so both 0x17 and 0x18 end at 1; in the later call
        ' that skips the prompt, a current of 50 alone gives F8427.
        AnswerNextBox(DialogResult.Yes)
        Assert.Equal("True", Port.LED_Curr0(False, True))
        Assert.Equal({1, 1}, {Board.Fixture.Mos(&H17), Board.Fixture.Mos(&H18)})
        Board.Word(&HA, 50)
        Assert.Equal("False", Port.LED_Curr0(False, False))
        Assert.Equal("F8427,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub LEDRefusedByTheOperatorFails()
        ' Answering No turns the result to False on the same board.
        AnswerNextBox(DialogResult.No)
        Assert.Equal("False", Port.LED_Curr0(False, True))
    End Sub

    <Fact>
    Public Sub TemperatureSetsTheATWindow()
        ' Both calls return 25 and set the same AT window; only the second, with word 8 at 3231,
        ' records F8109.
        Assert.Equal(25, Port.Final8109(25))
        Assert.Equal({Port.TempToAT(28), Port.TempToAT(22)}, {Port.ATMin, Port.ATMax})
        Board.Word(8, 3231)
        Assert.Equal(25, Port.Final8109(25))
        Assert.Equal({Port.TempToAT(28), Port.TempToAT(22)}, {Port.ATMin, Port.ATMax})
        Assert.Equal("F8109,", Port.ErrCode.ToString)
    End Sub

End Class
