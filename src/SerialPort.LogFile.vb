' Loads a fixed-column comparison file into the caller's TestValues record, one or two register
' grids, a list box and the EEPROM array EE. The file is read line by line while Section remembers
' the most recent header marker, and that decides whether a line fills a register grid row or adds
' an EEPROM entry. Every line, whatever the section, is also searched for test keywords that set
' flags and limits in TV. Column positions are fixed character offsets, so the file layout and the
' grids' row and column counts must match the offsets used here. If the file is missing, only a
' warning box is shown and nothing is changed.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports Microsoft.VisualBasic


Partial Public Class SerialPort

    '-------------------------------------------------------------------------------
    ' PUBLIC FUNCTION AND SUBS
    '-------------------------------------------------------------------------------
    Public Sub LogFile(ByVal fn As String, ByRef TV As TestValues, ByRef DataGridView4 As DataGridView, ByRef ListBox2 As ListBox, Optional ByRef DataGridView7 As DataGridView = Nothing)
        ' Holds the current line; it is reused on each pass of the loop.
        Dim Varss As String
        ' Sticky state: 0 before any marker, 1 for EEPROM contents, 3 and 9 for the first and
        ' second register blocks, and 2, 4 and 5 for sections that only switch the other handling
        ' off.
        Dim Section As Integer

        ' Scratch value: it holds a grid row index in the register blocks, an InStr position in
        ' the keyword checks, and a swap temporary for ATMin and ATMax.
        Dim ret As Integer

        ' TV, the grids, ListBox2 and EE are reset or filled only inside this branch, so a missing
        ' file leaves all of them as they were.
        If My.Computer.FileSystem.FileExists(fn) Then
            With DataGridView4
                ' TV is cleared so flags from an earlier load do not carry over; SockState starts
                ' at 2 and keeps that value unless a STACKSTATE line sets it.
                TV = Nothing
                TV.SockState = 2
                ' Column 11 gets the name Remark, and each register line writes its 0 or 1 star
                ' flag into that column below.
                .Columns(11).Name = "Remark"
                Section = 0
                ' EE is not local, so it is cleared here; this lets the first EEPROM entry take
                ' the ReDim EE(0) path.
                EE = Nothing
                TV = Nothing
                TV.SockState = 2
                ' The True argument lets StreamReader pick the encoding from a byte order mark if
                ' the file has one.
                Using SS As New IO.StreamReader(fn, True)
                    ' Peek returns -1 at end of stream, which ends the loop; ReadLine inside the
                    ' loop moves the position forward.
                    Do While SS.Peek > 0
                        Varss = SS.ReadLine
                        ' With one grid, any line containing REGISTER starts register block 3.
                        ' With a second grid, REGISTER1 picks block 3 and REGISTER2 picks block 9.
                        ' InStr is case-sensitive here because no Option Compare is set.
                        If DataGridView7 Is Nothing Then
                            If InStr(Varss, "REGISTER") Then
                                Section = 3
                            End If
                        Else
                            ' The REGISTER2 test comes after this one, so a line containing both
                            ' markers ends up in section 9.
                            If InStr(Varss, "REGISTER1") Then
                                Section = 3
                            End If
                            If InStr(Varss, "REGISTER2") Then
                                Section = 9
                            End If
                        End If
                        ' These bracketed markers are checked after the REGISTER tests and win if
                        ' they share a line with one. Sections 2, 4 and 5 have no handler, so
                        ' their lines only go through the keyword scan below.
                        If InStr(Varss, "[EEPROM Contents]") Then
                            Section = 1
                        ElseIf InStr(Varss, "[EEPROM FACTOR]") Then
                            Section = 2
                        ElseIf InStr(Varss, "[FUNCTION]") Then
                            Section = 4
                        ElseIf InStr(Varss, "[CONDITION]") Then
                            Section = 5
                        End If
                        ' Block 9 fills DataGridView7 with the same column layout that block 3
                        ' uses for DataGridView4.
                        If Section = 9 Then
                            With DataGridView7
                                ret = -1
                                ' Characters 1 to 26 hold the register name, and the name picks
                                ' the grid row from 0 to 31, so the grid needs at least 32 rows.
                                ' For example, a line starting with Voltage maps to row 9.
                                Select Case Mid(Varss, 1, 26).Trim
                                    Case "Manufacturer Access" : ret = 0
                                    Case "Remaining Capacity Alarm" : ret = 1
                                    Case "Remaining Time Alarm" : ret = 2
                                    Case "Battery Mode" : ret = 3
                                    Case "At Rate" : ret = 4
                                    Case "At Rate Time To Full" : ret = 5
                                    Case "At Rate Time To Empty" : ret = 6
                                    Case "At Rate OK" : ret = 7
                                    Case "Temperature" : ret = 8
                                    Case "Voltage" : ret = 9
                                    Case "Current" : ret = 10
                                    Case "Average Current" : ret = 11
                                    Case "Max Error" : ret = 12
                                    Case "Relative State Of Charge" : ret = 13
                                    Case "Absolute State Of Charge" : ret = 14
                                    Case "Remaining Capacity" : ret = 15
                                    Case "Full Charge Capacity" : ret = 16
                                    Case "Run Time To Empty" : ret = 17
                                    Case "Average Time To Empty" : ret = 18
                                    Case "Average Time To Full" : ret = 19
                                    Case "Charging Current" : ret = 20
                                    Case "Charging Voltage" : ret = 21
                                    Case "Battery Status" : ret = 22
                                    Case "Cycle Count" : ret = 23
                                    Case "Device Voltage" : ret = 24
                                    Case "Device Capacity" : ret = 25
                                    Case "Manufacturer Data" : ret = 26
                                    Case "Pack Status" : ret = 27
                                    Case "Pack Configuration" : ret = 28
                                    Case "Manufacture Name" : ret = 29
                                    Case "Device Name" : ret = 30
                                    Case "Device Chemistry" : ret = 31
                                    Case Else : ret = -1
                                End Select
                                ' Lines whose name is not in the table, such as the REGISTER
                                ' header line itself, jump past the cell writes.
                                If ret = -1 Then GoTo Dis
                                ' Rows 29 and 30 hold text. Their 20 or 30 characters from column
                                ' 42 go into grid column 4, and grid columns 5 to 7 are left as
                                ' they were.
                                If ret = 29 Then
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 20)).Trim
                                ElseIf ret = 30 Then
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 30)).Trim
                                Else
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 10)).Trim
                                    .Item(5, ret).Value = Trim(Mid(Varss, 52, 10)).Trim
                                    .Item(6, ret).Value = Trim(Mid(Varss, 62, 10)).Trim
                                    .Item(7, ret).Value = Trim(Mid(Varss, 72, 10)).Trim
                                End If
                                ' The layout is 1-based. Characters 34 to 41 go to grid column 10,
                                ' then four 10-character fields from 42 go to columns 4 to 7, and
                                ' 82 to 86 and 88 to 92 go to columns 8 and 9. Mid returns an
                                ' empty string when a short line ends before the start position.
                                .Item(8, ret).Value = Trim(Mid(Varss, 82, 5)).Trim
                                .Item(9, ret).Value = Trim(Mid(Varss, 88, 5)).Trim
                                ' Characters 27 to 33 hold the enable mark: exactly "*" after
                                ' trimming stores 1, and anything else, including blank, stores 0.
                                .Item(11, ret).Value = IIf(Trim(Mid(Varss, 27, 7)) = "*", 1, 0)
                                .Item(10, ret).Value = Trim(Mid(Varss, 34, 8)).Trim
Dis:
                            End With
                        End If
                        ' This is the same name table and column layout as block 9, but it writes
                        ' to DataGridView4; a change to one block must be made in the other too.
                        If Section = 3 Then
                            With DataGridView4
                                ret = -1
                                Select Case Mid(Varss, 1, 26).Trim
                                    Case "Manufacturer Access" : ret = 0
                                    Case "Remaining Capacity Alarm" : ret = 1
                                    Case "Remaining Time Alarm" : ret = 2
                                    Case "Battery Mode" : ret = 3
                                    Case "At Rate" : ret = 4
                                    Case "At Rate Time To Full" : ret = 5
                                    Case "At Rate Time To Empty" : ret = 6
                                    Case "At Rate OK" : ret = 7
                                    Case "Temperature" : ret = 8
                                    Case "Voltage" : ret = 9
                                    Case "Current" : ret = 10
                                    Case "Average Current" : ret = 11
                                    Case "Max Error" : ret = 12
                                    Case "Relative State Of Charge" : ret = 13
                                    Case "Absolute State Of Charge" : ret = 14
                                    Case "Remaining Capacity" : ret = 15
                                    Case "Full Charge Capacity" : ret = 16
                                    Case "Run Time To Empty" : ret = 17
                                    Case "Average Time To Empty" : ret = 18
                                    Case "Average Time To Full" : ret = 19
                                    Case "Charging Current" : ret = 20
                                    Case "Charging Voltage" : ret = 21
                                    Case "Battery Status" : ret = 22
                                    Case "Cycle Count" : ret = 23
                                    Case "Device Voltage" : ret = 24
                                    Case "Device Capacity" : ret = 25
                                    Case "Manufacturer Data" : ret = 26
                                    Case "Pack Status" : ret = 27
                                    Case "Pack Configuration" : ret = 28
                                    Case "Manufacture Name" : ret = 29
                                    Case "Device Name" : ret = 30
                                    Case "Device Chemistry" : ret = 31
                                    Case Else : ret = -1
                                End Select
                                If ret = -1 Then GoTo Dis0
                                If ret = 29 Then
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 20)).Trim
                                ElseIf ret = 30 Then
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 30)).Trim
                                Else
                                    .Item(4, ret).Value = Trim(Mid(Varss, 42, 10)).Trim
                                    .Item(5, ret).Value = Trim(Mid(Varss, 52, 10)).Trim
                                    .Item(6, ret).Value = Trim(Mid(Varss, 62, 10)).Trim
                                    .Item(7, ret).Value = Trim(Mid(Varss, 72, 10)).Trim
                                End If
                                .Item(8, ret).Value = Trim(Mid(Varss, 82, 5)).Trim
                                .Item(9, ret).Value = Trim(Mid(Varss, 88, 5)).Trim
                                .Item(11, ret).Value = IIf(Trim(Mid(Varss, 27, 7)) = "*", 1, 0)
                                .Item(10, ret).Value = Trim(Mid(Varss, 34, 8)).Trim
Dis0:
                            End With
                        End If
                        ' Only lines containing "=" count as EEPROM entries. The whole line goes
                        ' to ListBox2 in upper case, and the text after the first "=" goes to EE;
                        ' for example, A=5 adds "A=5" to the list and "5" to EE.
                        If Section = 1 Then
                            If InStr(Varss, "=") Then
                                ListBox2.Items.Add(Varss.ToUpper.Trim)
                                If EE Is Nothing Then
                                    ReDim EE(0)
                                Else
                                    ' EE grows by one element for each entry, keeping its earlier
                                    ' values, so EE ends up in the same order as the ListBox2
                                    ' items.
                                    ReDim Preserve EE(EE.Length)
                                End If
                                ' Mid with no length takes everything after the first "=", so any
                                ' later "=" signs stay in the stored value.
                                EE(EE.Length - 1) = Mid(Varss, InStr(Varss, "=") + 1).Trim
                            End If
                        End If

                        ' From here on, every line is searched whatever the Section. InStr gives 0
                        ' when the text is absent, and Option Strict Off lets any nonzero position
                        ' count as True. A "*" anywhere on the line marks the test as enabled.
                        ret = InStr(Varss, "LED LIGHT")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.LEDLIGHT = True
                        End If
                        ret = InStr(Varss, "UNLOCK")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.UNLOCK = True
                            ' The password is taken only when characters 82 to 89 are longer than
                            ' 5 after trimming; otherwise TV keeps its cleared value.
                            If Len(Trim(Mid(Varss, 82, 8))) > 5 Then TV.UNLOCK_PASS = Trim(Mid(Varss, 82, 8))
                            If DataGridView7 IsNot Nothing Then
                                ' Characters 34 to 41 are read as hexadecimal by putting &H in
                                ' front; for example, 1A2B gives 6699. This is done only when a
                                ' second grid was passed in.
                                TV.UnsealKeyData = Val("&H" & Trim(Mid(Varss, 34, 8)))
                            End If
                        End If
                        ' Both the keyword and a star are needed. The maximum comes from
                        ' characters 42 to 45 and the minimum from 62 to 65.
                        If InStr(Varss, "DATA/CLOCK VOLTAGE") <> 0 And InStr(Varss, "*") <> 0 Then
                            TV.DATACLOCKVOLTAGEMax = Val(Mid(Varss, 42, 4))
                            TV.DATACLOCKVOLTAGEMin = Val(Mid(Varss, 62, 4))
                            TV.DATACLOCKVOLTAGE = True
                        End If
                        ' This is a substring test, so any line containing SEAL inside a longer
                        ' word also reaches this check.
                        ret = InStr(Varss, "SEAL")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.SEAL = True
                        End If
                        ' A line with OVER CHARGE2 also contains OVER CHARGE, so it passes this
                        ' test too, and both field sets are filled from that line. Voltage and
                        ' current are read only when the line has a star.
                        ret = InStr(Varss, "OVER CHARGE")  ' ENABLE OVER CHARGE.
                        If ret Then ''OVER CHARGE
                            ret = InStr(Varss, "*")
                            If ret Then
                                TV.OCCP = True
                                TV.OCCP_Volt = Val(Mid(Varss, 34, 10))
                                TV.OCCP_MaxCurr = Val(Mid(Varss, 88, 6))
                            End If
                        End If
                        ' LOAD is matched anywhere on any line, so LOAD2 lines also set DisCharge.
                        If InStr(Varss, "LOAD") Then TV.DisCharge = True
                        ret = InStr(Varss, "OVER DISCHARGE")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.OCP = True
                            ' Unlike the flag, the current limits are read whether or not the line
                            ' has a star.
                            TV.OCP_MinCurr = Val(Mid(Varss, 82, 6))
                            TV.OCP_MaxCurr = Val(Mid(Varss, 88, 5))
                            ''OCP
                        End If
                        ret = InStr(Varss, "CURRENT MEASURE")
                        If ret Then
                            ' These two fields get the raw 6-character text without Val, so any
                            ' conversion depends on their declared types under Option Strict Off.
                            TV.DisChargeCurrMin = Mid(Varss, 82, 6)
                            TV.DisChargeCurrMax = Mid(Varss, 88, 6)
                        End If
                        ' Only this keyword is matched without regard to case. The number after
                        ' the first "=" replaces the default SockState of 2.
                        ret = InStr(Varss.ToUpper, "STACKSTATE")
                        If ret Then
                            TV.SockState = Val(Mid(Varss, InStr(Varss, "=") + 1).Trim)
                        End If
                        ret = InStr(Varss, "WRITE EE ERROR")
                        If ret <> 0 And InStr(Varss, "*") <> 0 Then
                            TV.WriteEE = True
                            ' Characters 42 to 81 are split on "/", so "01/02" gives two items.
                            ' The matching fail list below splits on commas.
                            TV.WriteData = Trim(Mid(Varss, 42, 40)).Split("/")
                        End If
                        ret = InStr(Varss, "WRITEFAIL")
                        If ret <> 0 And InStr(Varss, "*") <> 0 Then
                            TV.WriteFail = True
                            ' As with WRITE EE ERROR, both the keyword and a star are needed.
                            TV.FailEE = Trim(Mid(Varss, 42, 40)).Split(",")
                        End If
                        ret = InStr(Varss, "AT MEASURE")
                        If ret Then
                            TV.AtRate = Val(Mid(Varss, 42, 6))
                            ' Val gives 0 for a blank or non-numeric field, so a missing rate
                            ' falls back to 5.
                            If TV.AtRate = 0 Then TV.AtRate = 5
                        End If
                        ret = InStr(Varss, "SN WRITE")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.SNWRITE = True
                        End If
                        ret = InStr(Varss, "TEMPVAR")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.TEMPERATURETOLERANCE = True
                        End If
                        ret = InStr(Varss, "ID MEASURE")
                        If ret Then
                            TV.IDMin = Val(Mid(Varss, 82, 6))
                            TV.IDMax = Val(Mid(Varss, 88, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.ID_MEASURE = True
                        End If
                        ret = InStr(Varss, "IR MEASURE")
                        If ret Then
                            TV.IRMin = Val(Mid(Varss, 82, 6))
                            TV.IRMax = Val(Mid(Varss, 88, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.IR_MEASURE = True
                        End If
                        ret = InStr(Varss, "POWER")
                        If ret Then
                            TV.ChargeCurrMin = Val(Mid(Varss, 82, 6))
                            TV.ChargeCurrMax = Val(Mid(Varss, 88, 6))
                            ' Charge is set to True or False on every POWER line, so the last
                            ' POWER line in the file wins; POWER2 lines match here too.
                            TV.Charge = IIf(InStr(Varss, "*") <> 0, True, False)
                            TV.ChargeVoltage821 = Val(Mid(Varss, 42, 5))
                        End If
                        ret = InStr(Varss, "F/W Version")
                        If ret Then
                            ' The match is case-sensitive, so the key must be written exactly as
                            ' F/W Version; the text from column 42 is kept as a string.
                            TV.FW = Trim(Mid(Varss, 42, 20))
                        End If
                        ret = InStr(Varss, "VOLTAGE TOLERANCE")
                        If ret Then
                            TV.VOLTAGE_TOLERANCETAL = Val(Mid(Varss, 42, 6))
                            If InStr(Varss, "*") Then TV.VOLTAGE_TOLERANCE = True
                        End If
                        ret = InStr(Varss, "VOLTAGE(SEGMENT)TOLERANCE")
                        If ret Then
                            TV.VOLTAGE_SEGMENT_TOLERANCE = Val(Mid(Varss, 42, 6))
                            ' A segment line turns on VOLTAGE_TOLERANCE even without a star.
                            TV.VOLTAGE_TOLERANCE = True
                        End If
                        ret = InStr(Varss, "TEMPERATURE TOLERANCE")
                        If ret Then
                            ' The value from column 42 goes into AtRateOK, not into a temperature
                            ' field.
                            TV.AtRateOK = Val(Mid(Varss, 42, 6))
                        End If
                        ret = InStr(Varss, "Discharge Vcell")
                        If ret Then
                            TV.DischargeVcelltAL = Val(Mid(Varss, 42, 6))
                            ' If column 42 gives 0, the value is read again from column 34, so
                            ' either layout works.
                            If Val(TV.DischargeVcelltAL) = 0 Then TV.DischargeVcelltAL = Val(Mid(Varss, 34, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.DischargeVcell = True
                        End If
                        ' AT MEASURE lines come through here a second time to read the limits into
                        ' ATMin and ATMax, which are not local to this method.
                        ret = InStr(Varss, "AT MEASURE")
                        If ret Then
                            TV.AtRate = Val(Mid(Varss, 42, 6))
                            If TV.AtRate = 0 Then TV.AtRate = 5
                            ATMin = Val(Mid(Varss, 82, 5))
                            ATMax = Val(Mid(Varss, 88, 5))
                            ret = InStr(Varss, "*")
                            If ret Then TV.AT_MEASURE = True
                            ' Reversed limits are swapped so that ATMin is never above ATMax; 50
                            ' and 20 become 20 and 50. ret is the swap temporary.
                            If ATMin > ATMax Then
                                ret = ATMax
                                ATMax = ATMin
                                ATMin = ret
                            End If
                        End If
                        ret = InStr(Varss, "ID MEASURE")
                        If ret Then
                            TV.IDMin = Val(Mid(Varss, 82, 6))
                            TV.IDMax = Val(Mid(Varss, 88, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.ID_MEASURE = True
                        End If
                        ' These are the second-set fields with the 22 suffix. They are filled only
                        ' from lines with the 2 keyword, while the unsuffixed blocks above also
                        ' take those lines.
                        ret = InStr(Varss, "OVER CHARGE2")  ' ENABLE OVER CHARGE.
                        If ret Then ''OVER CHARGE
                            ret = InStr(Varss, "*")
                            If ret Then
                                TV.OCCP22 = True
                                TV.OCCP_Volt22 = Val(Mid(Varss, 34, 10))
                                TV.OCCP_MaxCurr22 = Val(Mid(Varss, 88, 6))
                            End If
                        End If
                        ' Second-set lines use the same column offsets as their first-set
                        ' versions.
                        If InStr(Varss, "LOAD2") Then TV.DisCharge2 = True
                        ret = InStr(Varss, "OVER DISCHARGE2")
                        If ret Then
                            ret = InStr(Varss, "*")
                            If ret Then TV.OCP22 = True
                            TV.OCP_MinCurr22 = Val(Mid(Varss, 82, 6))
                            TV.OCP_MaxCurr22 = Val(Mid(Varss, 88, 5))
                            ''OCP
                        End If
                        ' As in the first set, the limits are stored as raw text without Val.
                        ret = InStr(Varss, "CURRENT MEASURE2")
                        If ret Then
                            TV.DisChargeCurrMin2 = Mid(Varss, 82, 6)
                            TV.DisChargeCurrMax2 = Mid(Varss, 88, 6)
                        End If
                        ret = InStr(Varss, "ID MEASURE2")
                        If ret Then
                            TV.IDMin2 = Val(Mid(Varss, 82, 6))
                            TV.IDMax2 = Val(Mid(Varss, 88, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.ID_MEASURE2 = True
                        End If
                        ret = InStr(Varss, "IR MEASURE2")
                        If ret Then
                            TV.IRMin2 = Val(Mid(Varss, 82, 6))
                            TV.IRMax2 = Val(Mid(Varss, 88, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.IR_MEASURE2 = True
                        End If
                        ' As with POWER, Charge2 is overwritten on each matching line depending on
                        ' whether it has a star.
                        ret = InStr(Varss, "POWER2")
                        If ret Then
                            TV.ChargeCurrMin2 = Val(Mid(Varss, 82, 6))
                            TV.ChargeCurrMax2 = Val(Mid(Varss, 88, 6))
                            TV.Charge2 = IIf(InStr(Varss, "*") <> 0, True, False)
                            TV.ChargeVoltage8212 = Val(Mid(Varss, 42, 5))
                        End If
                        ret = InStr(Varss, "VOLTAGE TOLERANCE2")
                        If ret Then
                            TV.VOLTAGE_TOLERANCETAL2 = Val(Mid(Varss, 42, 6))
                            If InStr(Varss, "*") Then TV.VOLTAGE_TOLERANCE2 = True
                        End If
                        ' As with the first set, a segment line enables VOLTAGE_TOLERANCE2 with no
                        ' star needed.
                        ret = InStr(Varss, "VOLTAGE(SEGMENT)TOLERANCE2")
                        If ret Then
                            TV.VOLTAGE_SEGMENT_TOLERANCE2 = Val(Mid(Varss, 42, 6))
                            TV.VOLTAGE_TOLERANCE2 = True
                        End If
                        ' InStr is case-sensitive, so only the mixed-case Discharge Vcell2
                        ' spelling matches; column 34 is the fallback when column 42 gives 0.
                        ret = InStr(Varss, "Discharge Vcell2")
                        If ret Then
                            TV.DischargeVcelltAL2 = Val(Mid(Varss, 42, 6))
                            If Val(TV.DischargeVcelltAL2) = 0 Then TV.DischargeVcelltAL2 = Val(Mid(Varss, 34, 6))
                            ret = InStr(Varss, "*")
                            If ret Then TV.DischargeVcell2 = True
                        End If
                    Loop
                End Using
            End With
        Else
            ' Shows a Chinese warning box saying the selected comparison file does not exist, and
            ' leaves every argument untouched.
            MsgBox("您選擇的比對檔不存在!", MsgBoxStyle.Exclamation, "警告")
        End If
    End Sub

End Class
