Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports Xunit

Namespace RalveRix.Tests

    Public Class ComStandInsTests

        Private Shared Function TempDir() As String
            Dim d = Path.Combine(Path.GetTempPath(), "comstandins_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(d)
            Return d
        End Function

        ' A WAV file of the given length: 8 kHz mono 8-bit, so 8000 bytes a second.
        Private Shared Sub WriteWav(file As String, seconds As Double)
            Dim n = CInt(8000 * seconds)
            Using w As New BinaryWriter(IO.File.Create(file))
                w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + n) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
                w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
                w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(n) : w.Write(New Byte(n - 1) {})
            End Using
        End Sub

        <Fact>
        Public Sub ZipReaderReadsEntriesWrittenByItselfAndByAnotherTool()
            Dim d = TempDir()
            Dim own = Path.Combine(d, "own.zip"), other = Path.Combine(d, "other.zip")
            Dim data = Encoding.ASCII.GetBytes("<xml>bezel layout</xml>")
            Dim w As New OrganicBit.Zip.ZipWriter(own)
            w.AddEntry(New OrganicBit.Zip.ZipEntry("game.art"))
            w.Write(data, 0, data.Length)
            w.AddEntry(New OrganicBit.Zip.ZipEntry("bezel.png"))
            w.Write(data, 0, 5)
            w.Close()
            Using z = ZipFile.Open(other, ZipArchiveMode.Create), s = z.CreateEntry("Snes.xml").Open()
                s.Write(data, 0, data.Length)
            End Using

            Dim buffer(999999) As Byte
            Dim r As New OrganicBit.Zip.ZipReader(own)
            r.Seek("GAME.ART")
            Assert.Equal(data, buffer.Take(r.Read(buffer, 0, 999999)).ToArray())
            r.Seek("bezel.png")
            Assert.Equal(5, r.Read(buffer, 0, 999999))
            r = New OrganicBit.Zip.ZipReader(other)
            r.Seek("snes.xml")
            Assert.Equal(data, buffer.Take(r.Read(buffer, 0, 999999)).ToArray())
            r.Close()
        End Sub

        <Fact>
        Public Sub ZipReaderSeekOfAMissingEntryThrows()
            Dim z = Path.Combine(TempDir(), "art.zip")
            Dim w As New OrganicBit.Zip.ZipWriter(z)
            w.AddEntry(New OrganicBit.Zip.ZipEntry("pacman.png"))
            w.Close()
            Dim r As New OrganicBit.Zip.ZipReader(z)
            Assert.ThrowsAny(Of Exception)(Sub() r.Seek("puckman.png"))
        End Sub

        <Fact>
        Public Sub MediaLibraryListsTheMusicFolder()
            Dim d = TempDir()
            ' An MP3 with an ID3v2.3 tag and 5 s of 128 kbit/s frames.
            Dim frames As New List(Of Byte)
            For Each f In {"TIT2Blue Song", "TPE1The Band", "TALBFirst", "TRCK3"}
                Dim t = Encoding.ASCII.GetBytes(f.Substring(4))
                frames.AddRange(Encoding.ASCII.GetBytes(f.Substring(0, 4))) : frames.AddRange({0, 0, 0, CByte(t.Length + 1), 0, 0, 0}) : frames.AddRange(t)
            Next
            Dim mp3 As New List(Of Byte)(Encoding.ASCII.GetBytes("ID3"))
            mp3.AddRange({3, 0, 0, 0, 0, 0, CByte(frames.Count)}) : mp3.AddRange(frames)
            mp3.AddRange({&HFF, &HFB, &H90, 0}) : mp3.AddRange(New Byte(80000 - 5) {})
            Directory.CreateDirectory(Path.Combine(d, "Rock"))
            IO.File.WriteAllBytes(Path.Combine(d, "Rock", "a.mp3"), mp3.ToArray())
            WriteWav(Path.Combine(d, "b.wav"), 2)
            IO.File.WriteAllText(Path.Combine(d, "notes.txt"), "not music")
            Directory.CreateDirectory(Path.Combine(d, "Playlists"))
            IO.File.WriteAllText(Path.Combine(d, "Playlists", "Mix.m3u"), "#EXTM3U" & vbLf & "..\b.wav" & vbLf & "../Rock/a.mp3" & vbLf)
            IO.File.WriteAllText(Path.Combine(d, "Party.wpl"), "<smil><body><seq><media src=""Rock\a.mp3""/></seq></body></smil>")

            Dim old = WMPLib.WindowsMediaPlayer.MusicFolder
            WMPLib.WindowsMediaPlayer.MusicFolder = d
            Try
                Dim wm As WMPLib.WindowsMediaPlayer = New WMPLib.WindowsMediaPlayerClass
                Dim all = wm.mediaCollection.getAll()
                Assert.Equal(2, all.count)
                Dim song = all.Item(1)
                Assert.Equal(Path.Combine(d, "Rock", "a.mp3"), song.sourceURL)
                Assert.Equal({"Blue Song", "The Band", "First", "3", "0:05"}, {song.getItemInfo("title"), song.getItemInfo("artist"), song.getItemInfo("album"), song.getItemInfo("wm/tracknumber"), song.durationString})
                Assert.Equal({"b", "0:02"}, {all.Item(0).getItemInfo("title"), all.Item(0).durationString})

                Dim lists = wm.playlistCollection.getAll()
                Assert.Equal({"Mix", "Party"}, Enumerable.Range(0, lists.count).Select(Function(i) lists.Item(i).name).OrderBy(Function(n) n))
                Dim mix = wm.playlistCollection.getByName("mix").Item(0)
                Assert.Equal({Path.Combine(d, "b.wav"), Path.Combine(d, "Rock", "a.mp3")}, {mix.Item(0).sourceURL, mix.Item(1).sourceURL})
                Assert.Equal("First", wm.playlistCollection.getByName("Party").Item(0).Item(0).getItemInfo("album"))
            Finally
                WMPLib.WindowsMediaPlayer.MusicFolder = old
            End Try
        End Sub

        <Fact>
        Public Sub PlayerControlStateFollowsTheControlsAndTheClock()
            Dim wav = Path.Combine(TempDir(), "short.wav")
            WriteWav(wav, 0.4)
            Using p As New AxWMPLib.AxWindowsMediaPlayer
                p.URL = wav
                Assert.Equal(WMPLib.WMPPlayState.wmppsPlaying, p.playState)
                p.Ctlcontrols.pause()
                Assert.Equal(WMPLib.WMPPlayState.wmppsPaused, p.playState)
                p.Ctlcontrols.play()
                Assert.Equal(WMPLib.WMPPlayState.wmppsPlaying, p.playState)
                Threading.Thread.Sleep(700)
                Assert.Equal(WMPLib.WMPPlayState.wmppsStopped, p.playState)
            End Using
        End Sub

        <Fact>
        Public Sub WebBrowserShowsTheTextOfALocalPage()
            Dim page = Path.Combine(TempDir(), "news.html")
            IO.File.WriteAllText(page, "<html><head><style>p{color:red}</style><script>var x=1;</script></head><body><h1>Headline</h1><p>Fish &amp; chips</p></body></html>")
            Using b As New AxSHDocVw.AxWebBrowser
                b.Navigate(page)
                Assert.Equal(SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE, b.ReadyState)
                Assert.Equal("Headline" & vbCrLf & "Fish & chips", b.Controls(0).Text)
            End Using
        End Sub

    End Class

End Namespace
