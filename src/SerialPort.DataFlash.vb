' Reads, writes and checks a device's EEPROM image over SMBus commands sent through the serial
' link, and runs the seal, unseal, reset and status sequences. The expected image is the EE array
' of hex byte strings. An entry that contains "*" has no fixed expected value, so the write paths
' send the byte kept in ReadEEData instead. Complied16BEE and Complied64BEE rebuild ReadEEData
' from a row-by-row read-back through Read16BEE and Read64BEE, and they log every mismatch into
' sbErrCode. Each read sets ReadDataLength for its request, clears it afterwards and ends with
' ReadSMBusWord(47, True); a failed or short reply gives "00" bytes instead of an exception.
Imports System.Threading
Imports System.Text

Partial Public Class SerialPort
#Region "BQ2084"

#Region "Write EDC"
    ''' <summary>
    ''' Sends one 16-byte row of EE to row Add, which must lie in &amp;H60..&amp;HAA; row Add covers
    ''' EE indices (Add-96)*16 to +15, so &amp;H61 covers 16..31. Returns 0 when EE is unset, 9 for
    ''' a row out of range, 1 when any of up to three writes returns Buffer.Ined, and 2 when all
    ''' three fail.
    ''' </summary>
    Public Function Write16BEE(ByVal Add As Byte) As UShort
        If EE Is Nothing Then Return 0
        If Add < &H60 Or Add > &HAA Then Return 9

        Dim cmd() As Byte
        ' Index 18 gives 19 bytes: a three-byte header of &HCC, the subcommand and the row, then
        ' 16 data bytes at 3..18.
        ReDim cmd(18)
        cmd(0) = &HCC
        cmd(1) = &H32
        cmd(2) = Add

        For i As Integer = 0 To 15
            ' InStr returns 0 when "*" is absent, and 0 compares equal to False, so fixed bytes
            ' come from EE. Starred bytes come from ReadEEData at the same index, so a Complied
            ' pass must have filled that list first. Val of "&H" plus the text parses it as hex,
            ' so "3A" gives 58.
            If InStr(EE((Add - 96) * 16 + i), "*") = False Then
                cmd(i + 3) = Val("&H" & EE((Add - 96) * 16 + i))
            Else
                cmd(i + 3) = Val("&H" & ReadEEData((Add - 96) * 16 + i))
            End If
        Next
        ' Up to three attempts; the first one that reports Buffer.Ined ends the chain with 1.
        If Not Me.Write(cmd, 5) = Buffer.Ined Then
            If Not Me.Write(cmd, 5) = Buffer.Ined Then
                If Not Me.Write(cmd, 5) = Buffer.Ined Then
                    Return 2
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Builds the same 19-byte frame as Write16BEE, with subcommand &amp;H34 and the same 16-byte
    ''' EE stride, and gives the same 1 or 2 results. Unlike Write16BEE it checks neither EE nor the
    ''' row range.
    ''' </summary>
    Public Function Write64BEE(ByVal WrCmd As Byte) As UShort

        Dim cmd() As Byte
        ReDim cmd(18)
        cmd(0) = &HCC
        cmd(1) = &H34
        cmd(2) = WrCmd
        For i As Integer = 0 To 15
            If InStr(EE((WrCmd - 96) * 16 + i), "*") = False Then
                cmd(i + 3) = Val("&H" & EE((WrCmd - 96) * 16 + i))
            Else
                cmd(i + 3) = Val("&H" & ReadEEData((WrCmd - 96) * 16 + i))
            End If
        Next
        If Not Me.Write(cmd, 5) = Buffer.Ined Then
            If Not Me.Write(cmd, 5) = Buffer.Ined Then
                If Not Me.Write(cmd, 5) = Buffer.Ined Then
                    ' Every exit path reads word 47 with False before it returns, whatever the
                    ' write result was.
                    ReadSMBusWord(47, False)
                    Return 2
                Else
                    ReadSMBusWord(47, False)
                    Return 1
                End If
            Else
                ReadSMBusWord(47, False)
                Return 1
            End If
        Else
            ReadSMBusWord(47, False)
            Return 1
        End If
    End Function

#End Region

#Region "Read EE"
    ''' <summary>
    ''' Block-reads command Cmd and returns Ilen+1 hex byte strings. A complete reply holds Ilen+6
    ''' bytes and its data starts at offset 4, so the default of 15 expects 21 bytes and returns 16
    ''' strings.
    ''' </summary>
    Public Function Read16BEE(ByVal Cmd As Byte, Optional ByVal Ilen As Integer = 15) As String()
        Dim Le() As String
        Dim iRet As Boolean
        ReDim Le(Ilen)
        ReadDataLength = Ilen + 5
        ' The command byte goes into the ReadSMBusBlock template as two hex digits, and Ilen+5 is
        ' the reply length passed with the request.
        iRet = Me.Write(String.Format(Command.ReadSMBusBlock, Cmd.ToString("X2")), Ilen + 5)
        If iRet Then
            ' The pause and DoEvents let more of the reply arrive before Respone's length is
            ' checked.
            Thread.Sleep(50)
            Application.DoEvents()
            If Me.Respone IsNot Nothing Then
                If Me.Respone.Length = Ilen + 6 Then
                    For i As Integer = 0 To Ilen
                        Le(i) = Respone(i + 4).ToString("X2")
                    Next
                Else
                    ' A short reply is finished from the port itself: BytesToRead is polled until
                    ' Respone plus the pending bytes reach Ilen+6, or until more than MaxTime has
                    ' passed since the timeGetTime start.
                    If Me.Respone IsNot Nothing Then
                        Dim ar() As Byte = Me.Respone
                        Dim rby As Integer = 0
                        Dim st As Long = timeGetTime()
                        Do
                            rby = Me._SerialPort.BytesToRead
                        Loop Until (ar.Length + rby >= Ilen + 6) Or timeGetTime() - st > MaxTime
                        ' One byte short of a full reply is accepted (Ilen+5, that is 20 for Ilen
                        ' 15); anything shorter gives all "00".
                        If ar.Length + rby >= Ilen + 5 Then
                            Dim d(rby) As Byte
                            Me._SerialPort.Read(d, 0, rby)
                            ' The tail bytes are copied backwards into the end of an Ilen+5
                            ' byte buffer, which is 4 header bytes plus Ilen+1 data bytes. d
                            ' has rby+1 elements, so its last element stays zero and the copy
                            ' skips it.
                            ReDim Preserve ar(Ilen + 4)
                            ' With Ilen 15 and rby 3, d has 4 elements, and d(2), d(1), d(0) land
                            ' in ar(19), ar(18), ar(17). They overwrite the tail of what Respone
                            ' already held.
                            For i As Integer = 0 To d.Length - 2
                                ar(Ilen + 4 - i) = d((d.Length - 2 - i))
                            Next
                            For i As Integer = 0 To Ilen
                                Try
                                    Le(i) = ar(i + 4).ToString("X2")
                                Catch ex As Exception
                                    For t As Integer = 0 To Ilen
                                        Le(t) = "00"
                                    Next
                                    Exit For
                                End Try
                            Next
                        Else
                            For i As Integer = 0 To Ilen
                                Le(i) = "00"
                            Next
                        End If
                    End If
                End If
            Else
                For i As Integer = 0 To Ilen
                    Le(i) = "00"
                Next
            End If
        Else
            For i As Integer = 0 To Ilen
                Le(i) = "00"
            Next
        End If
        ReadDataLength = 0
        ReadSMBusWord(47, True)
        Return Le
    End Function


    ''' <summary>
    ''' Uses the same request and reply layout as Read16BEE with a default of 64 bytes, but it
    ''' neither waits nor recovers short replies. Any length other than exactly Ilen+6 gives all
    ''' "00".
    ''' </summary>
    Public Function Read64BEE(ByVal Cmd As Byte, Optional ByVal Ilen As UShort = 63) As String()
        Dim Le() As String
        Dim iRet As Boolean
        ReDim Le(Ilen)
        ReadDataLength = Ilen + 5
        iRet = Me.Write(String.Format(Command.ReadSMBusBlock, Cmd.ToString("X2")), Ilen + 5)
        If iRet Then
            If Me.Respone IsNot Nothing Then
                If Me.Respone.Length = Ilen + 6 Then
                    For i As Integer = 0 To Ilen
                        Le(i) = Respone(i + 4).ToString("X2")
                    Next
                Else
                    For i As Integer = 0 To Ilen
                        Le(i) = "00"
                    Next
                End If
            Else
                For i As Integer = 0 To Ilen
                    Le(i) = "00"
                Next
            End If
        Else
            For i As Integer = 0 To Ilen
                Le(i) = "00"
            Next
        End If
        ReadDataLength = 0
        ReadSMBusWord(47, True)
        Return Le
    End Function


    ''' <summary>
    ''' First writes ClassID with command &amp;H77 and retries once if that fails. Then it
    ''' block-reads ReadCmd and returns iLen+1 bytes as comma-terminated hex, such as "1A,00,FF,"
    ''' for iLen 2; a failed read gives "00," repeated.
    ''' </summary>
    Public Function ReadClassIDEE(ByVal ClassID As Byte, ByVal ReadCmd As Byte, ByVal iLen As UShort) As String
        Dim iRet As Boolean
        If WriteSMBusWord(&H77, ClassID, 0, 5) = False Then
            WriteSMBusWord(&H77, ClassID, 0, 5)
        End If

        Dim Lesb As New StringBuilder("", 50)
        ReadDataLength = iLen + 5
        iRet = Me.Write(String.Format(Command.ReadSMBusBlock, ReadCmd.ToString("X2")), iLen + 5)
        If iRet Then
            If Me.Respone IsNot Nothing Then
                If Me.Respone.Length = iLen + 6 Then
                    For i As Integer = 0 To iLen
                        Lesb.Append(Respone(i + 4).ToString("X2"))
                        Lesb.Append(",")
                    Next
                Else
                    For i As Integer = 0 To iLen
                        Lesb.Append("00")
                        Lesb.Append(",")
                    Next
                End If
            Else
                For i As Integer = 0 To iLen
                    Lesb.Append("00")
                    Lesb.Append(",")
                Next
            End If
        Else
            For i As Integer = 0 To iLen
                Lesb.Append("00")
                Lesb.Append(",")
            Next
        End If
        ReadDataLength = 0
        ReadSMBusWord(47, True)
        Return Lesb.ToString
    End Function
#End Region

#Region "Complied EE"
    ''' <summary>
    ''' Reads back the rows from &amp;H60 that cover ILen bytes, rebuilds ReadEEData in index order,
    ''' can list each byte in ListBox2, and logs every byte that differs from EE. Returns False only
    ''' when EE is missing or its length differs from ILen, never because of mismatches.
    ''' </summary>
    Public Function Complied16BEE(ByVal ILen As Integer, Optional ByVal ListBox2 As ListBox = Nothing) As Boolean
        If Me.EE Is Nothing Then Return False
        If EE.Length <> ILen Then Return False
        Dim rowData() As String
        Dim ei As Integer
        ReadEEData = New List(Of String)
        If ListBox2 IsNot Nothing Then ListBox2.Items.Clear()
        ' The last row is (ILen-1)\16+&H60; for ILen 250 that is 15+96 = &H6F, so 16 rows are
        ' read.
        For i = &H60 To (ILen - 1) \ 16 + &H60
            ei = 0
            ' Row &H6D is always read at the default 16-byte length, whatever ILen is.
            If ((i = &H6D)) Then
                Do
                    rowData = Nothing
                    rowData = Read16BEE(&H6D)
                    ei += 1
                Loop Until (ReadEE16BComplit(rowData, i)) Or ei >= 3
            Else
                Do
                    rowData = Nothing
                    ' Only the final row asks for fewer bytes, and only when ILen is not a
                    ' multiple of 16. For ILen 250, row &H6F asks for Ilen 9, which is ten bytes
                    ' at indices 240..249.
                    rowData = Read16BEE(i, IIf(i = (ILen \ 16) + &H60, IIf(Not ILen Mod 16 = 0, ILen Mod 16 - 1, 15), 15))
                    ei += 1
                Loop Until (ReadEE16BComplit(rowData, i)) Or ei >= 3
            End If

            ' Uses the same bound as the read, so the EE and rowData indices stay aligned.
            For i1 As Integer = 0 To IIf(i = (ILen \ 16) + &H60, IIf(Not ILen Mod 16 = 0, ILen Mod 16 - 1, 15), 15)
                ' A failure while listing or storing one byte is ignored, and the loop goes on to
                ' the comparison.
                Try
                    If ListBox2 IsNot Nothing _
                    Then ListBox2.Items.Add(((i - 96) * 16 + i1).ToString("000") & " [" & ((i - 96) * 16 + i1).ToString("X3") & "]" & "  =   " & rowData(i1))
                    ReadEEData.Add(rowData(i1))
                Catch ex As Exception
                End Try
                ' Starred EE entries are never compared; every other entry is compared with the
                ' read-back as hex text.
                If InStr(Me.EE((i - 96) * 16 + i1), "*") = False Then
                    If Not Me.EE((i - 96) * 16 + i1) = rowData(i1) Then


                        ' The error code is a mode letter (F, M, S, otherwise Q), then "87" and
                        ' the byte index as three hex digits; index 250 in Final mode gives
                        ' "F870FA,".
                        Me.sbErrCode.Append(IIf(Me.FormAtMode = Mode.Final, "F", IIf(Me.FormAtMode = Mode.Middle, "M", IIf(Me.FormAtMode = Mode.Sorting, "S", "Q"))))
                        Me.sbErrCode.Append("87" & (Microsoft.VisualBasic.Right("000" & Hex((i - 96) * 16 + i1), 3)))
                        Me.sbErrCode.Append(",")

                    End If
                End If

            Next
        Next
        Return True
    End Function


    ''' <summary>
    ''' Works like Complied16BEE but on the EE array passed in, with 64-byte rows that start at
    ''' &amp;H58 (88), read through Read64BEE, and with no specially handled row. Returns False only
    ''' for a missing array or a wrong length.
    ''' </summary>
    Public Function Complied64BEE(ByVal EE() As String, ByVal ILen As Integer, Optional ByVal Listbox2 As ListBox = Nothing) As Boolean
        If EE Is Nothing Then Return False
        If EE.Length <> ILen Then Return False
        Dim rowData() As String
        Dim ei As Integer
        ReadEEData = New List(Of String)
        If Listbox2 IsNot Nothing Then Listbox2.Items.Clear()
        For i = &H58 To (ILen - 1) \ 64 + &H58
            ei = 0


            Do
                rowData = Nothing
                ' For ILen 300 the rows are &H58..&H5C. The last row (88+4) asks for 300 Mod 64 -
                ' 1 = 43, that is 44 bytes at indices 256..299.
                rowData = Read64BEE(i, IIf(i = (ILen \ 64) + 88, IIf(Not ILen Mod 64 = 0, ILen Mod 64 - 1, 63), 63))
                ei += 1
            Loop Until ReadEE64BComplit(rowData, i) Or ei >= 3
            For i1 As Integer = 0 To IIf(i = (ILen \ 64) + 88, IIf(Not ILen Mod 64 = 0, ILen Mod 64 - 1, 63), 63)
                Try
                    If Listbox2 IsNot Nothing _
                    Then Listbox2.Items.Add(((i - 88) * 64 + i1).ToString("X3") & "  =   " & rowData(i1))
                    ReadEEData.Add(rowData(i1))
                Catch ex As Exception

                End Try
                If InStr(EE((i - 88) * 64 + i1), "*") = False Then
                    If Not EE((i - 88) * 64 + i1) = rowData(i1) Then


                        Me.sbErrCode.Append(IIf(Me.FormAtMode = Mode.Final, "F", IIf(Me.FormAtMode = Mode.Middle, "M", IIf(Me.FormAtMode = Mode.Sorting, "S", "Q"))))
                        ' Same code layout as the 16-byte pass, with the index taken as
                        ' (i-88)*64+i1.
                        Me.sbErrCode.Append("87" & (Microsoft.VisualBasic.Right("000" & Hex((i - 88) * 64 + i1), 3)))
                        Me.sbErrCode.Append(",")

                    End If
                End If

            Next
        Next

        Return True
    End Function
#End Region

#Region "BQ20882"
    ''' <summary>
    ''' Passes 64 and the hex value of EE(64) to WriteLowByte50 and returns its result.
    ''' </summary>
    Public Function W_PConfig() As Boolean
        Return Me.WriteLowByte50(64, Val("&h" & EE(64)), 5)
    End Function

#End Region

#End Region

#Region "Z8x Read Status"

    ''' <summary>
    ''' ClearPFFlag calls this after its writes, so True there means the bit is still set.
    ''' </summary>
    Public Function PFMode() As Boolean
        Dim st As String = Me.ReadSMBusWord(47, True)
        ' The low byte's hex text is read as hex, so "0C" gives 12. Mod 8 >= 4 then tests bit 2
        ' of that value. st must hold at least 4 characters, or Substring throws.
        If Val("&H" & st.Substring(2, 2)) Mod 8 >= 4 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends two fixed words with command 0 in this order, then rereads through PFMode. Returns
    ''' True while the bit stays set, so False means the clear took effect.
    ''' </summary>
    Public Function ClearPFFlag() As Boolean
        Me.WriteSMBusWord(0, &H73, &H26, 5)
        Me.WriteSMBusWord(0, &H12, &H17, 5)
        Application.DoEvents()
        Return Me.PFMode
    End Function

    ''' <summary>
    ''' Writes &amp;H54 to command 0 twice, then reads word 0 and expands its hex text into bits
    ''' with HexToBit. Any exception is logged and 16 zero bits are returned.
    ''' </summary>
    Public Function GetStatusZ8x() As String
        Try
            Me.WriteSMBusWord(0, &H54, 0, 5)
            Me.WriteSMBusWord(0, &H54, 0, 5)
            Application.DoEvents()
            Dim st As String = Me.ReadSMBusWord(0, True)
            Return HexToBit(st)
        Catch ex As Exception
            CreateError(Err.Number, "GetStatusZ", ex.ToString, False)
            Return "0000000000000000"

        End Try
    End Function

    ''' <summary>
    ''' Like GetStatusZ8x, but it reads word 47 with no write first; errors are logged under the
    ''' same "GetStatusZ" tag.
    ''' </summary>
    Public Function GetStatus8x() As String
        Try
            Dim st As String = Me.ReadSMBusWord(47, True)
            Return HexToBit(st)
        Catch ex As Exception
            CreateError(Err.Number, "GetStatusZ", ex.ToString, False)
            Return "0000000000000000"

        End Try
    End Function
#End Region

#Region "BQ20882"

    ''' <summary>
    ''' Outside Final mode it resets twice before unsealing. It returns True whatever UnSealBQ2084
    ''' returns.
    ''' </summary>
    Public Function RefishBQ2084() As Boolean
        If Not Me.FormAtMode = Mode.Final Then
            Reset(bq._84)
            Reset(bq._84)
        End If
        UnSealBQ2084()
        Return True
    End Function

    ''' <summary>
    ''' True only when the write of Command.SealBQ00 reports Buffer.Ined; an exception is logged and
    ''' gives False.
    ''' </summary>
    Public Function SealH00062B() As Boolean
        Try
            If Me.Write(Command.SealBQ00, 5) = Buffer.Ined Then Return True Else Return False
        Catch ex As Exception
            CreateError(Err.Number, "Seal00062B", ex.ToString, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as SealH00062B with Command.SealBQ57.
    ''' </summary>
    Public Function SealH57062B() As Boolean
        Try
            If Me.Write(Command.SealBQ57, 5) = Buffer.Ined Then Return True Else Return False
        Catch ex As Exception
            CreateError(Err.Number, "Seal57062B", ex.ToString, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends with command 0 two words built from EE bytes &amp;HF8..&amp;HF9 and
    ''' &amp;HF6..&amp;HF7, passing the higher index as the first data argument, and repeats the
    ''' pair three times. The write results are ignored; True is returned unless something throws.
    ''' </summary>
    Public Function UnSealBQ2084() As Boolean
        Try
            If Me.EE.Length < &HF9 Then Return False

            Me.WriteSMBusWord(0, Val("&H" & EE(&HF9)), Val("&h" & EE(&HF8)), 5)
            Me.WriteSMBusWord(0, Val("&H" & EE(&HF7)), Val("&h" & EE(&HF6)), 5)

            Me.WriteSMBusWord(0, Val("&H" & EE(&HF9)), Val("&h" & EE(&HF8)), 5)
            Me.WriteSMBusWord(0, Val("&H" & EE(&HF7)), Val("&h" & EE(&HF6)), 5)

            Me.WriteSMBusWord(0, Val("&H" & EE(&HF9)), Val("&h" & EE(&HF8)), 5)
            Me.WriteSMBusWord(0, Val("&H" & EE(&HF7)), Val("&h" & EE(&HF6)), 5)
            Return True
        Catch ex As Exception
            CreateError(Err.Number, "UnSealBQ2084", ex.ToString, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern with command Key and EE bytes &amp;HFC..&amp;HFD, then &amp;HFA..&amp;HFB, each
    ''' pair sent once, with the results ignored.
    ''' </summary>
    Public Function UnSealBQ20889(ByVal Key As Byte) As Boolean
        Try
            If Me.EE.Length < &HFD Then Return False

            Me.WriteSMBusWord(Key, Val("&H" & EE(&HFD)), Val("&h" & EE(&HFC)), 5)
            Me.WriteSMBusWord(Key, Val("&H" & EE(&HFB)), Val("&h" & EE(&HFA)), 5)
            Return True
        Catch ex As Exception
            CreateError(Err.Number, "UnSealBQ20889", ex.ToString, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Turns the 821 MOS off for the sequence and back on at every exit, including the length guard
    ''' and the Catch. The first word, from EE &amp;H145..&amp;H146, is tried up to three times
    ''' until WriteSMBusWord returns True.
    ''' </summary>
    Public Function UnSealBQ20891(ByVal Key As Byte) As Boolean
        Try
            Me.Set821Mos(Mos.BIMosOff)
            If Me.EE.Length < &H146 Then Me.Set821Mos(Mos.BIMosOn) : Return False
            If Not Me.WriteSMBusWord(Key, Val("&H" & EE(&H146)), Val("&h" & EE(&H145)), 5) Then
                If Not Me.WriteSMBusWord(Key, Val("&H" & EE(&H146)), Val("&h" & EE(&H145)), 5) Then
                    Me.WriteSMBusWord(Key, Val("&H" & EE(&H146)), Val("&h" & EE(&H145)), 5)
                End If
            End If

            ' AndAlso stops at the first write that succeeds. The fourth write happens only when
            ' three in a row fail.
            If Not Me.WriteSMBusWord(Key, Val("&H" & EE(&H144)), Val("&h" & EE(&H143)), 5) AndAlso Not Me.WriteSMBusWord(Key, Val("&H" & EE(&H144)), Val("&h" & EE(&H143)), 5) AndAlso Not Me.WriteSMBusWord(Key, Val("&H" & EE(&H144)), Val("&h" & EE(&H143)), 5) Then
                Me.WriteSMBusWord(Key, Val("&H" & EE(&H144)), Val("&h" & EE(&H143)), 5)
            End If
            Me.Set821Mos(Mos.BIMosOn)
            Return True
        Catch ex As Exception
            Me.Set821Mos(Mos.BIMosOn)
            CreateError(Err.Number, "UnSealBQ20889", ex.ToString, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the words from EE &amp;HFA..&amp;HFB and then &amp;HF8..&amp;HF9 with command
    ''' &amp;H57, pauses 50 ms, then sends the pair again. The write results are ignored.
    ''' </summary>
    Public Function UnSealBQ20882() As Boolean
        Try
            If Me.EE.Length < &HF9 Then Return False

            Me.WriteSMBusWord(&H57, Val("&H" & EE(&HFB)), Val("&h" & EE(&HFA)), 5)
            Me.WriteSMBusWord(&H57, Val("&H" & EE(&HF9)), Val("&h" & EE(&HF8)), 5)
            Thread.Sleep(50)
            Application.DoEvents()
            Me.WriteSMBusWord(&H57, Val("&H" & EE(&HFB)), Val("&h" & EE(&HFA)), 5)
            Me.WriteSMBusWord(&H57, Val("&H" & EE(&HF9)), Val("&h" & EE(&HF8)), 5)
            Return True
        Catch ex As Exception
            CreateError(Err.Number, "UnSealBQ2084", ex.ToString, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For bq._84 it sends two fixed words twice and returns True on the second pass. Any bqtype
    ''' not matched by a Case leaves the Select, and the function returns the Boolean default,
    ''' False.
    ''' </summary>
    Public Function Reset(ByVal bqtype As Long) As Boolean
        Try
            Select Case bqtype
                Case bq._84
                    For x As Integer = 0 To 1
                        Me.WriteSMBusWord(&H0, &H53, &H6, 5)
                        Me.WriteSMBusWord(&H5E, &H0, &H0, 5)

                        Application.DoEvents()
                        If x = 1 Then Return True
                    Next
                Case bq._889
                    ' Each pass writes once and writes a second time only if the first write
                    ' fails, leaving the loop when that retry succeeds. A success on the first try
                    ' does not end the loop, so two to four writes occur.
                    For x As Integer = 0 To 1
                        If Not Me.WriteSMBusWord(&H57, &H90, &H0, 5) Then
                            If Me.WriteSMBusWord(&H57, &H90, &H0, 5) Then Exit For
                        End If
                    Next

                    ' The MOS is switched off, on, off and on, with a 500 ms pause and DoEvents
                    ' between switches, and ends on.
                    Me.Set821Mos(Mos.BIMosOff)
                    Thread.Sleep(500)
                    Application.DoEvents()
                    Me.Set821Mos(Mos.BIMosOn)
                    Thread.Sleep(500)
                    Application.DoEvents()
                    Me.Set821Mos(Mos.BIMosOff)
                    Thread.Sleep(500)
                    Application.DoEvents()
                    Me.Set821Mos(Mos.BIMosOn)
                    Return True
            End Select

        Catch ex As Exception
            CreateError(Err.Number, "Reset", ex.ToString, False)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Maps inputs 0 to 40 to fixed values that fall as the input rises; for example 25 gives
    ''' 10300. Any input outside 0..40 gives 0.
    ''' </summary>
    Public Function TempToAT(ByVal I As Integer) As Integer

        Select Case I
            Case 0
                Return 28390
            Case 1
                Return 27170
            Case 2
                Return 26020
            Case 3
                Return 24930
            Case 4
                Return 23890
            Case 5
                Return 22890
            Case 6
                Return 21950
            Case 7
                Return 21050
            Case 8
                Return 20200
            Case 9
                Return 19380
            Case 10
                Return 18610
            Case 11
                Return 17850
            Case 12
                Return 17140
            Case 13
                Return 16460
            Case 14
                Return 15810
            Case 15
                Return 15180
            Case 16
                Return 14590
            Case 17
                Return 14030
            Case 18
                Return 13490
            Case 19
                Return 12970
            Case 20
                Return 12480
            Case 21
                Return 12000
            Case 22
                Return 11550
            Case 23
                Return 11110
            Case 24
                Return 10700
            Case 25
                Return 10300
            Case 26
                Return 9925
            Case 27
                Return 9566
            Case 28
                Return 9223
            Case 29
                Return 8893
            Case 30
                Return 8578
            Case 31
                Return 8273
            Case 32
                Return 7981
            Case 33
                Return 7701
            Case 34
                Return 7432
            Case 35
                Return 7174
            Case 36
                Return 6927
            Case 37
                Return 6690
            Case 38
                Return 6463
            Case 39
                Return 6244
            Case 40
                Return 6035
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Expands each hex character into four bit characters, so "0C1F" gives "0000110000011111". Any
    ''' character not matched becomes "0000". strChk must not be Nothing, and an empty string
    ''' returns Nothing because Bits starts as Nothing.
    ''' </summary>
    Public ReadOnly Property HexToBit(ByVal strChk As String) As String
        Get
            Dim iLen As Integer = strChk.Length
            Dim Bits As String = Nothing
            For i As Integer = 1 To iLen
                Select Case CChar(Mid(strChk, i, 1))
                    Case "0"c
                        Bits &= "0000"
                    Case "1"c
                        Bits &= "0001"
                    Case "2"c
                        Bits &= "0010"
                    Case "3"c
                        Bits &= "0011"
                    Case "4"c
                        Bits &= "0100"
                    Case "5"c
                        Bits &= "0101"
                    Case "6"c
                        Bits &= "0110"
                    Case "7"c
                        Bits &= "0111"
                    Case "8"c
                        Bits &= "1000"
                    Case "9"c
                        Bits &= "1001"
                    Case "A"c
                        Bits &= "1010"
                    Case "B"c
                        Bits &= "1011"
                    Case "C"c
                        Bits &= "1100"
                    Case "D"c
                        Bits &= "1101"
                    Case "E"c
                        Bits &= "1110"
                    Case "F"c
                        Bits &= "1111"
                    Case Else
                        Bits &= "0000"
                End Select
            Next
            Return Bits
        End Get
    End Property

End Class
