' The register grid, the data-flash compare and write-back, sealing and status (JOBS.md 10, 11,
' 12 and 15).
<Collection("board")>
Public Class FlashTests
    Inherits BoardTests

    ''' <summary>
    ''' Takes the Board of the "board" collection like the other classes in it.
    ''' </summary>
    Public Sub New(ByVal board As Board)
        MyBase.New(board)
    End Sub

    ' Row r is read (column 3), switched on (11), with an exact value or low and high limits and
    ' its code.
    Private Shared Sub Row(ByVal grid As DataGridView, ByVal r As Integer, ByVal code As String, ByVal value As String, Optional ByVal low As String = Nothing, Optional ByVal high As String = Nothing)
        grid(3, r).Value = True
        grid(11, r).Value = 1
        grid(4, r).Value = value
        grid(8, r).Value = low
        grid(9, r).Value = high
        grid(10, r).Value = code
    End Sub

    <Fact>
    Public Sub ReadLineMsgJudgesEachRowByItsLimits()
        Dim grid As DataGridView = NewGrid()
        ' Every row starts unread, so only the rows set below are judged.
        For r As Integer = 0 To 35
            grid(3, r).Value = False
        Next
        Row(grid, 0, "8101", "0002")
        ' Rows 8, 9 and 13 have limits instead of an exact value: 298 and 12000 fall inside
        ' theirs, while 95 lies above 0 to 50 and gives the only code, 8114.
        Row(grid, 8, "8109", Nothing, "290", "300")
        Row(grid, 9, "8110", Nothing, "11000", "13000")
        Row(grid, 13, "8114", Nothing, "0", "50")
        ' Row 19 is not read; item 24 must not be judged by it.
        Row(grid, 19, "8120", "1")
        ' Reading is turned off after Row set it on, which leaves row 19 switched on but unread.
        grid(3, 19).Value = False
        Row(grid, 24, "8113", "12600")
        Row(grid, 29, "8127", "MICROPOWER")
        ' Row 26 is only marked read, with no value, limits or code, and its result is still
        ' filled from the board.
        grid(3, 26).Value = True
        Row(grid, 3, "8104", "24577")
        ' Row 3 is read but switched off, which is shown yellow instead of green or red.
        grid(11, 3).Value = 0
        Port.ReadLineMsg(grid)
        Assert.Equal({"0002", "298", "12000", "95", "12600", "2025/3/15", "MICROPOWER"}, {0, 8, 9, 13, 24, 26, 29}.Select(Function(r) CStr(grid(1, r).Value)))
        For Each r As Integer In {0, 8, 9, 24, 29}
            Assert.Equal(Color.LimeGreen, grid(1, r).Style.BackColor)
        Next
        Assert.Equal(Color.Red, grid(1, 13).Style.BackColor)
        Assert.Equal(Color.Yellow, grid(1, 3).Style.BackColor)
        ' Row 20 was never read, so its result cell stays Nothing.
        Assert.Null(grid(1, 20).Value)
        Assert.Equal("8114,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub ResistanceIsJudgedByTheSpreadOfItsReadings()
        Dim grid As DataGridView = NewGrid()
        ' The earlier readings of 40, 70 and 50 spread by 30; with 5000 in row 21, the reading of
        ' 52 is returned and F8410 recorded.
        grid(4, 21).Value = "5000"
        grid(1, 32).Value = 40
        grid(1, 33).Value = 70
        grid(1, 34).Value = 50
        Board.Word(&H38, 52)
        Assert.Equal("52", Port.SubReadPack(grid, 35))
        Assert.Equal("F8410,", Port.ErrCode.ToString)
        ' With 15000 and readings of 40, 45 and 50, the second call adds nothing, so ErrCode still
        ' holds only the first code.
        grid(4, 21).Value = "15000"
        grid(1, 33).Value = 45
        Port.SubReadPack(grid, 35)
        Assert.Equal("F8410,", Port.ErrCode.ToString)
    End Sub

    <Fact>
    Public Sub FailRegisterIsReadAgainUntilAnErrorIsRecorded()
        ' Word 9 reads 12000, which lies between 11000 and 12000 and between 11000 and 13000, but
        ' does not match 11000 as an exact value; block 0x20 is compared as text when bl is set.
        Assert.True(Port.ReadFailRegister(9, "11000", "12000"))
        Assert.True(Port.ReadFailRegister(9, "11000", "13000", True))
        Assert.False(Port.ReadFailRegister(9, "11000"))
        Assert.True(Port.ReadFailRegister(&H20, "MICROPOWER", bl:=True))
        ' Once ErrCode holds a code, even a matching value returns False.
        Port.ErrCode.Append("8114,")
        Assert.False(Port.ReadFailRegister(9, "12000"))
    End Sub

    <Fact>
    Public Sub ImageWrittenBack16BytesARowComparesEqual()
        ' Board.Image returns the bytes it loaded, and they are kept for the final comparison.
        Dim image As Byte() = Board.Image(330)
        ' The star marks byte 5 to be skipped: F87005 is missing from the codes below, and byte 5
        ' keeps 0x99 after the write-back.
        Port.EE(5) = "*"
        For i As Integer = 0 To 47
            Board.Fixture.Image(i) = 0
        Next
        Board.Fixture.Image(5) = &H99
        Dim list As New ListBox
        ' Bytes 0 to 47 are zeroed, so each of them except 5 gives a code made of the mode letter,
        ' 87 and a three-digit hex index; the list gets one entry per byte, 330.
        Assert.True(Port.Complied16BEE(330, list))
        Assert.StartsWith("F87000,F87001,F87002,F87003,F87004,F87006,", Port.ErrCode.ToString)
        Assert.Equal(330, list.Items.Count)
        Port.ErrCode.Clear()
        ' Rows 0x60 to 0x62 cover the 48 zeroed bytes at 16 a row, and each write returns 1; row
        ' 0xAB returns 9, and a port that was never opened returns 2.
        For row As Byte = &H60 To &H62
            Assert.Equal(1US, Port.Write16BEE(row))
        Next
        Assert.Equal(9US, Port.Write16BEE(&HAB))
        Assert.Equal(2US, New SerialPort(0) With {.EE = Port.EE}.Write16BEE(&H61))
        ' After the write-back the comparison records nothing, and every byte past 5 equals the
        ' loaded image.
        Assert.True(Port.Complied16BEE(330))
        Assert.Equal("", Port.ErrCode.ToString)
        Assert.Equal(&H99, Board.Fixture.Image(5))
        Assert.Equal(image.Skip(6), Board.Fixture.Image.Skip(6))
    End Sub

    <Fact>
    Public Sub ADifferingImageByteIsCodedWithItsIndex()
        Board.Image(40)
        ' Byte 7 is starred, so only 0x1A is reported, in Middle mode as M, 87 and 1A; asking for
        ' 41 bytes of a 40-byte image returns False.
        Port.EE(7) = "*"
        Board.Fixture.Image(7) = 0
        Board.Fixture.Image(&H1A) = 0
        Port.FormAtMode = SerialPort.Mode.Middle
        Assert.True(Port.Complied16BEE(40))
        Assert.Equal("M8701A,", Port.ErrCode.ToString)
        Assert.False(Port.Complied16BEE(41))
    End Sub

    <Fact>
    Public Sub AnImageOfWholeRowsIsComparedToItsEnd()
        Board.Image(256)
        ' 256 is a whole number of both 16- and 64-byte rows; both comparisons reach the end with
        ' no code, and ReadEEData then holds all 256 bytes.
        Assert.True(Port.Complied16BEE(256))
        Assert.True(Port.Complied64BEE(Port.EE, 256))
        Assert.Equal("", Port.ErrCode.ToString)
        Assert.Equal(256, Port.ReadEEData.Count)
    End Sub

    <Fact>
    Public Sub ImageWrittenBackComparesEqualIn64ByteRows()
        Dim image As Byte() = Board.Image(490)
        ' Byte 300 is 0x12C, the index in the code F8712C. Writing row 0x72 restores it, and row
        ' 0x58 reads back as the first 64 bytes in hex.
        Board.Fixture.Image(300) = 0
        Assert.True(Port.Complied64BEE(Port.EE, 490))
        Assert.Equal("F8712C,", Port.ErrCode.ToString)
        Port.ErrCode.Clear()
        Assert.Equal(1US, Port.Write64BEE(&H72))
        Assert.True(Port.Complied64BEE(Port.EE, 490))
        Assert.Equal("", Port.ErrCode.ToString)
        Assert.Equal(HexOf(image.Take(64)), Port.Read64BEE(&H58))
    End Sub

    <Fact>
    Public Sub ConfigurationRowsAndBytesAreWrittenFromTheImage()
        Dim image As Byte() = Board.Image(490)
        ' The fixture image is reset to 490 zeros, so every byte found later must come from the
        ' writes below.
        Board.Fixture.Image.Clear()
        Board.Fixture.Image.AddRange(New Byte(489) {})
        Assert.True(Port.WritePFConfig())
        ' A port that was never opened returns False with the same EE.
        Assert.False(New SerialPort(0) With {.EE = Port.EE}.WritePFConfig())
        ' Block 0x72 gets the 16 bytes from 272 to 287 of the loaded image.
        Assert.Equal(image.Skip(272).Take(16), Board.Fixture.Blocks(&H72))
        Assert.True(Port.W_PConfig())
        Assert.True(Port.Write2A2B())
        Port.WriteBackBlockDataACPresentsignalSleepTimeMiscConfig(Port.EE)
        For Each i As Integer In {64, 42, 43, 320, 335, 432, 447, 464, 479}
            Assert.Equal(image(i), Board.Fixture.Image(i))
        Next
        ' Byte 336 stays 0 though 320 and 335 are restored, so the writes do not cover every byte
        ' of the image.
        Assert.Equal(0, Board.Fixture.Image(336))
    End Sub

    <Fact>
    Public Sub ClassDataIsReadAfterItsClassIsSelected()
        Board.Fixture.Classes(2) = {&H1A, &H2B, &H3C, &H4D}
        ' Four bytes come back as two hex digits and a comma each; with 5 instead of 3 as the last
        ' argument, the first 12 characters are zeros.
        Assert.Equal("1A,2B,3C,4D,", Port.ReadClassIDEE(2, &H78, 3))
        Assert.Equal("00,00,00,00,", Port.ReadClassIDEE(2, &H78, 5).Substring(0, 12))
    End Sub

    <Fact>
    Public Sub SealAndUnsealWriteTheirWords()
        Board.Image(330)
        Dim f As Fixture = Board.Fixture
        ' Each seal writes 0x62B, to word 0 or to word 0x57; each unseal writes a word built high
        ' byte first from two image bytes, such as 0xF6 and 0xF7 for word 0.
        Assert.True(Port.SealH00062B())
        Assert.Equal(&H62B, f.Words(0)(0))
        Assert.True(Port.SealH57062B())
        Assert.Equal(&H62B, f.Words(&H57)(0))
        Assert.True(Port.UnSealBQ2084())
        Assert.Equal(f.Image(&HF6) * 256 + f.Image(&HF7), f.Words(0)(0))
        Assert.True(Port.UnSealBQ20889(&H4E))
        Assert.Equal(f.Image(&HFA) * 256 + f.Image(&HFB), f.Words(&H4E)(0))
        Assert.True(Port.UnSealBQ20891(&H4D))
        Assert.Equal(f.Image(&H143) * 256 + f.Image(&H144), f.Words(&H4D)(0))
        Assert.Equal(1, f.Mos(&H19))
        Assert.True(Port.UnSealBQ20882())
        Assert.Equal(f.Image(&HF8) * 256 + f.Image(&HF9), f.Words(&H57)(0))
        ' A 200-byte image ends before bytes 0xF6 and 0x143, which the unseals above read, so both
        ' fail and Mos 0x19 keeps its earlier 1.
        Board.Image(200)
        Assert.False(Port.UnSealBQ2084())
        Assert.False(Port.UnSealBQ20891(&H4D))
        Assert.Equal(1, f.Mos(&H19))
        ' A port that was never opened fails to seal.
        Assert.False(New SerialPort(0).SealH00062B())
    End Sub

    <Fact>
    Public Sub ResetWritesItsCommandsForKnownGauges()
        ' 2084 writes 0x653 to word 0 and 0 to word 0x5E; 20889 writes 0x90 to word 0x57 and sets
        ' Mos 0x19; an unknown number such as 1234 returns False.
        Assert.True(Port.Reset(2084))
        Assert.Equal({&H653, 0}, {Board.Fixture.Words(0)(0), Board.Fixture.Words(&H5E)(0)})
        Assert.True(Port.Reset(20889))
        Assert.Equal({&H90, 1}, {Board.Fixture.Words(&H57)(0), Board.Fixture.Mos(&H19)})
        Assert.False(Port.Reset(1234))
    End Sub

    <Fact>
    Public Sub StatusBitsAndThePFFlag()
        ' Word 0x2F at 0x0C sets bits 2 and 3 and PFMode is True, while at 0x03 only bits 0 and 1
        ' are set and it is False. Both status strings list 16 bits highest first, as 0x8421
        ' shows.
        Board.Word(&H2F, &HC)
        Assert.True(Port.PFMode())
        Assert.True(Port.ClearPFFlag())
        ' Clearing the flag writes 0x1712 to word 0.
        Assert.Equal(&H1712, Board.Fixture.Words(0)(0))
        Assert.Equal("0000000000001100", Port.GetStatus8x())
        Board.Word(&H2F, &H3)
        Assert.False(Port.PFMode())
        Board.Fixture.Access(&H54) = &H8421
        Assert.Equal("1000010000100001", Port.GetStatusZ8x())
    End Sub

End Class
