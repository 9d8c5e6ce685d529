' Draws an animated "please wait" panel on a background thread, draws stereo output level bars,
' parses theme rectangles and rips an audio CD to WMA files, all as members of the main form. The
' animation thread loops without end, drawing a fixed panel plus a sliding strip of a bar surface
' onto the DirectDraw front surface, and onto the back surface in game stage 15. The Start, Stop,
' Pause and Resume methods control that thread through the shared threadpw field. The meter reads
' the shared mp3stream channel, which RipCDToWMA also reassigns for each track. ReusedInt is
' shared form state, used as a loop index and as the track counter.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Management
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.io
Imports System.Text
Imports System.Threading
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.Win32
Imports RalveRix.BassLib2

Imports CommandLine.Utility

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region "Dim's"

#End Region

#Region "Pleasewait Animation"
    ''' <summary>
    ''' Runs on the thread created by StartPleaseWaitAni and never returns normally: it ends only
    ''' when an exception reaches the outer Catch for the third time, or when the thread is aborted.
    ''' It waits 800 ms first, so a wait that is stopped within that time draws nothing.
    ''' </summary>
    Sub PleaseWaitAni()
        Sleep(800)
        Dim loopcount As Integer = 0
        Dim tmpw2, tmph2, tmpw, tmph, destx, destY As Integer

        ' Snapshot of screen size, panel size and form position. The loop draws only while all six
        ' values still match, so after a resolution change or a window move it keeps sleeping
        ' without drawing.
        tmpw2 = widthScreen
        tmph2 = heightScreen
        tmpw = surfacepleasewait.SurfaceDescription.Width
        tmph = surfacepleasewait.SurfaceDescription.Height
        destx = Left
        destY = Top

        Dim SrcRect As New Rectangle
        Dim DestRect As New Rectangle

lbl1:
        Try
            Do
                If destx = Left AndAlso destY = Top AndAlso tmpw2 = widthScreen AndAlso tmph2 = heightScreen AndAlso tmpw = surfacepleasewait.SurfaceDescription.Width AndAlso tmph = surfacepleasewait.SurfaceDescription.Height Then
                    ' The strip offset advances 28 pixels per frame and wraps once it passes 440:
                    ' 28, 56, ..., 420, then 448 resets to 0. That gives a 16-step cycle at about
                    ' 150 ms per step.
                    xcpwanit += 28
                    If xcpwanit > 440 Then xcpwanit = 0
                    SrcRect.X = xcpwanit
                    SrcRect.Y = 0
                    ' The source strip is 63 pixels narrower than the panel and as tall as the bar
                    ' surface. The destination sits 30 pixels right and 80 pixels down from the
                    ' panel's centred top-left corner.
                    SrcRect.Width = surfacepleasewait.SurfaceDescription.Width - 63
                    SrcRect.Height = surfacepleasewaitbar.SurfaceDescription.Height
                    DestRect.X = widthScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2 + 30
                    DestRect.Y = heightScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2 + 80

                    ' In rotated mode the screen width and height swap roles and the strip scrolls
                    ' along Y instead of X. The fixed offsets depend on RotatedFlip.
                    If ThreadRotatedPlus90 Then
                        SrcRect.X = 0
                        SrcRect.Y = xcpwanit
                        SrcRect.Width = surfacepleasewaitbar.SurfaceDescription.Width
                        SrcRect.Height = surfacepleasewait.SurfaceDescription.Height - 63
                        If Not RotatedFlip Then
                            DestRect.X = heightScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2 + 51
                            DestRect.Y = widthScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2 + 30
                        Else
                            DestRect.X = heightScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2 + 79
                            DestRect.Y = widthScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2 + 33
                        End If
                    End If

                    ' In windowed mode the form's position is added, so the bar lands inside the
                    ' window on the front surface.
                    If Windowed Then
                        DestRect.X = DestRect.X + Me.Left
                        DestRect.Y = DestRect.Y + Me.Top
                    End If

                    Dim HoldForceDrawFastMain = False

                    ' Destination size equals source size, so the strip is copied unscaled.
                    DestRect.Width = SrcRect.Width
                    DestRect.Height = SrcRect.Height
                    ' Drawing waits for the end of a vertical blank. Any failure there is ignored
                    ' and drawing goes on.
                    Try
                        draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)
                    Catch ex As Exception

                    End Try

                    ' In game stage 15 the panel is also drawn on the back surface, so both
                    ' surfaces carry the same image.
                    If gamestage = 15 Then
                        If Windowed Then
                            back.DrawFast(Me.Left + CInt(widthScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2), Me.Top + CInt(heightScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2), surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                        Else
                            If Not ThreadRotatedPlus90 Then
                                back.DrawFast(widthScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2, heightScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2, surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                            Else
                                back.DrawFast(heightScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2, widthScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2, surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                            End If
                        End If
                    End If

                    ' The panel is drawn centred with a source colour key on every frame. The bar
                    ' strip is drawn after it, so it lands on top.
                    If Windowed Then
                        front.DrawFast(Me.Left + CInt(widthScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2), Me.Top + CInt(heightScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2), surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                    Else
                        If Not ThreadRotatedPlus90 Then
                            front.DrawFast(widthScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2, heightScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2, surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                        Else
                            front.DrawFast(heightScreen / 2 - surfacepleasewait.SurfaceDescription.Width / 2, widthScreen / 2 - surfacepleasewait.SurfaceDescription.Height / 2, surfacepleasewait, DrawFastWait Or DrawFastFlags.SourceColorKey)
                        End If
                    End If


                    If gamestage = 15 Then
                        If Windowed Then
                            back.Draw(DestRect, surfacepleasewaitbar, SrcRect, DrawWait Or DrawFlags.KeySource)
                        Else
                            back.Draw(DestRect, surfacepleasewaitbar, SrcRect, DrawWait Or DrawFlags.KeySource)
                        End If
                    End If

                    If Windowed Then
                        front.Draw(DestRect, surfacepleasewaitbar, SrcRect, DrawWait Or DrawFlags.KeySource)
                    Else
                        front.Draw(DestRect, surfacepleasewaitbar, SrcRect, DrawWait Or DrawFlags.KeySource)
                    End If

                End If
                ' The sleep also runs when the geometry has changed, so the loop idles instead of
                ' spinning.
                Sleep(150)
            Loop
        Catch
            ' Any exception restarts the loop at lbl1 with the original snapshot. loopcount is
            ' never reset, so the third exception ends the thread.
            loopcount += 1
            If loopcount >= 3 Then
                Exit Sub
            Else
                GoTo lbl1
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the ini flag DisablePleaseWaitAnimation is on. It creates a thread only
    ''' when none is alive, so calling it again while the animation runs does not start a second
    ''' one.
    ''' </summary>
    Sub StartPleaseWaitAni()
        If IsOn(iniReadString("GENERAL", "DisablePleaseWaitAnimation", "False")) = True Then Exit Sub
        Dim Start As Boolean = True
        If Not (threadpw Is Nothing) Then
            If threadpw.IsAlive Then Start = False
        End If
        If Start Then
            threadpw = New Thread(AddressOf PleaseWaitAni)
            ' next line starts thread in background
            threadpw.IsBackground = True
            ' set priority of secondary thread
            threadpw.Priority = ThreadPriority.BelowNormal
            ' start thread
            threadpw.Start()
            ' Short pause that gives the new thread a chance to start before the caller continues.
            ' The animation still applies its own 800 ms delay.
            Sleep(40)
        End If
    End Sub
    ''' <summary>
    ''' Aborts the animation thread, then pauses 50 ms. Like StartPleaseWaitAni, it does nothing
    ''' when the ini flag is on. threadpw keeps referring to the dead thread until the next start
    ''' replaces it.
    ''' </summary>
    Sub StopPleaseWaitAni()
        If IsOn(iniReadString("GENERAL", "DisablePleaseWaitAnimation", "False")) = True Then Exit Sub
        If Not (threadpw Is Nothing) Then
            If threadpw.IsAlive Then
                Try
                    threadpw.Abort()
                Catch
                End Try
                Sleep(50)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Resumes a thread suspended by PausePleaseWaitAni. Exceptions, such as resuming a thread that
    ''' is not suspended, are swallowed.
    ''' </summary>
    Sub ResumePleaseWaitAni()
        If Not (threadpw Is Nothing) Then
            Try
                threadpw.Resume()
            Catch
            End Try
            Sleep(6)
        End If
    End Sub

    ''' <summary>
    ''' Suspends the animation thread wherever it is in its loop. Each call needs a matching
    ''' ResumePleaseWaitAni, or the thread stays frozen.
    ''' </summary>
    Sub PausePleaseWaitAni()
        If Not (threadpw Is Nothing) Then
            If threadpw.IsAlive Then
                Try
                    threadpw.Suspend()
                Catch
                End Try
                Sleep(6)
            End If
        End If
    End Sub

#End Region

#Region "Mixer stuff / Beatmatch"

    ''' <summary>
    ''' Used on fatal errors. It logs the exception's message and stack, sets DoClose and launches
    ''' showlog.exe from the program folder. It then restores the display mode, calls TaskBar(True)
    ''' on VolControl.Class1 and closes the form. The DoEvents calls let window messages proceed
    ''' between these steps.
    ''' </summary>
    Private Sub ExitWithErrors(Optional ByVal ex As System.Exception = Nothing)
        If Not ex Is Nothing Then
            Log(ex.Message)
            LogSplit(ex.StackTrace)
        End If

        DoClose = True
        ' Shell returns the process ID, which AppActivate uses to bring the viewer forward. A
        ' failure to activate is ignored.
        Dim sslog As Integer = Shell(Chr(34) & Application.StartupPath() & "\showlog.exe" & Chr(34), AppWinStyle.NormalNoFocus)
        System.Windows.Forms.Application.DoEvents()
        Try
            AppActivate(sslog)
        Catch : End Try
        System.Windows.Forms.Application.DoEvents()
        Sleep(100)
        System.Windows.Forms.Application.DoEvents()

        Try
            ' Errors while restoring the display mode are ignored, so the close still goes ahead.
            draw.RestoreDisplayMode()
        Catch : End Try

        System.Windows.Forms.Application.DoEvents()
        Dim class1mod As New VolControl.Class1
        class1mod.TaskBar(True)

        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the low 16 bits, sign-extended when bit 15 is set. For example, &amp;H8001 gives
    ''' -32767, and DrawAudioOutput masks that back with &amp;HFFFF to 32769.
    ''' </summary>
    Function LoWord(ByVal DWord As Long) As Int32
        If DWord And &H8000 Then
            LoWord = DWord Or &HFFFF0000
        Else
            LoWord = DWord And &HFFFF&
        End If
    End Function

    ''' <summary>
    ''' Keeps bits 16 to 31 and shifts them down by integer division by 65536. For example,
    ''' &amp;H12345678 gives &amp;H1234.
    ''' </summary>
    Function HiWord(ByVal DWord As Long) As Int32
        Dim temp As Int32 = (DWord And &HFFFF0000) \ &H10000
        HiWord = temp
    End Function

    ''' <summary>
    ''' Draws two green level bars for the playing mp3stream channel onto the back surface. They go
    ''' beside ChanOutPutPos when SpeakOutRect has no width, otherwise to the right of SpeakOutRect.
    ''' Nothing is drawn when neither is set or the channel is not playing.
    ''' </summary>
    Private Sub DrawAudioOutput()
        If ChanOutPutPos.X <= 0 AndAlso SpeakOutRect.Width = 0 Then Exit Sub
        Dim DestRect As New Rectangle
        If Bass.BASS_ChannelIsActive(mp3stream) = Bass.PlayingMode.Playing Then
            Dim lv As Long
            ' BASS returns the left level in the low word and the right level in the high word.
            lv = Bass.BASS_ChannelGetLevel(mp3stream)
            Dim leftLevel As Integer
            Dim rightLevel As Integer
            leftLevel = LoWord(lv) And &HFFFF
            rightLevel = HiWord(lv) And &HFFFF
            If leftLevel > 0 Then
                If SpeakOutRect.Width = 0 Then
                    DestRect.X = ChanOutPutPos.X - 22
                    DestRect.Y = ChanOutPutPos.Y + 3 + CInt(surfacetopleft.SurfaceDescription.Height / 1.89)
                    DestRect.Height = 60
                    ' Bar height is the level divided by 30000, capped at 1, times the surface
                    ' height divided by 1.89. For example, level 15000 with a 189-pixel surface
                    ' gives 0.5 × 100 = 50 pixels. Subtracting the height from the base Y makes
                    ' the bar grow upward.
                    If (leftLevel / 30000) > 1 Then
                        DestRect.Height = 1 * (surfacetopleft.SurfaceDescription.Height / 1.89)
                    Else
                        DestRect.Height = (leftLevel / 30000) * surfacetopleft.SurfaceDescription.Height / 1.89
                    End If
                    DestRect.Y = DestRect.Y - DestRect.Height
                    DestRect.Width = 7
                    ' A bar is drawn only when it lies strictly inside the screen. A zero-height
                    ' bar, or one touching an edge, is skipped rather than clipped.
                    If DestRect.Width > 0 AndAlso DestRect.X > 0 AndAlso DestRect.X + DestRect.Width < widthScreen AndAlso _
                        DestRect.Height > 0 AndAlso DestRect.Y > 0 AndAlso DestRect.Y + DestRect.Height < heightScreen Then
                        back.Draw(DestRect, surfaceVolGreen, DrawWait)
                    End If
                Else
                    ' In this layout the left bar starts 4 pixels right of SpeakOutRect and the
                    ' right bar 7 pixels further. Each is 6 wide, scaled to the rectangle's
                    ' height, with its base on the rectangle's bottom edge.
                    DestRect.X = SpeakOutRect.X + SpeakOutRect.Width + 4
                    DestRect.Y = SpeakOutRect.Y + SpeakOutRect.Height
                    DestRect.Height = SpeakOutRect.Height
                    If (leftLevel / 30000) > 1 Then
                        DestRect.Height = 1 * SpeakOutRect.Height
                    Else
                        DestRect.Height = (leftLevel / 30000) * SpeakOutRect.Height
                    End If
                    DestRect.Y = DestRect.Y - DestRect.Height
                    DestRect.Width = 6
                    If DestRect.Width > 0 AndAlso DestRect.X > 0 AndAlso DestRect.X + DestRect.Width < widthScreen AndAlso _
                        DestRect.Height > 0 AndAlso DestRect.Y > 0 AndAlso DestRect.Y + DestRect.Height < heightScreen Then
                        back.Draw(DestRect, surfaceVolGreen, DrawWait)
                    End If
                End If
            End If
            If rightLevel > 0 Then
                If SpeakOutRect.Width = 0 Then
                    ' The right channel's bar sits 9 pixels right of the left one and uses the
                    ' same scaling.
                    DestRect.X = ChanOutPutPos.X - 22 + 9
                    DestRect.Y = ChanOutPutPos.Y + 3 + CInt(surfacetopleft.SurfaceDescription.Height / 1.89)
                    DestRect.Height = 60
                    If (rightLevel / 30000) > 1 Then
                        DestRect.Height = 1 * (surfacetopleft.SurfaceDescription.Height / 1.89)
                    Else
                        DestRect.Height = (rightLevel / 30000) * surfacetopleft.SurfaceDescription.Height / 1.89
                    End If
                    DestRect.Y = DestRect.Y - DestRect.Height
                    DestRect.Width = 7
                    If DestRect.Width > 0 AndAlso DestRect.X > 0 AndAlso DestRect.X + DestRect.Width < widthScreen AndAlso _
                        DestRect.Height > 0 AndAlso DestRect.Y > 0 AndAlso DestRect.Y + DestRect.Height < heightScreen Then
                        back.Draw(DestRect, surfaceVolGreen, DrawWait)
                    End If
                Else
                    DestRect.X = SpeakOutRect.X + SpeakOutRect.Width + 4 + 7
                    DestRect.Y = SpeakOutRect.Y + SpeakOutRect.Height
                    DestRect.Height = SpeakOutRect.Height
                    If (rightLevel / 30000) > 1 Then
                        DestRect.Height = 1 * SpeakOutRect.Height
                    Else
                        DestRect.Height = (rightLevel / 30000) * SpeakOutRect.Height
                    End If
                    DestRect.Y = DestRect.Y - DestRect.Height
                    DestRect.Width = 6
                    If DestRect.Width > 0 AndAlso DestRect.X > 0 AndAlso DestRect.X + DestRect.Width < widthScreen AndAlso _
                        DestRect.Height > 0 AndAlso DestRect.Y > 0 AndAlso DestRect.Y + DestRect.Height < heightScreen Then
                        back.Draw(DestRect, surfaceVolGreen, DrawWait)
                    End If
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Parses "x,y,width,height" into a Rectangle; for example, "10,20,100,50" on an 800×600 screen
    ''' is accepted. It raises an error when there is no comma, the parts are not exactly four, any
    ''' part is non-numeric, X or Y is negative, the right or bottom edge passes the screen size, or
    ''' all four values are zero.
    ''' </summary>
    Public Function GetRectFromString(ByVal rectstring As String) As Rectangle
        Dim p As New Rectangle
        p.X = 0
        p.Y = 0
        p.Width = 0
        p.Height = 0
        If InStr(rectstring, ",") > 0 Then

            Dim strarray() As String
            strarray = Strings.Split(rectstring, ",")
            If UBound(strarray) = 3 Then
                ' The loop variable is the form-level ReusedInt, so this overwrites that shared
                ' value.
                For ReusedInt = 0 To 3
                    If Not IsNumeric(strarray(ReusedInt)) Then Err.Raise(0)
                Next
                p.X = CInt(strarray(0))
                p.Y = CInt(strarray(1))
                p.Width = CInt(strarray(2))
                p.Height = CInt(strarray(3))
                ' An edge exactly on the screen size passes. For example, X 700 with width 100 on
                ' an 800-wide screen is accepted.
                If p.X < 0 OrElse p.Y < 0 OrElse p.X + p.Width > widthScreen OrElse p.Y + p.Height > heightScreen Then
                    Log("Error: One or more theme objects were outside the bounds of the resolution")
                    Err.Raise(0)
                End If
            Else
                Err.Raise(0)
            End If
        Else
            Err.Raise(0)
        End If
        If p.X = 0 And p.Y = 0 And p.Width = 0 And p.Height = 0 Then Err.Raise(0)
        Return p
    End Function

    ''' <summary>
    ''' Rips the first detected audio CD to WMA. It finds a drive, looks up titles on freedb and
    ''' picks an output folder. It then encodes each track to Artist\Album\Track.wma and adds the
    ''' file to the media collection unless NoWMP is set. It sets RippedAlbum to the album title. It
    ''' returns True after the last track, and False when no drive answers or when a later error is
    ''' logged.
    ''' </summary>
    Public Function RipCDToWMA() As Boolean
        drivenum = -1
        RippedAlbum = ""
        Dontredraw = False
        ' //      Detect CD and gets its ID (nasty but works)
        On Error Resume Next
        ' Drives 0, 1 and 2 are probed in order. The first whose ID query completes without error
        ' becomes drivenum; -1 afterwards means no disc was found.
        If Bass.BASS_CD_GetID(0, 2).ToString <> "" Then
            If Err.Number = 0 Then drivenum = 0
        End If
        Err.Clear()
        If drivenum = -1 Then
            If Bass.BASS_CD_GetID(1, 2).ToString <> "" Then
                If Err.Number = 0 Then drivenum = 1
            End If
        End If
        Err.Clear()
        If drivenum = -1 Then
            If Bass.BASS_CD_GetID(2, 2).ToString <> "" Then
                If Err.Number = 0 Then drivenum = 2
            End If
        End If
        Err.Clear()
        On Error GoTo 0
        If drivenum = -1 Then Return False
        '//      Fetches the CD's track names from FreeDB

        Dim cd As Freedb.CDEntry
        Dim result As String
        ' Spaces in the disc ID are replaced with "+" before querying.
        Dim IDi As String = Replace(Bass.BASS_CD_GetID(drivenum, 2), " ", "+")
        Dim ResultCol As New Freedb.QueryResultCollection
        Dim pack As String
        Dim freeDbHelper As New Freedb.FreedbHelper
        freeDbHelper.UserName = "test"
        freeDbHelper.Hostname = "abc.company"
        freeDbHelper.ClientName = "RalveRix"
        freeDbHelper.Version = "1.0"
        freeDbHelper.SetDefaultSiteAddress("freedb.freedb.org")

        ' The next mirror is tried only when the previous query raised an error. A query that
        ' returns a code without raising is not retried.
        On Error Resume Next
        Err.Clear()
        Dim qr As Freedb.QueryResult
        result = freeDbHelper.Query(IDi, qr, ResultCol)
        If Err().Number Then
            Err.Clear()
            freeDbHelper.SetDefaultSiteAddress("uk.freedb.org")
            result = freeDbHelper.Query(IDi, qr, ResultCol)
        End If
        If Err().Number Then
            Err.Clear()
            freeDbHelper.SetDefaultSiteAddress("us.freedb.org")
            result = freeDbHelper.Query(IDi, qr, ResultCol)
        End If
        If Err().Number Then
            Err.Clear()
            freeDbHelper.SetDefaultSiteAddress("ca.freedb.org")
            result = freeDbHelper.Query(IDi, qr, ResultCol)
        End If
        On Error GoTo 0
        ' For result codes 210 and 211, the loop leaves qr set to the last entry in ResultCol.
        ' Read then fetches that entry's full details into cd.
        If result = "210" Or result = "211" Then
            Dim res As Freedb.QueryResult
            Dim e As Freedb.IQueryResultEnumerator = ResultCol.GetEnumerator()
            While e.MoveNext()
                res = e.Current
                qr = res
            End While
        End If
        result = freeDbHelper.Read(qr, cd)
        '//      Encodes tracks to WMA

        ReusedInt = 0

        On Error Resume Next
        Err.Clear()

        ' The MusicPlayList folder from the ini is used when it exists, with one trailing
        ' backslash removed. Otherwise MEDIA\CDRIPS under the program folder is used, and created
        ' if needed. Any error here also falls back to that folder.
        If Directory.Exists( _
             ini.ReadString("GENERAL", "MusicPlayList", "c:\timbutk\ddeeett\eeeee")) Then
            pack = ini.ReadString("GENERAL", "MusicPlayList", "c:\timbutk\ddeeett\eeeee")
            If Strings.Right(pack, 1) = "\" Then pack = Mid(pack, 1, Len(pack) - 1)
        Else
            pack = Application.StartupPath & "\MEDIA\CDRIPS"
            If Directory.Exists(pack) = False Then Directory.CreateDirectory( _
            pack)
        End If
        If Err.Number <> 0 Then
            pack = Application.StartupPath & "\MEDIA\CDRIPS"
            If Directory.Exists(pack) = False Then _
            Directory.CreateDirectory(pack)
            Err.Clear()
        End If


        On Error GoTo ErrOut
        ' From here on, any error jumps to ErrOut, including the errors raised when the form no
        ' longer exists.
        If Me.Created = False Then Err.Raise(vbObjectError + 513, , "Error")
        RippedAlbum = qr.Title

        Bass.BASS_CD_Door(drivenum, 2)

        For Each track As Freedb.Track In cd.Tracks
            If Not OrigNag Then
                DrawUpdateGameListInfo("", "Ripping CD:", "Track: " & Trim(CStr(ReusedInt + 1)) & "/" & cd.Tracks.Count.ToString, track.Title)
            Else
                DrawUpdateGameListInfo("Unregistered Version. Ripping Very Low Quality", "Ripping CD:", "Track: " & Trim(CStr(ReusedInt + 1)) & "/" & cd.Tracks.Count.ToString, track.Title)
            End If

            ' Tracks are opened by the zero-based index ReusedInt, in the order of cd.Tracks. The
            ' number shown and tagged is ReusedInt + 1.
            mp3stream = Bass.BASS_CD_StreamCreate(drivenum, ReusedInt, 2097152)

            ' Artist, album and track names pass through ReplaceInvalidChars2 before they become
            ' folder and file names.
            If Directory.Exists(pack & "\" & ReplaceInvalidChars2(qr.Artist)) = False Then Directory.CreateDirectory(pack & "\" & ReplaceInvalidChars2(qr.Artist))
            If Directory.Exists(pack & "\" & ReplaceInvalidChars2(qr.Artist) & "\" & ReplaceInvalidChars2(qr.Title)) = False Then Directory.CreateDirectory(pack & "\" & ReplaceInvalidChars2(qr.Artist) & "\" & ReplaceInvalidChars2(qr.Title))

            Dim ebuffer() As Byte = New [Byte](19999) {}

            Dim filn As String = pack & "\" & ReplaceInvalidChars2(qr.Artist) & "\" & ReplaceInvalidChars2(qr.Title) & "\" & ReplaceInvalidChars2(track.Title) & ".wma"
            Dim encoder As Integer
            ' Bitrate is 160000 normally and 32000 when OrigNag is set, both at 44100 Hz stereo.
            If Not OrigNag Then
                encoder = Bass.BASS_WMA_EncodeOpenFile( _
                    44100, 2, 65536, 160000, filn)
            Else
                encoder = Bass.BASS_WMA_EncodeOpenFile( _
                    44100, 2, 65536, 32000, filn)
            End If

            Bass.BASS_WMA_EncodeSetTag(encoder, "Title", track.Title)
            Bass.BASS_WMA_EncodeSetTag(encoder, "WM/AlbumTitle", qr.Title)
            Bass.BASS_WMA_EncodeSetTag(encoder, "Author", qr.Artist)
            Bass.BASS_WMA_EncodeSetTag(encoder, "WM/Genre", cd.Genre)
            Bass.BASS_WMA_EncodeSetTag(encoder, "WM/Year", cd.Year)
            Bass.BASS_WMA_EncodeSetTag(encoder, "WM/TrackNumber", Trim(CStr(ReusedInt + 1)))
            Bass.BASS_WMA_EncodeSetTag(encoder, "", "")

            ebuffer = New [Byte](199999) {}
            ' The stream is copied in chunks of up to 200000 bytes until it stops playing. The
            ' buffer is trimmed to bytesread, so only decoded bytes reach the encoder. A read of
            ' zero or less closes both handles and aborts the whole rip.
            While Bass.BASS_ChannelIsActive(mp3stream) = Bass.PlayingMode.Playing
                ReDim ebuffer(199999)
                Dim bytesread As Integer = Bass.BASS_ChannelGetData(mp3stream, ebuffer(0), 200000)
                If bytesread <= 0 Then
                    Bass.BASS_WMA_EncodeClose(encoder)
                    Bass.BASS_StreamFree(mp3stream)
                    Err.Raise(vbObjectError + 513, , "Error")
                End If
                ReDim Preserve ebuffer(bytesread - 1) '  read everything from the stream

                Bass.BASS_WMA_EncodeWrite(encoder, ebuffer(0), UBound(ebuffer) + 1) ' write to the encoder (this actually just buffers the data)
                ' Closing the form mid-rip stops the rip at the next chunk. DoEvents lets that
                ' close and other UI messages be handled between chunks.
                If Me.Created = False Then
                    Bass.BASS_WMA_EncodeClose(encoder)
                    Bass.BASS_StreamFree(mp3stream)
                    Err.Raise(vbObjectError + 513, , "Error")
                End If
                Sleep(10)
                Application.DoEvents()
            End While
            ' close the encoder
            Bass.BASS_WMA_EncodeClose(encoder)
            ' free the stream resources
            Bass.BASS_StreamFree(mp3stream)
            '//      Import to Media Player Library
            If Not NoWMP Then
                ' Errors while adding to the media collection are ignored, then error handling
                ' returns to ErrOut.
                On Error Resume Next
                wm.mediaCollection.add(filn)
                On Error GoTo ErrOut
            End If
            '//      End of 1 track
            ReusedInt += 1
        Next
        Bass.BASS_CD_Door(drivenum, 3)
        Return True
' Reached by any error once error handling points to ErrOut. It logs the error, makes the same
' door call as the success path and returns False.
ErrOut:
        '//The CD couldn't be ripped, the user probably changed gamestage before finishing
        Log("Error Occured Ripping CD")
        Log(Err.Description)
        Bass.BASS_CD_Door(drivenum, 3)
        Return False


    End Function

#End Region
End Class
