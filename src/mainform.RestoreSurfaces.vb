' Tears down the form's DirectDraw surfaces and loads them again from the current theme folder, so
' that drawing code finds every surface field filled for the present screen size and theme.
' RestoreSurfaces first disposes each surface field and sets it to Nothing, unless NoDispose is
' set or main-loop logging is on, and returns at that point when JustDispose asks for disposal
' only. It then reloads the theme images in a fixed order through LoadSurface, clearing the shared
' description object between loads and giving most surfaces the source color key ck. For the
' background screens it opens any matching video once to record its size and reserve a surface of
' that size, then stretches a PNG or BMP image to the full screen. Last it rebuilds the fonts and,
' as settings allow, the icons, the active background and the input devices.
Imports ArtDownloader
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectInput

Partial Public Class mainform
    Inherits System.Windows.Forms.Form
    ''''''''''''''''''''''''''''''''''''
    ' 99% OF ALL SURFACES SETUP IN SET SURFACES
    ' SOME IN LOOP CODE (Some Start Stuff etc.)
    ''''''''''''''''''''''''''''''''''''
    Public Sub RestoreSurfaces(ByVal JustDispose As Boolean, ByVal NoDispose As Boolean)
        'Used to restore surfaces after MDA dispose
        'Also used to clear all off them ready for a full setup
        description.Clear()
        ' The value -20 stays in place only when the method returns early through JustDispose; the
        ' full rebuild path ends by setting oldselectedgame to -200.
        oldselectedgame = -20 'rerun start video 
        ' Runs on every path, including the dispose-only one, and before any surface is loaded or
        ' keyed below.
        setckblack()

        ' Disposal runs only when main-loop logging is off and NoDispose is False. With logging
        ' on, the old surfaces are left alone and JustDispose has no effect, so the method always
        ' goes on to rebuild.
        If Not LogMainLoop Then
            If NoDispose = False Then
                ' Several fields can point at one surface object: savesurfacebak and surfacebak
                ' after a normal build, or all eight background fields when DisplayBakSnap shared
                ' a single image. Some fields may already be Nothing, for example the per-screen
                ' backgrounds when advancedGfx was off. Resume Next carries on to the following
                ' line past any error raised by a Dispose or assignment here.
                On Error Resume Next
                'dispose all surfaces
                draw.RestoreAllSurfaces()
                ' surfacevideos is indexed by BakSelected values such as bak, video and juke.
                ' Slots for screens with no video were never filled. After this loop every slot is
                ' empty until a video is found again during the rebuild.
                For int As Integer = 0 To UBound(surfacevideos)
                    surfacevideos(int).Dispose()
                    surfacevideos(int) = Nothing
                Next int
                surfacebak.Dispose()
                savesurfacebak.Dispose()
                surfacecp.Dispose()
                surfacegameexlogo.Dispose()
                startsurfacebak.Dispose()
                emusurfacebak.Dispose()
                videosurfacebak.Dispose()
                jukesurfacebak.Dispose()
                picsurfacebak.Dispose()
                Radiosurfacebak.Dispose()
                daphsurfacebak.Dispose()
                SurfaceControls.Dispose()
                surfacesmalldialog.Dispose()
                SurfaceControlsStop.Dispose()
                surfacetopleft.Dispose()
                SurfaceBlack.Dispose()
                SurfaceWindow.Dispose()
                surfacetopmid.Dispose()
                surfaceintrologo.Dispose()
                surfaceunselected.Dispose()
                surfacemenufont.Dispose()
                surfacegamefont.Dispose()
                surfacegamefontstandard.Dispose()
                surfaceblackgamefont.Dispose()
                SurfaceICONS.Dispose()
                SurfaceICONS1.Dispose()
                SurfaceICONS2.Dispose()
                SurfaceICONS3.Dispose()
                SurfaceICONS4.Dispose()
                SurfaceICONS5.Dispose()
                SurfaceICONS6.Dispose()
                surfacegamefontfaded.Dispose()
                surfacetitlefont.Dispose()
                surfacetitlefont1.Dispose()
                surfacetitlefont2.Dispose()
                surfacetitlefont3.Dispose()
                surfacetitlefont4.Dispose()
                surfacedialog.Dispose()
                surfaceexitselect.Dispose()
                surfaceexitnofocus.Dispose()
                surfaceexitfocus.Dispose()
                surfacehomenofocus.Dispose()
                surfacehomefocus.Dispose()
                surfaceselected.Dispose()
                surfacesnap1.Dispose()
                surfacesnap2.Dispose()
                surfaceselected1.Dispose()
                surfaceselected2.Dispose()
                surfaceselected3.Dispose()
                surfaceselected4.Dispose()
                surfaceselected5.Dispose()
                surfaceselected6.Dispose()
                surfaceselected7.Dispose()
                surfaceselected8.Dispose()
                surfaceselected9.Dispose()
                surfaceselected10.Dispose()
                surfaceselected11.Dispose()
                surfaceselected12.Dispose()
                surfaceselected13.Dispose()
                surfaceselected14.Dispose()
                surfaceselected15.Dispose()
                surfaceselected16.Dispose()
                surfaceselected17.Dispose()
                surfaceselected18.Dispose()
                surfaceselected19.Dispose()
                surfaceselected20.Dispose()
                surfaceselected21.Dispose()
                surfaceselected22.Dispose()
                surfaceselected23.Dispose()
                surfaceselected24.Dispose()
                surfaceselected25.Dispose()
                surfaceselected26.Dispose()
                surfaceselected27.Dispose()
                surfaceselected28.Dispose()
                surfaceselected29.Dispose()
                surfaceselected30.Dispose()
                surfaceMCEselect.Dispose()
                surfaceMCEfocus.Dispose()
                surfaceHelpselect.Dispose()
                surfaceHelpfocus.Dispose()
                surfaceBackselect.Dispose()
                surfaceBackfocus.Dispose()
                surfacearrowup.Dispose()
                surfacearrowuppressed.Dispose()
                surfacearrowdown.Dispose()
                surfacearrowdownpressed.Dispose()
                surfaceVolGrey.Dispose()
                surfaceVolGreen.Dispose()
                'set to nothing
                surfacecp = Nothing
                SurfaceBlack = Nothing
                surfaceVolGreen = Nothing
                SurfaceWindow = Nothing
                surfaceVolGrey = Nothing
                surfacearrowup = Nothing
                surfacearrowuppressed = Nothing
                surfacearrowdown = Nothing
                surfacearrowdownpressed = Nothing
                surfacegameexlogo = Nothing
                surfaceMCEselect = Nothing
                surfaceMCEfocus = Nothing
                surfaceHelpselect = Nothing
                surfaceHelpfocus = Nothing
                surfaceBackselect = Nothing
                surfaceBackfocus = Nothing
                surfacesnap1 = Nothing
                surfacesnap2 = Nothing
                surfacesmalldialog = Nothing
                surfaceselected1 = Nothing
                surfaceselected2 = Nothing
                surfaceselected3 = Nothing
                surfaceselected4 = Nothing
                surfaceselected5 = Nothing
                surfaceselected6 = Nothing
                surfaceselected7 = Nothing
                surfaceselected8 = Nothing
                surfaceselected9 = Nothing
                surfaceselected10 = Nothing
                surfaceselected11 = Nothing
                surfaceselected12 = Nothing
                surfaceselected13 = Nothing
                surfaceselected14 = Nothing
                surfaceselected15 = Nothing
                surfaceselected16 = Nothing
                surfaceselected17 = Nothing
                surfaceselected18 = Nothing
                surfaceselected19 = Nothing
                surfaceselected20 = Nothing
                surfaceselected21 = Nothing
                surfaceselected22 = Nothing
                surfaceselected23 = Nothing
                surfaceselected24 = Nothing
                surfaceselected25 = Nothing
                surfaceselected26 = Nothing
                surfaceselected27 = Nothing
                surfaceselected28 = Nothing
                surfaceselected29 = Nothing
                surfaceselected30 = Nothing
                surfaceselected = Nothing
                surfaceexitfocus = Nothing
                surfaceexitnofocus = Nothing
                surfacehomefocus = Nothing
                surfacehomenofocus = Nothing
                surfaceexitselect = Nothing
                surfacebak = Nothing
                startsurfacebak = Nothing
                emusurfacebak = Nothing
                videosurfacebak = Nothing
                jukesurfacebak = Nothing
                picsurfacebak = Nothing
                Radiosurfacebak = Nothing
                daphsurfacebak = Nothing
                SurfaceControls = Nothing
                SurfaceControlsStop = Nothing
                surfacetopleft = Nothing
                surfacetopmid = Nothing
                surfaceintrologo = Nothing
                surfaceunselected = Nothing
                surfacemenufont = Nothing
                surfacegamefont = Nothing
                surfacegamefontstandard = Nothing
                surfaceblackgamefont = Nothing
                SurfaceICONS = Nothing
                SurfaceICONS1 = Nothing
                SurfaceICONS2 = Nothing
                SurfaceICONS3 = Nothing
                SurfaceICONS4 = Nothing
                SurfaceICONS5 = Nothing
                SurfaceICONS6 = Nothing
                surfacegamefontfaded = Nothing
                surfacetitlefont = Nothing
                surfacetitlefont1 = Nothing
                surfacetitlefont2 = Nothing
                surfacetitlefont3 = Nothing
                surfacetitlefont4 = Nothing
                surfacedialog = Nothing
                ' Err.Clear drops any error left by the skipped lines, and On Error GoTo 0 turns
                ' the skipping off. From here on, an exception from the rebuild reaches the caller
                ' instead of being passed over.
                Err.Clear()
                On Error GoTo 0
                ' With JustDispose True the method stops here with the surface fields emptied.
                ' NoDispose True never reaches this check, because the whole block is bypassed, so
                ' that flag always leads to a rebuild.
                If JustDispose Then Exit Sub
            End If
        End If

        If LogMainLoop Then Log("Creating Surfaces Misc and Dialogs")
        ' ColorFill(0) fills the whole surface with value 0 right after loading, so none of the
        ' file's pixels remain in SurfaceBlack; only the surface itself is kept.
        SurfaceBlack = LoadSurface(Application.StartupPath & themedir & "RalveRixLogo", description, False, True)
        SurfaceBlack.ColorFill(0)
        ' description is one shared object passed by reference into every LoadSurface call.
        ' Clearing it before a load keeps settings left by the previous surface out of the next
        ' one, and the clears throughout this method follow that rule.
        description.Clear()
        ' Screens 640 pixels wide or narrower get the control panel at a fixed 640 by 480. A width
        ' of 640 takes this branch, while 800 takes the Else branch, which uses the two-boolean
        ' form of LoadSurface.
        If widthScreen < 641 Then
            surfacecp = LoadSurface(Application.StartupPath & themedir & "controlpanel", description, 640, 480)
        Else
            surfacecp = LoadSurface(Application.StartupPath & themedir & "controlpanel", description, False, True)
        End If
        ' SourceDraw sets the source color key used when this surface is blitted, so pixels
        ' matching ck are left out of the copy. The same call follows nearly every load below.
        surfacecp.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        description.Clear()
        ' The error dialog and the smaller dialog are loaded with the two-boolean form whatever
        ' the theme version, unlike the arrows and buttons further down.
        surfacedialog = LoadSurface(Application.StartupPath & themedir & "errordialog", description, False, True)
        description.Clear()
        surfacedialog.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfacesmalldialog = LoadSurface(Application.StartupPath & themedir & "dialog", description, False, True)
        surfacesmalldialog.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()

        '''''''''''''''''''''''''''''''
        ' Setup Volume Surfaces
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surface Volume")
        description.Clear()
        ' Both volume images, grey and green, are loaded the same way for classic and V2 themes
        ' and keyed right after loading.
        surfaceVolGrey = LoadSurface(Application.StartupPath & themedir & "volgrey", description, False, True)
        surfaceVolGrey.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfaceVolGreen = LoadSurface(Application.StartupPath & themedir & "volgreen", description, False, True)
        surfaceVolGreen.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()

        '''''''''''''''''''''''''''''''
        ' Setup Up Arrows
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces Arrows")
        ' Classic themes load the four arrow states with the two-boolean form. V2 themes pass an
        ' explicit width and height from ThemePositions instead; for example, surfacearrowup is
        ' requested at ThemePositions.ArrowUp.Width by ArrowUp.Height. The toolbar, media controls
        ' and home/exit buttons use the same split.
        If IsV2Theme = False Then
            description.Clear()
            surfacearrowup = LoadSurface(Application.StartupPath & themedir & "arrowup", description, False, True)
            surfacearrowup.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowuppressed = LoadSurface(Application.StartupPath & themedir & "arrowuppressed", description, False, True)
            surfacearrowuppressed.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowdown = LoadSurface(Application.StartupPath & themedir & "arrowdown", description, False, True)
            surfacearrowdown.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowdownpressed = LoadSurface(Application.StartupPath & themedir & "arrowdownpressed", description, False, True)
            surfacearrowdownpressed.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Else
            description.Clear()
            surfacearrowup = LoadSurface(Application.StartupPath & themedir & "arrowup", description, ThemePositions.ArrowUp.Width, ThemePositions.ArrowUp.Height)
            surfacearrowup.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowuppressed = LoadSurface(Application.StartupPath & themedir & "arrowuppressed", description, ThemePositions.ArrowUpPressed.Width, ThemePositions.ArrowUpPressed.Height)
            surfacearrowuppressed.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowdown = LoadSurface(Application.StartupPath & themedir & "arrowdown", description, ThemePositions.ArrowDown.Width, ThemePositions.ArrowDown.Height)
            surfacearrowdown.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacearrowdownpressed = LoadSurface(Application.StartupPath & themedir & "arrowdownpressed", description, ThemePositions.ArrowDownPressed.Width, ThemePositions.ArrowDownPressed.Height)
            surfacearrowdownpressed.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        End If

        '''''''''''''''''''''''''''''''''''''''''''''
        ' SETUP RALVERIX LOGO IMAGES & APP LOGO
        '''''''''''''''''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces GameEXlogo Text")
        ' Nothing is loaded in this section. The logo surfaces are created after the media
        ' controls further down.
        description.Clear()

        '''''''''''''''''''''''''''''''
        ' Topbar & MCE Buttons
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces Toolbar")
        ' Each button has a pressed image (the down file, stored in the select field) and a hover
        ' image (the over file, stored in the focus field). For example, mcebuttondown goes to
        ' surfaceMCEselect and mcebuttonover to surfaceMCEfocus. The two top-bar pieces are loaded
        ' after the six button states.
        If IsV2Theme = False Then
            description.Clear()
            surfaceMCEselect = LoadSurface(Application.StartupPath & themedir & "mcebuttondown", description, False, True)
            surfaceMCEselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceMCEfocus = LoadSurface(Application.StartupPath & themedir & "mcebuttonover", description, False, True)
            surfaceMCEfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceBackselect = LoadSurface(Application.StartupPath & themedir & "backbuttondown", description, False, True)
            surfaceBackselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceBackfocus = LoadSurface(Application.StartupPath & themedir & "backbuttonover", description, False, True)
            surfaceBackfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceHelpfocus = LoadSurface(Application.StartupPath & themedir & "helpbuttonover", description, False, True)
            surfaceHelpfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceHelpselect = LoadSurface(Application.StartupPath & themedir & "helpbuttondown", description, False, True)
            surfaceHelpselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacetopleft = LoadSurface(Application.StartupPath & themedir & "topbarleft", description, False, True)
            surfacetopleft.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacetopmid = LoadSurface(Application.StartupPath & themedir & "topbarmiddle", description, False, True)
            surfacetopmid.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
        Else
            description.Clear()
            ' Same six button states and two top-bar pieces as the classic branch, each sized from
            ' its own ThemePositions entry, for instance MCEButtonDown for surfaceMCEselect.
            surfaceMCEselect = LoadSurface(Application.StartupPath & themedir & "mcebuttondown", description, ThemePositions.MCEButtonDown.Width, ThemePositions.MCEButtonDown.Height)
            surfaceMCEselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceMCEfocus = LoadSurface(Application.StartupPath & themedir & "mcebuttonover", description, ThemePositions.MCEButtonOver.Width, ThemePositions.MCEButtonOver.Height)
            surfaceMCEfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceBackselect = LoadSurface(Application.StartupPath & themedir & "backbuttondown", description, ThemePositions.BackButtonDown.Width, ThemePositions.BackButtonDown.Height)
            surfaceBackselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceBackfocus = LoadSurface(Application.StartupPath & themedir & "backbuttonover", description, ThemePositions.BackButtonOver.Width, ThemePositions.BackButtonOver.Height)
            surfaceBackfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceHelpfocus = LoadSurface(Application.StartupPath & themedir & "helpbuttonover", description, ThemePositions.HelpButtonOver.Width, ThemePositions.HelpButtonOver.Height)
            surfaceHelpfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            description.Clear()
            surfaceHelpselect = LoadSurface(Application.StartupPath & themedir & "helpbuttondown", description, ThemePositions.HelpButtonDown.Width, ThemePositions.HelpButtonDown.Height)
            surfaceHelpselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacetopleft = LoadSurface(Application.StartupPath & themedir & "topbarleft", description, ThemePositions.TopBarLeft.Width, ThemePositions.TopBarLeft.Height)
            surfacetopleft.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacetopmid = LoadSurface(Application.StartupPath & themedir & "topbarmiddle", description, ThemePositions.TopBarMiddle.Width, ThemePositions.TopBarMiddle.Height)
            surfacetopmid.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
        End If
        description.Clear()

        '''''''''''''''''''''''''''''''
        ' SETUP Background
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces Backgrounds")
        ' theVideo holds the path returned by VideoExists, and an empty string means no video was
        ' found for that name. The same variable and theVideoI are reused for every background
        ' screen below.
        Dim theVideo As String = ""
        ' With DisplayBakSnap False each screen gets its own background image and videos are
        ' looked for. With it True a single mamebak image serves every screen and no video is
        ' looked for.
        If DisplayBakSnap = False Then
            theVideo = ""
            theVideo = VideoExists(Application.StartupPath & themedir & "bak")
            Dim theVideoI As BakSelected
            ' theVideoI selects both the BackgroundVideos record and the surfacevideos slot for
            ' the screen being built. For this first pass it is the main bak screen.
            theVideoI = BakSelected.bak
            If theVideo <> "" Then
                'Unload Videos
                If IsPlaying() <> 0 Then
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If
                'Load Video in to memory
                OpenVideo(theVideo, hdc, False)
                'save width/height etc.
                With BackgroundVideos(theVideoI)
                    ' The video is opened only to read its size. The flag, file path, width and
                    ' height are stored in this screen's BackgroundVideos record.
                    .used = True
                    .filename = theVideo
                    .width = GetVideoSize.width
                    .height = GetVideoSize.height
                End With
                'get Backbuffer best we can (should be close enough)
                description.Clear()
                ' The video surface copies the back buffer's description, pixel format included,
                ' and only the width and height are replaced. For example, a 640 by 360 video
                ' gives a 640 by 360 surface in the back buffer's format.
                description = back.SurfaceDescription
                description.Width = BackgroundVideos(theVideoI).width
                description.Height = BackgroundVideos(theVideoI).height
                ' The surface is created empty; no frame from the video is drawn into it here.
                surfacevideos(theVideoI) = New Surface(description, draw)
                'Unload Videos
                StopVideo()
                ' Tearing down and setting up the player again after measuring means no video is
                ' left open when the next screen is probed.
                UninitializeVideoPlayer()
                InitializeVideoPlayer()
            End If

            ' Cleared so the width and height just set for the video surface are not passed along
            ' when the bitmap surface is built.
            description.Clear()
            Dim imgForeground As System.Drawing.Image
            ' A PNG is preferred, and the BMP of the same name is used when no PNG exists.
            ' BitmapFromFile is called on the BMP path without first checking that the file
            ' exists.
            If System.IO.File.Exists(Application.StartupPath & themedir & "bak.png") Then
                imgForeground = BitmapFromFile(Application.StartupPath & themedir & "bak.png")
            Else
                imgForeground = BitmapFromFile(Application.StartupPath & themedir & "bak.bmp")
            End If

            ' The image is stretched onto a bitmap of exactly widthScreen by heightScreen, so the
            ' background always covers the screen. For example, an 800 by 600 file on a 1024 by
            ' 768 screen is scaled to 1024 by 768, and a file with a different aspect ratio is
            ' distorted to fit.
            Dim bmpTemp As New Bitmap(widthScreen, heightScreen)
            Dim gTemp As Graphics = Graphics.FromImage(bmpTemp)
            gTemp.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            gTemp.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
            ' The surface is built from the scaled bitmap rather than the source file, using the
            ' cleared description and the draw device.
            surfacebak = New Surface(bmpTemp, description, draw)
            ' savesurfacebak keeps a reference to this base background, because surfacebak is
            ' later pointed at whichever screen surface is current. The BakSelected.bak and Case
            ' Else branches at the end take it back from here.
            savesurfacebak = surfacebak

            ' The seven per-screen backgrounds are built only with advancedGfx. Without it,
            ' emusurfacebak and the other six are not rebuilt here, and the color-key and
            ' selection steps further down skip them too.
            If advancedGfx Then
                theVideo = ""
                ' Each screen repeats the steps used for bak: look for a video named after the
                ' screen and record it in its BakSelected slot, then load the PNG or BMP, scale it
                ' to the screen and wrap it in a surface. Here the name is videobak and the slot
                ' is BakSelected.video.
                theVideo = VideoExists(Application.StartupPath & themedir & "videobak")
                theVideoI = BakSelected.video
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                ' The previous screen's Graphics, bitmap and source image are disposed before the
                ' variables are reused for this screen. The last set is disposed after the
                ' advancedGfx block ends.
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "videobak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "videobak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "videobak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                ' Stored in videosurfacebak, the field chosen when curBak is BakSelected.video.
                videosurfacebak = New Surface(bmpTemp, description, draw)

                theVideo = ""
                ' Same steps for jukeboxbak, recorded under BakSelected.juke and kept in
                ' jukesurfacebak.
                theVideo = VideoExists(Application.StartupPath & themedir & "jukeboxbak")
                theVideoI = BakSelected.juke
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "jukeboxbak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "jukeboxbak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "jukeboxbak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                jukesurfacebak = New Surface(bmpTemp, description, draw)

                description.Clear()

                theVideo = ""
                ' Same steps for radiobak, recorded under BakSelected.radio and kept in
                ' Radiosurfacebak.
                theVideo = VideoExists(Application.StartupPath & themedir & "radiobak")
                theVideoI = BakSelected.radio
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "radiobak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "radiobak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "radiobak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                Radiosurfacebak = New Surface(bmpTemp, description, draw)

                description.Clear()
                theVideo = ""
                ' Same steps for picturesbak, recorded under BakSelected.pictures and kept in
                ' picsurfacebak.
                theVideo = VideoExists(Application.StartupPath & themedir & "picturesbak")
                theVideoI = BakSelected.pictures
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "picturesbak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "picturesbak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "picturesbak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                picsurfacebak = New Surface(bmpTemp, description, draw)

                theVideo = ""
                ' Same steps for emubak, recorded under BakSelected.emu and kept in emusurfacebak.
                theVideo = VideoExists(Application.StartupPath & themedir & "emubak")
                theVideoI = BakSelected.emu
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "emubak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "emubak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "emubak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                emusurfacebak = New Surface(bmpTemp, description, draw)

                theVideo = ""
                ' Same steps for startbak, recorded under BakSelected.Start and kept in
                ' startsurfacebak.
                theVideo = VideoExists(Application.StartupPath & themedir & "startbak")
                theVideoI = BakSelected.Start
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "startbak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "startbak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "startbak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                startsurfacebak = New Surface(bmpTemp, description, draw)

                theVideo = ""
                ' Same steps for daphnebak, recorded under BakSelected.daphne and kept in
                ' daphsurfacebak; this is the last screen built.
                theVideo = VideoExists(Application.StartupPath & themedir & "daphnebak")
                theVideoI = BakSelected.daphne
                If theVideo <> "" Then
                    'Unload Videos
                    If IsPlaying() <> 0 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    'Load Video in to memory
                    OpenVideo(theVideo, hdc, False)
                    'save width/height etc.
                    With BackgroundVideos(theVideoI)
                        .used = True
                        .filename = theVideo
                        .width = GetVideoSize.width
                        .height = GetVideoSize.height
                    End With
                    'get Backbuffer best we can (should be close enough)
                    description.Clear()
                    description = back.SurfaceDescription
                    description.Width = BackgroundVideos(theVideoI).width
                    description.Height = BackgroundVideos(theVideoI).height
                    surfacevideos(theVideoI) = New Surface(description, draw)
                    'Unload Videos
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If

                description.Clear()
                gTemp.Dispose()
                bmpTemp.Dispose()
                imgForeground.Dispose()
                If System.IO.File.Exists(Application.StartupPath & themedir & "daphnebak.png") Then
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "daphnebak.png")
                Else
                    imgForeground = BitmapFromFile(Application.StartupPath & themedir & "daphnebak.bmp")
                End If

                bmpTemp = New Bitmap(widthScreen, heightScreen)
                gTemp = Graphics.FromImage(bmpTemp)
                gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
                daphsurfacebak = New Surface(bmpTemp, description, draw)

            End If

            ' Disposes whichever image, bitmap and Graphics were created last: the bak set when
            ' advancedGfx is off, and the daphnebak set otherwise. Every Surface has already been
            ' built from its bitmap before this point.
            imgForeground.Dispose()
            bmpTemp.Dispose()
            gTemp.Dispose()

        Else

            description.Clear()
            Dim imgForeground As System.Drawing.Image
            ' mamebak.png is preferred over mamebak.bmp, and the image is scaled to the full
            ' screen as in the other branch.
            If System.IO.File.Exists(Application.StartupPath & themedir & "mamebak.png") Then
                imgForeground = BitmapFromFile(Application.StartupPath & themedir & "mamebak.png")
            Else
                imgForeground = BitmapFromFile(Application.StartupPath & themedir & "mamebak.bmp")
            End If
            Dim bmpTemp As New Bitmap(widthScreen, heightScreen)
            Dim gTemp As Graphics = Graphics.FromImage(bmpTemp)

            gTemp.DrawImage(imgForeground, 0, 0, widthScreen, heightScreen)
            surfacebak = New Surface(bmpTemp, description, draw)
            savesurfacebak = surfacebak
            imgForeground.Dispose()
            bmpTemp.Dispose()
            gTemp.Dispose()

            ' All seven screen fields receive the same surface object as surfacebak. Switching
            ' screens later shows this same background, and a change made through any of these
            ' fields, such as its color key, applies to all of them.
            emusurfacebak = surfacebak
            startsurfacebak = surfacebak
            videosurfacebak = surfacebak
            jukesurfacebak = surfacebak
            daphsurfacebak = surfacebak
            Radiosurfacebak = surfacebak
            picsurfacebak = surfacebak

        End If


        ' Keys are set on the seven screen backgrounds only when advancedGfx is on. With
        ' DisplayBakSnap True they are all the surfacebak object, so each of these calls keys that
        ' one surface.
        If advancedGfx Then
            emusurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            startsurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            videosurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            jukesurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            daphsurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            Radiosurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            picsurfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        End If
        ' back, whose description also sizes the video surfaces, is keyed here along with the main
        ' background.
        back.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfacebak.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        '''''''''''''''''''''''''''''''
        ' Setup Control Buttons Panels etc.
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces Toolbar Controls")
        ' Play, window and stop control images follow the same classic and V2 split as the
        ' toolbar, with V2 sizes taken from the MediaControl, Window and MediaControlStop entries.
        If IsV2Theme = False Then
            description.Clear()
            SurfaceControls = LoadSurface(Application.StartupPath & themedir & "mediacontrol", description, False, True)
            SurfaceControls.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            SurfaceWindow = LoadSurface(Application.StartupPath & themedir & "window", description, False, True)
            SurfaceWindow.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            SurfaceControlsStop = LoadSurface(Application.StartupPath & themedir & "mediacontrolstop", description, False, True)
            SurfaceControlsStop.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
        Else
            description.Clear()
            SurfaceControls = LoadSurface(Application.StartupPath & themedir & "mediacontrol", description, ThemePositions.MediaControl.Width, ThemePositions.MediaControl.Height)
            SurfaceControls.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            SurfaceWindow = LoadSurface(Application.StartupPath & themedir & "window", description, ThemePositions.Window.Width, ThemePositions.Window.Height)
            SurfaceWindow.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            SurfaceControlsStop = LoadSurface(Application.StartupPath & themedir & "mediacontrolstop", description, ThemePositions.MediaControlStop.Width, ThemePositions.MediaControlStop.Height)
            SurfaceControlsStop.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
        End If


        '''''''''''''''''''''''''''''''
        ' setup gameexlogo research surface
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces RalveRix Logo")
        ' A second surface is loaded from the RalveRixLogo file because SurfaceBlack, loaded from
        ' the same file at the start, was filled over.
        surfacegameexlogo = LoadSurface(Application.StartupPath & themedir & "RalveRixLogo", description, False, True)
        surfacegameexlogo.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        ' The gameexlogo file is loaded into surfaceintrologo, while surfacegameexlogo above holds
        ' the RalveRixLogo file.
        surfaceintrologo = LoadSurface(Application.StartupPath & themedir & "gameexlogo", description, False, True)
        surfaceintrologo.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        description.Clear()
        surfacetopleft.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfacetopmid.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfaceintrologo.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        description.Clear()
        ' The unselected image gets its own surface and key, separate from the selected bars
        ' loaded further down.
        surfaceunselected = LoadSurface(Application.StartupPath & themedir & "unselected", description, False, True)
        description.Clear()
        surfaceunselected.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()

        '''''''''''''''''''''''''''''''
        ' SETUP HOME & EXIT BUTTONS
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Surfaces Home & Exit")
        description.Clear()
        ' Five states are loaded: exit without and with focus, home without and with focus, and
        ' exit pressed (exitselect). In the V2 branch each is sized from its own ThemePositions
        ' entry.
        If IsV2Theme = False Then
            surfaceexitnofocus = LoadSurface(Application.StartupPath & themedir & "exitnofocus", description, False, True)
            description.Clear()
            surfaceexitnofocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfaceexitfocus = LoadSurface(Application.StartupPath & themedir & "exitfocus", description, False, True)
            description.Clear()
            surfaceexitfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacehomenofocus = LoadSurface(Application.StartupPath & themedir & "homenofocus", description, False, True)
            description.Clear()
            surfacehomenofocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)

            surfacehomefocus = LoadSurface(Application.StartupPath & themedir & "homefocus", description, False, True)
            description.Clear()
            surfacehomefocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfaceexitselect = LoadSurface(Application.StartupPath & themedir & "exitselect", description, False, True)
            description.Clear()
            surfaceexitselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Else
            surfaceexitnofocus = LoadSurface(Application.StartupPath & themedir & "exitnofocus", description, ThemePositions.ExitNoFocus.Width, ThemePositions.ExitNoFocus.Height)
            description.Clear()
            surfaceexitnofocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfaceexitfocus = LoadSurface(Application.StartupPath & themedir & "exitfocus", description, ThemePositions.ExitFocus.Width, ThemePositions.ExitFocus.Height)
            description.Clear()
            surfaceexitfocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfacehomenofocus = LoadSurface(Application.StartupPath & themedir & "homenofocus", description, ThemePositions.HomeNoFocus.Width, ThemePositions.HomeNoFocus.Height)
            description.Clear()
            surfacehomenofocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            surfacehomefocus = LoadSurface(Application.StartupPath & themedir & "homefocus", description, ThemePositions.HomeFocus.Width, ThemePositions.HomeFocus.Height)
            description.Clear()
            surfacehomefocus.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()
            surfaceexitselect = LoadSurface(Application.StartupPath & themedir & "exitselect", description, ThemePositions.ExitSelect.Width, ThemePositions.ExitSelect.Height)
            description.Clear()
            surfaceexitselect.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        End If

        '''''''''''''''''''''''''''''''
        ' SETUP  Snaps
        '''''''''''''''''''''''''''''''
        description.Clear()
        If LogMainLoop Then Log("Creating Surfaces Snaps")
        description.Clear()
        ' Both snap surfaces are created from the exitfocus image, so each starts with that file's
        ' size and content, and each is a separate surface.
        surfacesnap1 = LoadSurface(Application.StartupPath & themedir & "exitfocus", description, False, True)
        surfacesnap1.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfacesnap2 = LoadSurface(Application.StartupPath & themedir & "exitfocus", description, False, True)
        surfacesnap2.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        If LogMainLoop Then Log("Creating Surfaces Menu and List Bars")
        'Setup surfaces for selected Bits
        description.Clear()
        ' surfaceselected1 to 15 load Selected1 to Selected15 in order, and 16 to 30 load the same
        ' files in reverse. surfaceselectedN for N above 15 therefore uses Selected(31 - N):
        ' surfaceselected16 gets Selected15 and surfaceselected30 gets Selected1. Each field still
        ' receives its own surface.
        surfaceselected1 = LoadSurface(Application.StartupPath & themedir & "Selected1", description, False, True)
        description.Clear()
        surfaceselected2 = LoadSurface(Application.StartupPath & themedir & "Selected2", description, False, True)
        description.Clear()
        surfaceselected3 = LoadSurface(Application.StartupPath & themedir & "Selected3", description, False, True)
        description.Clear()
        surfaceselected4 = LoadSurface(Application.StartupPath & themedir & "Selected4", description, False, True)
        description.Clear()
        surfaceselected5 = LoadSurface(Application.StartupPath & themedir & "Selected5", description, False, True)
        description.Clear()
        surfaceselected6 = LoadSurface(Application.StartupPath & themedir & "Selected6", description, False, True)
        description.Clear()
        surfaceselected7 = LoadSurface(Application.StartupPath & themedir & "Selected7", description, False, True)
        description.Clear()
        surfaceselected8 = LoadSurface(Application.StartupPath & themedir & "Selected8", description, False, True)
        description.Clear()
        surfaceselected9 = LoadSurface(Application.StartupPath & themedir & "Selected9", description, False, True)
        description.Clear()
        surfaceselected10 = LoadSurface(Application.StartupPath & themedir & "Selected10", description, False, True)
        description.Clear()
        surfaceselected11 = LoadSurface(Application.StartupPath & themedir & "Selected11", description, False, True)
        description.Clear()
        surfaceselected12 = LoadSurface(Application.StartupPath & themedir & "Selected12", description, False, True)
        description.Clear()
        surfaceselected13 = LoadSurface(Application.StartupPath & themedir & "Selected13", description, False, True)
        description.Clear()
        surfaceselected14 = LoadSurface(Application.StartupPath & themedir & "Selected14", description, False, True)
        description.Clear()
        surfaceselected15 = LoadSurface(Application.StartupPath & themedir & "Selected15", description, False, True)
        description.Clear()
        surfaceselected16 = LoadSurface(Application.StartupPath & themedir & "Selected15", description, False, True)
        description.Clear()
        surfaceselected17 = LoadSurface(Application.StartupPath & themedir & "Selected14", description, False, True)
        description.Clear()
        surfaceselected18 = LoadSurface(Application.StartupPath & themedir & "Selected13", description, False, True)
        description.Clear()
        surfaceselected19 = LoadSurface(Application.StartupPath & themedir & "Selected12", description, False, True)
        description.Clear()
        surfaceselected20 = LoadSurface(Application.StartupPath & themedir & "Selected11", description, False, True)
        description.Clear()
        surfaceselected21 = LoadSurface(Application.StartupPath & themedir & "Selected10", description, False, True)
        description.Clear()
        surfaceselected22 = LoadSurface(Application.StartupPath & themedir & "Selected9", description, False, True)
        description.Clear()
        surfaceselected23 = LoadSurface(Application.StartupPath & themedir & "Selected8", description, False, True)
        description.Clear()
        surfaceselected24 = LoadSurface(Application.StartupPath & themedir & "Selected7", description, False, True)
        description.Clear()
        surfaceselected25 = LoadSurface(Application.StartupPath & themedir & "Selected6", description, False, True)
        description.Clear()
        surfaceselected26 = LoadSurface(Application.StartupPath & themedir & "Selected5", description, False, True)
        description.Clear()
        surfaceselected27 = LoadSurface(Application.StartupPath & themedir & "Selected4", description, False, True)
        description.Clear()
        surfaceselected28 = LoadSurface(Application.StartupPath & themedir & "Selected3", description, False, True)
        description.Clear()
        surfaceselected29 = LoadSurface(Application.StartupPath & themedir & "Selected2", description, False, True)
        description.Clear()
        surfaceselected30 = LoadSurface(Application.StartupPath & themedir & "Selected1", description, False, True)
        ' All 30 bars are keyed only after every one has loaded, so the loads above must all come
        ' before this run of calls.
        surfaceselected1.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected4.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected5.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected6.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected7.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected8.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected9.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected10.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected11.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected12.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected13.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected14.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected15.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected16.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected17.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected18.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected19.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected20.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected21.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected22.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected23.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected24.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected25.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected26.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected27.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected28.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected29.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        surfaceselected30.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        ' The single selected bar is loaded from its own file and keyed after the numbered set.
        surfaceselected = LoadSurface(Application.StartupPath & themedir & "selected", description, False, True)

        description.Clear()
        surfaceselected.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        '''''''''''''''''''''''''''''''
        ' FONTS
        '''''''''''''''''''''''''''''''
        If LogMainLoop Then Log("Creating Fonts")
        ' The fonts take FontSizeExtra as SetSizing sets it, before the scaling below.
        SetSizing()

        ' Fonts are built only after every image surface exists, using the sizing SetSizing has
        ' just set.
        If LogMainLoop Then Log("Creating Menu Font")
        CreateMenuFont()

        If LogMainLoop Then Log("Creating Game Font")
        CreateGameFont()

        If LogMainLoop Then Log("Creating Game Font Standard Size")
        CreateGameFontStandard()

        If LogMainLoop Then Log("Creating Font Black")
        CreateBlackGameFont()

        If LogMainLoop Then Log("Creating Font Black Small")
        CreateBlackSmallGameFont()

        If LogMainLoop Then Log("Creating Game Font Faded")
        CreateGameFontFaded()

        If LogMainLoop Then Log("Creating Title Font")
        CreateTitleFont()

        If LogMainLoop Then Log("Creating Control Panel Font")
        ' This is the same routine as the standard-size step above, run a second time under the
        ' control panel log line.
        CreateGameFontStandard()

        If LogMainLoop Then Log("Fonts Created Succesfully")

        ' Scaled once a rebuild, from the value SetSizing set above: with FontSizeExtra 2 and
        ' FontMultiply 1.5 it is 3 after every rebuild. It is applied only after the fonts above
        ' have been created.
        FontSizeExtra = FontSizeExtra * FontMultiply

        ' Icons are rebuilt only when main-loop logging is off, which is the same condition that
        ' allows the disposal block. With logging on, this method neither disposes nor recreates
        ' the icon surfaces.
        If Not LogMainLoop Then CreateICONS(True, False)

        oldselectedgame = -200

        If advancedGfx Then
            ' oldBak is reset to notselected, and surfacebak is pointed away from the newly built
            ' main background to the screen named by curBak. For example, curBak =
            ' BakSelected.juke gives jukesurfacebak. Any other value, notselected included, falls
            ' back to savesurfacebak. Without advancedGfx, surfacebak stays on the main background
            ' whatever curBak holds.
            oldBak = BakSelected.notselected
            Select Case curBak
                Case BakSelected.radio
                    surfacebak = Radiosurfacebak
                Case BakSelected.pictures
                    surfacebak = picsurfacebak
                Case BakSelected.bak
                    surfacebak = savesurfacebak
                Case BakSelected.daphne
                    surfacebak = daphsurfacebak
                Case BakSelected.emu
                    surfacebak = emusurfacebak
                Case BakSelected.juke
                    surfacebak = jukesurfacebak
                Case BakSelected.Start
                    surfacebak = startsurfacebak
                Case BakSelected.video
                    surfacebak = videosurfacebak
                Case Else
                    surfacebak = savesurfacebak
            End Select

        End If
        ' Input devices are refreshed last, each only when its input mode is enabled.
        If KeyboardDirectInput Then keyboard.RefreshDevice()
        If EnableJoystick Then joy.RefreshDevice()

        Exit Sub
' Reached only by a jump to this label, since Exit Sub ends the normal path. It logs
' Err.Description and then raises error 66 to the caller.
error_handler:
        Log(Err.Description)
        Err.Raise(66, Nothing, Nothing, Nothing, Nothing)
    End Sub

End Class
