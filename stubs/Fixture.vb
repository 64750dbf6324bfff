' Stand-in for the 821 fixture board with a battery pack on its SMBus, a device that is not here.
' It serves the far end of a pseudo-terminal pair that socat makes; the near end is linked under a
' COM-style name in the working folder, which the library opens by name. It answers from its
' state, and writes change that state; a command it does not know gets no reply. As a program:
' Fixture.exe [COM name] [settings file], until it is stopped.

Public Class Fixture
    Implements IDisposable

    ' Gauge words: successive readings, the last one repeats.
    Public ReadOnly Words As New Dictionary(Of Integer, List(Of Integer))
    ' The word that reads back after a command is written to 0x00 or 0x57.
    Public ReadOnly Access As New Dictionary(Of Integer, Integer)
    Public ReadOnly Blocks As New Dictionary(Of Integer, Byte())
    Public ReadOnly Classes As New Dictionary(Of Integer, Byte())
    Public ReadOnly Image As New List(Of Byte)
    ' Board readings by CC 60 command (10 AT, 13 ID, 15 voltage, 1B data, 1C clock) and board
    ' values by CC 80 command (05 load current, 07 charger current).
    Public ReadOnly Readings As New Dictionary(Of Integer, List(Of Integer))
    Public ReadOnly Values As New Dictionary(Of Integer, List(Of Integer))
    ' OCP (16) and OCCP (1A) results: two bytes, 0 and 0 for a pass.
    Public ReadOnly Protection As New Dictionary(Of Integer, Byte())
    Public ReadOnly Setpoints As New Dictionary(Of Integer, Integer)
    Public ReadOnly Mos As New Dictionary(Of Integer, Integer)
    Public ReadOnly BoardEE As New Dictionary(Of Integer, Integer)
    Public FW As String = ""

    Private ReadOnly Socat As Process
    Private ReadOnly Client As Socket
    Private ClassSelected As Integer = -1

    Public Sub New(ByVal ComName As String, Optional ByVal Settings As String = Nothing)
        If Settings IsNot Nothing Then Load(Settings)
        IO.File.Delete(ComName)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,link={0},raw,echo=0 tcp:127.0.0.1:{1}", ComName, CType(listener.LocalEndpoint, IPEndPoint).Port)) With {.UseShellExecute = False})
        Client = listener.AcceptSocket()
        listener.Stop()
        Do Until IO.File.Exists(ComName)
            Thread.Sleep(20)
        Loop
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ' Settings: one "kind key = values" line each, numbers in hex; ";" starts a comment.
    ' word 09 = 3000 2EE0 (successive readings), access 0004 = 0C00, block 20 = text,
    ' class 02 = 01 02 03, image = 1A 2B ... (lines add up), reading 10 = 283C, value 05 = 07D0,
    ' protection 16 = 00 00, fw = text.
    Public Sub Load(ByVal Settings As String)
        For Each d As IDictionary In New IDictionary() {Words, Access, Blocks, Classes, Readings, Values, Protection, Setpoints, Mos, BoardEE}
            d.Clear()
        Next
        Image.Clear()
        For Each line As String In IO.File.ReadAllLines(Settings)
            If line.Trim = "" OrElse line.TrimStart.StartsWith(";") OrElse InStr(line, "=") = 0 Then Continue For
            Dim head As String() = line.Substring(0, line.IndexOf("=")).Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim text As String = line.Substring(line.IndexOf("=") + 1).Trim
            Dim key As Integer = If(head.Length > 1, CInt("&H" & head(1)), 0)
            Select Case head(0).ToLower
                Case "word" : Words(key) = Numbers(text)
                Case "access" : Access(key) = Numbers(text)(0)
                Case "block" : Blocks(key) = Encoding.ASCII.GetBytes(text)
                Case "class" : Classes(key) = Numbers(text).Select(Function(n) CByte(n)).ToArray
                Case "image" : Image.AddRange(Numbers(text).Select(Function(n) CByte(n)))
                Case "reading" : Readings(key) = Numbers(text)
                Case "value" : Values(key) = Numbers(text)
                Case "protection" : Protection(key) = Numbers(text).Select(Function(n) CByte(n)).ToArray
                Case "fw" : FW = text
            End Select
        Next
    End Sub

    Private Shared Function Numbers(ByVal text As String) As List(Of Integer)
        Return text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt("&H" & s) And &HFFFF).ToList
    End Function

    ' Takes the next of successive readings; the last one stays.
    Private Shared Function NextOf(ByVal d As Dictionary(Of Integer, List(Of Integer)), ByVal key As Integer) As Integer
        Dim l As List(Of Integer) = d(key)
        Dim v As Integer = l(0)
        If l.Count > 1 Then l.RemoveAt(0)
        Return v
    End Function

    Private Sub Serve()
        Try
            Do
                Dim frame As New List(Of Byte)
                Dim need As Integer = 6
                Do
                    ' A command's bytes come together; 200 ms of quiet ends a shorter one.
                    If frame.Count > 0 AndAlso Not Client.Poll(200000, SelectMode.SelectRead) Then Exit Do
                    Dim b(0) As Byte
                    If Client.Receive(b) = 0 Then Return
                    frame.Add(b(0))
                    If frame.Count = 2 AndAlso frame(0) = &HCC AndAlso (b(0) = &H30 Or b(0) = &H32 Or b(0) = &H34) Then need = 19
                Loop While frame.Count < need
                Dim reply As Byte()
                SyncLock Words
                    reply = Answer(frame.ToArray)
                End SyncLock
                If reply IsNot Nothing Then Client.Send(reply)
            Loop
        Catch ex As Exception
            ' Disposed.
        End Try
    End Sub

    Private Function Answer(ByVal f As Byte()) As Byte()
        If f.Length < 3 Then Return Nothing
        Dim lo As Integer = If(f.Length > 3, f(3), 0), hi As Integer = If(f.Length > 4, f(4), 0)
        Select Case f(0) * 256 + f(1)
            Case &HAA20
                If Not Words.ContainsKey(f(2)) Then Return Nothing
                Dim v As Integer = NextOf(Words, f(2))
                Return {&HAA, &H20, f(2), CByte(v And &HFF), CByte(v >> 8)}
            Case &HAA30
                Dim data As Byte() = Nothing
                If Blocks.ContainsKey(f(2)) Then
                    data = Blocks(f(2))
                ElseIf ClassSelected >= 0 Then
                    data = Classes(ClassSelected)
                    ClassSelected = -1
                ElseIf f(2) >= &H60 Then
                    data = Image.Skip((f(2) - &H60) * 16).Take(16).ToArray
                ElseIf f(2) >= &H58 Then
                    data = Image.Skip((f(2) - &H58) * 64).Take(64).ToArray
                End If
                If data Is Nothing OrElse data.Length = 0 Then Return Nothing
                Return New Byte() {&HAA, &H30, f(2), CByte(data.Length)}.Concat(data).ToArray
            Case &HAA60
                If f(2) = &H50 Then
                    If lo < Image.Count Then Image(lo) = hi
                Else
                    Dim v As Integer = lo + hi * 256
                    If f(2) = &H77 AndAlso Classes.ContainsKey(v) Then ClassSelected = v
                    If (f(2) = &H0 Or f(2) = &H57) AndAlso Access.ContainsKey(v) Then v = Access(v)
                    Words(f(2)) = New List(Of Integer) From {v}
                End If
                Return f.Take(5).ToArray
            Case &HCC60
                Select Case f(2)
                    Case &H0
                        Return New Byte() {&HCC, &H60, 0, CByte(FW.Length)}.Concat(Encoding.ASCII.GetBytes(FW)).ToArray
                    Case &HC To &HF
                        Setpoints(f(2)) = lo + hi * 256
                    Case &H16, &H1A
                        If Not Protection.ContainsKey(f(2)) Then Return Nothing
                        Return {&HCC, &H60, f(2), Protection(f(2))(0), Protection(f(2))(1)}
                    Case &H17 To &H19
                        Mos(f(2)) = lo
                    Case Else
                        If Not Readings.ContainsKey(f(2)) Then Return Nothing
                        Dim v As Integer = NextOf(Readings, f(2))
                        Return {&HCC, &H60, f(2), CByte(v And &HFF), CByte(v >> 8)}
                End Select
                Return f.Take(5).ToArray
            Case &HCC80
                If Not Values.ContainsKey(f(2)) Then Return Nothing
                Dim v As Integer = NextOf(Values, f(2))
                Return {&HCC, &H80, f(2), CByte(v And &HFF), CByte(v >> 8)}
            Case &HCC50
                BoardEE(f(2)) = lo
                Return f.Take(5).ToArray
            Case &HCC30
                If f(2) <> &H71 OrElse f.Length < 19 Then Return Nothing
                Blocks(&H72) = f.Skip(3).ToArray
                Return f.Take(5).ToArray
            Case &HCC32, &HCC34
                If f.Length < 19 Then Return Nothing
                For i As Integer = 0 To 15
                    If (f(2) - &H60) * 16 + i < Image.Count Then Image((f(2) - &H60) * 16 + i) = f(3 + i)
                Next
                Return f.Take(5).ToArray
        End Select
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
        If Not Socat.WaitForExit(3000) Then Socat.Kill()
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim name As String = If(args.Length > 0, args(0), "COM3")
        Dim settings As String = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "fixture.ini"))
        Using f As New Fixture(name, settings)
            Console.WriteLine("821 fixture stand-in on " & name)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Class
