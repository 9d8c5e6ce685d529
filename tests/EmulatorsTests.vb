Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports RalveRix.RalveRix

''' <summary>Other emulators, PC game shortcuts, create snaps, external applications and Daphne.</summary>
Public Class EmulatorsTests
    Private Shared ReadOnly Form As mainform = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "DATA"))
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "LOG"))
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "config", "EMULATORS"))
        Form.ini = New IniReader(Path.GetTempFileName())
        Array.Clear(Emulators, 0, Emulators.Length)
        GetType(mainform).GetField("ValidatedEMUS", Flags).SetValue(Form, False)
        LangText.NoGamesFound = "No Games Found"
    End Sub

    Private Shared Sub [Call](name As String, ParamArray args As Object())
        GetType(mainform).GetMethod(name, Flags).Invoke(Form, args)
    End Sub

    Private Shared Function Names() As String()
        Return Enumerable.Range(1, maxgames).Select(Function(i) gamelist(i).GameName).ToArray()
    End Function

    Private Shared Function Folder(ParamArray files As String()) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "emu" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f In files : File.WriteAllText(Path.Combine(dir, f), "x") : Next
        Return dir
    End Function

    <Fact> Public Sub RomFilterListsTheRomFolderByGameNameAndKeepsTheListAsAMapFile()
        Emulators(7) = New Emulator With {.Enabled = True, .RomPath = Folder("Super Game (USA).smc", "pac_man.smc", "readme.txt").Replace("/", "\"), .RomFilter = "*.smc", .ReplaceUnder = True, .RemoveBrackets = True}
        [Call]("LoadEmu", 7, "", "", "")
        Assert.Equal({"Super Game", "pac man"}, Names().OrderBy(Function(n) n, StringComparer.Ordinal))
        Dim pac = Array.IndexOf(Names(), "pac man") + 1
        Assert.Equal("pac_man", gamelist(pac).RomName)
        Assert.Equal("pac_man.smc", gamelist(pac).GameInfo)
        Assert.Contains("pac_man.smc ""pac man""", File.ReadAllLines(Path.Combine(Application.StartupPath, "DATA", "EMU_7.map")))
        Assert.EndsWith("EMU_7.map", Emulators(7).MapFile)
    End Sub

    <Fact> Public Sub MapFileListIsReadToItsLastLineHidesExcludedFilesAndLoadsTheAdvancedSettings()
        ' A map file in config\ with LF line ends (as the program writes them on this host), both line forms.
        Dim lines = Enumerable.Range(1, 60).Select(Function(i) "game" & i & ".bin ""Game " & i & """").Concat({"zzz.bin|Hidden Game", "last.bin|Last Game"})
        File.WriteAllText(Path.Combine(Application.StartupPath, "config", "testsystem.map"), String.Join(vbLf, lines) & vbLf)
        File.WriteAllText(Path.Combine(Application.StartupPath, "config", "EMULATORS", "testpad.ini"), "[GENERAL]" & vbLf & "Enabled=True" & vbLf & "Process1=gens" & vbLf & "Sleep=5000" & vbLf)
        Form.ini.Write("Emulator_8", "configFile", "testpad")
        Emulators(8) = New Emulator With {.Enabled = True, .RomPath = Folder().Replace("/", "\"), .MapFile = "testsystem", .ExcludedRoms = ";zzz.bin;"}
        [Call]("LoadEmu", 8, "", "", "")
        Assert.Equal(61, maxgames)
        Assert.DoesNotContain("Hidden Game", Names())
        Assert.Equal("last.bin", gamelist(Array.IndexOf(Names(), "Last Game") + 1).GameInfo)
        Assert.Equal("game7", gamelist(Array.IndexOf(Names(), "Game 7") + 1).RomName)
        Assert.True(AdvEmuConfig.Enabled)
        Assert.Equal("gens", AdvEmuConfig.Process1)
        Assert.Equal(1, AdvEmuConfig.Sleep)
    End Sub

    <Fact> Public Sub DaphneListsItsEnabledGames()
        For Each kv In {"Enabled_1=True", "GameName_1=Space Ace", "RomName_1=ace", "GameOptions_1=-fullscreen", "Enabled_2=False", "GameName_2=Off", "Enabled_3=True", "GameName_3=Dragon's Lair", "RomName_3=lair"}
            Form.ini.Write("daphne", kv.Split("="c)(0), kv.Split("="c)(1))
        Next
        [Call]("LoadDaphne")
        Assert.Equal({"Dragon's Lair", "Space Ace"}, Names())
        Assert.Equal({"lair", "ace"}, {gamelist(1).RomName, gamelist(2).RomName})
        Assert.Equal("-fullscreen", gamelist(2).Category)
    End Sub

    ' ---- RalveRix.exe run as its user runs it: a copy of the program's folder, named apart from other copies ----

    ' A Windows shortcut (.lnk): header, LinkInfo with the target as local base path, then the working folder and arguments.
    Private Shared Sub Shortcut(file As String, target As String, workDir As String, args As String)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(&H4C) : w.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray()) : w.Write(&H2 Or &H10 Or &H20 Or &H80) : w.Write(New Byte(51) {})
            Dim base = Encoding.ASCII.GetBytes(target & vbNullChar)
            w.Write(&H1C + 17 + base.Length + 1) : w.Write(&H1C) : w.Write(1) : w.Write(&H1C) : w.Write(&H1C + 17) : w.Write(0) : w.Write(&H1C + 17 + base.Length)
            w.Write(&H11) : w.Write(3) : w.Write(0) : w.Write(&H10) : w.Write(CByte(0)) : w.Write(base) : w.Write(CByte(0))
            For Each s In {workDir, args} : w.Write(CShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s)) : Next
        End Using
    End Sub

    ' Copies bin/, writes the settings ($ = the folder), runs the program and drives it, then checks the folder.
    ' Steps: "keys"; "=pattern" waits for the window title; "*key=pattern" presses key until the title matches;
    ' "@window|line" waits for the game's window, finds line in the batch file written for it (% = the folder with
    ' backslashes), sees the program wait (at once and 5 s later) and ends the game with Esc.
    ' "<" opens the left menu (Left until its first row shows: windowed, x 25-150, y 180-210) and points at that row.
    Private Shared Sub Drive(settings As String, prepare As Action(Of String), check As Action(Of String), ParamArray steps As String())
        Dim dir = Copy("Emus", "")
        prepare(dir)
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), String.Join(vbLf, "DisableMAME=True", "AllowWindowResize=True", "[INTERNAL]", "WINDOWED=True", "WindowWidth=1024", "WindowHeight=768", settings.Replace("$", dir)))
        Dim app = Start(dir, "-quick")
        Try
            Dim main = StartPage(app)
            Assert.NotNull(main)
            Dim clock = Stopwatch.StartNew()
            For Each [step] In steps
                clock.Restart()
                If [step].StartsWith("=") Then
                    While Not RegularExpressions.Regex.IsMatch(Title(main), [step].Substring(1)) AndAlso clock.Elapsed.TotalSeconds < 90 : Thread.Sleep(300) : End While
                    Assert.Matches([step].Substring(1), Title(main))
                ElseIf [step].StartsWith("*") Then
                    Dim parts = [step].Substring(1).Split({"="c}, 2)
                    While Not RegularExpressions.Regex.IsMatch(Title(main), parts(1)) AndAlso clock.Elapsed.TotalSeconds < 90 : Press(main, parts(0)) : End While
                    Assert.Matches(parts(1), Title(main))
                ElseIf [step] = "<" Then
                    For tries = 1 To 3
                        If Lit(25, 180, 125, 30) > 0 Then Exit For
                        Press(main, "Left")
                    Next
                    Assert.True(Lit(25, 180, 125, 30) > 0, "left menu")
                    Run("xdotool", "mousemove --window " & main & " 90 195") : Thread.Sleep(1000)
                ElseIf [step].StartsWith("@") Then
                    Dim parts = [step].Substring(1).Split("|"c)
                    Dim game As String = Nothing
                    While game Is Nothing AndAlso clock.Elapsed.TotalSeconds < 40 : Thread.Sleep(500) : game = Window(parts(0)) : End While
                    Assert.NotNull(game)
                    Assert.Contains(parts(1).Replace("%", dir.Replace("/", "\")), File.ReadAllLines(Path.Combine(dir, "DATA", "runitgame.bat")))
                    Thread.Sleep(1000)
                    Assert.Contains("|Playing:|", Title(main)) ' the program waits while the game runs,
                    Thread.Sleep(5000)
                    Assert.Contains("|Playing:|", Title(main)) ' and still does once its wait for the game has begun
                    Press(game, "Escape")
                Else
                    Press(main, [step].Split(" "c))
                End If
            Next
            Assert.False(app.HasExited)
            check(dir)
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    <Fact> Public Sub EmulatorGameAndShortcutLaunchThroughTheBatchFile()
        ' Emulator 1: its ROM folder through RomFilter, the emulator stand-in as snes9x.exe. Emulator 2: PC games as shortcuts.
        Drive(String.Join(vbLf, "[Emulator_1]", "Enabled=True", "StartPageName=Super Console", "TitleText=Super Console Games", "RomPath=$/emu/roms", "WorkingPath=$/emu",
                "Command=snes9x.exe ""[rompath]\[romfile]""", "RomFilter=*.smc", "SnapPath=$/emu/snaps", "ReplaceUnder=True",
                "[Emulator_2]", "Enabled=True", "StartPageName=PC Games", "TitleText=PC Games", "RomPath=$/pc/links", "WorkingPath=$/pc", "Command=[rompath]\[romfile]", "RomFilter=*.lnk", ""),
            Sub(d)
                For Each f In {"emu/roms", "emu/snaps", "pc/links", "pc/game"} : Directory.CreateDirectory(Path.Combine(d, f)) : Next
                File.Copy(Path.Combine(d, "emulator.exe"), Path.Combine(d, "emu", "snes9x.exe"))
                File.WriteAllText(Path.Combine(d, "emu", "roms", "another_one.smc"), "x")
                File.WriteAllText(Path.Combine(d, "emu", "roms", "readme.txt"), "x")
                File.Copy(Path.Combine(d, "emulator.exe"), Path.Combine(d, "pc", "game", "pcgame.exe"))
                File.WriteAllText(Path.Combine(d, "pc", "game", "level1.dat"), "x")
                Dim game = "C:" & Path.Combine(d, "pc", "game").Replace("/", "\")
                Shortcut(Path.Combine(d, "pc", "links", "Space Quest.lnk"), game & "\pcgame.exe", game, "level1.dat -fullscreen")
            End Sub,
            Sub(d)
                Dim bat = File.ReadAllLines(Path.Combine(d, "DATA", "runitgame.bat"))
                Assert.Equal({"C:", "CD ""C:" & d.Replace("/", "\") & "\pc\game"""}, bat.Take(2))
                Assert.Contains("TimesPlayed=1", File.ReadAllText(Path.Combine(d, "DATA", "gamestats.ini")))
            End Sub,
            "*Return=\|Games\|Super Console\|", "Return", "=\|Super Console Games\|another one\|", "Return Return",
            "@^MAME: another_one|snes9x.exe ""%\emu\roms\another_one.smc""", "=\|Super Console Games\|another one\|",
            "BackSpace BackSpace", "=\|Games\|Super Console\|", "Down", "=\|Games\|PC Games\|", "Return", "=\|PC Games\|Space Quest\|", "Return Return",
            "@^MAME: level1|""C:%\pc\game\pcgame.exe"" level1.dat -fullscreen", "=\|PC Games\|Space Quest\|")
    End Sub

    <Fact> Public Sub DaphneGameAndExternalApplicationsLaunchAndComeBack()
        Drive(String.Join(vbLf, "[daphne]", "UseDaphne=True", "daphnePATH=$/daphne", "daphneEXE=daphne.exe", "daphneOptions=vldp", "Enabled_1=True", "GameName_1=Dragon's Lair", "RomName_1=lair",
                "GameOptions_1=-fullscreen", "[ExternalApplications]", "Enabled_1=True", "Name_1=Notepad", "Path_1=[apppath]\apps", "CMD_1=notepad.exe todo.txt",
                "Enabled_2=True", "Name_2=Broken", "Path_2=[apppath]", "CMD_2=nosuchprogram.exe", ""),
            Sub(d)
                Directory.CreateDirectory(Path.Combine(d, "daphne", "roms"))
                Directory.CreateDirectory(Path.Combine(d, "apps"))
                File.Copy(Path.Combine(d, "emulator.exe"), Path.Combine(d, "daphne", "daphne.exe"))
                Using z = Compression.ZipFile.Open(Path.Combine(d, "daphne", "roms", "lair.zip"), Compression.ZipArchiveMode.Create)
                    z.CreateEntry("lair.bin")
                End Using
                File.Copy(Path.Combine(d, "emulator.exe"), Path.Combine(d, "apps", "notepad.exe"))
                File.WriteAllText(Path.Combine(d, "apps", "todo.txt"), "x")
            End Sub,
            Sub(d) Assert.Contains("TimesPlayed=1", File.ReadAllText(Path.Combine(d, "DATA", "gamestats.ini"))),
            "*Return=\|Games\|Laserdisc Games\|", "Return", "=\|Laserdisc\|Dragon's Lair\|", "Return Return",
            "@^MAME: lair|daphne.exe lair vldp -fullscreen", "=\|Laserdisc\|Dragon's Lair\|",
            "Home", "*Down=\|Start\.\.\|More Games & Programs\|", "Return", "=\|Games & Apps\|Notepad\|", "Return",
            "@^MAME: todo|notepad.exe todo.txt", "=\|Games & Apps\|Notepad\|",
            "Down", "=\|Games & Apps\|Broken\|", "Return", "*Up=\|Games & Apps\|Notepad\|", "=\|Games & Apps\|Notepad\|")
    End Sub

    <Fact> Public Sub CreateSnapsRunsEachGameSavesItsSnapAndComesBack()
        Drive(String.Join(vbLf, "[Emulator_1]", "Enabled=True", "StartPageName=Super Console", "TitleText=Super Console Games", "RomPath=$/emu/roms", "WorkingPath=$/emu",
                "Command=snes9x.exe ""[rompath]\[romfile]""", "RomFilter=*.smc", "SnapPath=$/emu/snaps", ""),
            Sub(d)
                For Each f In {"emu/roms", "emu/snaps"} : Directory.CreateDirectory(Path.Combine(d, f)) : Next
                File.Copy(Path.Combine(d, "emulator.exe"), Path.Combine(d, "emu", "snes9x.exe"))
                For Each g In {"alpha", "beta", "gamma"} : File.WriteAllText(Path.Combine(d, "emu", "roms", g & ".smc"), "x") : Next
            End Sub,
            Sub(d) Assert.Equal({"alpha.png", "beta.png", "gamma.png"}, Directory.GetFiles(Path.Combine(d, "emu", "snaps")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)),
            "*Return=\|Games\|Super Console\|", "Return", "=\|Super Console Games\|alpha\|", "<", "Return", "=\|Create Snaps:", "*Down=\|Yes \(10 Seconds between snaps\)\|", "Return",
            "=^RalveRix\|Creating Snaps:", "=\|Super Console Games\|alpha\|")
    End Sub
End Class
