Imports System.Diagnostics
Imports System.Reflection
Imports RalveRix.RalveRix

''' <summary>
''' Screen saver, theme picker, rotation and window mode, LCD text and service mode (issue 15), as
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

    Private Shared display As String

    Private Shared Function Run(file As String, args As String, Optional folder As String = Nothing) As String
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        If display IsNot Nothing Then info.EnvironmentVariables("DISPLAY") = display
        If folder IsNot Nothing Then info.WorkingDirectory = folder
        Dim p = Process.Start(info)
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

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
        Dim built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin"))
        Dim dir = Path.Combine(Path.GetTempPath(), "RalveRixModes" & Guid.NewGuid().ToString("N"))
        Run("cp", "-r """ & built & """ """ & dir & """")
        ' Its own name, so that the program's one-copy check passes beside other copies running.
        File.Copy(Path.Combine(dir, "RalveRix.exe"), Path.Combine(dir, "RalveRixModes.exe"))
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
        ' C:\roms in the working folder; a backslash is doubled on a command line here), one game,
        ' and one attract video: an AVI header of 60 s.
        Run("mkdir", "C:\\mame C:\\roms", dir)
        Run("touch", "C:\\mame\\mame.exe", dir)
        File.WriteAllText(Path.Combine(dir, "DATA", "gamelist.txt"), "pacman|Pac-Man|Namco|1980|True|Maze" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(dir, "attract"))
        Dim avih = {"RIFF", 80, "AVI LIST", 68, "hdrlavih", 56, 40000, 0, 0, 0, 1500, 0, 1, 0, 320, 240, 0, 0, 0, 0}
        Using w As New BinaryWriter(File.Create(Path.Combine(dir, "attract", "demo.avi")))
            For Each part In avih
                If TypeOf part Is String Then w.Write(Text.Encoding.ASCII.GetBytes(CStr(part))) Else w.Write(CInt(part))
            Next
        End Using
        Dim settings = Path.Combine(dir, "RalveRix.ini")
        File.WriteAllText(settings, Join({"[GENERAL]", "THEME=Default - Default", "XRESOLUTION=800", "YRESOLUTION=600", "AllowWindowResize=True",
            "DisableExit=True", "HideRestart=True", "HideShutDown=True", "HideLogOff=True",
            "MAMEPATH=C:\mame", "MAMEEXE=mame.exe", "ROMPATH=C:\roms",
            "AttractVideosEnabled=True", "AttractVideosPath=" & Path.Combine(dir, "attract"), "AttractVideosRatio=-1", ""}, vbCrLf))
        Dim ini As New IniReader(settings)

        ' A screen of its own.
        Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        display = ":" & xvfb.StandardOutput.ReadLine().Trim()
        Dim info As New ProcessStartInfo(Path.Combine(dir, "RalveRix"), "RalveRixModes.exe -quick") With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("DISPLAY") = display
        Dim app = Process.Start(info)
        Try
            Assert.True(Until(Function() app.HasExited OrElse Run("xdotool", "search --name ""^RalveRix\|Start\.\.""") <> "", 120), "start page")
            Assert.False(app.HasExited)
            Dim window = Run("xdotool", "search --name ""^RalveRix\|Start\.\.""")
            ' The LCD text in the window title: RalveRix|page|item|fps|song.
            Dim item = Function() Run("xdotool", "getwindowname " & window).Split("|"c)(2)
            Dim keys = Sub(names As String)
                           For Each k In names.Split(" "c)
                               Run("xdotool", "key --window " & window & " " & k)
                               Threading.Thread.Sleep(600)
                           Next
                       End Sub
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
            If Not app.HasExited Then app.Kill()
            app.WaitForExit()
            For Each id In Covers(dir)
                Process.GetProcessById(id).Kill()
            Next
            xvfb.Kill()
            Run("rm", "-rf """ & dir & """")
            display = Nothing
        End Try
    End Sub
End Class
