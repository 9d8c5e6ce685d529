' Launches the selected game through a generated batch file, hides the form while the game runs
' and restores the frontend afterwards. LaunchEmu is entered repeatedly during a shrink animation
' and does the real work only once LeftMenuScale has dropped to -1 or below. It then records play
' statistics, writes DATA\runitgame.bat and runs it through the command shell. A polling loop ends
' the game when the shell's process count falls or when configured exit keys or pad buttons are
' pressed. Audio, window state, timers and input devices are then restored in roughly the reverse
' of the order they were stopped.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Management
Partial Public Class mainform
    Inherits System.Windows.Forms.Form
#Region " Launch Games "
    Sub LaunchEmu()
        '############################################
        'Launches game/emulator here
        '############################################
        Dim zfilename As String
        Dim r As Integer
        ' SendKeysstatus is the exit flag for the advanced-config branch of the wait loop, and
        ' boolkey is the exit flag for the basic branch.
        Dim SendKeysstatus As Boolean = False
        Dim boolkey As Boolean = False
        ' With in-game music off, fade is zeroed here, and BASS itself is freed further down so
        ' the emulator can use the sound device.
        If Emulators(CurEmulator).PlayMusic = False Then fade = 0
        LCDText.PageStatus = LangText.Playing
        LCDText.SongMovie = ""
        ' The name shown on the LCD comes from tmpgamelist on the info page, in service mode and
        ' for list type 700; otherwise it comes from the current row of gamelist.
        If ShowGameInfoPage Or ServiceMode Then
            LCDText.Item = tmpgamelist.GameName
        ElseIf GameListType = 700 And Not GameListType = 8 Then
            LCDText.Item = tmpgamelist.GameName
        Else
            LCDText.Item = gamelist(selectedgame).GameName
        End If
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0

        ' Entry on the first animation frame: when LeftMenuScale is exactly 1 the launch sound
        ' plays and the scale jumps to 0.89.
        If LeftMenuScale = 1 Then
            PlayLaunchWAV()
            LeftMenuScale = 0.89
        End If


        Dim x As Integer
        ' Each call while the scale is above -1 only shrinks it by 0.06 and returns. Starting at
        ' 0.83 after the first call, about 31 more calls pass before one enters with the scale at
        ' or below -1 and goes on to launch.
        If LeftMenuScale > -1 Then
            LeftMenuScale = LeftMenuScale - 0.06
            Exit Sub
        End If
        oldBak = BakSelected.notselected
        ' Errors from this final redraw are ignored so they cannot stop the launch.
        Try
            drawsnaps(False, True, False)
        Catch ex As Exception

        End Try
        Dim t08 As String
        Dim Emu As Integer
        Dim srl2 As String
        Dim srl1 As String
        Dim LinkFile As Boolean
        Emu = CurEmulator
        LoadAdvancedEmuConfig(Emu)
        ' For a normal list, all 251 entries (indices 0 to 250) are marked launched before the
        ' game's own info is loaded.
        If gxenabled Then
            If ShowGameInfoPage Then
            ElseIf GameListType = 700 Then
            Else
                ReusedInt = 0
                Do Until ReusedInt > 250
                    GameExtenderThreadinfos(ReusedInt).StatusLaunched = True
                    ReusedInt = ReusedInt + 1
                Loop
                LoadGameInfoEMU(gamelist(selectedgame).GameInfo, True)
            End If
        End If

        ' The GetKeyState results are discarded.
        GetKeyState(Keys.D2) 'down
        GetKeyState(Keys.D3) 'back
        GetKeyState(Keys.D4) 'left
        GetKeyState(Keys.D5) 'select
        GetKeyState(Keys.D6) 'right
        GetKeyState(Keys.D7) 'up
        ' Reading every virtual-key code from 1 to 255 three times, with message pumping in
        ' between, clears the Win32 "pressed since last call" state. Presses made before launch
        ' then cannot trip the exit checks in the wait loop.
        x = 1
        Do While x <= 3
            Dim i As Integer
            For i = 1 To 255
                r = GetAsyncKeyState(i)
            Next
            System.Windows.Forms.Application.DoEvents()
            x = x + 1
        Loop
        RunningGame = True

        ' Any preview video is stopped and its player is re-created, so nothing keeps playing or
        ' holds the device during the game.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If
        BassLib2.Bass.BASS_ChannelStop(gamemp3stream)
        Try
            BassLib2.Bass.BASS_StreamFree(gamemp3stream)
        Catch ex As Exception

        End Try
        Try
            If Functions.IsPlaying() Then
                Functions.StopVideo()
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            End If
        Catch ex As Exception

        End Try

        Dim iret As Integer
        Dim runcmd As String
        Dim emul As String
        Dim VolumeWasMuted As Integer
        ' Per-game statistics use the section key sanitised rom name + "EMU" + emulator index. For
        ' example, rom "game" on emulator 3 gives "gameEMU3". A stored count of 4 becomes 5, and
        ' the default of 0 gives 1 on the first launch.
        zfilename = ReplaceInvalidChars(gamelist(selectedgame).RomName)
        Dim lastplayed As Date = Now
        Dim timesplayed As Integer = 0
        timesplayed = GameStatsini.ReadInteger(zfilename & "EMU" & Trim(CurEmulator), "TimesPlayed", 0) + 1
        GameStatsini.Write(zfilename & "EMU" & Trim(CurEmulator), "TimesPlayed", Trim(timesplayed))
        GameStatsini.Write(zfilename & "EMU" & Trim(CurEmulator), "LastPlayed", Trim(lastplayed))

        ' ok is True only when the existing GAMES entry has at least one "|" and its first field
        ' converts to True with CBool. An empty entry, or one with no separator, gives False.
        Dim ok As Boolean = False
        Dim splitok As Boolean = False
        Dim inival As String
        inival = Gameini.ReadString("GAMES", zfilename & "EMU" & Trim(CurEmulator), "")
        Dim splits As String()
        If inival = "" Then
            ok = False
        ElseIf Not inival Like "*|*" Then
            ok = False
        Else
            splitok = True
            splits = Split(inival, "|")
            If Not CBool(splits(0)) Then
                ok = False
            Else
                ok = True
            End If
        End If

        ' The entry is rewritten with the same leading flag and fresh fields:
        ' flag|emulator|name|info|rom|category|times played, for example
        ' "True|3|Game|game.zip|game|Arcade|5". Field values come from tmpgamelist on the info
        ' page and from gamelist otherwise.
        If ShowGameInfoPage Then
            If ok Then
                Gameini.Write("GAMES", zfilename & "EMU" & CurEmulator.ToString(), "True|" & CurEmulator.ToString() & "|" & tmpgamelist.GameName & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(zfilename & "EMU" & CurEmulator.ToString(), "TimesPlayed", 0))
            Else
                Gameini.Write("GAMES", zfilename & "EMU" & CurEmulator.ToString(), "False|" & CurEmulator.ToString() & "|" & tmpgamelist.GameName & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(zfilename & "EMU" & CurEmulator.ToString(), "TimesPlayed", 0))
            End If
        Else
            If ok Then
                Gameini.Write("GAMES", zfilename & "EMU" & CurEmulator.ToString(), "True|" & CurEmulator.ToString() & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger(zfilename & "EMU" & CurEmulator.ToString(), "TimesPlayed", 0))
            Else
                Gameini.Write("GAMES", zfilename & "EMU" & CurEmulator.ToString(), "False|" & CurEmulator.ToString() & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger(zfilename & "EMU" & CurEmulator.ToString(), "TimesPlayed", 0))
            End If

        End If
        System.Windows.Forms.Application.DoEvents()
        gameselected = False
        Dim cmdprocess As String
        Dim CommandDrive As String
        ' cmd.exe is used when it exists in the system folder; otherwise command.com is used.
        If File.Exists(GetSystemPath() & "\cmd.exe") Then
            cmdprocess = "cmd.exe"
        Else
            cmdprocess = "command.com"
        End If
        Dim StrmWriteFile As StreamWriter
        ' The batch file is overwritten on every launch.
        StrmWriteFile = System.IO.File.CreateText(Application.StartupPath & "\DATA\runitgame.bat")
        ' The template is lower-cased before substitution, so placeholders match in any case while
        ' substituted paths and names keep their own case.
        t08 = Trim(LCase(Emulators(Emu).Command))
        t08 = Replace(t08, "[romfile]", gamelist(selectedgame).GameInfo)
        t08 = Replace(t08, "[rom]", gamelist(selectedgame).RomName)
        t08 = Replace(t08, "[workingpath]", Emulators(Emu).WorkingPath)
        t08 = Replace(t08, "[snappath]", Emulators(Emu).SnapPath)
        t08 = Replace(t08, "[rompath]", Emulators(Emu).RomPath)
        LinkFile = False
        ' A command that resolves, with quotes removed, to an existing .lnk file is run through
        ' the shortcut's target. Its quotes are stripped because the path is handed to
        ' ShellShortcut.
        If LCase(Strings.Right(Replace(t08, Chr(34), ""), 4)) = ".lnk" Then
            Try
                If System.IO.File.Exists(Replace(t08, Chr(34), "")) Then
                    t08 = Replace(t08, Chr(34), "")
                    LinkFile = True
                End If
            Catch ex As Exception

            End Try
        End If
        ' The first two characters of the working directory (for example "D:" from "D:\Emus\X")
        ' are written as their own line to switch drive, because CD alone does not change the
        ' current drive. CommandDrive is only used in the logged command.
        If LinkFile Then
            ShellLnk = New ShellLink.ShellShortcut(t08)
            StrmWriteFile.WriteLine(Strings.Left(ShellLnk.WorkingDirectory, 2))
            CommandDrive = Strings.Left(ShellLnk.WorkingDirectory, 2)
            StrmWriteFile.WriteLine("CD " & Chr(34) & ShellLnk.WorkingDirectory & Chr(34))
        Else
            StrmWriteFile.WriteLine(Strings.Left(Emulators(Emu).WorkingPath, 2))
            CommandDrive = Strings.Left(Emulators(Emu).WorkingPath, 2)
            StrmWriteFile.WriteLine("CD " & Chr(34) & Emulators(Emu).WorkingPath & Chr(34))
        End If

        ' The before and after commands get the same substitutions as the main command, plus
        ' [emu], which becomes the emulator index.
        srl1 = Trim(LCase(Emulators(Emu).LaunchBefore))

        srl1 = Replace(srl1, "[romfile]", gamelist(selectedgame).GameInfo)
        srl1 = Replace(srl1, "[rom]", gamelist(selectedgame).RomName)
        srl1 = Replace(srl1, "[workingpath]", Emulators(Emu).WorkingPath)
        srl1 = Replace(srl1, "[snappath]", Emulators(Emu).SnapPath)
        srl1 = Replace(srl1, "[rompath]", Emulators(Emu).RomPath)
        srl1 = Replace(srl1, "[emu]", Trim(Emu))

        srl2 = Trim(LCase(Emulators(Emu).LaunchAfter))
        srl2 = Replace(srl2, "[romfile]", gamelist(selectedgame).GameInfo)
        srl2 = Replace(srl2, "[rom]", gamelist(selectedgame).RomName)
        srl2 = Replace(srl2, "[workingpath]", Emulators(Emu).WorkingPath)
        srl2 = Replace(srl2, "[snappath]", Emulators(Emu).SnapPath)
        srl2 = Replace(srl2, "[rompath]", Emulators(Emu).RomPath)
        srl2 = Replace(srl2, "[emu]", Trim(Emu))
        ' In debug mode the batch echoes every command it will run and then stops at PAUSE until a
        ' key is pressed in its visible window.
        If Emulators(Emu).Debug Then
            StrmWriteFile.WriteLine("@echo.")
            StrmWriteFile.WriteLine("@echo " & srl1)
            StrmWriteFile.WriteLine("@echo.")
            If Not Emulators(Emu).AlsoLaunch = "" Then
                StrmWriteFile.WriteLine("@echo.")
                StrmWriteFile.WriteLine("@echo " & Emulators(Emu).AlsoLaunch)
                StrmWriteFile.WriteLine("@echo.")
            End If
            StrmWriteFile.WriteLine("@echo.")
            StrmWriteFile.WriteLine("@echo " & t08)
            StrmWriteFile.WriteLine("@echo.")
            StrmWriteFile.WriteLine("@echo " & srl2)
            StrmWriteFile.WriteLine("@echo.")
        End If
        If Emulators(Emu).Debug Then
            StrmWriteFile.WriteLine("PAUSE")
        End If
        ' Batch order is the before-command, then the game (shortcut target plus its arguments, or
        ' the substituted command), then the after-command.
        StrmWriteFile.WriteLine(srl1)
        If LinkFile Then
            If Not ShellLnk.Arguments.ToString = "" Then
                StrmWriteFile.WriteLine(Chr(34) & ShellLnk.Path & Chr(34) & " " & ShellLnk.Arguments)
            Else
                StrmWriteFile.WriteLine(Chr(34) & ShellLnk.Path & Chr(34))
            End If
        Else
            StrmWriteFile.WriteLine(t08)
        End If
        StrmWriteFile.WriteLine(srl2)
        StrmWriteFile.Flush()
        StrmWriteFile.Close()
        ' runcmd is built only for the log line; the shell actually runs the batch file in emul.
        If LinkFile = False Then
            runcmd = cmdprocess & " /c " & CommandDrive & " " & t08
        Else
            runcmd = cmdprocess & " /c " & CommandDrive & " " & ShellLnk.Path
        End If
        emul = Chr(34) & Application.StartupPath & "\DATA\runitgame.bat" & Chr(34)
        Log("Running: " & runcmd)
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(50)
        System.Threading.Thread.Sleep(50)
        VolumeWasMuted = 0
        Dim VolCtl As VolControl.Class1
        VolCtl = New VolControl.Class1
        ambpos = 0
        ' With in-game music off, the ambience track's position is saved (divided by 1000, later
        ' multiplied back), the streams are stopped and BASS is freed. A saved position of 0 means
        ' the track is not restarted afterwards.
        If Emulators(CurEmulator).PlayMusic = False Then
            If BassLib2.Bass.BASS_ChannelIsActive(AmbMP3) = BassLib2.Bass.PlayingMode.Paused Or BassLib2.Bass.BASS_ChannelIsActive(AmbMP3) = BassLib2.Bass.PlayingMode.Playing Then
                ambpos = BassLib2.Bass.BASS_ChannelGetPosition(AmbMP3) / 1000
            End If
            BassLib2.Bass.BASS_ChannelStop(AmbMP3)
            BassLib2.Bass.BASS_ChannelStop(mp3stream)
            BassLib2.Bass.BASS_Free()
            AmbMP3 = 0
        End If
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()

        System.Windows.Forms.Application.DoEvents()
        ' The window state is saved so it can be restored after the game. In windowed mode the
        ' position is stored as well, and is reapplied by SetWindowPos after the game.
        Dim CurrentWindowState As FormWindowState
        CurrentWindowState = WindowState
        If Windowed Then
            WriteWindowPos()
        End If
        WindowState = FormWindowState.Minimized
        System.Windows.Forms.Application.DoEvents()
        Me.Visible = False

        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        KeyPressStatus = ""
        KeyPressStatusActual = ""

        'playing music..
        If Emulators(CurEmulator).PlayMusic = False Then
            TimerPlayList.Enabled = False
        End If
        Timer1.Enabled = False
        Timer4.Enabled = False

        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        Sleep(50)
        System.Windows.Forms.Application.DoEvents()
        ' The shell window is shown and focused in debug mode so the PAUSE can be answered, and
        ' hidden otherwise. A failed Shell is ignored and leaves iret at 0.
        Try
            If Emulators(Emu).Debug Then
                iret = Shell(cmdprocess & " /c " & emul, AppWinStyle.NormalFocus, False)
            Else
                iret = Shell(cmdprocess & " /c " & emul, vbHide, False)
            End If
        Catch
        End Try
        'check for process check
        Dim className As String
        Dim UBinpr As Integer
        ' iret is the ID of the shell that runs the batch file. UBinpr is the number of same-named
        ' processes minus one. For example, with two cmd processes running UBinpr is 1, and when
        ' ours ends UBound drops to 0. The name is cmdprocess's (under Mono a new process bears its
        ' starter's name until its program runs).
        className = IO.Path.GetFileNameWithoutExtension(cmdprocess)
        UBinpr = UBound(Process.GetProcessesByName(className))
        ' The extra program's path has [apppath] replaced with the startup folder, is lower-cased
        ' and quoted, and is started without waiting. Failures are ignored.
        If Not Emulators(Emu).AlsoLaunch = "" Then
            Log("Also Launching: " & ChrW(34) & Replace(LCase(Emulators(Emu).AlsoLaunch), "[apppath]", Application.StartupPath) & ChrW(34))
            Try
                Shell(ChrW(34) & Trim(Replace(LCase(Emulators(Emu).AlsoLaunch), "[apppath]", Application.StartupPath)) & ChrW(34), AppWinStyle.NormalFocus, False)
            Catch
            End Try
        End If
        ' A wait with no keys to send is a plain delay. With keys, the same wait comes before
        ' APISendKeys. Both are skipped in debug mode.
        If Emulators(Emu).WaitBeforeKeys > 0 And Emulators(Emu).SendKeys = "" Then
            If Not Emulators(Emu).Debug Then
                Sleep(Emulators(Emu).WaitBeforeKeys)
                System.Windows.Forms.Application.DoEvents()
            End If
        End If
        If Not Emulators(Emu).SendKeys = "" Then
            If Not Emulators(Emu).Debug Then
                System.Windows.Forms.Application.DoEvents()
                Try
                    Sleep(Emulators(Emu).WaitBeforeKeys)
                    System.Windows.Forms.Application.DoEvents()
                    APISendKeys(Emulators(Emu).SendKeys, True)
                    System.Windows.Forms.Application.DoEvents()
                    Sleep(100)
                    System.Windows.Forms.Application.DoEvents()
                Catch
                End Try
            End If
        End If
        LCDText.SongMovie = ""
        Sleep(1000)
        If Emulators(Emu).ShowDesktop Then
        End If
        If Emulators(Emu).ShowDesktop Then
        End If

        ' Kills the process started after the previous debug or show-desktop launch; its id is
        ' stored in HideOSProcessID at the end of this method.
        If Emulators(Emu).Debug Or Emulators(Emu).ShowDesktop Then
            Try
                HideOSProcess = Process.GetProcessById(HideOSProcessID)
                HideOSProcess.Kill()
            Catch
            End Try
        End If
        System.Windows.Forms.Application.DoEvents()
        Sleep(500)
        System.Windows.Forms.Application.DoEvents()
        ' For a shortcut, t08 becomes the lower-cased file name of its target, for example
        ' "mame.exe" from "C:\Emus\mame.exe".
        If LinkFile Then
            If InStr(ShellLnk.Path, "\") > 0 Then
                t08 = LCase(Mid(ShellLnk.Path, InStrRev(ShellLnk.Path, "\") + 1))
            Else
                t08 = LCase(ShellLnk.Path)
            End If
            ShellLnk.Dispose()
        End If
        t08 = LCase(t08)
        Dim KeyPressed As String
        ' KeyPressed is the process name used to close the game: the text before ".exe", with
        ' slashes and backslashes removed and then up to 9 leading spaces and 8 leading dots
        ' stripped. For example, "mame.exe -skip" gives "mame".
        If InStr(t08, ".exe") > 0 Then
            KeyPressed = Mid(t08, 1, InStr(t08, ".exe") - 1)
            KeyPressed = Replace(KeyPressed, "/", "")
            KeyPressed = Replace(KeyPressed, "\", "")

            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
        Else
            ' Without ".exe", the first space-separated word is used, for example "mame -skip"
            ' gives "mame". With neither ".exe" nor a space, KeyPressed stays Nothing, which VB
            ' compares equal to "".
            If InStr(Trim(t08), " ") > 0 Then
                KeyPressed = Mid(Trim(t08), 1, InStr(Trim(t08), " ") - 1)
                KeyPressed = Replace(KeyPressed, "/", "")
                KeyPressed = Replace(KeyPressed, "\", "")

                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = " " Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
                If Mid(KeyPressed, 1, 1) = "." Then KeyPressed = Mid(KeyPressed, 2)
            End If
        End If


        KeyPressStatusActual = ""
        KeyPressStatus = ""

        Dim EmuClosed As Boolean
        Dim proc As Process

        ' Each pass handles media keys, sleeps or runs joystick mapping, checks whether the game
        ' has ended, and then checks the exit triggers for the active config mode.
        Do

            ' With in-game music on, Stop or Play/Pause either halts the fade (fade 0,
            ' soundplaying False) while a stream is active and fade is neither 0 nor 6, or sets
            ' soundplaying True and fade 1. Previous and Next stop the MP3 stream only when no
            ' radio station is selected.
            If Emulators(CurEmulator).PlayMusic Then
                If Not GetAsyncKeyState(Keys.MediaStop) = 0 OrElse Not GetAsyncKeyState(Keys.MediaPlayPause) = 0 Then
                    If Not BassLib2.Bass.BASS_ChannelIsActive(mp3stream) = BassLib2.Bass.PlayingMode.Stopped And fade <> 0 And fade <> 6 Then
                        If Not fade = 0 Then
                            fade = 0
                        End If
                        soundplaying = False
                    Else
                        soundplaying = True
                        If Not fade = 1 Then
                            fade = 1
                        End If
                    End If
                End If
                If Not GetAsyncKeyState(Keys.MediaPreviousTrack) = 0 Then
                    min = True
                    If CurrentStation = "" Then
                        BassLib2.Bass.BASS_ChannelStop(mp3stream)
                    End If
                End If
                If Not GetAsyncKeyState(Keys.MediaNextTrack) = 0 Then
                    If CurrentStation = "" Then
                        BassLib2.Bass.BASS_ChannelStop(mp3stream)
                    End If
                End If
            End If

            ' Joystick-to-key mapping needs a fast 15 ms poll; otherwise the loop waits about 800
            ' ms per pass, pumping messages halfway.
            If AdvEmuConfig.Enabled = True And AdvEmuConfig.JoyMappingEnabled = True Then
                Sleep(15)
                JoystickEmu()
            Else
                Sleep(400)
                System.Windows.Forms.Application.DoEvents()
                Sleep(400)
            End If

            ' The game counts as ended when fewer shell processes of that name are running than at
            ' the baseline, or none are. For example, a baseline of 1 falling to 0 ends it, unless
            ' an advanced config lists a Process1 to Process4 name that still has a running
            ' instance.
            If UBound(Process.GetProcessesByName(className)) < UBinpr OrElse UBound(Process.GetProcessesByName(className)) < 0 Then
                EmuClosed = True
                If AdvEmuConfig.Enabled Then
                    If Not AdvEmuConfig.Process1 = "" Then
                        If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process1)) < 0 Then
                            EmuClosed = False
                        End If
                    End If
                    If Not AdvEmuConfig.Process2 = "" Then
                        If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process2)) < 0 Then
                            EmuClosed = False
                        End If
                    End If
                    If Not AdvEmuConfig.Process3 = "" Then
                        If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process3)) < 0 Then
                            EmuClosed = False
                        End If
                    End If
                    If Not AdvEmuConfig.Process4 = "" Then
                        If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process4)) < 0 Then
                            EmuClosed = False
                        End If
                    End If
                End If
                If EmuClosed Then
                    Exit Do
                End If
            End If
            ' In basic mode the key checks below run only when a process name is known and either
            ' key mapping is on or the Media Center check is enabled. Otherwise the pass ends
            ' here.
            If Not AdvEmuConfig.Enabled Then
                If Not Emulators(Emu).MapKeys OrElse KeyPressed = "" Then
                    If Not CheckEhShell Then
                        Continue Do
                    End If
                    If KeyPressed = "" Then
                        Continue Do
                    End If
                End If
                boolkey = False

                Dim p As Process
                ' GetAsyncKeyState is nonzero when Back was pressed since the last call or is
                ' held. The GetKeyState tests mask high-order bits, which are set while the key is
                ' held, so 2+4 (or 2+6 with SlikStik) must be held together.
                If Not GetAsyncKeyState(Keys.BrowserBack) = 0 And Emulators(Emu).MapKeys Then
                    boolkey = True
                    Log("Back Pressed, exiting emulator")
                End If
                If GetKeyState(Keys.D2) And &HF0000000 Then
                    If GetKeyState(Keys.D4) And &HF0000000 Then
                        If Emulators(Emu).MapKeys Then
                            boolkey = True
                            Log("2 & 4 Pressed, exiting emulator")
                        End If
                    End If
                End If

                If EnableSlikStik Then
                    If Emulators(Emu).MapKeys Then
                        If GetKeyState(Keys.D2) And &HF0000000 Then
                            If GetKeyState(Keys.D6) And &HF0000000 Then
                                boolkey = True
                                Log("2 & 6 Pressed, exiting emulator")
                            End If
                        End If
                    End If
                End If
                ' The joystick exit check and the Media Center check are not gated by MapKeys.
                If CheckJoystickExit() Then
                    boolkey = True
                End If

                If CheckEhShell Then
                    If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                        boolkey = True
                        Log("MCE Launched, exiting emulator")
                    End If
                End If
                If Not GetAsyncKeyState(Keys.Escape) = 0 Then
                    If Emulators(Emu).MapKeys Then
                        boolkey = True
                        Log("Escape Pressed, exiting emulator")
                    End If
                End If
                ' The first sweep kills the VPAUTO, DWWIN and DUMPREP helpers. It asks the game
                ' process to close its main window, waits about 1.3 s and then kills it. An
                ' exception aborts the rest of that sweep, which is why a second sweep repeats the
                ' close and kill for any survivors.
                If boolkey Then

                    Try
                    For Each p In System.Diagnostics.Process.GetProcesses
                        proc = p
                        If UCase(proc.ProcessName) = "VPAUTO" Then proc.Kill()
                        If UCase(proc.ProcessName) = "DWWIN" Then proc.Kill()
                        If UCase(proc.ProcessName) = "DUMPREP" Then proc.Kill()
                        If UCase(proc.ProcessName) = UCase(KeyPressed) Then
                            proc.CloseMainWindow()
                            System.Windows.Forms.Application.DoEvents()
                            Sleep(400)
                            System.Windows.Forms.Application.DoEvents()
                            Sleep(400)
                            System.Windows.Forms.Application.DoEvents()
                            Sleep(500)
                            Try
                                proc.Kill()
                                Sleep(500)
                                System.Windows.Forms.Application.DoEvents()
                                Sleep(400)
                            Catch ex As Exception

                            End Try

                        End If
                    Next
                    Catch
                    End Try
                    Sleep(400)
                    System.Windows.Forms.Application.DoEvents()
                    Try

                        For Each p In System.Diagnostics.Process.GetProcesses
                            proc = p
                            If UCase(proc.ProcessName) = UCase(KeyPressed) Then
                                Try
                                    proc.CloseMainWindow()
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(300)
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(300)
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(650)
                                Catch
                                End Try
                                Try
                                    proc.Kill()
                                    Sleep(400)
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(400)
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    Catch
                    End Try
                    Exit Do
                End If
            Else
                ' In advanced mode each exit trigger is enabled by its own setting (MapBack,
                ' MapEscape, MapGamePadExit). Only the Media Center check is always active.
                SendKeysstatus = False

                If CheckEhShell Then
                    If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                        SendKeysstatus = True
                    End If
                End If
                If Not GetAsyncKeyState(Keys.BrowserBack) = 0 Then
                    If AdvEmuConfig.MapBack Then
                        SendKeysstatus = True
                    End If
                End If
                If GetKeyState(Keys.D2) And &HF0000000 Then
                    If AdvEmuConfig.MapBack Then
                        If GetKeyState(Keys.D4) And &HF0000000 Then
                            SendKeysstatus = True
                        End If
                    End If
                End If
                If EnableSlikStik Then
                    If GetKeyState(Keys.D6) And &HF0000000 Then
                        If AdvEmuConfig.MapBack Then
                            If GetKeyState(Keys.D2) And &HF0000000 Then
                                SendKeysstatus = True
                            End If
                        End If
                    End If
                End If

                If Not GetAsyncKeyState(Keys.Escape) = 0 And AdvEmuConfig.MapEscape Then
                    SendKeysstatus = True
                End If
                If AdvEmuConfig.MapGamePadExit Then
                    If CheckJoystickExitAdv() Then
                        SendKeysstatus = True
                    End If

                End If
                If SendKeysstatus Then

                    ' Keys held down by joystick mapping are released before exiting so none stay
                    ' stuck.
                    If AdvEmuConfig.Enabled And AdvEmuConfig.JoyMappingEnabled Then
                        JoystickEmuUp()
                    End If
                    ' When an exit key string is set, each character becomes its Asc code in a
                    ' byte array, so "ab" becomes {97, 98}. The array is sent to the game, and
                    ' after 1.5 s only the helper processes are killed. The guard prevents a ReDim
                    ' to -1 for an empty string.
                    If Not AdvEmuConfig.ExitKey = "" Then
                        Dim myAnsiByteArray() As Byte
                        Dim colAsc As Integer
                        ReDim myAnsiByteArray(Len(AdvEmuConfig.ExitKey) - 1)
                        colAsc = 0
                        For colAsc = 1 To Len(AdvEmuConfig.ExitKey)
                            myAnsiByteArray(colAsc - 1) = Asc(Mid(AdvEmuConfig.ExitKey, colAsc, 1))
                        Next
                        Log("Sending " & AdvEmuConfig.ExitKey & " to emulator")
                        Functions.SendKeysNormal(myAnsiByteArray, AdvEmuConfig.EmuWaitForKey)
                        Sleep(1500)
                        For Each runningProc As Process In System.Diagnostics.Process.GetProcesses
                            If UCase(runningProc.ProcessName) = "VPAUTO" Then runningProc.Kill()
                            If UCase(runningProc.ProcessName) = "DWWIN" Then runningProc.Kill()
                            If UCase(runningProc.ProcessName) = "DUMPREP" Then runningProc.Kill()
                        Next
                    Else
                        ' Without an exit key, the game process and the helpers are closed or
                        ' killed. DUMPREP and DWWIN are handled twice, 150 ms apart, and any
                        ' listed extra process that is still running is closed too.
                        CloseKillProc(KeyPressed, False)
                        CloseKillProc("DUMPREP", True)
                        CloseKillProc("DWWIN", True)
                        CloseKillProc("VPAUTO", True)
                        Sleep(150)
                        CloseKillProc("DUMPREP", True)
                        CloseKillProc("DWWIN", True)
                        If Not AdvEmuConfig.Process1 = "" Then
                            If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process1)) < 0 Then
                                CloseKillProc(AdvEmuConfig.Process1, False)
                            End If
                        End If
                        If Not AdvEmuConfig.Process2 = "" Then
                            If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process2)) < 0 Then
                                CloseKillProc(AdvEmuConfig.Process2, False)
                            End If
                        End If
                        If Not AdvEmuConfig.Process3 = "" Then
                            If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process3)) < 0 Then
                                CloseKillProc(AdvEmuConfig.Process3, False)
                            End If
                        End If
                        If Not AdvEmuConfig.Process4 = "" Then
                            If Not UBound(Process.GetProcessesByName(AdvEmuConfig.Process4)) < 0 Then
                                CloseKillProc(AdvEmuConfig.Process4, False)
                            End If
                        End If
                    End If
                    Sleep(1200)
                    Exit Do
                End If
            End If
        Loop
        Sleep(100)
        System.Windows.Forms.Application.DoEvents()

        ' BASS is re-initialised at 44100 Hz only if it was freed before launch. Ambience restarts
        ' at its saved position only when that position was above 0.
        If Emulators(CurEmulator).PlayMusic = False Then
            BassLib2.Bass.BASS_Init(1, 44100, BassLib2.Bass.Bass_Device.Default, Me.Handle.ToInt32, 0)

            If ambpos > 0 Then
                PlayAmbienceFile()
                BassLib2.Bass.BASS_ChannelSetPosition(AmbMP3, ambpos * 1000)
            End If
        End If
        If SoundOn Then
            LoadSoundFiles()
        End If
        ' A radio station that was selected before launch is restarted from its URL. Music that
        ' was playing fades back in through fade = 1.
        If Emulators(CurEmulator).PlayMusic = False Then
            If CurrentStation <> "" Then
                If Not CurrentStationURL = "" Then
                    PlayStation(CurrentStationURL, False)
                End If
            End If

            If soundplaying Then
                fade = 1
            End If
        End If

        ' In full screen with debug or show-desktop, hideos.exe is started (with "second" for the
        ' secondary display). Its id is kept so the next launch can kill it.
        If Emulators(Emu).Debug Or Emulators(Emu).ShowDesktop Then
            If Not Windowed Then
                If Not DisplayOnSecondary Then
                    HideOSProcessID = Shell(ChrW(34) & Application.StartupPath & "\hideos.exe" & ChrW(34), AppWinStyle.NormalNoFocus, False)
                Else
                    HideOSProcessID = Shell(ChrW(34) & Application.StartupPath & "\hideos.exe" & ChrW(34) & "  second", AppWinStyle.NormalNoFocus, False)
                End If
                Sleep(1600)
                System.Windows.Forms.Application.DoEvents()
            End If
        End If

        System.Windows.Forms.Application.DoEvents()

        Sleep(100)
        System.Windows.Forms.Application.DoEvents()
        ' Window state, visibility and the windowed position are restored before ReInitDDraw
        ' rebuilds the display.
        WindowState = CurrentWindowState
        Me.Visible = True
        System.Windows.Forms.Application.DoEvents()

        If Windowed Then
            SetWindowPos()
        End If
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(100)
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(100)
        ReInitDDraw(False, False, False)


        'force shot change
        curBak = BakSelected.notselectedCur
        LoadEmuBak()
        curBak = BakSelected.emu
        oldBak = BakSelected.notselected

        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(100)
        System.Windows.Forms.Application.DoEvents()

        ' The cursor position is recorded here and recorded again at the end, after input devices
        ' are refreshed.
        OldMousePosx = System.Windows.Forms.Cursor.Position.X
        OldMousePosY = System.Windows.Forms.Cursor.Position.Y

        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(100)

        ' The screen saver is re-enabled only when an attract-mode time is set.
        If AttractModetimer > 0 Then
            ScreenSaver.Enabled = True
        End If
        Timer1.Enabled = True
        Timer4.Enabled = True
        CursorShowTimerCount = 58
        ' The launch sound plays only when LeftMenuScale is exactly 1, so this value does not
        ' trigger it.
        LeftMenuScale = 0.05
        ' -20 is negative, so it can never equal selectedgame, which is always used as an array
        ' index.
        oldselectedgame = -20

        TimerPlayList.Enabled = True
        ' The info page and service mode reload their own game info, because the launch loaded
        ' info only for normal lists.
        If ShowGameInfoPage Then
            LoadGameInfoEMU(tmpgamelist.GameInfo, False)
        ElseIf ServiceMode Then
            LoadGameInfoEMU(tmpgamelist.GameInfo, False)
        End If
        drawsnaps(False, False, False)

        ' RunningGame is cleared only after display and timers are restored, and before the input
        ' devices are refreshed.
        RunningGame = False
        If EnableJoystick Then
            joy.RefreshDevice()
        End If
        TimerPlayList.Enabled = True
        If KeyboardDirectInput Then
            Me.keyboard.RefreshDevice()
        End If

        ' The cursor is hidden again only if it was left shown, and LastMouseShow is reset to
        ' match.
        If LastMouseShow = 1 Then
            System.Windows.Forms.Cursor.Hide()
            LastMouseShow = 0
        End If
        OldMousePosx = System.Windows.Forms.Cursor.Position.X
        OldMousePosY = System.Windows.Forms.Cursor.Position.Y
    End Sub
#End Region 'Launch Games

End Class
