<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What a station program does around the library in these tests: answers the operator's message
' boxes, and keeps one board on COM3 with the fixture stand-in behind it.
Public Module Station

    ' Answers the next message box that opens, from another thread, as the operator would.
    Public Sub AnswerNextBox(ByVal answer As DialogResult)
        Dim t As New Thread(
            Sub()
                Do
                    Try
                        For Each f As Form In Application.OpenForms
                            If f.Visible Then
                                f.Invoke(Sub() f.DialogResult = answer)
                                Return
                            End If
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                    Thread.Sleep(50)
                Loop
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ' A register grid as a station's form has it: 12 columns, 36 rows.
    Public Function NewGrid() As DataGridView
        Return New DataGridView With {.ColumnCount = 12, .RowCount = 36}
    End Function

    ' The image as hex text, as LogFile fills EE.
    Public Function HexOf(ByVal image As IEnumerable(Of Byte)) As String()
        Return image.Select(Function(b) b.ToString("X2")).ToArray
    End Function

End Module

Public Class Board
    Implements IDisposable

    Public ReadOnly Fixture As Fixture
    Public ReadOnly Port As SerialPort

    Public Sub New()
        MonoSerialPort.Apply()
        Fixture = New Fixture("COM3", "fixture.ini")
        Port = New SerialPort("COM3")
    End Sub

    ' Each test starts from the settings' pack and a port with no codes, no image and Final mode.
    Public Function Fresh() As SerialPort
        Fixture.Load("fixture.ini")
        Port.ErrCode = New Text.StringBuilder
        Port.EE = Nothing
        Port.FormAtMode = SerialPort.Mode.Final
        Port.MaxTime = 3000
        Return Port
    End Function

    ' Sets a gauge word's successive readings.
    Public Sub Word(ByVal register As Integer, ByVal ParamArray readings As Integer())
        Fixture.Words(register) = readings.ToList
    End Sub

    ' Gives the pack an image of n bytes, and the port the same as EE.
    Public Function Image(ByVal n As Integer) As Byte()
        Dim bytes As Byte() = Enumerable.Range(0, n).Select(Function(i) CByte((i * 7 + 3) Mod 256)).ToArray
        Fixture.Image.Clear()
        Fixture.Image.AddRange(bytes)
        Port.EE = HexOf(bytes)
        Return bytes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Fixture.Dispose()
    End Sub

End Class

' A test class of the board's jobs: each test starts from the settings' pack.
Public MustInherit Class BoardTests

    Protected ReadOnly Board As Board
    Protected ReadOnly Port As SerialPort
    Protected ReadOnly Box As New TextBox

    Protected Sub New(ByVal board As Board)
        Me.Board = board
        Port = board.Fresh()
    End Sub

End Class

<CollectionDefinition("board")>
Public Class BoardCollection
    Implements ICollectionFixture(Of Board)
End Class
