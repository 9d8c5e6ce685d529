Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports RalveRix.RalveRix

''' <summary>Leaving RalveRix: the power rows, the settings they save, and the error exit that shows the log.</summary>
Public Class ExitTests
    Private Shared Function Run(file As String, args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Private Shared Function WindowNamed(pattern As String) As String
        Return Run("xdotool", "search --name """ & pattern & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
    End Function

    ' Starts RalveRix.exe from a copy of the program's folder, with settings made of the shipped
    ' [GENERAL] lines and the given ones.
    Private Shared Function Start(settings As String, ByRef dir As String) As Process
        Dim built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin"))
        dir = Path.Combine(Path.GetTempPath(), "RalveRixExit" & Guid.NewGuid().ToString("N"))
        Run("cp", "-r """ & built & """ """ & dir & """")
        File.WriteAllText(Path.Combine(dir, "RalveRix.ini"), "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf & "YRESOLUTION=768" & vbCrLf & "DisableMAME=True" & vbCrLf & settings)
        Dim info As New ProcessStartInfo(Path.Combine(dir, "RalveRix"), "RalveRix.exe -quick") With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Shared Function WaitFor(pattern As String) As String
        Dim window As String = Nothing
        Dim clock = Stopwatch.StartNew()
        While window Is Nothing AndAlso clock.Elapsed.TotalSeconds < 120
            Threading.Thread.Sleep(1000)
            window = WindowNamed(pattern)
        End While
        Return window
    End Function

    Private Shared Sub Press(window As String, ParamArray names As String())
        For Each k In names
            Run("xdotool", "key --window " & window & " " & k)
            Threading.Thread.Sleep(1200)
        Next
    End Sub

    ' Ends what the test started from the copied folder (RalveRix and the programs it started:
    ' hideos.exe, showlog.exe) and removes the folder.
    Private Shared Sub EndProgramsIn(dir As String)
        For Each p In Process.GetProcesses()
            Try
                If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(dir) Then p.Kill()
            Catch
            End Try
        Next
        Directory.Delete(dir, True)
    End Sub

    <Fact> Public Sub PowerRowsSaveTheSettingsAndAskTheStandInForTheirOption()
        ' The start page's power submenu, shown in service mode, handled by the program's own menu code.
        ' The program logs into LOG beside the running program (here the test host): the folder is
        ' made for the test only.
        Dim logDir = Path.Combine(Application.StartupPath, "LOG")
        Dim madeLog = Not Directory.Exists(logDir)
        Directory.CreateDirectory(logDir)
        Dim form = CType(FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
        form.ini = New IniReader(Path.GetTempFileName())
        ServiceMode = True : SoundOn = False
        Try
            form.loadstartpage(5)
            For Each row In {({"LogOff", "LogOff"}), ({"Shutdown", "ShutDown"}), ({"Restart", "Reboot"})}
                File.Delete(form.ini.Filename)
                GameListType = 8 : gamestage = 5 : KeyPressStatus = "ENTER" : DoClose = False : WindowsController.LastRequest = Nothing
                selectedgame = Array.FindIndex(gamelist, Function(g) g.GameInfo = "-|-" & row(0) & "-|-")
                form.processgamemenu()
                Assert.Equal(row(1), WindowsController.LastRequest)
                Assert.True(DoClose)
                Assert.Equal("8", form.ini.ReadString("INTERNAL", "GameListType").Trim())
            Next
        Finally
            ServiceMode = False : SoundOn = True : DoClose = False
            If madeLog Then Directory.Delete(logDir, True)
        End Try
    End Sub

    <Fact> Public Sub SuspendReturnsToTheProgramAndShutDownSavesTheSettingsAndCloses()
        Dim dir As String = Nothing
        Dim app = Start("", dir)
        Try
            Dim window = WaitFor("^RalveRix\|Start\.\.\|")
            Assert.NotNull(window)
            ' Service mode (PgUp, PgDn, Left, Up, Vol+) shows every power row; the keys leave the
            ' highlight on the last start page row, which opens them: Exit, Log Off, Stand By,
            ' Turn Off, Restart.
            Press(window, "Prior", "Next", "Left", "Up", "alt+Up", "Return", "Down", "Down", "Return")
            Threading.Thread.Sleep(4000)
            Dim log = Path.Combine(dir, "LOG", "log.txt")
            Assert.Contains("Power request (not carried out here): Suspend", File.ReadAllText(log))
            Assert.False(app.HasExited)
            Press(window, "Down", "Down", "Down", "Return")
            Assert.True(app.WaitForExit(30000))
            Assert.Contains("Power request (not carried out here): ShutDown", File.ReadAllText(log))
            Dim settings As New IniReader(Path.Combine(dir, "RalveRix.ini"))
            Assert.Equal("8", settings.ReadString("INTERNAL", "GameListType").Trim())
            Assert.Equal("Default - Default", settings.ReadString("GENERAL", "THEME"))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    <Fact> Public Sub FailingStartShowsTheLogAndCloses()
        ' An enabled emulator without a RomPath makes InitRalveRix fail: ExitWithErrors starts showlog.exe.
        Dim dir As String = Nothing
        Dim app = Start("[Emulator_1]" & vbCrLf & "Enabled=True" & vbCrLf & "StartPageName=Test" & vbCrLf & "TitleText=Test" & vbCrLf, dir)
        Try
            Assert.True(app.WaitForExit(120000))
            Assert.Equal(0, app.ExitCode)
            Assert.Contains("RomPath= Not Set", File.ReadAllText(Path.Combine(dir, "LOG", "log.txt")))
            Assert.NotNull(WaitFor("^RalveRix log$"))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
