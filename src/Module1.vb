' Reads the reader settings from HKLM\SOFTWARE\NORVORA\MSR and turns the reader on or off by
' launching msr_on.exe or msr_off.exe. When it is enabled and ser2kybd is 1, it opens COM3 at
' 19200 8N1 on Form1's port, then runs Form1 at zero size. Any failure along the way shows the
' exception, turns the reader off and ends.
Imports System.Windows.Forms.Form

Module Module1


    Private RegKey As Microsoft.Win32.RegistryKey
    Public enablemsr As Integer
    Public ser2kybd As Integer

    Sub Main()

        Dim hiddenForm As New System.Windows.Forms.Form

        hiddenForm.Height = 0
        hiddenForm.Width = 0

        hiddenForm.Show()
        hiddenForm.Hide()

        Try

            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\NORVORA\MSR")

            ' If the key is missing, OpenSubKey returns Nothing and this line throws, so the Catch
            ' turns the reader off; if only the value is missing, Nothing converts to 0 and counts
            ' as disabled.
            enablemsr = RegKey.GetValue("enable_msr")

            ser2kybd = RegKey.GetValue("ser2kybd")

            RegKey.Close()
            
            If enablemsr = 1 Then
                Diagnostics.Process.Start("\windows\msr_on.exe", "")
            Else
                Diagnostics.Process.Start("\windows\msr_off.exe", "")

                ' The application ends here without running Form1.
                Exit Sub
            End If


            Threading.Thread.Sleep(500)


            ' With any value other than 1 the port stays closed, so Form1 still runs but never
            ' receives data.
            If ser2kybd = 1 Then
                With Ser2Kyb.Form1.SerialPort1
                    .PortName = "com3"
                    .BaudRate = 19200
                    .DataBits = 8
                    .StopBits = System.IO.Ports.StopBits.One
                    .Parity = System.IO.Ports.Parity.None

                    ' If the port fails to open, the Catch below shows the error, turns the reader
                    ' off and ends.
                    Ser2Kyb.Form1.SerialPort1.Open()


                End With
            End If

            


        Catch exp As Exception
            ' This catches errors from both the registry reads and opening the port.
            MsgBox(exp.ToString)

            Diagnostics.Process.Start("\windows\msr_off.exe", "")

            Exit Sub

        End Try

        Ser2Kyb.Form1.Height = 0
        Ser2Kyb.Form1.Width = 0
        ' This blocks until Form1 closes, which happens in its DeviceWake handler.
        Application.Run(Ser2Kyb.Form1)


    End Sub

End Module
