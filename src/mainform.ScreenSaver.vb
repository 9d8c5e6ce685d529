' Runs attract mode once the idle counter has run long enough. Each round either plays a random
' video from the configured folder or writes a batch file that starts a random working game from
' the hidden game list in the emulator. While a demo game runs, the method polls the keyboard, the
' joystick and the emulator process. Coin and start keys turn the demo into a real game, and a
' control overlay can then be shown. An idle demo is killed after a set number of minutes, and the
' NewGame label then picks another round. Every exit passes through ForceClose2, which restores
' bezels, audio, window state, timers, DirectDraw surfaces and the saved tmpgamelist.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Management
Imports RalveRix.BassLib2.Bass


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passing OverrideTimer as True skips the idle-time check and the already-running check, so
    ''' attract mode starts at once.
    ''' </summary>
    Private Sub RunScreenSaver(ByVal OverrideTimer As Boolean)

        ' Slot 0 stays empty; the video paths sit in slots 1 to UBound.
        Dim samples As String()
        Dim newsong As String
        Dim key As Integer
        Dim oldkeystate As Integer
        ' Set after a video so that the next round runs a game. It is also set when a credit or a
        ' digit key 3, 5 or 6 is seen, which stops the timeout from killing the game and changes
        ' which inputs end it.
        Dim newgame2 As Boolean = False
        Dim allfinished As Boolean
        Dim GameStartTime As DateTime
        Dim gxbitmap As Bitmap

        ' Nothing runs while a command dialog is open.
        If DialogBox.Enabled = True And DialogBox.DialogInstruction = Diags.Command Then Exit Sub

        ' Saved here so ForceClose2 can restore the window after it was minimised for the
        ' emulator.
        Dim FormState As FormWindowState = WindowState

        ' Each call adds 16 to the idle count. With AttractModetimer at 1600, the hundredth call
        ' without a reset passes the check below.
        KeyPressTimerCount = KeyPressTimerCount + 16


        allfinished = False

        If KeyPressTimerCount < AttractModetimer And OverrideTimer = False Then Exit Sub
        ' A game started by the user counts as activity, so the idle count is cleared instead.
        If RunningGame = True And OverrideTimer = False Then KeyPressTimerCount = 0 : Exit Sub
        Log("Starting Attract Mode")

        If gxenabled = True Then
            ' Drawn into by drawsnaps and displayCP, and saved as cp.png for the
            ' GameExtenderThreadinfos entries.
            gxbitmap = New Bitmap(1280, 960)
        End If
        Dim startupattract As DateTime = Now

        Dim attracktype As Boolean = IsON(ini.ReadString("GENERAL", "AttractVideosEnabled", "false"))
        Dim attractvideopath As String = ini.ReadString("GENERAL", "AttractVideosPath", "")
        ' 0 gives a coin flip, a positive N gives a video after N game rounds, and -1 gives videos
        ' only (see the checks below).
        Dim attractratio As Integer = ini.ReadInteger("GENERAL", "AttractVideosRatio", 0)
        ' Declared before NewGame, so the count carries over between rounds.
        Dim attractcounter As Integer = 0

        ' Restored on the normal exit paths, because the demo overwrites tmpgamelist with the
        ' chosen game.
        Dim gamelistbkup As MameGameList = tmpgamelist

        Try
            If attractvideopath <> "" And attracktype = True And IO.Directory.Exists(attractvideopath) Then
                Dim tempsamples() As String = System.IO.Directory.GetFiles(attractvideopath)
                ' One slot larger than the file count because filling starts at index 1.
                ReDim samples(UBound(tempsamples) + 1)
                Dim tempdim As Integer = 0
                For tcounter As Integer = 0 To UBound(tempsamples)
                    ' Only the last four lowercase characters are compared, so ".mpeg" files match
                    ' through "mpeg". For example, "Intro.AVI" becomes ".avi" and is kept.
                    Select Case (Strings.Right(LCase(tempsamples(tcounter)), 4))
                        Case "mpeg", ".mpg", ".avi"
                            tempdim += 1
                            samples(tempdim) = tempsamples(tcounter)
                    End Select
                Next tcounter
                ' With no matching file, videos are turned off and the trim is skipped.
                If tempdim = 0 Then attracktype = False : GoTo novids
                ' After the trim, UBound(samples) equals the number of videos, which the random
                ' pick at the video step relies on.
                ReDim Preserve samples(tempdim)
            Else
                attracktype = False
            End If
        Catch ex As Exception
            ' Any failure while listing the folder simply disables videos.
            attracktype = False
        End Try
novids:
        ' Minutes an untouched demo game runs before it is closed and replaced.
        Dim timetostart As Integer = ini.ReadInteger("GENERAL", "AtractModeNewGameTimer", 3)


        ' A preview video still running in either player is stopped, and the player is rebuilt so
        ' the attract video or game starts from a fresh player.
        If Functions2.IsPlaying() = 1 Then
            Try
                Functions2.StopVideo()
                Functions2.UninitializeVideoPlayer()
                Functions2.InitializeVideoPlayer()
            Catch
            End Try
            oldBak = BakSelected.notselected
        End If

        If Functions.IsPlaying() = 1 Then
            Try
                Functions.StopVideo()
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            Catch
            End Try

        End If


        Dim cmdpath As String
        ' Prefers cmd.exe when it exists in the system folder; the choice is used to run the batch
        ' file.
        If System.IO.File.Exists(GetSystemPath() & "\cmd.exe") Then
            cmdpath = "cmd.exe"
        Else
            cmdpath = "command.com"
        End If
        If GameListType = ListType.Video Or GameListType = ListType.DVD Then fade = False

        ' Reseeds from the timer on about 30% of calls, so the game order differs between
        ' sessions.
        If Rnd() * 100 < 30 Then Randomize()

' Re-entry point after each video and each timed-out demo. The hidden list is reloaded every
' round.
NewGame:

        hidselected = 0

        Dim rndgame As Integer

        ' The last argument follows the AttractOnlyFavs setting.
        If IsON(ini.ReadString("GENERAL", "AttractOnlyFavs", "False")) = True Then
            LoadGameListHidden("", "", "", True)
        Else
            LoadGameListHidden("", "", "", False)
        End If

        ' An empty list (slot 1 has no rom name) or a disabled emulator ends the call before any
        ' timers are touched.
        If gamelisthidden(1).RomName = "" Or DisableMAME = True Then KeyPressTimerCount = 0 : tmpgamelist = gamelistbkup : gxbitmap?.Dispose() : Exit Sub

        ' Marks a game as running and stops the saver timer and the UI timers, so this method is
        ' not re-entered and the menu does not draw over the demo.
        RunningGame = True
        ScreenSaver.Enabled = False
        Timer1.Enabled = False
        Timer4.Enabled = False
        KeyPressTimerCount = 0

        Dim playedvid As Boolean = False
        Dim pc As Integer = 0

        Do
            ' Int(Rnd()*UBound) gives values from 0 to UBound-1. With UBound 100 that is 0 to 99,
            ' and the check below accepts 1 to 99.
            rndgame = CInt(Int(Rnd() * UBound(gamelisthidden)))
            If rndgame < UBound(gamelisthidden) And rndgame > 0 Then
                If gamelisthidden(rndgame).FullyWorking = True Then


                    ' Names containing "cassette", or "playchoice" followed later by "10", are
                    ' skipped along with games not marked fully working.
                    If Not LCase(gamelisthidden(rndgame).GameName) Like "*cassette*" Then


                        If Not LCase(gamelisthidden(rndgame).GameName) Like "*playchoice*10*" Then
                            hidselected = rndgame
                            Exit Do
                        End If

                    End If
                End If
            End If
            ' After 35000 rejected draws the search gives up and hidselected stays 0.
            pc = pc + 1
        Loop Until pc > 35000

        If hidselected = 0 Then KeyPressTimerCount = 0 : tmpgamelist = gamelistbkup : gxbitmap?.Dispose() : Exit Sub

        If attracktype = True Then
            ' Rnd()*100 is rounded to 0 to 100, and values of 50 and up pick a video, which is
            ' roughly half the time.
            If attractratio = 0 Then
                Dim tmprnd As Integer = CInt(Rnd() * 100)
                If tmprnd >= 50 Then
                    playedvid = True
                End If
            Else
                attractcounter = attractcounter + 1
                ' With a ratio of 2, rounds 1 and 2 run games and round 3 (counter 3 > 2) plays a
                ' video and resets the counter.
                If attractcounter > attractratio Then
                    attractcounter = 0
                    playedvid = True
                End If
            End If
        End If

        If playedvid = False Then newgame2 = False
        ' newgame2 is still True only right after a video, so two ratio-chosen videos never run
        ' back to back. A ratio of -1 bypasses this through the Or in the next check.
        If newgame2 = True Then playedvid = False : newgame2 = False


        If playedvid = True Or (attracktype = True And attractratio = -1) Then
            'play video
            For dorounds As Integer = 1 To 3
                For key = 1 To 255
                    oldkeystate = GetAsyncKeyState(key)
                Next key
            Next dorounds
            Me.Visible = True
            WindowState = FormState
            Application.DoEvents()
            ' The surfaces are rebuilt while the form is visible, before video frames are drawn on
            ' them.
            ReInitDDraw(False, True, False)
            GC.Collect()

            For dorounds As Integer = 1 To 3
                For key = 1 To 255
                    oldkeystate = GetAsyncKeyState(key)
                Next key
            Next dorounds
            newgame2 = True

            Dim usesound As Boolean = True
            ' Audio modes 2 and 3 mute the attract video.
            If AttractModeAudio = 2 Or AttractModeAudio = 3 Then usesound = False

            Try

                ' Rnd()*(UBound-1) is rounded by CInt and then 1 is added, giving 1 to UBound.
                ' With 3 videos, Rnd()*2 lies in [0,2), which rounds to 0, 1 or 2, giving index 1,
                ' 2 or 3.
                Dim newattract As String = samples(CInt(Rnd() * (UBound(samples) - 1)) + 1)


                Functions.ThreadRun(0)
                Functions.OpenVideo(newattract, hdc, usesound)
                description.Clear()
                ' The frame surface takes the back buffer's description but the video's size, and
                ' it is recreated for every video.
                description = back.SurfaceDescription()
                Dim dimensions As New Functions.RECT
                dimensions = Functions.GetVideoSize()
                description.Width = dimensions.width
                description.Height = dimensions.height

                Try
                    surfacesnap2.Dispose()
                    surfacesnap2 = Nothing
                Catch ex As Exception
                End Try

                surfacesnap2 = New Microsoft.DirectX.DirectDraw.Surface(description, draw)

                Try
                Catch ex As Exception
                End Try


                If AttractModeAudio = 2 Or AttractModeAudio = 3 Then

                End If
                VidStop = False
                Log("Playing: " & newattract)
                Functions.StartVideo()
                ' Runs until VideoComplete returns 1, a key or joystick press is seen, or the form
                ' is destroyed.
                While VidStop = False
                    If Me.Created = False Then Exit While
                    If Functions.VideoComplete() = 1 Then VidStop = True
                    For key = 1 To 150
                        ' Escape and BrowserBack are tested on every pass, so they end the video
                        ' even though BrowserBack lies outside the 1 to 150 scan.
                        If GetAsyncKeyState(key) <> 0 Or GetAsyncKeyState(Keys.Escape) <> 0 Or GetAsyncKeyState(Keys.BrowserBack) <> 0 Then

                            ' 65 and 83 are the A and S keys, which, like the media keys, only
                            ' skip songs below and must not end the video.
                            If key <> 65 And key <> 83 And key <> Keys.MediaNextTrack And key <> Keys.MediaPreviousTrack Then
                                Log("Keypress detected exiting attract mode")
                                Try
                                    Functions.StopVideo()
                                    Functions.ThreadRun(1)
                                    Functions.UninitializeVideoPlayer()
                                Catch ex As Exception
                                End Try
                                Try
                                    Functions.InitializeVideoPlayer()
                                Catch ex As Exception

                                End Try
                                ' Goes straight to ForceClose2 because no emulator process exists
                                ' yet to close.
                                GoTo ForceClose2
                            End If

                        End If

                        ' The joystick is checked inside the key scan, up to 150 times per frame.
                        If CheckJoystickAny() = True Then
                            Log("Joystick press detected exiting attract mode")
                            Try
                                Functions.StopVideo()
                                Functions.ThreadRun(1)
                                Functions.UninitializeVideoPlayer()
                            Catch ex As Exception
                            End Try
                            Try
                                Functions.InitializeVideoPlayer()
                            Catch ex As Exception

                            End Try
                            GoTo ForceClose2
                        End If
                    Next key
                    Functions.Update()
                    ' The decoder draws into surfacesnap2 through a GDI device context. The
                    ' context is released before the blit because DirectDraw keeps the surface
                    ' locked while its context is held.
                    hdc = surfacesnap2.GetDc
                    Functions.DrawNewFrame(hdc, description.Width, description.Height, 255)
                    surfacesnap2.ReleaseDc(hdc)
                    ' Stretches the video frame to the full screen size on the back buffer before
                    ' the flip.
                    back.Draw(New Rectangle(0, 0, widthScreen, heightScreen), surfacesnap2, New Rectangle(0, 0, description.Width, description.Height), DrawWait)
                    FlipSurfaces(True)
                    Sleep(7)
                    ' The keys pressed in the window reach the key state through the message loop.
                    Application.DoEvents()
                    ' Previous track or A sets min and newsong. The mp3 stream is stopped only
                    ' when no internet station is current, and the 100 ms sleep keeps one press
                    ' from repeating.
                    If GetAsyncKeyState(Keys.MediaPreviousTrack) <> 0 OrElse GetAsyncKeyState(Keys.A) <> 0 Then

                        min = True
                        newsong = True
                        If CurrentStation = "" Then BASS_ChannelStop(mp3stream)
                        Sleep(100)
                    End If
                    If GetAsyncKeyState(Keys.MediaNextTrack) <> 0 OrElse GetAsyncKeyState(Keys.S) <> 0 Then

                        newsong = True
                        If CurrentStation = "" Then BASS_ChannelStop(mp3stream)
                        Sleep(100)
                    End If
                End While
                ' Normal end of the video: the player is stopped, ThreadRun(1) is called after
                ' ThreadRun(0) was called before opening, and the player is rebuilt for the next
                ' use.
                Functions.StopVideo()
                Functions.ThreadRun(1)
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            Catch
                ' Each teardown step has its own Try, so one failing call does not skip the rest.
                Log("Error playing attract mode video")
                Try
                    Functions.StopVideo()
                Catch
                End Try
                Functions.ThreadRun(1)
                Try
                    Functions.UninitializeVideoPlayer()
                    Functions.InitializeVideoPlayer()
                Catch
                End Try

            End Try


            If Me.Created = False Then Exit Sub
            ' Back to NewGame with newgame2 True, so the next round runs a game unless the ratio
            ' is -1.
            GoTo NewGame
        End If
        Dim gamehasctrl As Boolean = False

        If CPEnabled = True Then
            ' The control overlay is offered if the controls ini has a gamename entry for the rom
            ' or for its parent.
            If controlsini.ReadString(gamelisthidden(hidselected).RomName, "gamename", "") <> "" Or controlsini.ReadString(gamelisthidden(hidselected).CloneOf, "gamename", "") <> "" Then
                gamehasctrl = True
            End If
        End If

        romname2 = gamelisthidden(hidselected).RomName

        LCDText.PageStatus = LangText.Demo
        LCDText.Item = gamelisthidden(hidselected).GameName

        Dim sw As StreamWriter
        ' The batch file is rewritten every round with the chosen game's command line.
        sw = File.CreateText(Application.StartupPath & "\DATA\runitgame.bat")

        Dim tmpmameoptions As String = MameOptions
        Dim tmpadvancedmameoptions As String = AdvanceMAMEOptions

        Try
            ' Modes 1 and 3 set fade to 0. Modes 2 and 3 lower the emulator volume, with a
            ' separate volume option for each emulator's option set.
            Select Case AttractModeAudio
                Case 1
                    fade = 0
                Case 3
                    fade = 0
                    tmpmameoptions = tmpmameoptions & " -vol -32"
                    tmpadvancedmameoptions = AdvanceMAMEOptions & " -sound_volume -40"
                Case 2
                    tmpmameoptions = tmpmameoptions & " -vol -32"
                    tmpadvancedmameoptions = AdvanceMAMEOptions & " -sound_volume -40"
            End Select
        Catch
        End Try
        ' Added to the alternate emulator's options in every audio mode.
        tmpadvancedmameoptions = tmpadvancedmameoptions & " -input_idleexit 300"

        If EnableBezel = True Then

            If CreateVideos = False Then
                If RotatedPlus90 = False Then
                    If UCase(gamelisthidden(hidselected).Orientation) = "V" Then
                        If UseAdvanceMAME = False Then
                            ' Artwork is added for vertical games on an unrotated screen when
                            ' bezels are on. It is skipped when the user options already contain
                            ' "-art" or "-noart" (which also match "-artwork").
                            If InStr(LCase(tmpmameoptions), "-art") <= 0 And InStr(LCase(tmpmameoptions), "-noart") <= 0 Then tmpmameoptions = tmpmameoptions & " -artwork -artwork_directory artwork"
                        End If
                    End If
                End If
            End If
        End If

        'ASPECT RATIO

        Dim vres As String() = Nothing

        Dim mameresx As String = Nothing
        Dim mameresy As String = Nothing
        Try
            If UsingArcadeVGA Then
                If gamelisthidden(hidselected).XRes > 0 Then
                    Dim objAVGA As New AVGAComObj.AVGAComObjClass
                    If RotatedPlus90 <> True Then
                        ' The resolution comes back as text split on "x": width, height and a
                        ' third field where "S" asks for hardware stretch. A result of "320x240xS"
                        ' adds "-resolution 320x240 -hwstretch". On a rotated screen, X and Y are
                        ' swapped and the orientation is forced to "H".
                        vres = Split(CType(objAVGA.GetAVGAResO(gamelisthidden(hidselected).XRes, gamelisthidden(hidselected).Yres, gamelisthidden(hidselected).Orientation, TryToStretchto256, StretchResToX, StretchResToy), String), "x")
                    Else
                        vres = Split(CType(objAVGA.GetAVGAResO(gamelisthidden(hidselected).Yres, gamelisthidden(hidselected).XRes, "H", TryToStretchto256, StretchResToX, StretchResToy), String), "x")
                    End If
                    Dim canstretch As Boolean = False
                    canstretch = False
                    tmpmameoptions = tmpmameoptions & " -resolution " & vres(0) & "x" & vres(1)
                    mameresx = vres(0)
                    mameresy = vres(1)

                    If UCase(vres(2)) = "S" Then
                        tmpmameoptions = tmpmameoptions & " -hwstretch"
                    Else
                        Dim count4 As Integer = 0
                        ' Without the "S" flag, stretch is still used when the game's native
                        ' resolution appears in the stretchres table.
                        For count4 = 0 To UBound(stretchres)
                            If stretchres(count4).x = gamelisthidden(hidselected).XRes Then
                                If stretchres(count4).y = gamelisthidden(hidselected).Yres Then
                                    canstretch = True
                                End If
                            End If
                        Next count4
                        If canstretch = True Then
                            tmpmameoptions = tmpmameoptions & " -hwstretch"
                        Else
                            tmpmameoptions = tmpmameoptions & " -nohwstretch"
                        End If
                    End If
                    If UseSharp = True Then
                        If UCase(vres(2)) = "S" Or canstretch = True Then tmpmameoptions = tmpmameoptions & " -effect sharp"
                    End If
                Else
                    ' Games with no XRes use VectorResX by VectorResY, but only when both are set.
                    If VectorResX > 0 And VectorResY > 0 Then
                        tmpmameoptions = tmpmameoptions & " -resolution " & Trim(CStr(VectorResX)) & "x" & Trim(CStr(VectorResY))
                        mameresx = Trim(CStr(VectorResX))
                        mameresy = Trim(CStr(VectorResY))
                    End If
                End If
            End If
        Catch
        End Try

        ' A rotated cabinet gets -ror, or -rol when RotatedFlip is set.
        If RotatedPlus90 Then
            If RotatedFlip = False Then
                tmpmameoptions = tmpmameoptions & " -ror"
            Else
                tmpmameoptions = tmpmameoptions & " -rol"

            End If
        End If

        Dim tmpdrive As String
        Dim newstrtlineparameters As String
        Dim newstrtline As String
        sw.WriteLine("@ECHO OFF")
        sw.WriteLine(ShellBeforeLaunch(mameresx, mameresy, True))
        If UseAdvanceMAME = False Then
            ' If the path starts with a drive letter and colon, the drive is switched first so
            ' that the CD that follows works across drives. tmpdrive is only set in this case.
            If Mid(mamepath, 1, 3) Like "?[:]*" Then sw.WriteLine(Strings.Left(mamepath, 2)) : tmpdrive = Strings.Left(mamepath, 2)
            sw.WriteLine("CD """ & mamepath & """")
            sw.WriteLine(StartWaitCMD & mameexe & " " & gamelisthidden(hidselected).RomName & " -rompath " & """" & rompath & """" & " " & tmpmameoptions)



            ' Built only for the log line; the actual launch runs the batch file through
            ' newstrtline.
            newstrtlineparameters = cmdpath & " /c " & tmpdrive & " " & StartWaitCMD & mamepath & "\" & mameexe & " " & gamelisthidden(hidselected).RomName & " -rompath " & rompath & " " & tmpmameoptions
            newstrtline = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"

        Else
            If Mid(AdvanceMAMEPath, 1, 3) Like "?[:]*" Then sw.WriteLine(Strings.Left(AdvanceMAMEPath, 2)) : tmpdrive = Strings.Left(AdvanceMAMEPath, 2)
            sw.WriteLine("CD """ & AdvanceMAMEPath & """")
            sw.WriteLine(StartWaitCMD & AdvanceMAMEEXE & " " & gamelisthidden(hidselected).RomName & " " & tmpadvancedmameoptions)

            newstrtlineparameters = cmdpath & " /c " & tmpdrive & " " & StartWaitCMD & AdvanceMAMEPath & "\" & AdvanceMAMEEXE & " " & gamelisthidden(hidselected).RomName & " " & tmpadvancedmameoptions
            newstrtline = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"
        End If

        Dim bezelCreated As Boolean = False
        If EnableBezel = True Then
            If RotatedPlus90 = False Then
                If UCase(gamelisthidden(hidselected).Orientation) = "V" Then
                    ' The result is kept so that ForceClose2 restores the bezel only when one was
                    ' created.
                    bezelCreated = CreateBezel(gamelisthidden(hidselected).RomName)
                End If
            End If
        End If

        If ShellOnExit() <> "" Then sw.WriteLine(ShellOnExit())

        sw.Flush()
        ' Closed before launch so the command interpreter reads the complete file.
        sw.Close()
        Log("Running: " & newstrtlineparameters)


        Thread.Sleep(50)
        Thread.Sleep(50)
        Thread.Sleep(100)


        Dim loadedmame As Integer


        Dim foundmame As Integer
        Dim screenshotcounter As Integer = 0

        Dim vc As New VolControl.Class1

        ' Minimising and hiding the form hands the screen and focus to the emulator.
        If Visible = True Then WindowState = FormWindowState.Minimized
        Application.DoEvents()

        Me.Visible = False

        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
        Next ReusedInt


        ' Swaps the list type, selectedgame and gamelist slots 1 to 600 so that drawsnaps renders
        ' the chosen game for the GameExtender display, then puts them back. Slot 0 is not saved.
        If gxenabled = True Then
            Dim maxgames2 As Integer = maxgames
            Dim tmpgamelist2 As MameGameList = tmpgamelist
            Dim oldgamelisttype As Integer = GameListType
            GameListType = ListType.tvfavorites
            Dim gamelist2(600) As MameGameList

            For ReusedInt = 1 To 600
                gamelist2(ReusedInt) = gamelist(ReusedInt)
            Next ReusedInt
            ReusedInt = selectedgame
            selectedgame = 1
            LoadGameInfo(gamelisthidden(hidselected).RomName, False)
            oldselectedgame = -1
            drawsnaps(False, True, False)
            selectedgame = ReusedInt
            For ReusedInt = 1 To 600
                gamelist(ReusedInt) = gamelist2(ReusedInt)
            Next ReusedInt
            GameListType = oldgamelisttype
            tmpgamelist = tmpgamelist2
            maxgames = maxgames2
        End If

        ' TaskBar(False) is called only in full-screen mode on the primary display.
        If DisplayOnSecondary = False And Windowed = False Then vc.TaskBar(False)

        Try
            ' Shell returns the id of the command interpreter process, and ProcessRunning tracks
            ' that id for the rest of the demo.
            loadedmame = Shell(cmdpath & " /c " & newstrtline, AppWinStyle.MaximizedFocus, False, -1)
            Dim tmpname As String = Process.GetProcessById(loadedmame).ProcessName
            Sleep(200)
            foundmame = UBound(System.Diagnostics.Process.GetProcessesByName(tmpname))
        Catch
            Log("Error running runitgame.bat")
            ' If the launch fails, the emulator-closing step is skipped.
            GoTo ForceClose2
        End Try


        ' Start of the timeout period that is checked in the main loop.
        GameStartTime = DateAndTime.Now
        KeyPressStatus = ""
        KeyPressStatusActual = ""

        For dorounds As Integer = 1 To 5
            For key = 1 To 255
                oldkeystate = GetAsyncKeyState(key)
            Next key
        Next dorounds


        ' Four rounds of 150 checks for joystick or BrowserBack. A credit seen first sets
        ' newgame2, so joystick movement then no longer ends the demo.
        For doloops As Integer = 1 To 4
            If CheckJoystickCredit() = True Then newgame2 = True
            For escapecounter As Integer = 1 To 150

                If (newgame2 = False And CheckJoystickAny() = True) OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 Then
                    Sleep(3500)
                    GoTo ForceClose
                End If
            Next escapecounter
        Next doloops

        ' short attract

        For doloops As Integer = 1 To 5
            ' Five rounds. Digit keys 3, 5 and 6 claim the game, A, S and the media keys are
            ' ignored, and any other key in 1 to 150 closes the emulator. Each round also waits
            ' 650 ms and checks that the process is alive.
            If CheckJoystickCredit() = True Then newgame2 = True
            For escapecounter As Integer = 1 To 150

                If GetAsyncKeyState(escapecounter) <> 0 Then


                    If escapecounter = Keys.D5 _
                    Or escapecounter = Keys.D6 _
                    Or escapecounter = Keys.D3 Then
                        newgame2 = True
                    Else
                        Select Case escapecounter
                            Case 65, 83, Keys.MediaNextTrack, Keys.MediaPreviousTrack
                            Case Else
                                Log("Key/Joy press detected: Exiting Attract mode: " & Hex(escapecounter) & ":" & Trim(CStr(escapecounter)))
                                Sleep(1000)
                                GoTo ForceClose
                        End Select


                    End If

                End If
            Next escapecounter

            If (newgame2 = False And CheckJoystickAny() = True) OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 Then
                Log("Back Key/Joy press detected: Exiting Attract mode")
                Sleep(1500)
                GoTo ForceClose
            End If

            If ProcessRunning(loadedmame) = False Then
                GoTo ForceClose2
            End If

            Sleep(200)

            Sleep(200)

            Sleep(100)

            Sleep(150)

        Next doloops

        screenshotcounter = 60

        Sleep(20)
        If ProcessRunning(loadedmame) = False Then GoTo ForceClose2

        Sleep(20)
        If ProcessRunning(loadedmame) = False Then GoTo ForceClose2
        ' With BYPASS on, PublicBytes is sent three times in each of six rounds, with claim-key
        ' scans in between. The waits total about 770 ms per round.
        If IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) Then
            For enterloop As Integer = 1 To 6
                Functions.SendKeys(PublicBytes, True)
                Sleep(20)
                If ProcessRunning(loadedmame) = False Then GoTo ForceClose2
                Functions.SendKeys(PublicBytes, True)

                For dorounds As Integer = 1 To 150

                    If GetAsyncKeyState(dorounds) <> 0 Then

                        If dorounds = Keys.D5 _
                        Or dorounds = Keys.D6 _
                        Or dorounds = Keys.D3 Then
                            newgame2 = True
                        End If
                    End If
                Next dorounds
                If CheckJoystickCredit() = True Then newgame2 = True
                Sleep(100)


                For dorounds As Integer = 1 To 150

                    If GetAsyncKeyState(dorounds) <> 0 Then

                        If dorounds = Keys.D5 _
                        Or dorounds = Keys.D6 _
                        Or dorounds = Keys.D3 Then
                            newgame2 = True
                        End If
                    End If
                Next dorounds
                If CheckJoystickCredit() = True Then newgame2 = True

                If ProcessRunning(loadedmame) = False Then GoTo ForceClose2

                Functions.SendKeys(PublicBytes, True)
                Sleep(130)

                For dorounds As Integer = 1 To 150

                    If GetAsyncKeyState(dorounds) <> 0 Then

                        If dorounds = Keys.D5 _
                        Or dorounds = Keys.D6 _
                        Or dorounds = Keys.D3 Then
                            newgame2 = True
                        End If
                    End If
                Next dorounds
                If CheckJoystickCredit() = True Then newgame2 = True

                Sleep(520)

                If ProcessRunning(loadedmame) = False Then GoTo ForceClose2
                ' A running process named ehshell also ends the demo when CheckEhShell is set.
                If (newgame2 = False And CheckJoystickAny() = True) OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 OrElse (CheckEhShell = True AndAlso UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0) Then
                    Log("Key/Joy press detected: Exiting Attract mode")
                    GoTo ForceClose
                End If


                ' Reads the current state of the claim keys again, in case they were held rather
                ' than pressed.
                If GetAsyncKeyState(Keys.D5) <> 0 _
                    OrElse GetAsyncKeyState(Keys.D6) <> 0 _
                    OrElse GetAsyncKeyState(Keys.D3) <> 0 Then
                    newgame2 = True
                End If

            Next enterloop
        End If
        If ProcessRunning(loadedmame) = False Then GoTo ForceClose2

        ' Without BYPASS, Enter is sent twice with SendWait to the window in front.
        If IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) = False Then SendKeys.SendWait("{ENTER}")

        Sleep(20)
        If ProcessRunning(loadedmame) = False Then GoTo ForceClose2


        Sleep(20)
        If ProcessRunning(loadedmame) = False Then GoTo ForceClose2

        If IsON(ini.ReadString("GENERAL", "BYPASS", "FALSE")) = False Then SendKeys.SendWait("{ENTER}")

        Sleep(20)

        ' Sixty reads of every key code clear the press bits left by the keystrokes sent above and
        ' by earlier input, so the main loop starts clean.
        For doloops As Integer = 1 To 30

            For escapecounter As Integer = 1 To 255
                Dim ll As Integer
                ll = GetAsyncKeyState(escapecounter)
            Next escapecounter

        Next doloops

        Sleep(200)

        For doloops As Integer = 1 To 30

            For escapecounter As Integer = 1 To 255
                Dim ll As Integer
                ll = GetAsyncKeyState(escapecounter)
            Next escapecounter

        Next doloops
        ' The window-title matches and the overlay text below read the chosen game from here.
        tmpgamelist = gamelisthidden(hidselected)

        Dim currentcount As Integer = 0


        If gamehasctrl = True Then


            Try
                ' If setup fails, the overlay is disabled for this game.
                displayCPInit()
            Catch
                gamehasctrl = False
            End Try

        End If

        If gxenabled = True And gamehasctrl = True Then

            Try
                ' Renders the control panel into gxbitmap, saves it and points every
                ' GameExtenderThreadinfos entry at the file. The whole step is retried once after
                ' 111 ms.
                displayCP(True, gxbitmap)
                gxbitmap.Save(Application.StartupPath & "\DATA\cp.png", Imaging.ImageFormat.Png)
                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)

                    GameExtenderThreadinfos(ReusedInt).otherimage6 = Application.StartupPath & "\DATA\cp.png"

                Next ReusedInt
            Catch
                Sleep(111)
                Try
                    displayCP(True, gxbitmap)
                    gxbitmap.Save(Application.StartupPath & "\DATA\cp.png", Imaging.ImageFormat.Png)
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)

                        GameExtenderThreadinfos(ReusedInt).otherimage6 = Application.StartupPath & "\DATA\cp.png"

                    Next ReusedInt
                Catch ex As Exception

                End Try
            End Try

        End If

        ' Main polling loop, one pass every 440 ms (190 ms when min is set).
        Do
            If gamehasctrl = True Then
                If newgame2 = True Then
                    ' The overlay is available only after the game has been claimed, and it opens
                    ' on the InGameVK key.
                    If GetAsyncKeyState(InGameVK) <> 0 Then


                        LCDText.PageStatus = LangText.ViewControls

                        LeftMenuScale = 1
                        Dontredraw = False
                        ' "p" is sent here and again after the windows are restored, so the two
                        ' sends surround the overlay.
                        APISendKeys("p", False)
                        Sleep(300)

                        Dim pprocesses(0) As Process

                        ' Emulator windows are found by title, then minimised with CloseWindow and
                        ' hidden with show command 0. They are collected from index 1, since slot
                        ' 0 is left empty.
                        For Each proc As Process In Process.GetProcesses()
                            If LCase(proc.MainWindowTitle) Like "*mame*" & tmpgamelist.RomName & "*" Or LCase(proc.MainWindowTitle) = "advancemame" Or proc.MainWindowTitle Like "ZiNc*" Then

                                ReDim Preserve pprocesses(UBound(pprocesses) + 1)
                                pprocesses(UBound(pprocesses)) = proc
                                CloseWindow(proc.MainWindowHandle)
                                Sleep(200)
                                ShowWindow(proc.MainWindowHandle, 0)
                                Sleep(200)
                            End If
                        Next

                        Sleep(300)
                        Sleep(300)
                        Sleep(30)
                        Me.Visible = True
                        Sleep(100)

                        If True Then
                            Try
                                ' The surfaces are rebuilt for the overlay. After a second
                                ' failure, the overlay drawing is skipped through DontSkip.
                                ReInitDDraw(False, False, False)
                            Catch ex As Exception
                                Try
                                    Sleep(2000)
                                    ReInitDDraw(False, False, False)
                                Catch
                                    GoTo DontSkip
                                End Try


                            End Try
                        Else

                            Try
                                front.Dispose()
                                front = Nothing
                                back.Dispose()
                                back = Nothing
                                draw.Dispose()
                                draw = Nothing
                            Catch

                            End Try
                            InitDirectDraw(True, False, False, False, False)

                        End If


                        Me.Visible = True


                        If Windowed = False Then
                        End If

                        Dim exitpopup As Boolean = False
                        Do

                            Try
                                ' currentcount is declared outside the main loop and is never
                                ' reset.
                                currentcount += 1
                                back.ColorFill(0)
                                displayCP(True, Nothing)

                                If ArcadeMode = True Then
                                    DrawGameTextFaded(50, CInt(Int((Int(LogoY) + ypos + 12 + largefontoffset) * 1 * 1)), tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                Else
                                    DrawGameTextFaded(50, CInt(Int((Int(LogoY) + ypos + 21) * 1 * 1)) + FontSizeExtra, tmpgamelist.Category & ".  " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                End If

                                If ArcadeMode = False Then
                                    DrawGameText(50, CInt(Int((Int(LogoY) + ypos + titleoffset) * 1 * 1)), Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                Else
                                    DrawGameText(50, CInt(Int((Int(LogoY) + ypos + titleoffset) * 1 * 1)), Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                End If

                                FlipSurfaces(True)
                                Sleep(50)
                            Catch ex As Exception

                                Exit Do
                            End Try
                            exitpopup = False
                            ' For the first 44 frames, about 2.2 s at 50 ms each, key states are
                            ' only read and discarded, so the key that opened the overlay cannot
                            ' close it. After that, any key from 1 to 150 closes it.
                            If currentcount < 45 Then
                                For popupcount2 As Integer = 1 To 150
                                    Dim tcounter As Integer = GetAsyncKeyState(popupcount2)
                                Next popupcount2
                            Else
                                For popupcount2 As Integer = 1 To 150
                                    If GetAsyncKeyState(popupcount2) <> 0 Then

                                        exitpopup = True

                                    End If
                                Next popupcount2
                            End If
                        Loop While exitpopup = False And Me.Created = True
DontSkip:
                        LeftMenuScale = 0.001
                        Try
                            Me.Visible = False
                        Catch
                        End Try
                        Dim m_NCD_Info As WINDOWPLACEMENT
                        Sleep(50)
                        m_NCD_Info.showCmd = 3
                        ' Each hidden window is shown minimised (2), then maximised (3), and
                        ' brought to the front.
                        For counter123 As Integer = 1 To UBound(pprocesses)

                            ShowWindow(pprocesses(counter123).MainWindowHandle, 2)
                            Sleep(150)
                            ShowWindow(pprocesses(counter123).MainWindowHandle, 3)
                            SetForegroundWindow(pprocesses(counter123).MainWindowHandle)
                            BringWindowToTop(pprocesses(counter123).MainWindowHandle)
                        Next counter123

                        ' If the form was closed during the overlay, DoClose is set and the method
                        ' returns with the list restored.
                        If Me.Created = False Then
                            DoClose = True
                            tmpgamelist = gamelistbkup
                            Exit Sub
                        End If

                        Sleep(300)

                        Sleep(300)
                        APISendKeys("p", False)
                    End If
                End If
            End If

            KeyPressStatusActual = ""
            KeyPressStatus = ""
            Application.DoEvents()

            If min = True Then
                Sleep(190)
            Else
                Sleep(440)
            End If

            ' Song skipping is handled only while the game is still an unclaimed demo.
            If newgame2 = False Then

                If GetAsyncKeyState(Keys.MediaPreviousTrack) <> 0 _
                OrElse GetAsyncKeyState(Keys.A) <> 0 Then
                    min = True
                    newsong = True
                    If CurrentStation = "" Then BASS_ChannelStop(mp3stream)
                    Sleep(100)
                End If
                If GetAsyncKeyState(Keys.MediaNextTrack) <> 0 OrElse GetAsyncKeyState(Keys.S) <> 0 Then
                    newsong = True
                    If CurrentStation = "" Then BASS_ChannelStop(mp3stream)
                    Sleep(100)
                End If

            End If

            ' Whenever the emulator exits, the method goes to cleanup without closing any windows.
            If ProcessRunning(loadedmame) = False Then
                Log("MAME process ended: Exiting attract mode")
                Sleep(500)
                GoTo ForceClose2
            End If

            If newgame2 = False Then


                ' A credit or a claim key claims the game and jumps to the end of the pass. Other
                ' keys except A, S and the media keys close the emulator.
                If CheckJoystickCredit() = True Then newgame2 = True : GoTo redopopup
                For dorounds As Integer = 1 To 150
                    If GetAsyncKeyState(dorounds) <> 0 Then
                        If dorounds = Keys.D5 _
                        Or dorounds = Keys.D6 _
                        Or dorounds = Keys.D3 Then newgame2 = True : GoTo redopopup
                        Select Case dorounds
                            Case 65, 83, Keys.MediaNextTrack, Keys.MediaPreviousTrack
                            Case Else
                                Log("Key/Joy press detected: Exiting Attract mode, closing MAME")
                                GoTo ForceClose
                        End Select

                    End If
                Next dorounds

                ' Exit Do falls straight into ForceClose, so this path also closes the emulator.
                If CheckJoystickAny() = True OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 OrElse (CheckEhShell = True AndAlso UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0) Then
                    Exit Do
                End If

                ' With timetostart set to 3, a demo started at minute 0 is replaced on the first
                ' pass after minute 3.
                If DateAdd(DateInterval.Minute, timetostart, GameStartTime) < Now Then

                    Dim foundcount As Integer = 0

                    For Each PList As Process In Process.GetProcesses()
                        Dim GHP As Process = PList

                        Try
                            If LCase(GHP.MainWindowTitle) Like "*ms-dos*" & Replace(LCase(mameexe), ".exe", "") & "*" _
                            OrElse LCase(GHP.ProcessName) = Replace(LCase(mameexe), ".exe", "") _
                            OrElse LCase(GHP.MainWindowTitle) Like "*ms-dos*" & Replace(LCase(AdvanceMAMEEXE), ".exe", "") & "*" _
                            OrElse LCase(GHP.MainWindowTitle) Like "*mame*" & gamelisthidden(hidselected).RomName & "*" _
                            OrElse LCase(GHP.MainWindowTitle) = "advancemame" Then
                                Try
                                    ' "ms-dos" windows get an Escape keystroke instead. With the
                                    ' alternate emulator in use, that step jumps to redopopup
                                    ' instead, so no new game starts on this pass.
                                    If LCase(GHP.MainWindowTitle) Like "*ms-dos*" Then
                                        Try
                                            If UseAdvanceMAME = True Then
                                                GoTo redopopup
                                            End If
                                            SendKeys.SendWait("{ESCAPE}")
                                            Sleep(2250)
                                        Catch
                                        End Try

                                    ElseIf LCase(GHP.ProcessName) <> "ralverix" Then
                                        Try
                                            If LCase(GHP.MainWindowTitle) Like "*mame*" & gamelisthidden(hidselected).RomName Then
                                                GHP.CloseMainWindow()
                                            Else
                                                GHP.CloseMainWindow()
                                            End If
                                        Catch
                                        End Try

                                        Sleep(2200)
                                        Try
                                            GHP.Kill()
                                        Catch ex As Exception
                                        End Try
                                        Sleep(200)
                                    End If
                                Catch
                                End Try
                            End If
                        Catch
                        End Try
                    Next
                    Try

                    Catch
                    End Try
                    Sleep(100)

                    Try

                    Catch
                    End Try
                    Sleep(200)


                    GoTo NewGame
                End If
            ElseIf CheckJoystickExit() OrElse GetAsyncKeyState(Keys.BrowserBack) <> 0 OrElse (CheckEhShell = True AndAlso UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0) Then
                Exit Do
            End If
redopopup:

        Loop
' Uses the same matching as the timeout path, but "ms-dos" windows are left alone and processes
' get 2.6 s before Kill.
ForceClose:

        KeyPressStatusActual = ""
        KeyPressStatus = ""

        Sleep(100)
        For Each PList As Process In Process.GetProcesses()
            Dim GHP As Process = PList


            If LCase(GHP.MainWindowTitle) Like "*ms-dos*" & Replace(LCase(mameexe), ".exe", "") & "*" _
            OrElse LCase(GHP.ProcessName) = Replace(LCase(mameexe), ".exe", "") _
            OrElse LCase(GHP.MainWindowTitle) Like "*ms-dos*" & Replace(LCase(AdvanceMAMEEXE), ".exe", "") _
            OrElse LCase(GHP.MainWindowTitle) Like "*mame*" & gamelisthidden(hidselected).RomName & "*" _
            OrElse LCase(GHP.MainWindowTitle) = "advancemame" Then
                If LCase(GHP.MainWindowTitle) Like "*ms-dos*" Then
                    Try


                    Catch
                    End Try

                ElseIf LCase(GHP.ProcessName) <> "ralverix" Then
                    Try
                        If LCase(GHP.MainWindowTitle) Like "*mame*" & gamelisthidden(hidselected).RomName Then
                            GHP.CloseMainWindow()
                        Else
                            GHP.CloseMainWindow()
                        End If
                    Catch
                    End Try

                    Sleep(2600)
                    Try
                        GHP.Kill()
                    Catch ex As Exception

                    End Try
                    Sleep(200)

                End If

            End If
        Next
' Every exit, including video exits and launch failures, ends here to restore the front end.
ForceClose2:

        If EnableBezel = True Then
            If RotatedPlus90 = False Then
                If UCase(gamelisthidden(hidselected).Orientation) = "V" Then
                    If bezelCreated = True Then
                        RestoreBezel(gamelisthidden(hidselected).RomName)
                    End If
                End If
            End If
        End If
        If IsON(ini.ReadString("GENERAL", "PlayExitSaverSound", "False")) Then
            ' The exit sound plays only if attract mode ran for at least 5 minutes.
            If DateDiff(DateInterval.Minute, startupattract, Now()) >= 5 Then
                PlayExitSaverWAV()
            End If
        End If
        ' Audio modes 1 and 3 restart the current internet station when one is set.
        If AttractModeAudio = 1 Or AttractModeAudio = 3 Then If CurrentStation <> "" Then If CurrentStationURL <> "" Then PlayStation(CurrentStationURL, False)

        gxbitmap?.Dispose()
        tmpgamelist = gamelistbkup
        KeyPressStatusActual = ""
        KeyPressStatus = ""
        oldselectedgame = -20
        KeyPressTimerCount = 0
        Sleep(500)
        WindowState = FormState
        Me.Visible = True
        Sleep(200)
        ' fade is set to 1 only if a song was playing.
        If soundplaying = True Then fade = 1
        Timer1.Enabled = True
        Timer4.Enabled = True
        Try
            ' The surfaces are rebuilt because the emulator or the video used the screen.
            ReInitDDraw(False, False, False)
        Catch
        End Try
        ' RunningGame is cleared and the saver timer re-enabled only after the restore, so the
        ' timer cannot start a new attract round halfway through cleanup.
        RunningGame = False
        System.Threading.Thread.Sleep(100)
        If GameListType = ListType.StartMenuType Then
            loadstartpage(GlobalStartMenu)
        End If

        ScreenSaver.Enabled = True

        ' The input devices are refreshed after the emulator had the focus.
        If EnableJoystick Then
            joy.RefreshDevice()
        End If

        If KeyboardDirectInput = True Then
            Me.keyboard.RefreshDevice()
        End If

    End Sub
End Class
