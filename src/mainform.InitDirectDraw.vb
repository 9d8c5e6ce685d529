' Builds or rebuilds the form's DirectDraw display: it reads display options from the INI file and
' reconciles them (rotation, colour depth, vsync, dead zones, windowed sizing), creates a
' DirectDraw device on the primary or a secondary adapter, sets the cooperative level and display
' mode, and then creates the front, back and helper surfaces. Shared form fields such as
' widthScreen, heightScreen, DeadZoneApplied, description and ck are read and rewritten along the
' way, so each later step depends on the values the earlier ones left. createddraw is cleared at
' the start and set only at the very end, after RestoreSurfaces unless surface loading is
' suppressed.
Imports System
Imports System.Threading
Imports System.io
Imports System.Web
Imports System.data.sqlclient
Imports System.collections
Imports System.Diagnostics
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Threading.Thread
Imports System.diagnostics.process
Imports ICSharpCode
Imports System.ComponentModel
Imports System.Management
Imports VolControl
Imports System.Convert
Imports Microsoft.DirectX.DirectDraw


Partial Public Class mainform
    Inherits System.Windows.Forms.Form


#Region " Windows Constants "

#End Region


#Region " Form Variables "


    ' Application specific variables

#End Region


    ''' <summary>
    ''' FullScreenWindowed sizes the form to the original desktop resolution and takes the windowed
    ''' surface path with the Normal cooperative level, while still setting the display mode.
    ''' nodispose is passed on to RestoreSurfaces. reinit can maximise the full-screen form and
    ''' start the please-wait animation. DontLoadSurfaces skips the final SetSizing and
    ''' RestoreSurfaces, and SetSizingX adds one more SetSizing call before restoring.
    ''' </summary>
    Private Sub InitDirectDraw(ByVal FullScreenWindowed As Boolean, ByVal nodispose As Boolean, ByVal reinit As Boolean, ByVal DontLoadSurfaces As Boolean, Optional ByVal SetSizingX As Boolean = False)

        bleflip.EffectOperationMirrorLeftRight = True
        bleflip.EffectOperationMirrorUpDown = True


        ShowHorizVert = iniReadInteger("GENERAL", "ShowHorizVert", 0)
        If IsV2Theme Then
            Windowed = False
            ShowWindowControls = False
        End If
        ' createddraw stays False until the last line, so code that checks it can tell the display
        ' is being rebuilt.
        InitDDFlag = True
        createddraw = False
        ' Screens below 670 by 510 always run full screen; the windowed branch further down
        ' enforces a 640 by 480 minimum form size.
        If Screen.PrimaryScreen.Bounds.Width < 670 OrElse Screen.PrimaryScreen.Bounds.Height < 510 Then
            Windowed = False
        End If
        dontswitchres = IsON(iniReadString("GENERAL", "DontSwitchRes", "False"))
        ' A V2 theme whose resolution differs from the desktop's must switch modes, overriding the
        ' DontSwitchRes setting.
        If IsV2Theme = True And (origwidthscreen <> widthScreen Or origheightscreen <> heightScreen) Then
            dontswitchres = False
        End If
        NoWaitVsync = IsON(iniReadString("GENERAL", "NoWaitVSync", "False"))

        ' RotatedPlus90 follows IsON of the key, but RotatedFlip is set only when the raw value is
        ' exactly "1"; it later picks 270 instead of 90 degree rotation for the loading image and
        ' the please-wait surface.
        RotatedPlus90 = IsON(iniReadString("GENERAL", "RotatePlus90", "False")) ' ' rotateplus90
        If iniReadString("GENERAL", "RotatePlus90", "False") = "1" Then
            RotatedFlip = True
        Else
            RotatedFlip = False
        End If
        SleepWait = iniReadInteger("General", "Sleep", 0)


        ' anti-aliasing
        Dim xfont As String

        xfont = LCase(iniReadString("GENERAL", "AntiAliasFonts", ""))
        If xfont = "yes" OrElse xfont = "on" OrElse xfont = "true" Then
            AntiAliasFonts = True
        Else
            AntiAliasFonts = False
        End If
        If ArcadeMode Then
            AntiAliasFonts = False
        End If

        If IsON(iniReadString("GENERAL", "Use16BitColour", "False")) Then ' ' 16 bit
            Use16BitColour = True
            AntiAliasFonts = False  ' force disable
        Else
            Use16BitColour = False
        End If

        ' Rotation is never used in a window, so windowed mode clears it before the checks below.
        If Windowed = True Then ' ' fix force option windowed
            RotatedPlus90 = False
        End If

        ' A ShowHorizVert of 4 becomes 2 when rotated and 1 otherwise, with ShowVertical and
        ' ShowHorizontal both cleared; any other value passes through unchanged.
        If RotatedPlus90 Then
            If ShowHorizVert = 4 Then
                ShowHorizVert = 2
                ShowVertical = False
                ShowHorizontal = False
            End If
        Else
            If ShowHorizVert = 4 Then
                ShowHorizVert = 1
                ShowVertical = False
                ShowHorizontal = False
            End If
        End If


        ' end

        If Windowed = False AndAlso dontswitchres = True Then
            ' Full screen without mode switching works at the current desktop size: GetScreenSize
            ' refreshes origwidthscreen and origheightscreen, and the dead-zone flag is cleared so
            ' the later subtraction starts from the full size.
            DeadZoneApplied = False
            GetScreenSize()
            widthScreen = origwidthscreen
            heightScreen = origheightscreen
        Else
            ' Otherwise a rotated display takes its size straight from XRESOLUTION and
            ' YRESOLUTION, so both keys must hold numeric text for Int to succeed.
            If RotatedPlus90 = True Then
                widthScreen = Int(iniReadString("GENERAL", "XRESOLUTION", ""))
                heightScreen = Int(iniReadString("GENERAL", "YRESOLUTION", ""))
            End If
        End If

        ' Rotation is kept only when the pixel count lies between 640x480 (307200) and 1024x576
        ' (589824). The test is on area, not on each side, so 800x600 (480000) passes, while
        ' 1024x768 (786432) turns rotation off.
        If RotatedPlus90 = True AndAlso widthScreen * heightScreen > 589824 Then ' ' rotateplus90
            Log("Error: RalveRix cannot rotate the display at a resolution greater than 1024 X 576")
            Log("Turning off rotation")
            RotatedPlus90 = False
        End If
        If RotatedPlus90 = True AndAlso widthScreen * heightScreen < 307200 Then ' ' rotateplus90
            Log("Error: RalveRix cannot rotate the display at a resolution less than 640 X 480")
            Log("Turning off rotation")
            RotatedPlus90 = False
        End If

        ' A rotated display forces 16-bit colour, no font anti-aliasing and a real mode switch.
        If RotatedPlus90 = True Then ' ' rotateplus90
            If Use16BitColour = False Then
                Log("Warning: RalveRix cannot rotate the display in 32 bit colour")
                Log("Turning on 16 Bit Colour")
                Use16BitColour = True
            End If
            AntiAliasFonts = False
            dontswitchres = False
        End If


        ' Rotation also forces NoWaitVsync on and SleepWait to 0. It raises any dead zone whose X
        ' plus Y is under 8: above 480000 pixels both become 4, otherwise both become 2. For
        ' example, DeadZoneX 1 and DeadZoneY 1 at 1024x576 (589824 pixels) become 4 and 4.
        If RotatedPlus90 = True Then ' ' rotateplus90
            If NoWaitVsync = False Or SleepWait > 0 Then
                Log("Warning: RalveRix cannot rotate the display and wait for Vsync or sleep")
                Log("Turning off Vysnc and SleepWait")
                NoWaitVsync = True
                SleepWait = 0
            End If
            If widthScreen * heightScreen > 480000 Then
                If DeadZoneX + DeadZoneY < 8 Then
                    DeadZoneX = 4
                    DeadZoneY = 4
                End If
            Else
                If DeadZoneX + DeadZoneY < 8 Then
                    DeadZoneX = 2
                    DeadZoneY = 2
                End If
            End If
        End If

        ' anibak limits scale with the working size; for example, 800 / 9.4 is about 85.1 and 600
        ' / 9.4 about 63.8.
        anibak.MaxX = widthScreen / 9.4
        anibak.MaxY = heightScreen / 9.4

        ' With Nag set, the image already in PictureBox1 is shown and rotated in place to match
        ' the display, and DoEvents lets it paint before the slow DirectDraw setup.
        If Nag = True Then
            If LogMainLoop = True Then

                PictureBox1.Visible = True

                If RotatedPlus90 Then ' ' rotateplus90
                    If RotatedFlip = False Then
                        PictureBox1.Image.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Else
                        PictureBox1.Image.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    End If

                End If
                PictureBox1.Refresh()
                Application.DoEvents()
                Application.DoEvents()
            End If
        Else
            If LogMainLoop = True AndAlso StandAloneDVD = False Then ' Edit 2010 - New option to turn off the GE is Loading... background image
                If IsON(iniReadString("GENERAL", "ShowLoadingScreen", "True")) Then
                    Try
                        Log("Applying RalveRix is Loading Image")
                        ' The loading image comes from the theme folder; a missing or unreadable
                        ' file is logged and the picture box hidden, so initialisation goes on.
                        PictureBox1.Image = BitmapFromFile(Application.StartupPath & themedir & "gameexisloading.png")
                        PictureBox1.Visible = True
                        If RotatedPlus90 Then ' ' rotateplus90
                            If RotatedFlip = False Then
                                PictureBox1.Image.RotateFlip(RotateFlipType.Rotate90FlipNone)
                            Else
                                PictureBox1.Image.RotateFlip(RotateFlipType.Rotate270FlipNone)
                            End If
                        End If
                    Catch : Log("ERROR when loading Image. Probably does not exist.")
                        PictureBox1.Visible = False

                    End Try
                Else
                    PictureBox1.Visible = False
                End If
            Else
                PictureBox1.Visible = False
            End If
        End If

        Dim VOLCONTAINER As VolControl.Class1 ' ' fix secondary monitor volcontrol
        VOLCONTAINER = New VolControl.Class1 ' ' fix secondary monitor volcontrol
        ' Adds back a dead zone subtracted by an earlier call, so the size is the full mode size
        ' again before it is subtracted anew below; for example, 1020x764 with DeadZoneX and
        ' DeadZoneY of 4 returns to 1024x768.
        If DeadZoneApplied = True Then
            DeadZoneApplied = False
            ' set resolution back to original screen resolution
            widthScreen = widthScreen + DeadZoneX
            heightScreen = heightScreen + DeadZoneY
        End If

        ' Full screen removes the border and, with HideDesktop, hides the desktop icons and sets
        ' the wallpaper; windowed mode reverses both and restores a sizable border.
        ' VOLCONTAINER.TaskBar gets False for full screen and True for windowed.
        If Windowed = False Then
            Me.FormBorderStyle = FormBorderStyle.None
            VOLCONTAINER.TaskBar(False) ' fix taskbar
            If HideDesktop Then
                HideDesktopICONS()
                SetDesktopWallpaper()
            End If
        Else
            VOLCONTAINER.TaskBar(True) ' fix taskbar
            If HideDesktop Then
                ShowDesktopICONS()
                RestoreDesktopWallpaper()
            End If
            Me.FormBorderStyle = FormBorderStyle.Sizable
        End If

        ' Hides the loading picture again when ShowLoadingScreen is off or in stand-alone DVD
        ' mode, whichever branch above ran.
        If (LogMainLoop = True AndAlso Nag = False AndAlso IsON(iniReadString("GENERAL", "ShowLoadingScreen", "True")) = False) OrElse (StandAloneDVD = True) Then ' edit 2010 also turns off is loading when logmain is off or standaloneDVD
            PictureBox1.Visible = False
        End If

        '' Create the primary surface with 1 back buffer
        description.Clear()
        Dim surfacecaps As New SurfaceCaps

        ' xbitcolour is the depth logged and requested from SetDisplayMode: 32 unless 16-bit
        ' colour was chosen in the INI file or forced by rotation.
        Dim xbitcolour As Integer
        xbitcolour = 32
        If Use16BitColour = True Then
            xbitcolour = 16
        End If

        If DisplayOnSecondary = True Then ' ' fix secondary monitor volcontrol
            Try ' ' fix secondary monitor volcontrol
                If LogMainLoop = True Then Log("Creating DirectDraw Device: Secondary Device") ' ' fix secondary monitor volcontrol
                Dim deviceCollection As DevicesCollection ' ' fix secondary monitor volcontrol
                deviceCollection = New DevicesCollection(GetDevicesFlags.AttachedToDesktop) ' ' fix secondary monitor volcontrol
                Dim deviceInfo As DeviceInformation ' ' fix secondary monitor volcontrol
                ' The loop body is empty, so afterwards deviceInfo holds the last device attached
                ' to the desktop. An empty collection leaves it Nothing, the Description access
                ' throws, and the Catch falls back to the default device.
                For Each deviceInfo In deviceCollection ' ' fix secondary monitor volcontrol
                Next ' ' fix secondary monitor volcontrol
                If LogMainLoop = True Then Log("Using Device: " & deviceInfo.Description) ' ' fix secondary monitor volcontrol
                draw = New Device(deviceInfo.Driver) ' ' fix secondary monitor volcontrol
            Catch : If LogMainLoop = True Then Log("Error: Could not use Secondary Device, Trying Primary") ' ' fix secondary monitor volcontrol
                draw = New Device ' ' fix secondary monitor volcontrol
            End Try ' ' fix secondary monitor volcontrol
        Else
            Dim deviceCollection As DevicesCollection
            deviceCollection = New DevicesCollection(GetDevicesFlags.AttachedToDesktop + GetDevicesFlags.IncludeDetached + GetDevicesFlags.IncludeNonDisplay + GetDevicesFlags.None)
            Dim deviceInfo As DeviceInformation
            Dim currentDevice As Integer = 0
            If LogMainLoop = True Then Log("Creating DirectDraw Device")
            If LogMainLoop = True Then
                ' Only the second enumerated entry is logged as the device in use; in this branch
                ' the device itself comes from the default constructor.
                For Each deviceInfo In deviceCollection
                    If currentDevice = 1 Then
                        Log("Using Device: " & deviceInfo.Description)
                    End If
                    currentDevice += 1
                Next
            End If
            draw = New Device
        End If


        ' Exclusive full screen is requested only for true full screen; windowed and
        ' full-screen-windowed both end with the Normal cooperative level once the form is sized.
        If Windowed = False AndAlso FullScreenWindowed = False Then

            Application.DoEvents() '5-3-2005
            ' Set cooperative level to full screen and exclusive
            draw.SetCooperativeLevel(Me, CooperativeLevelFlags.FullscreenExclusive Or CooperativeLevelFlags.ExclusiveMode)

        Else

            If FullScreenWindowed = False Then
                Me.WindowState = FormWindowState.Normal

                SetWindowPos()

                ' The window goes back to 640x480 at the top-left corner if it runs past or
                ' exceeds the primary screen on either axis; for example, a 1000 pixel wide form
                ' at Left 400 on a 1280 pixel screen ends at 1400 and is reset.
                If Me.Width + Me.Left > (Screen.PrimaryScreen.Bounds.Width) Then
                    Me.Width = 640
                    Me.Top = 0
                    Me.Left = 0
                    Me.Height = 480
                End If
                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Width = 640
                    Me.Top = 0
                    Me.Left = 0
                    Me.Height = 480
                End If
                If Me.Height + Me.Top > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = 480
                    Me.Top = 0
                    Me.Left = 0
                    Me.Width = 640
                End If
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = 480
                    Me.Top = 0
                    Me.Left = 0
                    Me.Width = 640
                End If
                ' The clamps below enforce a 640x480 minimum, cap the size at the screen size and
                ' pull the window back on screen. On a screen narrower or shorter than 640x480 the
                ' final caps win, so the form matches the screen on that axis.
                If Me.Width < 640 Then Me.Width = 640
                If Me.Height < 480 Then Me.Height = 480


                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Width = Screen.PrimaryScreen.Bounds.Width
                End If
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = Screen.PrimaryScreen.Bounds.Height
                End If

                If Me.Left < 0 Then Me.Left = 0
                If Me.Top < 0 Then Me.Top = 0
                If Me.Left + Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Left = Screen.PrimaryScreen.Bounds.Width - Me.Width
                End If
                If Me.Top + Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Top = Screen.PrimaryScreen.Bounds.Height - Me.Height
                End If

                If Me.Width < 640 Then Me.Width = 640
                If Me.Height < 480 Then Me.Height = 480

                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Width = Screen.PrimaryScreen.Bounds.Width
                End If
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = Screen.PrimaryScreen.Bounds.Height
                End If
                If Me.Left > Screen.PrimaryScreen.Bounds.Width Then Me.Left = 0
                If Me.Top > Screen.PrimaryScreen.Bounds.Height Then Me.Top = 0
                Application.DoEvents()
            Else
                ' Full screen windowed covers the whole original desktop resolution.
                Me.Width = origwidthscreen
                Me.Height = origheightscreen
            End If

            Me.Show()
            Application.DoEvents()


            Me.Focus()
            If FullScreenWindowed = False Then

                If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                    Me.Width = Screen.PrimaryScreen.Bounds.Width
                End If
                If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Height = Screen.PrimaryScreen.Bounds.Height
                End If

                If Me.Width < 640 Then Me.Width = 640
                If Me.Height < 480 Then Me.Height = 480


                ' picdiffx and picdiffy are the frame sizes between the form and its client area.
                ' For example, an 800x600 form with a 784x562 client gives picdiffx 16 and
                ' picdiffy 35, and the lines below then give widthScreen 784 and heightScreen 562,
                ' because the two 3s cancel.
                picdiffy = Me.Height - ClientSize.Height - 3
                picdiffx = Me.Width - ClientSize.Width


                Try
                    ' The process with HideOSProcessID is killed once the window is shown; any
                    ' failure, such as the process having already exited, is ignored.
                    HideOSProcess = Process.GetProcessById(HideOSProcessID)
                    HideOSProcess.Kill()

                Catch

                End Try
            End If


            If FullScreenWindowed = False Then

                widthScreen = Me.Width - picdiffx
                heightScreen = Me.Height - picdiffy - 3
                DeadZoneApplied = False
            End If

            ' SetSizing runs only after widthScreen and heightScreen hold the new size and before
            ' the Normal cooperative level is set.
            SetSizing()


            draw.SetCooperativeLevel(Me, CooperativeLevelFlags.Normal)

            Me.Focus()
            TopMost = False

        End If

        Application.DoEvents()

        ' The display mode and dead-zone steps run for true full screen and for full screen
        ' windowed, never for plain windowed mode.
        If Windowed = False OrElse FullScreenWindowed = True Then
            'Set the display Mode
            If LogMainLoop = True Then
                Log("Setting Resolution to " & widthScreen & "x" & heightScreen & " " & xbitcolour.ToString & " bit color")
            End If
            If origwidthscreen = widthScreen AndAlso origheightscreen = heightScreen Then
                Me.Show()
            End If
            Try
            Catch
                Try

                    Application.DoEvents()

                    If widthScreen <> 640 Then
                        draw.SetDisplayMode(640, 480, 8, 0, True)
                    Else
                        draw.SetDisplayMode(800, 600, 8, 0, True)
                    End If

                Catch
                    Try

                        Application.DoEvents()
                        If widthScreen <> 640 Then
                            draw.SetDisplayMode(640, 480, 16, 0, True)
                        Else
                            draw.SetDisplayMode(800, 600, 16, 0, True)
                        End If

                    Catch


                    End Try
                End Try
            End Try
            Application.DoEvents()
            If dontswitchres = False Then

                Try
                    draw.SetDisplayMode(widthScreen, heightScreen, xbitcolour, 0, False)

                Catch

                    ' After a failed mode set, GetScreenSize refreshes the desktop size. If the
                    ' request differed from it, non-V2 themes fall back to the desktop resolution
                    ' without switching, re-applying the rotation limits above 800x600, while V2
                    ' themes raise an error out of this method.
                    GetScreenSize()

                    If origwidthscreen <> widthScreen OrElse origheightscreen <> heightScreen Then
                        If LogMainLoop = True Then
                            Log("Cannot Set Resolution")
                        End If

                        If IsV2Theme = False Then
                            Log("Trying current windows resolution")
                            dontswitchres = True
                            widthScreen = origwidthscreen
                            heightScreen = origheightscreen
                            If RotatedPlus90 = True Then ' ' rotateplus90
                                If widthScreen * heightScreen > 480000 Then
                                    If NoWaitVsync = False Or SleepWait > 0 Then
                                        Log("Error: RalveRix cannot rotate the display at a resolution greater than 800 X 600 and wait for Vsync or sleep")
                                        NoWaitVsync = True
                                        SleepWait = 0
                                    End If
                                    DeadZoneX = 4
                                    DeadZoneY = 4
                                End If
                            End If
                        Else
                            Err.Raise(0)
                        End If
                    End If

                End Try
            End If

            ' A non-zero dead zone shrinks the working size and marks DeadZoneApplied, so the next
            ' call can add it back; for example, 1024x768 with 4 and 4 becomes 1020x764.
            If DeadZoneX > 0 Or DeadZoneY > 0 Then
                DeadZoneApplied = True
                widthScreen = widthScreen - DeadZoneX
                heightScreen = heightScreen - DeadZoneY
            End If

            ' GameListTextX is widthScreen minus the distance between widthScreen and 256 + plusw.
            ' For example, width 800 with plusw 0 gives 800 - 544 = 256; whenever 256 + plusw is
            ' at most the width, the result equals 256 + plusw. It is recomputed after the
            ' rotation swap below.
            GameListTextX = Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * 1)

            If (LogMainLoop = True AndAlso IsON(iniReadString("GENERAL", "ShowLoadingScreen", "True")) = False) Then ' Edit 2010 - New option to turn off the GE is Loading... background image
                PictureBox1.Visible = False
            End If


            Application.DoEvents()

            Application.DoEvents()
        End If

        If LogMainLoop = True Then
            Log("Creating DirectDraw Surfaces")
        End If

        'Create the surfaces
        'If we are windowed we need to create another surface to aling the back and primary surfaces
        ' too when blting to the back surface
        If Windowed = True OrElse FullScreenWindowed = True Then
            ' Windowed and full-screen-windowed modes use a primary surface plus a separate
            ' off-screen back surface of the primary's size, or of the dead-zone-reduced size.
            ' setckblack resets ck before the back surface takes it as its source colour key.
            description.SurfaceCaps.PrimarySurface = True
            If LogMainLoop = True Then
                Log("Creating Primary Surface - Windowed Mode")
            End If
            front = New Surface(description, draw) ' ' create the primary surface get description (make primary surface)

            front.FillColor = Color.Black
            front.ForeColor = Color.Black
            description.Clear()
            'The back surface description
            description.Width = front.SurfaceDescription.Width
            description.Height = front.SurfaceDescription.Height
            If LogMainLoop = True Then
                Log("Creating Back Buffer")

            End If
            If DeadZoneApplied = True Then
                description.Width = widthScreen
                description.Height = heightScreen
            End If

            setckblack()
            back = New Surface(description, draw)
            back.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Else ' start full screen
            ' True full screen uses a complex flipping primary with one attached back buffer.
            description.SurfaceCaps.PrimarySurface = True
            description.SurfaceCaps.Flip = True
            description.SurfaceCaps.Complex = True
            description.BackBufferCount = 1
            If LogMainLoop = True Then
                Log("Creating Primary Surface - Full Screen Mode")
            End If
            If NoBuffering = False Then
                front = New Surface(description, draw) ' ' create the primary surface get description (make primary surface)
                If LogMainLoop = True Then

                    Log("Creating Back Buffer")
                End If
                surfacecaps.BackBuffer = True ' ' create the backbuffer surface get patch here if it fails right away

                setckblack()

                ' The attached back buffer is used only with no dead zone and no rotation.
                ' Otherwise the primary is cleared to 0 and an off-screen back surface of the
                ' working size is created, transposed when rotated; for example, 800x600 rotated
                ' gives a 600x800 back surface.
                If DeadZoneApplied = False And RotatedPlus90 = False Then
                    back = front.GetAttachedSurface(surfacecaps) ' ' create the backbuffer surface get patch here if it fails right away
                    back.ForeColor = Color.White


                    back.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                Else
                    front.ColorFill(0)


                    description.Clear()

                    description.Width = widthScreen
                    description.Height = heightScreen


                    If RotatedPlus90 = True Then ' ' rotateplus90

                        description.Width = heightScreen

                        description.Height = widthScreen

                    End If

                    back = New Surface(description, draw)

                    back.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                End If

            Else
                ' With NoBuffering the back surface is built from the same primary flipping
                ' description, and front is later pointed at this same surface.
                back = New Surface(description, draw)

            End If
            If LogMainLoop = False OrElse reinit = True Then

                Me.WindowState = FormWindowState.Maximized

            End If
            Me.Show()

        End If
        ' When rotated, the logical width and height are swapped so the rest of the program draws
        ' in the rotated orientation; 800x600 becomes 600x800, matching the transposed back
        ' surface.
        If RotatedPlus90 = True Then ' ' rotateplus90
            ReusedInt = widthScreen
            widthScreen = heightScreen
            heightScreen = ReusedInt
            description.Clear()

            description.Width = widthScreen
            description.Height = heightScreen
        End If

        GameListTextX = Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * 1)

        ' The two please-wait surfaces are disposed and reloaded as a pair, so the check on one
        ' covers both. The bar is loaded without the flip flag, unlike the main image.
        If Not surfacepleasewait Is Nothing Then
            surfacepleasewait.Dispose()
            surfacepleasewaitbar.Dispose()
            surfacepleasewait = Nothing
            surfacepleasewaitbar = Nothing
        End If
        description.Clear()
        surfacepleasewait = LoadSurface(Application.StartupPath & themedir & "pleasewait", description, RotatedPlus90, RotatedFlip)
        surfacepleasewait.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        description.Clear()
        surfacepleasewaitbar = LoadSurface(Application.StartupPath & themedir & "pleasewaitbar", description, RotatedPlus90, False)
        surfacepleasewaitbar.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        ThreadRotatedPlus90 = RotatedPlus90

        description.Clear()
        ' The old rotation helper surfaces are freed as a pair before new ones of the current back
        ' size are created below.
        If Not SurfaceBackRotated Is Nothing Then
            SurfaceBackRotated.Dispose()
            SurfaceBackRotated = Nothing
            SurfaceBackRotatedSrc.Dispose()
            SurfaceBackRotatedSrc = Nothing
        End If

        If LogMainLoop = True Then
            Log("Loading graphic surfaces")
        End If

        SetSizing()

        If NoBuffering = True AndAlso Windowed = False Then
            front = back
        End If

        ' In full screen, the mouse pointer is moved to a point far outside the display, which
        ' Windows clamps to the screen edge.
        If Windowed = False And LogMainLoop = True Then
            Dim myPoint As New Point(5000, 5000)

            Cursor.Position = myPoint
        End If

        ' The depth reported by the primary's device context overrides the settings: 4, 8, 16 or
        ' 24 force 16-bit mode and turn off anti-aliasing, and dc16BitColour records the outcome.
        ' GetDc and ReleaseDc must stay paired around this check.
        hdc = front.GetDc
        Select Case (GetDeviceCaps(hdc, 12))
            ' setting 16-bit
            Case 4, 8, 16, 24

                Use16BitColour = True
                AntiAliasFonts = False
                dc16BitColour = True

            Case Else
                dc16BitColour = False
        End Select



        front.ReleaseDc(hdc)


        ' SurfaceBackRotated takes the back surface's dimensions transposed, and
        ' SurfaceBackRotatedSrc takes them unchanged; both live in system memory and start filled
        ' with 0.
        description.Clear()
        description.Width = back.SurfaceDescription.Height
        description.Height = back.SurfaceDescription.Width

        description.SurfaceCaps.SystemMemory = True
        SurfaceBackRotated = New Surface(description, draw)
        description.Clear()

        description.SurfaceCaps.SystemMemory = True

        description.Width = back.SurfaceDescription.Width
        description.Height = back.SurfaceDescription.Height
        SurfaceBackRotatedSrc = New Surface(description, draw)
        SurfaceBackRotated.ColorFill(0)
        SurfaceBackRotatedSrc.ColorFill(0)

        ' The please-wait animation starts only on reinitialisation, in a logging run without Nag,
        ' once the surfaces it draws with exist.
        If Nag = False AndAlso LogMainLoop = True Then

            If reinit = True Then

                Application.DoEvents()

                StartPleaseWaitAni()
            End If

        End If
        description.Clear()

        description.Width = back.SurfaceDescription.Width
        description.Height = back.SurfaceDescription.Height
        ' With DoAlphaAni, two more back-sized surfaces are created. ck's range is set to 0 first,
        ' which also changes the shared ck for any later SetColorKey call.
        If DoAlphaAni = True Then
            BackBak2 = New Surface(description, draw)
            ck.ColorSpaceHighValue = 0
            ck.ColorSpaceLowValue = 0
            BackBak2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            description.Clear()

            description.Width = back.SurfaceDescription.Width
            description.Height = back.SurfaceDescription.Height
            backbak3 = New Surface(description, draw)
            backbak3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        End If
        ' RestoreSurfaces is the last step and receives nodispose; createddraw turns True after
        ' it, or straight away when DontLoadSurfaces is set.
        If Not DontLoadSurfaces Then
            If SetSizingX = True Then SetSizing()
            RestoreSurfaces(False, nodispose)
        End If
        createddraw = True

    End Sub


End Class
