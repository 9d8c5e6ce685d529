Imports System.Diagnostics
Imports System.Reflection
Imports RalveRix.RalveRix

''' <summary>
''' Screen saver, theme picker, rotation and window mode, LCD text and service mode, as
''' the user drives them, and the idle timer they rest on.
''' </summary>
Public Class ScreenModesTests
    ' The idle timer ticks every 16 seconds and counts 16 a tick, so attract mode is due once the
    ' count reaches AttractModeTimer minutes in seconds; a running game holds it back and clears it.
    <Fact> Public Sub IdleTimerCountsSecondsUpToTheAttractMinutes()
        Dim form = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform))
        Dim tick = Sub() GetType(mainform).GetMethod("RunScreenSaver", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {False})
        AttractModetimer = 1 * 60 : KeyPressTimerCount = 0 : RunningGame = True
        tick() : tick() : tick()
        Assert.Equal(48, KeyPressTimerCount)
        tick()
        Assert.Equal(0, KeyPressTimerCount)
        RunningGame = False
    End Sub

    ' The start page's screen saver row (Games & Apps, StartScreenSaver) plays an attract video through
    ' RunScreenSaver, which needs a MAME list; a key ends it and the list is back.
    <Fact> Public Sub ScreenSaverRowPlaysTheAttractVideoUntilAKey()
        Dim dir = MameTests.Setup("", "pacman|pacman.c||Pac-Man|1980|Namco|vertical|288|joy4way|good")
        Dim attract = Directory.CreateDirectory(Path.Combine(dir, "attract")).FullName
        ' The demo game is drawn from 12000 slots in 35001 tries: with one game in the list no game is found
        ' one time in twenty, and attract mode ends at once; six make that one in some forty million.
        File.WriteAllText(Path.Combine(dir, "DATA", "gamelist.txt"), String.Join(vbCrLf, {"pacman", "puckman", "pacmanf", "pacplus", "mspacman", "hangly"}.Select(Function(rom) rom & "|Pac-Man|Namco|1980|True|Maze|True|V|288|224||||2P alt|0|False|False|joy4way")) & vbCrLf & "FFFF" & vbCrLf)
        MediaTests.WriteAvi(Path.Combine(attract, "demo.avi"), 60)
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), Join({"AttractVideosEnabled=True", "AttractVideosPath=" & attract, "AttractVideosRatio=-1", ""}, vbCrLf))
        Dim app = Start(dir, "-quick")
        Try
            Dim window = StartPage(app)
            Assert.NotNull(window)
            Dim log = Function() File.ReadAllText(Path.Combine(dir, "LOG", "log.txt"))
            ' page|item of the window's name.
            Dim shown = Function() String.Join("|", Title(window).Split("|"c).Skip(1).Take(2))
            Reach(window, "Down", "^RalveRix\|[^|]*\|More Games & Programs\|")
            Reach(window, "Return", "^RalveRix\|[^|]*\|Themes\|")
            Reach(window, "Down", "^RalveRix\|[^|]*\|StartScreenSaver\|")
            For tries = 1 To 3
                If log().Contains("Starting Attract Mode") Then Exit For
                Press(window, "Return")
                Until(Function() log().Contains("Starting Attract Mode"), 5)
            Next
            Assert.True(Until(Function() log().Contains("Playing: " & Path.Combine(attract, "demo.avi")), 20), "attract video")
            Press(window, "Escape")
            Assert.True(Until(Function() log().Contains("Keypress detected exiting attract mode"), 10), "key ends attract mode")
            Assert.True(Until(Function() shown() = "Games & Apps|StartScreenSaver", 20), "list back")
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    Private Shared Function Until(test As Func(Of Boolean), seconds As Integer) As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not test()
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(500)
        End While
        Return True
    End Function

    ''' <summary>The hideos.exe processes of the program in folder.</summary>
    Private Shared Function Covers(folder As String) As Integer()
        Dim found As New List(Of Integer)
        For Each p In Directory.GetDirectories("/proc")
            Try
                Dim line = File.ReadAllText(Path.Combine(p, "cmdline"))
                If line.Contains(folder) AndAlso line.Contains("hideos.exe") Then found.Add(CInt(Path.GetFileName(p)))
            Catch ex As Exception
            End Try
        Next
        Return found.ToArray()
    End Function

    <Fact> Public Sub ServiceModeRotationWindowAndThemePicker()
        Dim dir = Copy("Modes", "")
        ' A second theme with its own colours and pictures (and a preview picture, snap.png).
        Dim theme = Path.Combine(dir, "themes", "Blue - Gold")
        Run("cp", "-r """ & Path.Combine(dir, "themes", "Default - Default") & """ """ & theme & """")
        File.WriteAllText(Path.Combine(theme, "theme.ini"), "[GENERAL]" & vbCrLf & "TextColor=-10496" & vbCrLf & "DisplayBackgroundImage=True" & vbCrLf)
        For Each picture In {"MEDIA/bak.png", "MEDIA/startbak.png", "snap.png"}
            Using b As New Bitmap(64, 48), g = Graphics.FromImage(b)
                g.Clear(Color.Navy)
                b.Save(Path.Combine(theme, picture), Imaging.ImageFormat.Png)
            End Using
        Next
        ' MAME set up in the Windows form the settings check takes (folders named C:\mame and
        ' C:\roms in the working folder; a backslash is doubled on a command line here), one game.
        Run("mkdir", "C:\\mame C:\\roms", dir)
        Run("touch", "C:\\mame\\mame.exe", dir)
        File.WriteAllText(Path.Combine(dir, "DATA", "gamelist.txt"), "pacman|Pac-Man|Namco|1980|True|Maze" & vbCrLf)
        Dim settings = Path.Combine(dir, "RalveRix.ini")
        File.WriteAllText(settings, Join({"[GENERAL]", "THEME=Default - Default", "XRESOLUTION=800", "YRESOLUTION=600", "AllowWindowResize=True",
            "DisableExit=True", "HideRestart=True", "HideShutDown=True", "HideLogOff=True", "HideStandBy=True",
            "MAMEPATH=C:\mame", "MAMEEXE=mame.exe", "ROMPATH=C:\roms", ""}, vbCrLf))
        Dim ini As New IniReader(settings)

        ' A screen of its own.
        Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp -noreset") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Display = ":" & xvfb.StandardOutput.ReadLine().Trim()
        Dim app = Start(dir, "-quick")
        Try
            Dim window = StartPage(app)
            Assert.NotNull(window)
            ' The LCD text in the window title: RalveRix|page|item|fps|song.
            Dim item = Function() Title(window).Split("|"c)(2)
            Dim keys = Sub(names As String) ProgramRun.Press(window, names.Split(" "c))
            ' A key, again while nothing moved (a key can go by unseen while a list is drawn in).
            Dim press = Sub(k As String, done As Func(Of Boolean), what As String)
                            Dim before = item()
                            For tries = 1 To 3
                                keys(k)
                                If Until(done, 5) OrElse item() <> before Then Exit For
                            Next
                            Assert.True(Until(done, 20), what)
                        End Sub
            Dim showing = Function(name As String) New Func(Of Boolean)(Function() item() = name)
            Dim log = Function() File.ReadAllText(Path.Combine(dir, "LOG", "log.txt"))

            ' Service mode: PgUp, PgDn, Left, Up, Vol+ (Alt+Up) shows the hidden Exit row, and again hides it.
            keys("Down Down Down Down Down Down")
            Assert.Equal("News", item())
            keys("Prior Next Left Up alt+Up Down Down Down Down Down Down")
            Assert.Equal("Exit/Shutdown", item())
            keys("Prior Next Left Up alt+Up Down Down Down Down Down Down")
            Assert.Equal("News", item())

            ' Tab turns the screen: RotatePlus90 goes True, 1 (the other way), false.
            For Each turn In {"True", "1", "false"}
                keys("Tab")
                Assert.True(Until(Function() ini.ReadString("GENERAL", "RotatePlus90", "") = turn, 10), "RotatePlus90=" & turn)
            Next
            Assert.Contains("Turning on 16 Bit Colour", log())

            ' Alt+Enter: a window (the cover, hideos.exe, ends), and full screen again (the window's
            ' place kept in [INTERNAL], the cover started).
            Assert.True(Covers(dir).Length > 0)
            keys("alt+Return")
            Assert.True(Until(Function() Covers(dir).Length = 0, 10), "cover ended")
            keys("alt+Return")
            Assert.True(Until(Function() Covers(dir).Length > 0, 10), "cover started")
            Assert.True(ini.ReadInteger("INTERNAL", "windowwidth", 0) >= 640)

            ' The theme picker lists both themes; Enter applies the second.
            keys("Down Down Down Down Down Down Down Down")
            press("Up", showing("More Games & Programs"), "More Games & Programs")
            press("Return", showing("Themes"), "Themes")
            press("Return", showing("[*] Default - Default"), "[*] Default - Default")
            press("Down", showing("Blue - Gold"), "Blue - Gold")
            press("Return", showing("[*] Blue - Gold"), "theme applied")
            Assert.Equal("Blue - Gold", ini.ReadString("GENERAL", "THEME", ""))
            Assert.Contains("Using Theme: Blue - Gold", log())
            Assert.DoesNotContain("ERROR when loading Image", log())

            Assert.False(app.HasExited)
        Finally
            EndProgramsIn(dir)
            xvfb.Kill()
            Display = Nothing
        End Try
    End Sub
End Class
