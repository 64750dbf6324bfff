Imports System.IO
Imports System.IO.Compression


Public Class ClsZip

    Public Sub CompressFile(ByVal sourceFile As String, Optional ByVal destinationFile As String = Nothing)
        ' A missing source throws FileNotFoundException to the caller, while DecompressFile shows
        ' a message and returns instead.
        If Not File.Exists(sourceFile) Then Throw New FileNotFoundException()
        ' The default name appends ".mic", which is four characters, so DecompressFile's default
        ' strip of four characters restores it: "log.txt" becomes "log.txt.mic" and back.
        If destinationFile Is Nothing Then destinationFile = sourceFile & ".mic"

        ' An existing target is deleted only after the operator answers Yes; on No nothing is
        ' written and the method returns.
        If File.Exists(destinationFile) Then
            If (MsgBox("檔案已經存在,是否替代原文件", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                File.Delete(destinationFile)
            Else
                MsgBox("檔案未能壓縮至目標文件")
                Exit Sub
            End If
        End If

        Dim sourceStream As FileStream = Nothing
        Dim destinationStream As FileStream = Nothing
        Dim compressionStream As GZipStream = Nothing
        Try
            sourceStream = New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' VB sizes arrays by upper bound, hence Length - 1: a 10-byte file gives buffer(9),
            ' ten elements. An empty file gives buffer(-1), an empty array, and the output is a
            ' gzip stream with no payload. CInt throws OverflowException for files above
            ' Integer.MaxValue bytes, and that exception is not caught here.
            Dim buffer(CInt(sourceStream.Length - 1)) As Byte
            ' The whole file is expected from this one Read call; a shorter count is turned into
            ' an ApplicationException, the only exception type this method catches.
            Dim bytesRead As Integer = sourceStream.Read(buffer, 0, buffer.Length)
            If bytesRead <> buffer.Length Then Throw New ApplicationException()
            destinationStream = New FileStream(destinationFile, FileMode.OpenOrCreate, FileAccess.Write)
            ' leaveOpen is True, so closing the gzip stream does not close destinationStream; both
            ' are closed in Finally.
            compressionStream = New GZipStream(destinationStream, CompressionMode.Compress, True)
            compressionStream.Write(buffer, 0, buffer.Length)
        Catch ex As ApplicationException
            MsgBox(ex.Message)
        Finally
            If sourceStream IsNot Nothing Then sourceStream.Close()
            ' The gzip stream must close before destinationStream, because closing it writes the
            ' final compressed block and footer into the still-open file.
            If compressionStream IsNot Nothing Then compressionStream.Close()
            If destinationStream IsNot Nothing Then destinationStream.Close()
        End Try
    End Sub

    Public Sub DecompressFile(ByVal sourceFile As String, Optional ByVal destinationFile As String = Nothing)
        ' A missing source is reported to the operator and the method returns without throwing.
        If Not File.Exists(sourceFile) Then
            MsgBox("未找到指定的壓縮檔案")
            Exit Sub
        End If

        If destinationFile Is Nothing Then
            ' Drops the last four characters of the file name, matching the ".mic" suffix:
            ' "data.csv.mic" gives "data.csv". Substring throws for a name shorter than four
            ' characters.
            destinationFile = My.Computer.FileSystem.GetName(sourceFile).Substring(0, My.Computer.FileSystem.GetName(sourceFile).Length - 4)
            ' The output is placed in the same folder as the compressed file.
            destinationFile = My.Computer.FileSystem.GetParentPath(sourceFile) & "\" & destinationFile
        End If

        If File.Exists(destinationFile) Then
            If (MsgBox("目標文件已經存在,是否替代原文件？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                File.Delete(destinationFile)
            Else
                MsgBox("檔案未能解壓縮至目標文件")
                Exit Sub
            End If
        End If

        Dim sourceStream As FileStream = Nothing
        Dim destinationStream As FileStream = Nothing
        Dim decompressionStream As GZipStream = Nothing
        Try
            sourceStream = New FileStream(sourceFile, FileMode.Open)
            decompressionStream = New GZipStream(sourceStream, CompressionMode.Decompress, True)
            ' All decompressed data is held in memory before the destination is opened, so a
            ' stream that fails to decode throws before any destination file is created by this
            ' call.
            Using decompressedData As New MemoryStream()
                Dim buffer(4095) As Byte
                Dim bytesRead As Integer
                Do
                    ' Read returns 0 only at the end of the stream; up to 4096 bytes are read per
                    ' pass.
                    bytesRead = decompressionStream.Read(buffer, 0, buffer.Length)
                    If bytesRead = 0 Then
                        Exit Do
                    End If
                    decompressedData.Write(buffer, 0, bytesRead)
                Loop
                ' FileMode.Create truncates any file that appeared after the existence check
                ' above.
                destinationStream = New FileStream(destinationFile, FileMode.Create)
                ' WriteTo copies the whole MemoryStream content whatever its current Position is.
                decompressedData.WriteTo(destinationStream)
                destinationStream.Flush()
            End Using
        Catch ex As ApplicationException
            MsgBox(ex.Message)
        Finally
            If sourceStream IsNot Nothing Then sourceStream.Close()
            If decompressionStream IsNot Nothing Then decompressionStream.Close()
            If destinationStream IsNot Nothing Then destinationStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A value type, so assignment copies every field, but the String arrays FailEE, LowByteData
    ''' and WriteData stay shared between copies. In a new instance Integers are 0, Booleans False
    ''' and Strings and arrays Nothing, so an unset switch reads as off. The structure itself does
    ''' not check any Min against its Max.
    ''' </summary>
    Public Structure TestValues

        Public ATMax As Integer
        Public ATMin As Integer

        Public IDMax As Integer
        Public IDMin As Integer

        Public IRMax As Integer
        Public IRMin As Integer

        '// FAIL EE ITEM
        Public WriteFail As Boolean
        ''' <summary>
        ''' Nothing until assigned; code reading it must check before indexing.
        ''' </summary>
        Public FailEE() As String


        ' MAC CELL
        ' 0x00 ManufacturerAccess 
        ' 0x01 RemainingCapacityAlarm 
        ' 0x02 RemainingTimeAlarm         
        Public ManufacturerAccess As String
        Public RemainingCapacityAlarm As String
        Public RemainingTimeAlarm As String
        ' 0x03 BatteryMode 
        ' 0x04 AtRate    
        ' 0x05 AtRateTimeToFull       
        ' 0x06 AtRateTimeToEmpty
        ' 0x07 AtRateOK     
        Public BatteryMode As String
        Public AtRate As String
        Public AtRateTimeToFull As String
        Public AtRateTimeToEmpty As String
        Public AtRateOK As String

        ' TEMP CELL
        ' 0x08 Temperature      
        Public TemperatureMax As Integer
        Public TemperatureMin As Integer
        ' VOLTAGE CELL
        ' 0x09 Voltage    
        Public VoltageMax As Integer
        Public VoltageMin As Integer

        '// CURRENT CELL
        '// 0x0A Current...........
        Public Current As Integer
        '// 0x0B AverageCurrent...........
        Public AverageCurrent As String
        '// 0x0C MaxError
        Public MaxError As Integer
        '// 0x0D RelativeStateOfCharge
        Public RelativeStateOfChargeMax As Integer
        Public RelativeStateOfChargeMin As Integer
        '// 0x0E AbsoluteStateOfCharge
        Public AbsoluteStateOfCharge As String
        '// 0x0F RemainingCapacity
        Public RemainingCapacity As String
        '// 0x10 FullChargeCapacity
        Public FullChargeCapacityMax As Integer
        Public FullChargeCapacityMin As Integer
        '// 0x11 RunTimeToEmpty
        Public RunTimeToEmpty As String
        '// 0x12 AverageTimeToEmpty
        Public AverageTimeToEmpty As String
        '// 0x13 AverageTimeToFull
        Public AverageTimeToFull As String
        '// 0x14 ChargingCurrent
        Public ChargingCurrent As Integer
        '// 0x15 ChargingVoltage
        Public ChargingVoltage As Integer
        '// 0x16 BatteryStatus...........
        Public BatteryStatus As String


        '// CYCLE COUNT CELL
        '// 0x17 CycleCount
        Public CycleCountMax As Integer
        Public CycleCountMin As Integer


        ' MAC CELL
        ' 0x23 ManufacturerData
        Public ManufacturerData As String
        ' 0x36 PackStatus
        Public PackStatus As String
        ' 0x20 ManufactureName
        Public ManufactureName As String
        ' 0x21 DeviceName
        Public DeviceName As String
        ' 0x22 DeviceChemistry
        Public DeviceChemistry As String
        ' 0x3C DeviceCapacity
        Public DeviceCapacity As Integer
        ' 0x3D DeviceVoltage 
        Public DeviceVoltage As Integer


        ' InitalizeDevice
        Public INITIALIZEDEVICE As Boolean


        ' TI ONLY
        ' LEDLIGHT
        Public LEDLIGHT As Boolean 'Reserved for compatibility

        ' UNLOCK
        Public UNLOCK As Boolean
        Public UNLOCK_LOCK As String
        Public UNLOCK_PASS As String

        ' SEAL (NO COMMAND)
        Public SEAL As Boolean      
        Public UnsealKeyData As Byte
        Public SEAL_LOCK As String
        Public SEAL_KEY As String


        ' OCCP
        Public OCCP As Boolean
        Public OCCP_MaxCurr As Integer
        Public OCCP_MinCurr As Integer
        Public OCCP_Volt As Integer
        Public OCCP_Time As Integer

        ' OCP
        Public OCP As Boolean
        Public OCP_MaxCurr As Integer
        Public OCP_MinCurr As Integer
        Public OCP_Volt As Integer
        Public OCP_Time As Integer


        ''' <summary>
        ''' This second OCCP/OCP set belongs to the first port; its S2 counterparts are the fields
        ''' ending in 22.
        ''' </summary>
        Public OCCP2 As Boolean
        ''' <summary>
        ''' The name is spelled OCCP_MaxCur2r; code refers to it by this exact spelling.
        ''' </summary>
        Public OCCP_MaxCur2r As Integer
        Public OCCP_MinCurr2 As Integer
        Public OCCP_Volt2 As Integer
        Public OCCP_Time2 As Integer

        ' OCP
        Public OCP2 As Boolean
        Public OCP_MaxCurr2 As Integer
        Public OCP_MinCurr2 As Integer
        Public OCP_Volt2 As Integer
        Public OCP_Time2 As Integer

        ' VFCOFFSETCALIBRATION  填寫275 cell V感測的 offset calibration
        Public VFCOFFSETCALIBRATION As Boolean

        ' EEPROM_W_R    用於測試 EEPROM 的 write 與 read ( write 0xaa55 於 0x22000, 然後 read 回來後檢查是否相同 )
        Public EEPROM_W_R As Boolean

        '/////////////////////////
        ' OFFSETCALIBRATION
        ' 使用於需要取樣數值後校正
        ' OFFSETCALIBRATION 使用可程式化電源供應器給出電流
        ' VOLTTEMPCALIBRATION 使用電源供應器給出電壓
        ' CURRVFCCALIBRATION 為自我校正
        '/////////////////////////
        Public OFFSETCALIBRATION As Boolean
        Public VOLTTEMPCALIBRATION As Boolean
        Public CURRVFCCALIBRATION As Boolean

        ' DATACLOCKVOLTAGE Check the power voltage is 3.3V
        Public DATACLOCKVOLTAGE As Boolean
        Public DATACLOCKVOLTAGEMax As Integer
        Public DATACLOCKVOLTAGEMin As Integer

        ' CURRENT_MEASURE_Max ：Calculates the current of the battery
        Public CURRENT_MEASURE_Max As Integer
        Public CURRENT_MEASURE_Min As Integer


        '放電電流，強迫放電
        Public DisCharge As Boolean
        Public Charge As Boolean

        ' 21
        Public AT_MEASURE As Boolean

        ' 22
        Public ID_MEASURE As Boolean

        ' 23
        Public IR_MEASURE As Boolean

        ' 24
        Public VOLTAGE_TOLERANCE As Boolean
        ' VOLTAGE_TOLERANCETAL 用來判斷電壓差值
        ' 新增\modify\check，使用\unuse\unckeck
        Public VOLTAGE_TOLERANCETAL As Integer

        ' VOLTAGE_SEGMENT_TOLERANCE 用來判斷該電池里所有串聯電池中最大與最小電壓的容許差值
        Public VOLTAGE_SEGMENT_TOLERANCE As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Max As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Min As Integer

        ' TEMPERATURETOLERANCE 溫度上升過快或不正常的異常溫度測試
        Public TEMPERATURETOLERANCE As Boolean
        ' 25
        Public POWER As Boolean
        ' 26
        'Reserved
        Public LOAD As Boolean


        ' LOWEE Array
        Public WriteLowByte As Boolean
        ''' <summary>
        ''' Nothing until assigned, like FailEE and WriteData.
        ''' </summary>
        Public LowByteData() As String

        Public FW As String
        Public ChargeVoltage821 As Integer

        ' ChargeCurrent 內阻檢測使用
        'Reserverd for compability
        '   Add One more Charge Current condition -2169@0x14 for S1, add another pass spec and hidden
        Public ChargeCurrent As Integer

        ' ChargeCurr821 內阻檢測使用
        Public ChargeCurr821 As Integer

        Public ChargeCurrMax As Integer
        Public ChargeCurrMin As Integer

        ' DischargeCurrent 內阻檢測使用
        'Reserverd for compability
        '    Add One more Discharge Current condition -1756@0x14 for S1, add another pass spec and hidden
        Public DisChargeCurrent As Integer

        ' DisChargeCurr821 內阻檢測使用
        Public DisChargeCurr821 As Integer


        Public WriteEE As Boolean
        Public SockState As UInt16
        Public WriteData() As String
        Public DisChargeCurrMax As Integer
        Public DisChargeCurrMin As Integer

        ' DiffVCells 內阻檢測使用
        Public DiffVCells As Integer

        ' DiffVcellDis 內阻檢測使用
        Public DiffVcellDis As Integer
        Public DiffVCellCha As Integer

        Public FWVersion As String


        ' ALARM & END
        Public BICheck As Boolean
        ' ZCT undervoltage
        Public DischargeVcell As Boolean ' 顯示 Min.Cell Volt
        ' Setting:Zero current test, dischargeVcell
        ' Hidden:Min.Cell Volt
        Public DischargeVcelltAL As Integer

        ' ZCT不量測WriteDate 為NG
        Public WriteDate As Boolean '顯示 生產日期
        ' WriteDate :Setting Write Date
        ' WriteDate :Hidden Date and Date >Pass
        Public SNWRITE As Boolean
        Public Write153For1 As Boolean
        Public AlertPinTest As Boolean


        Public ZeroCurrent As Boolean

        ' 寫DeviceName&Date
        Public WriteDatetoDeviceName As Boolean

        '0x181為1表示寫入
        Public Write181For1 As Boolean
        Public WriteSleep_Time As Boolean
        Public Write37For0 As Boolean
        Public Write37For80 As Boolean

        'GWTEST 新增測試mWh
        Public mWhBoolean As Boolean

        '  Second S port
        ' S2
        Public ATMax2 As Integer
        Public ATMin2 As Integer

        Public IDMax2 As Integer
        Public IDMin2 As Integer

        Public IRMax2 As Integer
        Public IRMin2 As Integer

        Public INITIALIZEDEVICE2 As Boolean

        Public UNLOCK2 As Boolean

        ' OCCP2
        Public OCCP21 As Boolean
        Public OCCP_MaxCurr21 As Integer
        Public OCCP_MinCurr21 As Integer
        Public OCCP_Volt21 As Integer
        Public OCCP_Time21 As Integer

        ' OCP2
        Public OCP21 As Boolean
        Public OCP_MaxCurr21 As Integer
        Public OCP_MinCurr21 As Integer
        Public OCP_Volt21 As Integer
        Public OCP_Time21 As Integer

        ''' <summary>
        ''' Mirrors OCCP2 and its fields above for S2.
        ''' </summary>
        Public OCCP22 As Boolean
        Public OCCP_MaxCurr22 As Integer
        Public OCCP_MinCurr22 As Integer
        Public OCCP_Volt22 As Integer
        Public OCCP_Time22 As Integer

        ' OCP2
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

        ' S2 版本
        Public DATACLOCKVOLTAGE2 As Boolean
        Public DATACLOCKVOLTAGEMax2 As Integer
        Public DATACLOCKVOLTAGEMin2 As Integer

        ' CURRENT_MEASURE_Max ：Calculates the current of the battery
        Public CURRENT_MEASURE_Max2 As Integer
        Public CURRENT_MEASURE_Min2 As Integer

        Public DisCharge2 As Boolean
        Public Charge2 As Boolean

        ' 21
        Public AT_MEASURE2 As Boolean

        ' 22
        Public ID_MEASURE2 As Boolean

        ' 23
        Public IR_MEASURE2 As Boolean

        ' 24
        Public VOLTAGE_TOLERANCE2 As Boolean
        ' VOLTAGE_TOLERANCETAL 用來判斷電壓差值
        ' 新增\modify\check，使用\unuse\unckeck
        Public VOLTAGE_TOLERANCETAL2 As Integer

        ' VOLTAGE_SEGMENT_TOLERANCE 用來判斷該電池里所有串聯電池中最大與最小電壓的容許差值
        Public VOLTAGE_SEGMENT_TOLERANCE2 As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Max2 As Integer
        Public VOLTAGE_SEGMENT_TOLERANCE_Min2 As Integer

        ' TEMPERATURETOLERANCE 溫度上升過快或不正常的異常溫度測試
        Public TEMPERATURETOLERANCE2 As Boolean
        ' 25
        Public POWER2 As Boolean

        ' 26
        Public LOAD2 As Boolean

        ' REGUIREINFO02
        Public ChargeVoltage8212 As Integer


        ' REGUIREINFO02
        ' ChargeCurrent 內阻檢測使用
        'Reserverd for compability
        ' Add One more Charge Current condition -2169@0x14 for S1, add another pass spec and hidden
        Public ChargeCurrent2 As Integer

        ' CHARGEVOLTAGE
        ' ChargeCurr821 內阻檢測使用
        Public ChargeCurr8212 As Integer

        Public ChargeCurrMax2 As Integer
        Public ChargeCurrMin2 As Integer

        ' DischargeCurrent 內阻檢測使用
        'Reserverd for compability
        ' Add One more DisCharge Current condition -1756@0x14 for S1, add another pass spec and hidden
        Public DisChargeCurrent2 As Integer

        ' DisChargeCurr821 內阻檢測使用
        Public DisChargeCurr8212 As Integer

        Public DisChargeCurrMax2 As Integer
        Public DisChargeCurrMin2 As Integer

        ' DiffVCells 內阻檢測使用
        Public DiffVCells2 As Integer

        ' DiffVcellDis 內阻檢測使用
        Public DiffVcellDis2 As Integer
        Public DiffVCellCha2 As Integer

        Public FWVersion2 As String


        ' ALARM & END
        Public BICheck2 As Boolean

        ' ZCT undervoltage
        Public DischargeVcell2 As Boolean
        Public DischargeVcelltAL2 As Integer

        ' ZCT不量測WriteDate 為NG
        Public WriteDate2 As Boolean
        Public SNWRITE2 As Boolean
        Public Write153For12 As Boolean
        Public AlertPinTest2 As Boolean


        Public ZeroCurrent2 As Boolean

        ' 寫DeviceName&Date
        Public WriteDatetoDeviceName2 As Boolean

        '0x181為1表示寫入
        Public Write181For12 As Boolean
        Public WriteSleep_Time2 As Boolean
        Public Write37For02 As Boolean
        Public Write37For802 As Boolean

        'GWTEST 新增測試mWh
        Public mWhBoolean2 As Boolean


    End Structure

End Class
