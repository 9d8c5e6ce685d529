Imports System.Diagnostics
Imports RalveRix.RalveRix

''' <summary>RalveRix.exe and hideos.exe run as their user runs them (under the display xvfb-run gives).</summary>
Public Class StartTests
    <Fact> Public Sub StartsWithItsSettingsSkipsTheUpdateUnregisteredAndLeavesOnEscape()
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
            Press(window, "Escape")
            Assert.True(app.WaitForExit(30000))
        Finally
            EndProgramsIn(dir)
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
