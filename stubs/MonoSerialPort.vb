' Stand-in for what Mono 6.8's System.IO.Ports.SerialPort lacks and .NET Framework on Windows has:
' ReceivedBytesThreshold (Mono throws NotImplementedException), the DataReceived event (Mono never
' raises it), opening a port without modem lines (a pseudo-terminal fails in SetSignal), ports
' that one SerialPort holds at a time, and COM names from GetPortNames (here the COM links in the
' working folder). Patched at run time with Lib.Harmony; call Apply once at the start.

Public NotInheritable Class MonoSerialPort

    Private Shared ReadOnly Thresholds As New Dictionary(Of SerialPort, Integer)
    Private Shared ReadOnly Holders As New Dictionary(Of String, SerialPort)
    Private Shared ReadOnly RaiseDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
    Private Shared Applied As Boolean

    Public Shared Sub Apply()
        SyncLock Thresholds
            If Applied Then Return
            Applied = True
        End SyncLock
        Dim h As New Harmony("Stubs.MonoSerialPort")
        Dim port As Type = GetType(SerialPort)
        h.Patch(AccessTools.PropertySetter(port, "ReceivedBytesThreshold"), New HarmonyMethod(GetType(MonoSerialPort), NameOf(SetThreshold)))
        h.Patch(AccessTools.PropertyGetter(port, "ReceivedBytesThreshold"), New HarmonyMethod(GetType(MonoSerialPort), NameOf(GetThreshold)))
        h.Patch(AccessTools.Method(port, "Open"), New HarmonyMethod(GetType(MonoSerialPort), NameOf(Holding)), New HarmonyMethod(GetType(MonoSerialPort), NameOf(Opened)))
        h.Patch(AccessTools.Method(port, "GetPortNames"), New HarmonyMethod(GetType(MonoSerialPort), NameOf(ComNames)))
        h.Patch(AccessTools.Method(port.Assembly.GetType("System.IO.Ports.SerialPortStream"), "SetSignal"), finalizer:=New HarmonyMethod(GetType(MonoSerialPort), NameOf(NoModemLines)))
    End Sub

    Private Shared Function SetThreshold(__instance As SerialPort, value As Integer) As Boolean
        If value < 1 Then Throw New ArgumentOutOfRangeException("value")
        SyncLock Thresholds
            Thresholds(__instance) = value
        End SyncLock
        Return False
    End Function

    Private Shared Function GetThreshold(__instance As SerialPort, ByRef __result As Integer) As Boolean
        SyncLock Thresholds
            If Not Thresholds.TryGetValue(__instance, __result) Then __result = 1
        End SyncLock
        Return False
    End Function

    ' As on Windows, a port that another open SerialPort holds is denied.
    Private Shared Sub Holding(__instance As SerialPort)
        Dim holder As SerialPort = Nothing
        SyncLock Holders
            If Holders.TryGetValue(__instance.PortName, holder) AndAlso holder IsNot __instance AndAlso holder.IsOpen Then
                Throw New UnauthorizedAccessException("Access to the port '" & __instance.PortName & "' is denied.")
            End If
        End SyncLock
    End Sub

    Private Shared Sub Opened(__instance As SerialPort)
        SyncLock Holders
            Holders(__instance.PortName) = __instance
        End SyncLock
        Dim t As New Thread(Sub() Watch(__instance)) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Shared Function ComNames(ByRef __result As String()) As Boolean
        __result = IO.Directory.GetFiles(".", "COM*").Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        Return False
    End Function

    Private Shared Function NoModemLines(__exception As Exception) As Exception
        Return Nothing
    End Function

    ' Raises DataReceived on this thread, as .NET Framework does on one of its own, whenever new
    ' bytes have come and the buffer holds at least ReceivedBytesThreshold of them.
    Private Shared Sub Watch(port As SerialPort)
        Dim seen As Integer = 0
        Try
            Do While port.IsOpen
                Dim n As Integer = port.BytesToRead
                If n < seen Then seen = n
                If n > seen AndAlso n >= port.ReceivedBytesThreshold Then
                    RaiseDataReceived.Invoke(port, {Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {SerialData.Chars}, Nothing)})
                    seen = port.BytesToRead
                End If
                Thread.Sleep(5)
            Loop
        Catch ex As Exception
            ' The port was closed or its far end went away.
        End Try
    End Sub

End Class
