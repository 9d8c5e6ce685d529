' Handles disposal, Windows Media Player setup, display-mode restore and the designer layout of
' the borderless black main form, plus two full-screen modes that run their own loops.
' StartupVideo plays an intro clip in one of two ways. It either decodes frames onto the
' DirectDraw back surface, or plays a DirectX Video object inside PictureBox1. ClipEnd, a left
' click or a failure ends playback by setting VidStopped. ShowPictureFullScreen scales the image
' named by snapfilename, fades it in through two DirectDraw surfaces, and reads KeyPressStatus
' each frame to close or to move selectedgame. When it moves, it reloads through GoTo main.
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports System.Threading
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectDraw
Imports RalveRix
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Management
Imports AxWMPLib

Partial Public Class mainform
    Inherits System.Windows.Forms.Form


#Region "Windows Form Designer generated code "
    'Required by the Windows Form Designer

    Protected Overloads Sub Dispose(ByVal disposing As Boolean)
        'Do not remove or move this Sub
        If disposing Then
            ' components is created in InitializeComponent; the Nothing check keeps Dispose from
            ' failing when it was never created.
            If (Not (components Is Nothing)) Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs whether or not disposing is True, so the form's own resources are
        ' released in both cases.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Creating the media player COM class is the only test of whether it is available; any failure
    ''' clears EnableJukeBox instead of propagating.
    ''' </summary>
    Public Sub EnableWM()
        Log("Initialising Windows Media Player Component")
        Try
            'If we can instantiate it, we'll go ahead
            wm = New WMPLib.WindowsMediaPlayerClass

        Catch
            EnableJukeBox = False
            Log("Error initialising Windows Media Player. Check you are using Version 9 orelse above")
        End Try

    End Sub

    ''' <summary>
    ''' Puts the display back into the mode DirectDraw replaced; errors are swallowed, including the
    ''' NullReferenceException raised when draw is Nothing.
    ''' </summary>
    Public Sub restoreOS()
        Try
            draw.RestoreDisplayMode()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' WithEvents lets handlers attach with a Handles clause; InitializeComponent creates this
    ''' timer enabled with a 60 ms interval.
    ''' </summary>
    Private WithEvents Timer4 As System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer4 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerPlayList = New System.Windows.Forms.Timer(Me.components)
        Me.ScreenSaver = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFade = New System.Windows.Forms.Timer(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.TimerLCD = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 205
        '
        'Timer4
        '
        Me.Timer4.Enabled = True
        Me.Timer4.Interval = 60
        '
        'TimerPlayList
        '
        Me.TimerPlayList.Interval = 407
        '
        'ScreenSaver
        '
        Me.ScreenSaver.Interval = 15998
        '
        'TimerFade
        '
        Me.TimerFade.Interval = 250
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(824, 500)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'TimerLCD
        '
        Me.TimerLCD.Enabled = True
        Me.TimerLCD.Interval = 500
        '
        'mainform
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(824, 500)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "mainform"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "RalveRix"
        Me.ResumeLayout(False)

    End Sub
#End Region


    ''' <summary>
    ''' Raised by the DirectX Video when the clip reaches its end; setting VidStopped is what ends
    ''' the wait loop in StartupVideo's Video branch.
    ''' </summary>
    Private Sub ClipEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles ourVideo.Ending
        If Not ourVideo Is Nothing Then
            ourVideo.Stop()
            VidStopped = True
            VidStop = True
        End If
    End Sub
    ''' <summary>
    ''' relativepath only matters when the StartupVideo setting does not name a folder that yields a
    ''' video; then it decides whether the setting is joined to the application folder.
    ''' </summary>
    Private Sub StartupVideo(Optional ByVal relativepath As Boolean = False)
        Dim relativepathvideo As String = ""
        Dim videos() As String
        Dim videocount As Integer = -1
        Dim localvideofolder As String

        Try
            ' When the setting is a folder, one trailing backslash is removed before the folder is
            ' listed.
            If Directory.Exists(iniReadString("GENERAL", "StartupVideo", "")) Then
                If Microsoft.VisualBasic.Right(iniReadString("GENERAL", "StartupVideo", ""), 1) = "\" Then
                    localvideofolder = Mid(iniReadString("GENERAL", "StartupVideo", ""), 1, Len(iniReadString("GENERAL", "StartupVideo", "")) - 1)
                Else
                    localvideofolder = iniReadString("GENERAL", "StartupVideo", "")
                End If
                ' Double backslashes are collapsed and forward slashes turned into backslashes;
                ' only FileInfo entries are kept, so subdirectories returned by the listing are
                ' skipped.
                For Each info As IO.FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(localvideofolder, "\\", "\"), "/", "\"), "", "*.avi;*.mpg;*.mpeg;*.asf;*.wmv", False)

                    If TypeOf (info) Is System.IO.FileInfo Then
                        videocount += 1
                        ' The array grows by one per match, so videocount ends as the last index,
                        ' or stays -1 when nothing matched.
                        ReDim Preserve videos(videocount)
                        videos(videocount) = info.FullName
                    End If
                Next
                If videocount > -1 Then
                    ' Rnd() * videocount lies in [0, videocount) and is rounded to an index. With
                    ' 3 videos (videocount 2), 0.8 gives 1.6, which becomes index 2. The index
                    ' never exceeds the last element.
                    relativepathvideo = videos(Rnd() * videocount)
                End If

            End If
        Catch ex As Exception
        End Try

        ' If no folder video was chosen, whether from an empty folder, a non-folder setting or an
        ' exception, the setting itself is used as the file path.
        If relativepathvideo = "" Then
            If Not relativepath Then
                relativepathvideo = iniReadString("GENERAL", "StartupVideo", "")
            Else
                relativepathvideo = Replace(Application.StartupPath & "\" & iniReadString("GENERAL", "StartupVideo", ""), "\\", "\")
            End If
        End If
        ' Two suffixes are taken because ".mpeg" is five characters. Only existing .avi, .mpg or
        ' .mpeg files use the frame-by-frame path, while .wmv or .asf picks fall through to the
        ' Video branch.
        Dim strExt As String = LCase(Microsoft.VisualBasic.Right(relativepathvideo, 4))
        Dim strExt2 As String = LCase(Microsoft.VisualBasic.Right(relativepathvideo, 5))
        If (strExt = ".avi" Or strExt = ".mpg" Or strExt2 = ".mpeg") AndAlso File.Exists(relativepathvideo) Then
            If Not Nag Then StopPleaseWaitAni()
            ' The picture box is hidden and the back surface cleared to black, so frames drawn
            ' onto the DirectDraw surface are not covered.
            Me.PictureBox1.Visible = False
            Application.DoEvents()
            back.ColorFill(0)

            InitializeVideoPlayer()
            ' ThreadRun(0) here is paired with ThreadRun(1) after the player is uninitialised;
            ' both calls bracket the whole playback.
            ThreadRun(0)
            OpenVideo(relativepathvideo, hdc, True)
            StartVideo()
            ' Any exception from updating, drawing or flipping sets VidStopped, so a failing
            ' decoder ends the loop instead of spinning; VideoComplete returning nonzero also ends
            ' it.
            While VidStopped = False And VideoComplete() = 0
                Try
                    Functions.Update()
                Catch
                    VidStopped = True
                End Try
                ' The back surface's DC is taken and released within each frame, so the surface is
                ' free again before FlipSurfaces runs.
                hdc = back.GetDc
                Try
                    DrawNewFrame(hdc, widthScreen, heightScreen, 0)
                Catch
                    VidStopped = True
                End Try

                back.ReleaseDc(hdc)
                If EnableJoystick Then
                    CheckJoystick()
                End If

                If KeyboardDirectInput Then
                    keyboard.ProcessInput()
                End If

                ' A left click skips the clip; GetAsyncKeyState's nonzero result is treated as
                ' True.
                If GetAsyncKeyState(Keys.LButton) Then
                    VidStopped = True
                End If
                Application.DoEvents()
                Sleep(7)
                Try
                    FlipSurfaces(True)
                Catch
                    VidStopped = True
                End Try

                ' Created turns False once the form's handle is destroyed, which stops playback
                ' when the form closes mid-clip.
                If Created = False Then
                    VidStopped = True
                End If
            End While
            StopVideo()

            UninitializeVideoPlayer()
            ThreadRun(1)
            ' Returning here keeps the Video branch below from replaying the same clip.
            Exit Sub
        End If

        Try
            ' This method never resets VidStopped, so the Video branch plays only if it is still
            ' False on entry.
            If VidStopped = False Then
                Application.DoEvents()
                Me.PictureBox1.Visible = True
                ourVideo = New Video(relativepathvideo)
                ' Setting Owner renders the clip inside PictureBox1, which is then sized to the
                ' screen.
                ourVideo.Owner = Me.PictureBox1
                ourVideo.Play()
                Me.PictureBox1.Width = widthScreen
                Me.PictureBox1.Height = heightScreen
                ' The loop is paced by a vertical-blank wait, whose errors are ignored, plus a 14
                ' ms sleep; it ends on ClipEnd or a left click.
                While VidStopped = False
                    If EnableJoystick Then
                        CheckJoystick()
                    End If
                    If KeyboardDirectInput Then
                        keyboard.ProcessInput()
                    End If
                    If GetAsyncKeyState(Keys.LButton) Then
                        VidStopped = True
                    End If

                    Application.DoEvents()
                    Try
                        draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)
                    Catch
                    End Try

                    Sleep(14)
                End While
                If Not ourVideo Is Nothing Then
                    ourVideo.Stop()
                    ourVideo.Dispose()
                    ' DoClose is cleared after the clip is released, so a close request raised
                    ' during the video is not acted on later.
                    DoClose = False
                End If
            End If
        Catch
        End Try
        ' Reached after the Video branch finishes or fails, so the picture box is hidden again in
        ' either case.
        Me.PictureBox1.Visible = False
    End Sub
    ''' <summary>
    ''' Runs its own loop until BACK, HOME or DoClose. playsound only adds the select sound on
    ''' entry.
    ''' </summary>
    Private Sub ShowPictureFullScreen(Optional ByVal playsound As Boolean = False)
        If snapfilename = "" Then Exit Sub
        If playsound Then PlaySelectWAV()
        Dim rectdest As Rectangle


        ' drawsnaps fills snapfilename for selectedgame; the navigation loops below rely on this
        ' by clearing snapfilename and then calling it.
        drawsnaps(False, True, True)

        ReusedInt = 0

        Dim bypassproportion As Boolean
' GoTo main from the navigation code re-enters here, reloading the image and restarting the fade
' at zero.
main:
        Do
            bypassproportion = True
            img = BitmapFromFile(snapfilename)
            'trying to get proportions correct
            Dim ratio As Double
            Dim desratio As Double
            ' The image is fitted inside the screen. Example: 1600x900 on 800x600 has ratio 1.78 ≥
            ' 1.33, so adjust is 0.5, giving 800x450. Example: 640x480 on 1280x720 has ratio 1.33
            ' < 1.78, so adjust is 1.5, giving 960x720.
            ratio = img.Width / img.Height
            desratio = widthScreen / heightScreen
            Dim adjust As Double
            If ratio >= desratio Then
                adjust = widthScreen / img.Width
            Else
                adjust = heightScreen / img.Height
                bypassproportion = False
            End If


            rectdest.Height = img.Height * adjust
            rectdest.Width = img.Width * adjust

            ' On full-screen modes under 289 lines, the fit is stretched as if the display were
            ' 4:3 and then clamped. Example: 400x300 on 720x240 fits to 320x240, then the width is
            ' multiplied by 3/1.33 to give 722, which is clamped to 720.
            If heightScreen < 289 AndAlso Windowed = False Then
                If ratio >= desratio Then
                    rectdest.Height = rectdest.Height * (1.33 / (widthScreen / heightScreen))
                Else
                    rectdest.Width = rectdest.Width * ((widthScreen / heightScreen) / 1.33)
                End If
                If rectdest.Height > heightScreen Then rectdest.Height = heightScreen
                If rectdest.Width > widthScreen Then rectdest.Width = widthScreen
            End If
            ' Centres the image. For 800x450 on 800x600, Y is (600-450)/2 = 75.
            rectdest.X = (widthScreen - rectdest.Width) / 2
            rectdest.Y = (heightScreen - rectdest.Height) / 2

            ' picrect is the source rectangle inside the snapshot surfaces and has the same size
            ' as rectdest, so each blit copies 1:1 without rescaling.
            picrect.X = 0
            picrect.Y = 0
            picrect.Width = rectdest.Width
            picrect.Height = rectdest.Height

            ' Resampling happens once in GDI+ onto a black-filled 32-bit bitmap. surfacesnap1 then
            ' holds the image and surfacesnap2 serves as the per-frame blend target.
            Dim imagerealsize As New System.Drawing.Bitmap(picrect.Width, picrect.Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
            Dim imggraph As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(imagerealsize)

            imggraph.SmoothingMode = imggraph.SmoothingMode.HighQuality
            imggraph.CompositingQuality = CompositingQuality.HighQuality

            Dim brunshesPO As New SolidBrush(Color.FromArgb(0, 0, 0))

            imggraph.FillRectangle(brunshesPO, 0, 0, picrect.Width, picrect.Height)

            imggraph.DrawImage(img, 0, 0, picrect.Width, picrect.Height)
            imggraph.Dispose()
            brunshesPO.Dispose()
            ' Surfaces from a previous call or a previous pass through main are released; the
            ' error when they are still Nothing is ignored.
            Try
                surfacesnap1.Dispose()
                surfacesnap1 = Nothing
            Catch ex As Exception
            End Try
            Try
                surfacesnap2.Dispose()
                surfacesnap2 = Nothing
            Catch ex As Exception
            End Try
            description.Clear()
            description.Clear()

            surfacesnap1 = New Surface(imagerealsize, description, draw)
            surfacesnap2 = New Surface(imagerealsize, description, draw)
            imagerealsize.Dispose()
            surfacesnap2.ColorFill(0)

            Dim direction As Integer
            If Rnd(1) <= 0.5 Then
                direction = 1
            Else
                direction = 2
            End If
            Dim direction2 As Integer
            If Rnd(1) <= 0.5 Then
                direction2 = 1
            Else
                direction2 = 2
            End If
            Dim starty As Double = heightScreen / 2
            Dim difference As Double = picrect.Width / rectdest.Width
            Dim fixed As Integer = 0
            direction = 2

            Try ' incase source is too small or the screen too big so it wont unload, then it crashes

                Do
                    ' When CheckEhShell is set, a running process named ehshell closes the view.
                    If CheckEhShell Then If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then Exit Do
                    Application.DoEvents()
                    ' A minimised or undersized window skips drawing and input for 600 ms per pass
                    ' until the window is large enough again.
                    If Windowed Then
                        If DoClose = False Then
                            If Me.Width < 630 OrElse Me.Height < 260 OrElse Me.WindowState = FormWindowState.Minimized Then
                                Sleep(600)
                                GoTo nextin
                            End If
                        End If
                    End If

                    starty = starty - 0.2
                    If starty < 0 Then starty = 0
                    Dim currentposition As Rectangle = picrect
                    Dim currentposition2 As Rectangle
                    currentposition2 = rectdest

                    ' fixed is the alpha passed to AlphaBlendDCs. It rises by 4 per frame and caps
                    ' at 255 on the 64th frame, so the fade lasts 64 frames and then holds fully
                    ' opaque.
                    fixed = fixed + 4
                    If fixed > 255 Then fixed = 255
                    Sleep(4)
                    If Windowed = False Then
                        back.ColorFill(0)
                    Else
                        ' Windowed mode clears the back buffer by blitting SurfaceBlack over its
                        ' whole area instead of using ColorFill.
                        back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
                    End If
                    surfacesnap2.ColorFill(0)

                    ' Alpha Mask
                    If PicturesAlphaBlend = True Then

                        ' surfacesnap1 is blended at alpha fixed onto the freshly blackened
                        ' surfacesnap2 through their DCs. Both DCs are released before
                        ' surfacesnap2 is blitted to the back buffer.
                        hdc = surfacesnap2.GetDc
                        HDC2 = surfacesnap1.GetDc

                        AlphaBlendDCs(picrect.X, picrect.Y, picrect.Width, picrect.Height, picrect.X, picrect.Y, picrect.Width, picrect.Height, HDC2, hdc, fixed)
                        surfacesnap1.ReleaseDc(HDC2)
                        surfacesnap2.ReleaseDc(hdc)

                        back.Draw(rectdest, surfacesnap2, picrect, DrawWait)

                    Else
                        ' Without alpha blending, the image is drawn fully opaque from the first
                        ' frame.
                        back.Draw(rectdest, surfacesnap1, picrect, DrawWait)
                    End If

                    FlipSurfaces(True)
                    If EnableJoystick Then
                        CheckJoystick()
                    End If

                    If KeyboardDirectInput Then
                        keyboard.ProcessInput()
                    End If


                    ' KeyPressStatus is refreshed by the joystick and keyboard polling just above;
                    ' BACK, HOME or a close request leaves the view.
                    If KeyPressStatus = "BACK" OrElse KeyPressStatus = "HOME" OrElse DoClose = True Then
                        PlaySelectWAV()
                        Exit Do
                    End If


                    ' For these list types, navigation only stops on games whose RomName equals
                    ' tmpgamelist's RomName or CloneOf; for other list types, any game with a
                    ' suitable snapshot qualifies.
                    If GameListType = 7 Or GameListType = 1001 Or GameListType = 1002 Or GameListType = 1003 Then
                        If KeyPressStatus = "RIGHT" OrElse KeyPressStatus = "DOWN" Then
                            Dim tmp As Integer = selectedgame
                            oldselectedgame = -20
                            ' The index steps forward and wraps from maxgames to 1. It stops at
                            ' the first qualifying game whose snapshot is not video; "mpeg" has no
                            ' dot because only four characters are compared.
                            While True
                                selectedgame += 1
                                If selectedgame > maxgames Then
                                    selectedgame = 1
                                End If
                                snapfilename = ""
                                drawsnaps(False, True, True)

                                If snapfilename <> "" Then
                                    If gamelist(selectedgame).RomName <> tmpgamelist.RomName AndAlso gamelist(selectedgame).RomName <> tmpgamelist.CloneOf Then
                                        Continue While
                                    End If
                                    Dim strExt As String = LCase(Microsoft.VisualBasic.Right(snapfilename, 4))
                                    If strExt <> ".avi" AndAlso strExt <> ".mpg" AndAlso strExt <> "mpeg" AndAlso strExt <> ".mng" Then
                                        Exit While
                                    End If
                                End If
                            End While
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            Sleep(30)
                            ' The image is reloaded only when the selection actually changed;
                            ' landing back on tmp keeps the current image and fade.
                            If tmp <> selectedgame Then
                                GoTo main
                            End If
                        ElseIf KeyPressStatus = "LEFT" OrElse KeyPressStatus = "UP" Then
                            Dim tmp As Integer = selectedgame
                            oldselectedgame = -20
                            ' Same search stepping backwards, wrapping from 1 to maxgames.
                            While True
                                selectedgame -= 1
                                If selectedgame < 1 Then
                                    selectedgame = maxgames
                                End If
                                snapfilename = ""
                                drawsnaps(False, True, True)
                                If snapfilename <> "" Then
                                    If gamelist(selectedgame).RomName <> tmpgamelist.RomName AndAlso gamelist(selectedgame).RomName <> tmpgamelist.CloneOf Then
                                        Continue While
                                    End If
                                    Dim strExt As String = LCase(Microsoft.VisualBasic.Right(snapfilename, 4))
                                    If strExt <> ".avi" AndAlso strExt <> ".mpg" AndAlso strExt <> "mpeg" AndAlso strExt <> ".mng" Then
                                        Exit While
                                    End If
                                End If
                            End While
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            Sleep(30)
                            If tmp <> selectedgame Then
                                GoTo main
                            End If
                        End If
                    Else
                        ' Same forward search without the RomName or CloneOf filter.
                        If KeyPressStatus = "RIGHT" OrElse KeyPressStatus = "DOWN" Then
                            Dim tmp As Integer = selectedgame
                            oldselectedgame = -20
                            While True
                                selectedgame += 1
                                If selectedgame > maxgames Then
                                    selectedgame = 1
                                End If

                                snapfilename = ""
                                drawsnaps(False, True, True)

                                If snapfilename <> "" Then
                                    Dim strExt As String = LCase(Microsoft.VisualBasic.Right(snapfilename, 4))
                                    If strExt <> ".avi" AndAlso strExt <> ".mpg" AndAlso strExt <> "mpeg" AndAlso strExt <> ".mng" Then
                                        Exit While
                                    End If
                                End If
                            End While
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            Sleep(30)
                            If tmp <> selectedgame Then
                                GoTo main
                            End If
                        ElseIf KeyPressStatus = "LEFT" OrElse KeyPressStatus = "UP" Then
                            ' Same backward search without the filter.
                            Dim tmp As Integer = selectedgame
                            oldselectedgame = -20
                            While True
                                selectedgame -= 1
                                If selectedgame < 1 Then
                                    selectedgame = maxgames
                                End If
                                snapfilename = ""
                                drawsnaps(False, True, True)
                                If snapfilename <> "" Then
                                    Dim strExt As String = LCase(Microsoft.VisualBasic.Right(snapfilename, 4))
                                    If strExt <> ".avi" AndAlso strExt <> ".mpg" AndAlso strExt <> "mpeg" AndAlso strExt <> ".mng" Then
                                        Exit While
                                    End If
                                End If
                            End While
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            Sleep(30)
                            If tmp <> selectedgame Then
                                GoTo main
                            End If
                        End If
                    End If
' Target of the undersized-window skip, which goes straight to the next pass.
nextin:
                Loop
            Catch ex As Exception
            End Try
            ' The outer Do repeats only through GoTo main; any exit from the inner loop, including
            ' a caught exception, ends the view.
            Exit Do
        Loop
        oldselectedgame = -20
        ' Clearing KeyPressStatus keeps the key that closed the view from acting again on the
        ' screen the caller returns to.
        KeyPressStatus = ""
    End Sub

End Class
