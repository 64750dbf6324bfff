''' <summary>
''' Maps a test item to its operator-facing fault code. The short code and the full message are
''' built separately, so a code change has to be made in both methods.
''' </summary>
Public Class ErrCode
    ''' <summary>
    ''' Every value is set explicitly, so order in the list does not matter. Items 1 to 31 have
    ''' short code 8100 plus the value, for example Voltage = 10 gives "8110". Items in the 400s
    ''' have short code 8000 plus the value, for example EE = 487 gives "8487". A new member needs
    ''' an unused value. If two members share a value, Select Case matches whichever Case comes
    ''' first.
    ''' </summary>
    Public Enum TestItem
        ''' <summary>
        ''' Value 0 is not a member, so a TestItem left at its default of 0 matches no Case and gets
        ''' the fallback text in both methods.
        ''' </summary>
        ManufacturerAccess = 1
        RemainingCapacityAlarm = 2
        RemainingTimeAlarm = 3
        BatteryMode = 4
        AtRate = 5
        AtRateTimeToFull = 6
        AtRateTimeToEmpty = 7
        AtRateOK = 8
        Temperature = 9
        Voltage = 10
        Current = 11
        AverageCurrent = 12
        ''' <summary>
        ''' Values 1 to 13 run without gaps. The run goes on at 14 with RelativeStateOfCharge, after
        ''' OCCP, so the next free value in this group is not the one just above this line.
        ''' </summary>
        MaxError = 13
        ''' <summary>
        ''' Sits among the items of the first group but uses the 400-range rule: 416 gives "8416".
        ''' </summary>
        OCCP = 416
        '-------------------------------------電池類
        RelativeStateOfCharge = 14
        AbsoluteStateOfCharge = 15
        RemainingCapacity = 16
        FullChargeCapacity = 17
        RunTimeToEmpty = 18
        AverageTimeToEmpty = 19
        AverageTimeToFull = 20
        ChargingCurrent = 21
        ChargingVoltage = 22
        BatteryStatus = 23
        CycleCount = 24
        ManufacturerData = 25
        PackStatus = 26
        ManufactureName = 27
        DeviceName = 28
        DeviceChemistry = 29
        DeviceCapacity = 30
        ''' <summary>
        ''' 31 is the highest value in the 8100 group. A new item with value 32 would get code 8132
        ''' under the rule, but until a Case is added in both methods it gets each method's
        ''' fallback.
        ''' </summary>
        DeviceVoltage = 31
        ''' <summary>
        ''' Values from here on are neither sorted nor contiguous: 401 to 487 with gaps, plus OCCP =
        ''' 416 above. Check all of them before picking a value for a new 400s item.
        ''' </summary>
        EE = 487
        OCP1 = 439
        OCP2 = 417

        DataClock = 423

        ''' <summary>
        ''' 401 and 402 give codes 8401 and 8402. Both full messages carry the same four steps.
        ''' </summary>
        DISCHARGECURRENTMEASURE = 401
        CHARGECURRENTMEASURE = 402
        ATMEASURE = 412
        IDMEASURE = 411

        IRMEASURE = 414
        VOLTAGETOLERANCE = 404
        Vcell = 410

        ''' <summary>
        ''' These four take consecutive values 429 to 432, so their codes are 8429 to 8432. The ID
        ''' pair comes before the AT pair.
        ''' </summary>
        ID10 = 429
        ID65535 = 430
        AT10 = 431
        AT65535 = 432

        ''' <summary>
        ''' CH100 = 436 is listed before DISCH100 = 435. Their codes are 8436 and 8435, so the list
        ''' order here does not follow the codes.
        ''' </summary>
        CH100 = 436
        DISCH100 = 435
        CHRC = 408


    End Enum

    ''' <summary>
    ''' Returns a multi-line message for the operator, with lines split by vbCrLf: the fault code,
    ''' the failed item, the "解決對策:" heading, then one indented line of numbered steps. Any value
    ''' with no Case, including an integer cast to TestItem that the enum does not define, leaves
    ''' the Select and gets the 8888 text.
    ''' </summary>
    Public Function GetClearErrCodeMode(TestItem As TestItem) As String
        ' No fields are read, so any ErrCode instance returns the same text for the same item.
        ' Each Case returns at once, and control reaches the line after End Select only when no
        ' Case matches. All 50 members currently have a Case here.
        Select Case TestItem
            Case TestItem.ManufacturerAccess
                ' Only this message has a blank line after the code line.
                Return "不良代碼:8101;" + vbCrLf + vbCrLf + "不良原因: Manufacturer Access測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.RemainingCapacityAlarm
                ' The step line is one string literal per Case. Text that several items share is
                ' repeated in each Case, so a wording change to a shared step must be made in
                ' every Case that carries it.
                Return "不良代碼:8102;" + vbCrLf + "不良原因: RemainingCapacityAlarm測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.RemainingTimeAlarm
                Return "不良代碼:8103;" + vbCrLf + "不良原因: RemainingTimeAlarm測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.BatteryMode
                Return "不良代碼:8104;" + vbCrLf + "不良原因: BatteryMode測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-確認無毫瓦時/瓦時轉換"
            Case TestItem.AtRate
                Return "不良代碼:8105;" + vbCrLf + "不良原因: AtRate測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.AtRateTimeToFull
                Return "不良代碼:8106;" + vbCrLf + "不良原因: AtRateTimeToFull測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.AtRateTimeToEmpty
                Return "不良代碼:8107;" + vbCrLf + "不良原因: AtRateTimeToEmpty測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.AtRateOK
                Return "不良代碼:8108;" + vbCrLf + "不良原因: AtRateOK測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.Temperature
                ' Temperature and AT10 carry the same three steps, and ATMEASURE has them plus a
                ' fourth. An edit to one copy does not reach the others.
                Return "不良代碼:8109;" + vbCrLf + "不良原因: Temperature測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-查看溫度計溫度和比對溫度差異范圍,2-確認電池AT未短路或空焊,3-確認Sample電池的溫度是否正常"
            Case TestItem.Voltage
                ' Spacing inside the reason text varies between Cases, with one space after
                ' Voltage and two after OCCP. Code that reads these messages should split fields
                ' at the colon and semicolon rather than match fixed text.
                Return "不良代碼:8110;" + vbCrLf + "不良原因: Voltage 測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-請確認電池電壓在測規范圍內,3-確認過站記錄和上機訊息"
            Case TestItem.Current
                Return "不良代碼:8111;" + vbCrLf + "不良原因: Current測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認設備無漏電流和排出電池本身不良,3-校正后重新測試"
            Case TestItem.AverageCurrent
                Return "不良代碼:8112;" + vbCrLf + "不良原因: Average Current測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.MaxError
                ' MaxError, RelativeStateOfCharge, RemainingCapacity, FullChargeCapacity and
                ' CycleCount share this three-step line, which ends with the Learning check.
                Return "不良代碼:8113;" + vbCrLf + "不良原因: Max Error測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-排出本身不良并查詢過站記錄和上機記錄,3-確認Learning成功"

            Case TestItem.RelativeStateOfCharge
                Return "不良代碼:8114;" + vbCrLf + "不良原因: Relative State Of Charge測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-排出本身不良并查詢過站記錄和上機記錄,3-確認Learning成功"
            Case TestItem.AbsoluteStateOfCharge
                Return "不良代碼:8115;" + vbCrLf + "不良原因: Absolute State Of Charge測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.RemainingCapacity
                Return "不良代碼:8116;" + vbCrLf + "不良原因: Remaining Capacity測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-排出本身不良并查詢過站記錄和上機記錄,3-確認Learning成功"
            Case TestItem.FullChargeCapacity
                Return "不良代碼:8117;" + vbCrLf + "不良原因: Full Charge Capacity測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-排出本身不良并查詢過站記錄和上機記錄,3-確認Learning成功"
            Case TestItem.RunTimeToEmpty
                Return "不良代碼:8118;" + vbCrLf + "不良原因: Run Time To Empty測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.AverageTimeToEmpty
                Return "不良代碼:8119;" + vbCrLf + "不良原因: Average Time To Empty測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.AverageTimeToFull
                Return "不良代碼:8120;" + vbCrLf + "不良原因: Average Time To Full測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.ChargingCurrent
                Return "不良代碼:8121;" + vbCrLf + "不良原因: Charging Current測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-確認此電池是否含有CH MOS 如果有請確認有開Mos動作"
            Case TestItem.ChargingVoltage
                Return "不良代碼:8122;" + vbCrLf + "不良原因: Charging Voltage測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-確認此電池是否含有CH MOS 如果有請確認有開Mos動作"
            Case TestItem.BatteryStatus
                Return "不良代碼:8123;" + vbCrLf + "不良原因: Battery Status測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-檢查Pack狀態是否正常(EX:PF,SEAL,VDQ...),4-使用排除法查詢錯誤原因"
            Case TestItem.CycleCount
                Return "不良代碼:8124;" + vbCrLf + "不良原因: Cycle Count測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-排出本身不良并查詢過站記錄和上機記錄,3-確認Learning成功"
            Case TestItem.ManufacturerData
                Return "不良代碼:8125;" + vbCrLf + "不良原因: Manufacturer Data測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-確認電腦未中時間病毒,4-使用排除法查詢錯誤原因"
            Case TestItem.PackStatus
                Return "不良代碼:8126;" + vbCrLf + "不良原因: Pack Status測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.ManufactureName
                Return "不良代碼:8127;" + vbCrLf + "不良原因: Manufacture Name測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,確認此項目是否有作內外碼合并或記號動作"
            Case TestItem.DeviceName
                Return "不良代碼:8128;" + vbCrLf + "不良原因: Device Name測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-請確認是否選錯比對檔或料號"
            Case TestItem.DeviceChemistry
                Return "不良代碼:8129;" + vbCrLf + "不良原因: Device Chemistry測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.DeviceCapacity
                Return "不良代碼:8130;" + vbCrLf + "不良原因: Device Capacity測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.DeviceVoltage
                Return "不良代碼:8131;" + vbCrLf + "不良原因: Device Voltage測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            ' The 400-range Cases are not in numeric order, and AT10 comes before ID10. Each value
            ' is unique, so the order of Cases does not change which text is returned.
            Case TestItem.AT10
                Return "不良代碼:8431;" + vbCrLf + "不良原因: AT<10測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-查看溫度計溫度和比對溫度差異范圍,2-確認電池AT未短路或空焊,3-確認Sample電池的溫度是否正常"
            ' ID10 and IDMEASURE both show the reason text "ID". Only the code line, 8429 against
            ' 8411, tells them apart in the message.
            Case TestItem.ID10
                Return "不良代碼:8429;" + vbCrLf + "不良原因: ID測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            ' AT65535 and ATMEASURE both show the reason text "AT". Only the code line, 8432
            ' against 8412, tells them apart. AT10 uses the label "AT<10" instead.
            Case TestItem.AT65535
                Return "不良代碼:8432;" + vbCrLf + "不良原因: AT測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"
            Case TestItem.ID65535
                Return "不良代碼:8430;" + vbCrLf + "不良原因: ID>=65535測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.EE
                Return "不良代碼:8487;" + vbCrLf + "不良原因: EE測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-查詢錯誤欄位是否為變動值,4-使用排除法查詢錯誤原因"

            Case TestItem.DISCHARGECURRENTMEASURE
                ' DISCHARGECURRENTMEASURE and CHARGECURRENTMEASURE differ only in the code and the
                ' item name. The four steps are identical.
                Return "不良代碼:8401;" + vbCrLf + "不良原因: Discharge Current Measure測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認821精度,3-確認校正SAMPLE精度,4-校正維修好重新測試"

            Case TestItem.CHARGECURRENTMEASURE
                Return "不良代碼:8402;" + vbCrLf + "不良原因: Charge Current Measure測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認821精度,3-確認校正SAMPLE精度,4-校正維修好重新測試"

            Case TestItem.ATMEASURE
                ' ATMEASURE, IDMEASURE and IRMEASURE each end with the same fourth step about
                ' untested content, added after their three base steps.
                Return "不良代碼:8412;" + vbCrLf + "不良原因: AT測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-查看溫度計溫度和比對溫度差異范圍,2-確認電池AT未短路或空焊,3-確認Sample電池的溫度是否正常,4-確認此項目未測試內容"

            Case TestItem.IDMEASURE
                Return "不良代碼:8411;" + vbCrLf + "不良原因: ID測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-確認此項目未測試內容"

            Case TestItem.IRMEASURE
                Return "不良代碼:8414;" + vbCrLf + "不良原因: IR測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-確認此項目未測試內容"

            Case TestItem.VOLTAGETOLERANCE
                Return "不良代碼:8404;" + vbCrLf + "不良原因: Voltage Tolerance測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-校正維修好重新測試"

            Case TestItem.Vcell
                Return "不良代碼:8410;" + vbCrLf + "不良原因: Vcell測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因,4-校正維修好重新測試"

            Case TestItem.CHRC
                Return "不良代碼:8408;" + vbCrLf + "不良原因: 充电时RC未上升測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.CH100
                Return "不良代碼:8436;" + vbCrLf + "不良原因: 充电电流<100 測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.DISCH100
                Return "不良代碼:8435;" + vbCrLf + "不良原因: 放电电流<100 測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.DataClock
                Return "不良代碼:8423;" + vbCrLf + "不良原因: DataClock 測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.OCCP
                ' The OCCP member sits in the first group of the enum, but its Case comes near the
                ' end here. Matching is by value, so the position has no effect on the result.
                Return "不良代碼:8416;" + vbCrLf + "不良原因: OCCP  測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.OCP1
                Return "不良代碼:8439;" + vbCrLf + "不良原因: OCP一段保护失效  測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

            Case TestItem.OCP2
                ' OCP1 = 439 and OCP2 = 417 give codes 8439 and 8417. The numbering does not
                ' follow the stage order of the names.
                Return "不良代碼:8417;" + vbCrLf + "不良原因: OCP二段保护失效  測試項目的參數不良;" + vbCrLf + "解決對策:" + vbCrLf + "       1-檢查比對檔參數是否正確,2-確認FW的正確性,3-使用排除法查詢錯誤原因"

        End Select

        ' Fallback for any item with no Case above. It carries the fixed code 8888, not a code
        ' derived from the item.
        Return "不良代碼:8888;" + vbCrLf + "不良原因:unknow;" + vbCrLf + "解決對策:" + vbCrLf + "       unknow"

    End Function

    ''' <summary>
    ''' Returns only the short code with a trailing comma, for example Temperature = 9 gives
    ''' "8109,". Each result, including the unknown text, ends in a comma, so appending several
    ''' results gives a comma-separated list that ends with a comma.
    ''' </summary>
    Public Function GetTestErrCode(TestItem As TestItem) As String

        ' The Cases are listed in an order unrelated to the values. For example, DataClock = 423
        ' sits between Voltage and Current. Every one of the 50 members has a Case, and since each
        ' value is unique, the order does not affect the result.
        Select Case TestItem

            Case TestItem.AT10
                ' AT10 = 431 falls under the 400-range rule: 8000 + 431 = 8431. The same digits
                ' appear on the code line of its full message.
                Return "8431,"

            Case TestItem.AT65535
                Return "8432,"

            Case TestItem.ID10
                Return "8429,"

            Case TestItem.ID65535
                Return "8430,"

            Case TestItem.ManufacturerAccess
                Return "8101,"
            Case TestItem.RemainingCapacityAlarm
                Return "8102,"
            Case TestItem.RemainingTimeAlarm
                Return "8103,"
            Case TestItem.BatteryMode
                Return "8104,"
            Case TestItem.AtRate
                Return "8105,"
            Case TestItem.AtRateTimeToFull
                Return "8106,"
            Case TestItem.AtRateTimeToEmpty
                Return "8107,"
            Case TestItem.AtRateOK
                Return "8108,"
            Case TestItem.Temperature
                Return "8109,"
            Case TestItem.Voltage
                Return "8110,"
            ' DataClock sits among the 81xx Cases, but its value 423 follows the 400-range rule
            ' and gives 8423, not an 81xx code.
            Case TestItem.DataClock
                Return "8423,"
            Case TestItem.Current
                Return "8111,"
            Case TestItem.AverageCurrent
                Return "8112,"
            Case TestItem.MaxError
                ' MaxError = 13 gives 8100 + 13 = 8113. It is the last item of the first run
                ' before RelativeStateOfCharge = 14.
                Return "8113,"


            Case TestItem.RelativeStateOfCharge
                Return "8114,"
            Case TestItem.AbsoluteStateOfCharge
                Return "8115,"
            Case TestItem.RemainingCapacity
                Return "8116,"
            Case TestItem.FullChargeCapacity
                Return "8117,"
            Case TestItem.RunTimeToEmpty
                Return "8118,"
            Case TestItem.AverageTimeToEmpty
                Return "8119,"
            Case TestItem.AverageTimeToFull
                Return "8120,"
            Case TestItem.ChargingCurrent
                Return "8121,"
            Case TestItem.ChargingVoltage
                Return "8122,"
            Case TestItem.BatteryStatus
                Return "8123,"
            Case TestItem.CycleCount
                Return "8124,"
            Case TestItem.ManufacturerData
                Return "8125,"



            ' CH100 = 436 and DISCH100 = 435 give 8436 and 8435. CHRC = 408 gives 8408.
            Case TestItem.CH100
                Return "8436,"

            Case TestItem.DISCH100
                Return "8435,"

            Case TestItem.CHRC
                Return "8408,"

            Case TestItem.PackStatus
                Return "8126,"
            Case TestItem.ManufactureName
                Return "8127,"
            Case TestItem.DeviceName
                Return "8128,"
            Case TestItem.DeviceChemistry
                Return "8129,"
            Case TestItem.DeviceCapacity
                Return "8130,"
            Case TestItem.DeviceVoltage
                Return "8131,"
            Case TestItem.EE
                ' EE = 487 is the highest defined value, and 8000 + 487 gives 8487.
                Return "8487,"

            Case TestItem.DISCHARGECURRENTMEASURE
                Return "8401,"

            Case TestItem.CHARGECURRENTMEASURE
                Return "8402,"

            Case TestItem.ATMEASURE
                Return "8412,"

            Case TestItem.IDMEASURE
                Return "8411,"

            Case TestItem.IRMEASURE
                Return "8414,"

            Case TestItem.VOLTAGETOLERANCE
                Return "8404,"

            Case TestItem.Vcell
                Return "8410,"

            ' OCCP = 416 is declared among the first-group items, but it takes the 400-range rule:
            ' 8000 + 416 = 8416.
            Case TestItem.OCCP
                Return "8416,"

            Case TestItem.OCP1
                Return "8439,"

            Case TestItem.OCP2
                Return "8417,"


            ' Unlike the full message, the fallback has no numeric code. It starts with a space
            ' and ends with a comma like the other results, so text that expects a four-digit code
            ' will not find one here.
            Case Else
                ' Value 0, the default of an unassigned TestItem, lands here. So does any
                ' undefined integer cast to TestItem, such as 999.
                Return " Unknow error,"

        End Select

    End Function

End Class
