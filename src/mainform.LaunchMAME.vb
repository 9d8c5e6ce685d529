' Launches the emulator for the currently selected game, then supervises it until it exits. Each
' call to LaunchSelectedMAMEGame first redraws a launch dialog and returns early while
' LeftMenuScale is still counting down, so the real launch runs only on a later call. After that
' it stops other audio and video, builds command-line options from the user's settings, writes
' DATA\runitgame.bat along one of four paths (the UseModel2 list, UseZinc, the default, or
' UseAdvanceMAME), and updates play statistics. It then hides the form, runs the batch file
' through the command shell and polls the shell process, keys and joystick to decide when to close
' the emulator windows. The gamedone label restores audio, the bezel and the window through
' DoneMAMEDaphneGame unless CreateVideos is set.
#Region "Imports"

Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports Microsoft.DirectX.DirectDraw

#End Region

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region "Module1 - Members"

    ''' <summary>
    ''' Shared form state that this method reads includes selectedgame, gamelist, tmpgamelist,
    ''' GameListType and many option flags. The return at the LeftMenuScale check and the one at
    ''' Created = False are the only exits that skip the gamedone cleanup.
    ''' </summary>
    Private Sub LaunchSelectedMAMEGame()
        ' The returned key states are discarded; these calls only read the number-row keys that
        ' are tested again as exit combinations during play.
        GetKeyState(Keys.D2)
        GetKeyState(Keys.D3)
        GetKeyState(Keys.D4)
        GetKeyState(Keys.D5)
        GetKeyState(Keys.D6)
        GetKeyState(Keys.D7)

        ' Runs on every call, including the early-return calls, so gameselected stays True during
        ' the countdown until it is cleared just before launch.
        gameselected = True
        LCDText.PageStatus = LangText.Playing
        ' The LCD item comes from tmpgamelist for the info page, service mode or GameListType 700,
        ' and from gamelist(selectedgame) otherwise.
        If ShowGameInfoPage Or ServiceMode Or GameListType = 700 Then
            LCDText.Item = tmpgamelist.GameName
        Else
            LCDText.Item = gamelist(selectedgame).GameName
        End If

        Dim sourcearea, destarea As Rectangle
        Dim st1, st2 As String

        ' The source rectangle covers the whole dialog surface. The destination keeps its height
        ' but spans the full screen width, anchored to the bottom edge.
        sourcearea.X = 0
        sourcearea.Y = 0
        sourcearea.Width = surfacedialog.SurfaceDescription.Width
        sourcearea.Height = surfacedialog.SurfaceDescription.Height

        destarea.X = 0
        ' For example, with heightScreen 768 and a dialog 150 pixels high, the dialog is drawn
        ' from y = 618, and the text rows below land at 624, 674, 709 and 744.
        destarea.Y = heightScreen - surfacedialog.SurfaceDescription.Height
        destarea.Width = widthScreen
        destarea.Height = surfacedialog.SurfaceDescription.Height
        ' For GameListType 700 the dialog and its text are not drawn at all; only the LCD text
        ' above is updated.
        If GameListType <> 700 Then
            back.Draw(destarea, surfacedialog, sourcearea, DrawWait Or DrawFlags.KeySource)

            DrawBlackGameText(15, 6 + heightScreen - surfacedialog.SurfaceDescription.Height, LangText.LaaunchingGame & " " & gamelist(selectedgame).RomName)

            ' Types 7 and 60 take the title from tmpgamelist, while the ROM name, year,
            ' manufacturer and category lines always come from gamelist(selectedgame).
            If GameListType <> 7 And GameListType <> 60 Then
                DrawBlackGameText(15, 56 + heightScreen - surfacedialog.SurfaceDescription.Height, VB.Left(gamelist(selectedgame).GameName, 70))
            Else
                DrawBlackGameText(15, 56 + heightScreen - surfacedialog.SurfaceDescription.Height, VB.Left(tmpgamelist.GameName, 70))
            End If

            ' Year and manufacturer are truncated to 50 characters and the title to 70, which
            ' keeps each line inside the dialog width.
            DrawBlackGameText(15, 91 + heightScreen - surfacedialog.SurfaceDescription.Height, VB.Left(gamelist(selectedgame).Year & "  " & gamelist(selectedgame).Manufacturer & "", 50))
            DrawBlackGameText(15, 126 + heightScreen - surfacedialog.SurfaceDescription.Height, gamelist(selectedgame).Category)
        End If

        displaybak = True

        ' The sound plays only on the first call, while LeftMenuScale is still exactly 1.
        If LeftMenuScale = 1 Then PlayLaunchWAV()

        ' Countdown: the first call sets 0.89 and then subtracts 0.06, leaving 0.83, and returns.
        ' Each later call subtracts another 0.06 and returns while the value is above -1. About 32
        ' calls bring it to roughly -1.03, and only the next call goes past this point to launch.
        If LeftMenuScale = 1 Then LeftMenuScale = 0.89
        If LeftMenuScale > -1 Then
            LeftMenuScale = LeftMenuScale - 0.06
            Exit Sub
        End If

        If gxenabled Then
            If ShowGameInfoPage = False Then
                If GameListType <> 700 Then
                    ' Marks entries 0 through 250 of GameExtenderThreadinfos as launched. That is
                    ' 251 entries, so the array must hold at least that many or this loop throws.
                    ReusedInt = 0
                    Do
                        GameExtenderThreadinfos(ReusedInt).StatusLaunched = True
                        ReusedInt += 1
                    Loop Until ReusedInt > 250
                    LoadGameInfo(gamelist(selectedgame).RomName, True)
                End If
            End If
        End If

        Dim cpimage1 As Bitmap

        ' cpimage1 exists only when gxenabled is set. The later code that fills and saves it is
        ' gated on gxenabled too, and gamedone disposes it only when it is not Nothing.
        If gxenabled Then cpimage1 = New Bitmap(1280, 960)
        Try
            ' Any failure while drawing snaps is ignored so that the launch still proceeds.
            drawsnaps(False, True, False)
        Catch
        End Try


        ' The control-panel view is enabled only when CPEnabled is on and controlsini has a
        ' gamename for the ROM or for the game it is a clone of. A failure in displayCPInit later
        ' turns it off again.
        Dim UseThisCP As Boolean = False
        If CPEnabled Then
            If controlsini.ReadString(tmpgamelist.RomName, "gamename", "") <> "" Or controlsini.ReadString(tmpgamelist.CloneOf, "gamename", "") <> "" Then
                UseThisCP = True
            End If
        End If
        ' The game's preview music stream is stopped and freed before launch, so it never plays
        ' over the emulator. A failure while freeing it is ignored.
        BassLib2.Bass.BASS_ChannelStop(gamemp3stream)



        Try
            BassLib2.Bass.BASS_StreamFree(gamemp3stream)
        Catch ex As Exception
        End Try


        ' Ambient music is only paused, not freed, and only when its handle is non-zero.
        If AmbMP3 <> 0 Then
            BassLib2.Bass.BASS_ChannelPause(AmbMP3)
        End If


        ' Both video players are stopped and reinitialised so that neither holds playback during
        ' the game. Resetting oldBak forces the background to be chosen again afterwards.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If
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


        ' st1 builds the options for the standard and ArcadeVGA paths and st2 the options for
        ' UseAdvanceMAME. Both start from the user's configured option strings.
        st1 = MameOptions
        st2 = AdvanceMAMEOptions
        Try
            ' Mode 0 changes nothing. Mode 1 sets fade to 0. Mode 2 appends volume-reduction
            ' switches. Mode 3 does both. Modes 1 and 3 are also the ones that resume the radio
            ' station at gamedone.
            Select Case MAMEAudioMode
                Case 0
                Case 1
                    fade = 0
                Case 3
                    fade = 0
                    st1 = MameOptions & " -vol -32"
                    st2 = AdvanceMAMEOptions & " -sound_volume -40"
                Case 2
                    st1 = MameOptions & " -vol -32"
                    st2 = AdvanceMAMEOptions & " -sound_volume -40"
            End Select
        Catch
        End Try

        ' Video capture forces the default path by clearing UseAdvanceMAME, UseZinc and
        ' UsingArcadeVGA. It also replaces st1 entirely with windowed options, discarding
        ' MameOptions and any volume switches added above.
        If CreateVideos Then
            UseAdvanceMAME = False
            UseZinc = False
            UsingArcadeVGA = False
            st1 = "-window -nomax -notriplebuffer"
        End If


        Application.DoEvents()
        ' Cleared before launch; together with the DoEvents calls this lets pending UI messages
        ' run while gameselected is False.
        gameselected = False


        System.Windows.Forms.Application.DoEvents()

        romname2 = gamelist(selectedgame).RomName


        Dim ArcadeVGADLL As AVGAComObj.AVGAComObj
        Dim stretchalreadysupported As Boolean = False
        Dim tempstretch() As String
        Dim sXResAVGA, sYResAVGA As String
        ' With ArcadeVGA, a positive XRes asks the AVGAComObj object for a mode. Otherwise, when
        ' both vector sizes are positive, those fixed sizes are used. If neither applies,
        ' sXResAVGA and sYResAVGA stay unset for ShellBeforeLaunch.
        If UsingArcadeVGA = True Then
            If gamelist(selectedgame).XRes > 0 Then
                ArcadeVGADLL = New AVGAComObj.AVGAComObj

                ' When the display is rotated, X and Y are swapped and orientation "H" is passed,
                ' so the mode is chosen for the rotated picture.
                If RotatedPlus90 = False Then
                    tempstretch = Split(ArcadeVGADLL.GetAVGAResO(gamelist(selectedgame).XRes, gamelist(selectedgame).Yres, gamelist(selectedgame).Orientation, TryToStretchto256, StretchResToX, StretchResToy), "x")
                Else
                    tempstretch = Split(ArcadeVGADLL.GetAVGAResO(gamelist(selectedgame).Yres, gamelist(selectedgame).XRes, "H", TryToStretchto256, StretchResToX, StretchResToy), "x")
                End If

                ' The returned string is split on "x" and needs at least three parts: width,
                ' height and a stretch flag. For example, "320x240xS" yields "-resolution 320x240
                ' -hwstretch".
                st1 = st1 & " -resolution " & tempstretch(0) & "x" & tempstretch(1)
                sXResAVGA = tempstretch(0)
                sYResAVGA = tempstretch(1)

                stretchalreadysupported = False
                ' A flag other than "S" still allows hardware stretch when the game's exact XRes
                ' by Yres pair appears in stretchres. Otherwise -nohwstretch is added.
                If UCase(tempstretch(2)) = "S" Then
                    st1 = st1 & " -hwstretch"
                Else
                    Dim stretchindex As Integer
                    For stretchindex = 0 To UBound(stretchres)
                        If stretchres(stretchindex).x = gamelist(selectedgame).XRes Then
                            If stretchres(stretchindex).y = gamelist(selectedgame).Yres Then stretchalreadysupported = True
                        End If
                    Next
                    If stretchalreadysupported = False Then
                        st1 = st1 & " -nohwstretch"
                    Else
                        st1 = st1 & " -hwstretch"
                    End If
                End If


                ' The sharp effect is added only in the cases that also received -hwstretch.
                If UseSharp Then
                    If UCase(tempstretch(2)) = "S" Or stretchalreadysupported Then st1 = st1 & " -effect sharp"
                End If
            ElseIf VectorResX > 0 And VectorResY > 0 Then
                ' Vector fallback: the configured VectorResX by VectorResY is passed both to the
                ' emulator and to ShellBeforeLaunch.
                st1 = st1 & " -resolution " & Trim(CStr(VectorResX)) & "x" & Trim(CStr(VectorResY))
                sXResAVGA = Trim(CStr(VectorResX))
                sYResAVGA = Trim(CStr(VectorResY))
            End If
        End If

        ' Artwork switches are added only for vertical games on the default emulator path,
        ' unrotated, and only when st1 has no "-art" or "-noart" text yet. The "-art" search also
        ' matches an existing "-artwork".
        If EnableBezel And CreateVideos = False Then
            If RotatedPlus90 = False Then
                If UCase(gamelist(selectedgame).Orientation) = "V" And UseAdvanceMAME = False And (InStr(LCase(st1), "-art") <= 0 And InStr(LCase(st1), "-noart") <= 0) Then
                    st1 = st1 & " -artwork -artwork_directory artwork"
                End If
            End If

        End If

        ' -ror or -rol is chosen by RotatedFlip and applies to st1 only, so UseAdvanceMAME's st2
        ' never receives it.
        If RotatedPlus90 Then
            If RotatedFlip = False Then
                st1 = st1 & " -ror"
            Else
                st1 = st1 & " -rol"
            End If
        End If
        Dim runbatfullcmd, shortstart, tempdrive, CmdExeRun As String
        tempdrive = ""
        ' save launch command to shell file for execution
        CmdExeRun = ""

        ' Falls back to command.com when cmd.exe is not present in the system folder. The same
        ' shell runs the batch file later.
        If File.Exists(GetSystemPath() & "\cmd.exe") Then
            CmdExeRun = "cmd.exe"
        Else
            CmdExeRun = "command.com"
        End If


        Dim objStreamWriter As StreamWriter
        ' The batch file is recreated on every launch. File.CreateText overwrites it, and the
        ' lines are written in execution order: pre-launch hook, drive change, CD, emulator
        ' command, exit hook.
        objStreamWriter = File.CreateText(Application.StartupPath & "\DATA\runitgame.bat")
        objStreamWriter.WriteLine("@ECHO OFF")

        ' The ArcadeVGA or vector resolution chosen above is handed to the pre-launch hook.
        objStreamWriter.WriteLine(ShellBeforeLaunch(sXResAVGA, sYResAVGA, False))


        Dim IsVector As Boolean = False

        Dim bIsLaserDisk As Boolean
        bIsLaserDisk = False
        Dim newromspath As String = ""

        newromspath = rompath
        ' Only the ROM names in this list take the UseModel2 path. IsVector and bIsLaserDisk are
        ' set only here (and bIsLaserDisk again on the UseZinc path).
        If UseModel2 Then
            Select Case LCase(gamelist(selectedgame).RomName)
                Case "bel", "doab", "dynabb", "dynmcopb", "fvipers", "gunblade", "hotd", "indy500", "lastbexp", "lastbrxa", "pltkidsb", "stcc", "schamp", "sgt24h", "topskatr", "vstriker", "vstrikra", "von", "vonusa", "zerogunj", "zerogun"
                    IsVector = True
                    bIsLaserDisk = True
            End Select
        End If

        If IsVector = True Then


            ' The drive line is written from the first two characters of Model2Path without
            ' checking for a colon, unlike the other paths.
            objStreamWriter.WriteLine(VB.Left(Model2Path, 2))
            tempdrive = VB.Left(Model2Path, 2)
            Dim ModelConfig As IniReader
            ModelConfig = New IniReader(Model2Path & "\" & "emulator.ini")

            ' Each semicolon-separated ROM folder becomes a numbered RomDirs entry in
            ' emulator.ini. For example, "C:\roms;D:\more" writes Dir1=C:\roms and Dir2=D:\more.
            If InStr((rompath), ";") > 0 Then
                Dim splitspaths() As String
                splitspaths = Split(rompath, ";")
                For ReusedInt = 0 To UBound(splitspaths)
                    ModelConfig.Write("RomDirs", "Dir" & Trim(CStr(ReusedInt + 1)), Trim(splitspaths(ReusedInt)))
                Next
            Else
                ModelConfig.Write("RomDirs", "Dir1", Trim(rompath))
            End If

            objStreamWriter.WriteLine("CD " & """" & Model2Path & """")
            Try
                ' m2loader.exe is copied next to the emulator with overwrite on each launch; a
                ' failed copy is ignored.
                File.Copy(Application.StartupPath & "\" & "m2loader.exe", Model2Path & "\" & "m2loader.exe", True)
            Catch ex As Exception
            End Try

            ' The batch file starts m2loader with the ROM name.
            objStreamWriter.WriteLine(StartWaitCMD & "m2loader.exe " & gamelist(selectedgame).RomName)

            ' runbatfullcmd is only written to the log. The command that actually runs is
            ' shortstart, which calls the batch file.
            runbatfullcmd = CmdExeRun & " /c " & tempdrive & " " & StartWaitCMD & Model2Path & "\" & Model2Exe & " " & gamelist(selectedgame).RomName
            shortstart = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"
        ElseIf UseZinc = True And gamelist(selectedgame).Zinc > 0 And gamelist(selectedgame).Zinc < 1000 Then
            If ZincPath Like "?[:]*" Then
                objStreamWriter.WriteLine(VB.Left(ZincPath, 2))
                tempdrive = VB.Left(ZincPath, 2)
            End If

            ' With several ROM folders, the first entry of RomPaths that holds the ROM's zip or
            ' folder is used. If none matches, the whole semicolon list is passed unchanged.
            If InStr(newromspath, ";") > 0 Then
                Dim romindex As Integer
                For romindex = 0 To UBound(RomPaths)
                    If File.Exists(RomPaths(romindex) & "\" & gamelist(selectedgame).RomName & ".zip") Or Directory.Exists(RomPaths(romindex) & "\" & gamelist(selectedgame).RomName) Then
                        newromspath = Trim(RomPaths(romindex))
                        Exit For
                    End If
                Next
            End If

            bIsLaserDisk = True

            objStreamWriter.WriteLine("CD " & """" & ZincPath & """")

            objStreamWriter.WriteLine(StartWaitCMD & ZincEXE & " " & gamelist(selectedgame).Zinc & " --roms-directory=" & """" & newromspath & """" & " " & ZincOptions)


            runbatfullcmd = CmdExeRun & " /c " & tempdrive & " " & StartWaitCMD & ZincPath & "\" & ZincEXE & " " & gamelist(selectedgame).Zinc & " --roms-directory=" & newromspath & " " & ZincOptions

            shortstart = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"
        Else
            ' The Like pattern "?[:]*" matches paths whose second character is a colon, so a
            ' drive-letter line such as "D:" is written before the CD.
            If UseAdvanceMAME = False Then

                If mamepath Like "?[:]*" Then
                    objStreamWriter.WriteLine(VB.Left(mamepath, 2))
                    tempdrive = VB.Left(mamepath, 2)
                End If

                objStreamWriter.WriteLine("CD " & """" & mamepath & """")

                ' The default path always passes -rompath with the full rompath setting plus st1.
                ' UseAdvanceMAME below passes only st2, with no ROM path.
                objStreamWriter.WriteLine(StartWaitCMD & mameexe & " " & gamelist(selectedgame).RomName & " -rompath " & """" & rompath & """" & " " & st1)
                runbatfullcmd = CmdExeRun & " /c " & tempdrive & " " & StartWaitCMD & mamepath & "\" & mameexe & " " & gamelist(selectedgame).RomName & " -rompath " & rompath & " " & st1
                shortstart = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"

            Else 'MAME WRITE COMMAND
                ' write command to bat file to run

                If AdvanceMAMEPath Like "?[:]*" Then
                    objStreamWriter.WriteLine(VB.Left(AdvanceMAMEPath, 2))
                    tempdrive = VB.Left(AdvanceMAMEPath, 2)
                End If

                objStreamWriter.WriteLine("CD " & """" & AdvanceMAMEPath & """")

                objStreamWriter.WriteLine(StartWaitCMD & AdvanceMAMEEXE & " " & gamelist(selectedgame).RomName & " " & st2)

                runbatfullcmd = CmdExeRun & " /c " & tempdrive & " " & StartWaitCMD & AdvanceMAMEPath & "\" & AdvanceMAMEEXE & " " & gamelist(selectedgame).RomName & " " & st2

                shortstart = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"
            End If
        End If

        ' ShellOnExit is evaluated once for the test and once more for the line it writes.
        If ShellOnExit() <> "" Then
            objStreamWriter.WriteLine(ShellOnExit())
        End If
        ' The file is flushed and closed before the shell starts, so the batch file is complete on
        ' disk when it runs.
        objStreamWriter.Flush()
        objStreamWriter.Close()

        Log("Running: " & runbatfullcmd)

        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        Application.DoEvents()
        Threading.Thread.Sleep(50)

        ' Timer1 and Timer4 are stopped before the form is hidden, so their handlers do not run
        ' during the game.
        Timer1.Enabled = False
        Timer4.Enabled = False

        Threading.Thread.Sleep(50)

        Application.DoEvents()
        Application.DoEvents()


        Dim mytime3 As Date
        mytime3 = Now

        Dim templasted As Integer = 0

        ' The play count is kept per ROM in the section "<rom>_MAME". For example, a stored count
        ' of 4 becomes 5, and the GAMES entry below then ends in "||5".
        templasted = GameStatsini.ReadInteger(gamelist(selectedgame).RomName & "_MAME", "TimesPlayed", 0) + 1
        GameStatsini.Write(gamelist(selectedgame).RomName & "_MAME", "TimesPlayed", Trim(CStr(templasted)))
        GameStatsini.Write(gamelist(selectedgame).RomName & "_MAME", "LastPlayed", Trim(CStr(mytime3)))

        ' The count written here is read back from GameStatsini, so it equals the value just
        ' stored.
        Gameini.Write("GAMES", gamelist(selectedgame).RomName & "_MAME", "false|0|" & gamelist(selectedgame).GameName & "||" & gamelist(selectedgame).RomName & "||" & CStr(GameStatsini.ReadInteger(gamelist(selectedgame).RomName & "_MAME", "TimesPlayed", 0)))


        Dim slow As Integer = 0
        Dim v As New VolControl.Class1
        Dim prevstate As FormWindowState
        prevstate = WindowState
        Dim bezelcreated As Boolean = False

        ' The bezel is created under the same conditions as the artwork switch, except that
        ' UseAdvanceMAME is not checked. The result decides whether RestoreBezel runs at gamedone.
        If EnableBezel And CreateVideos = False Then
            If RotatedPlus90 = False Then
                If UCase(gamelist(selectedgame).Orientation) = "V" Then bezelcreated = CreateBezel(gamelist(selectedgame).RomName)
            End If
        End If

        ' prevstate was captured before minimising, so the in-game controls view and
        ' DoneMAMEDaphneGame can restore the same window state.
        If Windowed Then
            WriteWindowPos()
        End If

        WindowState = FormWindowState.Minimized
        Application.DoEvents()
        Visible = False 'change Visible to false
        Application.DoEvents()


        ' The taskbar is hidden only on a full-screen primary display.
        If DisplayOnSecondary = False And Windowed = False Then v.TaskBar(False)

        Application.DoEvents()

        KeyPressStatus = ""
        KeyPressStatusActual = ""

        ' Games on the UseModel2 list restore the desktop display mode first, then wait about 1.7
        ' seconds before starting.
        If IsVector = True Then

            Try
                draw.RestoreDisplayMode()
            Catch ex As Exception
            End Try
            Application.DoEvents()
            Sleep(1500)
            Application.DoEvents()
            Sleep(200)
        End If


        Dim dbgrun As Integer
        ' Shell runs the batch file without waiting and returns the shell's process id. Every
        ' later ProcessRunning check uses that id.
        dbgrun = Shell(CmdExeRun & " /c " & shortstart, AppWinStyle.MaximizedFocus, False, -1)
        Dim shellprocess As String
        shellprocess = System.Diagnostics.Process.GetProcessById(dbgrun).ProcessName
        Sleep(200)
        Dim thisprocessesss As Integer
        thisprocessesss = UBound(System.Diagnostics.Process.GetProcessesByName(shellprocess))

        Application.DoEvents()

        ' About one second of waiting with the message pump running gives the emulator time to
        ' start before the first check.
        Sleep(200)
        Application.DoEvents()
        Sleep(200)
        Application.DoEvents()
        Sleep(200)
        Application.DoEvents()
        Sleep(200)
        Application.DoEvents()
        Sleep(200)
        Application.DoEvents()

        ' Each nested check is another chance to end at gamedone if the shell has already exited;
        ' the loop above adds three more seconds.
        If ProcessRunning(dbgrun) Then 'check started
            Dim mameboxoff As Integer = 0
            Dim iii As Integer
            For iii = 1 To 30
                Sleep(100)
                Application.DoEvents()
            Next


            Application.DoEvents()

            If ProcessRunning(dbgrun) Then 'let processrun

                Application.DoEvents()
                If ProcessRunning(dbgrun) Then 'let processrun
                    Application.DoEvents()

                    ' In video-capture or BYPASS mode, PublicBytes is sent four times per round
                    ' for up to eight rounds of about 0.7 seconds each. The exit combination can
                    ' end this loop early.
                    If CreateVideos = True OrElse IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) Then


                        Dim p As Integer
                        For p = 1 To 8
                            If Not ProcessRunning(dbgrun) Then GoTo gamedone
                            Functions.SendKeys(PublicBytes, True)
                            If Not ProcessRunning(dbgrun) Then GoTo gamedone
                            Functions.SendKeys(PublicBytes, True)
                            If Not ProcessRunning(dbgrun) Then GoTo gamedone
                            Functions.SendKeys(PublicBytes, True)

                            Application.DoEvents()
                            Sleep(100)
                            Application.DoEvents()

                            If Not ProcessRunning(dbgrun) Then GoTo gamedone
                            Functions.SendKeys(PublicBytes, True)
                            Application.DoEvents()
                            Sleep(100)
                            Application.DoEvents()

                            If Not ProcessRunning(dbgrun) Then GoTo gamedone
                            Sleep(500)
                            Application.DoEvents()


                            ' Masking the sign-extended result with &HF0000000 tests the key-down
                            ' bit. AndAlso binds tighter than OrElse, so key 2 with key 4 always
                            ' counts, while key 2 with key 6 counts only when EnableSlikStik is
                            ' set.
                            If CheckJoystickExit() OrElse GetAsyncKeyState(Keys.BrowserBack) OrElse ((GetKeyState(Keys.D2) And &HF0000000) AndAlso ((GetKeyState(Keys.D4) And &HF0000000) OrElse (GetKeyState(Keys.D6) And &HF0000000) AndAlso EnableSlikStik)) OrElse KeyPressStatusActual = "BACK" Then
                                GoTo closeemulator
                            Else
                                If CheckEhShell Then
                                    If UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0 Then GoTo closeemulator
                                End If
                            End If
                        Next

                    End If

                    mameboxoff = 60


                    Application.DoEvents()
                    Sleep(20)
                    Application.DoEvents()


                    If Not ProcessRunning(dbgrun) Then GoTo gamedone

                    ' Outside capture and BYPASS mode, two Enter presses are sent about 40 ms
                    ' apart, each only while the shell is still running.
                    If CreateVideos = False And IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) = False Then
                        System.Windows.Forms.SendKeys.SendWait("{ENTER}")
                    End If

                    Sleep(20)
                    Application.DoEvents()

                    If Not ProcessRunning(dbgrun) Then GoTo gamedone

                    Sleep(20)
                    Application.DoEvents()

                    Application.DoEvents()


                    If Not ProcessRunning(dbgrun) Then GoTo gamedone
                    If CreateVideos = False And IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) = False Then
                        System.Windows.Forms.SendKeys.SendWait("{ENTER}")
                    End If

                    Sleep(20)


                    Application.DoEvents()

                    If Not ProcessRunning(dbgrun) Then GoTo gamedone

                    Sleep(20)
                    Application.DoEvents()


                    Sleep(190)
                    Application.DoEvents()


                    ' Video capture plays a timed key script of SendKeysVideo, SendKeysStart,
                    ' SendKeysStart2, six SendKeysStart3 and a final SendKeysVideo. The waits add
                    ' up to about 34.4 seconds.
                    If CreateVideos Then
                        Sleep(2000)
                        SendKeysVideo(PublicBytes, True)
                        Sleep(4800)
                        SendKeysStart(PublicBytes, True)
                        Sleep(300)
                        SendKeysStart2(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(1700)
                        SendKeysStart3(PublicBytes, True)
                        Sleep(16500)
                        SendKeysVideo(PublicBytes, True)
                        Sleep(600)
                    End If

                    'key flush!!!

                    KeyPressStatusActual = ""
                    ' Clearing both statuses here keeps a "BACK" recorded before or during startup
                    ' from ending the polling loop at once.
                    KeyPressStatus = ""


                    ' A failing displayCPInit disables the controls view for the rest of this game
                    ' instead of aborting the launch.
                    Try
                        If UseThisCP = True Then
                            displayCPInit()
                        End If
                    Catch
                        UseThisCP = False
                    End Try


                    ' The controls image is rendered into the 1280x960 bitmap, saved as
                    ' DATA\cp.png and set as otherimage6 on every GameExtenderThreadinfos entry.
                    ' One retry follows after 111 ms, and a second failure is ignored.
                    If gxenabled = True And UseThisCP = True Then
                        Try
                            displayCP(True, cpimage1)
                            cpimage1.Save(Application.StartupPath & "\DATA\cp.png", System.Drawing.Imaging.ImageFormat.Png)
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage6 = Application.StartupPath & "\DATA\cp.png"
                            Next

                        Catch
                            Sleep(111)
                            Try
                                displayCP(True, cpimage1)
                                cpimage1.Save(Application.StartupPath & "\DATA\cp.png", System.Drawing.Imaging.ImageFormat.Png)
                                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                    GameExtenderThreadinfos(ReusedInt).otherimage6 = Application.StartupPath & "\DATA\cp.png"
                                Next
                            Catch
                            End Try

                        End Try
                    End If

                    ' Polling loop: each pass sleeps about 550 ms. It ends on the exit keys, a
                    ' "BACK" status, a running ehshell when CheckEhShell is set, or immediately
                    ' when CreateVideos is set. An exited shell jumps to gamedone instead.
                    Do
                        If UseThisCP = True Then
                            ' The in-game key hides the emulator windows, shows this form with the
                            ' controls page until a key is pressed, then restores the emulator
                            ' windows.
                            If GetAsyncKeyState(InGameVK) Then

                                slow = 0

                                LCDText.PageStatus = LangText.ViewControls
                                LeftMenuScale = 1


                                Dontredraw = False
                                Application.DoEvents()

                                ' "p" is sent once before hiding the emulator and once after
                                ' restoring it, so the two sends bracket the controls view.
                                APISendKeys("p", False)

                                Sleep(300)
                                ' Index 0 stays empty; matched processes are appended from index
                                ' 1, which is where the restore loop starts.
                                Dim processlist(0) As Process

                                For Each p As Process In System.Diagnostics.Process.GetProcesses()
                                    ' Windows are matched by a lower-cased title containing "mame"
                                    ' followed by the ROM name, a title of "advancemame", or a
                                    ' title starting with "ZiNc".
                                    If LCase(p.MainWindowTitle) Like "*mame*" & gamelist(selectedgame).RomName & "*" Or LCase(p.MainWindowTitle) = "advancemame" Or p.MainWindowTitle Like "ZiNc*" Then
                                        ReDim Preserve processlist(UBound(processlist) + 1)
                                        processlist(UBound(processlist)) = p
                                        ' Win32 CloseWindow minimises rather than closes, and
                                        ' ShowWindow with 0 then hides the window.
                                        CloseWindow(p.MainWindowHandle)
                                        Sleep(200)
                                        ShowWindow(p.MainWindowHandle, 0)
                                        Sleep(200)
                                    End If
                                Next
                                System.Windows.Forms.Application.DoEvents()
                                Sleep(300)
                                Application.DoEvents()

                                Sleep(300)
                                Application.DoEvents()

                                Sleep(30)
                                Visible = True

                                ' Restores the window state saved before launch, and the saved
                                ' position when windowed.
                                WindowState = prevstate
                                Application.DoEvents()

                                Sleep(100)

                                If Windowed = True Then SetWindowPos()

                                Application.DoEvents()
                                Sleep(100)
                                Application.DoEvents()

                                Visible = True


                                Application.DoEvents()
                                Sleep(100)

                                ' DirectDraw surfaces are rebuilt because the emulator may have
                                ' changed the display. After one retry following 2 seconds, a
                                ' failure skips the drawing loop and goes straight to restoring
                                ' the emulator.
                                Try
                                    ReInitDDraw(False, False, False)
                                Catch
                                    Try
                                        Sleep(2000)
                                        ReInitDDraw(False, False, False)
                                    Catch
                                        GoTo outofcp
                                    End Try

                                End Try

                                Application.DoEvents()

                                Visible = True
                                Application.DoEvents()

                                Dim keypresscp As Boolean = False
                                ' Each frame clears the back buffer, draws the controls and the
                                ' game's text, then flips. A drawing exception ends the view.
                                Do
                                    Try
                                        slow = slow + 1

                                        back.ColorFill(0)
                                        displayCP(True, Nothing)
                                        If ArcadeMode Then
                                            DrawGameTextFaded(50, Int((Int(LogoY) + ypos + 12 + largefontoffset) * 1 * 1), tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                        Else
                                            DrawGameTextFaded(50, CInt(Int((Int(LogoY) + ypos + 21) * 1 * 1)) + FontSizeExtra, tmpgamelist.Category & ".  " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                        End If


                                        If ArcadeMode = False Then
                                            DrawGameText(50, Int((Int(LogoY) + ypos + titleoffset) * 1 * 1), Replace(tmpgamelist.GameName, "[\] ", ""), False)

                                        Else
                                            DrawGameText(50, Int((Int(LogoY) + ypos + titleoffset) * 1 * 1), Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                        End If

                                        FlipSurfaces(True)
                                        Application.DoEvents()
                                        Sleep(50)
                                    Catch ex As Exception

                                        Exit Do
                                    End Try

                                    keypresscp = False
                                    ' For the first 44 frames every key's async state is read and
                                    ' discarded, which drains presses queued before the view.
                                    ' After that, any of virtual keys 1 to 150 ends the view. At
                                    ' 50 ms sleeps plus drawing, that is roughly 2.2 seconds or
                                    ' more.
                                    If slow < 45 Then

                                        Dim i As Integer

                                        For i = 1 To 150
                                            GetAsyncKeyState(i)
                                        Next

                                    Else
                                        Dim i As Integer
                                        For i = 1 To 150

                                            If GetAsyncKeyState(i) Then
                                                keypresscp = True
                                            End If
                                        Next
                                    End If
                                Loop Until keypresscp = True Or Created = False

' LeftMenuScale is moved off 1, the value set when the view opened.
outofcp:
                                LeftMenuScale = 0.001


                                Try
                                    Application.DoEvents()
                                    If Windowed = True Then
                                        WriteWindowPos()
                                    End If

                                    WindowState = FormWindowState.Minimized
                                    Application.DoEvents()
                                    Visible = False 'change Visible to false
                                    Application.DoEvents()
                                Catch
                                End Try

                                Dim wndpl2 As WINDOWPLACEMENT
                                wndpl2.showCmd = 3
                                Dim gsgstart As Integer
                                ' Each hidden emulator window is minimised (2), then maximised (3)
                                ' and brought to the foreground so that it takes input again.
                                For gsgstart = 1 To UBound(processlist)
                                    ShowWindow(processlist(gsgstart).MainWindowHandle, 2)
                                    Sleep(250)
                                    ShowWindow(processlist(gsgstart).MainWindowHandle, 3)

                                    SetForegroundWindow(processlist(gsgstart).MainWindowHandle)
                                    BringWindowToTop(processlist(gsgstart).MainWindowHandle)
                                Next

                                ' If the form was destroyed during the view, DoClose is set and
                                ' the method returns without the closing sweep or the gamedone
                                ' cleanup.
                                If Created = False Then DoClose = True : Exit Sub

                                Application.DoEvents()

                                Sleep(300)
                                Application.DoEvents()

                                Sleep(300)
                                Application.DoEvents()


                                APISendKeys("p", False)
                                Application.DoEvents()

                            End If
                        End If
                        ' The media keys stay active during the game. Stop or PlayPause toggles
                        ' between fade 0 with soundplaying False and fade 1 with soundplaying
                        ' True. The toggle goes to fade 0 only while mp3stream is active and fade
                        ' is neither 0 nor 6.
                        Sleep(100)
                        'startstop song in mame
                        If GetAsyncKeyState(Keys.MediaStop) OrElse GetAsyncKeyState(Keys.MediaPlayPause) Then

                            If BassLib2.Bass.BASS_ChannelIsActive(mp3stream) <> BassLib2.Bass.PlayingMode.Stopped AndAlso fade <> 0 AndAlso fade <> 6 Then
                                If fade <> 0 Then
                                    fade = 0
                                End If
                                soundplaying = False
                            Else
                                soundplaying = True
                                If fade <> 1 Then
                                    fade = 1
                                End If
                            End If

                        End If
                        ' Previous track sets min, and both track keys stop mp3stream only when no
                        ' radio station is selected.
                        If GetAsyncKeyState(Keys.MediaPreviousTrack) Then
                            min = True
                            If CurrentStation = "" Then
                                BassLib2.Bass.BASS_ChannelStop(mp3stream)
                            End If
                        End If

                        If GetAsyncKeyState(Keys.MediaNextTrack) Then


                            If CurrentStation = "" Then


                                BassLib2.Bass.BASS_ChannelStop(mp3stream)
                            End If
                        End If
                        Application.DoEvents()
                        Sleep(450)

                        ' An exited shell skips the closing sweep, since there is no emulator left
                        ' to close.
                        If Not ProcessRunning(dbgrun) Then GoTo gamedone

                        ' And binds before Or, so Escape counts only for games on the UseModel2
                        ' list. Because CreateVideos sits in this Or chain, capture mode leaves
                        ' the loop on the first pass and always reaches the closing sweep.
                        If GetAsyncKeyState(&H1B) And IsVector Or CreateVideos Or CheckJoystickExit() OrElse GetAsyncKeyState(Keys.BrowserBack) OrElse ((GetKeyState(Keys.D2) And &HF0000000) AndAlso ((GetKeyState(Keys.D4) And &HF0000000) OrElse (GetKeyState(Keys.D6) And &HF0000000) AndAlso EnableSlikStik)) Then
                            Exit Do
                        End If
                        ' LOOP UNTIL MAME EXITS WHEN EXITED VIA BACK BUTTON
                        If KeyPressStatusActual = "BACK" Then Exit Do
                        ' When CheckEhShell is set, the game is ended as soon as any ehshell
                        ' process exists.
                        If CheckEhShell Then
                            If UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0 Then Exit Do
                        End If
                    Loop

' Every process is scanned and matched with the same title rules as the controls view, plus a
' process named "emulator". A failure on one process is ignored and the scan moves on.
closeemulator:
                    Dim processt As Process
                    For Each processt In Process.GetProcesses()

                        If LCase(processt.MainWindowTitle) Like "*mame*" & gamelist(selectedgame).RomName & "*" Or LCase(processt.MainWindowTitle) = "advancemame" Or LCase(processt.ProcessName) = "emulator" Or processt.MainWindowTitle Like "ZiNc*" Then
                            Try
                                ' The "emulator" process gets a close request, then a kill after
                                ' one second, and every m2loader process is killed as well. A
                                ' further 1.5-second wait follows.
                                If LCase(processt.ProcessName) = "emulator" Then

                                    Try
                                        processt.CloseMainWindow()
                                    Catch
                                    End Try
                                    Sleep(1000)
                                    Try
                                        processt.Kill()
                                    Catch : End Try

                                    Try
                                        Dim t_Process As Process
                                        For Each t_Process In Process.GetProcessesByName("m2loader")
                                            Try
                                                t_Process.Kill()
                                            Catch : End Try
                                        Next t_Process
                                    Catch : End Try

                                    Sleep(1000)
                                    Application.DoEvents()
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(500)
                                    Application.DoEvents()

                                ElseIf processt.MainWindowTitle Like "ZiNc*" Then
                                    ' A ZiNc-titled window's process is killed directly, with no
                                    ' close request first.
                                    processt.Kill()

                                    Sleep(1000)
                                    Application.DoEvents()
                                    System.Windows.Forms.Application.DoEvents()
                                    Sleep(500)
                                    Application.DoEvents()
                                Else
                                    Application.DoEvents()

                                    ' Any other match, except a process named "ralverix", gets a
                                    ' close request and a wait of about 1.1 seconds. Both inner
                                    ' branches do the same thing.
                                    If LCase(processt.ProcessName) <> "ralverix" Then

                                        If LCase(processt.MainWindowTitle) <> "advancemame" Then
                                            processt.CloseMainWindow()
                                            Sleep(1100)
                                            Application.DoEvents()
                                        Else
                                            processt.CloseMainWindow()
                                            Sleep(1100)
                                            Application.DoEvents()

                                        End If
                                    End If

                                End If
                            Catch : End Try
                            Application.DoEvents()
                            Sleep(10)
                        End If

                    Next
                End If


            End If
        End If

' Every path through the launch that does not return early arrives here, whether the game ended by
' itself or was closed above.
gamedone:
        ' Released here because cpimage1 exists only when gxenabled was set.
        If cpimage1 IsNot Nothing Then cpimage1.Dispose()
        If Not CreateVideos Then

            ' The radio station is restarted only for the audio modes that set fade to 0 before
            ' launch, and only when both the station name and its URL are known.
            If MAMEAudioMode = 1 Or MAMEAudioMode = 3 Then
                If CurrentStation <> "" Then
                    If CurrentStationURL <> "" Then
                        PlayStation(CurrentStationURL, False)
                    End If

                End If
            End If


            ' RestoreBezel runs only when CreateBezel reported success for this game.
            If EnableBezel And RotatedPlus90 = False Then
                If UCase(gamelist(selectedgame).Orientation) = "V" Then
                    If bezelcreated = True Then
                        RestoreBezel(gamelist(selectedgame).RomName)
                    End If
                End If
            End If

            ' Receives the window state saved before launch; capture mode skips this cleanup.
            DoneMAMEDaphneGame(prevstate)
        End If

    End Sub

#End Region


End Class
