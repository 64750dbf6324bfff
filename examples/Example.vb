' What a station program does with Micro, and no more: the trial check, connecting to the 821
' fixture by port name, loading a comparison file, the AT, ID and OCV checks, the data-flash
' compare, and the fault codes. Example.exe [COM name] [trial key]
Module Example

    Sub Main(ByVal args As String())
        ' Stand-in for what Mono's serial port lacks (stubs/); on Windows this line goes.
        Stubs.MonoSerialPort.Apply()
        Dim station As New SerialPort(0)
        If Not station.ApplicationDateISNotOverdue("Micro", "Example.dat", If(args.Length > 1, args(1), "")) Then
            Console.WriteLine("The trial period is over.")
            Return
        End If
        Dim name As String = If(args.Length > 0, args(0), "COM3")
        If Not station.GetBoardbyName(name) Then
            Console.WriteLine("No fixture on " & name)
            Return
        End If

        Dim tv As New SerialPort.TestValues
        Dim grid As New DataGridView With {.ColumnCount = 12, .RowCount = 36}
        Dim list As New ListBox
        Dim box As New TextBox
        station.LogFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample.cmp"), tv, grid, list)
        Console.WriteLine("AT " & station.TestAT(box) & " (" & box.Text & ")")
        Console.WriteLine("ID " & station.TestID(tv.IDMax, tv.IDMin, box) & " (" & box.Text & ")")
        Console.WriteLine("OCV " & station.TestOCV(tv.VOLTAGE_TOLERANCETAL, box) & " (" & box.Text & ")")
        Console.WriteLine("EE " & station.Complied16BEE(station.EE.Length, list))

        Console.WriteLine("ErrCode: " & station.ErrCode.ToString)
        For Each code As String In station.ErrCode.ToString.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim item As ErrCode.TestItem = [Enum].GetValues(GetType(ErrCode.TestItem)).Cast(Of ErrCode.TestItem).FirstOrDefault(Function(t) station.ErrCodeString.GetTestErrCode(t) = code.TrimStart("F"c, "M"c, "S"c, "Q"c) & ",")
            Console.WriteLine(station.ErrCodeString.GetClearErrCodeMode(item))
        Next
    End Sub

End Module
