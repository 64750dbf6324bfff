' Runs pack tests over the serial link by sending formatted command strings through Write and
' decoding the reply bytes left in the shared Respone field. The small read/write helpers at the
' bottom are the only code that touches Respone; the grid checks, FCC writers and current tests
' build on them in timed loops. Results are reported three ways: a Boolean return, the back colour
' of grid column 1, and codes appended to the shared sbErrCode builder with a letter picked from
' FormAtMode. The current tests switch a MOS state, set voltage and current with the 821 commands,
' and poll with sleeps and Application.DoEvents so the UI keeps repainting. They switch the MOS
' off again on every path that ends the test.
Imports System.Threading

Partial Public Class SerialPort

#Region "Function"

    Public Function GetFlagv(ByRef DataGridView4 As DataGridView, I As Integer, v As Integer) As Boolean
        If DataGridView4(11, I).Value Then
            If v >= Val(DataGridView4(8, I).Value) And v <= Val(DataGridView4(9, I).Value) Then
                DataGridView4(1, I).Style.BackColor = Color.LimeGreen
            Else
                ' Val then CStr turns each bound cell into a plain number string, so " 12abc"
                ' becomes "12". The error code is logged only if ReadFailRegister also rejects the
                ' value.
                If Not ReadFailRegister(NowByte, CStr(Val(DataGridView4(8, I).Value)), CStr(Val(DataGridView4(9, I).Value)), True, Nothing, Nothing, False, 10) Then
                    sbErrCode.Append(DataGridView4(10, I).Value & ",")
                    DataGridView4(1, I).Style.BackColor = Color.Red
                Else
                    DataGridView4(1, I).Style.BackColor = Color.LimeGreen
                End If
                Return True
            End If
        Else
            DataGridView4(1, I).Style.BackColor = Color.Yellow
            Return False
        End If
    End Function

    ''' <summary>
    ''' Text version of GetFlagv: v passes when it equals any of columns 4 to 7. Columns 11, 10 and
    ''' 1 and the return values work the same way as in GetFlagv.
    ''' </summary>
    Public Function GetFlagS(ByRef DataGridView4 As DataGridView, I As Integer, v As String) As Boolean
        If DataGridView4(11, I).Value Then
            If DataGridView4(4, I).Value = v Or DataGridView4(5, I).Value = v Or DataGridView4(6, I).Value = v Or DataGridView4(7, I).Value = v Then
                DataGridView4(1, I).Style.BackColor = Color.LimeGreen
            Else
                ' The retry passes all four candidate cells as numeric strings, together with the
                ' current NowBl and NowIC state.
                If Not ReadFailRegister(NowByte, CStr(Val(DataGridView4(4, I).Value)), CStr(Val(DataGridView4(5, I).Value)), False, CStr(Val(DataGridView4(6, I).Value)), CStr(Val(DataGridView4(7, I).Value)), NowBl, NowIC) Then
                    sbErrCode.Append(DataGridView4(10, I).Value & ",")
                    DataGridView4(1, I).Style.BackColor = Color.Red
                Else
                    DataGridView4(1, I).Style.BackColor = Color.LimeGreen
                End If
                Return True
            End If
        Else
            DataGridView4(1, I).Style.BackColor = Color.Yellow
            Return False
        End If
    End Function

    ''' <summary>
    ''' Picks a random value from row 16's bounds and writes it as two bytes. Random.Next excludes
    ''' the upper bound, so column 9 itself is never written, though the read-back check below
    ''' accepts it. Each write that fails is tried once more, and the second result is ignored.
    ''' </summary>
    Public Function WriteFCC(ByRef DataGridView4 As DataGridView) As Boolean
        Dim R As New Random
        ' A value of 65536 or more makes CByte of the high byte throw, and nothing here catches
        ' it.
        Dim FCC As Integer = R.Next(CInt(Val(DataGridView4(8, 16).Value)), CInt(Val(DataGridView4(9, 16).Value)))
        ' High byte first, then low: 4660 goes out as 18 to &H36 and 52 to &H37.
        If Not WriteLowByte50(&H36, CByte(FCC \ 256)) Then
            WriteLowByte50(&H36, CByte(FCC \ 256))
        End If
        If Not WriteLowByte50(&H37, CByte(FCC Mod 256)) Then
            WriteLowByte50(&H37, CByte(FCC Mod 256))
        End If
        If Not WriteLowByte50(&HC, 0) Then
            WriteLowByte50(&HC, 0)
        End If
        If Not WriteLowByte50(&HD, 1) Then
            WriteLowByte50(&HD, 1)
        End If

        Dim S As String = ReadSMBusWord(&H9)
        ' A word read back as 0 gets one more read before it is compared.
        S = ReadSMBusWord(&H10)
        If Val(S) = 0 Then
            S = ReadSMBusWord(&H10)
        End If
        ' Succeeds only if the word at &H10 lies within the same row-16 bounds, inclusive, and
        ' &H17 then reads exactly 1.
        If Val(S) <= Val(DataGridView4(9, 16).Value) And Val(S) >= Val(DataGridView4(8, 16).Value) Then
            S = ReadSMBusWord(&H17)
            If Val(S) = 0 Then
                S = ReadSMBusWord(&H17)
            End If
            If Val(S) = 1 Then
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes a random value in [min, max) to one of two register sets. Note that the parameter
    ''' order is max before min. Index 1 uses &amp;HC/&amp;HD and &amp;H52/&amp;H53; any other index
    ''' uses &amp;H1A/&amp;H1B and &amp;H5A/&amp;H5B. Unlike the grid version, the two flag bytes go
    ''' out before the value. Write failures do not change the True result. Only an exception, such
    ''' as min greater than max or a value above 65535, returns False.
    ''' </summary>
    Public Function WriteFCC(index As UInt16, max As UInt16, min As UInt16) As Boolean
        Try
            Dim R As Random
            Dim FCC As Integer
            If index = 1 Then
                R = New Random
                FCC = R.Next(min, max)
                If Not WriteLowByte50(&HC, 0) Then
                    WriteLowByte50(&HC, 0)
                End If
                If Not WriteLowByte50(&HD, 1) Then
                    WriteLowByte50(&HD, 1)
                End If
                If Not WriteLowByte50(&H52, CByte(FCC \ 256)) Then
                    WriteLowByte50(&H52, CByte(FCC \ 256))
                End If
                If Not WriteLowByte50(&H53, CByte(FCC Mod 256)) Then
                    WriteLowByte50(&H53, CByte(FCC Mod 256))
                End If
                Return True
            End If

            Dim R2 As New Random
            Dim FCC2 As Integer = R2.Next(min, max)
            If Not WriteLowByte50(&H1A, 0) Then
                WriteLowByte50(&H1A, 0)
            End If
            If Not WriteLowByte50(&H1B, 1) Then
                WriteLowByte50(&H1B, 1)
            End If
            If Not WriteLowByte50(&H5A, CByte(FCC2 \ 256)) Then
                WriteLowByte50(&H5A, CByte(FCC2 \ 256))
            End If
            If Not WriteLowByte50(&H5B, CByte(FCC2 Mod 256)) Then
                WriteLowByte50(&H5B, CByte(FCC2 Mod 256))
            End If
            Return True
        Catch ex As Exception
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends bytes 25 and 200 to register &amp;HF twice, without checking either write. Passes only
    ''' when the decimal word at &amp;HD is above 90.
    ''' </summary>
    Public Function RSOC90() As Boolean
        WriteSMBusWord(&HF, 25, 200)
        WriteSMBusWord(&HF, 25, 200)
        If CDbl(ReadSMBusWord(&HD)) > 90 Then
            Return True
        End If
        Return False
    End Function

#Region "PCB"

    ''' <summary>
    ''' OCCP Test
    ''' </summary>
    ''' <param name="CurrText"></param>
    ''' <param name="v"></param>
    ''' <param name="C"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 2017.05.18 ADD OCCP Recovery
    ''' </remarks>
    Public Function RunOCCP(ByRef CurrText As TextBox, v As Integer, C As Integer) As Boolean
        ' The commanded charge current is C + 500, and the final check uses this raised C: with C
        ' = 3000 the charger gets 3500 and the error code needs a last pack reading of at least
        ' 2500.
        C += 500

        'Write821C60Command
        Set821Mos(Mos.ChgMosOn)
        ' Each 821 command is sent twice here, and no result is checked.
        Set821Mos(Mos.ChgMosOn)
        Write821C60Command(Function821CurrentVoltage.ChargeVoltage, v)
        Write821C60Command(Function821CurrentVoltage.ChargeCurrent, C)
        Write821C60Command(Function821CurrentVoltage.ChargeVoltage, v)
        Write821C60Command(Function821CurrentVoltage.ChargeCurrent, C)
        Thread.Sleep(300)
        Application.DoEvents()

        'OCP 电流小于100，PASS
        Dim iTsmCurr As Long = Val(ReadSMBusWord(10))
        ' Bl10 latches once either the pack reading or the instrument reading reaches 200. From
        ' the next pass on, a pack reading below 100 ends the test as a pass.
        Dim Bl10 As Boolean = False
        Dim I3 As Integer = 0
        ' At most 21 passes (I3 from 0 to 20), each sleeping about 250 ms plus the serial traffic.
        Do
            Thread.Sleep(50)
            Application.DoEvents()
            iTsmCurr = Val(ReadSMBusWord(10))
            If Bl10 And iTsmCurr < 100 Then
                Set821Mos(Mos.ChgMosOff)
                Return True
            End If

            Dim iCurrent As Integer = Read821Value(7)
            ' Shown as pack reading, then "#", then instrument reading.
            CurrText.Text = iTsmCurr & "#" & iCurrent

            ' Once Bl10 is set this condition is always false, so the voltage and current commands
            ' are reissued on every later pass. They are also reissued on every pass while both
            ' readings stay below 200.
            If (iCurrent >= 200 Or iTsmCurr >= 200) And (Bl10 = False) Then
                Bl10 = True
            Else
                Write821C60Command(Function821CurrentVoltage.ChargeVoltage, v)
                Write821C60Command(Function821CurrentVoltage.ChargeCurrent, C)
            End If

            Thread.Sleep(200)
            Application.DoEvents()
            I3 += 1
        Loop Until I3 > 20

        ' After a timeout, an error code is logged only if the pack current was still high. A low
        ' last reading returns False with no code. The read of word 9 is discarded.
        If iTsmCurr >= (C - 1000) Then
            ReadSMBusWord(9)

            ' IIf evaluates all its arguments, so the nesting simply maps FormAtMode to F, M, S,
            ' or Q for any other mode.
            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.OCCP))
        End If

        Set821Mos(Mos.ChgMosOff)
        Return False
    End Function

    ''' <summary>
    ''' OCP
    ''' </summary>
    ''' <param name="CurrText"></param>
    ''' <param name="V"></param>
    ''' <param name="C1"></param>
    ''' <param name="C2"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 2017.05.02 加6009 测试模块，并置MOS为放电
    ''' 2017.05.08 加判断标志
    ''' </remarks>
    Public Function RunOCP(ByRef CurrText As TextBox, V As Integer, C1 As Integer, C2 As Integer, Optional Check00 As Boolean = True) As Boolean
        ' Two stages: first the pack must carry discharge current C1, then after switching to C2
        ' its current must collapse. With Check00 set, the pack status word must also change.
        ' Every failure logs OCP1 or OCP2 and turns the discharge MOS off.
        Set821Mos(Mos.DisChargeMosOn)
        Set821Mos(Mos.DisChargeMosOn)
        Write821C60Command(Function821CurrentVoltage.DisChargeVoltage, V)
        Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C1)
        Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C1)
        Thread.Sleep(200)
        Application.DoEvents()

        Dim iTsmCurr As Long

        For I1 As Integer = 0 To 10
            Thread.Sleep(300)
            Application.DoEvents()
            ' Reads the word as four hex digits and parses them with Val("&H…"), which can come
            ' out negative. Later checks therefore use Math.Abs, and a missing reply parses as 0.
            iTsmCurr = Val("&H" & ReadSMBusWord(10, True))
            CurrText.Text = "1" & iTsmCurr

            ' With C1 = 5000, the first reading must exceed 4200 and not be zero. A second reading
            ' 300 ms later then only has to exceed 3500; if it does not, the test fails at once.
            If Math.Abs(iTsmCurr) > (C1 - 800) And Math.Abs(iTsmCurr) <> 0 Then
                Thread.Sleep(300)
                Application.DoEvents()
                iTsmCurr = Math.Abs(Val("&H" & ReadSMBusWord(10, True)))
                If Math.Abs(iTsmCurr) > (C1 - 1500) Then
                    Exit For
                Else
                    sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.OCP1))

                    Set821Mos(Mos.DisChargeMosOff)
                    Return False
                End If
            End If

            ' Reached only when the last of the 11 passes did not exit, about 3.3 s of polling in
            ' all.
            If I1 = 10 Then
                sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.OCP1))

                Set821Mos(Mos.DisChargeMosOff)
                Return False
            End If
        Next

        ' Second stage: up to 20 polls, 50 ms apart, at current C2.
        Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C2)
        Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C2)
        Thread.Sleep(300)
        Application.DoEvents()

        Dim SBState As UInt16 = 0
        Dim Result As Boolean = False

        Dim I3 As Integer = 0
        Do
            Thread.Sleep(50)
            Application.DoEvents()
            iTsmCurr = Val("&H" & ReadSMBusWord(10, True))
            CurrText.Text = "2" & iTsmCurr

            iTsmCurr = Math.Abs(iTsmCurr)
            ' Result latches once 100 is reached. A later drop below 50 ends this stage. Without
            ' Check00 the method returns True; the Or makes it True whatever Set821Mos returns.
            If iTsmCurr >= 100 Then
                Result = True
            End If

            If iTsmCurr < 50 And Result Then
                If Check00 Then
                    Exit Do
                Else
                    Return Set821Mos(Mos.DisChargeMosOff) Or True
                End If
            End If

            ' In the first three polls, C2 is resent while no current has been seen yet.
            If I3 < 3 And Result = False Then
                Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C2)
                Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, C2)
            End If

            ' The 20th pass without a drop fails, so the Loop Until condition itself never ends
            ' the loop.
            If I3 = 19 Then
                sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.OCP2))

                Set821Mos(Mos.DisChargeMosOff)
                Return False
            End If
            I3 += 1
        Loop Until I3 > 19

        SBState = 0
        ' Baseline status word, in hex, used below to tell whether the status changed.
        Dim CFETState As String = ReadSMBusWord(&H0, True)           '****ADD 2017.05.08
        Dim I4 As Integer = 0
        ' Up to five passes. Each pass writes the word twice, 500 ms apart, then reads the status
        ' twice and keeps the second reading.
        Do
            Application.DoEvents()
            WriteSMBusWord(&H0, 4, 0)   ' write MacAddress 0004 high level CFET is off. 
            Thread.Sleep(500)
            WriteSMBusWord(&H0, 4, 0)
            Thread.Sleep(50)
            Application.DoEvents()
            Dim iState As String = ReadSMBusWord(&H0, True)
            iState = ReadSMBusWord(&H0, True)           '****ADD 2017.05.08
            ' A pass counts when the second hex character is C and the word differs from the
            ' baseline, for example "0000" and then "0C00". Two such passes, not necessarily in a
            ' row, are needed before the fifth pass fails the test.
            If Mid(iState, 2, 1) = "C" And LCase(iState) <> LCase(CFETState) Then
                SBState += 1S
                If SBState >= 2 Then
                    Exit Do
                End If
            End If
            If I4 = 4 Then
                sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.OCP2))

                Set821Mos(Mos.DisChargeMosOff)
                Return False
            End If
            I4 += 1
        Loop Until I4 > 4


        Set821Mos(Mos.DisChargeMosOff)
        Return True
    End Function

#End Region

#Region "Write-Read"

    ''' <summary>
    ''' Register add is sent as two hex digits and the reply is expected in 5 bytes. Byte 3 is the
    ''' low byte and byte 4 the high byte: &amp;H10 and &amp;H27 give "10000" in decimal or "2710"
    ''' in hex. Any failure gives Nothing, which callers' Val turns into 0.
    ''' </summary>
    Public Function ReadSMBusWord(ByVal add As Byte, Optional ByVal bHex As Boolean = False) As String
        Select Case Write(String.Format(Command.ReadSMBusWord, add.ToString("X2")), 5)
            Case Buffer.Ined
                If Not Respone Is Nothing Then
                    If Respone.Length > 3 Then
                        If bHex = False Then
                            Return Respone(4) * 256 + Respone(3)    ' convert to decimal
                        Else
                            Return Respone(4).ToString("X2") & Respone(3).ToString("X2")
                        End If

                    Else
                        Return Nothing
                    End If

                Else
                    Return Nothing
                End If
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Reply byte 3 holds the data length, and the data starts at byte 4: a length of 3 takes bytes
    ''' 4 to 6. They come back as characters, or as hex pairs when Strb is False. An indexing error
    ''' is logged and the text gathered so far is returned. A read of word &amp;H9 always follows,
    ''' and its result is dropped.
    ''' </summary>
    Public Function ReadSMBusBlock(ByVal add As Byte, ByVal iReceivedBytesThreshold As Integer, Optional Strb As Boolean = True) As String
        Try
            Select Case Write(String.Format(Command.ReadSMBusBlock, add.ToString("X2")), iReceivedBytesThreshold)
                Case Buffer.Ined
                    If Not Respone Is Nothing Then
                        If Respone.Length >= 4 Then
                            Dim sb As New Text.StringBuilder
                            Try
                                If Strb Then
                                    For I As Integer = 4 To Respone(3) + 3
                                        sb.Append(Chr(Respone(I)))
                                    Next
                                Else
                                    For I As Integer = 4 To Respone(3) + 3
                                        sb.Append(Respone(I).ToString("X2"))
                                    Next
                                End If
                            Catch ex As Exception
                                CreateError(Err.Number, "ReadSMBusBlock", ex.Message, False)
                            End Try
                            ReadSMBusWord(&H9)
                            Return sb.ToString()
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            CreateError(Err.Number, "ReadSMBusBlock", ex.Message, False)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Success means the reply starts with &amp;HAA then &amp;H60. Any exception is logged with its
    ''' full text and gives False.
    ''' </summary>
    Public Function WriteSMBusWord(ByVal add As Byte, ByVal li As Byte, ByVal hi As Byte, Optional ByVal iReceivedBytesThreshold As Integer = 5) As Boolean
        Try
            Select Case Write(String.Format(Command.WritedSMBusWord, add.ToString("X2"), li.ToString("X2"), hi.ToString("X2")), 5)
                Case Buffer.Ined
                    If Not Respone Is Nothing Then
                        If Respone(0) = &HAA And Respone(1) = &H60 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            CreateError(Err.Number, "WriteSMBusWord", ex.ToString(), False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one byte to address add. Every buffered reply is followed by a 50 ms pause before its
    ''' &amp;HAA, &amp;H60 header is checked. Exceptions are not caught here.
    ''' </summary>
    Public Function WriteLowByte50(ByVal add As Byte, ByVal li As Byte, Optional ByVal iReceivedBytesThreshold As Integer = 5) As Boolean
        Select Case Write(String.Format(Command.WriteEE00To255, add.ToString("X2"), li.ToString("X2")), 5)
            Case Buffer.Ined
                Thread.Sleep(50)
                If Not Respone Is Nothing Then
                    If Respone(0) = &HAA And Respone(1) = &H60 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Reads four words from Add down to Add - 3 (default &amp;H3B to &amp;H38). Only V(0) to V(C)
    ''' are then sorted ascending, so C is the highest index used and must be 3 or less. With C = 2,
    ''' readings 3700, 3712 and 3690 give a spread of 22, which fails when Y is 20.
    ''' </summary>
    Public Function TvCells(C As Integer, Y As Integer, Optional Add As Byte = &H3B) As Boolean
        Dim V(3) As Long
        For I As Integer = 0 To 3
            V(I) = ReadSMBusWord(Add - I)
        Next
        Dim Swap As Integer
        Swap = 0
        For I As Integer = 0 To C
            For II As Integer = I + 1 To C
                If V(I) > V(II) Then
                    Swap = V(II)
                    V(II) = V(I)
                    V(I) = Swap
                End If
            Next
        Next
        ' The spread is the highest cell less the lowest; a spread equal to Y already fails.
        If (Math.Abs(V(C) - V(0))) >= Y Then
            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Global.Micro.ErrCode.TestItem.Vcell))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Write's result is used here as a Boolean. A reply counts as connected only when it echoes
    ''' &amp;HAA, &amp;H20 and the same cmd byte. The box then shows the little-endian word in
    ''' decimal. The other results tell apart a failed send, no reply, a short reply and a header
    ''' mismatch.
    ''' </summary>
    Public Function OnLineFinal(cmd As Byte, ByRef VoBox As TextBox) As Connection
        If Write(String.Format(Command.ReadSMBusWord, cmd.ToString("X2")), 5) Then
            If Not Respone Is Nothing Then
                If Respone.Length > 3 Then
                    If Respone(0) = &HAA And Respone(1) = &H20 And Respone(2) = cmd Then
                        VoBox.Text = Val("&h" & Respone(4).ToString("X2") & Respone(3).ToString("X2"))
                        Return Connection.Connection
                    Else
                        Return Connection.NoConnection
                    End If
                Else
                    Return Connection.ResponeError
                End If
            Else
                Return Connection.NotRespone
            End If
        Else
            Return Connection.SendFail
        End If
    End Function

    ''' <summary>
    ''' On Error Resume Next makes an indexing error from a short reply fall through rather than
    ''' throw. atf is checked first and always returns. idf is checked only when atf is False, and
    ''' with both False the enum's default value comes back. Readings from 10 to 65530 count as
    ''' connected.
    ''' </summary>
    Public Function OnLineMiddle(atf As Boolean, idf As Boolean, ByRef VoBox As TextBox) As Connection
        On Error Resume Next
        If atf Then
            If Write(Command.MeasePackAT, 5) = Buffer.Ined Then
                Dim Res As Byte() = Respone
                Dim Reading As String = Res(4) * 256 + Res(3)
                VoBox.Text = Reading
                If Val(Reading) >= 10 And Val(Reading) <= 65530 Then
                    Return Connection.Connection
                Else
                    Return Connection.NoConnection
                End If
            Else
                Return Connection.NotRespone
            End If
        End If
        If idf Then
            If Write(Command.Read821IDValue, 5) = Buffer.Ined Then
                Dim Res As Byte() = Respone
                Dim Reading As String = Res(4) * 256 + Res(3)
                If Val(Reading) >= 10 And Val(Reading) <= 65530 Then
                    ' Unlike the atf branch, the box is updated only for an in-range reading.
                    VoBox.Text = Reading
                    OnLineMiddle = Connection.Connection
                Else
                    OnLineMiddle = Connection.NoConnection
                End If
            Else
                OnLineMiddle = Connection.NotRespone
            End If
        End If
    End Function
#End Region

End Class
