' Runs three full-screen activities in place of the normal menu: a batch pass that launches the
' games in the current list to capture snapshots, a page shown in an embedded web browser, and
' video playback. Each routine first stops what competes with it, such as timers, the screen
' saver, a playing video or the BASS audio output. It then does its work and afterwards restores
' the state the menu loop depends on. The routines share the form's fields for selection, drawing
' surfaces, window mode and timers, and DoEvents calls keep the window pumping messages during the
' long waits.
Imports System.Threading
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports RalveRix.BassLib2

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Called repeatedly: the early calls only animate LeftMenuScale, and the batch snapshot run
    ''' starts once the scale has dropped to -1 or below.
    ''' </summary>
    Public Sub CreateSnaps()
        ' Both settings are read from the entry selected when the run starts, before the loop
        ' below reuses selectedgame as its counter.
        SnapPause = gamelist(selectedgame).Zinc
        skipsnaps = gamelist(selectedgame).Working

        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0

        ' Starting from 1, the first call plays the select sound and sets 0.89, then subtracts
        ' 0.06 to reach 0.83. Each later call subtracts another 0.06, so about 31 more calls reach
        ' -1.03, and the call after that falls through to the real work.
        If LeftMenuScale = 1 Then
            PlaySelectWAV()
            LeftMenuScale = 0.89
        End If
        If LeftMenuScale > -1 Then
            LeftMenuScale = LeftMenuScale - 0.06

            Exit Sub
        Else

            Try
                ' A video that is still playing is stopped and the player reinitialized; any
                ' failure here is ignored so the run continues.
                If Functions.IsPlaying() <> 0 Then
                    Functions.StopVideo()
                    Functions.UninitializeVideoPlayer()
                    Functions.InitializeVideoPlayer()
                End If
            Catch ex As Exception

            End Try

            System.Windows.Forms.Application.DoEvents()

            gameselected = False
            LoadEmu(CurEmulator, "", "", "")
            fade = 0

            RunningGame = True
            System.Windows.Forms.Application.DoEvents()
            gameselected = False

            KeyPressStatusActual = ""

            ' Timers and the BASS output stay shut down for the whole run; BASS_Free here is
            ' matched by BASS_Init after the loop, where sound files and the station are reloaded.
            TimerPlayList.Enabled = False
            Timer1.Enabled = False
            Bass.BASS_ChannelStop(mp3stream)
            Bass.BASS_Free()

            ' The hideos.exe process started earlier is killed; if the stored ID no longer matches
            ' a running process, the exception is swallowed.
            Try
                HideOSProcess = Process.GetProcessById(HideOSProcessID)
                HideOSProcess.Kill()
            Catch
            End Try

            Sleep(1000)

            Dim found As Boolean = True


            ' The shared selectedgame field is the loop counter, running from 1 to the array's
            ' upper bound, and it is set back to 1 after the loop.
            For selectedgame = 1 To UBound(gamelist)

                found = True
                ' With skipsnaps set, a game whose RomName already has a .png in the emulator's
                ' SnapPath is passed over; for example, an existing SnapPath\abc.png skips ROM
                ' abc.
                If skipsnaps = True Then
                    If System.IO.File.Exists(Emulators(CurEmulator).SnapPath & "\" & gamelist(selectedgame).RomName & ".png") = True Then
                        found = False
                    End If
                End If

                If found = True Then

                    ' An entry with an empty GameName is treated as the end of the list and stops
                    ' the loop.
                    If gamelist(selectedgame).GameName = "" Then
                        Exit For
                    End If

                    LaunchCreateSnap()
                    System.Windows.Forms.Application.DoEvents()
                    ' Escape, the BrowserBack key, or a "BACK" status seen after the launch
                    ' returns cancels the remaining games.
                    If GetAsyncKeyState(Keys.BrowserBack) <> 0 OrElse GetAsyncKeyState(Keys.Escape) <> 0 Then
                        Exit For

                    ElseIf KeyPressStatusActual = "BACK" Then

                        Exit For

                    End If
                End If
                ' When CheckEhShell is on, the run also stops as soon as any process named ehshell
                ' exists; this is checked after every entry, including skipped ones.
                If CheckEhShell = True Then
                    If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                        Exit For
                    End If
                End If

            Next

            selectedgame = 1
            gamelisttop = 1

            Sleep(400)
            System.Windows.Forms.Application.DoEvents()
            Sleep(100)
            System.Windows.Forms.Application.DoEvents()

            ' Reopens the default BASS device at 44100 Hz on this window, undoing the BASS_Free
            ' above.
            Bass.BASS_Init(1, 44100, Bass.Bass_Device.BASS_DEVICE_DEFAULT, Me.Handle.ToInt32, 0)
            If SoundOn = True Then
                LoadSoundFiles()
            End If

            If soundplaying = True Then
                fade = 1
            End If


            'back to background sound
            If CurrentStation <> "" Then
                If CurrentStationURL <> "" Then
                    PlayStation(CurrentStationURL, False)
                End If
            End If

            ' Only in full-screen mode is hideos.exe restarted, with a "second" argument when
            ' DisplayOnSecondary is set, followed by a 1.6 second wait.
            If Windowed = True Then
            Else
                If DisplayOnSecondary = False Then
                    HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34), AppWinStyle.NormalNoFocus, False, -1)
                Else
                    HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34) & "  second", AppWinStyle.NormalNoFocus, False, -1)
                End If
                Sleep(1600)
                System.Windows.Forms.Application.DoEvents()
            End If

            System.Windows.Forms.Application.DoEvents()
            Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            ' Visible is set twice with pauses and message pumping in between, and ReInitDDraw
            ' rebuilds the drawing surfaces only after the window is shown.
            Visible = True
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
            Visible = True
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(500)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)

            ReInitDDraw(False, False, False)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
            Thread.Sleep(100)
            Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(200)
            Thread.Sleep(100)

            OldMousePosx = System.Windows.Forms.Cursor.Position.X
            OldMousePosY = System.Windows.Forms.Cursor.Position.Y

            If AttractModetimer > 0 Then
                ScreenSaver.Enabled = True
            End If
            Timer1.Enabled = True
            Timer4.Enabled = True

            CursorShowTimerCount = 58

            LeftMenuScale = 0.05
            oldselectedgame = -20

            TimerPlayList.Enabled = True
            GameListTypedone = False

            GameListType = 20
            gamestage = 16


            DoneMenuAniLeft = False
            DoneMenuAniRight = False

            gameselected = False

            PlaySelectWAV()

            oldselectedgame = -20


            ' Unless the list was already under the "EMU" filter, every list's top and selected
            ' positions are reset to 1 before switching to it.
            If OldSpecialFilter = "EMU" Then
            Else
                gamelisttop = 1
                selectedgame = 1
                catlisttop = 1
                catselectedgame = 1
                yearlisttop = 1
                yearselectedgame = 1
                nameselectedgame = 1
                namelisttop = 1
                manuselectedgame = 1
                manulisttop = 1
            End If
            SpecialFilter = "EMU"
            OldSpecialFilter = SpecialFilter


            drawsnaps(False, False, False)
            ' RunningGame stays true until the menu has been redrawn; the joystick and keyboard
            ' devices are refreshed afterwards.
            RunningGame = False

            If EnableJoystick = True Then
                joy.RefreshDevice()
            End If
            TimerPlayList.Enabled = True

            If KeyboardDirectInput = True Then
                keyboard.RefreshDevice()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows HTMLApps(Num).URL in a freshly created web browser control over the DirectDraw screen;
    ''' Num must be a valid index into HTMLApps.
    ''' </summary>
    Public Sub LoadHTML(ByVal Num As Integer)
        Dim waittime As Double
        gameselected = False
        KeyPressStatus = ""

        KeyPressStatusActual = ""
        refreshbrowsercount = 1497

        ' A playing Functions2 video is stopped and its player reset, and oldBak is set to
        ' notselected.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If

        If HTMLApps(Num).MouseEmu = True Then
            keyboard.InitDirectInput()
        End If
        ' Copies the whole surfacebak image, stretched to widthScreen by heightScreen, onto the
        ' back buffer and flips it, so a background shows while the browser is built.
        desrect.X = 0
        desrect.Y = 0
        desrect.Width = widthScreen
        desrect.Height = heightScreen

        srcrect.X = 0
        srcrect.Y = 0
        srcrect.Width = surfacebak.SurfaceDescription.Width
        srcrect.Height = surfacebak.SurfaceDescription.Height

        back.Draw(desrect, surfacebak, srcrect, DrawWait)


        Sleep(26)
        FlipSurfaces(True)
        Sleep(26)
        BackBak = Nothing

        BackBak = back

        ' Any earlier browser is disposed, so each call gets a new control with its state loaded
        ' from ResourcesForm's resources.
        If axWebBrowser1 Is Nothing Then
        Else
            axWebBrowser1.Dispose()

            axWebBrowser1 = Nothing

        End If

        ' The control is built hidden at 1 by 1 pixels and added to the form between BeginInit and
        ' EndInit; it is only given its real size after the loading message is drawn.
        axWebBrowser1 = New AxSHDocVw.AxWebBrowser

        axWebBrowser1.BeginInit()

        axWebBrowser1.Enabled = True
        axWebBrowser1.OcxState = CType(New System.Resources.ResourceManager(GetType(ResourcesForm)).GetObject("AxWebBrowser1.OcxState"), System.Windows.Forms.AxHost.State)
        axWebBrowser1.TabIndex = 1
        axWebBrowser1.Visible = False
        axWebBrowser1.Location = New System.Drawing.Point(0, 0)
        axWebBrowser1.Size = New System.Drawing.Size(1, 1)
        axWebBrowser1.Width = 1
        axWebBrowser1.Height = 1

        Controls.Add(axWebBrowser1)
        axWebBrowser1.EndInit()

        axWebBrowser1.Location = New System.Drawing.Point(0, 0)
        axWebBrowser1.Size = New System.Drawing.Size(1, 1)
        axWebBrowser1.Width = 1
        axWebBrowser1.Height = 1

        System.Windows.Forms.Application.DoEvents()

        back.Draw(desrect, surfacebak, srcrect, DrawWait)

        System.Windows.Forms.Application.DoEvents()
        DrawGameText(widthScreen / 2 - 60, heightScreen / 2 - 40, "Loading..", False)

        FlipSurfaces(True)

        System.Windows.Forms.Application.DoEvents()
        ' In ArcadeMode the browser starts 5 pixels above the top edge, otherwise 30 below it. It
        ' also starts 5 pixels to the left and is 5 wider and taller than the remaining space; for
        ' example, heightScreen 600 with Top 30 gives a height of 575.
        If ArcadeMode = True Then
            axWebBrowser1.Top = -5
        Else
            axWebBrowser1.Top = 30
        End If
        axWebBrowser1.Enabled = True
        axWebBrowser1.Visible = False

        axWebBrowser1.Left = -5
        axWebBrowser1.Width = widthScreen + 5
        axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5

        System.Windows.Forms.Application.DoEvents()

        ' With a dead zone, the browser shifts right by half of DeadZoneX plus 5 and down by half
        ' of DeadZoneY. Its width drops to widthScreen, and its height is recomputed from the new
        ' Top.
        If DeadZoneApplied Then
            axWebBrowser1.Left = axWebBrowser1.Left + (DeadZoneX / 2) + 5
            axWebBrowser1.Top = axWebBrowser1.Top + (DeadZoneY / 2)
            axWebBrowser1.Width = widthScreen
            axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
        End If

        Sleep(500)

        axWebBrowser1.Navigate(HTMLApps(Num).URL.ToString)
        ' Polls every 100 ms while the page is loading or uninitialized. Because waittime grows by
        ' 0.1 per pass, the wait ends after about 600 passes, roughly 60 seconds plus DoEvents
        ' time, even if the page never finishes.
        Do While True
            waittime = waittime + 0.1
            If axWebBrowser1.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_LOADING AndAlso waittime < 60 Then
                System.Windows.Forms.Application.DoEvents()
                Sleep(100)
            ElseIf axWebBrowser1.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_UNINITIALIZED AndAlso waittime < 60 Then
                System.Windows.Forms.Application.DoEvents()
                Sleep(100)
            Else
                Exit Do
            End If
        Loop

        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        refreshbrowsercount = 497
        ' Toggling Visible off and then on shows the browser once loading is done;
        ' refreshbrowsercount is lowered from 1497 to 497 just before.
        axWebBrowser1.Visible = False
        axWebBrowser1.Visible = True
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        ' In full screen, FlipToGdiSurface makes the GDI surface the displayed one so the browser
        ' window can appear; errors from this and the copies below are ignored.
        Try
            If Windowed = False Then
                draw.FlipToGdiSurface()
            End If
        Catch
        End Try
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()

        Refresh()
        Try
            If Windowed = False Then
                front.DrawFast(0, 0, back, DrawFastFlags.SourceColorKey)
            Else
                ' In a window, the back buffer is copied to the form's position, offset by half of
                ' picdiffx and by picdiffy; the second copy covers only the top 200 rows.
                front.Draw(New Rectangle(Left + (picdiffx / 2), Top + picdiffy, widthScreen, heightScreen), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait Or DrawFlags.KeySource)
            End If
        Catch
        End Try
        Try
            If Windowed = False Then
                draw.FlipToGdiSurface()
            End If
            If Windowed = False Then
                front.DrawFast(0, 0, back, DrawFastFlags.SourceColorKey)
            Else
                front.Draw(New Rectangle(Left + (picdiffx / 2), Top + picdiffy, widthScreen, 200), back, New Rectangle(0, 0, widthScreen, 200), DrawFlags.KeySource Or DrawWait)
            End If
        Catch
        End Try

        ' Unless MouseEmu is set, mouse_event moves the cursor. In full screen it goes to the far
        ' corner; in a window it goes 100 pixels in from the right and bottom of the drawing area,
        ' scaled to 0..65500 of the front surface. For example, Left 100, widthScreen 800 and a
        ' surface width of 1024 give (100+700)/1024*65500 ≈ 51172.
        If Windowed = False Then
            If HTMLApps(Num).MouseEmu = False Then
                mouse_event(32775, 65500, 65500, 0, 0)
            End If
        Else
            If HTMLApps(Num).MouseEmu = False Then
                mouse_event(32775, (Left + (widthScreen - 100)) / front.SurfaceDescription.Width * 65500, (Top + (heightScreen - 100)) / front.SurfaceDescription.Height * 65500, 0, 0)
            End If
        End If
        System.Windows.Forms.Application.DoEvents()
        Focus()
    End Sub

    ''' <summary>
    ''' Plays videos full screen, first switching a windowed form to full screen and recording its
    ''' window geometry.
    ''' </summary>
    Public Sub LaunchVideo(Optional ByVal dosnap As Boolean = True)
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        RunningGame = False

        hdc = Nothing
        gameselected = False
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        oldselectedgame = -20
        dosnap = True
        If dosnap = True Then
            LoadVideos()

        End If
        ' The window's position and size are saved in the INTERNAL section of the ini, and the
        ' resolution is read from XRESOLUTION and YRESOLUTION under GENERAL. Then hideos.exe is
        ' started, and the DirectDraw objects are disposed and created again in full-screen mode.
        If Windowed = True Then

            'save form position and reload it in fullscreen...
            ini.Write("INTERNAL", "windowx", Left)
            ini.Write("INTERNAL", "windowy", Top)
            ini.Write("INTERNAL", "windowwidth", Width)
            ini.Write("INTERNAL", "windowheight", Height)
            widthScreen = Int(iniReadString("GENERAL", "XRESOLUTION", ""))
            heightScreen = Int(iniReadString("GENERAL", "YRESOLUTION", ""))

            SetSizing()
            If DisplayOnSecondary = False Then
                HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34), AppWinStyle.NormalNoFocus, False, -1)
            Else
                HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34) & "  second", AppWinStyle.NormalNoFocus, False, -1)
            End If
            Sleep(1600)
            System.Windows.Forms.Application.DoEvents()
            Windowed = False


            front.Dispose()
            back.Dispose()
            draw.Dispose()
            InitDirectDraw(False, False, False, False, False)
        End If
        System.Windows.Forms.Application.DoEvents()
        ' PlayVideo runs, followed by LoadVideosPathNew with an empty path. Afterwards the screen
        ' saver comes back only when AttractModetimer is positive, and fade is set to 1 if sound
        ' was playing.
        PlayVideo(dosnap)
        If dosnap = True Then
            LoadVideosPathNew("")
        End If
        If AttractModetimer > 0 Then
            ScreenSaver.Enabled = True
        End If
        If soundplaying = True Then
            fade = 1
        End If
    End Sub

End Class
