Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Each test runs the installed program as the README's start command does, in a folder of its own
' that holds its registry and the reader's socat pair, and ends every copy of it started there.
Public Class Ser2KybTests
    Implements IDisposable

    Private Shared ReadOnly target As TextBox = ShowTarget()
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Shared Function ShowTarget() As TextBox
        Dim box As New TextBox
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 Dim window As New Form With {.Text = "Focused TextBox"}
                                 window.Controls.Add(box)
                                 AddHandler window.Shown, Sub() shown.Set()
                                 Application.Run(window)
                             End Sub)
        ui.IsBackground = True
        ui.Start()
        shown.WaitOne()
        Return box
    End Function

    ' Writes enable_msr and ser2kybd into the key that Main reads; with no values the key is missing.
    Private Function Start(ParamArray values() As Integer) As Process
        Dim registry = Path.Combine(folder, "registry")
        If values.Length > 0 Then
            Dim key = Directory.CreateDirectory(Path.Combine(registry, "LocalMachine", "software", "norvora", "msr")).FullName
            File.WriteAllText(Path.Combine(key, "values.xml"), String.Format("<values><value name=""enable_msr"" type=""int"">{0}</value><value name=""ser2kybd"" type=""int"">{1}</value></values>", values(0), values(1)))
        End If
        Dim info As New ProcessStartInfo("mono", "/windows/ser2kyb.exe") With {.UseShellExecute = False, .WorkingDirectory = folder}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        info.EnvironmentVariables("MONO_PATH") = "/windows"
        info.EnvironmentVariables("LD_PRELOAD") = "/windows/libcoredll.so"
        Return Process.Start(info)
    End Function

    Private Function Shell(command As String) As String
        Dim info As New ProcessStartInfo("sh", "-c """ & command & """") With {.UseShellExecute = False, .WorkingDirectory = folder, .RedirectStandardOutput = True}
        Using sh = Process.Start(info)
            Dim output = sh.StandardOutput.ReadToEnd()
            sh.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim limit = DateTime.Now.AddSeconds(30)
        Do Until condition()
            If DateTime.Now > limit Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Private Function WindowShown(title As String) As Boolean
        Return WaitFor(Function() Shell("xdotool search --name '^" & title & "$'") <> "")
    End Function

    ' msr_off.exe has run when the socat pair that msr_on.exe started is gone.
    Private Function MsrOffRan() As Boolean
        Return WaitFor(Function() Not File.Exists(Path.Combine(folder, "msr.pid")))
    End Function

    ' The copies of the program running in this test's folder.
    Private Function Copies() As String
        Return Shell("for p in $(pgrep -f ser2ky[b].exe); do [ $(readlink /proc/$p/cwd) = $PWD ] && echo $p; done")
    End Function

    Private Function Typed() As String
        Return CStr(target.Invoke(Function() target.Text))
    End Function

    ' Waits for the program's form, focuses the test's TextBox and swipes the card.
    Private Function Swipe(card As String) As String
        Assert.True(WindowShown("Form1"))
        target.Invoke(Sub() target.Clear())
        Shell("xdotool search --name '^Focused TextBox$' windowfocus")
        Shell("printf %s '" & card & "' > msr")
        WaitFor(Function() Typed() = card)
        Return Typed()
    End Function

    <Fact>
    Public Sub TypesEveryCharacterOfASwipe()
        Start(1, 1)
        Assert.Equal("%B1234^DOE/JOHN^=;+x(ab", Swipe("%B1234^DOE/JOHN^=;+x(ab"))
    End Sub

    <Fact>
    Public Sub WakeStartsANewCopyThatTypesAndEndsTheFirst()
        Dim first = Start(1, 1)
        Assert.True(WindowShown("Form1"))
        Shell("kill -STOP " & first.Id & "; kill -CONT " & first.Id)
        Assert.True(first.WaitForExit(30000))
        Assert.True(WaitFor(Function() Copies() <> ""))
        Assert.Equal("7=x", Swipe("7=x"))
    End Sub

    <Fact>
    Public Sub ReaderOffEndsWithNoFormAfterMsrOff()
        Shell("/windows/msr_on.exe")
        Assert.True(Start(0, 1).WaitForExit(30000))
        Assert.True(MsrOffRan())
    End Sub

    <Fact>
    Public Sub MissingKeyShowsTheErrorThenRunsMsrOffAndEnds()
        Shell("/windows/msr_on.exe")
        ShowsTheErrorThenRunsMsrOffAndEnds(Start())
    End Sub

    <Fact>
    Public Sub PortThatFailsToOpenShowsTheErrorThenRunsMsrOffAndEnds()
        ' A folder named com3 keeps msr_on.exe from making the port.
        Directory.CreateDirectory(Path.Combine(folder, "com3", "x"))
        ShowsTheErrorThenRunsMsrOffAndEnds(Start(1, 1))
    End Sub

    Private Sub ShowsTheErrorThenRunsMsrOffAndEnds(program As Process)
        Assert.True(WindowShown("Ser2Kyb"))
        ' The box may be found before it takes keys, so Return is pressed until the program ends.
        Assert.True(WaitFor(Function()
                                Shell("xdotool search --name ^Ser2Kyb$ windowfocus key Return")
                                Return program.HasExited
                            End Function))
        Assert.True(MsrOffRan())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Shell("kill " & Copies().Replace(vbLf, " ") & "; /windows/msr_off.exe")
        Directory.Delete(folder, True)
    End Sub

End Class
