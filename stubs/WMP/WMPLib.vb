' Stand-in for the Windows Media Player library (WMPLib interop): a media library over the audio files and playlists of the user's music folder.
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Namespace WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
        wmppsScanForward = 4
        wmppsScanReverse = 5
        wmppsBuffering = 6
        wmppsWaiting = 7
        wmppsMediaEnded = 8
        wmppsTransitioning = 9
        wmppsReady = 10
    End Enum

    Public Interface IWMPMedia
        ReadOnly Property sourceURL As String
        ReadOnly Property durationString As String
        Function getItemInfo(bstrItemName As String) As String
    End Interface

    Public Interface IWMPPlaylist
        ReadOnly Property count As Integer
        ReadOnly Property name As String
        Function getItemInfo(bstrName As String) As String
        ReadOnly Property Item(lIndex As Integer) As IWMPMedia
    End Interface

    Public Interface IWMPPlaylistArray
        ReadOnly Property count As Integer
        Function Item(lIndex As Integer) As IWMPPlaylist
    End Interface

    Public Interface IWMPPlaylistCollection
        Function getAll() As IWMPPlaylistArray
        Function getByName(bstrName As String) As IWMPPlaylistArray
    End Interface

    Public Interface IWMPMediaCollection
        Function getAll() As IWMPPlaylist
        Function add(bstrURL As String) As IWMPMedia
    End Interface

    Public Interface IWMPControls
        Property currentPosition As Double
        Sub play()
        Sub pause()
        Sub [stop]()
        Sub fastForward()
        Sub fastReverse()
    End Interface

    Public Interface IWMPSettings
        Property enableErrorDialogs As Boolean
    End Interface

    Public Class WindowsMediaPlayer
        ' The folder the library reads (audio files and .wpl/.m3u playlists, searched below it); tests may point it elsewhere.
        Public Shared Property MusicFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic, Environment.SpecialFolderOption.DoNotVerify)
        Friend Shared ReadOnly Added As New List(Of String)
        Private Shared ReadOnly AudioExt As String() = {".mp3", ".wav", ".wma", ".m4a", ".flac", ".ogg"}

        Public ReadOnly Property playlistCollection As IWMPPlaylistCollection
            Get
                Return New PlaylistCollection()
            End Get
        End Property

        Public ReadOnly Property mediaCollection As IWMPMediaCollection
            Get
                Return New MediaCollection()
            End Get
        End Property

        Public Sub close()
        End Sub

        Friend Shared Function FilesOf(ParamArray ext As String()) As List(Of String)
            If String.IsNullOrEmpty(MusicFolder) OrElse Not Directory.Exists(MusicFolder) Then Return New List(Of String)
            Return Directory.GetFiles(MusicFolder, "*", SearchOption.AllDirectories).Where(Function(f) ext.Contains(Path.GetExtension(f).ToLowerInvariant())).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        Friend Shared Function AudioFiles() As List(Of String)
            Dim all = FilesOf(AudioExt)
            For Each a In Added
                If Not all.Contains(a) Then all.Add(a)
            Next
            Return all
        End Function
    End Class

    Public Class WindowsMediaPlayerClass
        Inherits WindowsMediaPlayer
    End Class

    Friend Class PlaylistCollection
        Implements IWMPPlaylistCollection
        Public Function getAll() As IWMPPlaylistArray Implements IWMPPlaylistCollection.getAll
            Return New PlaylistArray(WindowsMediaPlayer.FilesOf(".wpl", ".m3u").Select(Function(f) New Playlist(f)).ToList())
        End Function
        Public Function getByName(bstrName As String) As IWMPPlaylistArray Implements IWMPPlaylistCollection.getByName
            Return New PlaylistArray(WindowsMediaPlayer.FilesOf(".wpl", ".m3u").Select(Function(f) New Playlist(f)).Where(Function(p) String.Equals(p.name, bstrName, StringComparison.OrdinalIgnoreCase)).ToList())
        End Function
    End Class

    Friend Class MediaCollection
        Implements IWMPMediaCollection
        Public Function getAll() As IWMPPlaylist Implements IWMPMediaCollection.getAll
            Return New Playlist("All Music", "", WindowsMediaPlayer.AudioFiles())
        End Function
        Public Function add(bstrURL As String) As IWMPMedia Implements IWMPMediaCollection.add
            Dim f = Path.GetFullPath(bstrURL)
            If Not File.Exists(f) Then Throw New FileNotFoundException(bstrURL)
            If Not WindowsMediaPlayer.Added.Contains(f) Then WindowsMediaPlayer.Added.Add(f)
            Return New Media(f)
        End Function
    End Class

    Friend Class PlaylistArray
        Implements IWMPPlaylistArray
        Private ReadOnly lists As List(Of Playlist)
        Public Sub New(lists As List(Of Playlist))
            Me.lists = lists
        End Sub
        Public ReadOnly Property count As Integer Implements IWMPPlaylistArray.count
            Get
                Return lists.Count
            End Get
        End Property
        Public Function Item(lIndex As Integer) As IWMPPlaylist Implements IWMPPlaylistArray.Item
            Return lists(lIndex)
        End Function
    End Class

    Friend Class Playlist
        Implements IWMPPlaylist
        Private ReadOnly title As String, type As String
        Private ReadOnly items As List(Of Media)

        Public Sub New(name As String, type As String, files As IEnumerable(Of String))
            title = name : Me.type = type
            items = files.Select(Function(f) New Media(f)).ToList()
        End Sub

        ' A .wpl or .m3u file: entries are paths relative to the playlist's folder (or absolute, or URLs).
        Public Sub New(file As String)
            Me.New(Path.GetFileNameWithoutExtension(file), "Static", Entries(file))
            If type = "Static" AndAlso IO.File.ReadAllText(file).IndexOf("<smartPlaylist", StringComparison.OrdinalIgnoreCase) >= 0 Then type = "Auto"
        End Sub

        Private Shared Function Entries(file As String) As IEnumerable(Of String)
            Dim text = IO.File.ReadAllText(file)
            Dim refs As IEnumerable(Of String)
            If Path.GetExtension(file).ToLowerInvariant() = ".wpl" Then
                refs = Regex.Matches(text, "<media\b[^>]*\bsrc\s*=\s*""([^""]*)""", RegexOptions.IgnoreCase).Cast(Of Match)().Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value))
            Else
                refs = text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            End If
            Dim dir = Path.GetDirectoryName(file)
            Return refs.Select(Function(r) If(r Like "*://*", r, Path.GetFullPath(Path.Combine(dir, r.Replace("\"c, Path.DirectorySeparatorChar))))).ToList()
        End Function

        Public ReadOnly Property count As Integer Implements IWMPPlaylist.count
            Get
                Return items.Count
            End Get
        End Property
        Public ReadOnly Property name As String Implements IWMPPlaylist.name
            Get
                Return title
            End Get
        End Property
        Public Function getItemInfo(bstrName As String) As String Implements IWMPPlaylist.getItemInfo
            If bstrName.ToLowerInvariant() = "playlisttype" Then Return type
            If bstrName.ToLowerInvariant() = "name" OrElse bstrName.ToLowerInvariant() = "title" Then Return title
            Return ""
        End Function
        Public ReadOnly Property Item(lIndex As Integer) As IWMPMedia Implements IWMPPlaylist.Item
            Get
                Return items(lIndex)
            End Get
        End Property
    End Class

    Friend Class Media
        Implements IWMPMedia
        Private ReadOnly url As String
        Private tags As Dictionary(Of String, String)
        Private length As Double = -1

        Public Sub New(url As String)
            Me.url = url
        End Sub

        Public ReadOnly Property sourceURL As String Implements IWMPMedia.sourceURL
            Get
                Return url
            End Get
        End Property

        Public ReadOnly Property durationString As String Implements IWMPMedia.durationString
            Get
                If length < 0 Then length = MediaFile.Seconds(url)
                Dim s = length
                If s <= 0 Then Return ""
                Dim t = CInt(Math.Round(s))
                Return (t \ 60) & ":" & (t Mod 60).ToString("00")
            End Get
        End Property

        Public Function getItemInfo(bstrItemName As String) As String Implements IWMPMedia.getItemInfo
            If tags Is Nothing Then tags = MediaFile.Tags(url)
            Dim v As String = Nothing
            Select Case bstrItemName.ToLowerInvariant()
                Case "title", "name" : If Not tags.TryGetValue("title", v) OrElse v = "" Then v = Path.GetFileNameWithoutExtension(url)
                Case "artist", "author", "wm/albumartist" : tags.TryGetValue("artist", v)
                Case "album", "wm/albumtitle" : tags.TryGetValue("album", v)
                Case "wm/tracknumber", "tracknumber" : tags.TryGetValue("track", v)
                Case "genre", "wm/genre" : tags.TryGetValue("genre", v)
                Case "wm/year", "year", "releasedate" : tags.TryGetValue("year", v)
                Case "sourceurl" : v = url
                Case "duration" : v = MediaFile.Seconds(url).ToString(Globalization.CultureInfo.InvariantCulture)
            End Select
            Return If(v, "")
        End Function
    End Class

    ' Reads what the library tells of a file: ID3v2/ID3v1 tags of MP3 files, and the length of WAV and MP3 files.
    Friend Module MediaFile
        Private ReadOnly Genres As String() = ("Blues,Classic Rock,Country,Dance,Disco,Funk,Grunge,Hip-Hop,Jazz,Metal,New Age,Oldies,Other,Pop,R&B,Rap,Reggae,Rock,Techno,Industrial," &
            "Alternative,Ska,Death Metal,Pranks,Soundtrack,Euro-Techno,Ambient,Trip-Hop,Vocal,Jazz+Funk,Fusion,Trance,Classical,Instrumental,Acid,House,Game,Sound Clip,Gospel,Noise," &
            "AlternRock,Bass,Soul,Punk,Space,Meditative,Instrumental Pop,Instrumental Rock,Ethnic,Gothic,Darkwave,Techno-Industrial,Electronic,Pop-Folk,Eurodance,Dream,Southern Rock,Comedy,Cult,Gangsta," &
            "Top 40,Christian Rap,Pop/Funk,Jungle,Native American,Cabaret,New Wave,Psychadelic,Rave,Showtunes,Trailer,Lo-Fi,Tribal,Acid Punk,Acid Jazz,Polka,Retro,Musical,Rock & Roll,Hard Rock").Split(","c)

        Private Function Head(file As String, start As Long, max As Integer) As Byte()
            Using f = IO.File.OpenRead(file)
                f.Position = Math.Min(start, f.Length)
                Dim b(CInt(Math.Min(max, f.Length - f.Position)) - 1) As Byte
                Dim n = 0
                While n < b.Length
                    Dim r = f.Read(b, n, b.Length - n)
                    If r <= 0 Then Exit While
                    n += r
                End While
                Return b
            End Using
        End Function

        ' Big-endian number of n bytes at p; bits = 7 for ID3's sync-safe numbers.
        Private Function BE(b As Byte(), p As Integer, n As Integer, Optional bits As Integer = 8) As Integer
            Dim v = 0
            For i = p To p + n - 1
                v = (v << bits) Or (CInt(b(i)) And ((1 << bits) - 1))
            Next
            Return v
        End Function

        Private Function Id3Size(b As Byte()) As Integer
            If b.Length < 10 OrElse Encoding.ASCII.GetString(b, 0, 3) <> "ID3" Then Return 0
            Return 10 + BE(b, 6, 4, 7)
        End Function

        Private Function Genre(g As String) As String
            Dim m = Regex.Match(g, "^\((\d+)\)(.*)$")
            If m.Success AndAlso m.Groups(2).Value <> "" Then Return m.Groups(2).Value
            Dim n As Integer
            If Integer.TryParse(If(m.Success, m.Groups(1).Value, g), n) Then Return If(n < Genres.Length, Genres(n), "")
            Return g
        End Function

        Private Function Text(b As Byte(), start As Integer, len As Integer) As String
            If len <= 0 Then Return ""
            Dim enc As Encoding
            Select Case b(start)
                Case 1 : enc = If(len > 1 AndAlso b(start + 1) = &HFE, Encoding.BigEndianUnicode, Encoding.Unicode)
                Case 2 : enc = Encoding.BigEndianUnicode
                Case 3 : enc = Encoding.UTF8
                Case Else : enc = Encoding.GetEncoding(28591)
            End Select
            Dim s = enc.GetString(b, start + 1, len - 1)
            Return s.Replace(ChrW(&HFEFF), "").Split(ChrW(0))(0).Trim()
        End Function

        Public Function Tags(file As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            Try
                If Path.GetExtension(file).ToLowerInvariant() <> ".mp3" OrElse Not IO.File.Exists(file) Then Return d
                Using f = IO.File.OpenRead(file)
                    If f.Length >= 128 Then
                        Dim t(127) As Byte
                        f.Seek(-128, SeekOrigin.End) : f.Read(t, 0, 128)
                        If Encoding.ASCII.GetString(t, 0, 3) = "TAG" Then
                            Dim s = Function(o As Integer, n As Integer) Encoding.GetEncoding(28591).GetString(t, o, n).Split(ChrW(0))(0).Trim()
                            d("title") = s(3, 30) : d("artist") = s(33, 30) : d("album") = s(63, 30) : d("year") = s(93, 4)
                            If t(125) = 0 AndAlso t(126) <> 0 Then d("track") = t(126).ToString()
                            d("genre") = If(t(127) < Genres.Length, Genres(t(127)), "")
                        End If
                    End If
                End Using
                Dim b = Head(file, 0, Math.Min(Id3Size(Head(file, 0, 10)), 1 << 18))
                Dim size = b.Length
                If size = 0 Then Return d
                Dim ver = CInt(b(3)), p = 10
                If ver > 2 AndAlso (b(5) And &H40) <> 0 Then p += If(ver = 3, 4 + BE(b, 10, 4), BE(b, 10, 4, 7))
                Dim idLen = If(ver = 2, 3, 4), hdr = If(ver = 2, 6, 10)
                Dim names As New Dictionary(Of String, String) From {{"TIT2", "title"}, {"TT2", "title"}, {"TPE1", "artist"}, {"TP1", "artist"}, {"TALB", "album"}, {"TAL", "album"},
                    {"TRCK", "track"}, {"TRK", "track"}, {"TCON", "genre"}, {"TCO", "genre"}, {"TYER", "year"}, {"TYE", "year"}, {"TDRC", "year"}}
                While p + hdr <= size
                    Dim id = Encoding.ASCII.GetString(b, p, idLen)
                    If id(0) = ChrW(0) Then Exit While
                    Dim len = If(ver = 2, BE(b, p + 3, 3), BE(b, p + 4, 4, If(ver = 3, 8, 7)))
                    If len < 0 OrElse p + hdr + len > size Then Exit While
                    Dim key As String = Nothing
                    If names.TryGetValue(id, key) Then
                        Dim v = Text(b, p + hdr, len)
                        If key = "genre" Then v = Genre(v)
                        If key = "year" AndAlso v.Length > 4 Then v = v.Substring(0, 4)
                        If v <> "" Then d(key) = v
                    End If
                    p += hdr + len
                End While
            Catch
            End Try
            Return d
        End Function

        ' Length in seconds, 0 when unknown: WAV from its header, MP3 from the Xing/Info frame count or the first frame's bit rate and the size.
        Public Function Seconds(file As String) As Double
            Try
                If Not IO.File.Exists(file) Then Return 0
                Dim ext = Path.GetExtension(file).ToLowerInvariant()
                Dim length = New FileInfo(file).Length
                If ext = ".wav" Then
                    Dim b = Head(file, 0, 1 << 16)
                    Dim p = 12, rate = 0
                    While p + 8 <= b.Length
                        Dim id = Encoding.ASCII.GetString(b, p, 4), n = BitConverter.ToInt32(b, p + 4)
                        If id = "fmt " Then rate = BitConverter.ToInt32(b, p + 16)
                        If id = "data" Then Return If(rate > 0, Math.Min(CLng(CUInt(n)), length - p - 8) / rate, 0)
                        p += 8 + n + (n And 1)
                    End While
                ElseIf ext = ".mp3" Then
                    Dim start = Id3Size(Head(file, 0, 10)), p = 0
                    Dim b = Head(file, start, 1 << 14)
                    While p + 4 <= b.Length AndAlso Not (b(p) = 255 AndAlso (b(p + 1) And &HE0) = &HE0 AndAlso (b(p + 1) And 6) = 2 AndAlso (b(p + 2) >> 4) Mod 15 <> 0 AndAlso (b(p + 2) >> 2 And 3) <> 3)
                        p += 1
                    End While
                    If p + 4 > b.Length Then Return 0
                    Dim v1 = (b(p + 1) And &H18) = &H18
                    Dim kbps = CInt(If(v1, "0,32,40,48,56,64,80,96,112,128,160,192,224,256,320", "0,8,16,24,32,40,48,56,64,80,96,112,128,144,160").Split(","c)(b(p + 2) >> 4))
                    Dim hz = {44100, 48000, 32000}(b(p + 2) >> 2 And 3) / If(v1, 1, If((b(p + 1) And &H18) = &H10, 2, 4))
                    Dim x = Encoding.ASCII.GetString(b, p, Math.Min(200, b.Length - p))
                    Dim xi = Math.Max(x.IndexOf("Xing"), x.IndexOf("Info"))
                    If xi > 0 AndAlso p + xi + 12 <= b.Length AndAlso (b(p + xi + 7) And 1) = 1 Then
                        Return BE(b, p + xi + 8, 4) * If(v1, 1152, 576) / hz
                    End If
                    Return (length - start - p) * 8 / (kbps * 1000.0)
                End If
            Catch
            End Try
            Return 0
        End Function
    End Module

End Namespace
