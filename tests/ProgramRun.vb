Imports System.Diagnostics

''' <summary>
''' RalveRix.exe run as its user runs it, for the tests that drive it through its windows: a copy of
''' bin/ in a folder of the test's own, the program in it as RalveRixTest.exe (its one-copy check
''' counts the processes of its own name, and other processes are named after their runtime, such as
''' the covers, hideos.exe, that other copies started), keys and window names through xdotool.
''' </summary>
Friend Module ProgramRun
    ''' <summary>The X display for the programs started here; Nothing for the one the tests run under.</summary>
    Public Display As String

    ''' <summary>Runs a command and returns its output; one that hasn't ended in 60 s is killed and run again, so that a hung xdotool or cp doesn't hold the whole run.</summary>
    Public Function Run(file As String, args As String, Optional folder As String = Nothing) As String
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If Display IsNot Nothing Then info.EnvironmentVariables("DISPLAY") = Display
        If folder IsNot Nothing Then info.WorkingDirectory = folder
        Dim p = Process.Start(info)
        Dim output = p.StandardOutput.ReadToEndAsync()
        If Not p.WaitForExit(60000) Then p.Kill() : Return Run(file, args, folder)
        Return output.Result.Trim()
    End Function

    ''' <summary>The first window whose name matches pattern, waiting up to seconds; Nothing if none.</summary>
    Public Function Window(pattern As String, Optional seconds As Integer = 0) As String
        Dim clock = Stopwatch.StartNew()
        Do
            Dim id = Run("xdotool", "search --name """ & pattern & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            If id IsNot Nothing OrElse clock.Elapsed.TotalSeconds >= seconds Then Return id
            Threading.Thread.Sleep(500)
        Loop
    End Function

    ''' <summary>The window's name: for the program RalveRix|page|item|fps|song.</summary>
    Public Function Title(window As String) As String
        Return If(window Is Nothing, "", Run("xdotool", "getwindowname " & window))
    End Function

    ''' <summary>
    ''' Presses each key, then waits (up to 8 s) for the window's name to move: a key that comes while the
    ''' program is still between pages or rows is lost, or lands on the wrong row. When the page changes, it
    ''' lets the name settle (stay the same for 2 s, 10 s at most): a new page's name shows before its row,
    ''' and a key pressed on that early name goes by or acts on the new page.
    ''' </summary>
    Public Sub Press(window As String, ParamArray names As String())
        For Each k In names
            Dim before = Shown(window), clock = Stopwatch.StartNew()
            Run("xdotool", "key --window " & window & " " & k)
            Threading.Thread.Sleep(1200)
            Dim row = Shown(window)
            While row = before AndAlso clock.Elapsed.TotalSeconds < 8
                Threading.Thread.Sleep(300)
                row = Shown(window)
            End While
            If row.Split("|"c).ElementAtOrDefault(1) = before.Split("|"c).ElementAtOrDefault(1) Then Continue For
            Dim still = Stopwatch.StartNew(), settle = Stopwatch.StartNew()
            While still.Elapsed.TotalSeconds < 2 AndAlso settle.Elapsed.TotalSeconds < 10
                Threading.Thread.Sleep(300)
                Dim current = Shown(window)
                If current <> row Then row = current : still.Restart()
            End While
        Next
    End Sub

    ''' <summary>
    ''' Presses key until the window's name matches pattern, 8 times at most (a key that comes while a page
    ''' is drawn in goes by), and asserts that it matches. A busy program acts on a key late, so each key
    ''' gets 10 s more to move the name before the next.
    ''' </summary>
    Public Sub Reach(window As String, key As String, pattern As String)
        For tries = 1 To 8
            If Text.RegularExpressions.Regex.IsMatch(Title(window), pattern) Then Exit For
            Dim before = Shown(window), clock = Stopwatch.StartNew()
            Press(window, key)
            While Shown(window) = before AndAlso clock.Elapsed.TotalSeconds < 18
                Threading.Thread.Sleep(500)
            End While
        Next
        Assert.Matches(pattern, Title(window))
    End Sub

    ''' <summary>The count of bright pixels the screen shows in a rectangle.</summary>
    Public Function Lit(x As Integer, y As Integer, width As Integer, height As Integer) As Integer
        Using bmp As New Bitmap(width, height), g = Graphics.FromImage(bmp)
            g.CopyFromScreen(x, y, 0, 0, bmp.Size)
            Return Enumerable.Range(0, width * height).Count(Function(i) bmp.GetPixel(i Mod width, i \ width).GetBrightness() > 0.5)
        End Using
    End Function

    ''' <summary>The window's name up to its row: the frame rate and the song after it change on their own.</summary>
    Private Function Shown(window As String) As String
        Return String.Join("|", Title(window).Split("|"c).Take(3))
    End Function

    ''' <summary>
    ''' A new folder RalveRix&lt;name&gt;… holding a copy of bin/ with RalveRixTest.exe, and its RalveRix.ini
    ''' of the shipped theme and screen size and the given lines.
    ''' </summary>
    Public Function Copy(name As String, settings As String) As String
        Dim built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin"))
        Dim dir = Path.Combine(Path.GetTempPath(), "RalveRix" & name & Guid.NewGuid().ToString("N"))
        Run("cp", "-r """ & built & """ """ & dir & """")
        File.Copy(Path.Combine(dir, "RalveRix.exe"), Path.Combine(dir, "RalveRixTest.exe"))
        File.WriteAllText(Path.Combine(dir, "RalveRix.ini"), "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf & "YRESOLUTION=768" & vbCrLf & settings)
        Return dir
    End Function

    ''' <summary>
    ''' Starts the copy in dir with the given switches, as its user does. The pointer goes to the
    ''' screen's corner, off the lists and the games' windows: Mono's Cursor.Position, which the
    ''' program reads each frame, can loop on a window that goes away under the pointer.
    ''' </summary>
    Public Function Start(dir As String, args As String, Optional home As String = Nothing) As Process
        Run("xdotool", "mousemove 1023 767")
        Dim info As New ProcessStartInfo(Path.Combine(dir, "RalveRix"), "RalveRixTest.exe " & args) With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If Display IsNot Nothing Then info.EnvironmentVariables("DISPLAY") = Display
        If home IsNot Nothing Then info.EnvironmentVariables("HOME") = home
        Return Process.Start(info)
    End Function

    ''' <summary>Waits for the start page's window of the program started; Nothing if it doesn't come.</summary>
    Public Function StartPage(app As Process) As String
        Dim clock = Stopwatch.StartNew()
        Dim found As String = Nothing
        While found Is Nothing AndAlso clock.Elapsed.TotalSeconds < 120 AndAlso Not app.HasExited
            Threading.Thread.Sleep(1000)
            found = Window("^RalveRix\|Start\.\.\|")
        End While
        Return found
    End Function

    ''' <summary>Ends what was started from dir (the program, its cover and log windows, the games) and removes dir.</summary>
    Public Sub EndProgramsIn(dir As String)
        For Each p In Process.GetProcesses()
            Try
                If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(dir) Then p.Kill() : p.WaitForExit(5000)
            Catch
            End Try
        Next
        Run("rm", "-rf """ & dir & """")
    End Sub
End Module
