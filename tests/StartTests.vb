Imports System.Diagnostics
Imports RalveRix.RalveRix

''' <summary>RalveRix.exe and hideos.exe run as their user runs them (under the display xvfb-run gives).</summary>
Public Class StartTests
    Private Shared Function Run(file As String, args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Private Shared Function WindowNamed(pattern As String) As String
        Return Run("xdotool", "search --name """ & pattern & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
    End Function

    <Fact> Public Sub StartsWithItsSettingsReachesTheStartPageAndLeavesOnEscape()
        ' The program's folder, copied, with a settings file of the test's own named by split words.
        Dim built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin"))
        Dim dir = Path.Combine(Path.GetTempPath(), "RalveRixStart" & Guid.NewGuid().ToString("N"))
        Run("cp", "-r """ & built & """ """ & dir & """")
        Dim settings = Path.Combine(dir, "Test Settings.ini")
        File.WriteAllText(settings, "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf & "YRESOLUTION=768" & vbCrLf & "DisableMAME=True" & vbCrLf)
        ' Its own exe name, so no copy left by another test stops it as a second instance.
        File.Copy(Path.Combine(dir, "RalveRix.exe"), Path.Combine(dir, "RalveRixStart.exe"))
        Dim info As New ProcessStartInfo(Path.Combine(dir, "RalveRix"), "RalveRixStart.exe config = """ & settings & """ - quick") With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim app = Process.Start(info)
        Try
            Dim window As String = Nothing
            Dim clock = Stopwatch.StartNew()
            While window Is Nothing AndAlso clock.Elapsed.TotalSeconds < 120 AndAlso Not app.HasExited
                Threading.Thread.Sleep(1000)
                window = WindowNamed("^RalveRix\|Start\.\.\|Multimedia")
            End While
            Assert.NotNull(window)
            Dim log = File.ReadAllText(Path.Combine(dir, "LOG", "log.txt"))
            Assert.Contains("Using Alternate Config: " & settings, log)
            Assert.Contains("Main Loop ran successfully", log)
            Assert.False(Process.GetProcessesByName("RalveRix").Length = 0)
            Run("xdotool", "key --window " & window & " Escape")
            Assert.True(app.WaitForExit(30000))
        Finally
            If Not app.HasExited Then app.Kill()
            For Each p In Process.GetProcesses() ' the program's cover and log windows started from this folder
                Try
                    If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(dir) Then p.Kill()
                Catch
                End Try
            Next
        End Try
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
