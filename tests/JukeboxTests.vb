Imports System.Diagnostics
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports RalveRix.RalveRix
Imports RalveRix.BassLib2.Bass

''' <summary>Jukebox, CD rows, karaoke, radio and the visualizer: the program's own code over files and a radio server made here.</summary>
Public Class JukeboxTests
    Private Shared ReadOnly Form As mainform = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    Public Sub New()
        BASS_Init(-1, 44100, 0, 0, 0)
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "DATA"))
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "LOG"))
        Form.ini = New IniReader(Path.GetTempFileName())
        LangText.allmusic = "All Music" : LangText.QueueAll = "Queue All"
    End Sub

    ' Calls one of the form's own members on the form that was never started.
    Private Shared Function [Call](name As String, ParamArray args As Object()) As Object
        Return GetType(mainform).GetMethod(name, Flags).Invoke(Form, args)
    End Function

    Private Shared Function Stream() As Integer
        Return CInt(GetType(mainform).GetField("mp3stream", Flags).GetValue(Form))
    End Function

    Private Shared Sub SetStream(h As Integer)
        GetType(mainform).GetField("mp3stream", Flags).SetValue(Form, h)
    End Sub

    Private Shared Function Names() As String()
        Return Enumerable.Range(1, maxgames).Select(Function(i) gamelist(i).GameName).ToArray()
    End Function

    ' An MP3 file: an ID3v2.3 tag of the given frames (id, text, ...), then 128 kbit/s MPEG frames.
    Private Shared Sub Mp3(file As String, seconds As Double, ParamArray frames As String())
        Dim body As New List(Of Byte)
        For i = 0 To frames.Length - 1 Step 2
            Dim text = Encoding.ASCII.GetBytes(frames(i + 1))
            body.AddRange(Encoding.ASCII.GetBytes(frames(i)))
            body.AddRange(BitConverter.GetBytes(text.Length + 1).Reverse())
            body.AddRange({0, 0, 0}) : body.AddRange(text)
        Next
        Dim n = body.Count, frame(416) As Byte
        frame(0) = &HFF : frame(1) = &HFB : frame(2) = &H90
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(New Byte() {&H49, &H44, &H33, 3, 0, 0, CByte(n >> 21 And 127), CByte(n >> 14 And 127), CByte(n >> 7 And 127), CByte(n And 127)})
            w.Write(body.ToArray())
            For i = 1 To CInt(seconds * 44100 / 1152) : w.Write(frame) : Next
        End Using
    End Sub

    ' A silent 16-bit mono WAV file at 8000 Hz.
    Private Shared Function Wav(file As String, seconds As Double) As String
        Dim n = CInt(seconds * 8000) * 2
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + n) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(n) : w.Write(New Byte(n - 1) {})
        End Using
        Return file
    End Function

    ' A music folder: three tagged MP3 files (alpha's genre as an ID3v1 number), an untagged WAV and a playlist.
    Private Shared Function MusicFolder(seconds As Double, Optional dir As String = Nothing) As String
        dir = If(dir, Path.Combine(Path.GetTempPath(), "music" & Guid.NewGuid().ToString("N")))
        Mp3(Path.Combine(dir, "Rock", "alpha.mp3"), seconds, "TIT2", "Alpha", "TPE1", "Band A", "TALB", "First", "TCON", "(17)", "TRCK", "1")
        Mp3(Path.Combine(dir, "Rock", "beta.mp3"), seconds, "TIT2", "Beta", "TPE1", "Band A", "TALB", "First", "TCON", "Rock", "TRCK", "2")
        Mp3(Path.Combine(dir, "Jazz", "gamma.mp3"), seconds, "TIT2", "Gamma", "TPE1", "Trio B", "TALB", "Night", "TCON", "Jazz")
        Wav(Path.Combine(dir, "delta.wav"), seconds)
        File.WriteAllText(Path.Combine(dir, "Evening.m3u"), "#EXTM3U" & vbCrLf & "Rock\beta.mp3" & vbCrLf & "delta.wav" & vbCrLf)
        Return dir
    End Function

    ' Serves the given answers on 127.0.0.1 and notes each path asked for; returns the base address.
    Private Shared Function Serve(answers As Dictionary(Of String, Byte()), asked As List(Of String)) As String
        Dim port = New Sockets.TcpListener(IPAddress.Loopback, 0)
        port.Start() : Dim number = CType(port.LocalEndpoint, IPEndPoint).Port : port.Stop()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & number & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                While True
                                    Dim c = listener.GetContext()
                                    SyncLock asked : asked.Add(c.Request.Url.AbsolutePath) : End SyncLock
                                    Dim body As Byte() = Nothing
                                    If Not answers.TryGetValue(c.Request.Url.AbsolutePath, body) Then c.Response.StatusCode = 404 : body = {}
                                    Try
                                        c.Response.OutputStream.Write(body, 0, body.Length) : c.Response.Close()
                                    Catch
                                    End Try
                                End While
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return "http://127.0.0.1:" & number
    End Function

    <Fact> Public Sub NextSongFollowsTheQueueWrapsAndStepsBack()
        PlayList = {"", Wav(Path.GetTempFileName(), 0.5), Wav(Path.GetTempFileName(), 5)}
        ReDim CurrentTracks(2) : CurrentTracks(1).Title = "A" : CurrentTracks(2).Title = "B"
        OKTOPLAY = True : fade = 3 : CurrentStation = "" : MusicPlayListFile = "WM" : EnableJukeBox = True : currentsong = 0 : SongFile = "" : min = False : SetStream(0)
        Dim tick = Sub() [Call]("TimerPlayList_Tick", Nothing, EventArgs.Empty)
        tick()
        Assert.Equal(1, currentsong)
        tick()
        Assert.Equal("A", LCDText.SongMovie)
        Thread.Sleep(700)
        tick()
        Assert.Equal(2, currentsong)
        Assert.Equal(PlayingMode.Playing, BASS_ChannelIsActive(Stream()))
        ' Paused (fade 6), a stopped song is not replaced; playing, the end wraps to the start and previous (min) steps back.
        fade = 6 : BASS_ChannelStop(Stream()) : tick()
        Assert.Equal(2, currentsong)
        fade = 3 : tick()
        Assert.Equal(1, currentsong)
        min = True : BASS_ChannelStop(Stream()) : tick()
        Assert.Equal(2, currentsong)
    End Sub

    <Fact> Public Sub FadingPausesAtSilenceAndResumesUpToTheMusicVolume()
        Dim h = BASS_StreamCreateFile(False, Wav(Path.GetTempFileName(), 5), 0, 0, 0)
        SetStream(h)
        BASS_ChannelPlay(h, True)
        MusicVolume = 80 : fadevol = 80 : fade = 0 : OKTOPLAY = True : AmbMP3 = 0
        For i = 1 To 14 : [Call]("Fade_Tick", Nothing, EventArgs.Empty) : Next
        Assert.Equal(6, fade)
        Assert.Equal(PlayingMode.Paused, BASS_ChannelIsActive(h))
        ' Fading in from below zero, the first step brings the volume back to zero, the next resumes.
        fade = 1
        [Call]("Fade_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(PlayingMode.Paused, BASS_ChannelIsActive(h))
        [Call]("Fade_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(PlayingMode.Playing, BASS_ChannelIsActive(h))
        For i = 1 To 14 : [Call]("Fade_Tick", Nothing, EventArgs.Empty) : Next
        Assert.Equal(3, fade)
        Assert.True(fadevol >= 80)
    End Sub

    <Fact> Public Sub LibraryGroupsByArtistAlbumAndGenreFromTagsAndLoadsTheChosenPlaylist()
        WMPLib.WindowsMediaPlayer.MusicFolder = MusicFolder(1)
        NoWMP = False : ShufflePlayLists = False : GameListType = 10
        [Call]("LoadWMPPlayList", True, False, False)
        [Call]("LoadJukeBoxByType", 0)
        Assert.Equal({"Band A", "Trio B"}, Names())
        [Call]("LoadJukeBoxByType", 1)
        Assert.Equal({"First (Band A)", "Night (Trio B)"}, Names())
        [Call]("LoadJukeBoxByType", 2)
        Assert.Equal({"Jazz", "Rock"}, Names())
        [Call]("LoadJukeBoxInit", "", "Rock", "")
        Assert.Equal({"- [Queue All] -", "Alpha", "Beta"}, Names())
        [Call]("LoadJukeBoxInit", "First (Band A)", "", "")
        Assert.Equal({"- [Queue All] -", "1 Alpha", "2 Beta"}, Names())
        [Call]("LoadJukeBoxInit", "", "", "")
        Assert.Equal({"- [Queue All] -", "Alpha", "Beta", "delta", "Gamma"}, Names())
        Form.ini.Write("GENERAL", "JukeboxPlayList", "Evening")
        [Call]("LoadWMPPlayList", False, False, False)
        Assert.Equal("Evening", WMPPlaylists(1))
        Assert.Equal({"Beta", "delta"}, {CurrentTracks(1).Title, CurrentTracks(2).Title})
        Assert.EndsWith("delta.wav", PlayList(2))
        ' The music folder as a background list, at a drive's root: its system volume folder is left out.
        Mp3(Path.Combine(WMPLib.WindowsMediaPlayer.MusicFolder, "System Volume Information", "hidden.mp3"), 1)
        MusicPlayListFile = WMPLib.WindowsMediaPlayer.MusicFolder
        LoadPlayListDir()
        Assert.Equal({"alpha.mp3", "beta.mp3", "delta.wav", "gamma.mp3"}, PlayList.Where(Function(p) p <> "").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact> Public Sub CdRowsTakeTheNoDiscPath()
        GameListType = 17 : LangText.allmusic = "All Music"
        ReDim WMPPlaylists(2) : WMPPlaylists(1) = "Evening"
        Assert.Equal("", [Call]("getcdtitle"))
        Assert.Equal(-1, drivenum)
        [Call]("LoadJukeBoxPlaylists", "", "", "")
        Assert.Contains("All Music", Names())
        Assert.Contains("Evening", Names())
        Assert.DoesNotContain(Enumerable.Range(1, maxgames), Function(i) gamelist(i).RomName Like "-|-CD*")
    End Sub

    <Fact> Public Sub RadioFollowsPlsAndM3uAnswersToTheirStreamAndGivesUpOnNoServer()
        Dim asked As New List(Of String)
        Dim song = Path.Combine(MusicFolder(1), "Jazz", "gamma.mp3")
        Dim answers As New Dictionary(Of String, Byte()) From {{"/live.mp3", File.ReadAllBytes(song)}}
        Dim url = Serve(answers, asked)
        answers("/station.pls") = Encoding.ASCII.GetBytes("[playlist]" & vbLf & "NumberOfEntries=1" & vbLf & "File1=" & url & "/live.mp3" & vbLf & "Title1=Live" & vbLf)
        answers("/station.m3u") = Encoding.ASCII.GetBytes("#EXTM3U" & vbCrLf & "#EXTINF:-1,Live" & vbCrLf & url & "/live.mp3" & vbCrLf)
        selectedgame = 1 : gamelist(1).GameName = "Live"
        For Each station In {"/station.pls", "/station.m3u"}
            asked.Clear()
            [Call]("PlayStation", url & station, True)
            Assert.Equal("Live", CurrentStation)
            Assert.Equal(PlayingMode.Playing, BASS_ChannelIsActive(Stream()))
            Assert.Equal({station, station, station, "/live.mp3"}, asked.ToArray())
        Next
        [Call]("PlayStation", "http://127.0.0.1:1/none.pls", True)
        Assert.Equal("", CurrentStation)
        Assert.Equal("", CurrentStationURL)
        Assert.Equal(0, Stream())
    End Sub

    <Fact> Public Sub JukeboxVisualizerRadioAndKaraokeRunAsTheUserDrivesThem()
        Dim dir = Copy("Jukebox", "")
        Dim home = Path.Combine(dir, "home")
        MusicFolder(5, Path.Combine(home, "Music"))
        Dim asked As New List(Of String)
        Dim answers As New Dictionary(Of String, Byte()) From {{"/live.mp3", File.ReadAllBytes(Path.Combine(home, "Music", "Jazz", "gamma.mp3"))}}
        Dim url = Serve(answers, asked)
        answers("/station.pls") = Encoding.ASCII.GetBytes("[playlist]" & vbLf & "File1=" & url & "/live.mp3" & vbLf)
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), String.Join(vbCrLf, "DisableMAME=True", "MusicVolume=80",
            "AllowWindowResize=True", "[INTERNAL]", "WINDOWED=True", "WindowWidth=1024", "WindowHeight=768", "[Radio]", "RadioEnabled=True", "Enabled_1=True", "Name_1=Live", "URL_1=" & url & "/station.pls", ""))
        Dim app = Start(dir, "-quick", home)
        Dim window As String = Nothing
        Dim wait = Sub(pattern As String)
                       Dim clock = Stopwatch.StartNew()
                       While Not RegularExpressions.Regex.IsMatch(Title(window), pattern) AndAlso clock.Elapsed.TotalSeconds < 20 AndAlso Not app.HasExited
                           Thread.Sleep(200)
                       End While
                       Assert.Matches(pattern, Title(window))
                   End Sub
        Dim keys = Sub(names As String) Press(window, names.Split(" "c))
        Dim mouse = Sub(x As Integer, y As Integer, click As Boolean)
                        Run("xdotool", "mousemove --window " & window & " " & x & " " & y) : Thread.Sleep(800)
                        If click Then Run("xdotool", "mousedown 1") : Thread.Sleep(500) : Run("xdotool", "mouseup 1") : Thread.Sleep(800)
                    End Sub
        Try
            window = StartPage(app)
            ' Jukebox: the library by title; Enter queues Alpha, then Beta, which follows when Alpha ends.
            Reach(window, "Return", "^RalveRix\|JukeBox\|- \[Queue All\] -\|")
            keys("Down Return Down Return")
            wait("\|Alpha$")
            wait("\|Beta$")
            ' S is next (past the end, round to Alpha); A is previous.
            keys("s")
            wait("\|Alpha$")
            keys("a")
            wait("\|Beta$")
            ' The toolbar's play/pause button fades out and pauses; the song title goes, then comes back.
            mouse(1003, 15, True)
            wait("\|$")
            mouse(1003, 15, True)
            wait("\|Beta$")
            ' Visualizer: Select Playlist on the left menu, then its Visualize row; Back returns.
            keys("Left")
            mouse(90, 282, False)
            keys("Return")
            wait("\|\[Clear Current Playlist\]\|")
            mouse(600, 600, False)
            keys("Down Down Down Return")
            wait("^RalveRix\|JukeBox\|Visualize\|")
            keys("BackSpace")
            wait("^RalveRix\|JukeBox\|\[Visualize\]\|")
            ' Radio: the station's .pls answer leads to its stream, which plays.
            keys("Home Return Down Down Return")
            wait("^RalveRix\|Radio\|Live\|")
            keys("Return")
            wait("\|Live$")
            Assert.Contains("/live.mp3", asked)
            ' Karaoke, unregistered: its notice only.
            keys("Home Return Down Return")
            wait("^RalveRix\|Karaoke\|Registered Version Only\|")
            Assert.False(app.HasExited)
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
