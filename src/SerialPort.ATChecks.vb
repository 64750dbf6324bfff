' Checks a battery pack on a test fixture reached through this class's serial port, and writes
' calibration values to it. Each check sends a fixture command through Write, compares the
' returned status with Buffer.Ined, and then takes the reply bytes from Respone, or reads gauge
' registers through the SMBus helpers. Final8109 sets ATMin and ATMax, and TestAT and ATIDOCV use
' them as their pass window. A failed check appends a mode letter (F for Final, M for Middle, S
' for Sorting, Q otherwise) and an item code to the shared sbErrCode, and the method returns
' False.
Imports System.Threading
Imports System.IO.Ports
Partial Public Class SerialPort


#Region "------------------------------------------------------------------AT相關--------------------------------------------------------------"

    ''' <summary>
    ''' Reads the AT value up to three times and stops at the first reading inside ATMin..ATMax. The
    ''' first reading of each try is also shown in tBox. Returns True on a pass and False after
    ''' three failed tries.
    ''' </summary>
    Public Function TestAT(ByRef tBox As TextBox) As Boolean
        ' With On Error Resume Next, a runtime error such as indexing a reply that is too short
        ' does not stop the method. Execution continues at the next statement, and atnow keeps its
        ' earlier value.
        On Error Resume Next
        Dim kt As Integer
        Dim buffer() As Byte
        Dim atnow As String
        Dim boolReturn As Boolean
        boolReturn = True

        ' kt runs 0, 1, 2. Error codes are appended only when kt reaches 2, so a part that fails
        ' every try leaves one set of codes, not three.
        For kt = 0 To 2           '每膀鄅測試3次
            boolReturn = True
            If Write(Command.Read821ATValue, 5) = SerialPort.Buffer.Ined Then       '檢測AT標準
                buffer = Respone
                ' The reply holds a 16-bit little-endian value in bytes 3 and 4. For example,
                ' buffer(3)=200 and buffer(4)=3 give 3*256+200 = 968.
                atnow = buffer(4) * 256 + buffer(3)        '得到AT的測試溫度
                ' The text box gets the first reading of this try. The re-read just below can
                ' change atnow without updating the box.
                tBox.Text = atnow                               '將AT的測試溫度顯示在文本框內

                ' A reading outside the window gets one immediate re-read within the same try,
                ' before it is judged.
                If Not (Val(atnow) >= ATMin And Val(atnow) <= ATMax) Or Val(atnow) < 10 Or Val(atnow) > 65535 Then ' 在10~65535之間,在公溫±3內
                    If Write(Command.Read821ATValue, 5) = SerialPort.Buffer.Ined Then
                        buffer = Respone
                        atnow = buffer(4) * 256 + buffer(3)
                    End If
                End If

                ' A pass leaves the loop here with boolReturn still True from the top of the try,
                ' so the low and high checks below never run for a passing value.
                If Val(atnow) >= ATMin And Val(atnow) <= ATMax Then
                    Exit For
                Else
                    boolReturn = False
                    ' The mode letter and the item code are added only on the third try, so
                    ' one bad part is not recorded three times.
                    If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ATMEASURE)) '測試AT值失敗
                End If

                If Val(atnow) < 10 Then
                    boolReturn = False
                    If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.AT10)) '有效數字小于10
                End If

                If Val(atnow) > 65535 Then
                    boolReturn = False
                    If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.AT65535)) '有效數字要小于65535
                End If

            Else
                boolReturn = False
                If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ATMEASURE)) '測試AT值失敗
            End If

            ' The AT checks above end the loop themselves when the value passes. This Exit For
            ' only guards a try that ends with boolReturn still True.
            If boolReturn = True Then Exit For '如果無間題則退出For回圈
        Next
        Return boolReturn
    End Function

    ''' <summary>
    ''' Runs up to three checks in order: AT window (atf), ID range (idf), and fixture voltage
    ''' against gauge voltage (ocvf). The method returns False as soon as an enabled check fails, so
    ''' later checks are skipped. IDMin and IDMax default to 0 when omitted, so the ID check then
    ''' passes only a reading of 0.
    ''' </summary>
    Public Function ATIDOCV(ByVal atf As Boolean, ByVal idf As Boolean, ByVal ocvf As Boolean, ByVal OCV As Integer, Optional ByVal IDMax As Integer = Nothing, Optional ByVal IDMin As Integer = Nothing, Optional ByVal bq As bq = SerialPort.bq._84, Optional ByVal CalibVoltage As Boolean = False, Optional ByVal iValues As Integer = 20) As Boolean
        On Error Resume Next
        Dim kt As Integer
        Dim buffer() As Byte
        Dim sID As String
        Dim sVolt As String
        Dim atnow As String
        Dim booleanReturn As Boolean
        booleanReturn = True
        If atf Then
            For kt = 0 To 2           '每膀鄅測試3次
                booleanReturn = True
                If Write(Command.Read821ATValue, 5) = SerialPort.Buffer.Ined Then       '檢測AT標準
                    buffer = Respone
                    atnow = buffer(4) * 256 + buffer(3)        '得到AT的測試溫度
                    ' Same AT logic as TestAT, without the text box. There is one re-read within a
                    ' try when the value is out of window, and codes are appended only on the
                    ' third try.
                    If Not (Val(atnow) >= ATMin And Val(atnow) <= ATMax) Or Val(atnow) < 10 Or Val(atnow) > 65535 Then ' 在10~65535之間,在公溫±3內
                        If Write(Command.Read821ATValue, 5) = SerialPort.Buffer.Ined Then
                            buffer = Respone
                            atnow = buffer(4) * 256 + buffer(3)
                        End If
                    End If

                    If Val(atnow) >= ATMin And Val(atnow) <= ATMax Then
                        Exit For
                    Else
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ATMEASURE)) '測試AT值失敗
                    End If

                    If Val(atnow) < 10 Then
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.AT10)) '有效數字小于10
                    End If

                    If Val(atnow) > 65535 Then
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.AT65535)) '有效數字要小于65535
                    End If

                Else
                    booleanReturn = False
                    If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ATMEASURE)) '測試AT值失敗
                End If
                If Not booleanReturn Then '如果無間題則退出回圈
                Else
                    Exit For
                End If
            Next
        End If

        ' A failed AT stage skips the ID and voltage stages entirely.
        If Not booleanReturn Then Return False

        If idf Then
            For kt = 0 To 2           '每膀鄅測試3次
                booleanReturn = True
                If Write(Command.Read821IDValue, 5) = SerialPort.Buffer.Ined Then       '測試ID
                    ' The ID reply is taken from Respone only after a 100 ms pause.
                    Thread.Sleep(100)
                    buffer = Respone
                    sID = buffer(4) * 256 + buffer(3)
                    ' The range check comes before the Exit For test below. A reading in
                    ' IDMin..IDMax therefore leaves the loop with booleanReturn True, and the <10
                    ' and >65535 checks only run for out-of-range readings.
                    If Val(sID) >= IDMin And Val(sID) <= IDMax Then
                    Else
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.IDMEASURE)) 'ID測試失敗
                    End If

                    If Not (Val(sID) >= IDMin And Val(sID) <= IDMax) Then
                    Else
                        Exit For
                    End If

                    If Val(sID) < 10 Then
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ID10)) 'ID有效數字要大於10
                    End If

                    If Val(sID) > 65535 Then
                        booleanReturn = False
                        If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.ID65535)) 'ID有效數字要小於65535
                    End If
                Else
                    booleanReturn = False
                    If kt >= 2 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    If kt >= 2 Then sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.IDMEASURE)) 'ID測試失敗
                End If

                If Not booleanReturn Then '如果無間題則退出回圈
                Else
                    Exit For
                End If
            Next
        End If

        If Not booleanReturn Then Return False

        If ocvf Then
            ' For the _857, _889 and _891 gauge types, BIOn is called twice before the voltage is
            ' read. The same pairing is repeated before the retry further down.
            If bq = SerialPort.bq._857 Or bq = SerialPort.bq._889 Or bq = SerialPort.bq._891 Then
                BIOn()
                BIOn()
            End If
            Application.DoEvents()
            ' The command is sent twice. Only the first result is kept in bf, and a third send
            ' happens only if the first failed.
            Dim bf As SerialPort.Buffer = Write(Command.Read821VoltageValue, 5)
            Thread.Sleep(100)
            Write(Command.Read821VoltageValue, 5)
            Thread.Sleep(100)
            If Not bf Then
                bf = Write(Command.Read821VoltageValue, 5)
            End If

            ' Respone is the reply to the last Write sent, which is not necessarily the one whose
            ' status is stored in bf.
            buffer = Respone
            sVolt = buffer(4) * 256 + buffer(3)
            Dim sGauge As String = Nothing
            ' If no send succeeded, sGauge stays Nothing and Val gives 0, so the difference is the
            ' whole fixture reading.
            If bf Then
                sGauge = ReadSMBusWord(9, False)
            End If
            ' Compares the fixture voltage with SMBus register 9 of the gauge. For example,
            ' fixture 12010 and gauge 12000 differ by 10, which fails when OCV is 5 and triggers
            ' one retry after a 500 ms pause.
            If Math.Abs(Val(sVolt) - Val(sGauge)) > OCV Then
                If bq = SerialPort.bq._857 Or bq = SerialPort.bq._889 Or bq = SerialPort.bq._891 Then
                    BIOn()
                    BIOn()
                End If
                Thread.Sleep(500)
                Application.DoEvents()
                bf = Write(Command.Read821VoltageValue, 5)
                buffer = Respone
                sVolt = buffer(4) * 256 + buffer(3)
                sGauge = ReadSMBusWord(9, False)
                If Math.Abs(Val(sVolt) - Val(sGauge)) > OCV Then
                    ' Calibration is tried only when CalibVoltage is set, the gap is at most
                    ' iValues and the type is _84. For example, a gap of 10 with OCV 5 and iValues
                    ' 20 qualifies. A gap of 25 goes straight to the tolerance error below.
                    If CalibVoltage And Math.Abs(Val(sVolt) - Val(sGauge)) <= iValues And bq = SerialPort.bq._84 Then
                        If CalibVoltageBQ2084(OCV) Then
                            booleanReturn = False
                            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.VOLTAGETOLERANCE))
                            Return False
                        End If
                    Else
                        booleanReturn = False
                        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.VOLTAGETOLERANCE))
                    End If
                End If
            End If
        End If

        Return booleanReturn
    End Function

#End Region
#Region "------------------------------------------------------------------其他--------------------------------------------------------------"

    ''' <summary>
    ''' Sends the firmware-read command and turns reply bytes from index 4 onward into text, one Chr
    ''' per byte. Returns True if FW appears anywhere in that text.
    ''' </summary>
    Public Function ReadBATFW(ByVal FW As String) As Boolean

        If Write(Command.Read821FW, 10) = Buffer.Ined Then '檢測軟件版本
            Dim A() As Byte = Respone
            Dim B As String
            If A Is Nothing Then Return False
            If A.Length <= 3 Then Return False
            For KK As Integer = 4 To A.Length - 1
                B = B & Chr(A(KK))
            Next
            ' InStr returns the 1-based position of FW, and any nonzero position counts as True
            ' here. For example, FW "V12" found in "ABV12X" gives 3.
            If InStr(B, FW) Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

#Region "------------------------------------------------------------------針對隻組--------------------------------------------------------------"
    ''' <summary>
    ''' Takes the port name after its first three characters as the port number. For example,
    ''' "COM12" gives 12. CInt throws if the rest is not numeric.
    ''' </summary>
    Function GetComName() As Integer
        Return CInt(_SerialPort.PortName.Substring(3))
    End Function

    ''' <summary>
    ''' The property is typed String, so its Boolean returns reach the caller as the text "True" or
    ''' "False". When Led is set, an operator confirms the LED through a Yes/No box before the
    ''' current check runs.
    ''' </summary>
    Public ReadOnly Property LED_Curr0(ByVal Curr0 As Boolean, ByVal Led As Boolean) As String
        Get
            If Led Then
                Dim kt As UShort = 0
                ' Calls RSOC90 up to three times and stops at the first True. The loop goes on to
                ' the LED prompt whatever the outcome.
                Do
                    Application.DoEvents()
                    kt = kt + 1
                Loop Until RSOC90() Or kt >= 3
                If FormAtMode <> Mode.Final Then Reset(bq._84)

                ' Answering No ends the property at once with "False", before the MOSFETs are
                ' switched off below.
                If MsgBox("請將按下端口" & GetComName() & "  的LED燈,并檢查是否OK！", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    If FormAtMode <> Mode.Final Then
                        Reset(bq._84)
                        Reset(bq._84)
                    End If
                    Thread.Sleep(1500)
                    Application.DoEvents()
                    If ReadSMBusWord(&H9, False) > 0 Then   '讀寫電壓測量正確
                    End If
                    If ReadSMBusWord(&H9, False) > 0 Then
                    End If
                Else
                    Return False
                End If
            End If

            ' Both MOSFETs are switched off before register 0x0A is sampled, so the readings below
            ' are taken with charge and discharge paths off.
            Set821Mos(Mos.DisChargeMosOff)
            Set821Mos(Mos.ChgMosOff)

            If Curr0 Then sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            Dim kMax As Integer = 5
            Dim i As Integer = 0
            Thread.Sleep(50)
            For i = 0 To kMax
                ' Each pass reads register 0x0A twice, and And evaluates both reads. The check
                ' fails only when the first read is not 0 and the second is not 3. For example,
                ' reads of 5 then 0 fail, and 0 then anything passes. Six passes (i = 0 to 5) must
                ' all pass.
                If Not Val(ReadSMBusWord(&HA, False)) = 0 And Not Val(ReadSMBusWord(&HA, False)) = 3 Then '對於0x8427的處理
                    sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    sbErrCode.Append("8427,")
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Writes the hex text held in EE(42) and EE(43) to addresses 42 and 43. Each write gets up to
    ''' three tries, 50 ms apart. Address 43 is tried even when 42 failed, and the result is True
    ''' only if both succeed.
    ''' </summary>
    Public Function Write2A2B() As Boolean
        Dim kt As UShort = 0
        Dim Bl42, Bl43 As Boolean
        Do
            Thread.Sleep(50)
            Application.DoEvents()
            kt = kt + 1
            ' Val with an "&h" prefix parses the stored text as hexadecimal. For example, EE(42) =
            ' "1F" gives 31.
            Bl42 = WriteLowByte50(42, Val("&h" & EE(42)), 5)
        Loop Until Bl42 Or kt >= 3
        kt = 0
        Do
            Thread.Sleep(50)
            Application.DoEvents()
            kt = kt + 1
            Bl43 = WriteLowByte50(43, Val("&h" & EE(43)), 5)
        Loop Until Bl43 Or kt >= 3
        Return Bl42 And Bl43
    End Function

    ''' <summary>
    ''' Reads SMBus register 8 up to three times until the converted temperature lies within OldTemp
    ''' ±3. It then sets ATMax from the temperature minus 3 and ATMin from the temperature plus 3,
    ''' for use by TestAT and ATIDOCV.
    ''' </summary>
    Public Function Final8109(ByVal OldTemp As Double) As Integer
        Dim TempPut As Integer = ReadSMBusWord(8, False)  '第一次检查温度
        ' The reading is converted by dividing by 10 and subtracting 273. For example, 2981 gives
        ' 25.1, which is within OldTemp 24 ±3 and so needs no re-read.
        If ((TempPut / 10 - 273) <= OldTemp + 3) And ((TempPut / 10 - 273) >= OldTemp - 3) Then
        Else
            TempPut = ReadSMBusWord(8, False)      '第二次检查更新电阻
        End If
        If ((TempPut / 10 - 273) <= OldTemp + 3) And ((TempPut / 10 - 273) >= OldTemp - 3) Then
        Else
            TempPut = ReadSMBusWord(8, False)      '第三次检查更新电阻
        End If
        If ((TempPut / 10 - 273) <= OldTemp + 3) And ((TempPut / 10 - 273) >= OldTemp - 3) Then
            ' Int truncates before the ±3 offset. For example, 25.1 gives ATMax = TempToAT(22) and
            ' ATMin = TempToAT(28).
            ATMax = TempToAT(Int(TempPut / 10 - 273) - 3) '+3变高AT越小诶，这个是公式
            ATMin = TempToAT(Int(TempPut / 10 - 273) + 3)
            ' The return type is Integer, so the Double temperature is rounded on return. For
            ' example, 25.1 returns 25.
            Return (TempPut / 10 - 273)
        Else
            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.Temperature))
            ' On failure ATMin and ATMax are left as they were, and OldTemp is handed back.
            Return OldTemp
        End If
    End Function
#End Region
    ''' <summary>
    ''' Reads register index up to three times and returns True at the first reading that matches.
    ''' With P False it must equal one of P1..P4. With P True it must fall between P1 and P2. Reads
    ''' are words, or blocks of Ic bytes when bl is set.
    ''' </summary>
    Public Function ReadFailRegister(ByVal index As Byte, Optional ByVal P1 As String = Nothing, Optional ByVal P2 As String = Nothing, Optional ByVal P As Boolean = False, Optional ByVal P3 As String = Nothing, Optional ByVal P4 As String = Nothing, Optional ByVal bl As Boolean = False, Optional ByVal Ic As UShort = 10) As Boolean
        ' Returns False without reading anything when ErrCode's text is longer than two
        ' characters.
        If ErrCode.ToString.Length > 2 Then Return False
        Dim Kblock As UShort = 0
        For Kblock = 0 To 2
            If index = 0 Then
                ' For register 0, each try first writes low byte 2 and high byte 0 to register 0
                ' before reading it.
                WriteSMBusWord(0, 2, 0, 5)
                Application.DoEvents()
            End If
            Dim Reading As String = Nothing
            If Not bl Then
                Reading = ReadSMBusWord(index, False)
            Else
                Reading = ReadSMBusBlock(index, Ic, True)
            End If
            If Not P Then
                If Reading = P1 Or Reading = P2 Or Reading = P3 Or Reading = P4 Then
                    Return True
                End If
            Else
                ' With P True, Reading, P1 and P2 are all strings, so the range test is textual.
                ' For example, "0900" lies between "0800" and "1000".
                If Reading >= P1 And Reading <= P2 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

#Region "校准文件"

    ''' <summary>
    ''' Estimates remaining capacity from the present voltage and writes Emax to register 0x0C and
    ''' that estimate to 0x0F. It then reads back 0x0C and 0x0D to confirm, with one full rewrite if
    ''' the check fails.
    ''' </summary>
    Public Function WriteRCBack(ByVal Emax As Integer, ByVal Vmax As Integer, ByVal Vmin As Integer, ByVal RMax As Integer, ByVal RMin As Integer) As Boolean
        Try
            ' Equal RMax and RMin would make the divisor below zero, so the method reports error
            ' 80519 and stops.
            If RMax = RMin Then
                CreateError(80519, "WriteRC", "比对档RC参数值错误,导致数学运算移位,除以0", False)
                Return False
            End If
            ' The \ operator divides as integers before the result is stored as Double. For
            ' example, Vmax 4200, Vmin 3000, RMax 100 and RMin 0 give 1200 \ 100 = 12.
            Dim rc As Double = (Vmax - Vmin) \ (RMax - RMin)    '得出ad與rc之間的比例關係,寫入時將會以此作為計算基
            Dim vnow As Integer
            Dim enow As Integer
            Dim b As Integer
            Dim a As Integer
            Dim emove As Double
            Dim x As Double
            ' Register 9 is read a second time only if the first value is below Vmin. A second low
            ' value ends the method with False.
            vnow = Val(ReadSMBusWord(&H9, False))
            If vnow < Vmin Then
                vnow = Val(ReadSMBusWord(&H9, False))
            End If
            If vnow < Vmin Then
                Return False
            End If
            ' / binds tighter than \, so (vnow - Vmin) / rc is worked out first and then reduced
            ' to a whole number by \ 1. For example, vnow 3600 with the values above gives 600 /
            ' 12 = 50, and RMin 0 makes emove 50.
            emove = (vnow - Vmin) / rc \ 1 + RMin '電壓推算校准結果
            If emove < RMin Then emove = RMin
            ' Register 0x10 is read up to three times while the value stays below 100. The last
            ' value is used even if it is still below 100.
            enow = Val(ReadSMBusWord(&H10, False)) '讀電荷目前得(0.01mAH)
            If enow < 100 Then
                enow = Val(ReadSMBusWord(&H10, False))
            End If
            If enow < 100 Then
                enow = Val(ReadSMBusWord(&H10, False))
            End If
            ' emove acts as a percentage of enow. For example, enow 2000 and emove 50 give x =
            ' 1000.
            x = enow * (emove * 0.01)
            ' Words are written as low byte then high byte. For example, Emax 1000 is sent as 232
            ' and 3.
            WriteSMBusWord(&HC, Emax Mod 256, Emax \ 256, 5) '寫入目標補償額
            Application.DoEvents()
            WriteSMBusWord(&HF, x Mod 256, x \ 256, 5)  '寫入目前電壓所代表之電量
            Application.DoEvents()
            b = Val(ReadSMBusWord(&HC, False))   '讀設計電荷
            a = Val(ReadSMBusWord(&HD, False))   '讀EE中的RC 
            ' Success needs register 0x0C to read back exactly Emax and register 0x0D to lie
            ' within RMin..RMax.
            If b = Emax And a <= RMax And a >= RMin Then
                Return True
            Else
                WriteSMBusWord(&HC, Emax Mod 256, Emax \ 256, 5) '寫入目標補償額
                Application.DoEvents()
                WriteSMBusWord(&HF, x Mod 256, x \ 256, 5)  '寫入目前電壓所代表之電量
                b = Val(ReadSMBusWord(&HC, False))   '讀設計電荷
                a = Val(ReadSMBusWord(&HD, False))
                If b = Emax And a <= RMax And a >= RMin Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Any exception in the steps above is reported through CreateError with the current
            ' Err.Number, and the method returns False.
            CreateError(Err.Number, "WriteRC", ex.ToString, False)
            Return False
        End Try
    End Function
#End Region
#End Region
End Class
