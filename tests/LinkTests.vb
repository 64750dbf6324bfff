' Connecting to the fixture, sending commands and SMBus access to the gauge (JOBS.md 1 to 3).
<Collection("board")>
Public Class LinkTests
    Inherits BoardTests

    Public Sub New(ByVal board As Board)
        MyBase.New(board)
    End Sub

    <Fact>
    Public Sub ConnectsByNameAndAnUnopenedPortCannotSend()
        ' The shared Port already holds COM3; a second fixture on COM4 is opened here and closed
        ' by Using.
        Assert.Equal(3, Port.GetComName())
        Using other As New Fixture("COM4", "fixture.ini")
            Dim station As New SerialPort(0)
            ' A port made with 0 and not yet connected refuses to send.
            Assert.Equal(SerialPort.Buffer.Error, station.Write("AA-20-09-0-0-0", 5))
            Assert.True(station.GetBoardbyName("COM4"))
            Assert.Equal(4, station.GetComName())
            Assert.Equal("12000", station.ReadSMBusWord(9))
            ' COM4 is now held by the station, so another port is refused it, and COM99 fails as
            ' well.
            Assert.False(New SerialPort(0).GetBoardbyName("COM4"))
            Assert.False(New SerialPort(0).GetBoardbyName("COM99"))
        End Using
    End Sub

    <Fact>
    Public Sub FreeBoardIsTheFirstPortThatOpens()
        Using other As New Fixture("COM5", "fixture.ini")
            ' With no argument the port takes the first one that opens, which here is COM5; a
            ' further port then finds none free.
            Dim station As New SerialPort()
            Assert.Equal(5, station.GetComName())
            Assert.Equal("12000", station.ReadSMBusWord(9))
            Assert.False(New SerialPort(0).GetFreeBoard())
        End Using
    End Sub

    <Fact>
    Public Sub EachWriteSendsItsBytesAndTakesTheReply()
        Dim sent As New List(Of Byte())
        Dim replies As New List(Of Byte())
        AddHandler Port.DataSend, AddressOf sent.Add
        AddHandler Port.DataRespone, AddressOf replies.Add
        Try
            ' Fields are hex bytes; the reply's fourth and fifth bytes, E0 2E, are 12000 read low
            ' byte first.
            Assert.Equal(SerialPort.Buffer.Ined, Port.Write("CC-60-15-0-0-0", 5))
            Assert.Equal(New Byte() {&HCC, &H60, &H15, &HE0, &H2E, 0}, Port.Respone)
            ' A seventh field is not sent: only the six bytes AA2009000000 go out.
            Assert.Equal(SerialPort.Buffer.Ined, Port.Write("AA-20-09-0-0-0-5"))
            Assert.Equal(SerialPort.Buffer.Ined, Port.Write(New Byte() {&HCC, &H80, &H5, 0, 0, 0}, 5))
            ' D0 07 is 2000 read low byte first.
            Assert.Equal(New Byte() {&HCC, &H80, &H5, &HD0, &H7, 0}, Port.Respone)
            Assert.Equal({"CC6015000000", "AA2009000000", "CC8005000000"}, sent.Select(Function(b) BitConverter.ToString(b).Replace("-", "")))
            ' Each write raises DataSend and DataRespone once; the handlers are removed so later
            ' tests on the shared port don't add to these lists.
            Assert.Equal(3, replies.Count)
            Assert.Equal(New Byte() {&HAA, &H20, &H9, &HE0, &H2E, 0}, replies(1))
        Finally
            RemoveHandler Port.DataSend, AddressOf sent.Add
            RemoveHandler Port.DataRespone, AddressOf replies.Add
        End Try
    End Sub

    <Fact>
    Public Sub WriteRefusesFewerThanThreeFieldsAndABusyPort()
        Assert.Equal(SerialPort.Buffer.Error, Port.Write("CC-60", 5))
        Assert.Equal(SerialPort.Buffer.Error, Port.Write("CC-5"))
        Assert.Equal(SerialPort.Buffer.Error, Port.Write(New Byte() {&HCC, &H60}, 5))
        ' While Flag is set, a write returns Busy; it is cleared at once for the tests that
        ' follow.
        Port.Flag = True
        Assert.Equal(SerialPort.Buffer.Busy, Port.Write("CC-60-15-0-0-0", 5))
        Port.Flag = False
    End Sub

    <Fact>
    Public Sub AnUnansweredCommandTimesOutAndTheNextIsSent()
        Port.MaxTime = 300
        Dim watch As Stopwatch = Stopwatch.StartNew
        Assert.Equal(SerialPort.Buffer.TimeOut, Port.Write("CC-60-99-0-0-0", 5))
        ' The wait counts whole milliseconds of another clock than the Stopwatch's: 1 ms is allowed.
        Assert.True(watch.ElapsedMilliseconds >= 299)
        Assert.Equal(SerialPort.Buffer.Ined, Port.Write("CC-60-15-0-0-0", 5))
        ' Register 0x44 gets no answer, so the read returns Nothing.
        Assert.Null(Port.ReadSMBusWord(&H44))
    End Sub

    <Fact>
    Public Sub ReadsAndWritesGaugeWordsAndBlocks()
        Assert.Equal("12000", Port.ReadSMBusWord(9))
        ' True asks for the word in hex, so 12000 comes back as 2EE0.
        Assert.Equal("2EE0", Port.ReadSMBusWord(9, True))
        Assert.Equal("MICROPOWER", Port.ReadSMBusBlock(&H20, 10))
        ' False gives the block as the hex of its ASCII text.
        Assert.Equal("4D4943524F504F574552", Port.ReadSMBusBlock(&H20, 10, False))
        ' Low byte 0x34 goes first, then 0x12, so the word reads back as 0x1234 = 4660.
        Assert.True(Port.WriteSMBusWord(&HC, &H34, &H12))
        Assert.Equal("4660", Port.ReadSMBusWord(&HC))
        Board.Image(40)
        Assert.True(Port.WriteLowByte50(&H10, &HAB))
        Assert.Equal(&HAB, Board.Fixture.Image(&H10))
    End Sub

End Class
