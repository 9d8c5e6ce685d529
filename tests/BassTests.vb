Imports System.Linq
Imports System.Text
Imports System.Threading
Imports Xunit
Imports RalveRix.BassLib2.Bass

Namespace RalveRix.Tests

    Public Class BassTests

        Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "basstests_" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(dir)
            BASS_Init(1, 44100, 0, 0, 0)
        End Sub

        ' 16-bit mono WAV at 8000 Hz (16000 bytes a second) holding the given number of data bytes.
        Private Function Wav(dataBytes As Integer) As String
            Dim f As String = Path.Combine(dir, Guid.NewGuid().ToString("N") & ".wav")
            Using w As New BinaryWriter(File.Create(f))
                w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + dataBytes) : w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
                w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000) : w.Write(CShort(2)) : w.Write(CShort(16))
                w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(dataBytes) : w.Write(New Byte(dataBytes - 1) {})
            End Using
            Return f
        End Function

        ' MPEG-1 Layer III, 128 kbit/s, 44100 Hz stereo frames (417 bytes each), after an optional tag; the first frame may carry a Xing count.
        Private Function Mp3(frames As Integer, Optional id3 As Byte() = Nothing, Optional xingFrames As Integer = 0, Optional v1 As Byte() = Nothing) As String
            Dim f As String = Path.Combine(dir, Guid.NewGuid().ToString("N") & ".mp3")
            Using w As New BinaryWriter(File.Create(f))
                If id3 IsNot Nothing Then w.Write(id3)
                For i As Integer = 0 To frames - 1
                    Dim fr(416) As Byte
                    fr(0) = &HFF : fr(1) = &HFB : fr(2) = &H90
                    If i = 0 AndAlso xingFrames > 0 Then
                        Encoding.ASCII.GetBytes("Xing").CopyTo(fr, 36) : fr(43) = 1
                        BE32(xingFrames).CopyTo(fr, 44)
                    End If
                    w.Write(fr)
                Next
                If v1 IsNot Nothing Then w.Write(v1)
            End Using
            Return f
        End Function

        Private Shared Function BE32(n As Integer) As Byte()
            Return {CByte(n >> 24 And 255), CByte(n >> 16 And 255), CByte(n >> 8 And 255), CByte(n And 255)}
        End Function

        Private Shared Function Id3v23(ParamArray frames As String()) As Byte()
            Dim body As New List(Of Byte)
            For i As Integer = 0 To frames.Length - 1 Step 2
                Dim text As Byte() = Encoding.ASCII.GetBytes(frames(i + 1))
                body.AddRange(Encoding.ASCII.GetBytes(frames(i)))
                body.AddRange(BE32(text.Length + 1))
                body.AddRange(New Byte(2) {}) : body.AddRange(text)
            Next
            Dim n As Integer = body.Count
            Dim head As Byte() = {&H49, &H44, &H33, 3, 0, 0, CByte((n >> 21) And 127), CByte((n >> 14) And 127), CByte((n >> 7) And 127), CByte(n And 127)}
            Return head.Concat(body).ToArray()
        End Function

        <Fact>
        Public Sub PlayPauseStopAndRestartFollowTheClock()
            Dim h As Integer = BASS_StreamCreateFile(False, Wav(32000), 0, 0, StreamCreateFile.BASS_CREATEFILE_DEFAULT)
            Assert.NotEqual(0, h)
            Assert.Equal(PlayingMode.Stopped, BASS_ChannelIsActive(h))
            Assert.True(BASS_ChannelPlay(h, False))
            Thread.Sleep(150)
            Assert.Equal(PlayingMode.Playing, BASS_ChannelIsActive(h))
            Assert.InRange(BASS_ChannelGetPosition(h), 1500L, 8000L)
            Assert.True(BASS_ChannelPause(h))
            Dim p As Long = BASS_ChannelGetPosition(h)
            Thread.Sleep(100)
            Assert.Equal(PlayingMode.Paused, BASS_ChannelIsActive(h))
            Assert.Equal(p, BASS_ChannelGetPosition(h))
            BASS_ChannelPlay(h, False)
            Assert.True(BASS_ChannelGetPosition(h) >= p)
            BASS_ChannelStop(h)
            Assert.Equal(PlayingMode.Stopped, BASS_ChannelIsActive(h))
            Assert.True(BASS_ChannelSetPosition(h, 16000))
            Assert.Equal(16000L, BASS_ChannelGetPosition(h))
            BASS_ChannelPlay(h, True)
            Assert.InRange(BASS_ChannelGetPosition(h), 0L, 8000L)
            Assert.True(BASS_StreamFree(h))
            Assert.Equal(PlayingMode.Stopped, BASS_ChannelIsActive(h))
        End Sub

        <Fact>
        Public Sub WavStreamStopsAtTheEndOfItsDataChunk()
            Dim h As Integer = BASS_StreamCreateFile(0, Wav(3200), 0, 0, StreamCreateFile.BASS_CREATEFILE_DEFAULT)
            Assert.False(BASS_ChannelSetPosition(h, 3202))
            BASS_ChannelPlay(h, True)
            Thread.Sleep(400)
            Assert.Equal(PlayingMode.Stopped, BASS_ChannelIsActive(h))
            Assert.Equal(3200L, BASS_ChannelGetPosition(h))
            Assert.Equal(-1, BASS_ChannelGetData(h, New Byte(9) {}(0), 10))
        End Sub

        <Fact>
        Public Sub Mp3LengthComesFromTheFrameHeaderOrXingCount()
            ' 100 frames = 41700 bytes at 128 kbit/s = 2.60625 s = 114935 samples of 4 bytes.
            Dim h As Integer = BASS_StreamCreateFile(False, Mp3(100, Id3v23("TIT2", "x")), 0, 0, 0)
            Assert.True(BASS_ChannelSetPosition(h, 459740))
            Assert.False(BASS_ChannelSetPosition(h, 459744))
            ' Xing count 1000 frames x 1152 samples.
            Dim x As Integer = BASS_StreamCreateFile(False, Mp3(3, Nothing, 1000), 0, 0, 0)
            Assert.True(BASS_ChannelSetPosition(x, 4608000))
            Assert.False(BASS_ChannelSetPosition(x, 4608004))
        End Sub

        <Fact>
        Public Sub TagsComeFromId3v2ThenId3v1ThroughTheFormat()
            Dim v1(127) As Byte
            Encoding.ASCII.GetBytes("TAGOld title").CopyTo(v1, 0)
            Encoding.ASCII.GetBytes("Old album").CopyTo(v1, 63)
            v1(127) = 255
            Dim h As Integer = BASS_StreamCreateFile(False, Mp3(5, Id3v23("TIT2", "Song", "TPE1", "Band", "TRCK", "7"), 0, v1), 0, 0, 0)
            Assert.Equal("Song", TAGS_Read(h, "%IFV1(%TITL,%TITL)"))
            Assert.Equal("7", TAGS_Read(h, "%IFV1(%TRCK,%TRCK)"))
            Assert.Equal("Band - Old album", TAGS_Read(h, "%ARTI - %ALBM"))
            Assert.Equal("", TAGS_Read(h, "%IFV1(%GNRE,no genre)"))
            Assert.Equal("", TAGS_Read(0, "%IFV1(%TITL,%TITL)"))
        End Sub

        <Fact>
        Public Sub MissingOrWrongSourcesGiveNoStream()
            Dim txt As String = Path.Combine(dir, "notes.mp3")
            File.WriteAllText(txt, "just some text, not audio")
            Assert.Equal(0, BASS_StreamCreateFile(False, Path.Combine(dir, "missing.mp3"), 0, 0, 0))
            Assert.Equal(0, BASS_StreamCreateFile(False, txt, 0, 0, 0))
            Assert.Equal(0, BASS_WMA_StreamCreateFile(False, Wav(100), 0, 0, 0))
            Assert.Equal(0, BASS_FLAC_StreamCreateFile(False, Wav(100), 0, 0, 0))
            Assert.Equal(0, BASS_StreamCreateURL("http://127.0.0.1:1/none", 0, 0, vbNullString, 0))
        End Sub

    End Class

End Namespace
