' Drives a test fixture over a serial link and runs pass/fail checks on the readings it returns. A
' port is opened first by GetFreeBoard or GetBoardbyName. Each Write overload then sends a frame,
' sets Flag as a busy marker and blocks in WaitDataRespone until the DataReceived handler stores
' the reply in Respone and clears Flag, or until MaxTime milliseconds pass. TestOCV and TestID
' build on that cycle: they decode two reply bytes into a value, compare it with limits and append
' mode-prefixed codes to ErrCode on failure. FixTure keeps a per-fixture use counter in a text
' file.
Imports System.Text
Imports System.Threading
Imports Microsoft.VisualBasic

Partial Public Class SerialPort

    ''' <summary>
    ''' Returns milliseconds since system start as an unsigned value; WaitDataRespone and
    ''' DataReceived subtract two readings of it to measure elapsed time against MaxTime.
    ''' </summary>
    Private Declare Function timeGetTime Lib "winmm.dll" () As UInteger

    ''' <summary>
    ''' Declared WithEvents so the DataReceived handler below can attach with a Handles clause. It
    ''' is created only by GetFreeBoard or GetBoardbyName, so a Write before either of them fails
    ''' into its catch and returns Buffer.Error.
    ''' </summary>
    Private WithEvents _SerialPort As IO.Ports.SerialPort
    Private _FormAtMode As Mode
    ''' <summary>
    ''' Holds the last reply captured by DataReceived, or Nothing after a receive error; the Write
    ''' methods do not clear it, so a timed-out call leaves the previous reply in place.
    ''' </summary>
    Private ResponeByte As Byte()
    Private _EE() As String
    Private ATMaxi As Integer
    Private AtMini As Integer
    Private NowByte As Byte
    Private NowBl As Boolean
    Private NowIC As UInt16

    Public Event [Error] As ErrorEventHandler
    Public Event DataRespone As DataResponeEventHandler
    Public Event DataSend As DataSendEventHandler

    Public Property ATMax() As Integer
        Get
            Return ATMaxi
        End Get
        Set(ByVal value As Integer)
            ATMaxi = value
        End Set
    End Property

    Public Property ATMin() As Integer
        Get
            Return AtMini
        End Get
        Set(ByVal value As Integer)
            AtMini = value
        End Set
    End Property

    ''' <summary>
    ''' Busy marker for the request/reply cycle: each Write sets it before sending and returns
    ''' Buffer.Busy while it is set. DataReceived, a timeout in WaitDataRespone or any failure path
    ''' clears it.
    ''' </summary>
    Public Property Flag() As Boolean
        Get
            Return _Flag
        End Get
        Set(ByVal value As Boolean)
            _Flag = value
        End Set
    End Property

    ''' <summary>
    ''' Timeout in milliseconds, used by WaitDataRespone for the whole reply wait and by
    ''' DataReceived while it waits for ReadDataLength bytes.
    ''' </summary>
    Public Property MaxTime() As Integer
        Get
            Return _MaxTime
        End Get
        Set(ByVal value As Integer)
            _MaxTime = value
        End Set
    End Property

    Public Property FormAtMode() As Mode
        Get
            Return _FormAtMode
        End Get
        Set(ByVal value As Mode)
            _FormAtMode = value
        End Set
    End Property

    Public ReadOnly Property Respone() As Byte()
        Get
            Return ResponeByte
        End Get
    End Property

    ''' <summary>
    ''' When nonzero, DataReceived waits until exactly this many bytes are buffered, or MaxTime
    ''' passes, before reading; zero means read whatever has arrived.
    ''' </summary>
    Public Property ReadDataLength() As Integer
        Get
            Return _ReadDataLen
        End Get
        Set(ByVal value As Integer)
            _ReadDataLen = value
        End Set
    End Property

    ''' <summary>
    ''' Entries are compared as strings against read-back data by the block checks below, and
    ''' WritePFConfig parses entries 272 through 287 as hex bytes; an entry containing * is skipped
    ''' in the comparisons.
    ''' </summary>
    Public Property EE() As String()
        Get
            Return _EE
        End Get
        Set(ByVal value As String())
            _EE = value
        End Set
    End Property

    Public Property ReadEEData() As List(Of String)
        Get
            Return _ReadEEData
        End Get
        Set(ByVal value As List(Of String))
            _ReadEEData = value
        End Set
    End Property

    ''' <summary>
    ''' TestOCV and TestID append failure codes here, each preceded by a letter for FormAtMode.
    ''' </summary>
    Public Property ErrCode() As StringBuilder
        Get
            Return sbErrCode
        End Get
        Set(ByVal value As StringBuilder)
            sbErrCode = value
        End Set
    End Property

    ''' <summary>
    ''' Checks one 16-entry block of EE against Read, where L minus 96 is the block index; entries
    ''' containing * match anything. The final block may be partial: with 40 entries, L = 98 is the
    ''' last block since 40 \ 16 + 96 = 98, and 40 Mod 16 = 8 limits c to 0..7, comparing entries 32
    ''' to 39.
    ''' </summary>
    Private Function ReadEE16BComplit(ByVal Read As String(), ByVal L As Integer) As Boolean
        For c As Integer = 0 To IIf(L = EE.Length \ 16 + 96, IIf(Not EE.Length Mod 16 = 0, EE.Length Mod 16 - 1, 15), 15)
            If InStr(EE((L - 96) * 16 + c), "*") = 0 AndAlso EE((L - 96) * 16 + c) <> Read(c) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same block check with 64-entry blocks numbered from 88: with 100 entries, L = 89 is last and
    ''' only d = 0..35 (entries 64 to 99) are compared. Any exception, such as Read holding fewer
    ''' entries than the block needs, yields False instead of propagating.
    ''' </summary>
    Private Function ReadEE64BComplit(ByVal Read As String(), ByVal L As Integer) As Boolean
        Try
            For d As Integer = 0 To IIf(L = EE.Length \ 64 + 88, IIf(Not EE.Length Mod 64 = 0, EE.Length Mod 64 - 1, 63), 63)
                If InStr(EE((L - 88) * 64 + d), "*") = 0 AndAlso EE((L - 88) * 64 + d) <> Read(d) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the first port, in the order GetPortNames lists them, that accepts Open with 19200
    ''' baud, 8 data bits, no parity and one stop bit. Returns False when no ports exist or none
    ''' opens, and reports unexpected errors through CreateError.
    ''' </summary>
    Public Function GetFreeBoard() As Boolean
        Try
            If _SerialPort Is Nothing Then
                _SerialPort = New IO.Ports.SerialPort
            End If
            With _SerialPort
                ' An open port is closed first so the settings below apply to a fresh Open and the
                ' port name can be changed.
                If .IsOpen Then .Close()
                .BaudRate = 19200
                .DataBits = 8
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .DtrEnable = True
                .WriteTimeout = 200
                .ReadTimeout = 1000
                Try
                    Dim PortNames As String() = IO.Ports.SerialPort.GetPortNames()
                    If PortNames.Length > 0 Then
                        For Each s As String In PortNames
                            If .IsOpen = False Then
                                .PortName = s
                                Try
                                    .Open()
                                    Return True
                                Catch ex As Exception
                                    ' A port that is missing or held elsewhere throws on Open; the
                                    ' error is dropped and the next name is tried.
                                    Err.Clear()
                                End Try
                            End If
                        Next
                    Else
                        Return False
                    End If
                    If .IsOpen = False Then
                        Return False
                    End If
                Catch ex As Exception
                    Flag = False
                    CreateError("9999", "GetFreeme", ex.Message, False)
                    Return False
                End Try
            End With
        Catch ex As Exception
            Flag = False
            CreateError("9999", "GetFreeme", ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same setup as GetFreeBoard, but only the given port name is tried; an Open failure is
    ''' swallowed and reported as False.
    ''' </summary>
    Public Function GetBoardbyName(ByVal portName As String) As Boolean
        Try
            If _SerialPort Is Nothing Then
                _SerialPort = New IO.Ports.SerialPort
            End If
            With _SerialPort
                If .IsOpen Then .Close()
                .BaudRate = 19200
                .DataBits = 8
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .DtrEnable = True
                .WriteTimeout = 200
                .ReadTimeout = 1000
                Try
                    If .IsOpen = False Then

                        .PortName = portName
                        Try
                            .Open()
                            Return True
                        Catch ex As Exception
                            Err.Clear()
                        End Try

                    End If
                    If .IsOpen = False Then
                        Return False
                    End If
                Catch ex As Exception
                    Flag = False
                    CreateError("9999", "GetBoardbyName", ex.Message, False)
                    Return False
                End Try
            End With
        Catch ex As Exception
            Flag = False
            CreateError("9999", "GetBoardbyName", ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses cmd as dash-separated hex bytes, so "0A-1B-2C" becomes &amp;H0A, &amp;H1B, &amp;H2C;
    ''' at least three tokens are required. ReceivedBytes becomes ReceivedBytesThreshold, the
    ''' buffered byte count that raises DataReceived, and the result comes from WaitDataRespone.
    ''' </summary>
    Public Function Write(ByVal cmd As String, ByVal ReceivedBytes As Integer) As Buffer
        Try
            Dim d As String() = cmd.Split("-")
            If d.Length < 3 Then Return Buffer.Error
            If Flag = True Then
                Return Buffer.Busy
            End If
            Dim buf(d.Length - 1) As Byte
            For i = 0 To d.Length - 1
                buf(i) = Val("&h" & d(i))
            Next
            ' Set only after the checks above, so a rejected command leaves the busy state
            ' untouched; the catch clears it if sending fails.
            Flag = True
            With _SerialPort
                .ReceivedBytesThreshold = ReceivedBytes

                .Write(buf, 0, buf.Length)
                RaiseEvent DataSend(buf)
                Write = WaitDataRespone()
            End With
        Catch ex As Exception
            Flag = False
            Err.Clear()
            Return Buffer.Error
        End Try
    End Function

    ''' <summary>
    ''' Here the last token is not sent but read by Val as a decimal threshold: "0A-1B-2C-5" sends
    ''' three bytes and waits for 5. Because three tokens are still required, the shortest accepted
    ''' command carries two data bytes.
    ''' </summary>
    Public Function Write(ByVal cmd As String) As Buffer
        Try
            Dim d As String() = cmd.Split("-")
            If d.Length < 3 Then Return Buffer.Error
            If Flag = True Then
                Return Buffer.Busy
            End If
            Dim buf(d.Length - 2) As Byte
            For i = 0 To d.Length - 2
                buf(i) = Val("&h" & d(i))
            Next
            Flag = True
            With _SerialPort
                .ReceivedBytesThreshold = Val(d(d.Length - 1))

                .Write(buf, 0, buf.Length)
                RaiseEvent DataSend(buf)
                Write = WaitDataRespone()
            End With
        Catch ex As Exception
            Flag = False
            Err.Clear()
            Return Buffer.Error
        End Try
    End Function

    ''' <summary>
    ''' Sends a ready-made frame of at least three bytes; Nothing or a shorter array returns
    ''' Buffer.Error without touching Flag.
    ''' </summary>
    Public Function Write(ByVal ob As Byte(), ByVal ReceivedBytes As Integer) As Buffer
        Try
            If ob Is Nothing Then
                Return Buffer.Error
            End If
            If ob.Length < 3 Then
                Return Buffer.Error
            End If
            If Flag = True Then
                Return Buffer.Busy
            End If
            Flag = True
            With _SerialPort
                .ReceivedBytesThreshold = ReceivedBytes
                .Write(ob, 0, ob.Length)
                RaiseEvent DataSend(ob)
                Write = WaitDataRespone()
            End With
        Catch ex As Exception
            Flag = False
            Err.Clear()
            Return Buffer.Error
        End Try
    End Function

    ''' <summary>
    ''' Builds a 19-byte frame: three fixed leading bytes, then EE entries 272 to 287, each parsed
    ''' as hex into positions 3 to 18. The frame is sent up to three times until a reply arrives,
    ''' then ReadSMBusBlock is called whatever the outcome; the result reports only whether the last
    ''' attempt was answered.
    ''' </summary>
    Public Function WritePFConfig() As Boolean
        Dim bA(18) As Byte
        For i As Integer = 0 To 15
            bA(i + 3) = Val("&h" & EE(272 + i))
        Next
        bA(0) = &HCC
        bA(1) = &H30
        bA(2) = &H71
        Dim Times As UInt16 = 0
        Dim bR As Buffer
        ' Busy and error results count as attempts too, so three of them end the loop with False.
        Do
            bR = Write(bA, 5)
            Times += 1
        Loop Until bR = Buffer.Ined Or Times >= 3

        ReadSMBusBlock(&H72, 20, True)
        Return bR = Buffer.Ined
    End Function

    ''' <summary>
    ''' Polls Flag every 20 ms, pumping the message loop so the form stays responsive, until it
    ''' clears or MaxTime ms pass. Any clearing of Flag counts as a reply, including the one in
    ''' DataReceived's error handler. On timeout both port buffers are discarded so stale bytes are
    ''' not read as the answer to the next request.
    ''' </summary>
    Public Function WaitDataRespone() As Buffer
        Try
            Dim TimedOut As Boolean = True
            Dim T As Long = timeGetTime
            Do While timeGetTime - T <= MaxTime
                If Flag = True Then
                    Thread.Sleep(20)
                    Application.DoEvents()
                Else
                    TimedOut = False
                    Exit Do
                End If
            Loop
            If TimedOut = True Then
                Flag = False
                _SerialPort.DiscardInBuffer()
                _SerialPort.DiscardOutBuffer()
                Return Buffer.TimeOut
            End If
            Return Buffer.Ined
        Catch ex As Exception
            Flag = False
            _SerialPort.DiscardInBuffer()
            _SerialPort.DiscardOutBuffer()
            CreateError(Err.Number, "WaitDataRespone", ex.Message, False)
            Return Buffer.Error
        End Try
    End Function

    ''' <summary>
    ''' Runs on the port's event thread once ReceivedBytesThreshold bytes are buffered. With
    ''' ReadDataLength set it busy-waits until the buffer holds exactly that count or MaxTime
    ''' passes, then reads what is there; with it zero it reads at once.
    ''' </summary>
    Private Sub DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _SerialPort.DataReceived
        Try
            If ReadDataLength <> 0 Then
                Dim DataCum As Integer = _SerialPort.BytesToRead
                Dim Start As Long = timeGetTime
                Do While Not DataCum = ReadDataLength And timeGetTime - Start < MaxTime
                    DataCum = _SerialPort.BytesToRead
                Loop
                ' If nothing is buffered, Flag stays set and the waiting Write ends with
                ' Buffer.TimeOut.
                If DataCum > 0 Then
                    ' VB array bounds are inclusive, so D has DataCum + 1 elements and its last
                    ' one stays zero; a 5-byte reply yields a 6-element Respone.
                    Dim D(DataCum) As Byte
                    _SerialPort.Read(D, 0, DataCum)
                    ResponeByte = D
                    Flag = False
                    RaiseEvent DataRespone(D)
                    Exit Try
                End If
            Else
                Dim DataCum As Integer = _SerialPort.BytesToRead
                If DataCum > 0 Then
                    Dim D(DataCum) As Byte
                    _SerialPort.Read(D, 0, DataCum)
                    ResponeByte = D
                    Flag = False
                    RaiseEvent DataRespone(D)
                End If
            End If
        Catch ex As Exception
            Flag = False
            ResponeByte = Nothing
            CreateError(Err.Number, "DataReceived", ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a use counter for the fixture named FN in a text file under MSCOMM\FixTrue, on drive D
    ''' when the machine reports more than one drive, otherwise on C. Each call adds one to the
    ''' stored count, while the result uses the count read before that increment.
    ''' </summary>
    Public Function FixTure(ByVal FN As String) As FixtureEnum
        Dim UseTimes As Integer = 1
        Dim MaxTimes As Integer = 20000
        Dim AlarmTimes As Integer = 19000
        Try
            If My.Computer.FileSystem.Drives.Count > 1 Then
                If Not My.Computer.FileSystem.DirectoryExists("D:\MSCOMM\") Then
                    My.Computer.FileSystem.CreateDirectory("D:\MSCOMM\")
                End If
                If Not My.Computer.FileSystem.DirectoryExists("D:\MSCOMM\FixTrue\") Then
                    My.Computer.FileSystem.CreateDirectory("D:\MSCOMM\FixTrue\")
                End If
            Else
                If Not My.Computer.FileSystem.DirectoryExists("C:\MSCOMM\") Then
                    My.Computer.FileSystem.CreateDirectory("C:\MSCOMM\")
                End If
                If Not My.Computer.FileSystem.DirectoryExists("C:\MSCOMM\FixTrue\") Then
                    My.Computer.FileSystem.CreateDirectory("C:\MSCOMM\FixTrue\")
                End If
            End If
        Catch ex As Exception
        End Try
        ' Errors while creating folders are ignored above; a missing folder then surfaces as an
        ' exception from the StreamWriter, which this method does not catch.
        FN = IIf(My.Computer.FileSystem.Drives.Count > 1, "D:\MSCOMM\FixTrue\", "c:\MSCOMM\FixTrue\") & FN
        ' A new file starts at a count of 1 with limits 20000 and 19000, and the first call
        ' returns Free.
        If Not My.Computer.FileSystem.FileExists(FN) Then
            Using sw As New IO.StreamWriter(FN, True, Encoding.GetEncoding("BIG5"))
                sw.WriteLine("治具已使用次數 = " & UseTimes)
                sw.WriteLine("治具可使用次數 = " & MaxTimes)
                sw.WriteLine("治具警告使用次數 = " & AlarmTimes)
            End Using
            Return FixtureEnum.Free
        End If
        Using sr As New IO.StreamReader(FN, Encoding.GetEncoding("BIG5"), True)
            ' Only the used-count line is read back; the limits always come from the local
            ' constants, so values edited in the file are overwritten on the next save.
            Do While sr.Peek > 0
                Dim s As String = sr.ReadLine
                If InStr(s, "治具已使用次數") <> 0 Then
                    UseTimes = Val(Mid(s, InStr(s, "=") + 1).Trim)
                End If
            Loop
        End Using
        Using sw As New IO.StreamWriter(FN, False, Encoding.GetEncoding("BIG5"))
            sw.WriteLine("治具已使用次數 = " & UseTimes + 1)
            sw.WriteLine("治具可使用次數 = " & MaxTimes)
            sw.WriteLine("治具警告使用次數 = " & AlarmTimes)
        End Using
        ' Example: a stored count of 19001 is rewritten as 19002 and returns Alarn; 20001 returns
        ' End.
        If UseTimes > MaxTimes Then
            Return FixtureEnum.End
        End If
        If UseTimes > AlarmTimes Then
            Return FixtureEnum.Alarn
        End If
        Return FixtureEnum.Free
    End Function

    ''' <summary>
    ''' Compares a voltage read through the fixture with the word from ReadSMBusWord(9) and passes
    ''' when they differ by at most OCV, showing both in tBox as voltage#gauge. A failing pair gets
    ''' one retry after 500 ms; if it still fails, the calibration call is tried only for bq _84
    ''' with CalibVoltage set and the gap within iValues.
    ''' </summary>
    Public Function TestOCV(ByVal OCV As Integer, ByRef tBox As TextBox, Optional ByVal bq As bq = SerialPort.bq._84, Optional ByVal CalibVoltage As Boolean = False, Optional ByVal iValues As Integer = 20) As Boolean
        ' Any failing statement, such as indexing a short or missing Respone, moves on to the next
        ' one instead of throwing.
        On Error Resume Next
        TestOCV = True
        If bq = SerialPort.bq._857 Or bq = SerialPort.bq._889 Or bq = SerialPort.bq._891 Then
            BIOn()
        End If
        Application.DoEvents()
        Dim bR As Byte()
        ' The first result is kept in bf and the second send's result is discarded; a third
        ' attempt is made only when bf converts to False.
        Dim bf As Buffer = Write(Command.Read821VoltageValue, 5)
        Thread.Sleep(100)
        Write(Command.Read821VoltageValue, 5)
        Thread.Sleep(100)
        If Not bf Then
            bf = Write(Command.Read821VoltageValue, 5)
        End If
        bR = Respone
        ' Bytes 3 and 4 of the reply form a little-endian 16-bit value: byte 3 = &H10 and byte 4 =
        ' &H2E give 46 * 256 + 16 = 11792.
        Dim sVolt As String = bR(4) * 256 + bR(3)
        Dim sGauge As String = Nothing
        If bf Then
            sGauge = ReadSMBusWord(9, False)
        End If
        tBox.Text = sVolt & "#" & sGauge
        If Math.Abs(Val(sVolt) - Val(sGauge)) > OCV Then
            If bq = SerialPort.bq._857 Or bq = SerialPort.bq._889 Or bq = SerialPort.bq._891 Then
                BIOn()
                BIOn()
            End If
            Thread.Sleep(500)
            Application.DoEvents()
            bf = Write(Command.Read821VoltageValue, 5)
            bR = Respone
            sVolt = bR(4) * 256 + bR(3)
            sGauge = ReadSMBusWord(9, False)
            tBox.Text = sVolt & "#" & sGauge
            If Math.Abs(Val(sVolt) - Val(sGauge)) > OCV Then
                If CalibVoltage And Math.Abs(Val(sVolt) - Val(sGauge)) <= iValues And bq = SerialPort.bq._84 Then
                    ' A nonzero return from the calibration call is a failure; zero keeps TestOCV
                    ' True even though the readings differed.
                    If CalibVoltageBQ2084(OCV) <> 0 Then
                        TestOCV = False
                        ' Final gives F, Middle M, Sorting S and any other mode Q.
                        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.VOLTAGETOLERANCE))
                        Return False
                    End If
                Else
                    TestOCV = False
                    sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.VOLTAGETOLERANCE))
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads an ID value up to three times (Times 0, 1, 2) and passes as soon as one reading lies
    ''' in IDMin..IDMax inclusive. Error codes are appended only on the third attempt, so earlier
    ''' misses leave ErrCode unchanged.
    ''' </summary>
    Public Function TestID(ByVal IDMax As Integer, ByVal IDMin As Integer, ByRef tBox As TextBox) As Boolean
        On Error Resume Next
        TestID = True
        Dim Times As Integer = 0
        Do
            TestID = True
            If Write(Command.Read821IDValue, 5) = Buffer.Ined Then
                Thread.Sleep(100)
                Dim bR As Byte() = Respone
                ' Decoded like the voltage in TestOCV: byte 4 is the high byte, byte 3 the low
                ' byte.
                Dim sID As String = bR(4) * 256 + bR(3)
                tBox.Text = sID
                If Not (Val(sID) >= IDMin And Val(sID) <= IDMax) Then
                    TestID = False
                    If Times >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If Times >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.IDMEASURE))
                Else
                    Exit Do
                End If
                ' Reached only for an out-of-range reading, since an in-range one exits the loop
                ' above; a reading under 10 then adds a second code after the IDMEASURE one.
                If Val(sID) < 10 Then
                    TestID = False
                    If Times >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If Times >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ID10))
                End If
                If Val(sID) > 65535 Then
                    TestID = False
                    If Times >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If Times >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ID65535))
                End If
            Else
                ' A write that is busy, timed out or failed counts as a failed attempt with the
                ' IDMEASURE code.
                TestID = False
                If Times >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                If Times >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.IDMEASURE))
            End If
            If TestID Then Exit Do
            Times += 1
        Loop While Times <= 2
    End Function
End Class
