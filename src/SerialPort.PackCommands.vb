' Adds battery-pack operations to SerialPort, built on its SMBus word and block reads and writes.
' One routine derives a value from a measured reading by straight-line interpolation and writes
' it. Two others switch a pack or mode setting and read it back to confirm. Another keeps a 30-day
' trial record in a text file. A dispatcher reads one pack field by index, stores which register
' it read in the shared NowBl, NowIC and NowByte fields, and passes the text to GetFlagS or
' GetFlagv. Writes are followed by Application.DoEvents or a sleep before any confirming read.
Imports System, System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Partial Public Class SerialPort

#Region " Special commands  "

    ''' <summary>
    ''' Puts the pair (Vmin, RMin)–(Vmax, RMax) on a line with slope k and places word 9 on it. It
    ''' scales the result as a percentage of word 16, writes Emax to word 12 and the result to word
    ''' 77 (Index 1) or 78 (any other Index), then confirms by reading words 12 and 13, with one
    ''' retry. Example: Vmin 3000, Vmax 4000, RMin 0, RMax 100 give k = 10. A reading of 3500 gives
    ''' vx = 50, and Rc = 4000 then gives 4000 * 0.5 = 2000, written as bytes 208 and 7.
    ''' </summary>
    Public Function WriteRCBack20891(ByVal Index As UInt16, ByVal Emax As Integer, ByVal Vmax As Integer, ByVal Vmin As Integer, ByVal RMax As Integer, ByVal RMin As Integer) As Boolean

        Try
            ' Equal RMax and RMin would make the slope divide by zero, so the call is rejected
            ' before any bus traffic.
            If RMax = RMin Then
                CreateError(80519, "WriteRC", "比对档RC参数值错误,导致数学运算移位,除以0", False)
                Return False
            End If

            Dim B As Integer, A As Integer, Rc As Integer

            Dim vx As Double, vnow As Integer
            Dim k As Double = (Vmax - Vmin) / (RMax - RMin)

            ' A reading below Vmin gets one re-read. If it is still low, the next check returns
            ' False without writing.
            vnow = Val(ReadSMBusWord(9, False))
            If vnow < Vmin Then
                vnow = Val(ReadSMBusWord(9, False))
            End If

            If vnow < Vmin Then
                Return False
            End If

            ' Dividing by k maps the reading back onto the R scale, and \ 1 turns the quotient
            ' into a whole number before RMin is added.
            vx = (((vnow - Vmin) / k) \ 1) + RMin
            If vx < RMin Then
                Return False
            End If

            Rc = Val(ReadSMBusWord(16, False))
            ' A word 16 value under 100 returns False before anything is written.
            If (Rc < 100) Then
                Return False
            End If
            ' The interpolated value is used as a percentage of Rc, so 50 means half of Rc.
            vx = Rc * (vx * 0.01)


            ' Values are split into a low byte (Mod 256) and a high byte (\ 256), the same order
            ' used for every write in this routine.
            WriteSMBusWord(12, Emax Mod 256, (Emax \ 256), 5)
            Application.DoEvents()

            WriteSMBusWord(IIf(Index = 1, 77, 78), vx Mod 256, (vx \ 256), 5)
            Application.DoEvents()

            B = Val(ReadSMBusWord(12, False))
            A = Val(ReadSMBusWord(13, False))
            ' Success needs word 12 to equal Emax exactly and word 13 to lie within RMin to RMax
            ' inclusive.
            If ((B = Emax) And ((A <= RMax) And (A >= RMin))) Then
                Return True
            End If

            ' The second attempt repeats both writes and the check once; a second mismatch ends in
            ' False.
            WriteSMBusWord(12, Emax Mod 256, (Emax \ 256), 5)
            Application.DoEvents()
            WriteSMBusWord(IIf(Index = 1, 77, 78), vx Mod 256, (vx \ 256), 5)
            B = Val(ReadSMBusWord(12, False))
            A = Val(ReadSMBusWord(13, False))
            If ((B = Emax) And ((A <= RMax) And (A >= RMin))) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            ' Any exception is reported through CreateError with the current Err.Number, and the
            ' call gives False.
            CreateError(Err.Number, "WriteRC", ex.ToString, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Keeps a record file in C:\Program Files\DirName\FileName with START TIME, LAST USE TIME and
    ''' USING lines. When the stored USING value matches JL (case ignored), it returns True at once.
    ''' Otherwise it allows 30 days from START TIME. After that it returns True only if the user
    ''' answers Yes and types JL, which rewrites the file with JL as the user.
    ''' </summary>
    Public Function ApplicationDateISNotOverdue(ByVal DirName$, ByVal FileName$, ByVal JL$) As Boolean
        If My.Computer.FileSystem.DirectoryExists("C:\Program Files\") = False Then
            My.Computer.FileSystem.CreateDirectory("C:\Program Files\")
        End If
        If My.Computer.FileSystem.DirectoryExists("C:\Program Files\" & DirName & "\") = False Then
            My.Computer.FileSystem.CreateDirectory("C:\Program Files\" & DirName & "\")
        End If

        Dim StartUseDate, UseUseDate As DateTime
        Dim Usinguser As String = Nothing

        ' On the first run the file is created and execution falls through to the 30-day test with
        ' StartUseDate = Now. The remaining-days message shows about 30, and the result is True.
        If My.Computer.FileSystem.FileExists("C:\Program Files\" & DirName & "\" & FileName) = False Then
            Using MyWrite As New StreamWriter("C:\Program Files\" & DirName & "\" & FileName, True)
                MyWrite.WriteLine("START TIME = " & Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                MyWrite.WriteLine("LAST USE TIME = " & Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                MyWrite.WriteLine("USING = " & My.Computer.Name)
                Usinguser = My.Computer.Name
                StartUseDate = Now
                UseUseDate = Now
            End Using
        Else
            '读取JL，比对时间，
            Dim MyRead As StreamReader = New StreamReader("C:\Program Files\" & DirName & "\" & FileName, True)
            Try
                Dim str As String
                ' Each line is matched in the Select Case order, so the first true case wins. The
                ' value is the trimmed text after the first "=". Dates are read back with CDate
                ' from the yyyy-MM-dd HH:mm:ss.fff text written above.
                Do While MyRead.Peek > 0
                    str = MyRead.ReadLine
                    Select Case True
                        Case InStr(str.ToUpper, "START TIME") <> 0
                            StartUseDate = CDate(Mid(str, InStr(str, "=") + 1).Trim)
                        Case InStr(str.ToUpper, "LAST USE TIME") <> 0
                            UseUseDate = CDate(Mid(str, InStr(str, "=") + 1).Trim)
                        Case InStr(str.ToUpper, "USING") <> 0
                            Usinguser = Mid(str, InStr(str, "=") + 1).Trim
                    End Select

                Loop
            Finally
                If MyRead IsNot Nothing Then
                    MyRead.Dispose()
                End If
            End Try

            ' A USING value shorter than two characters is treated as a damaged file. A message is
            ' shown and Exit Function returns the default False.
            If Usinguser.ToString.Length < 2 Then
                MsgBox("應用程式檔案系統遭破壞,程式將關閉!")
                Exit Function
            Else
                If Usinguser.ToUpper = JL.ToUpper Then
                    Return True
                End If
            End If
        End If

        ' TotalDays is fractional. A start 35 days ago is past the limit, and the message reports
        ' 35 - 30 = 5 days over.
        If Now.Subtract(StartUseDate).TotalDays >= 30 Then
            If Usinguser.ToUpper <> JL.ToUpper Then
                ' Only a Yes answer leads to the code prompt. No or Cancel returns False.
                If MsgBox("您的初始使用日期為:" & StartUseDate.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf & "           試用期已經逾期 " & Now.Subtract(StartUseDate.AddDays(30)).TotalDays & " 天" & vbCrLf & "您是已經通過正常途徑取得產品金輪!", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    Dim ApplicationSN As String
                    ' The input box is pre-filled with the machine name, and the typed text is
                    ' compared with JL without regard to case.
                    ApplicationSN = InputBox("please input application.sn:", "Input Box", My.Computer.Name)
                    If ApplicationSN.ToUpper <> JL.ToUpper Then
                        Return False
                    Else
                        ' The old file is deleted first, so the append-mode StreamWriter starts a
                        ' new three-line file, and START TIME resets to now.
                        My.Computer.FileSystem.DeleteFile("C:\Program Files\" & DirName & "\" & FileName)
                        Using MyWrite As New StreamWriter("C:\Program Files\" & DirName & "\" & FileName, True)
                            MyWrite.WriteLine("START TIME = " & Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                            MyWrite.WriteLine("LAST USE TIME = " & Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                            MyWrite.WriteLine("USING = " & JL.ToUpper)
                            Usinguser = JL.ToUpper
                            StartUseDate = Now
                            UseUseDate = Now
                        End Using
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                Return True
            End If

        Else
            ' Inside the window the remaining time is shown as a fraction: a start 12.5 days ago
            ' shows 17.5 days.
            MsgBox("您的初始使用日期為:" & StartUseDate.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf & "            距離30天試用期還有 " & (30 - Now.Subtract(StartUseDate).TotalDays) & " 天")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes word 87 twice, with low byte &amp;H93 for Index 1 and any Index other than 2, or
    ''' &amp;H94 for Index 2. Exceptions from the writes are cleared so the read-back still runs.
    ''' True means word 21 then equals ChargeVoltage.
    ''' </summary>
    Public Function ChangePack(ByVal Index As UInt16, ByVal ChargeVoltage As Integer) As Boolean
        Try
            Select Case Index
                Case 1
                    WriteSMBusWord(87, &H93, 0, 5)
                    WriteSMBusWord(87, &H93, 0, 5)
                Case 2
                    WriteSMBusWord(87, &H94, 0, 5)
                    WriteSMBusWord(87, &H94, 0, 5)
                Case Else
                    WriteSMBusWord(87, &H93, 0, 5)
                    WriteSMBusWord(87, &H93, 0, 5)
            End Select
        Catch ex As Exception
            Err.Clear()
        End Try

        ' The half-second pause and DoEvents give the pack time before word 21 is read back.
        System.Threading.Thread.Sleep(500)
        Application.DoEvents()

        Dim A As Integer
        Try

            A = Val(ReadSMBusWord(21, False))
            ' A zero reading is taken as a missed read and retried once. The second value is used
            ' even if it is also zero.
            If A = 0 Then
                A = Val(ReadSMBusWord(21, False))
            End If
            If A = ChargeVoltage Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes word 3 with bytes chosen by Index. For Index 1 and 2, a second write runs only when
    ''' the first returns False. Index 1 retries with low byte 1 + &amp;H80 + &amp;H10 = &amp;H91.
    ''' After the same half-second pause as ChangePack, it reads word 3, retries once on zero, and
    ''' returns whether it equals BatteryMode under VB's implicit string comparison rules.
    ''' </summary>
    Public Function ChangeBatteryMode(ByVal Index As UInt16, ByVal BatteryMode As String) As Boolean
        Try
            Select Case Index
                Case 1
                    If WriteSMBusWord(3, &H81, &H81, 5) = False Then
                        WriteSMBusWord(3, 1 + &H80 + (1 * &H10), 129, 5)
                    Else
                        Exit Select
                    End If
                Case 2
                    If WriteSMBusWord(3, &H81, 1, 5) = False Then
                        WriteSMBusWord(3, &H81, 1, 5)
                    Else
                        Exit Select
                    End If
                Case Else
                    If WriteSMBusWord(3, &H81, &H81, 5) = False Then
                        WriteSMBusWord(3, &H81, &H81, 5)
                    End If

            End Select
        Catch ex As Exception
            Err.Clear()
        End Try
        System.Threading.Thread.Sleep(500)
        Application.DoEvents()
        Dim A As Integer
        Try
            A = Val(ReadSMBusWord(3, False))
            If A = 0 Then
                A = Val(ReadSMBusWord(3, False))
            End If
            If A = BatteryMode Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Err.Clear()
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reads one pack field chosen by k and returns it as text. Most cases also set NowBl (False
    ''' for word reads, True for block reads), NowIC (0, or the block length) and NowByte (the
    ''' register read), then pass k and the value to GetFlagS or GetFlagv for grid row k. Cases 26
    ''' and 32 to 34 only return the value. Case 35 also appends error codes to sbErrCode.
    ''' </summary>
    Public Function SubReadPack(ByRef DataGridView4 As DataGridView, ByVal k As Integer, Optional ByVal Re1 As UInt16 = 0) As String
        SubReadPack = Nothing
        Dim ft As Int64

        Select Case k
            Case 0		'GS
                ' Word &H57 is written twice with low byte 2 before being read back.
                WriteSMBusWord(&H57, 2, 0, 5)
                WriteSMBusWord(&H57, 2, 0, 5)
                SubReadPack = ReadSMBusWord(&H57, True)
                NowBl = False
                NowIC = 0
                NowByte = 0
                GetFlagS(DataGridView4, 0, SubReadPack)
            Case 1		'VEHICLE_VOLTAGE
                SubReadPack = ReadSMBusWord(1, False)
                NowBl = False
                NowIC = 0
                NowByte = 1
                GetFlagS(DataGridView4, 1, SubReadPack)
            Case 2		'VEHICLE_CURRENT
                SubReadPack = ReadSMBusWord(2, False)
                NowBl = False
                NowIC = 0
                NowByte = 2
                GetFlagS(DataGridView4, 2, SubReadPack)
            Case 3		'VEHICLE_STATUS
                SubReadPack = ReadSMBusWord(3, True)
                NowBl = False
                NowIC = 0
                NowByte = 3
                GetFlagS(DataGridView4, 3, SubReadPack)
            Case 4		'BATTERY_STATUS
                SubReadPack = ReadSMBusWord(4, False)
                NowBl = False
                NowIC = 0
                NowByte = 4
                GetFlagS(DataGridView4, 4, SubReadPack)
            Case 5		'State of Charge
                SubReadPack = ReadSMBusWord(5, False)
                NowBl = False
                NowIC = 0
                NowByte = 5
                GetFlagS(DataGridView4, 5, SubReadPack)
            Case 6		'State of Health
                SubReadPack = ReadSMBusWord(6, False)
                NowBl = False
                NowIC = 0
                NowByte = 6
                GetFlagS(DataGridView4, 6, SubReadPack)
            Case 7		'TMP -273.15
                SubReadPack = ReadSMBusWord(7, False)
                NowBl = False
                NowIC = 0
                NowByte = 7
                GetFlagS(DataGridView4, 7, SubReadPack)
            Case 8		'CUR
                ' This reading is integer-divided by 10, so 1234 becomes 123 before it is shown.
                SubReadPack = ReadSMBusWord(8, False) \ 10
                NowBl = False
                NowIC = 0
                NowByte = 8
                GetFlagv(DataGridView4, 8, SubReadPack)
            Case 9		'VOL
                SubReadPack = ReadSMBusWord(9, False)
                NowBl = False
                NowIC = 0
                NowByte = 9
                GetFlagv(DataGridView4, 9, SubReadPack)
            Case 10		'ReMain Capacity
                SubReadPack = ReadSMBusWord(10, False)
                NowBl = False
                NowIC = 0
                NowByte = 10
                GetFlagS(DataGridView4, 10, SubReadPack)
            Case 11		'Full Charge Capacity
                SubReadPack = ReadSMBusWord(11, False)
                NowBl = False
                NowIC = 0
                NowByte = 11
                GetFlagS(DataGridView4, 11, SubReadPack)
            Case 12		'Charging Current
                SubReadPack = ReadSMBusWord(12, False)
                NowBl = False
                NowIC = 0
                NowByte = 12
                GetFlagS(DataGridView4, 12, SubReadPack)
            Case 13		'Charging Voltage
                SubReadPack = ReadSMBusWord(13, False)
                NowBl = False
                NowIC = 0
                NowByte = 13
                GetFlagv(DataGridView4, 13, SubReadPack)
            Case 14		'Battery Statues
                SubReadPack = ReadSMBusWord(14, False)
                NowBl = False
                NowIC = 0
                NowByte = 14
                GetFlagS(DataGridView4, 14, SubReadPack)
            Case 15		'Cycyle Count
                SubReadPack = ReadSMBusWord(15, False)
                NowBl = False
                NowIC = 0
                NowByte = 15
                GetFlagv(DataGridView4, 15, SubReadPack)
            Case 16		'Design Capacity
                ' Re1 = 0 reads word 16 from the pack. Re1 = 1 takes "&H" followed by EE(82) and
                ' EE(83), and any other Re1 uses EE(90) and EE(91), each turned into a number with
                ' Val.
                SubReadPack = IIf(Re1 = 0, ReadSMBusWord(16, False), IIf(Re1 = 1, Val("&H" & EE(82) & EE(83)), Val("&H" & EE(90) & EE(91))))
                NowBl = False
                NowIC = 0
                NowByte = 16
                GetFlagv(DataGridView4, 16, SubReadPack)
            Case 17		'Design Voltage
                SubReadPack = ReadSMBusWord(17, False)
                NowBl = False
                NowIC = 0
                NowByte = 17
                GetFlagS(DataGridView4, 17, SubReadPack)
            Case 18		'Specification Information
                SubReadPack = ReadSMBusWord(18, False)
                NowBl = False
                NowIC = 0
                NowByte = 18
                GetFlagS(DataGridView4, 18, SubReadPack)
            Case 19		'Manufacture Date
                SubReadPack = ReadSMBusWord(19, False)
                NowBl = False
                NowIC = 0
                NowByte = 19
                GetFlagS(DataGridView4, 19, SubReadPack)
            Case 20		'Serial Number
                ' The pause and the discarded read of word 47 come before word 20 is read.
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()
                ReadSMBusWord(47, True)
                SubReadPack = ReadSMBusWord(20, False)
                NowBl = False
                NowIC = 0
                NowByte = 20
                GetFlagS(DataGridView4, 20, SubReadPack)
            Case 21		'ManufaCture ACCESS
                SubReadPack = ReadSMBusWord(21, False)
                NowBl = False
                NowIC = 0
                NowByte = 21
                GetFlagS(DataGridView4, 21, SubReadPack)
            Case 22		'Average Time to Empty
                SubReadPack = ReadSMBusWord(22, True)
                NowBl = False
                NowIC = 0
                NowByte = 22
                GetFlagS(DataGridView4, 22, SubReadPack)
            Case 23		'Average Time to Full
                SubReadPack = ReadSMBusWord(23, False)
                NowBl = False
                NowIC = 0
                NowByte = 23
                GetFlagv(DataGridView4, 23, SubReadPack)
            Case 24     'MaxError
                ' Case 24 reads register 25 and case 25 reads register 24. The grid row passed to
                ' GetFlagS follows k, while NowByte records the register.
                SubReadPack = ReadSMBusWord(25, False)
                NowBl = False
                NowIC = 0
                NowByte = 25
                GetFlagS(DataGridView4, 24, SubReadPack)
            Case 25     'Relative State of Charge
                SubReadPack = ReadSMBusWord(24, False)
                GetFlagS(DataGridView4, 25, SubReadPack)
                NowBl = False
                NowIC = 0
                NowByte = 24
            Case 26     '出厂日期
                Dim y0, m0, d0 As String
                ' The word packs a date: Int(ft / 512) years after 1980, then month and day from
                ' the remainder. For 579: Int(579 / 512) = 1, 579 Mod 512 = 67, Int(67 / 32) = 2
                ' and 67 Mod 32 = 3. Parts have no leading zeros, and no grid update or
                ' shared-field change happens here.
                ft = ReadSMBusWord(27, False)
                y0 = Int(ft / 512) + 1980
                ft = ft Mod 512
                m0 = Int(ft / 32)
                d0 = ft Mod 32
                SubReadPack = y0 & "/" & m0 & "/" & d0
            Case 27		'Manufacture Information
                SubReadPack = ReadSMBusWord(47, True)
                NowBl = False
                NowIC = 0
                NowByte = 47
                GetFlagS(DataGridView4, 27, SubReadPack)
            Case 28		'Cycle Mode
                ' Only the first two characters of the word 47 text are kept.
                SubReadPack = Left(ReadSMBusWord(47, True), 2)
                NowBl = False
                NowIC = 0
                NowByte = 47
                GetFlagS(DataGridView4, 28, SubReadPack)
            Case 29		'Manufacturer Name
                Dim x2 As String = Nothing
                ' A Nothing result becomes "" so the later Mid and Trim calls get a string.
                x2 = ReadSMBusBlock(&H20, 10, True)
                x2 = IIf(x2 Is Nothing, "", x2)
                NowBl = True
                NowIC = 10
                NowByte = &H20
                SubReadPack = x2
                GetFlagS(DataGridView4, 29, SubReadPack)
            Case 30		'Manufacturer Data
                Dim x2 As String = Nothing
                x2 = ReadSMBusBlock(&H21, 10, True)
                x2 = IIf(x2 Is Nothing, "", x2)
                SubReadPack = Mid(x2, 1, 10)
                NowBl = True
                NowIC = 10
                NowByte = &H21
                GetFlagS(DataGridView4, 30, SubReadPack)
            Case 31		'Device Name 2009-07-28
                Dim x2 As String = Nothing
                ' Six characters are requested, and only the first five are kept, trimmed.
                x2 = ReadSMBusBlock(&H22, 6, True)
                x2 = IIf(x2 Is Nothing, "", x2)
                SubReadPack = Mid(x2, 1, 5).Trim
                NowBl = True
                NowIC = 6
                NowByte = &H22
                GetFlagS(DataGridView4, 31, SubReadPack)
            Case 32		'IProte
                ' Cases 32 to 34 return the raw word without touching NowBl, NowIC, NowByte or the
                ' grid.
                SubReadPack = ReadSMBusWord(58, False)
            Case 33		'IMax
                SubReadPack = ReadSMBusWord(59, False)
            Case 34		'fwRevision
                SubReadPack = ReadSMBusWord(57, False)
            Case 35		'內阻
                SubReadPack = ReadSMBusWord(56, False)
                ' Grid cell (4, 21) picks the comparison range. Val turns a zero, negative or
                ' non-numeric cell into error 8410, with a prefix of F, M or S by FormAtMode, or Q
                ' otherwise.
                If Val(DataGridView4.Item(4, 21).Value) <= 0 Then
                    sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    sbErrCode.Append("8410,")
                Else
                    Dim HN As Integer = 0
                    Dim NB() As Long

                    ReDim NB(3)

                    ' NB holds column 1 of rows 32 to 34 followed by the new reading. With a cell
                    ' value up to 6000, only NB(0) and NB(1) are sorted and compared, so the new
                    ' reading in NB(3) takes part only above 10000.
                    NB(0) = DataGridView4.Item(1, 32).Value
                    NB(1) = DataGridView4.Item(1, 33).Value
                    NB(2) = DataGridView4.Item(1, 34).Value
                    NB(3) = SubReadPack

                    ' Ascending exchange sort over NB(0) to NB(n), where n is 1 up to 6000, 2 up
                    ' to 10000 and 3 above. Entries beyond n keep their place.
                    For ipk As Integer = 0 To IIf((Val(DataGridView4.Item(4, 21).Value) > 0 And Val(DataGridView4.Item(4, 21).Value) <= 6000), 1, IIf((Val(DataGridView4.Item(4, 21).Value) > 6000 And Val(DataGridView4.Item(4, 21).Value) <= 10000), 2, IIf((Val(DataGridView4.Item(4, 21).Value) > 10000 And Val(DataGridView4.Item(4, 21).Value) <= 14000), 3, 3)))
                        For ip1 As Integer = ipk + 1 To IIf((Val(DataGridView4.Item(4, 21).Value) > 0 And Val(DataGridView4.Item(4, 21).Value) <= 6000), 1, IIf((Val(DataGridView4.Item(4, 21).Value) > 6000 And Val(DataGridView4.Item(4, 21).Value) <= 10000), 2, IIf((Val(DataGridView4.Item(4, 21).Value) > 10000 And Val(DataGridView4.Item(4, 21).Value) <= 14000), 3, 3)))

                            If NB(ipk) > NB(ip1) Then
                                HN = NB(ip1)
                                NB(ip1) = NB(ipk)
                                NB(ipk) = HN
                            End If

                        Next ip1
                    Next ipk

                    ' Error 8410 is added when the largest sorted value exceeds the smallest,
                    ' NB(0), by 20 or more. Example with cell value 12000: readings 40, 45, 50
                    ' and 70 are all sorted, giving 70 - 40 = 30.
                    If Math.Abs(NB(IIf((Val(DataGridView4.Item(4, 21).Value) > 0 And Val(DataGridView4.Item(4, 21).Value) <= 6000), 1, IIf((Val(DataGridView4.Item(4, 21).Value) > 6000 And Val(DataGridView4.Item(4, 21).Value) <= 10000), 2, IIf((Val(DataGridView4.Item(4, 21).Value) > 10000 And Val(DataGridView4.Item(4, 21).Value) <= 14000), 3, 3)))) - NB(0)) >= 20 Then 'IMax
                        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        sbErrCode.Append("8410,")
                    End If
                End If
            Case Else
                ' Any other k returns Nothing and leaves the shared fields and the grid unchanged.
                Return Nothing
        End Select
    End Function

End Class
