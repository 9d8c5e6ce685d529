Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports RalveRix.RalveRix

''' <summary>Leaving RalveRix: the power rows, the settings they save, and the error exit that shows the log.</summary>
Public Class ExitTests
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
        Dim dir = Copy("Exit", "DisableMAME=True" & vbCrLf)
        Dim app = Start(dir, "-quick")
        Try
            Dim window = StartPage(app)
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
        Dim dir = Copy("Exit", "DisableMAME=True" & vbCrLf & "[Emulator_1]" & vbCrLf & "Enabled=True" & vbCrLf & "StartPageName=Test" & vbCrLf & "TitleText=Test" & vbCrLf)
        Dim app = Start(dir, "-quick")
        Try
            Assert.True(app.WaitForExit(120000))
            Assert.Equal(0, app.ExitCode)
            Assert.Contains("RomPath= Not Set", File.ReadAllText(Path.Combine(dir, "LOG", "log.txt")))
            Assert.NotNull(Window("^RalveRix log$", 120))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
