' Turns the launcher's command-line tokens into startup flags, saves screen or window captures as
' image files, and renders the selected game's snapshot into a DirectDraw surface. Main rewrites
' the argument array in several passes, merging split tokens and closing gaps, before it matches
' any flag; it then sets shared module fields such as AltConfig and quickstart. CreateSnapThread
' reads shared fields (snapfilename, SnapIsAVI, selectedgame, screen size) and sizes a box from
' them. It then draws a still image or starts a video into snapbitmap2. Finally it rebuilds one of
' two snap surfaces, chosen by surfacesnapnumber.
#Region "Imports"

Imports RalveRix.RalveRix.Module1
Imports RalveRix.BassLib2.Bass
Imports System.Management
Imports Microsoft.Win32
Imports System.Threading
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging.ImageFormat
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound

Imports System.Drawing.Text
Imports VB = Microsoft.VisualBasic

#End Region

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Command Line Parameters"
    'Redefine MAIN Sub to check for command line parameters...
    <STAThread()>
    Shared Sub Main(ByVal CmdArgs() As String)
        Dim ii As Integer
        Dim yy As Integer
        Dim xx As Integer
        Dim split() As String
        Dim loop12 As Integer
        ' With no arguments, all normalizing is skipped and the form is still built. Otherwise the
        ' tokens go through rewrite passes before any flag is matched, so split forms such as "-",
        ' "quick" or "config", "=", "x.ini" reach the matcher as single tokens.
        If CmdArgs.Length > 0 Then
            ' Each pass repeats its sweep UBound × UBound × 2 + 1 times, because one sweep moves a
            ' blank or a merge only one slot. With three tokens UBound is 2 and the sweep runs 9
            ' times; with one token it runs once.
            loop12 = UBound(CmdArgs) * UBound(CmdArgs) * 2

            For xx = 0 To loop12

                For yy = 0 To UBound(CmdArgs)
                    ' Whitespace-only tokens count as blank. Each hit pulls the next token down
                    ' and blanks its old slot, so over repeated sweeps the blanks drift toward the
                    ' end.
                    If Replace(CmdArgs(yy), " ", "") = "" Then
                        If UBound(CmdArgs) > yy Then
                            CmdArgs(yy) = CmdArgs(yy + 1)
                            CmdArgs(yy + 1) = ""
                        End If
                    End If
                Next
            Next

            For yy = 0 To UBound(CmdArgs)
            Next

            loop12 = UBound(CmdArgs) * UBound(CmdArgs) * 2
            For xx = 0 To loop12
                For yy = 0 To UBound(CmdArgs)
                    If Replace(CmdArgs(yy), " ", "") <> "" Then
                        If UBound(CmdArgs) > yy Then
                            ' A lone "-" absorbs the following non-empty token, turning "-", "dvd"
                            ' into "-dvd" and leaving a blank behind for the next compaction.
                            If CmdArgs(yy) = "-" Then
                                If CmdArgs(yy + 1) <> "" Then
                                    CmdArgs(yy) = CmdArgs(yy) + CmdArgs(yy + 1)
                                    CmdArgs(yy + 1) = ""
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            loop12 = UBound(CmdArgs) * UBound(CmdArgs) * 2
            For xx = 0 To loop12
                For yy = 0 To UBound(CmdArgs)
                    If Replace(CmdArgs(yy), " ", "") = "" Then
                        If UBound(CmdArgs) > yy Then
                            CmdArgs(yy) = CmdArgs(yy + 1)
                            CmdArgs(yy + 1) = ""
                        End If
                    End If
                Next
            Next


            loop12 = UBound(CmdArgs) * UBound(CmdArgs) * 2
            For xx = 0 To loop12
                For yy = 0 To UBound(CmdArgs)
                    If Replace(CmdArgs(yy), " ", "") <> "" Then
                        ' A token without "=" tries three merges in order. First, key then a bare
                        ' "=" then value; this needs a third token. Second, a next token that
                        ' holds "=" and is longer than one character. Third, two neighbours where
                        ' neither starts with "-" are glued with no space, so "my", "file.ini"
                        ' becomes "myfile.ini".
                        If Not CmdArgs(yy) Like "*=*" Then
                            If UBound(CmdArgs) > yy Then
                                If CmdArgs(yy + 1) = "=" AndAlso UBound(CmdArgs) > yy + 1 Then
                                    ' For "config", "=", "x.ini" with UBound 2, this yields
                                    ' "config=x.ini" and blanks the two slots after it.
                                    CmdArgs(yy) = CmdArgs(yy) + CmdArgs(yy + 1) + CmdArgs(yy + 2)
                                    CmdArgs(yy + 1) = ""
                                    CmdArgs(yy + 2) = ""
                                ElseIf CmdArgs(yy + 1) Like "*=*" AndAlso Len(CmdArgs(yy + 1)) > 1 Then
                                    CmdArgs(yy) = CmdArgs(yy) + CmdArgs(yy + 1)
                                    CmdArgs(yy + 1) = ""
                                ElseIf Strings.Left(CmdArgs(yy), 1) <> "-" AndAlso Strings.Left(CmdArgs(yy + 1), 1) <> "-" Then
                                    CmdArgs(yy) = CmdArgs(yy) + CmdArgs(yy + 1)
                                    CmdArgs(yy + 1) = ""
                                End If
                            End If
                        Else
                            ' A token that already holds "=" but ends with it, such as "config=",
                            ' takes the next token as its value. A bare "=" has length 1 and is
                            ' left alone.
                            If UBound(CmdArgs) > yy Then
                                If Len(CmdArgs(yy)) > 1 Then
                                    If Strings.Right(CmdArgs(yy), 1) = "=" Then
                                        CmdArgs(yy) = CmdArgs(yy) + CmdArgs(yy + 1)
                                        CmdArgs(yy + 1) = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            For yy = 0 To UBound(CmdArgs)
            Next

            ' Trace: "config", "=", "x.ini", "-", "quick" becomes "config=x.ini", "-quick", then
            ' three blanks.
            loop12 = UBound(CmdArgs) * UBound(CmdArgs) * 2
            For xx = 0 To loop12
                For yy = 0 To UBound(CmdArgs)
                    If Replace(CmdArgs(yy), " ", "") = "" Then
                        If UBound(CmdArgs) > yy Then
                            ' Unlike the earlier compactions, a blank here shifts the whole tail
                            ' left by one slot, which closes the gap and keeps the token order.
                            For ii = yy + 1 To UBound(CmdArgs)
                                CmdArgs(ii - 1) = CmdArgs(ii)
                                CmdArgs(ii) = ""
                            Next
                        End If
                    End If
                Next
            Next


            If CmdArgs(UBound(CmdArgs)) <> "" Then
                If Not CmdArgs(UBound(CmdArgs)) Like "*=*" Then
                End If
            End If

            For yy = 0 To UBound(CmdArgs)
            Next

            For yy = 0 To UBound(CmdArgs)

                ' Matching runs on the lowercased token; the config value keeps its case, for file
                ' systems that tell case apart. Only the text between the first and second "=" is
                ' kept, with any double quotes removed.
                If LCase(CmdArgs(yy)) Like "config=*" Then
                    ' The token matched "config=*", so split(1) always exists, though it may be
                    ' empty.
                    split = Strings.Split(CmdArgs(yy), "=")
                    AltConfig = Replace(Trim(split(1)), ChrW(34), "")
                End If

                ' Each flag must match the whole lowercased token, so "-QUICK" works but "-quickx"
                ' does not. -dvd and -listupdate also force quickstart.
                If LCase(CmdArgs(yy)) = "-quick" Then
                    quickstart = True
                End If

                If LCase(CmdArgs(yy)) = "-dvd" Then
                    StandAloneDVD = True
                    quickstart = True
                End If


                If LCase(CmdArgs(yy)) = "-listupdate" Then
                    CMDUpdate = True
                    quickstart = True
                End If

                If LCase(CmdArgs(yy)) = "-createvideos" Then
                    CreateVideos = True
                End If

            Next

        End If

        ' The form is constructed but never passed to Application.Run. Application.Exit follows as
        ' soon as the constructor returns.
        Dim frm As mainform = New mainform

        Application.Exit()

    End Sub
#End Region

#Region "Save Screenshots"
    ''' <summary>
    ''' Captures the whole screen and uses the pic PictureBox to hold the image while it is written
    ''' in the given format.
    ''' </summary>
    Public Sub SaveScreen(ByVal FileName As String, ByVal IMGFormat As ImageFormat)
        ' The capture is disposed and cleared after saving so the PictureBox never paints a
        ' disposed image. It is written through the file system, so a backslash path saves too.
        pic.Image = ScreenCapture.GrabScreen()
        Using snapFile As IO.FileStream = IO.File.Create(FileName)
            pic.Image.Save(snapFile, IMGFormat)
        End Using
        pic.Image.Dispose()
        pic.Image = Nothing
    End Sub
    ''' <summary>
    ''' Grabs only the window behind PictureBox1's handle and saves it from a local bitmap, without
    ''' touching pic.
    ''' </summary>
    Public Sub SaveScreenbitmap(ByVal FileName As String, ByVal IMGFormat As ImageFormat, ByVal width As Integer, ByVal height As Integer)
        Dim bmp As System.Drawing.Bitmap = Nothing

        bmp = ScreenCapture.GrabWindow(PictureBox1.Handle.ToInt32())
        bmp.Save(FileName, IMGFormat)
        bmp.Dispose()
        bmp = Nothing

    End Sub
    ''' <summary>
    ''' Captures PictureBox1's window and stages it in pic, saving directly to the given path before
    ''' clearing pic.
    ''' </summary>
    Public Sub SaveScreen2(ByVal FileName As String, ByVal IMGFormat As ImageFormat)
        pic.Image = ScreenCapture.GrabWindow(PictureBox1.Handle.ToInt32())
        pic.Image.Save(FileName, IMGFormat)
        pic.Image.Dispose()
        pic.Image = Nothing
    End Sub
    ''' <summary>
    ''' Captures whichever window is active at call time, not necessarily the launcher's PictureBox.
    ''' </summary>
    Public Sub SaveScreen3(ByVal FileName As String, ByVal IMGFormat As ImageFormat)
        pic.Image = ScreenCapture.GrabActiveWindow()
        pic.Image.Save(FileName, IMGFormat)
        pic.Image.Dispose()
        pic.Image = Nothing
    End Sub
    ''' <summary>
    ''' Performs the same PictureBox1 window capture and save as SaveScreen2.
    ''' </summary>
    Public Sub SaveScreen4(ByVal FileName As String, ByVal IMGFormat As ImageFormat)
        pic.Image = ScreenCapture.GrabWindow(PictureBox1.Handle.ToInt32())
        pic.Image.Save(FileName, IMGFormat)
        pic.Image.Dispose()
        pic.Image = Nothing
    End Sub
#End Region

#Region "Screen Shot Thread"
    ''' <summary>
    ''' Runs on the calling thread. It sizes the snapshot box, draws a still image or starts a video
    ''' into snapbitmap2, and then rebuilds a DirectDraw snap surface from that bitmap.
    ''' </summary>
    Public Sub CreateSnapThread()
        Dim snapmargin As Double
        Dim areabrush As SolidBrush
        Dim g As Graphics
        Dim snamearea As Rectangle
        Dim py As Integer
        Dim px As Integer
        Dim yscale As Double
        Dim xscale As Double
        Dim hmargin As Integer
        g = Nothing
        areabrush = New SolidBrush(Color.FromArgb(0, 0, 0))

        description.Clear()
        Dim cell As New Rectangle

        Dim snameareawidth As Double

        Dim asnapx As Integer

        ' The box width grows with plusw: plusw 100 gives 226 + 92 = 318. Later screen-size and
        ' theme rules may replace this value.
        snameareawidth = 226 + CInt(plusw * 0.92)

        Dim verticalsnaphorigin As Integer

        ' The vertical origin grows with total height. heightScreen 1024 with no extra gives 160 +
        ' 55 + 60 = 275; at 480 lines or fewer it stays 160.
        If heightScreen > 480 Then
            verticalsnaphorigin = 160
            If (heightScreen) + heightscreenextra > 800 Then verticalsnaphorigin = verticalsnaphorigin + 55
            If (heightScreen) + heightscreenextra > 1000 Then verticalsnaphorigin = verticalsnaphorigin + 60
        Else
            verticalsnaphorigin = 160
        End If

        ' Arcade mode discards the value above and starts at 20. It adds 84 when a title is shown
        ' and 1.2 × FontSizeExtra for large fonts.
        If ArcadeMode Then
            verticalsnaphorigin = 20
            If DisplayTitle = True Then
                verticalsnaphorigin = verticalsnaphorigin + (50 + 34)
            End If
            If UseLargeFonts Then
                verticalsnaphorigin = verticalsnaphorigin + CInt(FontSizeExtra * 1.2)
            End If
        End If

        ' Between 481 and 599 lines, the box shrinks by 589 minus the height, so a height of 540
        ' removes 49. From 590 to 599 the difference is negative and the box grows slightly. The
        ' checks below run in order, so the smallest matching height wins: under 265 the width
        ' ends at 190.
        If heightScreen > 480 Then
            If heightScreen < 600 Then snameareawidth = snameareawidth - (589 - heightScreen)
        End If

        If heightScreen < 481 Then
            snameareawidth = 200 + plusw + 15
        End If

        If heightScreen < 289 Then
            snameareawidth = 200
        End If

        If heightScreen < 265 Then
            snameareawidth = 190
        End If

        ' A V2 theme overrides all of the rules above. The box side becomes the shorter side of
        ' the theme's image rectangle, and the origin becomes that rectangle's Y.
        If IsV2Theme Then
            If ThemePositions.Image.Width > ThemePositions.Image.Height Then
                snameareawidth = ThemePositions.Image.Height
            Else
                snameareawidth = ThemePositions.Image.Width
            End If

            verticalsnaphorigin = ThemePositions.Image.Y

        ElseIf RotatedPlus90 And gamelist(selectedgame).Orientation = "V" And SnapIsAVI Then
            Select Case LCase(gamelist(selectedgame).GameInfo)
                Case "marquee"
                Case "panel"
                Case "title"
                Case "flyer"
                Case "cabinet"
                Case Else
                    snameareawidth = snameareawidth + 25
            End Select
        End If

        If ArcadeMode = False Then
            cell.Y = startsnapy
        Else
            cell.Y = startsnapy
        End If

        ' Keeps the box on screen below cell.Y. With heightScreen 600, cell.Y 300 and width 318,
        ' the sum 318 + 300 + 7 exceeds 600, so the width becomes 600 − 300 − 10 = 290.
        If DisplayBakSnap = False AndAlso GameListType <> 8 AndAlso GameListType <> 800 Then
            If heightScreen > 290 Then
                If snameareawidth + cell.Y + 7 > heightScreen Then
                    snameareawidth = snameareawidth - (snameareawidth + cell.Y - heightScreen) - 10
                End If
            End If

            ' On very low resolutions, the box's shown height is the width divided by how far the
            ' screen's aspect exceeds 4:3. The overshoot plus 6 is removed from the width.
            If heightScreen <= 290 Then
                If CInt(snameareawidth / ((widthScreen / heightScreen) / 1.333333333)) + cell.Y + 6 > heightScreen Then
                    snameareawidth = snameareawidth - (CInt(snameareawidth / ((widthScreen / heightScreen) / 1.333333333)) + cell.Y - heightScreen) - 6
                End If
            End If
        End If

        ' List type 8 measures against verticalsnaphorigin instead of cell.Y, trimming the width
        ' to heightScreen − origin − 5.
        If DisplayBakSnap = False AndAlso GameListType = 8 AndAlso GameListType <> 800 Then
            If heightScreen > 290 Then
                If snameareawidth + verticalsnaphorigin + 5 > heightScreen Then
                    snameareawidth = snameareawidth - (snameareawidth + verticalsnaphorigin + 5 - heightScreen)
                End If
            End If

            If heightScreen <= 290 Then
                If CInt(snameareawidth / ((widthScreen / heightScreen) / 1.333333333)) + cell.Y + 6 > heightScreen Then
                    snameareawidth = snameareawidth - (CInt(snameareawidth / ((widthScreen / heightScreen) / 1.333333333)) + cell.Y - heightScreen) - 6
                End If
            End If
        End If

        displaybak = False
        ' snapmargin is the box's height-to-width ratio. It is the screen's own ratio for
        ' full-screen background snaps, and 0.75 otherwise.
        snapmargin = heightScreen / widthScreen
        If heightScreen < 289 OrElse DisplayBakSnap = False Then
            snapmargin = 0.75
        End If

        ' A missing or unreadable still is replaced by a blank bitmap the size of snapbitmap2, and
        ' snapfilename is cleared.
        Try
            If SnapIsAVI = False Then
                img = BitmapFromFile(snapfilename)
            End If
        Catch
            snapfilename = ""
            img = New System.Drawing.Bitmap(snapbitmap2.Width, snapbitmap2.Height)
        End Try

        ' ins is the drawn height and insx the drawn width. By default they form a landscape box
        ' scaled by snapmargin.
        ins = snapmargin * snameareawidth

        insx = snameareawidth

        If SnapIsAVI = False Then
            ' For still images, clearly tall images get a 3:4 box, and images within 20 pixels of
            ' square keep their true ratio. An image 11 to 19 pixels taller than wide matches both
            ' tests, and the second one wins.
            If img.Height > (img.Width + 10) Then
                ins = snameareawidth
                insx = ins * 0.75
            End If

            If img.Height > (img.Width) AndAlso img.Height < (img.Width + 20) Then
                ins = snameareawidth
                insx = (Int(img.Width) / Int(img.Height)) * snameareawidth
            End If

            If img.Height < (img.Width) AndAlso img.Height > (img.Width - 20) Then
                insx = snameareawidth
                ins = (Int(img.Height) / Int(img.Width)) * snameareawidth
            End If

            ' These list types, artwork GameInfo values, CART or BOX entries and jukebox entries
            ' always keep the image's true ratio. For example, a 300×400 image in a 290 box draws
            ' about 218 wide and 290 high.
            If GameListType = 10 OrElse
            GameListType = 40 OrElse
            GameListType = 410 OrElse
            GameListType = 399 OrElse
            GameListType = 116 OrElse
            GameListType = 115 OrElse
            GameListType = 114 OrElse
            GameListType = 113 OrElse
            GameListType = 112 OrElse
            GameListType = 111 OrElse
            GameListType = 110 OrElse
            GameListType = 16 OrElse
            GameListType = 15 OrElse
            GameListType = 114 OrElse
            GameListType = 13 OrElse
            GameListType = 12 OrElse
            GameListType = 11 OrElse
            GameListType = 10 OrElse
            GameListType = 120 OrElse
            LCase(gamelist(selectedgame).GameInfo) = "cabinet" OrElse
            LCase(gamelist(selectedgame).GameInfo) = "title" OrElse
            LCase(gamelist(selectedgame).GameInfo) = "marquee" OrElse
            LCase(gamelist(selectedgame).GameInfo) = "flyer" OrElse
            LCase(gamelist(selectedgame).GameInfo) = "panel" OrElse
            gamelist(selectedgame).NPlayers = "CART" OrElse
            gamelist(selectedgame).NPlayers = "BOX" OrElse
            LCase(gamelist(selectedgame).GameInfo) = "juke" OrElse
            LCase(gamelist(selectedgame).GameInfo) Like "-|-*" OrElse
                gamelist(selectedgame).RomName = "||typejke||" Then
                If img.Height >= img.Width Then
                    ins = snameareawidth
                    insx = (Int(img.Width) / Int(img.Height)) * snameareawidth
                End If
                If img.Height < img.Width Then
                    insx = snameareawidth
                    ins = (Int(img.Height) / Int(img.Width)) * snameareawidth
                End If
            End If
        End If

        ' Vertical videos always use a 3:4 box, whatever the earlier rules chose.
        If SnapIsAVI = True AndAlso LCase(gamelist(selectedgame).Orientation) = "v" Then
            ins = snameareawidth
            insx = ins * 0.75
        End If

        ' On small full-screen modes, the height is corrected for non-4:3 screens: 400×240 gives
        ' 1.667 / 1.333 = 1.25, so ins is divided by 1.25. It is then kept below cell.Y with a
        ' 4-pixel margin.
        If heightScreen < 289 AndAlso Windowed = False Then
            ins = ins / ((widthScreen / heightScreen) / 1.333333333)
            If DisplayBakSnap = False AndAlso GameListType <> 8 AndAlso GameListType <> 800 Then
                If ins + cell.Y + 4 > heightScreen Then
                    ins = ins - (ins + cell.Y - heightScreen) - 4
                End If
            End If
        End If

        ' Background snaps scale up to fill the screen. The height-based factor is used unless it
        ' would push the width past the screen, in which case the width-based factor is used. Both
        ' sides end 8 pixels short, so a 400×300 box on 1024×768 uses factor 2.56 and becomes 1016
        ' × 760.
        If DisplayBakSnap = True Then
            hmargin = ins
            asnapx = insx
            yscale = heightScreen / ins
            xscale = widthScreen / insx
            If CInt(yscale * insx) - 8 > widthScreen Then yscale = xscale
            ins = CInt(ins * yscale) - 8
            insx = CInt(yscale * insx) - 8
            insx = Int(insx)
            ins = Int(ins)
        End If

        If DisplayBakSnap = True Then
            cell.X = 0
            cell.Y = 0
            cell.Width = widthScreen
            cell.Height = heightScreen
            snamearea.Width = widthScreen
            snamearea.Height = heightScreen
        End If

        ' px and py centre the box on the screen; only background snaps use them.
        g = Graphics.FromImage(snapbitmap2)
        px = widthScreen / 2 - insx / 2
        py = heightScreen / 2 - ins / 2

        ' The bitmap is cleared to black first, so nothing from the previous game shows around a
        ' smaller image.
        g.FillRectangle(areabrush, 0, 0, snapbitmap2.Width, snapbitmap2.Height)

        If SnapIsAVI = False Then
            Try
                ' Any video still playing is stopped and the player rebuilt before a still is
                ' drawn. Failures in this step are ignored.
                If Functions.IsPlaying() <> 0 Then
                    StopVideo()
                    UninitializeVideoPlayer()
                    InitializeVideoPlayer()
                End If
            Catch
            End Try

            If DisplayBakSnap Then
                g.DrawImage(img, px, py, Int(insx), Int(ins))
            Else
                ' Inset snaps are drawn 2 pixels in from the corner and 4 pixels smaller each way,
                ' which leaves a black border.
                g.DrawImage(img, 2, 2, Int(insx) - 4, Int(ins) - 4)
            End If
            img.Dispose()
            img = Nothing
        Else
            If Functions.IsPlaying() <> 0 Then
                StopVideo()
                UninitializeVideoPlayer()
                InitializeVideoPlayer()
            End If

            ' MNG playback gets the back surface's device context, which is held only while the
            ' video is opened.
            If isMNG = True Then
                hdc = back.GetDc()
            End If


            If PlayVideoFileGlobal = True Then
                OpenVideo(snapfilename, hdc, True)
            ElseIf Not LCase(gamelist(selectedgame).GameInfo) Like "-|-*" Then
                OpenVideo(snapfilename, hdc, AVIAudio)
            Else
                OpenVideo(snapfilename, hdc, AVIAudio)
            End If

            If isMNG = True Then
                back.ReleaseDc(hdc)
            End If

            ' For MNG with audio, the file named with every ".mng" replaced by ".mp3" is loaded
            ' and stopped before the video starts, then played right after it. This makes the
            ' sound begin with the picture. Any BASS error is ignored.
            If isMNG AndAlso AVIAudio = True Then
                Try
                    gamemp3stream = BASS_StreamCreateFile(0, Replace(snapfilename, ".mng", ".mp3"), 0, 0, StreamCreateFile.BASS_CREATEFILE_DEFAULT)
                    BASS_ChannelStop(gamemp3stream)
                Catch
                End Try
            End If

            StartVideo()

            If isMNG AndAlso AVIAudio = True Then
                Try
                    BASS_ChannelPlay(gamemp3stream, -1)
                Catch
                End Try
            End If

        End If

        ' 255 is the full alpha. SnapBrightness 200 gives an overlay
        ' alpha of 55. A SnapBrightness outside 0..255 makes FromArgb throw.
        Dim dimbrush As New SolidBrush(Color.FromArgb(255 - SnapBrightness, 0, 0, 0))
        ' Background snaps are darkened by the overlay. alpha takes SnapBrightness only when
        ' AlphaBlendVideos is on; otherwise it is 0.
        If DisplayBakSnap Then
            g.FillRectangle(dimbrush, 0, 0, snapbitmap2.Width, snapbitmap2.Height)
            If AlphaBlendVideos Then
                alpha = SnapBrightness
            Else
                alpha = 0
            End If
        End If

        description.Clear()

        ' Video surfaces take the back surface's description resized to the video frame. Stills
        ' use the cleared description.
        If SnapIsAVI = True Then
            description = back.SurfaceDescription
            description.Width = GetVideoSize().width
            description.Height = GetVideoSize().height

            If DisplayBakSnap = True Then
                description.Width = GetVideoSize().width
                description.Height = GetVideoSize().height
            End If

        End If

        If GameListType = 8 Then
            If SnapIsAVI = False Then
                If DisplayBakSnap = False Then
                    setckblack()
                End If
            End If
        End If


        ' surfacesnapnumber sets which surface is rebuilt. At 2 both are built and the value moves
        ' to 1; at 1 surfacesnap1 is rebuilt and the value moves to 0; any other value rebuilds
        ' surfacesnap2 and moves to 1. The surface not rebuilt keeps the earlier snapshot. Colour
        ' key ck is set only for list type 8 inset stills, except that surfacesnap1 always gets it
        ' on the first build.
        If surfacesnapnumber = 2 Then
            surfacesnapnumber = 1
            surfacesnap1 = New Microsoft.DirectX.DirectDraw.Surface(snapbitmap2, description, draw)
            surfacesnap1.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceBlt, ck)
            surfacesnap2 = New Microsoft.DirectX.DirectDraw.Surface(snapbitmap2, description, draw)

            If GameListType = 8 Then
                If DisplayBakSnap = False Then

                    surfacesnap1.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceBlt, ck)
                    surfacesnap2.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceBlt, ck)

                End If
            End If

        ElseIf surfacesnapnumber = 1 Then
            surfacesnapnumber = 0
            surfacesnap1.Dispose()
            surfacesnap1 = Nothing
            surfacesnap1 = New Microsoft.DirectX.DirectDraw.Surface(snapbitmap2, description, draw)

            If GameListType = 8 Then
                If DisplayBakSnap = False Then
                    surfacesnap1.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceBlt, ck)
                End If
            End If

        Else
            surfacesnap2.Dispose()
            surfacesnap2 = Nothing
            surfacesnapnumber = 1
            surfacesnap2 = New Microsoft.DirectX.DirectDraw.Surface(snapbitmap2, description, draw)
            If GameListType = 8 Then
                If DisplayBakSnap = False Then
                    surfacesnap2.SetColorKey(Microsoft.DirectX.DirectDraw.ColorKeyFlags.SourceBlt, ck)
                End If
            End If
        End If

        ' The Graphics object and both brushes are released on every call, while snapbitmap2
        ' persists for the next call.
        If Not g Is Nothing Then
            g.Dispose()
            g = Nothing
        End If
        dimbrush.Dispose()
        areabrush.Dispose()

    End Sub
#End Region

#Region "Get Album Art"
    ''' <summary>
    ''' Fetches album art into the DATA folder under the startup path as album.jpg, passing the
    ''' trimmed game name as each of the last three arguments.
    ''' </summary>
    Public Sub DownloadAlbumType()
        AlbumArt.DownloadArt(Application.StartupPath & "\DATA", "album.jpg", Trim(gamelist(selectedgame).GameName), Trim(gamelist(selectedgame).GameName), Trim(gamelist(selectedgame).GameName))
    End Sub
#End Region

End Class
