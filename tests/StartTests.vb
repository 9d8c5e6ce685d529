Imports System.Diagnostics
Imports RalveRix.RalveRix

''' <summary>RalveRix.exe and hideos.exe run as their user runs them (under the display xvfb-run gives).</summary>
Public Class StartTests
    <Fact> Public Sub StartsFullScreenWithItsSettingsSkipsTheUpdateUnregisteredAndLeavesOnEscapeWithItsCover()
        ' The program's folder, copied, with a settings file of the test's own named by split words.
        Dim dir = Copy("Start", "")
        Dim settings = Path.Combine(dir, "Test Settings.ini")
        File.WriteAllText(settings, "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf & "YRESOLUTION=768" & vbCrLf & "DisableMAME=True" & vbCrLf & "AutoUpdate=True" & vbCrLf)
        ' An update waiting for this version, which only a registered copy installs.
        Directory.CreateDirectory(Path.Combine(dir, "DATA", "AutoUpdate"))
        File.WriteAllText(Path.Combine(dir, "DATA", "AutoUpdate", "Config.ini"), "[SETTINGS]" & vbCrLf & "Update=True" & vbCrLf & "VERSION=" & mainform.versionnumber & vbCrLf)
        Dim app = Start(dir, "config = """ & settings & """ - quick")
        Try
            Dim window = StartPage(app)
            Assert.NotNull(window)
            Dim log = File.ReadAllText(Path.Combine(dir, "LOG", "log.txt"))
            Assert.Contains("Using Alternate Config: " & settings, log)
            Assert.Contains("Main Loop ran successfully", log)
            Assert.DoesNotContain("Performing Automic Update", log)
            Assert.False(Process.GetProcessesByName("RalveRix").Length = 0)
            ' The window and its cover (hideos.exe) are the screen's size.
            For Each w In {window, ProgramRun.Window("^RalveRixHideOS$", 10)}
                Assert.Matches("Position: 0,0 .*\n *Geometry: 1024x768", Run("xdotool", "getwindowgeometry " & w))
            Next
            Assert.True(CoverRuns(dir))
            Press(window, "Escape")
            Assert.True(app.WaitForExit(30000))
            ' The cover closes once no other RalveRix runs.
            Dim clock = Stopwatch.StartNew()
            While CoverRuns(dir) AndAlso clock.Elapsed.TotalSeconds < 10
                Threading.Thread.Sleep(500)
            End While
            Assert.False(CoverRuns(dir))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    Private Function CoverRuns(dir As String) As Boolean
        Return Run("pgrep", "-f """ & dir & ".hideos\.exe""") <> "" ' started as dir\hideos.exe
    End Function

    <Fact> Public Sub MouseOpensTheHelpPageFromTheToolbarAndRightClickGoesBack()
        Dim dir = Copy("Mouse", "DisableMAME=True")
        Dim app = Start(dir, "-quick")
        Try
            Dim window = StartPage(app)
            ' The loading picture (PictureBox1) stays over the form. The pointer shows the toolbar,
            ' whose help button (classic theme) is at x 195-215, y 10-30; the help page's text
            ' stands left of the start page's menu.
            Assert.Equal(0, Lit(250, 140, 85, 120))
            Click(205, 20, 1)
            Assert.True(Lit(250, 140, 85, 120) > 50)
            Press(window, "BackSpace")
            Assert.Equal(0, Lit(250, 140, 85, 120))
            ' A right click goes back a page.
            Press(window, "Return")
            Assert.StartsWith("RalveRix|Media|", Title(window))
            Click(500, 500, 3)
            Assert.StartsWith("RalveRix|Start..|", Title(window))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    Private Sub Click(x As Integer, y As Integer, button As Integer)
        Run("xdotool", "mousemove " & x & " " & y) : Threading.Thread.Sleep(1000)
        Run("xdotool", "mousedown " & button) : Threading.Thread.Sleep(300)
        Run("xdotool", "mouseup " & button) : Threading.Thread.Sleep(2000)
    End Sub

    <Fact> Public Sub HideOSWordsSetItsFlags()
        ' "close" closes the cover at its first tick, so Main returns.
        ResourcesForm.Main({"quick", "close", "nothemes", "sec"})
        Assert.True(HideOSModule.isquick)
        Assert.True(HideOSModule.dohclose)
        Assert.False(HideOSModule.autoupdate)
        Assert.Equal(" /TASKS=""!themes""", HideOSModule.Tasks)
        Assert.Equal(Screen.AllScreens.Length > 1, HideOSModule.issecond)
    End Sub
End Class
