''' <summary>
''' Turns each character that arrives on the serial port into a simulated keystroke: `^`, `=` and
''' `;` are sent as raw key events through keybd_event, and the rest go through SendKeys. Characters
''' that SendKeys treats as special are wrapped in braces. When the device wakes, the form starts
''' \windows\ser2kyb.exe, then closes and exits the application. The form is set up by Module1,
''' which opens SerialPort1 before Application.Run shows it.
''' </summary>
Public Class Form1

    Dim data As String


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call NoTaskbarName()

        AddHandler OpenNETCF.WindowsCE.DeviceManagement.DeviceWake, New OpenNETCF.WindowsCE.DeviceNotification(AddressOf Me.DeviceManagement_DeviceWake)


    End Sub

    Private Sub DeviceManagement_DeviceWake()
        Application.DoEvents()
        Label1.Text = "WAKE-UP"

        Diagnostics.Process.Start("\windows\ser2kyb.exe", "")

        Me.Close()

        Application.Exit()



    End Sub


#Region "SendKey"

    Private Sub SendKey(ByVal key)
        Call keybd_event(key, 0, 0, 0)
        Call keybd_event(key, 0, 2, 0)
    End Sub

    Private Sub SendKeyShift(ByVal key)
        Const VK_SHIFT As Byte = &H10
        Call keybd_event(VK_SHIFT, 0, 0, 0)
        Call keybd_event(key, 0, 0, 0)
        Call keybd_event(key, 0, 2, 0)
        Call keybd_event(VK_SHIFT, 0, 2, 0)

    End Sub

    Public Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)

#End Region


    Private Sub SerialPort1_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived

        data = SerialPort1.ReadExisting


        Dim i As Integer

        Dim character As String

        For i = 1 To data.Length
            character = Mid(data, i, 1)

            If character = "^" Then
                SendKeyShift(Keys.D6)
            ElseIf character = "=" Then
                SendKey(Keys.Oemplus)
            ElseIf character = ";" Then
                SendKey(Keys.OemSemicolon)
            ElseIf character = "+" Or character = "%" Or character = "~" Or character = "(" Or character = ")" Or character = "{" Or character = "}" Or character = "[" Or character = "]" Then

                OpenNETCF.Windows.Forms.SendKeys.Send("{" & character & "}")
            Else
                OpenNETCF.Windows.Forms.SendKeys.Send(character)

            End If


        Next


    End Sub
End Class
