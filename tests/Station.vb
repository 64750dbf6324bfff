Imports System.Threading

' What a station program does around the library in these tests: answers the operator's message
' boxes.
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

End Module
