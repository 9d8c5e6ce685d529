' Launches the selected Daphne game from the front end and waits for it to finish. Early calls
' only animate a launch banner and return. Once the animation is done, the method stops the front
' end's video and audio, updates play statistics in two ini files, and writes a batch file that
' starts the emulator. It then hides the window, frees the audio device and polls until the
' command shell's process count changes or an exit input closes the emulator window. It then
' restores audio and passes the earlier window state to DoneMAMEDaphneGame.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.io
Imports System.Security.Cryptography
Imports VB = Microsoft.VisualBasic
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.DirectInput
Imports System.Math
Imports System.runtime.InteropServices
Imports System.Diagnostics
Imports System.Management
Imports ICSharpCode.SharpZipLib.Zip
Imports AVGAComObj
Imports WMPLib
Imports System.Threading.Thread
Imports RalveRix.BassLib2

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The method relies on form-level state set before it runs: selectedgame, gamelist,
    ''' tmpgamelist, ShowGameInfoPage, ServiceMode and CurEmulator. It is entered repeatedly, and
    ''' LeftMenuScale decides whether a call only animates or goes on to launch.
    ''' </summary>
    Private Sub LaunchSelectedDaphneGame()
        Dim destrect As Rectangle
        Dim srcrect As Rectangle
        Dim command As String
        Dim batcommand As String
        Dim drivelettergame As String
        Dim ehshell As String
        gameselected = True

        ' The whole dialog surface is copied into a strip as wide as the screen along its bottom
        ' edge; for example, heightScreen 768 and a surface 100 high give a destination Y of 668.
        srcrect.X = 0
        srcrect.Y = 0
        srcrect.Width = surfacedialog.SurfaceDescription.Width
        srcrect.Height = surfacedialog.SurfaceDescription.Height
        destrect.X = 0
        destrect.Y = heightScreen - surfacedialog.SurfaceDescription.Height
        destrect.Width = widthScreen
        destrect.Height = surfacedialog.SurfaceDescription.Height
        back.Draw(destrect, surfacedialog, srcrect, DrawWait Or DrawFlags.KeySource)
        DrawBlackGameText(15, 6 + heightScreen - surfacedialog.SurfaceDescription.Height, LangText.LaaunchingGame & " " & gamelist(selectedgame).RomName)
        fade = 0
        ' The second banner line is cut to 70 characters; the info page and service mode take the
        ' name from tmpgamelist instead of the list entry.
        If ShowGameInfoPage = False And ServiceMode = False Then
            DrawBlackGameText(15, 56 + heightScreen - surfacedialog.SurfaceDescription.Height, Strings.Left(gamelist(selectedgame).GameName, 70))
        Else
            DrawBlackGameText(15, 56 + heightScreen - surfacedialog.SurfaceDescription.Height, Strings.Left(tmpgamelist.GameName, 70))
        End If
        LCDText.PageStatus = LangText.Playing
        ' Unlike the banner above, the LCD item also falls back to tmpgamelist when GameListType
        ' is 700.
        If ShowGameInfoPage = True Or ServiceMode = True Or GameListType = 700 Then
            LCDText.Item = tmpgamelist.GameName
        Else
            LCDText.Item = gamelist(selectedgame).GameName
        End If
        'dirty hack to enable normal screen refresh to overwrite message
        displaybak = True
        ' When LeftMenuScale is 1, the launch sound plays and the scale starts at 0.89. Each call
        ' while it is above -1 subtracts 0.06 and returns, so the launch itself runs only after
        ' roughly thirty further calls, once the value reaches -1 or below.
        If LeftMenuScale = 1 Then
            PlayLaunchWAV()
            LeftMenuScale = 0.89
        End If
        If LeftMenuScale > -1 Then
            LeftMenuScale = LeftMenuScale - 0.06
            Exit Sub
        End If
        ' All 251 GameExtenderThreadinfos entries, indexes 0 to 250, are flagged as launched
        ' before the game's info is loaded.
        If gxenabled = True Then
            If ShowGameInfoPage = False Then
                If GameListType <> 700 Then
                    ReusedInt = 0
                    Do While ReusedInt <= 250
                        GameExtenderThreadinfos(ReusedInt).StatusLaunched = True
                        ReusedInt = ReusedInt + 1
                    Loop
                    LoadGameInfoDaphne(gamelist(selectedgame).GameInfo, True)
                End If
            End If
        End If
        ' A failure while drawing snaps is ignored so it cannot stop the launch.
        Try
            drawsnaps(False, True, False)
        Catch

        End Try
        ' A playing preview video is stopped and the player is re-created; oldBak is reset so the
        ' background is chosen again later.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If
        ambpos = 0

        ' The ambience position is saved divided by 1000 and multiplied back when restored. It
        ' stays 0 when nothing was playing or paused, and 0 means no ambience is restarted
        ' afterwards.
        If (Bass.BASS_ChannelIsActive(AmbMP3) = Bass.PlayingMode.Playing Or Bass.BASS_ChannelIsActive(AmbMP3) = Bass.PlayingMode.Paused) Then
            ambpos = Bass.BASS_ChannelGetPosition(AmbMP3) / 1000
        End If

        Call Bass.BASS_ChannelStop(AmbMP3)
        Call Bass.BASS_ChannelStop(gamemp3stream)
        ' The ambience handle is cleared so later code does not act on the stopped channel.
        AmbMP3 = 0
        Try
            If Functions.IsPlaying() Then
                Functions.StopVideo()
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            End If
        Catch
        End Try
        RunningGame = True
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        fade = 0
        ' Statistics are keyed by the sanitised ROM name plus "EMU" plus the emulator; ROM "lair"
        ' with emulator 3 gives section "lairEMU3".
        Dim temp As String = ReplaceInvalidChars(gamelist(selectedgame).RomName)
        Dim timeStarted As DateTime = DateAndTime.Now
        Dim timesPlayed As Integer = GameStatsini.ReadInteger((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", 0)

        timesPlayed += 1
        GameStatsini.Write((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", timesPlayed.ToString)
        GameStatsini.Write((temp & "EMU" & CurEmulator.ToString), "LastPlayed", timeStarted.ToString)

        Dim gamefound As Boolean = False
        Dim gamestring As Boolean = False
        Dim temp2 As String
        ' The GAMES entry is pipe-separated: flag|emulator|name|info|rom|category|timesPlayed. Its
        ' first field is kept as the flag. An empty entry, or one without a pipe, counts as False.
        temp2 = Gameini.ReadString("GAMES", (temp & "EMU" & Trim(CurEmulator)), "")
        If temp2 = "" Then
            gamefound = False
        ElseIf Not temp2 Like "*|*" Then
            gamefound = False
        Else
            gamestring = True
            Dim tempLine As String() = Split(temp2, "|")
            If tempLine(0) = False Then
                gamefound = False
            Else
                gamefound = True
            End If
        End If

        ' The entry is rewritten with the new play count while its flag is preserved. The info
        ' page writes tmpgamelist's fields and the normal list writes the selected entry's fields.
        If ShowGameInfoPage = True Then
            If gamefound = True Then
                Gameini.Write("GAMES", (temp & "EMU" & CurEmulator.ToString), "True|" & CurEmulator.ToString() & "|" & tmpgamelist.GameName & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", 0))
            Else
                Gameini.Write("GAMES", (temp & "EMU" & CurEmulator.ToString), "False|" & CurEmulator.ToString() & "|" & tmpgamelist.GameName & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", 0))
            End If
        Else
            If gamefound = True Then
                Gameini.Write("GAMES", (temp & "EMU" & CurEmulator.ToString), "True|" & CurEmulator.ToString() & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", 0))
            Else
                Gameini.Write("GAMES", (temp & "EMU" & CurEmulator.ToString), "False|" & CurEmulator.ToString() & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger((temp & "EMU" & CurEmulator.ToString), "TimesPlayed", 0))
            End If
        End If

        ' Pumping messages and pausing after gameselected is cleared lets the form repaint before
        ' it is hidden.
        System.Windows.Forms.Application.DoEvents()
        gameselected = False
        System.Windows.Forms.Application.DoEvents()
        Thread.Sleep(200)
        System.Windows.Forms.Application.DoEvents()
        Thread.Sleep(200)
        System.Windows.Forms.Application.DoEvents()

        ' cmd.exe is used when it exists in the system folder, otherwise command.com; the process
        ' watch below depends on this choice.
        If File.Exists(GetSystemPath() & "\cmd.exe") Then
            ehshell = "cmd.exe"
        Else
            ehshell = "command.com"
        End If
        ' The batch file switches to the drive named by the first two characters of DaphnePath,
        ' changes into that folder and runs the emulator with ROM, options and category. For
        ' example, "D:\daphne" yields the lines "D:" and CD "D:\daphne".
        Dim m_FileStream As StreamWriter = File.CreateText((Application.StartupPath & "\DATA\runitgame.bat"))

        m_FileStream.WriteLine("@ECHO OFF")


        m_FileStream.WriteLine(Strings.Left(DaphnePath, 2))
        drivelettergame = Strings.Left(DaphnePath, 2)
        m_FileStream.WriteLine("CD " & Chr(34) & DaphnePath & Chr(34))

        m_FileStream.WriteLine(StartWaitCMD & DaphneExe & " " & gamelist(selectedgame).RomName & " " & DaphneOptions & " " & gamelist(selectedgame).Category)
        m_FileStream.Flush()
        m_FileStream.Close()
        ' batcommand is only written to the log; the game is actually started from the batch file
        ' held in command.
        batcommand = ehshell & " /c " & drivelettergame & " " & StartWaitCMD & DaphnePath & "\" & DaphneExe & " " & gamelist(selectedgame).RomName & " " & DaphneOptions & " " & gamelist(selectedgame).Category
        command = Chr(34) & Application.StartupPath & "\DATA\runitgame.bat" & Chr(34)
        Log("Running: " & batcommand)
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0

        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(50)
        ' Both timers are stopped so the front end does not redraw or react to input while the
        ' game runs.
        Timer1.Enabled = False
        Timer4.Enabled = False
        System.Threading.Thread.Sleep(50)

        Dim reusedint2 As Integer = 0


        Dim VolControl As New VolControl.Class1
        ' The current window state is kept so DoneMAMEDaphneGame can restore it; in windowed mode
        ' the position is saved first.
        Dim previousWindowState As FormWindowState = Me.WindowState
        If Windowed = True Then
            WriteWindowPos()
        End If

        Me.WindowState = FormWindowState.Minimized
        System.Windows.Forms.Application.DoEvents()

        Me.Visible = False
        System.Windows.Forms.Application.DoEvents()

        ' The taskbar is hidden only for full-screen use on the primary display.
        If DisplayOnSecondary = False Then
            If Windowed = False Then
                VolControl.TaskBar(False)
            End If
        End If
        System.Windows.Forms.Application.DoEvents()

        KeyPressStatus = ""
        KeyPressStatusActual = ""
        TimerPlayList.Enabled = False
        Bass.BASS_ChannelStop(mp3stream)
        ' The BASS audio device is released while the game runs; each exit path below calls
        ' BASS_Init again before restarting ambience, sounds and radio.
        Bass.BASS_Free()

        Dim pid As Integer
        ' Shell returns the id of the command shell, not of the emulator, so gamepid holds the
        ' shell's process name and the loop below watches how many processes of that name exist.
        ' The name is ehshell's (under Mono a new process bears its starter's name until its
        ' program runs).
        pid = Shell(ehshell & " /c " & command, AppWinStyle.MaximizedFocus, False, -1)
        Dim gamepid = IO.Path.GetFileNameWithoutExtension(ehshell)

        Sleep(200)
        Dim processcnt As Integer = 1
        ' UBound gives the process count minus one, so two matching processes give 1 and none
        ' gives -1; this is the baseline the loop compares against.
        processcnt = UBound(Process.GetProcessesByName(gamepid))
        Sleep(300)
        LCDText.SongMovie = ""
        System.Windows.Forms.Application.DoEvents()
        Sleep(300)
        System.Windows.Forms.Application.DoEvents()
        Sleep(300)
        System.Windows.Forms.Application.DoEvents()
        ' Two Enter keystrokes go to whichever window has focus, each after a series of pauses.
        System.Windows.Forms.SendKeys.SendWait("{ENTER}")
        Sleep(300)

        System.Windows.Forms.Application.DoEvents()
        Sleep(300)
        System.Windows.Forms.Application.DoEvents()
        Sleep(300)

        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.SendWait("{ENTER}")
        Sleep(300)
        System.Windows.Forms.Application.DoEvents()
        Sleep(20)
        Dim GamePadEnabled As Boolean = False
        GamePadEnabled = False

        ' With USEGAMEPAD on, the loop polls every 10 ms and calls JoystickDpahne. Otherwise it
        ' waits about 800 ms per pass while pumping messages.
        If IsON(ini.ReadString("DAPHNE", "USEGAMEPAD", "FALSE")) Then
            GamePadEnabled = True
        End If
        Do
            KeyPressStatusActual = ""
            KeyPressStatus = ""
            If GamePadEnabled = False Then
                Sleep(400)
                System.Windows.Forms.Application.DoEvents()
                Sleep(400)
                System.Windows.Forms.Application.DoEvents()
            Else
                Sleep(10)
                JoystickDpahne()
            End If
            ' The game counts as ended when the shell process count differs from the baseline or
            ' no such process remains; audio is then set up again before the loop ends.
            If UBound(Process.GetProcessesByName(gamepid)) <> processcnt Or UBound(Process.GetProcessesByName(gamepid)) < 0 Then
                System.Windows.Forms.Application.DoEvents()

                Sleep(500)

                System.Windows.Forms.Application.DoEvents()
                Bass.BASS_Init(1, 44100, 0, Me.Handle.ToInt32, 0)
                If ambpos > 0 Then
                    PlayAmbienceFile()
                    Bass.BASS_ChannelSetPosition(AmbMP3, ambpos * 1000)
                End If
                If SoundOn = True Then
                    LoadSoundFiles()
                End If
                If CurrentStation <> "" And CurrentStationURL <> "" Then
                    PlayStation(CurrentStationURL, False)
                End If
                Exit Do
            End If

            ' Exit inputs are the joystick exit, the browser Back key, key 2 held with 4 (or with
            ' 6 when EnableSlikStik is set), a "BACK" key status, or, when CheckEhShell is set, a
            ' running ehshell process. The &HF0000000 mask tests the high bits that GetKeyState
            ' sets while a key is down.
            If CheckJoystickExit() OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 OrElse ((GetKeyState(Keys.D2) And &HF0000000) <> 0 AndAlso (((GetKeyState(Keys.D4) And &HF0000000) <> 0) OrElse ((GetKeyState(Keys.D6) And &HF0000000) <> 0 AndAlso EnableSlikStik))) _
OrElse KeyPressStatusActual = "BACK" _
OrElse (CheckEhShell = True AndAlso (UBound(Process.GetProcessesByName("ehshell"))) >= 0) Then
                ' Only the first window whose title contains "DAPHNE" in any case is closed, after
                ' which audio is restored and the loop ends. If no title matches, polling simply
                ' continues.
                For Each pr As Process In Process.GetProcesses
                    If UCase(pr.MainWindowTitle) Like "*DAPHNE*" Then
                        System.Windows.Forms.Application.DoEvents()
                        pr.CloseMainWindow()
                        Sleep(500)
                        System.Windows.Forms.Application.DoEvents()
                        Sleep(500)
                        System.Windows.Forms.Application.DoEvents()
                        Bass.BASS_Init(1, 44100, 0, Me.Handle.ToInt32, 0)
                        If ambpos > 0 Then
                            PlayAmbienceFile()
                            Bass.BASS_ChannelSetPosition(AmbMP3, ambpos * 1000)
                        End If
                        If SoundOn = True Then
                            LoadSoundFiles()
                        End If
                        If CurrentStation <> "" And CurrentStationURL <> "" Then
                            PlayStation(CurrentStationURL, False)
                        End If

                        Exit Do
                    End If
                Next

            End If
        Loop
        ' JoystickDpahneUp runs only when the gamepad polling path was in use.
        If GamePadEnabled = True Then
            JoystickDpahneUp()
        End If

        ' Game info is reloaded afterwards only when the launch came from the info page or service
        ' mode.
        If ShowGameInfoPage = True Or ServiceMode = True Then
            LoadGameInfoDaphne(tmpgamelist.GameInfo, False)
        End If

        ' The window state captured before hiding is handed on so the front end can return to it.
        DoneMAMEDaphneGame(previousWindowState)
    End Sub

End Class
