' Low-level helpers for the SerialPort class: they parse "[…~…]" strings, wait while pumping UI
' messages, clear the port buffers, raise the Error event, and send device commands through the
' class's write methods with small fixed retry counts. Each write call returns a flag or status,
' and that result alone decides whether the call is sent again. Many methods call Thread.Sleep or
' Application.DoEvents on the calling thread, so they block the caller, and other UI events can
' run in the middle of a command sequence.
Imports System.Threading

Partial Public Class SerialPort


#Region "底層指令"
    Public ReadOnly Property StrLeft(ByVal Strss As String) As String
        Get
            Dim left As Integer
            Dim right As Integer
            ' InStr is 1-based, so left is the first character after "["; for "[12~34]", left=2,
            ' right=5, and the length 5-2-1=2 gives "12".
            left = InStr(Strss, "[") + 1
            right = InStr(Strss, "~") + 1
            ' Without "[", InStr returns 0, left is 1, and Nothing is returned.
            If left > 1 Then
                Return Mid(Strss, left, right - left - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property StrRight(ByVal StrT As String) As String
        Get
            Dim left As Integer
            Dim right As Integer
            Dim length As Integer
            left = InStr(StrT, "[") + 1
            right = InStr(StrT, "~") + 1
            length = StrT.Length
            If left > 1 Then
                ' This takes from just after "~" up to, but not including, the last character; for
                ' "[12~34]", right=5, length 7-5=2, giving "34".
                Return Mid(StrT, right, length - right)
            Else
                Return Nothing
            End If
        End Get
    End Property

#Region "設定委派事件"

    Public Delegate Sub ErrorEventHandler(ByVal e As Message)
    Public Delegate Sub DataResponeEventHandler(ByVal D As Byte())
    Public Delegate Sub DataSendEventHandler(ByVal buf As Byte())

    Public Sub Delay(ByVal sTime As Long)
        Dim now As Long
        ' Busy-waits until strictly more than sTime ticks of timeGetTime have passed, pumping
        ' messages so the UI stays responsive.
        Dim start As Long = timeGetTime()
        Do
            Application.DoEvents()
            now = timeGetTime
        Loop Until (now - start) > sTime
    End Sub

    Public Sub ClearPortBuffer()
        _SerialPort.DiscardInBuffer()
        _SerialPort.DiscardOutBuffer()
    End Sub

    Public Sub CreateError(ByVal num As Integer,
                           where As String,
                           ByVal message As String,
                           Optional ByVal close As Boolean = False)
        ' The message text goes into .b and the close flag into .End; handlers of Error run
        ' synchronously before this method returns.
        Dim e As New Message With {.Number = num,
                                   .Where = where,
                                   .b = message,
                                   .End = close}
        RaiseEvent [Error](e)
    End Sub

    Public Sub WriteDateNow(Optional ByVal WritOnes As Boolean = True)
        Dim TempInt3 As Integer
        Dim TempInt2 As Integer
        Dim TempInt1 As Integer
        ' Packs the date as (year-1980) in bits 9 and up, the month in bits 5-8 and the day in
        ' bits 0-4; for year offset 1, month 2, day 3, the value is 512+64+3=579.
        TempInt3 = (Year(Now()) - 1980) * 512
        TempInt2 = Month(Now()) * 32
        TempInt1 = Microsoft.VisualBasic.DateAndTime.Day(Now())
        TempInt3 = TempInt3 + TempInt2 + TempInt1

        ' For 579, the high byte is 2 and the low byte is 579-512=67.
        TempInt2 = CInt(Microsoft.VisualBasic.Int(TempInt3 / 256)) '&h100,左移8        
        TempInt1 = TempInt3 - TempInt2 * &H100  '最低8位        
        TempInt3 = 0
        Do
            Application.DoEvents()
            TempInt3 += 1
        Loop While Not WriteLowByte50(&H8, TempInt2, &H5) And TempInt3 < 3
        TempInt3 = 0
        Do
            Application.DoEvents()
            TempInt3 += 1
        Loop While Not WriteLowByte50(&H9, TempInt1, &H5) And TempInt3 < 3
        ' The same two bytes are also written to registers &H16 and &H17.
        If WritOnes Then
            TempInt3 = 0
            Do
                Application.DoEvents()
                TempInt3 += 1
            Loop While Not WriteLowByte50(&H16, TempInt2, &H5) And TempInt3 < 3
            TempInt3 = 0
            Do
                Application.DoEvents()
                TempInt3 += 1
            Loop While Not WriteLowByte50(&H17, TempInt1, &H5) And TempInt3 < 3
        End If
    End Sub 'WriteDateNow

#Region "以指令方式Set或Get資料"

    Public Sub SetLastTestMode(Optional ByVal Set821CurrData As Integer = 200)
        Set821Mos(Mos.DisChargeMosOff)
        Set821Mos(Mos.ChgMosOn)

        Thread.Sleep(50)
        Dim ij As UInt16
        Do
            Set821Mos(Mos.ChgMosOn)

            Thread.Sleep(50)
            Application.DoEvents()
            ij += 1
        Loop Until ij > &H3 Or Write821C60Command(Function821CurrentVoltage.ChargeVoltage, 16800)
        ij = 0
        Do
            Thread.Sleep(50)
            Application.DoEvents()
            ij += 1
        Loop Until ij > &H3 Or Write821C60Command(Function821CurrentVoltage.ChargeCurrent, Set821CurrData)
    End Sub

#End Region

#End Region

#Region "以底層指令方式控制"

    Public Sub BIOn()
        '6-8,out32
        If Write(Command.Set821BIMosOn, &H5) <> Buffer.Ined Then
            Write(Command.Set821BIMosOn, &H5)
        End If
    End Sub
    Public Sub BIOff()
        '6-8,out32
        If Write(Command.Set821BIMosOFF, &H5) <> Buffer.Ined Then
            Write(Command.Set821BIMosOFF, &H5)
        End If
    End Sub

    Public Sub LEDHight()
        'L3 480高,ff ff正常，LED L1 L2 Phy Logic 0 0熄滅        
        If WriteSMBusWord(&H57, &H81, 0, &H5) Then
            Exit Sub
        End If
        '000~111,444,111~000,
        If WriteSMBusWord(&H57, &H81, 0, &H5) Then
            Exit Sub
        End If
        WriteSMBusWord(&H57, &H81, 0, &H5)
    End Sub 'LEDHight

    Public Sub AlternateManufacturerAccess(ByVal li As Byte)
        If Not WriteSMBusWord(&H57, li, 0, &H5) Then
            WriteSMBusWord(&H57, li, 0, &H5)
        End If
        ' The command word is sent twice, 500 ms apart, and each send gets one retry on failure.
        Thread.Sleep(500)
        Application.DoEvents()
        If Not WriteSMBusWord(&H57, li, 0, &H5) Then
            WriteSMBusWord(&H57, li, 0, &H5)
        End If
    End Sub 'AlternateManufacturerAccess

#End Region
#End Region

End Class
