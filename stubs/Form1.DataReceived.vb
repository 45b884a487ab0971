' Stand-in for the Windows CE serial driver's events: Mono never raises SerialPort.DataReceived on
' Linux, so while SerialPort1 is open and bytes wait, this loop raises it through Mono's own
' internal OnDataReceived, and Form1's handler runs as on the device.
Imports System.IO.Ports
Imports System.Reflection

Partial Class Form1

    Private Sub RaiseDataReceived(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim onDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim chars As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing)
        Dim poller As New Threading.Thread(
            Sub()
                Do
                    If SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0 Then
                        onDataReceived.Invoke(SerialPort1, New Object() {chars})
                    Else
                        Threading.Thread.Sleep(20)
                    End If
                Loop
            End Sub)
        poller.IsBackground = True
        poller.Start()
    End Sub

End Class
