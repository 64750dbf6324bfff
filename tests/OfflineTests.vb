' The jobs that need no fixture: fault codes, .mic packing, the fixture usage counter, the
' comparison file, the helpers and the trial check.
Public Class OfflineTests

    ''' <summary>
    ''' Every test reaches the library through this one port object, built from 0 rather than a port
    ''' name; xUnit builds a new instance of the class for each test, so no port state carries from
    ''' one test to the next.
    ''' </summary>
    Private ReadOnly Station As New SerialPort(0)

    <Fact>
    Public Sub ErrCodeGivesEachItemItsRangesCodeInTheShortCodeAndTheMessage()
        Dim codes As New ErrCode
        For Each item As ErrCode.TestItem In [Enum].GetValues(GetType(ErrCode.TestItem))
            ' Items below 400 get 8100 added and the rest get 8000. Temperature becomes 8109 and
            ' ID65535 becomes 8430, as the two asserts after the loop check.
            Dim code As Integer = If(item < 400, 8100, 8000) + item
            Assert.Equal(code & ",", codes.GetTestErrCode(item))
            Assert.StartsWith("不良代碼:" & code & ";", codes.GetClearErrCodeMode(item))
        Next
        Assert.StartsWith("不良代碼:8109;" & vbCrLf & "不良原因: Temperature", codes.GetClearErrCodeMode(ErrCode.TestItem.Temperature))
        Assert.StartsWith("不良代碼:8430;" & vbCrLf & "不良原因: ID", codes.GetClearErrCodeMode(ErrCode.TestItem.ID65535))
        ' The port's ErrCodeString maps codes the same way as a standalone ErrCode, here giving
        ' 8412.
        Assert.Equal("8412,", Station.ErrCodeString.GetTestErrCode(ErrCode.TestItem.ATMEASURE))
    End Sub

    <Fact>
    Public Sub ErrCodeFallsBackForAValueWithNoCase()
        Dim codes As New ErrCode
        ' 999 matches no case, so the short code falls back to the text and the message falls back
        ' to code 8888.
        Assert.Equal(" Unknow error,", codes.GetTestErrCode(CType(999, ErrCode.TestItem)))
        Assert.StartsWith("不良代碼:8888;", codes.GetClearErrCodeMode(CType(999, ErrCode.TestItem)))
    End Sub

    <Fact>
    Public Sub CompressThenDecompressGivesBackTheSameBytes()
        Dim log As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".log")
        ' 500 numbered lines give text repetitive enough that the packed file cannot equal the
        ' source.
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(String.Join(vbCrLf, Enumerable.Range(0, 500).Select(Function(i) "line " & i)))
        File.WriteAllBytes(log, bytes)
        Dim zip As New ClsZip
        zip.CompressFile(log)
        ' CompressFile given only the source path writes beside it with ".mic" added, which is the
        ' name read here.
        zip.DecompressFile(log & ".mic", log & ".1")
        ' The port's overload takes the destination explicitly, so both packers make a round trip
        ' in the same test.
        Station.CompressFile(log, log & ".2.mic")
        Station.DecompressFile(log & ".2.mic", log & ".2")
        Assert.NotEqual(bytes, File.ReadAllBytes(log & ".mic"))
        Assert.Equal(bytes, File.ReadAllBytes(log & ".1"))
        Assert.Equal(bytes, File.ReadAllBytes(log & ".2"))
    End Sub

    <Fact>
    Public Sub CompressOfAMissingFileThrows()
        ' A fresh GUID in the temp folder names a file that cannot exist.
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Assert.Throws(Of FileNotFoundException)(Sub() Call New ClsZip().CompressFile(missing))
        Assert.Throws(Of FileNotFoundException)(Sub() Station.CompressFile(missing))
    End Sub

    Private Shared Function CounterFile(ByVal name As String) As String
        ' This follows the same drive rule the counter's path is read from: D: when the machine
        ' has more than one drive, otherwise C:.
        Return If(DriveInfo.GetDrives().Length > 1, "D:\MSCOMM\FixTrue\", "c:\MSCOMM\FixTrue\") & name
    End Function

    <Fact>
    Public Sub FixTureCountsUsesAndWarnsThenEnds()
        Dim name As String = Guid.NewGuid.ToString
        ' A new GUID name has no counter file yet, so the first call reports Free and creates the
        ' file with a count of 1.
        Assert.Equal(SerialPort.FixtureEnum.Free, Station.FixTure(name))
        Assert.Contains("治具已使用次數 = 1", File.ReadAllText(CounterFile(name), Encoding.GetEncoding("BIG5")))
        For Each c In {New With {.Uses = 19001, .Result = SerialPort.FixtureEnum.Alarn}, New With {.Uses = 20001, .Result = SerialPort.FixtureEnum.End}}
            ' The count is written in BIG5, the encoding the counter file is read in, so FixTure
            ' parses the preset number. Each call then adds one use.
            File.WriteAllText(CounterFile(name), "治具已使用次數 = " & c.Uses & vbCrLf, Encoding.GetEncoding("BIG5"))
            Assert.Equal(c.Result, Station.FixTure(name))
            Assert.Contains("治具已使用次數 = " & c.Uses + 1, File.ReadAllText(CounterFile(name), Encoding.GetEncoding("BIG5")))
        Next
    End Sub

    <Fact>
    Public Sub LogFileFillsTheImageTheListTheGridAndTheSwitches()
        Dim tv As New SerialPort.TestValues
        Dim grid As DataGridView = NewGrid()
        Dim list As New ListBox
        ' pack.cmp is a test data file shipped in the data folder.
        Station.LogFile(Path.Combine("data", "pack.cmp"), tv, grid, list)
        Assert.Equal({"1A", "*", "3C"}, Station.EE)
        Assert.Equal({"0X000 = 1A", "0X001 = *", "0X002 = 3C"}, list.Items.Cast(Of String))
        ' Row 9 holds one register: columns 4, 8, 9 and 10 carry text, while column 11 holds the
        ' number 1.
        Assert.Equal({"12000", "11000", "13000", "8110"}, {grid(4, 9).Value, grid(8, 9).Value, grid(9, 9).Value, grid(10, 9).Value})
        Assert.Equal(1, grid(11, 9).Value)
        Assert.Equal("BQ2084-1", grid(4, 30).Value)
        Assert.True(tv.AT_MEASURE)
        ' The AT limits land on the port itself, not on the TestValues.
        Assert.Equal({9000, 11000}, {Station.ATMin, Station.ATMax})
        Assert.True(tv.ID_MEASURE)
        Assert.Equal({2000, 4000}, {tv.IDMin, tv.IDMax})
        Assert.True(tv.OCP22)
        Assert.Equal({6000, 8000}, {tv.OCP_MinCurr22, tv.OCP_MaxCurr22})
        Assert.False(tv.TEMPERATURETOLERANCE)
        Assert.Equal(2, tv.SockState)
    End Sub

    <Fact>
    Public Sub LogFileSendsRegister1AndRegister2RowsToTheirOwnGrids()
        Dim tv As New SerialPort.TestValues
        Dim grid1 As DataGridView = NewGrid(), grid2 As DataGridView = NewGrid()
        ' With a fifth grid passed, rows for register 2 fill it instead of the first grid.
        Station.LogFile(Path.Combine("data", "two.cmp"), tv, grid1, New ListBox, grid2)
        Assert.Equal({"12000", 1}, {grid1(4, 9).Value, grid1(11, 9).Value})
        Assert.Equal({"8000", 0}, {grid2(4, 9).Value, grid2(11, 9).Value})
    End Sub

    <Fact>
    Public Sub LogFileOfAMissingFileWarnsAndKeepsWhatWasLoaded()
        ' SockState and EE are preset so the test can show that a failed load leaves both
        ' untouched.
        Dim tv As New SerialPort.TestValues With {.SockState = 7}
        Station.EE = {"1A"}
        ' The answering thread starts before the call because LogFile's warning box blocks until
        ' someone closes it.
        AnswerNextBox(DialogResult.OK)
        Station.LogFile("missing.cmp", tv, NewGrid(), New ListBox)
        Assert.Equal({"1A"}, Station.EE)
        Assert.Equal(7, tv.SockState)
    End Sub

    <Fact>
    Public Sub HelpersConvertAndWait()
        Assert.Equal(10300, Station.TempToAT(25))
        ' Temperatures outside the table, 41 and -1, convert to 0.
        Assert.Equal(0, Station.TempToAT(41))
        Assert.Equal(0, Station.TempToAT(-1))
        Assert.Equal("00011111", Station.HexToBit("1F"))
        ' Lowercase "1f" yields a different result from "1F": only the 1 contributes bits.
        Assert.Equal("00010000", Station.HexToBit("1f"))
        ' The range text splits at "~", and each side is returned as written, keeping "3.0"
        ' unchanged.
        Assert.Equal("10", Station.StrLeft("[10~20]"))
        Assert.Equal("20", Station.StrRight("[10~20]"))
        Assert.Equal("3.0", Station.StrLeft("[3.0~4.25]"))
        Dim watch As Stopwatch = Stopwatch.StartNew
        Station.Delay(200)
        ' Delay counts whole milliseconds of another clock than the Stopwatch's: 1 ms is allowed.
        Assert.True(watch.ElapsedMilliseconds >= 199)
    End Sub

    Private Shared Sub TrialRecord(ByVal name As String, ByVal started As Date, ByVal user As String)
        ' Start and last-use times are written equal, so the record's age is just how far back
        ' started lies.
        File.WriteAllLines("C:\Program Files\MicroTest\" & name, {
            "START TIME = " & started.ToString("yyyy-MM-dd HH:mm:ss.fff"),
            "LAST USE TIME = " & started.ToString("yyyy-MM-dd HH:mm:ss.fff"),
            "USING = " & user})
    End Sub

    <Fact>
    Public Sub TrialCheckRefusesAnOverdueRecordWhenTheOperatorAnswersNo()
        ' WriteAllLines does not create folders, so the directory must exist first.
        Directory.CreateDirectory("C:\Program Files\MicroTest\")
        ' The record is 40 days old, past the thirty-day limit, and names a different computer
        ' from the caller's STATION.
        TrialRecord("overdue.dat", Now.AddDays(-40), "OTHERPC")
        AnswerNextBox(DialogResult.No)
        Assert.False(Station.ApplicationDateISNotOverdue("MicroTest", "overdue.dat", "STATION"))
    End Sub

    <Fact>
    Public Sub TrialCheckPassesWithinThirtyDays()
        Directory.CreateDirectory("C:\Program Files\MicroTest\")
        ' At 10 days old the record is within thirty days, so the check passes.
        TrialRecord("recent.dat", Now.AddDays(-10), "OTHERPC")
        AnswerNextBox(DialogResult.OK)
        Assert.True(Station.ApplicationDateISNotOverdue("MicroTest", "recent.dat", "STATION"))
    End Sub

End Class
