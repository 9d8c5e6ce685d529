' Draws the top toolbar: a stretched middle strip, a top-left piece, a media button shown in its
' play or stop form, window controls, and one line of status text. Whether each piece appears
' depends on the pointer position, the theme kind and the HideToolbar setting. A timer tick keeps
' the ambient stream looping and copies the LCD text into the window title and the extender thread
' records. Helper functions build launch and exit command lines from ini templates and check for a
' second running instance. PlayStation opens a radio stream with BASS; if that fails, it downloads
' the URL's text and scans it for a stream link that does open. All of these work through
' class-level state, including desrect, srcrect, mp3stream, CurrentStation and LCDText.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Drawing
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.DirectX

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the top-middle strip honours drawfront and goes to the front surface; every other piece
    ''' is always blitted to back, so callers normally draw onto back and flip afterwards.
    ''' </summary>
    Public Sub DrawHorizMenu(Optional ByVal drawfront As Boolean = False)

        Dim tmppnt As Point
        Dim clearrect As Rectangle
        ' Set once by the pointer and hide tests below and then reused to gate the strip, the
        ' status bar and the window controls; the game-list branch near the end ignores it.
        Dim drawison As Boolean
        Dim tmprect As Rectangle

        ' desrect and srcrect are class fields shared by every blit in this code, so their origins
        ' are reset here so that offsets left by an earlier call do not leak in.
        desrect.X = 0
        desrect.Y = 0
        srcrect.X = 0
        srcrect.Y = 0

        clearrect = New Rectangle()

        tmprect = New Rectangle()

        'Draw the toplefts
        tmppnt.Y = MousePosition.Y
        tmppnt.X = MousePosition.X

        ' Shifts the pointer back by half the dead zone on each axis; for example, DeadZoneY 40
        ' subtracts 20, and DeadZoneY 5 gives CInt(2.5) = 2 because VB rounds halves to even.
        If DeadZoneApplied = True Then
            tmppnt.Y -= CInt(DeadZoneY / 2)
            tmppnt.X -= CInt(DeadZoneX / 2)
        End If

        ' Turns screen coordinates into drawing-surface coordinates by removing the form position
        ' and the picture offsets.
        If Windowed = True Then
            tmppnt.Y = tmppnt.Y - Top - pictdiffy
            tmppnt.X = tmppnt.X - Left - picdiffx
        End If

        drawison = True

        If IsV2Theme = True Then
            If HideToolbar = 1 Then
                ' For a v2 theme with HideToolbar 1, the toolbar stays on only while the pointer
                ' is strictly inside MCEButtonOver, edges excluded; with X 100 and Width 50, only
                ' pointer X from 101 to 149 keeps it on.
                If (tmppnt.Y > ThemePositions.MCEButtonOver.Y) And (tmppnt.Y < ThemePositions.MCEButtonOver.Y + ThemePositions.MCEButtonOver.Height) Then
                    If (tmppnt.X > ThemePositions.MCEButtonOver.X) And (tmppnt.X < ThemePositions.MCEButtonOver.X + ThemePositions.MCEButtonOver.Width) Then
                    Else
                        drawison = False
                    End If
                Else
                    drawison = False
                End If
            End If
        Else

            ' For the classic theme, HideToolbar 1 hides the bar once the pointer is at or below
            ' the top-left height plus 18 (height 60 hides at Y 78 and below), and any other
            ' nonzero value always hides it. gamelisttype 400 overrides both rules.
            If HideToolbar <> 0 Then
                If HideToolbar = 1 Then
                    If (tmppnt.Y >= surfacetopleft.SurfaceDescription.Height + 18) Then
                        If (gamelisttype <> 400) Then
                            drawison = False
                        End If
                    End If
                Else
                    If (gamelisttype <> 400) Then
                        drawison = False
                    End If
                End If
            End If
        End If


        If drawison = True Then

            ' The strip is drawn only when its visible height (surface height minus hsc) is more
            ' than 3 and arcade mode is off; it is stretched to the full screen width. Otherwise
            ' the else branch resets ChanOutPutPos.X to 0.
            If surfacetopmid.SurfaceDescription.Height - hsc > 3 AndAlso Not (ArcadeMode = True) Then
                desrect.Width = widthScreen
                desrect.Height = surfacetopmid.SurfaceDescription.Height - hsc
                srcrect.Width = surfacetopmid.SurfaceDescription.Width
                srcrect.Height = surfacetopmid.SurfaceDescription.Height
                If drawfront = False Then
                    back.Draw(desrect, surfacetopmid, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                Else
                    front.Draw(desrect, surfacetopmid, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                End If
                ' The source keeps the full top-left height while the destination loses hsc rows,
                ' so the blit scales the whole image into the shorter rectangle.
                srcrect.Width = surfacetopleft.SurfaceDescription.Width
                srcrect.Height = surfacetopleft.SurfaceDescription.Height
                desrect.Width = surfacetopleft.SurfaceDescription.Width
                desrect.Height = surfacetopleft.SurfaceDescription.Height - hsc
                ' Without a v2 theme, the top-left piece stays at the 0,0 origin set at the start
                ' of the method.
                If IsV2Theme = True Then
                    desrect.X = ThemePositions.TopBarLeft.X
                    desrect.Y = ThemePositions.TopBarLeft.Y
                End If

                back.Draw(desrect, surfacetopleft, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
            Else
                ChanOutPutPos.X = 0
            End If


            ' DrawAudioOutput runs only while SpeakOutRect still has zero width.
            If SpeakOutRect.Width = 0 Then
                DrawAudioOutput()
            End If
        End If

        If ServiceMode = True Then
            ' Drawn at the same point (240, 11) as the track and game text further down, so later
            ' text in this method can be drawn over it.
            DrawBlackSmallGameText(240, 11, "Service Mode")
        End If
        Dim vidtext As String
        Dim tmpstring As String
        ' The status bar is skipped in arcade mode, for list types 45 and 400, and while the
        ' playlist thread is flagged and alive; OrElse means ThreadLoadWMP is not touched when the
        ' flag is False.
        If Not (ArcadeMode = True) Then
            If Not (gamelisttype = 45) Then
                If Not (gamelisttype = 400) Then
                    If Not (LoadPlayListThread = True) OrElse Not (ThreadLoadWMP.IsAlive) Then
                        ' With no station, the text becomes "Title - Artist - Album", leaving out
                        ' empty parts (Title X, Artist empty, Album Y gives "X - Y"). Artist and
                        ' album are added only when a title exists. The UBound test keeps
                        ' currentsong inside the array.
                        If CurrentStation = "" AndAlso UBound(CurrentTracks) >= currentsong AndAlso OKTOPLAY = True Then
                            If Not (CurrentTracks(currentsong).Title = "") Then
                                vidtext = CurrentTracks(currentsong).Title
                                If Not (CurrentTracks(currentsong).Artist = "") Then
                                    vidtext = vidtext + " - " + CurrentTracks(currentsong).Artist
                                End If
                                If Not (CurrentTracks(currentsong).Album = "") Then
                                    vidtext = vidtext + " - " + CurrentTracks(currentsong).Album

                                End If

                            End If

                        Else
                            If Not (CurrentStation = "") Then
                                ' If no branch assigns vidtext it stays Nothing, which VB's =
                                ' operator treats as equal to "", so the test further down still
                                ' skips drawing.
                                vidtext = CurrentStation
                            End If
                        End If

                        'Chek lower part of screen for mouse hover.. if not in this loc and in theme mode skip until mouse appears on screen
                        If CInt(hsc) = 0 Then

                            ' Recomputes only Y, and only when hsc rounds to 0; in windowed mode
                            ' just Top is subtracted here, so this Y differs from the one used by
                            ' the hide tests above.
                            tmppnt.Y = MousePosition.Y
                            If DeadZoneApplied = True Then
                                tmppnt.Y -= CInt(DeadZoneY / 2)
                            End If

                            If Windowed = True Then
                                tmppnt.Y -= Me.Top
                            End If

                            ' The same near-top hover rule as the classic theme, applied here to
                            ' both theme kinds.
                            If HideToolbar = 0 OrElse (HideToolbar = 1 AndAlso tmppnt.Y < surfacetopleft.SurfaceDescription.Height + 18) Then
                                'DRAW THE STATUS BAR
                                If drawison = True Then
                                    If ServiceMode = False Then
                                        If Not (vidtext = "") Then
                                            ' The title is shown only while mp3stream is not
                                            ' stopped, so a paused stream still shows its text.
                                            If Not (BassLib2.Bass.BASS_ChannelIsActive(mp3stream) = BassLib2.Bass.PlayingMode.Stopped) Then
                                                DrawBlackSmallGameText(240, 11, vidtext)
                                            End If
                                        End If
                                    End If

                                    ' The classic theme puts both button forms flush with the
                                    ' right screen edge, while a v2 theme places the play and stop
                                    ' forms at separate theme positions.
                                    If IsV2Theme = False Then
                                        desrect.X = CInt(widthScreen - SurfaceControls.SurfaceDescription.Width)
                                        desrect.Y = 0

                                        clearrect.X = CInt(widthScreen - SurfaceControls.SurfaceDescription.Width)
                                        clearrect.Y = 0
                                    Else
                                        desrect.X = ThemePositions.MediaControl.X
                                        desrect.Y = ThemePositions.MediaControl.Y

                                        clearrect.X = ThemePositions.MediaControlStop.X
                                        clearrect.Y = ThemePositions.MediaControlStop.Y
                                    End If
                                    desrect.Width = SurfaceControls.SurfaceDescription.Width
                                    ' Destination heights lose hsc rows while source heights stay
                                    ' full, the same scaling used for the top-left piece.
                                    desrect.Height = SurfaceControls.SurfaceDescription.Height - hsc

                                    clearrect.Width = SurfaceControlsStop.SurfaceDescription.Width
                                    clearrect.Height = SurfaceControlsStop.SurfaceDescription.Height - hsc

                                    srcrect.X = 0
                                    srcrect.Y = 0

                                    srcrect.Width = SurfaceControls.SurfaceDescription.Width
                                    srcrect.Height = SurfaceControls.SurfaceDescription.Height

                                    tmprect.Width = SurfaceControlsStop.SurfaceDescription.Width
                                    tmprect.Height = SurfaceControlsStop.SurfaceDescription.Height

                                    ' ChanOutPutPos records the stop-button rectangle even when
                                    ' media controls are disabled and nothing is drawn.
                                    ChanOutPutPos = clearrect
                                    If EnableMediaControls = True Then
                                        ' The stop form is shown when either stream is active and
                                        ' fade is neither 0 nor 6, or whenever fade is 4. For
                                        ' example, both streams stopped with fade 4 gives stop,
                                        ' and mp3stream playing with fade 0 gives play.
                                        If (((BassLib2.Bass.BASS_ChannelIsActive(mp3stream) <> BassLib2.Bass.PlayingMode.Stopped) OrElse (BassLib2.Bass.BASS_ChannelIsActive(AmbMP3) <> BassLib2.Bass.PlayingMode.Stopped)) AndAlso (fade <> 0 AndAlso fade <> 6)) OrElse fade = 4 Then
                                            back.Draw(clearrect, SurfaceControlsStop, tmprect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                                        Else
                                            back.Draw(desrect, SurfaceControls, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Window controls sit in the top-right corner, drawn after the media button, so they cover
        ' it where the two rectangles overlap.
        If drawison = True Then
            If ShowWindowControls = True Then
                If HideToolbar = 0 OrElse (HideToolbar = 1 AndAlso tmppnt.Y < surfacetopleft.SurfaceDescription.Height + 18) Then

                    srcrect.Width = SurfaceWindow.SurfaceDescription.Width
                    srcrect.Height = SurfaceWindow.SurfaceDescription.Height

                    desrect.X = CInt(widthScreen - SurfaceWindow.SurfaceDescription.Width)
                    desrect.Y = 0
                    desrect.Width = SurfaceWindow.SurfaceDescription.Width
                    desrect.Height = SurfaceWindow.SurfaceDescription.Height - hsc

                    back.Draw(desrect, SurfaceWindow, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                End If
            End If
        End If


        ' In list types 45 and 400, the game name and buttons are drawn only when LastMouseShow is
        ' 1, whatever drawison was set to earlier.
        If gamelisttype = 45 OrElse gamelisttype = 400 Then
            If LastMouseShow = 1 Then
                tmpstring = gamelist(selectedgame).GameName
                ' In service mode, the label replaces the selected game's name rather than adding
                ' to it.
                If (ServiceMode = True) Then
                    DrawBlackSmallGameText(240, 11, "Service Mode")
                Else
                    DrawBlackSmallGameText(240, 11, tmpstring)
                End If

                If IsV2Theme = False Then
                    desrect.X = CInt(widthScreen - SurfaceControls.SurfaceDescription.Width)
                    desrect.Y = 0

                    clearrect.X = CInt(widthScreen - SurfaceControls.SurfaceDescription.Width)
                    clearrect.Y = 0
                Else
                    desrect.X = ThemePositions.MediaControl.X
                    desrect.Y = ThemePositions.MediaControl.Y

                    clearrect.X = ThemePositions.MediaControlStop.X
                    clearrect.Y = ThemePositions.MediaControlStop.Y
                End If
                desrect.Width = SurfaceControls.SurfaceDescription.Width
                desrect.Height = SurfaceControls.SurfaceDescription.Height - hsc

                clearrect.Width = SurfaceControlsStop.SurfaceDescription.Width
                clearrect.Height = SurfaceControlsStop.SurfaceDescription.Height - hsc

                srcrect.X = 0
                srcrect.Y = 0

                srcrect.Width = SurfaceControls.SurfaceDescription.Width
                srcrect.Height = SurfaceControls.SurfaceDescription.Height

                tmprect.Width = SurfaceControlsStop.SurfaceDescription.Width
                tmprect.Height = SurfaceControlsStop.SurfaceDescription.Height

                If EnableMediaControls = True Then
                    ' Type 400 takes its play state from VideoMediaPlaying; other types use
                    ' Functions.IsPlaying() returning 1.
                    If gamelisttype <> 400 Then
                        If Functions.IsPlaying() = 1 Then
                            back.Draw(clearrect, SurfaceControlsStop, tmprect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                        Else
                            back.Draw(desrect, SurfaceControls, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                        End If
                    ElseIf VideoMediaPlaying = True Then
                        back.Draw(clearrect, SurfaceControlsStop, tmprect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                    Else
                        back.Draw(desrect, SurfaceControls, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                    End If
                End If

                If ShowWindowControls = True Then

                    ' DO THE CONTROLS CLOSE, MIN ETC IF WANT THOSE TOOO
                    If HideToolbar = 0 OrElse (HideToolbar = 1 AndAlso tmppnt.Y < surfacetopleft.SurfaceDescription.Height + 18) Then

                        srcrect.Width = SurfaceWindow.SurfaceDescription.Width
                        srcrect.Height = SurfaceWindow.SurfaceDescription.Height

                        desrect.X = CInt(widthScreen - SurfaceWindow.SurfaceDescription.Width)
                        desrect.Y = 0
                        desrect.Width = SurfaceWindow.SurfaceDescription.Width
                        desrect.Height = SurfaceWindow.SurfaceDescription.Height - hsc

                        back.Draw(desrect, SurfaceWindow, srcrect, DrawWait Or DirectDraw.DrawFlags.KeySource)
                    End If

                End If
            End If
        End If


    End Sub

    Private Sub TimerLCD_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerLCD.Tick
        ' Restarts the ambient stream from its beginning (restart flag 1) once it has stopped,
        ' unless its handle is 0 or fade is 6; this makes it loop at the timer's interval.
        If AmbMP3 <> 0 And fade <> 6 AndAlso (BassLib2.Bass.BASS_ChannelIsActive(AmbMP3) = BassLib2.Bass.PlayingMode.Stopped) Then
            BassLib2.Bass.BASS_ChannelPlay(AmbMP3, 1)
        End If

        ' The counter stops growing at 91: each tick adds 1 while it is 90 or less.
        If generalcount <= 90 Then
            generalcount += 1
        End If

        ' Title looks like "RalveRix|page|item|fps|song"; it is reassigned only when it differs, and
        ' only then copied to every GameExtender thread.
        If Me.Text <> "RalveRix|" + LCDText.PageStatus + "|" + LCDText.Item + "|" + LCDText.fps + "|" + LCDText.SongMovie Then
            Me.Text = "RalveRix|" + LCDText.PageStatus + "|" + LCDText.Item + "|" + LCDText.fps + "|" + LCDText.SongMovie
            If gxenabled = True Then
                ' ReusedInt is a class-level field used as the loop index, so other code using it
                ' during this loop would be affected.
                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                    GameExtenderThreadinfos(ReusedInt).lcdtext = LCDText
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' A parameterless wrapper, so it can be used as a thread start routine that loads the playlist
    ''' with fixed arguments.
    ''' </summary>
    Public Sub ThreadLoadWMPPlaylist()
        LoadWMPPlayList(True, False, False)
    End Sub

    Function PrevInstance() As Boolean
        Try
            ' The returned array includes the current process, so UBound > 0 means at least two
            ' matches; two running copies give UBound 1 and the result True.
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            'Someone Not Enabled Something
            Try
                Try

                Catch
                End Try
            Catch
            End Try
            ' If processes cannot be listed, the install is flagged as bad and the result is
            ' False, so startup continues as a single instance.
            BadInstall = True
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the ShellBeforeLaunch template with its placeholders filled in, or "" when the
    ''' setting is empty. If an exception occurs, the string is returned as far as it was
    ''' substituted.
    ''' </summary>
    Private Function ShellBeforeLaunch(ByVal avgax As String, ByVal avgay As String, ByVal isscreensaver As Boolean) As String
        Dim tmpstring As String
        Dim tmpint As Integer
        Dim tmpint1 As Integer
        Dim rominifile As String
        Dim controls As String


        tmpstring = iniReadString("GENERAL", "ShellBeforeLaunch", "")
        tmpstring = LTrim(RTrim(tmpstring))
        If Not (tmpstring = "") Then
            Try


                'get the string and build the fulline to execute.

                tmpstring = LTrim(RTrim(UCase(tmpstring)))

                tmpstring = Replace(tmpstring, "[ARESX]", avgax)
                tmpstring = Replace(tmpstring, "[ARESY]", avgay)

                If Not (isscreensaver = True) Then


                    tmpstring = Replace(tmpstring, "[ORESX]", Trim(CStr(gamelist(selectedgame).XRes)))
                    tmpstring = Replace(tmpstring, "[ORESY]", Trim(CStr(gamelist(selectedgame).Yres)))

                    ' When the selected entry is the "play this game" item, its name is only a
                    ' label, so the real name comes from tmpgamelist.
                    If gamelist(selectedgame).GameName = LangText.PlayThisGame Then
                        tmpstring = Replace(tmpstring, "[GAME]", tmpgamelist.GameName)
                    Else
                        tmpstring = Replace(tmpstring, "[GAME]", gamelist(selectedgame).GameName)
                    End If

                    tmpstring = Replace(tmpstring, "[ROM]", gamelist(selectedgame).RomName)

                    ' Controls are looked up under the parent ROM when CloneOf is set, so a clone
                    ' uses its parent's controls section.
                    If Not (tmpgamelist.CloneOf = "") Then
                        rominifile = tmpgamelist.CloneOf
                    Else
                        rominifile = tmpgamelist.RomName
                    End If
                Else
                    ' Screensaver launches read from the hidden list, and [ROM] there receives
                    ' GameName rather than RomName.
                    tmpstring = Replace(tmpstring, "[ORESX]", Trim(CStr(gamelisthidden(hidselected).XRes)))
                    tmpstring = Replace(tmpstring, "[ORESY]", Trim(CStr(gamelisthidden(hidselected).Yres)))

                    tmpstring = Replace(tmpstring, "[GAME]", gamelisthidden(hidselected).GameName)
                    tmpstring = Replace(tmpstring, "[ROM]", gamelisthidden(hidselected).GameName)

                    If Not (gamelisthidden(hidselected).CloneOf = "") Then
                        rominifile = gamelisthidden(hidselected).CloneOf
                    Else
                        rominifile = gamelisthidden(hidselected).RomName
                    End If

                End If

                ' tmpint is the control number used when nothing matches (3); tmpint1 holds the
                ' length of the best match so far.
                tmpint1 = 0
                tmpint = 3

                ' All spaces are removed from the P1Controls value before matching, and the match
                ' text is stripped of spaces as well, so spacing never matters.
                controls = Replace(controlsini.ReadString(rominifile, "P1Controls", ""), " ", "")

                'if we have controls then process
                If Not (controls = "") Then 'read controls

                    controls = LCase(controls)


                    Dim tmpint2 As Integer
                    ' Scanning starts at index 1. For each entry, the first and last characters of
                    ' the match text are dropped and the rest becomes a "*text*" Like pattern;
                    ' "[joy 8way]" becomes joy8way, length 7. The longest hit wins and ties keep
                    ' the earlier entry. Match texts of 4 or fewer characters are skipped, and
                    ' characters such as ? # [ inside them act as Like wildcards.
                    For tmpint2 = 1 To UBound(ControlTypes)
                        'try to find a match.. fully
                        If Not (ControlTypes(tmpint2).ControlsINIMatch = "") AndAlso Len(ControlTypes(tmpint2).ControlsINIMatch) > 4 Then
                            If LCase(controls) Like "*"c & Replace(LCase(Mid(ControlTypes(tmpint2).ControlsINIMatch, 2, Len(ControlTypes(tmpint2).ControlsINIMatch) - 2)), " ", "") & "*"c Then
                                If tmpint1 < Len(Replace(LCase(Mid(ControlTypes(tmpint2).ControlsINIMatch, 2, Len(ControlTypes(tmpint2).ControlsINIMatch) - 2)), " ", "")) Then
                                    tmpint1 = Len(Replace(LCase(Mid(ControlTypes(tmpint2).ControlsINIMatch, 2, Len(ControlTypes(tmpint2).ControlsINIMatch) - 2)), " ", ""))
                                    tmpint = ControlTypes(tmpint2).ControlNumber
                                End If
                            End If
                        End If
                    Next

                End If

                tmpstring = Replace(tmpstring, "[CONTROL]", Trim(CStr(tmpint)))

            Catch
            End Try
        End If
        Return tmpstring
    End Function

    ''' <summary>
    ''' Returns the trimmed ShellOnExit setting as it is, with no placeholder substitution.
    ''' </summary>
    Private Function ShellOnExit() As String
        Dim tmpstring As String


        tmpstring = LTrim(RTrim(iniReadString("GENERAL", "ShellOnExit", "")))

        Return tmpstring


    End Function

    Private Sub PlayStation(ByVal URL As String, ByVal Play As Boolean)
        ' PlayStation needs to be single threaded (calls from MSW threads should really route through here)
        Dim CharOne As String
        Dim URLStart As Integer
        Dim URLPos As Integer
        Dim URLEnd As Integer
        Dim tmpstring As String
        Dim gotstat As Integer

        URLStart = 1
        URLPos = 0
        gotstat = 0

        ' Any other URL scheme leaves the current stream, station and LCD text unchanged.
        If URL Like "http:*" OrElse URL Like "ftp:*" OrElse URL Like "mms:*" Then
            If Play = True Then
                ' "LOADING" is set only for playback requests, so the status bar shows it while
                ' the stream opens.
                CurrentStation = "LOADING"
            End If
            CurrentStationURL = URL

            ' The old stream is stopped and freed before its handle is replaced.
            BassLib2.Bass.BASS_ChannelStop(mp3stream)
            BassLib2.Bass.BASS_StreamFree(mp3stream)
            ' Pauses 100 ms between freeing the old handle and opening the new one.
            Sleep(100)
            mp3stream = BassLib2.Bass.BASS_StreamCreateURL(URL, 0, 0, vbNullString, 0)

            ' A handle of 0 means BASS could not open the URL, so the WMA opener is tried next,
            ' then downloading the URL as text.
            If mp3stream = 0 Then
                mp3stream = BassLib2.Bass.BASS_WMA_StreamCreateFile(BassLib2.Bass.BassBool.BassFalse, URL, 0, 0, BassLib2.Bass.WMACreateFile.BASS_CREATEFILE_DEFAULT)

                If mp3stream = 0 Then
                    tmpstring = ""

                    gotstat = 0
                    ' Create Web Request
                    ' Read Response
                    Try


                        ' The whole response body is read as ASCII text, such as a playlist file.
                        ' The user agent is set only for HTTP requests, and any failure clears the
                        ' station and exits.
                        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
                        ' Add user agent to header
                        If TypeOf request Is System.Net.HttpWebRequest Then
                            DirectCast(request, System.Net.HttpWebRequest).UserAgent = ".RalveRix"
                        End If

                        ' Get the response.
                        Using response As System.Net.WebResponse = request.GetResponse()
                            ' Read the content.
                            Using dataStream As System.IO.Stream = response.GetResponseStream()
                                Using reader As System.IO.StreamReader = New System.IO.StreamReader(dataStream, System.Text.Encoding.ASCII)
                                    tmpstring = reader.ReadToEnd()
                                End Using
                            End Using
                        End Using
                    Catch
                        CurrentStation = ""
                        CurrentStationURL = ""
                        Exit Sub
                    End Try

                    If tmpstring = "" Then
                        CurrentStation = ""
                        CurrentStationURL = ""
                        Exit Sub
                    End If

                    Dim startpos As Integer
                    ' Each pass searches from URLStart for "mms:" first, then "http:", then
                    ' "ftp:", so scheme order beats position: an mms link far down the text wins
                    ' over an earlier http link.
                    Do

                        'if station doesnt load look for "mms"
                        startpos = InStr(URLStart, LCase(tmpstring), "mms:")
                        If startpos > 0 Then GoTo FoundStation
                        startpos = InStr(URLStart, LCase(tmpstring), "http:")
                        If startpos > 0 Then GoTo FoundStation
                        startpos = InStr(URLStart, LCase(tmpstring), "ftp:")
                        If startpos > 0 Then GoTo FoundStation
                        'no working links- forget
                        CurrentStation = "" : CurrentStationURL = "" : Exit Sub

FoundStation:
                        URLPos = 1 : CharOne = ""

                        ' Extends the match until a space, double quote, apostrophe, '>' or line
                        ' break. It stops at the end of the text, and a link longer than 3000
                        ' characters abandons the station.
                        Do
                            If startpos + URLPos >= Len(tmpstring) Then
                                Log("REACHEDEND")
                                Exit Do
                            End If
                            If URLPos > 3000 Then

                                CurrentStation = ""
                                CurrentStationURL = ""
                                Exit Sub
                            End If
                            CharOne = Mid(tmpstring, startpos + URLPos, 1)
                            If CharOne = " " OrElse CharOne = Chr(34) OrElse CharOne = Chr(39) OrElse CharOne = Chr(62) OrElse CharOne = vbCrLf OrElse CharOne = vbLf OrElse CharOne = vbCr Then
                                URLEnd = URLPos : Exit Do
                            Else
                                URLPos = URLPos + 1
                            End If
                        Loop

                        URL = Mid(tmpstring, startpos, URLPos)
                        ' mms links skip the BASS URL opener; "#0" is appended and only the WMA
                        ' opener is tried.
                        If Not (LCase(URL) Like "mms*") Then
                            mp3stream = BassLib2.Bass.BASS_StreamCreateURL(URL, 0, 0, vbNullString, 0)
                        Else
                            URL = URL + "#0"
                        End If
                        If mp3stream <> 0 Then
                            GoTo StationLoaded
                        End If

                        mp3stream = BassLib2.Bass.BASS_WMA_StreamCreateFile(BassLib2.Bass.BassBool.BassFalse, URL, 0, 0, BassLib2.Bass.WMACreateFile.BASS_STREAM_AUTOFREE)
                        If mp3stream <> 0 Then

                            GoTo StationLoaded
                        End If
                        ' The next search starts 4 characters past this match, and the loop ends
                        ' within 2 characters of the end of the text, which clears the station.
                        URLStart = startpos + 4
                    Loop Until URLStart >= Len(tmpstring) - 2

                    CurrentStation = ""
                    CurrentStationURL = ""
                    Exit Sub

                End If
            End If
StationLoaded:
            ' The station is named after the selected game and played without restart.
            ' LCDText.SongMovie is updated even when Play is False, taking whatever CurrentStation
            ' then holds.
            If Play = True Then
                CurrentStation = gamelist(selectedgame).GameName
                BassLib2.Bass.BASS_ChannelPlay(mp3stream, 0)
            End If
            LCDText.SongMovie = CurrentStation
        End If
    End Sub

End Class
