' Builds the jukebox track list from one of two sources. When NoWMP is false it reads Windows
' Media Player's library or a chosen playlist; otherwise it recursively scans a music folder and
' reads tags through BASS. The routine fills parallel form-level arrays indexed from 1: PlayList
' holds paths, CurrentTracks holds tag fields, and mpl holds the same fields but is rebuilt from
' the player only on startup. WMPPlaylists is filled with the names of user playlists. In the
' folder branch, two cache files under DATA let a later call skip tag reading while the folder
' listing is unchanged. The finished list may be shuffled, is written to DATA\Playlist.txt, and
' switches the jukebox on or off.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports RalveRix.BassLib2
Imports Microsoft
Imports System.Math
Imports RalveRix.ChocolateyNetClient

Partial Public Class mainform
    Inherits System.Windows.Forms.Form


#Region "Media Playlist routines"

    ''' <summary>
    ''' startup recreates the player object and refreshes mpl. JustPLs returns once the playlist
    ''' names are refreshed, leaving the track arrays untouched; in the no-player branch it returns
    ''' before scanning. Any error not caught locally reaches the outer Catch, which turns the
    ''' jukebox off.
    ''' </summary>
    Public Sub LoadWMPPlayList(Optional ByVal startup As Boolean = False, Optional ByVal JustPLs As Boolean = False, Optional ByVal restore As Boolean = False)
        JukeStatus = 0
        KaraokeLoaded = False
        If restore Then
            ReDim Preserve CurrentTracks(UBound(mpl))
            For ReusedInt = 0 To UBound(mpl)
            Next
        End If
        ' playcount is the next free slot in the track arrays, and plcount is the next free slot
        ' in WMPPlaylists. Both start at 1, so index 0 of every array is never filled and
        ' PlayList(1) is the first track.
        Dim playcount As Integer
        playcount = 1
        Dim i As Integer
        i = 1
        Dim plcount As Integer
        plcount = 1

        ' mpl is resized only on startup, so on later calls in the player branch it keeps its
        ' earlier contents while CurrentTracks is rebuilt.
        If startup Then ReDim mpl(playcount)
        ReDim WMPPlaylists(playcount)
        If Not NoWMP Then

            If startup Then

                ' Each step sits in its own Try so a failure in one still lets the next run. On
                ' the very first call the object is Nothing and close throws, but a new instance
                ' is still created.
                Try
                    wm.close()
                Catch ex As Exception

                End Try
                Try

                    wm = Nothing

                Catch ex As Exception

                End Try
                Try

                    wm = New WMPLib.WindowsMediaPlayerClass

                Catch

                End Try

            End If

        End If

        Try
            If Not NoWMP Then

                Dim Playlist1 As WMPLib.IWMPPlaylistArray
                Try

                    Playlist1 = wm.playlistCollection.getAll

                    ' Sized to the full playlist count plus one, because names are stored from
                    ' index 1 and some entries may be skipped.
                    ReDim Preserve WMPPlaylists(Playlist1.count + 1)

                    For i = 0 To Playlist1.count - 1

                        Try

                            ' Keeps only playlists with a non-blank name, no " -- " in the name
                            ' and a playlisttype other than auto. An error reading one entry skips
                            ' just that entry.
                            If Trim(Playlist1.Item(i).name) <> "" AndAlso (InStr(Playlist1.Item(i).name, " -- ") <= 0 And LCase(Playlist1.Item(i).getItemInfo("playlisttype")) <> "auto") Then
                                WMPPlaylists(plcount) = Playlist1.Item(i).name
                                plcount = plcount + 1
                            End If
                        Catch

                        End Try


                    Next
                Catch

                End Try
                Playlist1 = Nothing

                ' At this point WMPPlaylists has been refreshed and the track arrays are still as
                ' they were.
                If JustPLs Then Exit Sub


                Dim wmpList As WMPLib.IWMPPlaylist

                ' The configured JukeboxPlayList is used only when it is set, is not the all-music
                ' label (compared case-insensitively), this is not a startup call, and a playlist
                ' with that name exists. In every other case the whole media collection is loaded.
                If iniReadString("GENERAL", "JukeboxPlayList", "") <> "" AndAlso LCase(iniReadString("GENERAL", "JukeboxPlayList", "")) <> LCase(LangText.allmusic) AndAlso Not startup AndAlso wm.playlistCollection.getByName(iniReadString("GENERAL", "JukeboxPlayList", "")).count > 0 Then
                    wmpList = wm.playlistCollection.getByName(iniReadString("GENERAL", "JukeboxPlayList", "")).Item(0)
                Else

                    wmpList = wm.mediaCollection.getAll

                End If

                ReDim CurrentTracks(playcount)


                ' Sized to the item count plus one so that every item fits from index 1; items
                ' that are filtered out leave the tail unused until the trim below.
                ReDim PlayList(wmpList.count + 1)
                ReDim CurrentTracks(wmpList.count + 1)
                If startup Then ReDim mpl(wmpList.count + 1)




                For i = 0 To wmpList.count - 1


                    If wmpList.Item(i).sourceURL <> "" Then
                        ' The last four characters of the trimmed URL decide the type, which is
                        ' why flac has no dot. For example, "C:\a\song.mp3" gives ".mp3" and
                        ' "x.flac" gives "flac"; anything else, such as ".aac", is skipped.
                        Select Case LCase(Strings.Right(Trim(wmpList.Item(i).sourceURL), 4))
                            Case ".wma", ".mp1", ".mp2", ".mp3", ".wav", ".ogg", ".m4a", "flac"

                                ' Items whose URL starts with http: or ftp: are skipped, so only
                                ' the remaining sources enter the list.
                                If Not LCase(wmpList.Item(i).sourceURL) Like "http:*" And Not LCase(wmpList.Item(i).sourceURL) Like "ftp:*" Then

                                    PlayList(playcount) = Trim(wmpList.Item(i).sourceURL)


                                    If startup Then
                                        ' mpl gets the same seven fields as CurrentTracks, but
                                        ' only on startup, matching the resize at the top.
                                        mpl(playcount).track = wmpList.Item(i).getItemInfo("wm/tracknumber")
                                        mpl(playcount).Title = wmpList.Item(i).getItemInfo("title")
                                        mpl(playcount).Artist = wmpList.Item(i).getItemInfo("artist")
                                        mpl(playcount).Album = wmpList.Item(i).getItemInfo("album")
                                        mpl(playcount).Genre = wmpList.Item(i).getItemInfo("genre")
                                        mpl(playcount).Duration = wmpList.Item(i).durationString
                                        mpl(playcount).SourceURL = wmpList.Item(i).sourceURL
                                    End If

                                    CurrentTracks(playcount).track = wmpList.Item(i).getItemInfo("wm/tracknumber")
                                    CurrentTracks(playcount).Title = wmpList.Item(i).getItemInfo("title")
                                    CurrentTracks(playcount).Artist = wmpList.Item(i).getItemInfo("artist")
                                    CurrentTracks(playcount).Album = wmpList.Item(i).getItemInfo("album")
                                    CurrentTracks(playcount).Genre = wmpList.Item(i).getItemInfo("genre")
                                    CurrentTracks(playcount).Duration = wmpList.Item(i).durationString
                                    CurrentTracks(playcount).SourceURL = wmpList.Item(i).sourceURL
                                    playcount = playcount + 1
                                End If
                        End Select
                    End If
                Next


                ' Trims to upper bound playcount, which is one past the last filled slot. The
                ' player branch therefore always ends with one empty entry, which the Playlist.txt
                ' writer skips.
                ReDim Preserve PlayList(playcount)
                ReDim Preserve CurrentTracks(playcount)
                If startup Then ReDim Preserve mpl(playcount)

            Else ' no wmp

                If JustPLs Then Exit Sub

                Dim sList As String
                Dim sList2 As String
                Dim FileReader As System.IO.StreamReader
                Dim FileWriter As System.IO.StreamWriter

                Dim files2() As String
                sList = ""
                sList2 = ""
                Dim lineNo As Integer = -1
                ' JukeboxFiles.dat holds the file listing written after the last full scan. The
                ' current listing is rebuilt in sList only when that file exists, so without it
                ' sList stays empty and the cache test below fails.
                If System.IO.File.Exists(Application.StartupPath & "\DATA\JukeboxFiles.dat") Then


                    FileReader = System.IO.File.OpenText(Application.StartupPath & "\DATA\JukeboxFiles.dat")
                    sList2 = FileReader.ReadToEnd
                    FileReader.Close()


                    ' The folder path is normalised by first collapsing doubled backslashes and
                    ' then turning forward slashes into backslashes. For example, "D:/Music"
                    ' becomes "D:\Music".
                    For Each f As FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(MusicPlayListFile2, "\\", "\"), "/", "\"), "", "*.mp1;*.mp2;*.mp3;*.ogg;*.wma;*.wav;*.m4a;*.flac", True)
                        If Not (TypeOf f Is DirectoryInfo) Then
                            sList = sList & vbNewLine & f.FullName
                        End If

                    Next
                End If

                Dim fileSize As Long
                fileSize = 0
                If System.IO.File.Exists(Application.StartupPath & "\DATA\JukeboxData.dat") Then


                    Dim File1 As FileInfo = New FileInfo(Application.StartupPath & "\DATA\JukeboxData.dat")
                    fileSize = File1.Length
                End If
                ' The tag cache is reused only when JukeboxData.dat is over 10 bytes, the saved
                ' listing is non-empty, and the saved listing matches the fresh one exactly. Any
                ' added, removed or reordered file forces the full rescan in the Else branch.
                If fileSize > 10 And sList2 <> "" And sList2 = sList And System.IO.File.Exists(Application.StartupPath & "\DATA\JukeboxData.dat") Then

                    FileReader = System.IO.File.OpenText(Application.StartupPath & "\DATA\JukeboxData.dat")
                    sList2 = FileReader.ReadToEnd
                    FileReader.Close()


                    ReDim Preserve mpl(1)
                    ReDim Preserve CurrentTracks(1)
                    ReDim Preserve PlayList(1)


                    ' Cache text without any line break loads nothing, so the arrays keep upper
                    ' bound 1 until the trim further down.
                    If InStr(sList2, vbNewLine) > 0 Then
                        files2 = Split(sList2, vbNewLine)

                        ' Each cache line holds eight fields: path, track, title, artist, album,
                        ' genre, duration and source, joined by -||-. The data starts with an
                        ' empty line, which has no separator and is skipped, as is any line
                        ' with fewer than eight fields.
                        For lineNo = 0 To UBound(files2)
                            Dim Title() As String = Split(files2(lineNo), "-||-")
                            If UBound(Title) >= 7 Then


                                PlayList(playcount) = Title(0)
                                mpl(playcount).track = Title(1)
                                mpl(playcount).Title = Title(2)
                                mpl(playcount).Artist = Title(3)
                                mpl(playcount).Album = Title(4)
                                mpl(playcount).Genre = Title(5)
                                mpl(playcount).Duration = Title(6)
                                mpl(playcount).SourceURL = Title(7)
                                CurrentTracks(playcount).track = Title(1)
                                CurrentTracks(playcount).Title = Title(2)
                                CurrentTracks(playcount).Artist = Title(3)
                                CurrentTracks(playcount).Album = Title(4)
                                CurrentTracks(playcount).Genre = Title(5)
                                CurrentTracks(playcount).Duration = Title(6)
                                CurrentTracks(playcount).SourceURL = Title(7)
                                playcount = playcount + 1
                                ' The arrays grow in steps of 2600 slots instead of one at a time.
                                ' Starting from upper bound 1, the first track makes playcount 2,
                                ' which exceeds 1, so the arrays are enlarged to 2602.
                                If playcount > UBound(CurrentTracks) Then
                                    ReDim Preserve mpl(playcount + 2600)
                                    ReDim Preserve CurrentTracks(playcount + 2600)
                                    ReDim Preserve PlayList(playcount + 2600)
                                End If

                            End If

                        Next
                        ' Trims to the last filled index, playcount - 1.
                        ReDim Preserve mpl(playcount - 1)
                        ReDim Preserve CurrentTracks(playcount - 1)
                        ReDim Preserve PlayList(playcount - 1)
                    End If

                Else
                    sList2 = ""
                    sList = ""
                    ReDim Preserve mpl(1)
                    ReDim Preserve CurrentTracks(1)
                    ReDim Preserve PlayList(1)
                    ' Full rescan: every matching file has its tags read, and the results are
                    ' saved to both cache files at the end of the loop.
                    For Each f As FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(MusicPlayListFile2, "\\", "\"), "/", "\"), "", "*.mp1;*.mp2;*.mp3;*.ogg;*.wma;*.wav;*.m4a;*.flac", True)
                        If Not (TypeOf f Is DirectoryInfo) Then

                            Dim FailedLoad As Boolean = False

                            ' The path is added to the listing before the tag read, so a file
                            ' whose read fails still counts toward the listing compared on the
                            ' next call.
                            sList = sList & vbNewLine & f.FullName
                            Try


                                ' The extension is taken after lowercasing, trimming and removing
                                ' all spaces, and it selects the BASS creation call. For example,
                                ' "Track.FLAC" becomes "track.flac", whose last four characters
                                ' "flac" pick the FLAC call. An extension not matched here falls
                                ' through to the general stream call.
                                If Strings.Right(Replace(Trim(LCase(f.FullName)), " ", ""), 3) = "wma" Then
                                    mp3stream = Bass.BASS_WMA_StreamCreateFile(0, f.FullName, 0, 0, Bass.WMACreateFile.BASS_CREATEFILE_DEFAULT)
                                ElseIf Strings.Right(Replace(Trim(LCase(f.FullName)), " ", ""), 3) = "m4a" Then
                                    mp3stream = Bass.BASS_MP4_StreamCreateFile(f.FullName, 0)
                                ElseIf Strings.Right(Replace(Trim(LCase(f.FullName)), " ", ""), 4) = "flac" Then
                                    mp3stream = Bass.BASS_FLAC_StreamCreateFile(False, f.FullName, 0, 0, 0)
                                Else
                                    mp3stream = Bass.BASS_StreamCreateFile(0, f.FullName, 0, 0, Bass.StreamCreateFile.BASS_CREATEFILE_DEFAULT)
                                End If

                                PlayList(playcount) = f.FullName
                                ' Each format string returns the tag field only when it is
                                ' present, so a missing tag comes back empty and can fall back to
                                ' the file name below.
                                mpl(playcount).track = Bass.TAGS_Read(mp3stream, "%IFV1(%TRCK,%TRCK)")
                                mpl(playcount).Title = Bass.TAGS_Read(mp3stream, "%IFV1(%TITL,%TITL)")
                                mpl(playcount).Artist = Bass.TAGS_Read(mp3stream, "%IFV1(%ARTI,%ARTI)")
                                mpl(playcount).Album = Bass.TAGS_Read(mp3stream, "%IFV1(%ALBM,%ALBM)")
                                mpl(playcount).Genre = Bass.TAGS_Read(mp3stream, "%IFV1(%GNRE,%GNRE)")
                                ' Duration is not measured from the stream; every scanned track is
                                ' given the fixed text 2:00, and that text is what gets cached.
                                mpl(playcount).Duration = "2:00"
                                mpl(playcount).SourceURL = f.FullName

                                Try
                                    ' Any of the five fields containing the characters ÿþ or the
                                    ' text "bogus tag" is blanked. The Like and InStr checks test
                                    ' overlapping patterns.
                                    If mpl(playcount).track Like "*ÿþ*" Then
                                        mpl(playcount).track = ""
                                    End If
                                    If mpl(playcount).Title Like "*ÿþ*" Then
                                        mpl(playcount).Title = ""
                                    End If
                                    If mpl(playcount).Artist Like "*ÿþ*" Then
                                        mpl(playcount).Artist = ""
                                    End If
                                    If mpl(playcount).Album Like "*ÿþ*" Then
                                        mpl(playcount).Album = ""
                                    End If
                                    If mpl(playcount).Genre Like "*ÿþ*" Then
                                        mpl(playcount).Genre = ""
                                    End If

                                    If mpl(playcount).track Like "*bogus tag*" Then
                                        mpl(playcount).track = ""
                                    End If
                                    If mpl(playcount).Title Like "*bogus tag*" Then
                                        mpl(playcount).Title = ""
                                    End If
                                    If mpl(playcount).Artist Like "*bogus tag*" Then
                                        mpl(playcount).Artist = ""
                                    End If
                                    If mpl(playcount).Album Like "*bogus tag*" Then
                                        mpl(playcount).Album = ""
                                    End If
                                    If mpl(playcount).Genre Like "*bogus tag*" Then
                                        mpl(playcount).Genre = ""
                                    End If

                                    If InStr(mpl(playcount).track, "ÿþ") > 0 Then
                                        mpl(playcount).track = ""
                                    End If
                                    If InStr(mpl(playcount).Title, "ÿþ") > 0 Then
                                        mpl(playcount).Title = ""
                                    End If
                                    If InStr(mpl(playcount).Artist, "ÿþ") > 0 Then
                                        mpl(playcount).Artist = ""
                                    End If
                                    If InStr(mpl(playcount).Album, "ÿþ") > 0 Then
                                        mpl(playcount).Album = ""
                                    End If
                                    If InStr(mpl(playcount).Genre, "ÿþ") > 0 Then
                                        mpl(playcount).Genre = ""
                                    End If
                                    If InStr(mpl(playcount).track, "bogus tag ") > 0 Then
                                        mpl(playcount).track = ""
                                    End If
                                    If InStr(mpl(playcount).Title, "bogus tag ") > 0 Then
                                        mpl(playcount).Title = ""
                                    End If
                                    If InStr(mpl(playcount).Artist, "bogus tag ") > 0 Then
                                        mpl(playcount).Artist = ""
                                    End If
                                    If InStr(mpl(playcount).Album, "bogus tag ") > 0 Then
                                        mpl(playcount).Album = ""
                                    End If
                                    If InStr(mpl(playcount).Genre, "bogus tag ") > 0 Then
                                        mpl(playcount).Genre = ""
                                    End If
                                Catch
                                End Try
                                ' An empty title falls back to the file name up to its last dot.
                                ' For example, "My Song.mp3" becomes "My Song".
                                If mpl(playcount).Title = "" Then
                                    mpl(playcount).Title = Mid(f.Name, 1, InStrRev(f.Name, ".") - 1)
                                End If

                                CurrentTracks(playcount).track = mpl(playcount).track
                                CurrentTracks(playcount).Title = mpl(playcount).Title
                                CurrentTracks(playcount).Artist = mpl(playcount).Artist
                                CurrentTracks(playcount).Album = mpl(playcount).Album
                                CurrentTracks(playcount).Genre = mpl(playcount).Genre
                                CurrentTracks(playcount).Duration = "2:00"
                                CurrentTracks(playcount).SourceURL = f.FullName


                                ' Writes one cache line in the eight-field layout that the cache
                                ' reader above splits on -||-, with a line break before each
                                ' record.
                                sList2 = sList2 & vbNewLine
                                sList2 = sList2 & PlayList(playcount)
                                sList2 = sList2 & "-||-" & mpl(playcount).track
                                sList2 = sList2 & "-||-" & mpl(playcount).Title
                                sList2 = sList2 & "-||-" & mpl(playcount).Artist
                                sList2 = sList2 & "-||-" & mpl(playcount).Album
                                sList2 = sList2 & "-||-" & mpl(playcount).Genre
                                sList2 = sList2 & "-||-" & mpl(playcount).Duration
                                sList2 = sList2 & "-||-" & mpl(playcount).SourceURL

                                ' The stream is freed once its tags are read, so only one stream
                                ' is open at a time during the scan.
                                Bass.BASS_StreamFree(mp3stream)
                                playcount = playcount + 1
                                If playcount > UBound(CurrentTracks) Then
                                    ReDim Preserve mpl(playcount + 2600)
                                    ReDim Preserve CurrentTracks(playcount + 2600)
                                    ReDim Preserve PlayList(playcount + 2600)
                                End If

                            Catch
                                ' On failure the slot is blanked and playcount is not advanced, so
                                ' the next file overwrites the same slot. Errors during this
                                ' clean-up are ignored as well.
                                Try
                                    mpl(playcount).track = ""
                                    mpl(playcount).Title = ""
                                    mpl(playcount).Artist = ""
                                    mpl(playcount).Album = ""
                                    mpl(playcount).Genre = ""
                                    mpl(playcount).Duration = ""
                                    mpl(playcount).SourceURL = ""
                                    CurrentTracks(playcount).track = ""
                                    CurrentTracks(playcount).Title = ""
                                    CurrentTracks(playcount).Artist = ""
                                    CurrentTracks(playcount).Album = ""
                                    CurrentTracks(playcount).Genre = ""
                                    CurrentTracks(playcount).Duration = ""
                                    CurrentTracks(playcount).SourceURL = ""
                                    PlayList(playcount) = ""
                                    Bass.BASS_StreamFree(mp3stream)
                                Catch ex As Exception

                                End Try

                            End Try
                        End If
                    Next
                    ' Both cache files are rewritten after every full scan. JukeboxFiles.dat
                    ' receives sList, the listing the next call compares at the cache test above.
                    FileWriter = System.IO.File.CreateText(Application.StartupPath & "\DATA\JukeboxData.dat")
                    FileWriter.Write(sList2)
                    FileWriter.Flush()
                    FileWriter.Close()
                    FileWriter = System.IO.File.CreateText(Application.StartupPath & "\DATA\JukeboxFiles.dat")
                    FileWriter.Write(sList)
                    FileWriter.Flush()
                    FileWriter.Close()
                End If

                ' Trims both branches to the last filled index. When nothing was found, playcount
                ' is still 1 and the arrays shrink to upper bound 0.
                ReDim Preserve mpl(playcount - 1)
                ReDim Preserve CurrentTracks(playcount - 1)
                ReDim Preserve PlayList(playcount - 1)
            End If


            Try

            Catch ex As Exception
            End Try

            Try

            Catch ex As Exception
            End Try
            Try

            Catch ex As Exception
            End Try

            Dim tempplaylist(0) As MediaPlayList
            Dim Currenttracktemp(0) As MediaPlayList
            Dim tempplaylist2 As String
            Dim RandomNumber As Integer
            Dim i2 As Integer
            If ShufflePlayLists Then

                ' Randomize seeds from the system timer before the first draw, and reseeds again
                ' only when a draw exceeds 85, roughly one call in seven.
                Randomize()
                If Rnd() * 100 > 85 Then
                    Randomize()

                End If

                ' Each position from 1 to the end is swapped with a randomly drawn position,
                ' keeping PlayList and CurrentTracks aligned. mpl is not reordered.
                For i2 = 1 To UBound(PlayList)

                    ' The draw covers 1 to UBound(PlayList). For example, with an upper bound of
                    ' 5, Rnd() * 4 lies in [0, 4), CInt rounds that to 0 through 4, and adding 1
                    ' gives 1 through 5.
                    RandomNumber = 1 + CInt(Rnd() * (UBound(PlayList) - 1))

                    If RandomNumber > 0 AndAlso RandomNumber <= UBound(PlayList) Then
                        ' A swap happens only when both entries hold a path, so the empty trailing
                        ' slot in the player branch stays where it is.
                        If PlayList(RandomNumber) <> "" AndAlso PlayList(i2) <> "" Then

                            ' Currenttracktemp(0) and tempplaylist2 hold one side of the swap
                            ' while the other side is copied over.
                            tempplaylist2 = PlayList(i2)
                            Currenttracktemp(0) = CurrentTracks(i2)
                            CurrentTracks(i2) = CurrentTracks(RandomNumber)
                            CurrentTracks(RandomNumber) = Currenttracktemp(0)
                            PlayList(i2) = PlayList(RandomNumber)
                            PlayList(RandomNumber) = tempplaylist2

                        End If

                    End If
                Next
            End If

            Dim FileWriter1 As System.IO.StreamWriter
            Dim s4 As String
            ' Playlist.txt is recreated on every call with one non-empty path per line, each
            ' followed by a space. Slot 0 is left out.
            FileWriter1 = System.IO.File.CreateText(Application.StartupPath & "\DATA\Playlist.txt")
            For i = 1 To UBound(PlayList)
                s4 = "" & PlayList(i) & ""
                If s4 <> "" Then FileWriter1.WriteLine(s4 & " ")
            Next
            FileWriter1.Flush()
            FileWriter1.Close()
            ' An empty first slot means no track was found, so the playlist source is cleared.
            ' Otherwise it is set to WM and the jukebox is enabled. When the arrays were trimmed
            ' to upper bound 0, reading index 1 raises an error that the outer Catch handles by
            ' turning the jukebox off.
            If PlayList(1) = "" Then
                MusicPlayListFile = ""
            Else
                MusicPlayListFile = "WM"
                EnableJukeBox = True
                ' On startup the timer is left as it is; later calls start it as soon as a list
                ' exists.
                If Not startup Then TimerPlayList.Enabled = True

            End If
            ' Resets currentsong to 0, since the track list has just been replaced.
            currentsong = 0




        Catch
            ' Any error that reaches this Catch logs this message, from either branch including
            ' the folder scan and file writes, and then disables the jukebox.
            Log("Error accessing Windows Media Player, check you are running Version 9 orelse above")
            Log("Turning off Jukebox")
            EnableJukeBox = False
        End Try

    End Sub

#End Region


End Class
