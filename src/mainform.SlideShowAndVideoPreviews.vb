' Runs two full-screen media modes over gamelist: a slideshow that fades each picture file onto
' DirectDraw surfaces with random zoom and pan motion, and a pass that plays each listed video,
' seeks to its middle and saves a PNG capture under MEDIA\VIDEOS. Both walk gamelist from index 1
' and stop at the first entry with an empty RomName. Both poll input inside their loops through
' Application.DoEvents, CheckJoystick and keyboard.ProcessInput. Both leave on BACK, or when
' CheckEhShell is set and an ehshell process is running.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.VisualBasic

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows each gamelist picture whose Recommended is not "1000", fading it in over the previous
    ''' frame and holding it for SlideDuration seconds. After the last picture it starts again from
    ''' the first. Control moves by GoTo between newsnap (restart), increasepic (choose the next
    ''' index) and the per-picture Try. Any exception, BACK, DoClose or a running ehshell leaves the
    ''' Try and ends the show.
    ''' </summary>
    Private Sub PlaySlideShow()
        ' s1 holds the new picture at screen size, and s2 holds a copy of what back showed before
        ' it, so a fade blends from the old frame to the new one.
        Dim s1, s2 As Surface
        Dim repeatedhits, movetoend As Boolean

        Dim picnum As Int32
        Dim i As Int32
        Dim lastpic As Int32
        Dim x As Int32
        Dim times As Int32 = Environment.TickCount

        movetoend = False
        Dim downloadedsnaps As Boolean
        downloadedsnaps = False

        Dim scrolldir As Int32

        ' If no entry before the first empty RomName has a Recommended other than "1000", there is
        ' nothing to show. The show then sets GameListType to 120 and returns without creating any
        ' surfaces.
        For picnum = 1 To UBound(gamelist)
            If gamelist(picnum).RomName = "" Then
                Exit For
            End If
            If gamelist(picnum).Recommended <> "1000" Then downloadedsnaps = True
        Next
        If Not downloadedsnaps Then
            GameListType = 120
            Return
        End If

        i = 0

        Dim backdescription As SurfaceDescription
        backdescription = back.SurfaceDescription()
        ' Both work surfaces copy the back buffer's description, so they match its size and pixel
        ' format and can be blitted whole onto it.
        s1 = New Surface(backdescription, draw)
        s2 = New Surface(backdescription, draw)

        ' The screensaver timer stays off for the whole show; at the end it is turned back on only
        ' when AttractModetimer is above zero.
        ScreenSaver.Enabled = False

        Dim maxtime As Int32
        maxtime = SlideDuration
        repeatedhits = False

        Dim halfmaxtime As Single
newsnap:
        ' Reached at the start and whenever the index runs past the listed entries. The current
        ' frame is kept in s2 before back and s1 are blanked, so the first picture of a new round
        ' fades from it.
        s2.DrawFast(0, 0, back, DrawFastWait)
        If Windowed = False Then
            back.ColorFill(0)
            s1.ColorFill(0)
        Else
            back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
            s1.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
        End If

        '---------------start doing pictures as show
        picnum = 0
        ' lastpic ends on the first index with an empty RomName, or one past UBound when none is
        ' empty. Subtracting one gives the last listed entry, held at 1 so the wrap target is
        ' never index 0.
        For lastpic = 1 To UBound(gamelist)
            If gamelist(lastpic).RomName = "" Then
                Exit For
            End If
        Next
        lastpic = lastpic - 1
        If lastpic = 0 Then lastpic = 1
increasepic:
        ' OrElse and AndAlso short-circuit here, so gamelist(picnum + 1) is read only when moving
        ' back with picnum not negative. A negative picnum (LEFT on the first picture) or stepping
        ' back onto a skipped "1000" entry wraps to the last listed picture.
        If picnum < 0 OrElse (movetoend AndAlso gamelist(picnum + 1).Recommended = "1000") Then
            picnum = lastpic - 1
        End If
        picnum = picnum + 1
        movetoend = False
        ' Running off the end or onto an empty RomName restarts from index 1 via newsnap. Entries
        ' marked "1000" are passed over by looping back to increasepic with movetoend already
        ' cleared, so skipping always goes forward.
        If picnum > UBound(gamelist) Then GoTo newsnap
        If gamelist(picnum).RomName = "" Then GoTo newsnap
        If gamelist(picnum).Recommended = "1000" Then
            GoTo increasepic
        End If
        Try
            LCDText.Item = gamelist(picnum).GameName

            ' i counts the pictures shown; from the second one on, s2 takes the frame currently on
            ' back so the fade starts from the previous picture.
            i = i + 1
            If i > 1 Then
                s2.DrawFast(0, 0, back, DrawFastWait)
            End If

            Try
                img.Dispose()
                img = Nothing
            Catch ex As Exception
            End Try
            snapfilename = gamelist(picnum).RomName
            Dim widthbased As Boolean
            widthbased = True
            ' snapfilename is the RomName itself here. A file that can't be loaded throws, and the
            ' outer Catch absorbs that and ends the show.
            img = BitmapFromFile(snapfilename)

            Dim rcSurf As Rectangle
            Dim imageaspect, screenaspect As Double
            Dim resizefactor As Double
            imageaspect = img.Width / img.Height
            screenaspect = widthScreen / heightScreen
            ' Fits the picture inside the screen while keeping its shape: a wider image is scaled
            ' to full width, a taller one to full height. Example: on an 800x600 screen (1.333) a
            ' 640x360 image (1.778) gets factor 1.25, becomes 800x450 and is centered at Y=75.
            If imageaspect >= screenaspect Then
                resizefactor = widthScreen / img.Width
            Else
                resizefactor = heightScreen / img.Height
                widthbased = False
            End If
            rcSurf.Height = img.Height * resizefactor
            rcSurf.Width = img.Width * resizefactor
            ' On full-screen modes under 289 lines the picture is stretched toward a 1.33 shape
            ' and then clamped to the screen. Example: on a 640x240 screen (2.667) a 320x240 image
            ' gets height factor 1, and its width times 2.667/1.33 gives about 642, clamped to
            ' 640.
            If heightScreen < 289 And Windowed = False Then

                If imageaspect >= screenaspect Then
                    rcSurf.Height = rcSurf.Height * (1.33 / (widthScreen / heightScreen))
                Else
                    rcSurf.Width = rcSurf.Width * ((widthScreen / heightScreen) / 1.33)
                End If
                If rcSurf.Height > heightScreen Then rcSurf.Height = heightScreen
                If rcSurf.Width > widthScreen Then rcSurf.Width = widthScreen

            End If

            rcSurf.X = (widthScreen - rcSurf.Width) / 2
            rcSurf.Y = (heightScreen - rcSurf.Height) / 2

            ' picrect has the same size as rcSurf but sits at the origin, so the resized bitmap is
            ' copied 1:1 from picrect into rcSurf on screen.
            picrect.X = 0
            picrect.Y = 0
            picrect.Width = rcSurf.Width
            picrect.Height = rcSurf.Height

            Dim resizedImage1 As Bitmap
            Dim g1 As Graphics
            resizedImage1 = New Bitmap(picrect.Width, picrect.Height, Imaging.PixelFormat.Format32bppRgb)

            g1 = Graphics.FromImage(resizedImage1)
            g1.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g1.CompositingQuality = Drawing2D.CompositingQuality.HighQuality



            Dim solidbrush1 As SolidBrush
            solidbrush1 = New SolidBrush(Color.FromArgb(0, 0, 0))
            g1.FillRectangle(solidbrush1, 0, 0, picrect.Width, picrect.Height)
            Dim ratio1, ratio2 As Double


            ratio1 = rcSurf.Width / rcSurf.Height / 1.2
            ratio2 = rcSurf.Height / rcSurf.Width / 1.2
            ' The zoom step sizes depend only on the screen shape. On 800x600, ratio1 = 1.333/3.2,
            ' about 0.417, and ratio2 = 0.75/3.2, about 0.234 pixels per ystart unit.
            ratio1 = widthScreen / heightScreen / 3.2
            ratio2 = heightScreen / widthScreen / 3.2


            g1.DrawImage(img, 0, 0, (picrect.Width), (picrect.Height))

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

            ' The previous picture's surfaces are disposed first, so pictures don't pile up
            ' surfaces. surfacesnap1 is the one drawn onto s1 and back.
            surfacesnap1 = New Surface(resizedImage1, description, draw)
            surfacesnap2 = New Surface(resizedImage1, description, draw)

            '-------------now begin alphablending-----------

            Dim slidetype As Int32
            Dim ran1 As Single
            ' slidetype picks the motion. About a third of the time it is 1 (zoom in from the
            ' fitted size) and a third of the time 2 (start enlarged and shrink back). Otherwise
            ' it is 3 for images no wider than the screen shape and 4 for wider ones.
            ran1 = Rnd() 'zoom 
            If ran1 >= 0.66 Then
                slidetype = 1
            ElseIf ran1 >= 0.33 Then
                slidetype = 2
            ElseIf imageaspect <= screenaspect Then
                slidetype = 3
            Else
                slidetype = 4
            End If

            ran1 = Rnd() 'direction
            If ran1 <= 0.5 Then
                scrolldir = 1
            Else
                scrolldir = 2
            End If


            halfmaxtime = heightScreen / 2

            Dim ystart As Int32
            Dim deltaxstart As Double
            Dim scale1 As Double

            ystart = 0


            scale1 = picrect.Width / rcSurf.Width
            x = 0
            If Windowed = False Then
                s1.ColorFill(0)
            Else
                s1.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
            End If


            ' s1 now holds the new picture centered on black, and the fade blends this surface
            ' onto back.
            s1.Draw(rcSurf, surfacesnap1, picrect, DrawWait)

            Try
                resizedImage1.Dispose()
                resizedImage1 = Nothing
            Catch ex As Exception
            End Try
            Try
                g1.Dispose()
                g1 = Nothing
            Catch ex As Exception
            End Try

            If slidetype = 1 Then
                ystart = 0
            Else
                ' Types 2 to 4 start at the largest offset, where ratio2*ystart is about
                ' heightScreen/5.5, and count down to 0. Type 1 starts at 0 and counts up until it
                ' passes that limit. Example on 800x600: 600/5.5/0.234 gives about 465.
                ystart = heightScreen / 5.5 / ratio2
            End If

            ' deltaxstart keeps the starting offset as the fixed enlargement that types 3 and 4
            ' use on one axis.
            deltaxstart = ystart
            times = Environment.TickCount
            Do

                If CheckEhShell Then
                    If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                        Exit Try
                    End If
                End If

                If slidetype = 1 Then
                    If ratio2 * (ystart) > heightScreen / 5.5 Then
                    Else
                        ystart = ystart + 1
                    End If
                Else
                    If ystart > 0 Then
                        ystart = ystart - 1
                    End If
                End If

                Application.DoEvents()
                ' A tiny or minimized window skips drawing, but the time spent hidden still counts
                ' toward maxtime, so a picture can time out unseen.
                If Windowed = True And DoClose = False Then
                    If Width < 630 Or Height < 260 Or WindowState = FormWindowState.Minimized Then
                        Sleep(600)
                        Continue Do
                    End If
                End If
                If EnableJoystick Then CheckJoystick()
                If KeyboardDirectInput Then keyboard.ProcessInput()

                Dim sourcerect, destrect As Rectangle
                destrect = picrect
                sourcerect = rcSurf


                x = x + 5

                ' LEFT steps back one picture: picnum minus 2, plus the 1 added at increasepic.
                ' Either arrow switches to manual browsing: repeatedhits turns off the fade and
                ' maxtime becomes 490 seconds, so the picture stays up until another key.
                If KeyPressStatus = "LEFT" Or KeyPressStatus = "RIGHT" Then

                    If Windowed = False Then
                        back.ColorFill(0)
                        s1.ColorFill(0)
                        s2.ColorFill(0)
                        front.ColorFill(0)
                    Else
                        back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
                        s1.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
                        s2.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)

                    End If
                    If KeyPressStatus = "LEFT" Then
                        picnum = picnum - 2
                        movetoend = True
                    End If
                    repeatedhits = True

                    maxtime = 490
                    Sleep(60)
                    Application.DoEvents()
                    GoTo increasepic

                End If
                ' ENTER during manual browsing resumes the timed show with SlideDuration and
                ' fades, continuing with the next picture.
                If KeyPressStatus = "ENTER" And repeatedhits Then
                    If Windowed = False Then
                        back.ColorFill(0)
                        s1.ColorFill(0)
                        s2.ColorFill(0)
                    Else
                        back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
                        s1.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)
                        s2.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), CType(2048, DrawFlags) Or DrawWait, ble)

                    End If
                    repeatedhits = False
                    maxtime = SlideDuration
                    Sleep(60)
                    Application.DoEvents()
                    GoTo increasepic

                End If

                ' x is the fade alpha. It rises by 5 per frame and is capped at 255, so a fade
                ' takes about 51 frames; in manual mode it jumps straight to 255.
                If repeatedhits Then x = 255
                If x > 255 Then x = 255


                Sleep(4)
                ' Each frame repaints the old frame from s2, then blends s1 over it with alpha x.
                ' The destination rectangle is larger than the screen by ratio1*ystart and
                ' ratio2*ystart on each side, which gives the zoom. Type 3 keeps the horizontal
                ' enlargement at deltaxstart and moves the vertical offset as ystart falls; type 4
                ' swaps the axes.
                If PicturesAlphaBlend And (repeatedhits = False) Then
                    back.DrawFast(0, 0, s2, DrawFastWait)
                    hdc = back.GetDC
                    HDC2 = s1.GetDC
                    If slidetype = 1 Or slidetype = 2 Then
                        Functions.AlphaBlendDCs(0, 0, widthScreen, heightScreen, (0 - ratio1 * (ystart)), (0 - ratio2 * (ystart)), widthScreen + 2 * (ratio1 * (ystart)), heightScreen + 2 * ((ratio2 * (ystart))), HDC2, hdc, x)
                    ElseIf slidetype = 3 Then
                        Functions.AlphaBlendDCs(0, 0, widthScreen, heightScreen, (0 - ratio1 * (deltaxstart)), (0 - ratio2 * (deltaxstart - ystart)), widthScreen + 2 * (ratio1 * (deltaxstart)), heightScreen + 2 * ((ratio2 * (deltaxstart))) - (ratio2 * (deltaxstart - ystart)), HDC2, hdc, x)
                    Else
                        Functions.AlphaBlendDCs(0, 0, widthScreen, heightScreen, (0 - ratio1 * (deltaxstart - ystart)), (0 - ratio2 * (deltaxstart)), widthScreen + 2 * (ratio1 * (deltaxstart)) - (ratio1 * (deltaxstart - ystart)), heightScreen + 2 * ((ratio2 * (deltaxstart))), HDC2, hdc, x)
                    End If
                    ' Both device contexts are released before FlipSurfaces, because a DirectDraw
                    ' surface with an open DC cannot be blitted or flipped.
                    s1.ReleaseDC(HDC2)
                    back.ReleaseDC(hdc)

                Else
                    back.ColorFill(0)
                    back.Draw(rcSurf, surfacesnap1, picrect, DrawWait)
                End If

                FlipSurfaces(True)

                If KeyPressStatus = "BACK" OrElse DoClose Then
                    PlaySelectWAV()
                    Exit Try
                End If

                ' Input is polled again after the flip and checked once more, so a BACK or DoClose
                ' arriving during the frame ends the show before the time check.
                If EnableJoystick Then CheckJoystick()
                If KeyboardDirectInput Then keyboard.ProcessInput()

                If KeyPressStatus = "BACK" OrElse DoClose Then
                    PlaySelectWAV()
                    Exit Try
                End If

                ' maxtime is in seconds and is compared with milliseconds since the picture was
                ' loaded, so the fade counts as part of the hold time.
                If Environment.TickCount - times >= maxtime * 1000 Then
                    Exit Do
                End If

            Loop
            ' After the hold time the next picture is chosen. Only Exit Try or an exception
            ' reaches the cleanup below.
            GoTo increasepic
        Catch ex As Exception
        End Try
        Sleep(500)
        If EnableJoystick Then CheckJoystick()
        If KeyboardDirectInput Then keyboard.ProcessInput()
        If AttractModetimer > 0 Then
            ScreenSaver.Enabled = True
            KeyPressTimerCount = 0
        End If
        Try
            s1.Dispose()
            s1 = Nothing
        Catch ex As Exception
        End Try
        Try
            s2.Dispose()
            s2 = Nothing
        Catch ex As Exception
        End Try
        ' oldselectedgame is set to -20, a value that equals no gamelist index.
        oldselectedgame = -20
        ' Both key fields are cleared, so the key that ended the show does not stay set.
        KeyPressStatus = ""
        KeyPressStatusActual = ""

    End Sub
    ''' <summary>
    ''' With dosnap True, plays each listed video in a small PictureBox, seeks to its midpoint and
    ''' saves a PNG screen capture, skipping videos that already have one. With dosnap False it does
    ''' nothing.
    ''' </summary>
    Private Sub PlayVideo(Optional ByVal dosnap As Boolean = True)
        Dim i As Int32
        i = 0

        '----------------WIDEOPLAYER
        Dim i1 As Int32
        If dosnap = False Then
        Else

            Application.DoEvents()
            '--------------load new background

            i = 1

            ' The old image is detached before it is disposed, so the PictureBox never holds a
            ' disposed image.
            Dim oldimage As Image = PictureBox1.Image
            PictureBox1.Image = Nothing
            If oldimage IsNot Nothing Then oldimage.Dispose()
            PictureBox1.Image = Image.FromFile(Application.StartupPath & "\black.bmp")

            back.ColorFill(0)
            If Windowed = False Then front.ColorFill(0)
            Application.DoEvents()

            For i1 = 1 To UBound(gamelist)
                Try


                    If gamelist(i1).RomName = "" Then
                        Exit For
                    End If
                    ' The PNG name is the video's file name between the last "\" and the last ".",
                    ' keeping the dot. Example: for "C:\v\game.avi" the backslash is at 5 and the
                    ' dot at 10, so Mid takes 5 characters from position 6, "game.", giving
                    ' "game.png".
                    snapfilename = Application.StartupPath & "\MEDIA\VIDEOS\" & Mid(gamelist(i1).RomName, InStrRev(gamelist(i1).RomName, "\", -1) + 1, (InStrRev(gamelist(i1).RomName, ".", -1) - 1) - InStrRev(gamelist(i1).RomName, "\", -1) + 1) & "png"

                    ' An existing capture, or a failure while checking for one, jumps to nextvideo
                    ' at the end of this Try. The stop and dispose steps below therefore still
                    ' run.
                    Try
                        If File.Exists(snapfilename) Then GoTo nextvideo
                    Catch
                        GoTo nextvideo
                    End Try
                    PictureBox1.Dock = DockStyle.None
                    PictureBox1.Width = 10
                    PictureBox1.Height = 10
                    PictureBox1.Visible = True
                    Application.DoEvents()
                    ' ourVideo is disposed and set to Nothing after every entry, so a new Video is
                    ' normally created here.
                    If ourVideo Is Nothing Then
                        ourVideo = New Video(gamelist(i1).RomName, False)
                        ourVideo.Owner = PictureBox1
                    Else
                        ourVideo.Open(gamelist(i1).RomName, False)
                        ourVideo.Owner = PictureBox1
                    End If
                    Application.DoEvents()

                    Application.DoEvents()
                    Sleep(200)

                    ''------------------play video

                    ourVideo.Play()

                    Application.DoEvents()
                    Sleep(200)
                    Application.DoEvents()
                    Sleep(1000)
                    ' About 1.2 seconds after Play starts, the video jumps to half its Duration.
                    ' It then plays about three seconds more before the capture.
                    ourVideo.CurrentPosition = ourVideo.Duration / 2
                    Application.DoEvents()
                    Sleep(2000)
                    Application.DoEvents()


                    Sleep(1000)

                    ' If the DirectDraw device is no longer usable, the whole pass stops. That
                    ' covers a missing front surface in full screen, a lost cooperative level, or
                    ' needRestore.
                    If Windowed = False AndAlso front Is Nothing Then
                        Exit For
                    End If
                    If draw.TestCooperativeLevel = False Then
                        Exit For
                    End If
                    If needRestore Then
                        Exit For
                    End If

                    ' The video is paused and the form is set to the screen size before
                    ' SaveScreen4 writes the PNG to snapfilename.
                    ourVideo.Pause()

                    Me.Width = widthScreen
                    Me.Height = heightScreen
                    Me.Width = widthScreen
                    Me.Height = heightScreen
                    Application.DoEvents()
                    Me.Width = widthScreen
                    Me.Height = heightScreen
                    Application.DoEvents()
                    SaveScreen4(snapfilename, System.Drawing.Imaging.ImageFormat.Png)
                    Application.DoEvents()
                    Sleep(100)
nextvideo:
                Catch
                End Try
                Try
                    ourVideo.Stop()
                Catch ex As Exception
                End Try
                Try
                    ourVideo.Dispose()
                    ourVideo = Nothing
                Catch ex As Exception
                End Try
                ' The pass stops on BACK, read from KeyPressStatusActual, or when a running
                ' ehshell process is found.
                If KeyPressStatusActual = "BACK" OrElse (CheckEhShell AndAlso UBound(Process.GetProcessesByName("ehshell")) >= 0) Then
                    Exit For
                End If




            Next
            ' The PictureBox goes back to hidden and docked to fill the form. Disposing ourVideo
            ' again is caught when it is already Nothing.
            PictureBox1.Visible = False
            PictureBox1.Dock = DockStyle.Fill
            Try
                ourVideo.Dispose()

            Catch
            End Try
            Try
                ourVideo = Nothing
            Catch
            End Try

            OldMousePosx = Cursor.Position.X
            OldMousePosY = Cursor.Position.Y
            Application.DoEvents()

            ' The cursor is hidden if it was last shown, and the current position is stored in
            ' OldMousePosx and OldMousePosY.
            If LastMouseShow = 1 Then
                Cursor.Hide()
                LastMouseShow = 0

            End If


            OldMousePosx = Cursor.Position.X
            OldMousePosY = Cursor.Position.Y
        End If
    End Sub

End Class
