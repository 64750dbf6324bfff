' AT, ID and OCV checks, charger and load control, protection and line tests, and the firmware
' check (JOBS.md 4, 5, 8 and 16).
<Collection("board")>
Public Class MeasureTests
    Inherits BoardTests

    ''' <summary>
    ''' Every test here starts with the AT window 9000 to 11000, which contains the default reading
    ''' of 10300.
    ''' </summary>
    Public Sub New(ByVal board As Board)
        MyBase.New(board)
        Port.ATMin = 9000
        Port.ATMax = 11000
    End Sub

    <Fact>
    Public Sub ATIDAndOCVPassOnAGoodPack()
        Assert.True(Port.TestAT(Box))
        Assert.Equal("10300", Box.Text)
        ' TestID shows 3000, between the 4000 and 2000 passed in; TestOCV shows the fixture and
        ' gauge voltages joined by #.
        Assert.True(Port.TestID(4000, 2000, Box))
        Assert.Equal("3000", Box.Text)
        Assert.True(Port.TestOCV(50, Box))
        Assert.Equal("12000#12000", Box.Text)
        ' ATIDOCV runs all three checks and records nothing on a good pack.
        Assert.True(Port.ATIDOCV(True, True, True, 50, 4000, 2000))
        Assert.Equal("", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub ATOutOfItsWindowFailsWithItsCode()
        ' 5000 is below the 9000 bound; ATIDOCV repeats the AT check and adds the code again.
        Board.Fixture.Readings(&H10) = New List(Of Integer) From {5000}
        Assert.False(Port.TestAT(Box))
        Assert.Equal("F8412,", Port.ErrCode.ToString)
        Assert.False(Port.ATIDOCV(True, True, True, 50, 4000, 2000))
        Assert.Equal("F8412,F8412,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub AnUnansweredOrTooLowATGetsOneLetterForEachCode()
        ' With no AT reply, each failing call adds one code with M, the letter for Middle.
        Board.Fixture.Readings.Remove(&H10)
        Port.MaxTime = 300
        Port.FormAtMode = SerialPort.Mode.Middle
        Assert.False(Port.TestAT(Box))
        Assert.False(Port.ATIDOCV(True, True, True, 50, 4000, 2000))
        Assert.Equal("M8412,M8412,", Port.ErrCode.ToString)
        ' A reading of 3 in Sorting mode gives S8412 and S8431 for each call; ErrCode is replaced
        ' so that only these codes are counted.
        Board.Fixture.Readings(&H10) = New List(Of Integer) From {3}
        Port.ErrCode = New Text.StringBuilder
        Port.FormAtMode = SerialPort.Mode.Sorting
        Assert.False(Port.TestAT(Box))
        Assert.False(Port.ATIDOCV(True, True, True, 50, 4000, 2000))
        Assert.Equal("S8412,S8431,S8412,S8431,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub IDOutOfItsWindowFailsWithTheModeLetter()
        ' 500 is outside 4000 to 2000, and Middle mode puts M before the code.
        Board.Fixture.Readings(&H13) = New List(Of Integer) From {500}
        Port.FormAtMode = SerialPort.Mode.Middle
        Assert.False(Port.TestID(4000, 2000, Box))
        Assert.Equal("M8411,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub AnUnansweredIDFailsWithItsCodeOnce()
        ' A missing ID reply records S8411 only once, even though the wait runs out.
        Board.Fixture.Readings.Remove(&H13)
        Port.MaxTime = 300
        Port.FormAtMode = SerialPort.Mode.Sorting
        Assert.False(Port.TestID(4000, 2000, Box))
        Assert.Equal("S8411,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub OCVFailsWhenFixtureAndGaugeDisagree()
        ' Gauge word 9 reads 11000 while the fixture reads 12000; OQC mode marks the code with Q,
        ' and the box still shows both values.
        Board.Word(9, 11000)
        Port.FormAtMode = SerialPort.Mode.OQC
        Assert.False(Port.TestOCV(50, Box))
        Assert.Equal("Q8404,", Port.ErrCode.ToString)
        Assert.Equal("12000#11000", Box.Text)
    End Sub

    <Fact>
    Public Sub PackPresenceFollowsTheReadings()
        Assert.Equal(SerialPort.Connection.Connection, Port.OnLineMiddle(True, False, Box))
        Assert.Equal(SerialPort.Connection.Connection, Port.OnLineMiddle(False, True, Box))
        Assert.Equal(SerialPort.Connection.Connection, Port.OnLineFinal(9, Box))
        Assert.Equal("12000", Box.Text)
        ' A reading of 5 counts as no pack, and no reading at all gives NotRespone after the 300
        ' ms wait.
        Board.Fixture.Readings(&H10) = New List(Of Integer) From {5}
        Assert.Equal(SerialPort.Connection.NoConnection, Port.OnLineMiddle(True, False, Box))
        Board.Fixture.Readings.Remove(&H10)
        Port.MaxTime = 300
        Assert.Equal(SerialPort.Connection.NotRespone, Port.OnLineMiddle(True, False, Box))
    End Sub

    <Fact>
    Public Sub ControlsTheChargerTheLoadAndTheMos()
        Dim f As Fixture = Board.Fixture
        ' Set821Mos with ChgMosOn leaves 0 in Mos 0x18; BIOn and BIOff set and clear 0x19.
        Assert.True(Port.Set821Mos(SerialPort.Mos.ChgMosOn))
        Assert.Equal(0, f.Mos(&H18))
        Port.BIOn()
        Assert.Equal(1, f.Mos(&H19))
        Port.BIOff()
        Assert.Equal(0, f.Mos(&H19))
        ' The discharge current lands at setpoint 0x0F; SetLastTestMode(300) then turns Mos 0x17
        ' on and 0x18 off, and sets 16800 and 300 at 0x0C and 0x0D.
        Assert.True(Port.Write821C60Command(SerialPort.Function821CurrentVoltage.DisChargeCurrent, 3000))
        Assert.Equal(3000, f.Setpoints(&HF))
        Assert.Equal(2000, Port.Read821Value(5))
        Port.SetLastTestMode(300)
        Assert.Equal({1, 0}, {f.Mos(&H17), f.Mos(&H18)})
        Assert.Equal({16800, 300}, {f.Setpoints(&HC), f.Setpoints(&HD)})
        ' 1000 = 0x03E8 and 3000 = 0x0BB8 are stored low byte first: at 0xB2 to 0xB5 for True, and
        ' at 0xBC, 0xBD and 0xBA, 0xBB for False.
        Port.SetP821EE(True, "1000", "3000")
        Assert.Equal({&HE8, 3, &HB8, &HB}, {f.BoardEE(&HB2), f.BoardEE(&HB3), f.BoardEE(&HB4), f.BoardEE(&HB5)})
        Port.SetP821EE(False, "1000", "3000")
        Assert.Equal({&HE8, 3, &HB8, &HB}, {f.BoardEE(&HBC), f.BoardEE(&HBD), f.BoardEE(&HBA), f.BoardEE(&HBB)})
        Assert.Equal(2000, Port.Read821Value(7))
        ' Without value 5 the read waits out MaxTime and returns 0; an unopened port fails to
        ' switch a Mos.
        f.Values.Remove(5)
        Port.MaxTime = 300
        Assert.Equal(0, Port.Read821Value(5))
        Assert.False(New SerialPort(0).Set821Mos(SerialPort.Mos.ChgMosOn))
    End Sub

    <Fact>
    Public Sub OCCPPassesWhenTheProtectionTrips()
        ' Current reads 3000 twice and then 0 as the protection trips; the current setpoint is
        ' raised to 3500, 500 above the 3000 given.
        Board.Word(&HA, 3000, 3000, 0)
        Assert.True(Port.RunOCCP(Box, 12600, 3000))
        Assert.Equal(3500, Board.Fixture.Setpoints(&HD))
        Assert.Equal(1, Board.Fixture.Mos(&H18))
        Assert.Equal("", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub OCCPFailsWhenTheProtectionDoesNotTrip()
        ' Current stays at 3000 with no trip, which gives F8416.
        Board.Word(&HA, 3000)
        Assert.False(Port.RunOCCP(Box, 12600, 3000))
        Assert.Equal("F8416,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub OCPPassesWhenTheProtectionTripsAndTheFetsGoOff()
        ' 0xEC78 is the 16-bit form of -5000; three such reads and then 0 mark the trip.
        Board.Word(&HA, &HEC78, &HEC78, &HEC78, 0)
        ' The FET state before the check goes unanswered.
        Board.Fixture.Words.Remove(0)
        Port.MaxTime = 300
        Assert.True(Port.RunOCP(Box, 9000, 5000, 8000))
        Assert.Equal(1, Board.Fixture.Mos(&H17))
        Assert.Equal("", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub OCPFailsWhenTheSecondLevelDoesNotTrip()
        ' -5000 with no drop to 0 fails with F8417.
        Board.Word(&HA, &HEC78)
        Assert.False(Port.RunOCP(Box, 9000, 5000, 8000))
        Assert.Equal("F8417,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub OCPFailsWhenNoCurrentFlows()
        ' No current at all gives F8439 instead.
        Board.Word(&HA, 0)
        Assert.False(Port.RunOCP(Box, 9000, 5000, 8000))
        Assert.Equal("F8439,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub BoardProtectionTestsPassOnZeroResults()
        Assert.True(Port.OCCP8051(5))
        Assert.True(Port.OCP8051(5))
        ' A 1 as the first value under 0x16 fails OCP8051; zeros pass again.
        Board.Fixture.Protection(&H16) = {1, 0}
        Assert.False(Port.OCP8051(5))
        ' A board that does not answer fails, whatever an earlier reply said.
        Board.Fixture.Protection(&H16) = {0, 0}
        Assert.True(Port.OCP8051(5))
        Board.Fixture.Protection.Clear()
        Port.MaxTime = 300
        Assert.False(Port.OCP8051(5))
        Assert.False(Port.OCCP8051(5))
    End Sub

    <Fact>
    Public Sub DataAndClockLinesAreChecked()
        Assert.True(Port.DataClock(True))
        ' A reading of 4000 on 0x1C fails the check with True and records F8423; with False the
        ' same reading passes.
        Board.Fixture.Readings(&H1C) = New List(Of Integer) From {4000}
        Assert.False(Port.DataClock(True))
        Assert.Equal("F8423,", Port.ErrCode.ToString)
        Assert.True(Port.DataClock(False))
    End Sub

    <Fact>
    Public Sub FirmwareTextMustContainTheVersion()
        ' The firmware text must contain the version asked for; an empty text fails after the
        ' wait.
        Assert.True(Port.ReadBATFW("V2.10"))
        Assert.False(Port.ReadBATFW("V3.00"))
        Board.Fixture.FW = ""
        Port.MaxTime = 300
        Assert.False(Port.ReadBATFW("V2.10"))
    End Sub

End Class
