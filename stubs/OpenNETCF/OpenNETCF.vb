' Stand-in for the OpenNETCF library of Windows CE. The device waking is this process being
' continued after a stop (SIGCONT), and keys are typed on the X display through xdotool.
Imports Mono.Unix
Imports Mono.Unix.Native

Namespace OpenNETCF.WindowsCE

    Public Delegate Sub DeviceNotification()

    Public Class DeviceManagement

        Public Shared Event DeviceWake As DeviceNotification

        Shared Sub New()
            Dim watcher As New Threading.Thread(AddressOf WatchWake)
            watcher.IsBackground = True
            watcher.Start()
        End Sub

        Private Shared Sub WatchWake()
            Dim wake As New UnixSignal(Signum.SIGCONT)
            Do
                wake.WaitOne()
                wake.Reset()
                RaiseEvent DeviceWake()
            Loop
        End Sub

    End Class

End Namespace

Namespace OpenNETCF.Windows.Forms

    Public Class SendKeys

        ' A single character in braces stands for itself.
        Public Shared Sub Send(ByVal keys As String)
            If keys.Length = 3 AndAlso keys.StartsWith("{") AndAlso keys.EndsWith("}") Then keys = keys.Substring(1, 1)
            Dim typing As New Diagnostics.ProcessStartInfo("xdotool", "type -- """ & keys.Replace("\", "\\").Replace("""", "\""") & """")
            typing.UseShellExecute = False
            Diagnostics.Process.Start(typing).WaitForExit()
        End Sub

    End Class

End Namespace
