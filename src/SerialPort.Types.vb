' Part of the SerialPort class: per-instance state, routines for fixture EEPROM writes, grid
' polling and .mic file compression, plus the enums and structures that go with them. Commands are
' dash-separated hex strings built from the templates in Command with String.Format and sent
' through Me.Write. CompressFile and DecompressFile are inverses. CompressFile gzips a whole file
' into a sibling file with ".mic" appended, and DecompressFile strips the last four characters of
' the name to recover it. Both ask before overwriting an existing target. The constructors choose
' how the board is located before any other call is made.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Partial Public Class SerialPort
    Dim _MaxTime As UShort = 3000
    Dim _Flag As Boolean = False
    Dim _ReadDataLen As Integer = 0
    ''' <summary>
    ''' Starts as an empty list for each instance, so callers can add to it without checking for
    ''' Nothing first.
    ''' </summary>
    Dim _ReadEEData As New List(Of String)
    ''' <summary>
    ''' The 100 passed here is the StringBuilder's initial capacity, not a length limit.
    ''' </summary>
    Dim sbErrCode As New System.Text.StringBuilder("", 100)
    Public ErrCodeString As New ErrCode()

    ''' <summary>
    ''' Calls Write64BEE for 116, 123 and 125 in that order, one call after another.
    ''' </summary>
    Public Sub WriteBackBlockDataACPresentsignalSleepTimeMiscConfig(ByVal EE() As String)
        Me.Write64BEE(116)
        Me.Write64BEE(123)
        Me.Write64BEE(125)
    End Sub

    ''' <summary>
    ''' Makes one full pass over rows 0 through 35 and then returns. The grid must have at least 36
    ''' rows, or Item throws when s passes the last row. Rows checked in column 3 get a fresh
    ''' SubReadPack result in column 1, which is then selected. Unchecked rows have column 1
    ''' cleared.
    ''' </summary>
    Public Sub ReadLineMsg(ByRef DataGridView4 As DataGridView, Optional ByVal Stack As UInt16 = 0)
        Dim s As UShort = 0
        While True
            If (DataGridView4.Item(3, s).Value = True) Then
                DataGridView4.Item(1, s).Value = SubReadPack(DataGridView4, s, Stack)
                DataGridView4.Item(1, s).Selected = True
            Else
                DataGridView4.Item(1, s).Value = Nothing
            End If

            ' Deselects column 1 in every other row, so at most the current row is highlighted.
            ' This scans the whole grid once per row, which is 36 × RowCount iterations per call.
            For i1 As Integer = 0 To DataGridView4.RowCount - 1 Step 1
                If (i1 <> s) Then
                    DataGridView4.Item(1, i1).Selected = False
                End If
            Next

            ' 35 is the last row index visited. Resetting s to 0 before exiting is what limits
            ' each call to a single sweep.
            If s <> 35 Then
                s = s + 1
            Else
                s = 0
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' 壓縮為.mic文件
    ''' </summary>
    ''' <param name="sourceFile">原文件名路徑</param>
    ''' <param name="destinationFile">目標文件名路徑</param>
    ''' <remarks></remarks>
    Public Sub CompressFile(ByVal sourceFile As String, Optional ByVal destinationFile As String = Nothing)
        ' A missing source throws a FileNotFoundException with no message. DecompressFile handles
        ' the same case with a message box and a return instead.
        If Not System.IO.File.Exists(sourceFile) Then
            Throw New System.IO.FileNotFoundException()
        End If

        If destinationFile Is Nothing Then
            destinationFile = sourceFile & ".mic"    ''若未指定目標文件，則使用源文件的名稱，並加上.mic作為後綴
        End If

        If System.IO.File.Exists(destinationFile) Then
            ' Answering No leaves the existing file untouched and writes nothing.
            If MsgBox("檔案已經存在,是否替代原文件", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                File.Delete(destinationFile)
            Else
                MsgBox("檔案未能壓縮至目標文件")
                Return
            End If
        End If

        Dim myGZ As GZipStream = Nothing
        Dim outFile As System.IO.FileStream = Nothing
        Dim inFile As System.IO.FileStream = Nothing
        Try
            '讀入文件的內容到內存中准備寫入压缩流
            inFile = New System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            ' Sizes the buffer to the whole file, because the array's upper bound is Length - 1.
            ' An empty file gives a zero-length array, and the result is a valid gzip stream with
            ' no content.
            Dim buffer(CInt(inFile.Length - 1)) As Byte
            ' A single Read is trusted to fill the buffer. If it returns fewer bytes, the check
            ' below raises ApplicationException, which the Catch shows in a message box.
            Dim count As Integer = inFile.Read(buffer, 0, buffer.Length)

            If count <> buffer.Length Then
                Throw New System.ApplicationException()
            End If

            ' OpenOrCreate does not truncate. Any existing target was already deleted above, so
            ' the file here starts empty.
            outFile = New System.IO.FileStream(destinationFile, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
            ' leaveOpen is True, so closing myGZ does not close outFile. That is why both are
            ' closed separately in Finally, and myGZ must close first. If outFile closed first,
            ' the gzip trailer would have no open stream to go to.
            myGZ = New System.IO.Compression.GZipStream(outFile, System.IO.Compression.CompressionMode.Compress, True)
            myGZ.Write(buffer, 0, buffer.Length)
        Catch ex As System.ApplicationException
            MsgBox(ex.Message)
        Finally
            '这里关闭压缩流会自动刷新输出流，即无论下一句的运行结果如何，输出流都会自动刷新
            If inFile IsNot Nothing Then
                inFile.Close()
            End If
            If myGZ IsNot Nothing Then
                myGZ.Close()
            End If
            If outFile IsNot Nothing Then
                outFile.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 解壓縮.mic文件
    ''' </summary>
    ''' <param name="sourceFile">原壓縮文件名路徑</param>
    ''' <param name="destinationFile">目標文件名路徑</param>
    ''' <remarks></remarks>
    Public Sub DecompressFile(ByVal sourceFile As String, Optional ByVal destinationFile As String = Nothing)
        If Not File.Exists(sourceFile) Then
            MsgBox("未找到指定的壓縮檔案")
            Return
        End If

        If destinationFile Is Nothing Then
            ' The default target drops the last four characters of the name, whatever they are,
            ' and keeps the same folder. For example, "log.txt.mic" becomes "log.txt". A name
            ' shorter than four characters makes Substring throw.
            destinationFile = My.Computer.FileSystem.GetName(sourceFile).Substring(0, My.Computer.FileSystem.GetName(sourceFile).Length - 4)
            destinationFile = My.Computer.FileSystem.GetParentPath(sourceFile) & "\" & destinationFile
        End If

        If File.Exists(destinationFile) Then
            If MsgBox("目標文件已經存在,是否替代原文件？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                File.Delete(destinationFile)
            Else
                MsgBox("檔案未能解壓縮至目標文件")
                Return
            End If
        End If

        Dim myGZ As GZipStream = Nothing
        Dim outFile As FileStream = Nothing
        Dim inFile As FileStream = Nothing
        Try
            inFile = New FileStream(sourceFile, FileMode.Open)
            myGZ = New GZipStream(inFile, CompressionMode.Decompress, True)

            ' Decompresses in 100-byte chunks into a MemoryStream, because the output length is
            ' not known in advance.
            Dim buffer(99) As Byte
            Dim data As New MemoryStream()

            Dim b As Integer
            Dim c As Integer = 0 ''totalLen
            While True
                ' Read returns 0 only at the end of the compressed data. Each nonzero result is
                ' appended, and c keeps a running total of the bytes written.
                b = myGZ.Read(buffer, 0, buffer.Length)
                If b = 0 Then
                    Exit While
                Else
                    data.Write(buffer, 0, b)
                    c = c + b
                End If
            End While
            ' FileMode.Create truncates, so nothing from an earlier file survives in the output.
            outFile = New FileStream(destinationFile, FileMode.Create)
            ' GetBuffer returns the MemoryStream's internal array, which can be longer than the
            ' data written. Writing exactly c bytes keeps the unused tail out of the file.
            outFile.Write(data.GetBuffer(), 0, c)
            outFile.Flush()
        Catch ae As ApplicationException
            MsgBox(ae.Message)
        Finally
            '這裡關閉压縮流會自動刷新輸出流,所以無論下一句的運行結果為何,輸出流都會自動刷新
            If inFile IsNot Nothing Then
                inFile.Close()
            End If
            If myGZ IsNot Nothing Then
                myGZ.Close()
            End If
            If outFile IsNot Nothing Then
                outFile.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Splits SetV and SetC into a low byte and a high byte and writes each with Write821EEC50,
    ''' pausing 50 ms between writes. For example, SetV "4200" gives low 4200 Mod 256 = 104 (hex 68)
    ''' and high 4200 \ 256 = 16 (hex 10). On Error Resume Next skips any statement that fails, such
    ''' as a high byte above 255 overflowing Byte. The variable then keeps its previous value and
    ''' the remaining writes still run.
    ''' </summary>
    Public Sub SetP821EE(ByVal blnOCP As Boolean, ByVal SetV As String, ByVal SetC As String)
        On Error Resume Next
        Dim tol, ten As Byte
        If blnOCP = True Then
            ' Clearing both bytes first means a failed first assignment sends 00, not a value left
            ' over from somewhere else.
            ten = 0
            tol = 0
            tol = Val(SetV) Mod 256
            ten = Val(SetV) \ 256
            ' On the OCP path the voltage goes to B2 (low) and B3 (high), and the current to B4
            ' (low) and B5 (high).
            Me.Write(String.Format(Command.Write821EEC50, "B2", tol.ToString("X2")), 5)
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "B3", ten.ToString("X2")), 5)
            tol = Val(SetC) Mod 256
            ten = Val(SetC) \ 256
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "B4", tol.ToString("X2")), 5)
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "B5", ten.ToString("X2")), 5)
        Else
            Dim tol1, ten1 As Byte
            tol1 = 0
            ten1 = 0
            tol1 = Val(SetV) Mod 256
            ten1 = Val(SetV) \ 256
            ' On the non-OCP path the voltage goes to BC (low) and BD (high), and the current to
            ' BA (low) and BB (high). This is the opposite of the OCP path, where the voltage
            ' takes the lower addresses.
            Me.Write(String.Format(Command.Write821EEC50, "BC", tol1.ToString("X2")), 5)
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "BD", ten1.ToString("X2")), 5)
            tol1 = Val(SetC) Mod 256
            ten1 = Val(SetC) \ 256
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "BA", tol1.ToString("X2")), 5)
            Threading.Thread.Sleep(50)
            Me.Write(String.Format(Command.Write821EEC50, "BB", ten1.ToString("X2")), 5)
        End If
    End Sub

    ''' <summary>
    ''' The parameterless form calls GetFreeBoard. The String form calls GetBoardbyName with the
    ''' given name. The Integer form only assigns a new System.IO.Ports.SerialPort to _SerialPort.
    ''' </summary>
    Public Sub New()
        Me.GetFreeBoard()
    End Sub

    Public Sub New(ByVal T As Integer)
        _SerialPort = New System.IO.Ports.SerialPort

    End Sub

    Public Sub New(ByVal Name As String)
        Me.GetBoardbyName(Name)
    End Sub

    Public Enum Buffer As UShort
        Busy = 0
        Ined = 1
        TimeOut = 2
        [Error] = 3
    End Enum

    ''' <summary>
    ''' Command templates are dash-separated hex bytes with String.Format placeholders. For example,
    ''' String.Format(Command.Write821EEC50, "B2", "68") yields "CC-50-B2-68-0-0". The members are
    ''' constants, so they are read through the type name without an instance.
    ''' </summary>
    Public Structure Command
        Public Const MeasePackAT As String = "CC-60-10-00-00"
        Public Const Write821EEC50 As String = "CC-50-{0}-{1}-0-0"
        Public Const SealBQ57 As String = "AA-60-57-2B-06-00"
        Public Const SealBQ00 As String = "AA-60-00-2B-06-00"
        Public Const Read821FW As String = "CC-60-0-0-0-0"
        Public Const Set821ChargeVoltage As String = "CC-60-0C-{0}-{1}-0"
        Public Const Set821ChargeCurrent As String = "CC-60-0D-{0}-{1}-0"
        Public Const Set821DisChargeVoltage As String = "CC-60-0E-{0}-{1}-0"
        Public Const Set821DisChargeCurrent As String = "CC-60-0F-{0}-{1}-0"
        Public Const Read821IDValue As String = "CC-60-13-0-0-0"
        Public Const Read821ATValue As String = "CC-60-10-0-0-0"
        Public Const Read821VoltageValue As String = "CC-60-15-0-0-0"
        ''' <summary>
        ''' ReadSMBusWord and ReadSMBusBlock take one placeholder, WritedSMBusWord takes three, and
        ''' WriteEE00To255 takes two. Supplying fewer arguments than placeholders makes
        ''' String.Format throw.
        ''' </summary>
        Public Const ReadSMBusWord As String = "AA-20-{0}-0-0-0"
        Public Const ReadSMBusBlock As String = "AA-30-{0}-0-0-0"
        Public Const WritedSMBusWord As String = "AA-60-{0}-{1}-{2}-0"
        Public Const WriteEE00To255 As String = "AA-60-50-{0}-{1}-0"
        ''' <summary>
        ''' The charge and discharge commands use 00 in the fourth byte for On and 01 for Off. The
        ''' BI pair below is reversed, with On = 01 and Off = 00.
        ''' </summary>
        Public Const Set821ChargeMosOn As String = "CC-60-18-00-00-00"
        Public Const Set821ChargeMosOFF As String = "CC-60-18-01-00-00"
        Public Const Set821DisChargeMosOn As String = "CC-60-17-00-00-00"
        Public Const Set821DisChargeMosOFF As String = "CC-60-17-01-00-00"
        Public Const Set821BIMosOn As String = "CC-60-19-01-00-00"
        Public Const Set821BIMosOFF As String = "CC-60-19-00-00-00"
        Public Const Read821Value As String = "CC-80-{0}-0-00-00"
        Public Const OCCP8051 As String = "CC-60-1A-{0}-0-0"
        Public Const OCP8051 As String = "CC-60-16-{0}-0-0"
        Public Const Read821DataVoltage As String = "CC-60-1B-01-00-00"
        Public Const Read821ClockVoltage As String = "CC-60-1C-01-00-00"
        Public T As Integer
    End Structure

    ''' <summary>
    ''' The values do not follow declaration order and 2 is unused, so compare by name and not by
    ''' ordering.
    ''' </summary>
    Public Enum Connection As UShort
        NotRespone = 5
        ResponeError = 4
        SendFail = 3
        Connection = 0
        NoConnection = 1
    End Enum

    ''' <summary>
    ''' [End] is bracketed because End is a Visual Basic keyword.
    ''' </summary>
    Public Enum FixtureEnum As UShort
        Free = 0
        Alarn = 1
        [End] = 9
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a zero-initialised variable of this type matches no named member.
    ''' </summary>
    Public Enum Function821CurrentVoltage As UShort
        ChargeVoltage = 1
        ChargeCurrent = 2
        DisChargeVoltage = 3
        DisChargeCurrent = 4
    End Enum

    Public Structure Message
        Public Number As Integer
        Public Where As String
        Public b As String
        Public [End] As Boolean
    End Structure

    Public Enum Mode As UShort
        Middle = 0
        Final = 1
        OQC = 6
        Sorting = 9
    End Enum

    ''' <summary>
    ''' Each relay has a separate On and Off member, numbered 1 through 6, and 0 matches no named
    ''' member.
    ''' </summary>
    Public Enum Mos As UShort
        BIMosOn = 1
        BIMosOff = 2
        ChgMosOn = 3
        ChgMosOff = 4
        DisChargeMosOn = 5
        DisChargeMosOff = 6
    End Enum

    ''' <summary>
    ''' A flat record of test switches and limits. Fields ending in 2, 21 or 22 repeat earlier
    ''' fields of the same base name as a separate set. The array fields FailEE, LowByteData and
    ''' WriteData are Nothing until assigned, as in any new structure value.
    ''' </summary>
    Public Structure TestValues
        Public ATMax As Integer
        Public ATMin As Integer
        Public IDMax As Integer
        Public IDMin As Integer
        Public IRMax As Integer
        Public IRMin As Integer
        Public WriteFail As Boolean
        Public FailEE() As String
        Public ManufacturerAccess As String
        Public RemainingCapacityAlarm As String
        Public RemainingTimeAlarm As String
        Public BatteryMode As String
        Public AtRate As String
        Public AtRateTimeToFull As String
        Public AtRateTimeToEmpty As String
        Public AtRateOK As String
        Public TemperatureMax As Integer
        Public TemperatureMin As Integer
        Public VoltageMax As Integer
        Public VoltageMin As Integer
        Public Current As Integer
        Public AverageCurrent As String
        Public MaxError As Integer
        Public RelativeStateOfChargeMax As Integer
        Public RelativeStateOfChargeMin As Integer
        Public AbsoluteStateOfCharge As String
        Public RemainingCapacity As String
        Public FullChargeCapacityMax As Integer
        Public FullChargeCapacityMin As Integer
        Public RunTimeToEmpty As String
        Public AverageTimeToEmpty As String
        Public AverageTimeToFull As String
        Public ChargingCurrent As Integer
        Public ChargingVoltage As Integer
        Public BatteryStatus As String
        Public CycleCountMax As Integer
        Public CycleCountMin As Integer
        Public ManufacturerData As String
        Public PackStatus As String
        Public ManufactureName As String
        Public DeviceName As String
        Public DeviceChemistry As String
        Public DeviceCapacity As Integer
        Public DeviceVoltage As Integer
        Public INITIALIZEDEVICE As Boolean
        Public LEDLIGHT As Boolean
        Public UNLOCK As Boolean
        Public UNLOCK_LOCK As String
        Public UNLOCK_PASS As String
        Public SEAL As Boolean
        Public UnsealKeyData As Byte
        Public SEAL_LOCK As String
        Public SEAL_KEY As String
        Public OCCP As Boolean
        Public OCCP_MaxCurr As Integer
        Public OCCP_MinCurr As Integer
        Public OCCP_Volt As Integer
        Public OCCP_Time As Integer
        Public OCP As Boolean
        Public OCP_MaxCurr As Integer
        Public OCP_MinCurr As Integer
        Public OCP_Volt As Integer
        Public OCP_Time As Integer
        Public OCCP2 As Boolean
        Public OCCP_MaxCur2r As Integer
        Public OCCP_MinCurr2 As Integer
        Public OCCP_Volt2 As Integer
        Public OCCP_Time2 As Integer
        Public OCP2 As Boolean
        Public OCP_MaxCurr2 As Integer
        Public OCP_MinCurr2 As Integer
        Public OCP_Volt2 As Integer
        Public OCP_Time2 As Integer
        Public VFCOFFSETCALIBRATION As Boolean
        Public EEPROM_W_R As Boolean
        Public OFFSETCALIBRATION As Boolean
        Public VOLTTEMPCALIBRATION As Boolean
        Public CURRVFCCALIBRATION As Boolean
        Public DATACLOCKVOLTAGE As Boolean
        Public DATACLOCKVOLTAGEMax As Integer
        Public DATACLOCKVOLTAGEMin As Integer
        Public CURRENT_MEASURE_Max As Integer
        Public CURRENT_MEASURE_Min As Integer
        Public DisCharge As Boolean
        Public Charge As Boolean
        Public AT_MEASURE As Boolean
        Public ID_MEASURE As Boolean
        Public IR_MEASURE As Boolean
        Public VOLTAGE_TOLERANCE As Boolean
        Public VOLTAGE_TOLERANCETAL As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Max As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Min As Integer
        Public TEMPERATURETOLERANCE As Boolean
        Public POWER As Boolean
        Public LOAD As Boolean
        Public WriteLowByte As Boolean
        Public LowByteData() As String
        Public FW As String
        Public ChargeVoltage821 As Integer
        Public ChargeCurrent As Integer
        Public ChargeCurr821 As Integer
        Public ChargeCurrMax As Integer
        Public ChargeCurrMin As Integer
        Public DisChargeCurrent As Integer
        Public DisChargeCurr821 As Integer
        Public WriteEE As Boolean
        Public SockState As UShort
        Public WriteData() As String
        Public DisChargeCurrMax As Integer
        Public DisChargeCurrMin As Integer
        Public DiffVCells As Integer
        Public DiffVcellDis As Integer
        Public DiffVCellCha As Integer
        Public FWVersion As String
        Public BICheck As Boolean
        Public DischargeVcell As Boolean
        Public DischargeVcelltAL As Integer
        Public WriteDate As Boolean
        Public SNWRITE As Boolean
        Public Write153For1 As Boolean
        Public AlertPinTest As Boolean
        Public ZeroCurrent As Boolean
        Public WriteDatetoDeviceName As Boolean
        Public Write181For1 As Boolean
        Public WriteSleep_Time As Boolean
        Public Write37For0 As Boolean
        Public Write37For80 As Boolean
        Public mWhBoolean As Boolean
        Public ATMax2 As Integer
        Public ATMin2 As Integer
        Public IDMax2 As Integer
        Public IDMin2 As Integer
        Public IRMax2 As Integer
        Public IRMin2 As Integer
        Public INITIALIZEDEVICE2 As Boolean
        Public UNLOCK2 As Boolean
        Public OCCP21 As Boolean
        Public OCCP_MaxCurr21 As Integer
        Public OCCP_MinCurr21 As Integer
        Public OCCP_Volt21 As Integer
        Public OCCP_Time21 As Integer
        Public OCP21 As Boolean
        Public OCP_MaxCurr21 As Integer
        Public OCP_MinCurr21 As Integer
        Public OCP_Volt21 As Integer
        Public OCP_Time21 As Integer
        Public OCCP22 As Boolean
        Public OCCP_MaxCurr22 As Integer
        Public OCCP_MinCurr22 As Integer
        Public OCCP_Volt22 As Integer
        Public OCCP_Time22 As Integer
        Public OCP22 As Boolean
        Public OCP_MaxCurr22 As Integer
        Public OCP_MinCurr22 As Integer
        Public OCP_Volt22 As Integer
        Public OCP_Time22 As Integer
        Public VFCOFFSETCALIBRATION2 As Boolean
        Public EEPROM_W_R2 As Boolean
        Public OFFSETCALIBRATION2 As Boolean
        Public VOLTTEMPCALIBRATION2 As Boolean
        Public CURRVFCCALIBRATION2 As Boolean
        Public DATACLOCKVOLTAGE2 As Boolean
        Public DATACLOCKVOLTAGEMax2 As Integer
        Public DATACLOCKVOLTAGEMin2 As Integer
        Public CURRENT_MEASURE_Max2 As Integer
        Public CURRENT_MEASURE_Min2 As Integer
        Public DisCharge2 As Boolean
        Public Charge2 As Boolean
        Public AT_MEASURE2 As Boolean
        Public ID_MEASURE2 As Boolean
        Public IR_MEASURE2 As Boolean
        Public VOLTAGE_TOLERANCE2 As Boolean
        Public VOLTAGE_TOLERANCETAL2 As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE2 As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Max2 As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Min2 As Integer
        Public TEMPERATURETOLERANCE2 As Boolean
        Public POWER2 As Boolean
        Public LOAD2 As Boolean
        Public ChargeVoltage8212 As Integer
        Public ChargeCurrent2 As Integer
        Public ChargeCurr8212 As Integer
        Public ChargeCurrMax2 As Integer
        Public ChargeCurrMin2 As Integer
        Public DisChargeCurrent2 As Integer
        Public DisChargeCurr8212 As Integer
        Public DisChargeCurrMax2 As Integer
        Public DisChargeCurrMin2 As Integer
        Public DiffVCells2 As Integer
        Public DiffVcellDis2 As Integer
        Public DiffVCellCha2 As Integer
        Public FWVersion2 As String
        Public BICheck2 As Boolean
        Public DischargeVcell2 As Boolean
        Public DischargeVcelltAL2 As Integer
        Public WriteDate2 As Boolean
        Public SNWRITE2 As Boolean
        Public Write153For12 As Boolean
        Public AlertPinTest2 As Boolean
        Public ZeroCurrent2 As Boolean
        Public WriteDatetoDeviceName2 As Boolean
        Public Write181For12 As Boolean
        Public WriteSleep_Time2 As Boolean
        Public Write37For02 As Boolean
        Public Write37For802 As Boolean
        Public mWhBoolean2 As Boolean
    End Structure

    ''' <summary>
    ''' _NoGague is 0, so it is the value of a bq variable that has never been assigned.
    ''' </summary>
    Public Enum bq As UShort
        _84 = 2084
        _857 = 20857
        _889 = 20889
        _891 = 20891
        _Z80 = 80
        _Z95 = 95
        _Z45 = 45
        _NoGague = 0
    End Enum

End Class
