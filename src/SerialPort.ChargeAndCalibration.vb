' Runs battery-pack checks and gauge calibration over a serial link, pairing commands to the
' device addressed by the 821 command set with SMBus word reads from the gauge (words 8, 9, 10 and
' 15). ComplitFormAtCurrentAndVoltageCriterion and ChargeOrDischarge switch paths with Set821Mos,
' send setpoints through Write821C60Command, and compare Read821Value readings with the gauge's
' own readings. CalibVoltageBQ2084 and CalibCurrentBQ2084 rescale a gain held in EE bytes when the
' two sides disagree, then re-read to verify. Each exchange calls Write and then reads the shared
' Respone array that the call produced. DataClock and ChargeOrDischarge record failures by
' appending a mode letter and a test error code to sbErrCode.
Imports System.Threading
Partial Public Class SerialPort
    ''' <summary>
    ''' Runs three checks in order: a stable word 8 reading, an optional voltage agreement check,
    ''' and an optional discharge current check. It returns 2 if the voltage check fails and 1 if
    ''' the current check fails. On success it returns the stable word 8 reading itself and sets
    ''' ATMax and ATMin from it, so callers must tell success from the codes 1 and 2 by value.
    ''' </summary>
    Public Function ComplitFormAtCurrentAndVoltageCriterion(Optional ByVal Curr As Boolean = True, Optional ByVal ICurrVal As Integer = 2000, Optional ByVal CurrentCriterion As Integer = 8, Optional ByVal Volt As Boolean = False, Optional ByVal VoltageCriterion As Integer = 10, Optional ByVal TempSample As Boolean = True, Optional ByRef Temp As Integer = 25) As Integer
        Dim i As UInt16 = 0
        Dim temper As Integer = ReadSMBusWord(8, False)

        ' Word 8 is read until it gives the same value six times in a row. Any change resets the
        ' count to 0. The loop has no pass limit, so it ends only once the reading settles.
        Do
            Application.DoEvents()
            Dim tmp As Integer = ReadSMBusWord(8, False)
            If tmp = temper Then

                i = i + 1
            Else
                temper = tmp
                i = 0
            End If
        Loop Until i > 5

        i = 0
        If Volt Then
            Dim jj As Integer = 0

            Dim gaugeVoltage, answerVoltage As Integer
            ' Takes up to six samples, 1.5 s apart, and stops early at the third match. The
            ' matches need not be consecutive.
            For jj = 0 To 5


                gaugeVoltage = ReadSMBusWord(9, False)

                answerVoltage = 0
                If Write(Command.Read821VoltageValue, 5) = Buffer.Ined Then
                    If Respone IsNot Nothing AndAlso Respone.Length > 3 Then

                        ' The device's voltage is little-endian in response bytes 3 (low) and 4
                        ' (high). For example, bytes D0 and 2F give 0x2FD0, which is 12240.
                        answerVoltage = Respone(4) * 256 + Respone(3)

                    End If

                End If

                ' Only readings above 1000 count. Three matches within VoltageCriterion out of at
                ' most six samples are needed.
                If answerVoltage > 1000 And gaugeVoltage > 1000 Then
                    If Math.Abs(answerVoltage) <= Math.Abs(gaugeVoltage) + VoltageCriterion And Math.Abs(answerVoltage) >= Math.Abs(gaugeVoltage) - VoltageCriterion Then
                        i = i + 1
                        If i >= 3 Then
                            Exit For
                        End If

                    End If

                End If

                Thread.Sleep(1500)
                Application.DoEvents()

            Next jj


        Else
            ' Setting i to 3 makes a disabled voltage check count as passed at the test below.
            i = 3
        End If

        If i < 3 Then : Return 2 : End If

        i = 0

        If Curr Then
            ' The discharge path is opened by sending the command twice. Neither result is
            ' checked.
            Set821Mos(Mos.DisChargeMosOn)
            Set821Mos(Mos.DisChargeMosOn)


            ' The discharge voltage setpoint is fixed at 16800. Only the current setpoint comes
            ' from ICurrVal.
            Write821C60Command(Function821CurrentVoltage.DisChargeVoltage, 16800)

            Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, ICurrVal)


            Dim CurrVal, gaugeCurrent As Integer

            Dim j As Integer = 0

            Do
                CurrVal = Read821Value(5)
                ' Word 10 is read in its hex form and parsed with Val("&h" ...), unlike the other
                ' gauge reads here.
                gaugeCurrent = Val("&h" & ReadSMBusWord(10, True))

                ' Both the device reading and the gauge reading must be within CurrentCriterion of
                ' ICurrVal, compared in absolute value. With ICurrVal 2000 and criterion 8,
                ' readings of 1995 and -2006 pass, but 2009 does not.
                If Math.Abs(CurrVal) <= Math.Abs(ICurrVal) + CurrentCriterion And Math.Abs(CurrVal) >= Math.Abs(ICurrVal) - CurrentCriterion And Math.Abs(Math.Abs(gaugeCurrent) - Math.Abs(ICurrVal)) <= CurrentCriterion Then
                    i = i + 1
                    If i >= 3 Then
                        Set821Mos(Mos.DisChargeMosOff)
                        Set821Mos(Mos.DisChargeMosOff)
                        Exit Do
                    End If

                Else
                    ' Setpoints are re-sent only on the first three passes. The loop still runs up
                    ' to eleven passes, one second apart.
                    If j < 3 Then
                        Write821C60Command(Function821CurrentVoltage.DisChargeVoltage, 16800)

                        Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, ICurrVal)
                    End If

                End If
                Thread.Sleep(1000)

                Application.DoEvents()
                j = j + 1
            Loop Until j > 10

        Else : i = 3

        End If

        ' The discharge path is closed here as well, because the loop closes it only on success.
        If i < 3 Then
            Set821Mos(Mos.DisChargeMosOff)
            Set821Mos(Mos.DisChargeMosOff)

            Return 1
        End If

        ' The stable reading is divided by 10 and has 273 subtracted. A reading of 2982 gives
        ' Int(25.2) = 25, so ATMax comes from TempToAT(22) and ATMin from TempToAT(28).
        ATMax = TempToAT(Int(temper / 10 - 273) - 3)
        ATMin = TempToAT(Int(temper / 10 - 273) + 3)
        Return temper
    End Function

    ''' <summary>
    ''' Reads a 16-bit value from the given device address. The value is valid only when Write
    ''' reports Buffer.Ined and the response starts with CC 80. Every other outcome returns 0, which
    ''' callers cannot tell apart from a true zero reading.
    ''' </summary>
    Public Function Read821Value(ByVal add As Byte) As Integer

        If Write(String.Format(Command.Read821Value, add.ToString("X2")), 5) = Buffer.Ined Then


            If Respone IsNot Nothing Then


                If Respone(0) = &HCC And Respone(1) = &H80 Then

                    ' Byte 4 is the high byte and byte 3 the low byte. Bytes 07 and D0 give
                    ' "&h07D0", which is 2000.
                    Return Val("&h" & Respone(4).ToString("X2") & Respone(3).ToString("X2"))
                Else : Return 0

                End If
            Else : Return 0
            End If


        Else : Return 0
        End If
    End Function

    ''' <summary>
    ''' Maps each Mos value to its command string and reports whether Write returned Buffer.Ined.
    ''' </summary>
    Public Function Set821Mos(ByVal Status As Mos) As Boolean
        Dim CommandString As String = Nothing
        Select Case Status
            Case Mos.BIMosOff
                CommandString = Command.Set821BIMosOFF
            Case Mos.BIMosOn
                CommandString = Command.Set821BIMosOn
            Case Mos.ChgMosOff
                CommandString = Command.Set821ChargeMosOFF

            Case Mos.ChgMosOn
                CommandString = Command.Set821ChargeMosOn
            Case Mos.DisChargeMosOff
                CommandString = Command.Set821DisChargeMosOFF

            Case Mos.DisChargeMosOn
                CommandString = Command.Set821DisChargeMosOn

        End Select

        If Write(CommandString, 5) = Buffer.Ined Then
            Return True
        Else : Return False
        End If
    End Function


#Region "821C60Command"
    ''' <summary>
    ''' Selects the setpoint command for Status and fills its two placeholders with wWord as two hex
    ''' bytes, low byte first.
    ''' </summary>
    Public Function Write821C60Command(ByVal Status As Function821CurrentVoltage, ByVal wWord As Integer) As Boolean
        Dim CommandString As String = Nothing
        Select Case Status
            Case Function821CurrentVoltage.ChargeCurrent
                CommandString = Command.Set821ChargeCurrent
            Case Function821CurrentVoltage.ChargeVoltage
                CommandString = Command.Set821ChargeVoltage
            Case Function821CurrentVoltage.DisChargeCurrent
                CommandString = Command.Set821DisChargeCurrent
            Case Function821CurrentVoltage.DisChargeVoltage
                CommandString = Command.Set821DisChargeVoltage

        End Select

        ' 16800 is 0x41A0, so the command gets "A0" and then "41". wWord must be within 0 to 65535
        ' for each part to stay two digits.
        If Write(String.Format(CommandString, (wWord Mod 256).ToString("X2"), (wWord \ 256).ToString("X2")), 5) = Buffer.Ined Then
            Return True
        Else : Return False
        End If
    End Function
#End Region


#Region "819Command"
    ''' <summary>
    ''' Sends the command with sTime as two lowercase hex digits, then polls Respone every 20 ms.
    ''' The check passes only when byte 2 is 0x1A and bytes 3 and 4 are both zero.
    ''' </summary>
    Public Function OCCP8051(ByVal sTime As Byte) As Boolean

        If Write(String.Format(Command.OCCP8051, sTime.ToString("x2")), 5) = Buffer.Ined Then

            Dim timeup As Boolean
            Dim answerArray As Byte() = Respone
            timeup = False
            Dim st As Long = timeGetTime()
            ' The loop ends when a response echoes command 0x1A in byte 2, or after MaxTime.
            Do
                answerArray = Respone
                timeup = timeGetTime() - st > MaxTime

                If answerArray IsNot Nothing Then
                    If answerArray(2) = 26 Then Exit Do

                End If
                Thread.Sleep(20)
                Application.DoEvents()
            Loop While Not timeup

            If answerArray IsNot Nothing Then
                ' If Respone is still Nothing at the end, no Return runs and the function returns
                ' the Boolean default, False.
                If answerArray(2) = 26 And answerArray(3) = 0 And answerArray(4) = 0 Then Return True Else Return False

            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same flow as OCCP8051, but it waits for command 0x16 in byte 2.
    ''' </summary>
    Public Function OCP8051(ByVal sTime As Byte) As Boolean

        If Write(String.Format(Command.OCP8051, sTime.ToString("x2")), 5) = Buffer.Ined Then

            Dim timeup As Boolean
            Dim answerArray As Byte() = Respone
            timeup = False
            Dim st As Long = timeGetTime()
            ' The loop ends when a response echoes command 0x16 in byte 2, or after MaxTime.
            Do
                answerArray = Respone
                timeup = timeGetTime() - st > MaxTime

                If answerArray IsNot Nothing Then
                    If answerArray(2) = 22 Then Exit Do

                End If
                Thread.Sleep(20)
                Application.DoEvents()
            Loop While Not timeup

            ' Respone is read once more after the wait, so the verdict uses the latest response
            ' rather than the last polled one.
            answerArray = Respone
            If answerArray IsNot Nothing Then
                If answerArray(2) = 22 And answerArray(3) = 0 And answerArray(4) = 0 Then Return True Else Return False

            End If

        Else
            Return False
        End If
    End Function
#End Region


    ''' <summary>
    ''' Compares the data-line voltage (n1) with the clock-line voltage (n2). The check fails when
    ''' n1 exceeds n2 by more than Div, or when n2 is below Civ.
    ''' </summary>
    Public Function DataClock(ByVal Run As Boolean, Optional ByVal Div As Integer = 5000, Optional ByVal Civ As Integer = 5000) As Boolean
        ' When Run is False the test is skipped and counts as passed.
        If Run = False Then Return True

        Write(Command.Read821DataVoltage, 5)
        Threading.Thread.Sleep(50)

        Dim answerArray As Byte() = Respone
        If answerArray IsNot Nothing Then

            ' Only the CC 60 header in the response decides. The Write results are not checked.
            If answerArray(0) = &HCC And answerArray(1) = &H60 Then
                Dim n1 As Integer = answerArray(4) * 256 + answerArray(3)


                Write(Command.Read821ClockVoltage, 5)
                Threading.Thread.Sleep(50)
                answerArray = Respone
                If answerArray IsNot Nothing Then

                    If answerArray(0) = &HCC And answerArray(1) = &H60 Then
                        Dim n2 As Integer = answerArray(4) * 256 + answerArray(3)
                        ' With the default limits, n1 9000 and n2 6000 pass. n1 12000 and n2 6000
                        ' fail, because the difference of 6000 is more than 5000.
                        If (n1 - n2) > Div Then

                            ' Failure codes start with a letter for FormAtMode: F for Final, M for
                            ' Middle, S for Sorting, and Q for any other mode.
                            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))

                            Return False
                        End If
                        If n2 < Civ Then


                            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))


                            Return False
                        Else : Return True
                        End If


                    Else
                        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))


                        Return False
                    End If


                Else
                    sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                    sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))


                    Return False
                End If

            Else

                sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))


                Return False
            End If


        Else
            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DataClock))


            Return False
        End If

    End Function

    ''' <param name="SetCurr">Setting current value</param>
    ''' <param name="SetVol">Setting voltage value</param>
    ''' <param name="MaxCurr">current up criterion</param>
    ''' <param name="MinCurr">current tow criterion</param>
    Public Function ChargeOrDischarge(ByRef CurrBox As TextBox, ByVal CH As Boolean, ByVal SetCurr As Integer, ByVal SetVol As Integer, Optional ByVal MaxCurr As Integer = 0, Optional ByVal MinCurr As Integer = 0, Optional ByVal DisChargeVcell As Boolean = False, Optional ByVal Pre As Boolean = False, Optional ByVal DischargeVcelltAL As Integer = 20, Optional ByVal CalibDisChargeCurrent As Boolean = False, Optional ByVal Ivalue As Integer = 30, Optional ByVal bqtype As UInt16 = 2084, Optional ByVal VcellIndex As Byte = 59) As Boolean

        ' Sets up a charge (CH True) or discharge through the device, waits for the gauge's word
        ' 10 current to fall within MinCurr to MaxCurr, and returns True on a pass. On every
        ' failure path after the path opens, it appends an error code. A SetCurr of 0 is replaced
        ' by the midpoint of the current window. For example, MaxCurr 2100 and MinCurr 1900 give
        ' 2000.
        If SetCurr = 0 Then
            SetCurr = Math.Abs((MaxCurr + MinCurr) \ 2)

        End If


        If CH Then
            ' Opening the path is tried twice. If both tries fail, the path is closed and the
            ' function returns False before any setpoint is sent.
            If Not Set821Mos(Mos.ChgMosOn) Then
                If Not Set821Mos(Mos.ChgMosOn) Then Set821Mos(Mos.ChgMosOff) : Return False
            End If

        Else
            If Not Set821Mos(Mos.DisChargeMosOn) Then
                If Not Set821Mos(Mos.DisChargeMosOn) Then Set821Mos(Mos.DisChargeMosOff) : Return False
            End If
        End If

        ' If either bound is 0, the window becomes SetCurr ±10. Because SetCurr was already
        ' derived above, all-zero inputs give a window of -10 to 10.
        If MaxCurr = 0 Or MinCurr = 0 Then
            MaxCurr = SetCurr + 10
            MinCurr = SetCurr - 10
        End If

        Application.DoEvents()
        If CH Then
            'Set 821 Charge Voltage
            Write821C60Command(Function821CurrentVoltage.ChargeVoltage, SetVol)

            'Set 821 Charge Current 
            Write821C60Command(Function821CurrentVoltage.ChargeCurrent, SetCurr)

        Else
            'Set 821 DisCharge Voltage
            Write821C60Command(Function821CurrentVoltage.DisChargeVoltage, SetVol)

            'Set 821 DisCharge Current 
            Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, SetCurr)
        End If


        Thread.Sleep(800)
        Dim StartCap As Long = 0
        Dim stopCap As Long = 0
        If CH Then
            ' The word 15 baseline is taken only for charging. The capacity poll below compares
            ' against it.
            StartCap = Val(ReadSMBusWord(15, False))
        End If


        Dim CurrentValue As Long
        If Not CH Then
            Dim k As Integer = 0
            ' Up to six correction passes are made, and the loop stops as soon as the reading is
            ' within ±3 of SetCurr.
            Do

                CurrentValue = Read821Value(5)

                CurrBox.Text = CurrentValue

                ' Load correction: outi = reading - SetCurr, plus 100 when the reading is exactly
                ' 2000 below SetCurr. The new command is SetCurr - outi. With SetCurr 2000 and a
                ' reading of 2050 the first pass commands 1950. A reading of 0 gives -1900 and
                ' commands 3900. outi has no initializer, so VB keeps its value from the previous
                ' pass and the offsets add up across passes.
                If CurrentValue - SetCurr > 3 Or CurrentValue - SetCurr < -3 Then
                    Dim outi As Double
                    Dim diff As Long = CurrentValue - SetCurr
                    If CurrentValue - SetCurr = -2000 Then
                        outi = 100
                    End If
                    outi = outi + diff
                    If Write821C60Command(Function821CurrentVoltage.DisChargeCurrent, SetCurr - outi) Then

                    End If

                    Application.DoEvents()

                Else
                    Exit Do

                End If
                k = k + 1

            Loop Until k > 5
        End If

        If Not CH And CalibDisChargeCurrent Then
            Select Case bqtype
                Case bq._84
                    ' The criterion is half the window width, so MaxCurr 2010 and MinCurr 1990
                    ' give 10. Any nonzero result fails the test at this point.
                    Dim retCurrent As UInt16 = CalibCurrentBQ2084(Math.Abs(MaxCurr - MinCurr) / 2)
                    If retCurrent Then

                        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                        sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DISCHARGECURRENTMEASURE))

                        Return False
                    End If

            End Select

        End If


        If CH Then
            Dim j As UInt16 = 0
            Do

                CurrentValue = Read821Value(7)

                CurrBox.Text = CurrentValue

                ' The setpoints are re-sent only when the address 7 reading is more than 1000
                ' below SetCurr, for up to six passes.
                If CurrentValue < SetCurr - 1000 Then

                    Write821C60Command(Function821CurrentVoltage.ChargeVoltage, SetVol)

                    Write821C60Command(Function821CurrentVoltage.ChargeCurrent, SetCurr)

                    Application.DoEvents()
                Else
                    Exit Do

                End If
                j = j + 1

            Loop Until j > 5
        End If

        Dim i As Integer = 0
        ' Runs up to 21 passes, 400 ms apart. On the first pass that falls within the window, a
        ' discharge returns at once, while a charge goes on to the capacity check.
        Do


            ' For discharge, 65536 is subtracted so that 63536 reads as -2000. The discharge
            ' window therefore matches only negative bounds. IIf evaluates both of its branches,
            ' so word 10 is read twice on each pass.
            CurrentValue = CLng(IIf(Not CH, Val(ReadSMBusWord(10, False)) - 65536, Val(ReadSMBusWord(10, False))))

            CurrBox.Text = CurrentValue

            ' A charge is accepted only from the third pass on, which gives the current time to
            ' settle.
            If (CurrentValue >= MinCurr And CurrentValue <= MaxCurr) And IIf(CH, i >= 2, True) Then
                If DisChargeVcell Then
                    ' Cell count from SetVol: 3001-4999 is 1, 5001-8999 is 2, and anything else,
                    ' including exact boundaries, is 3, the highest TvCells reads. 8400 gives 2.
                    TvCells(IIf(SetVol > 3000 And SetVol < 5000, 1, IIf(SetVol > 5000 And SetVol < 9000, 2, IIf(SetVol > 9000 And SetVol < 14000, 3, 3))), DischargeVcelltAL, VcellIndex)
                End If


                If Not CH Then

                    If Not Set821Mos(Mos.DisChargeMosOff) Then

                        Set821Mos(Mos.DisChargeMosOff)
                    End If

                    Return True
                Else


                    If Pre Then
                        If Not Set821Mos(Mos.ChgMosOff) Then

                            Set821Mos(Mos.ChgMosOff)
                        End If

                        Return True
                    Else


                        ' Word 15 is polled up to seven times, 500 ms apart. Any rise above
                        ' StartCap passes, while no rise by the seventh read fails with CHRC.
                        Dim k As Integer = 0
                        Do

                            Thread.Sleep(500)
                            stopCap = Val(ReadSMBusWord(15, False))

                            If (stopCap - StartCap) > 0 Then
                                If Not Set821Mos(Mos.ChgMosOff) Then

                                    Set821Mos(Mos.ChgMosOff)
                                End If
                                Return True
                            ElseIf k = 6 Then
                                If Not Set821Mos(Mos.ChgMosOff) Then

                                    Set821Mos(Mos.ChgMosOff)
                                End If

                                sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
                                sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.CHRC))

                                Return False
                            End If
                            k = k + 1

                        Loop Until k > 6
                    End If


                End If
            End If
            Thread.Sleep(400)
            Application.DoEvents()
            i = i + 1

        Loop Until i > 20


        ' A gauge current under 100 in magnitude adds a CH100 or DISCH100 code. The general
        ' measure code below is then appended as well, so two codes are recorded.
        If Math.Abs(Val("&h" & ReadSMBusWord(10, True))) < 100 Then

            sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
            If CH Then
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.CH100))
            End If
            If Not CH Then
                sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DISCH100))
            End If

        ElseIf (Not CH And CalibDisChargeCurrent) And Math.Abs(Math.Abs(Val("&h" & ReadSMBusWord(10, True))) - SetCurr) <= Ivalue Then

            Dim retCurrent As UInt16

            ' This path applies only when the gauge current is within Ivalue of SetCurr. A return
            ' of 0 from the calibration turns the failed window check into a pass.
            retCurrent = CalibCurrentBQ2084(Math.Abs(MaxCurr - MinCurr) / 2)

            If retCurrent = 0 Then
                If Not Set821Mos(Mos.DisChargeMosOff) Then

                    Set821Mos(Mos.DisChargeMosOff)
                End If

                Return True
            End If

        End If
        ' Both paths are closed whatever CH is, and each close is retried once.
        If Not Set821Mos(Mos.DisChargeMosOff) Then

            Set821Mos(Mos.DisChargeMosOff)
        End If

        If Not Set821Mos(Mos.ChgMosOff) Then

            Set821Mos(Mos.ChgMosOff)
        End If

        sbErrCode.Append(IIf(FormAtMode = Mode.Final, "F", IIf(FormAtMode = Mode.Middle, "M", IIf(FormAtMode = Mode.Sorting, "S", "Q"))))
        If CH Then
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.CHARGECURRENTMEASURE))
        End If
        If Not CH Then
            sbErrCode.Append(ErrCodeString.GetTestErrCode(Micro.ErrCode.TestItem.DISCHARGECURRENTMEASURE))
        End If

        Return False

    End Function


    ''' <summary>
    ''' Returns 0 when the pack voltage from the device and gauge word 9 agree within iCriterion,
    ''' either at once or after rescaling the gain. It returns 1 if the gauge reading does not
    ''' settle, 2 if the device reading does not settle, 3 if the EE image does not match, and 9 if
    ''' the values still disagree after the write.
    ''' </summary>
    Public Function CalibVoltageBQ2084(ByVal iCriterion As Integer) As UInt16
        Dim answerVoltagePackAdc As Integer = 0
        Dim gaugeVoltage, firstReading As Integer
        gaugeVoltage = ReadSMBusWord(9, False)

        Write(Command.Read821VoltageValue, 5)
        If Respone IsNot Nothing AndAlso Respone.Length > 3 Then
            answerVoltagePackAdc = Respone(4) * 256 + Respone(3)
        End If
        Dim iOK As Integer
        ' A low reading is re-read up to eight times and is accepted once a reading is within 5 of
        ' the first one. If no reading settles, the loop leaves iOK at 8. A settled reading is
        ' used even when it stays below 1000.
        If gaugeVoltage < 1000 Then
            For iOK = 0 To 7
                gaugeVoltage = ReadSMBusWord(9, False)

                If iOK = 0 Then firstReading = gaugeVoltage
                If iOK <> 0 AndAlso Math.Abs(gaugeVoltage - firstReading) <= 5 Then Exit For

            Next iOK
        Else
            iOK = 0

        End If


        If iOK > 7 Then
            Return 1
        End If

        iOK = 0
        If answerVoltagePackAdc < 1000 Then

            For iOK = 0 To 7
                Write(Command.Read821VoltageValue, 5)
                If Respone IsNot Nothing AndAlso Respone.Length > 3 Then
                    answerVoltagePackAdc = Respone(4) * 256 + Respone(3)
                End If
                If iOK = 0 Then firstReading = answerVoltagePackAdc
                If iOK <> 0 AndAlso Math.Abs(answerVoltagePackAdc - firstReading) <= 5 Then Exit For

            Next iOK
        Else
            iOK = 0


        End If


        If iOK > 7 Then : Return 2 : End If
        ' Readings that already agree return without touching the EE bytes.
        If Math.Abs(answerVoltagePackAdc - gaugeVoltage) <= iCriterion Then
            Return 0
        End If


        Dim ii As Integer
        Dim eeArray As String()
        Dim matched As Boolean
        Dim gain As Integer = 0
        Dim j As Integer = 0

        ' EE(192 + ii) is the expected image, and "*" matches any byte. Up to four reads are
        ' tried, so eeArray(9) and eeArray(10) correspond to image bytes 201 and 202.
        Do
            eeArray = Read16BEE(108, 15)
            matched = True
            For ii = 0 To 15
                If EE(192 + ii) <> "*" AndAlso eeArray(ii) <> EE(192 + ii) Then
                    matched = False
                    Exit For
                End If
            Next ii
            If matched Then
                ' Voltage gain is bytes 9 (high) and 10 (low), as hex text.
                gain = Val("&H" & eeArray(9)) * 256 + Val("&H" & eeArray(10))
                Exit Do
            End If
            j = j + 1
        Loop Until j > 3
        If Not matched Then
            Return 3
        End If
        ' The gain is scaled by device over gauge. With 12000 / 11900 and a gain of 20000, the
        ' result is Int(20168.07), which is 20168.
        gain = Int(answerVoltagePackAdc / gaugeVoltage * gain)

        ' The high byte goes to 201 and the low byte to 202, and the pair is written twice. None
        ' of the write results are checked.
        WriteLowByte50(201, gain \ 256, 5)
        WriteLowByte50(202, gain Mod 256, 5)
        WriteLowByte50(201, gain \ 256, 5)
        WriteLowByte50(202, gain Mod 256, 5)

        RefishBQ2084()
        Thread.Sleep(1000)
        Application.DoEvents()


        Dim i As UInt16 = 0
        ' Up to six re-reads are made with no delay between them. Both readings must exceed 1000
        ' and agree within iCriterion.
        Do
            gaugeVoltage = ReadSMBusWord(9, False)
            Write(Command.Read821VoltageValue, 5)

            If Respone IsNot Nothing Then
                If Respone.Length > 3 Then
                    answerVoltagePackAdc = Respone(4) * 256 + Respone(3)
                Else
                    answerVoltagePackAdc = 0
                End If

            Else
                answerVoltagePackAdc = 0
            End If

            If answerVoltagePackAdc > 1000 And gaugeVoltage > 1000 Then
                If Math.Abs(answerVoltagePackAdc - gaugeVoltage) <= iCriterion Then
                    Return 0
                End If
            End If

            i = i + 1
        Loop Until i > 5


        Return 9

    End Function


    ''' <summary>
    ''' Follows CalibVoltageBQ2084 step for step, but for current: device address 5 against gauge
    ''' word 10, with the same return codes 0, 1, 2, 3 and 9.
    ''' </summary>
    Public Function CalibCurrentBQ2084(ByVal iCriterion As Integer) As UInt16
        Dim matched As Boolean
        Dim gaugeCurrent, firstReading As Integer
        Dim answerValue As Integer = Read821Value(5)

        gaugeCurrent = ReadSMBusWord(10, False)
        Dim iOK As Integer = 0
        firstReading = 0
        matched = True
        ' As for voltage, a low gauge reading must settle to within 5 of the first re-read within
        ' eight tries, or the function returns 1.
        If gaugeCurrent < 1000 Then
            For iOK = 0 To 7
                gaugeCurrent = ReadSMBusWord(10, False)

                If iOK = 0 Then firstReading = gaugeCurrent
                If iOK <> 0 AndAlso Math.Abs(gaugeCurrent - firstReading) <= 5 Then Exit For

            Next iOK
        Else
            iOK = 0

        End If


        If iOK > 7 Then
            Return 1
        End If

        iOK = 0
        If answerValue < 1000 Then

            For iOK = 0 To 7
                answerValue = Read821Value(5)
                If iOK = 0 Then firstReading = answerValue
                If iOK <> 0 AndAlso Math.Abs(answerValue - firstReading) <= 5 Then Exit For

            Next iOK
        Else
            iOK = 0


        End If


        ' An unsettled device reading returns 2, and agreement within iCriterion returns 0 before
        ' any EE read.
        If iOK > 7 Then : Return 2 : End If
        If Math.Abs(answerValue - gaugeCurrent) <= iCriterion Then
            Return 0
        End If

        Dim eeArray As String()
        Dim gain As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer
        ' This is the same wildcard image match as the voltage calibration, tried up to four
        ' times, and a mismatch returns 3.
        Do
            eeArray = Read16BEE(108, 15)
            matched = True
            For k = 0 To 15
                If EE(192 + k) <> "*" AndAlso eeArray(k) <> EE(192 + k) Then
                    matched = False
                    Exit For
                End If
            Next k
            If matched Then
                ' Current gain is bytes 11 (high) and 12 (low), as hex text.
                gain = Val("&H" & eeArray(11)) * 256 + Val("&H" & eeArray(12))
                Exit Do
            End If
            j = j + 1
        Loop Until j > 3
        If Not matched Then
            Return 3
        End If

        ' With a device reading of 2000, a gauge reading of 1960 and a gain of 15000, the new gain
        ' is Int(15306.12), which is 15306. That is split into 0x3B (59) and 0xCA (202).
        gain = (Int(answerValue / gaugeCurrent * gain))



        ' The current gain goes back where it was read, image bytes 203 and 204.
        WriteLowByte50(203, gain \ 256, 5)
        WriteLowByte50(204, gain Mod 256, 5)

        WriteLowByte50(203, gain \ 256, 5)
        WriteLowByte50(204, gain Mod 256, 5)

        RefishBQ2084()
        Thread.Sleep(1000)
        Application.DoEvents()

        Dim j1 As UInt16 = 0
        Do
            gaugeCurrent = ReadSMBusWord(10, False)


            answerValue = Read821Value(5)


            ' Values of 1000 or less never pass verification, so a smaller test current always
            ' ends with 9.
            If answerValue > 1000 And gaugeCurrent > 1000 Then
                If Math.Abs(answerValue - gaugeCurrent) <= iCriterion Then
                    Return 0

                End If
            End If
            j1 = j1 + 1
        Loop Until j1 > 5

        Return 9


    End Function


End Class
