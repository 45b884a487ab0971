''' <summary>
''' Declares Windows CE window functions from coredll.dll and uses them on the program's main form.
''' NoTaskbarName gets the form's native handle through mouse capture. It then reads the form's
''' extended window style, adds one bit and writes the style back, so GetWindowLong has to run
''' before SetWindowLong.
''' </summary>
Module Module3

    Private Const EXSTYLE = -20

    Private Const WS_EX_NOANIMATION = &H4000000

    Private Const HWND_TOPMOST = -1

    Private Const SWP_SHOWWINDOW = &H40


    ''' <summary>
    ''' The class name is an IntPtr so that callers can pass IntPtr.Zero and match a window by its
    ''' title alone.
    ''' </summary>
    Declare Function FindWindow Lib "coredll.dll" Alias "FindWindow" (ByVal classname As IntPtr, ByVal name As String) As IntPtr

    Private Declare Function SetWindowPos Lib "coredll.dll" Alias "SetWindowPos" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean

    Declare Sub SetWindowLong Lib "coredll.dll" Alias "SetWindowLong" (ByVal hWnd As IntPtr, ByVal nItem As Integer, ByVal nValue As Integer)

    Declare Function GetWindowLong Lib "coredll.dll" Alias "GetWindowLong" (ByVal hWnd As IntPtr, ByVal nItem As Integer) As Integer

    <System.Runtime.InteropServices.DllImport("coredll.dll", EntryPoint:="GetCapture")> _
    Private Function GetCapture() As IntPtr
    End Function

    ''' <summary>
    ''' This is a public variable rather than a constant, so any code can read or change it.
    ''' </summary>
    Public WM_CLOSE As Integer = &H10

    Sub NoTaskbarName()


        Dim cExStyle As Integer


        ' Taking capture briefly makes GetCapture return this form's window handle. Capture is
        ' released straight away.
        Ser2Kyb.Form1.Capture = True

        ' This call must sit between setting and clearing Capture, because once capture is
        ' released GetCapture no longer reports this window.
        Dim hWnd As IntPtr = GetCapture()

        Ser2Kyb.Form1.Capture = False


        ' -20 selects the extended style. The existing bits are kept and only the no-animation bit
        ' is added.
        cExStyle = GetWindowLong(hWnd, EXSTYLE)

        cExStyle = cExStyle Or WS_EX_NOANIMATION


        ' The whole combined value is written back, and no result is checked because SetWindowLong
        ' is declared as a Sub.
        SetWindowLong(hWnd, EXSTYLE, cExStyle)


    End Sub


    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal message As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr

    End Function

End Module
