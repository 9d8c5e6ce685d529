' The player of list types 400-405: videos, DVD folders or the disc, and karaoke tracks (.cdg
' pictures with their .mp3). Each call plays one item in its own message loop and returns.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX.AudioVideoPlayback
Imports RalveRix.BassLib2

Partial Public Class mainform

    Private VideoMediaEnded As Boolean

    ''' <summary>
    ''' Plays gamelist(selectedgame) (a video file, a DVD folder, or the disc when VideoMediaType
    ''' is "DVD"), or the karaoke track cdgName, until it ends or the user stops it. Afterwards
    ''' ReachedEnd is True when it played to its end, and KaraNextPrev is 1 or -1 when Next or
    ''' Previous ended a karaoke track. NextFollows: another list item follows, so Next ends this
    ''' video as if it had ended. HasPrevious / LastTrack: the karaoke track has one before it /
    ''' none after it.
    ''' </summary>
    Private Sub PlayVideoMedia(ByVal NextFollows As Boolean, ByVal HasPrevious As Boolean, ByVal cdgName As String, ByVal title As String, ByVal LastTrack As Boolean)
        ReachedEnd = False
        KaraNextPrev = 0
        Dim karaoke As Boolean = cdgName <> ""
        ' On a video's information page (399) the row is Play or Resume; tmpgamelist holds the video.
        Dim caption As String = If(gamelist(selectedgame).RomName = tmpgamelist.RomName, tmpgamelist.GameName, gamelist(selectedgame).GameName)
        If karaoke Then
            ' The callers put the entry back afterwards; meanwhile it names the track.
            If title = "" Then title = Path.GetFileNameWithoutExtension(cdgName)
            gamelist(selectedgame).RomName = cdgName
            gamelist(selectedgame).GameName = title
            caption = title
        End If

        ' Music fades out as for a launched game, and a snap video stops.
        fade = 0
        Try
            If IsPlaying() <> 0 Then
                StopVideo()
                UninitializeVideoPlayer()
                InitializeVideoPlayer()
            End If
        Catch
        End Try

        Dim oldImage As Image = PictureBox1.Image
        Dim shown As New Bitmap(300, 216)
        VideoMediaCaption(shown, caption)
        PictureBox1.Dock = DockStyle.Fill
        PictureBox1.Image = shown
        PictureBox1.Visible = True
        PictureBox1.BringToFront()
        LCDText.SongMovie = caption
        VideoMediaPlaying = True
        VidStop = False
        Try
            If karaoke Then
                PlayKaraokeTrack(cdgName, shown, HasPrevious, LastTrack)
            Else
                PlayVideoFiles(gamelist(selectedgame).RomName, NextFollows)
            End If
        Catch ex As Exception
            Log("Playback failed: " & ex.Message)
            ReachedEnd = False
        End Try
        VideoMediaPlaying = False
        LCDText.SongMovie = ""
        PictureBox1.Visible = False
        PictureBox1.Image = oldImage
        shown.Dispose()
        If soundplaying Then fade = 1
    End Sub

    Private Sub VideoMediaEnding(ByVal sender As Object, ByVal e As EventArgs)
        VideoMediaEnded = True
    End Sub

    ''' <summary>
    ''' One pass of a player loop: pumps messages, reads the joystick and DirectInput keyboard,
    ''' keeps the screen saver away, applies VOLUP/VOLDOWN (VolumeChange leaves them to list type
    ''' 400) and returns the key command, which is then consumed.
    ''' </summary>
    Private Function VideoMediaKey() As String
        Application.DoEvents()
        If EnableJoystick Then CheckJoystick()
        If KeyboardDirectInput Then keyboard.ProcessInput()
        KeyPressTimerCount = 0
        Dim key As String = KeyPressStatus
        If key <> "" Then
            KeyPressStatus = ""
            If key = "VOLUP" OrElse key = "VOLDOWN" Then
                Try
                    curvol = vol.GetMasterVolume()
                    Dim volt As Integer = curvol + If(key = "VOLUP", 10, -10)
                    If volt > 249 Then volt = 255
                    If volt < 0 Then volt = 1
                    vol.SetMasterVolume(CShort(volt))
                Catch
                End Try
            Else
                KeyPressStatusActual = ""
            End If
        End If
        System.Threading.Thread.Sleep(15)
        Return key
    End Function

    Private Sub PlayVideoFiles(ByVal source As String, ByVal NextFollows As Boolean)
        Dim startAt As Double = 0
        Dim files As New List(Of String)
        If File.Exists(source) Then
            files.Add(source)
            startAt = gamelist(selectedgame).Zinc
        Else
            If VideoMediaType = "DVD" AndAlso Not Directory.Exists(source) Then
                For Each drive As DriveInfo In DriveInfo.GetDrives()
                    If drive.DriveType = DriveType.CDRom AndAlso drive.IsReady Then source = drive.RootDirectory.FullName : Exit For
                Next
            End If
            If Directory.Exists(source) Then files = DVDTitleFiles(source)
        End If
        If files.Count = 0 Then
            Log("Nothing to play in " & source)
            Exit Sub
        End If

        Dim romnamekey As String = ReplaceInvalidChars(source)
        Try
            GameStatsini.Write(romnamekey & "VIDEO", "timesplayed", CStr(GameStatsini.ReadInteger(romnamekey & "VIDEO", "timesplayed", 0) + 1))
            GameStatsini.Write(romnamekey & "VIDEO", "lastplayed", Now.ToString)
        Catch
        End Try

        Dim position As Double = 0
        Dim skipped As Boolean = False
        For Each part As String In files
            VideoMediaEnded = False
            VidStop = False
            ourVideo = New Video(part)
            AddHandler ourVideo.Ending, AddressOf VideoMediaEnding
            ourVideo.Owner = PictureBox1
            If startAt > 0 Then ourVideo.CurrentPosition = startAt
            startAt = 0
            ourVideo.Play()
            VideoMediaPlaying = True
            Log("Playing: " & part)
            Do
                Dim key As String = VideoMediaKey()
                Select Case key
                    Case "BACK", "STOP"
                        Exit Do
                    Case "1", "ENTER", "PAUSE", "PLAY"
                        If VideoMediaPlaying Then
                            If key <> "PLAY" Then ourVideo.Pause() : VideoMediaPlaying = False
                        Else
                            ourVideo.Play() : VideoMediaPlaying = True
                        End If
                    Case "RIGHT", "SKIP"
                        If NextFollows Then skipped = True : Exit Do
                        VideoMediaSeek(30)
                    Case "FORWARD"
                        VideoMediaSeek(30)
                    Case "LEFT", "REWIND", "REPLAY"
                        VideoMediaSeek(-30)
                End Select
            Loop Until VideoMediaEnded OrElse VidStop OrElse DoClose OrElse Not Created
            Try
                position = ourVideo.CurrentPosition
                ourVideo.Stop()
                ourVideo.Dispose()
            Catch
            End Try
            ourVideo = Nothing
            If Not VideoMediaEnded Then Exit For
        Next
        ReachedEnd = VideoMediaEnded OrElse skipped

        ' A single file keeps its resume point (seconds) for the info page, after its favourite flag.
        If files.Count = 1 AndAlso files(0) = source Then
            Try
                Dim videovalue As String = Gameini.ReadString("VIDEO", romnamekey & "VIDEO", "")
                Dim favourite As String = "False"
                If videovalue Like "*|*" Then favourite = Split(videovalue, "|")(0)
                Gameini.Write("VIDEO", romnamekey & "VIDEO", favourite & "|" & If(ReachedEnd, 0, CInt(position)))
            Catch
            End Try
        End If
    End Sub

    Private Sub VideoMediaSeek(ByVal seconds As Double)
        Try
            Dim newpos As Double = ourVideo.CurrentPosition + seconds
            If ourVideo.Duration > 0 AndAlso newpos > ourVideo.Duration - 1 Then newpos = ourVideo.Duration - 1
            If newpos < 0 Then newpos = 0
            ourVideo.CurrentPosition = newpos
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The parts, in order, of the main title of a DVD folder (or of its VIDEO_TS folder): the title
    ''' set whose VTS_nn_1.VOB, _2... files are largest together (VTS_nn_0.VOB is its menu), or
    ''' else every .vob file there.
    ''' </summary>
    Private Function DVDTitleFiles(ByVal folder As String) As List(Of String)
        Dim parts As New List(Of String)
        If Directory.Exists(folder & "\VIDEO_TS") Then folder = folder & "\VIDEO_TS"
        Dim sizes As New Dictionary(Of String, Long)
        Dim best As String = ""
        For Each vob As String In Directory.GetFiles(folder)
            Dim name As String = UCase(Path.GetFileName(vob))
            If name Like "*.VOB" AndAlso name <> "VIDEO_TS.VOB" AndAlso Not name Like "VTS_##_0.VOB" Then
                parts.Add(vob)
                If name Like "VTS_##_#*.VOB" Then
                    Dim titleset As String = Mid(name, 1, 7)
                    If Not sizes.ContainsKey(titleset) Then sizes(titleset) = 0
                    sizes(titleset) += New FileInfo(vob).Length
                    If best = "" OrElse sizes(titleset) > sizes(best) Then best = titleset
                End If
            End If
        Next
        If best <> "" Then parts.RemoveAll(Function(vob) Mid(UCase(Path.GetFileName(vob)), 1, 7) <> best)
        parts.Sort(Function(a, b) String.Compare(UCase(Path.GetFileName(a)), UCase(Path.GetFileName(b)), StringComparison.Ordinal))
        Return parts
    End Function

    Private Sub PlayKaraokeTrack(ByVal cdgName As String, ByVal shown As Bitmap, ByVal HasPrevious As Boolean, ByVal LastTrack As Boolean)
        Dim cdg As Byte() = New Byte() {}
        Dim audio As String = cdgName
        If LCase(Path.GetExtension(cdgName)) = ".cdg" Then
            If File.Exists(cdgName) Then cdg = File.ReadAllBytes(cdgName)
            audio = Mid(cdgName, 1, Len(cdgName) - 4) & ".mp3"
            If Not File.Exists(audio) Then audio = Mid(cdgName, 1, Len(cdgName) - 4) & ".MP3"
        End If
        Dim stream As Integer = 0
        If File.Exists(audio) Then stream = Bass.BASS_StreamCreateFile(False, audio, 0, 0, Bass.StreamCreateFile.BASS_CREATEFILE_DEFAULT)
        If stream = 0 AndAlso cdg.Length = 0 Then
            Log("Karaoke track not playable: " & cdgName)
            Exit Sub
        End If
        Log("Playing: " & cdgName)

        Dim cdgscreen As New CdgScreen
        Dim clock As New Stopwatch
        If stream <> 0 Then Bass.BASS_ChannelPlay(stream, False)
        clock.Start()
        Do
            Dim key As String = VideoMediaKey()
            Select Case key
                Case "BACK", "STOP"
                    Exit Do
                Case "1", "ENTER", "PAUSE", "PLAY"
                    If VideoMediaPlaying Then
                        If key <> "PLAY" Then
                            If stream <> 0 Then Bass.BASS_ChannelPause(stream)
                            clock.Stop()
                            VideoMediaPlaying = False
                        End If
                    Else
                        If stream <> 0 Then Bass.BASS_ChannelPlay(stream, False)
                        clock.Start()
                        VideoMediaPlaying = True
                    End If
                Case "RIGHT", "SKIP"
                    If Not LastTrack Then KaraNextPrev = 1 : Exit Do
                Case "LEFT", "REPLAY"
                    If HasPrevious Then KaraNextPrev = -1 : Exit Do
            End Select
            ' 300 packets a second.
            If cdgscreen.Play(cdg, clock.ElapsedMilliseconds * 3 \ 10) Then
                cdgscreen.Draw(shown)
                PictureBox1.Invalidate()
            End If
            If (stream <> 0 AndAlso Bass.BASS_ChannelIsActive(stream) = Bass.PlayingMode.Stopped) OrElse (stream = 0 AndAlso cdgscreen.Position + 24 > cdg.Length) Then
                ReachedEnd = True
                Exit Do
            End If
        Loop Until VidStop OrElse DoClose OrElse Not Created
        If stream <> 0 Then
            Bass.BASS_ChannelStop(stream)
            Bass.BASS_StreamFree(stream)
        End If
    End Sub

    Private Sub VideoMediaCaption(ByVal shown As Bitmap, ByVal caption As String)
        Using g As Graphics = Graphics.FromImage(shown), textfont As New Font(FontFamily.GenericSansSerif, 12)
            g.Clear(Color.Black)
            Dim layout As New StringFormat
            layout.Alignment = StringAlignment.Center
            layout.LineAlignment = StringAlignment.Center
            g.DrawString(caption, textfont, Brushes.White, New RectangleF(0, 0, shown.Width, shown.Height), layout)
        End Using
    End Sub

    ''' <summary>
    ''' A CD+G screen: 300x216 pixels in 16 colours, changed by the 24-byte packets of a .cdg file
    ''' (command 9; instruction in byte 1, 16 data bytes from byte 4).
    ''' </summary>
    Private Class CdgScreen
        Public Position As Integer
        Private ReadOnly pixels(300 * 216 - 1) As Byte
        Private ReadOnly colours(15) As Integer

        Public Sub New()
            For i As Integer = 0 To 15
                colours(i) = Color.Black.ToArgb()
            Next
        End Sub

        ''' <summary>Applies the packets before packet number due; True when the screen changed.</summary>
        Public Function Play(ByVal data As Byte(), ByVal due As Long) As Boolean
            Dim changed As Boolean = False
            Do While Position + 24 <= data.Length AndAlso Position \ 24 < due
                If (data(Position) And &H3F) = 9 Then
                    Apply(data(Position + 1) And &H3F, data, Position + 4)
                    changed = True
                End If
                Position += 24
            Loop
            Return changed
        End Function

        Private Sub Apply(ByVal instruction As Integer, ByVal d As Byte(), ByVal o As Integer)
            Dim x, y, i As Integer
            Select Case instruction
                Case 1 ' memory preset
                    For i = 0 To pixels.Length - 1
                        pixels(i) = d(o) And 15
                    Next
                Case 2 ' border preset
                    For y = 0 To 215
                        For x = 0 To 299
                            If x < 6 OrElse x >= 294 OrElse y < 12 OrElse y >= 204 Then pixels(y * 300 + x) = d(o) And 15
                        Next
                    Next
                Case 6, 38 ' a 6x12 tile in two colours, written or XORed
                    Dim top As Integer = (d(o + 2) And 31) * 12
                    Dim left As Integer = (d(o + 3) And 63) * 6
                    For y = 0 To 11
                        For x = 0 To 5
                            If top + y < 216 AndAlso left + x < 300 Then
                                Dim c As Integer = If(((d(o + 4 + y) >> (5 - x)) And 1) = 1, d(o + 1), d(o)) And 15
                                Dim p As Integer = (top + y) * 300 + left + x
                                If instruction = 38 Then pixels(p) = pixels(p) Xor c Else pixels(p) = c
                            End If
                        Next
                    Next
                Case 20, 24 ' scroll by a tile, filling with a colour (20) or wrapping round (24)
                    Dim dx As Integer = Choose(((d(o + 1) >> 4) And 3) + 1, 0, 6, -6, 0)
                    Dim dy As Integer = Choose(((d(o + 2) >> 4) And 3) + 1, 0, 12, -12, 0)
                    If dx = 0 AndAlso dy = 0 Then Exit Sub
                    Dim old As Byte() = CType(pixels.Clone(), Byte())
                    For y = 0 To 215
                        For x = 0 To 299
                            Dim sx As Integer = x - dx
                            Dim sy As Integer = y - dy
                            If sx >= 0 AndAlso sx < 300 AndAlso sy >= 0 AndAlso sy < 216 Then
                                pixels(y * 300 + x) = old(sy * 300 + sx)
                            ElseIf instruction = 24 Then
                                pixels(y * 300 + x) = old(((sy + 216) Mod 216) * 300 + (sx + 300) Mod 300)
                            Else
                                pixels(y * 300 + x) = d(o) And 15
                            End If
                        Next
                    Next
                Case 30, 31 ' colours 0-7 or 8-15: 00rrrrgg 00ggbbbb
                    For i = 0 To 7
                        Dim hi As Integer = d(o + 2 * i) And 63
                        Dim lo As Integer = d(o + 2 * i + 1) And 63
                        colours((instruction - 30) * 8 + i) = Color.FromArgb((hi >> 2) * 17, (((hi And 3) << 2) Or (lo >> 4)) * 17, (lo And 15) * 17).ToArgb()
                    Next
            End Select
        End Sub

        Public Sub Draw(ByVal shown As Bitmap)
            Dim argb(pixels.Length - 1) As Integer
            For i As Integer = 0 To pixels.Length - 1
                argb(i) = colours(pixels(i))
            Next
            Dim bits As BitmapData = shown.LockBits(New Rectangle(0, 0, 300, 216), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            For y As Integer = 0 To 215
                Marshal.Copy(argb, y * 300, IntPtr.Add(bits.Scan0, y * bits.Stride), 300)
            Next
            shown.UnlockBits(bits)
        End Sub
    End Class

End Class
