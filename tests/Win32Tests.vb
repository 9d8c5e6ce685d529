Imports System.Text
Imports System.Threading
Imports Xunit
Imports StandIn.Win32

Namespace RalveRix.Tests

    Public Class Win32Tests
        Implements IDisposable

        Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "win32tests_" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(dir)
        End Sub

        <Fact>
        Public Sub KeyStateFollowsHeldKeys()
            Const vk As Integer = &H7C ' F13: no real key sends it here
            StandIn.HeldKeys.Press(vk)
            Assert.Equal(-32767, GetAsyncKeyState(vk))          ' down, and pressed since the last call
            Assert.Equal(-32768, GetAsyncKeyState(vk))          ' still down
            Assert.NotEqual(0, GetKeyState(vk) And &HF0000000)  ' the callers' test for "held"
            StandIn.HeldKeys.Release(vk)
            Assert.Equal(0, GetAsyncKeyState(vk))
            Assert.Equal(0, GetKeyState(vk))
            StandIn.HeldKeys.Press(vk) : StandIn.HeldKeys.Release(vk)
            Assert.Equal(1, GetAsyncKeyState(vk))               ' a tap between two calls
            Assert.Equal(0, GetAsyncKeyState(vk))
        End Sub

        <Fact>
        Public Sub AviPlaysByTheClockAndPauses()
            ' 'avih': 20000 microseconds a frame, 10 frames (0.2 s), 64 x 48.
            Dim f As String = Path.Combine(dir, "clip.avi")
            Using w As New BinaryWriter(File.Create(f))
                w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(100) : w.Write(Encoding.ASCII.GetBytes("AVI LIST"))
                w.Write(68) : w.Write(Encoding.ASCII.GetBytes("hdrlavih")) : w.Write(56)
                For Each v As Integer In {20000, 0, 0, 0, 10, 0, 1, 0, 64, 48, 0, 0, 0, 0} : w.Write(v) : Next
            End Using
            Assert.Equal(0, Functions2.OpenVideo(f, IntPtr.Zero, False))
            Assert.Equal(64, Functions2.GetVideoSize().width)
            Assert.Equal(48, Functions2.GetVideoSize().height)
            Functions2.StartVideo()
            Assert.Equal(1, Functions2.IsPlaying())
            Functions2.PauseVideo()
            Thread.Sleep(300)
            Assert.Equal(0, Functions2.VideoComplete())
            Assert.Equal(0, Functions2.IsPlaying())
            Functions2.PlayVideo()
            Thread.Sleep(300)
            Assert.Equal(1, Functions2.VideoComplete())
            Assert.Equal(0, Functions2.IsPlaying())
        End Sub

        <Fact>
        Public Sub MngSizeAndLengthFromItsChunks()
            ' MHDR 80 x 60 at 100 ticks a second without a play time, then 3 frames: 0.03 s.
            Dim f As String = Path.Combine(dir, "snap.mng")
            Using s As FileStream = File.Create(f)
                s.Write(New Byte() {&H8A, &H4D, &H4E, &H47, 13, 10, 26, 10}, 0, 8)
                Chunk(s, "MHDR", {0, 0, 0, 80, 0, 0, 0, 60, 0, 0, 0, 100, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0})
                For i As Integer = 1 To 3 : Chunk(s, "IHDR", New Byte(12) {}) : Chunk(s, "IEND", {}) : Next
                Chunk(s, "MEND", {})
            End Using
            Assert.NotEqual(0, Functions.OpenVideo(Path.Combine(dir, "none.mng"), IntPtr.Zero, False))
            Assert.Equal(0, Functions.OpenVideo(f, IntPtr.Zero, False))
            Assert.Equal(80, Functions.GetVideoSize().width)
            Assert.Equal(60, Functions.GetVideoSize().height)
            Functions.StartVideo()
            Assert.Equal(0, Functions.VideoComplete())
            Thread.Sleep(150)
            Assert.Equal(1, Functions.VideoComplete())
        End Sub

        Private Shared Sub Chunk(s As Stream, type As String, data As Byte())
            Dim len As Byte() = BitConverter.GetBytes(data.Length) : Array.Reverse(len)
            s.Write(len, 0, 4) : s.Write(Encoding.ASCII.GetBytes(type), 0, 4) : s.Write(data, 0, data.Length) : s.Write(New Byte(3) {}, 0, 4)
        End Sub

        <Fact>
        Public Sub AlphaBlendDCsBlendsTheFirstDcOverTheSecond()
            Dim dev As New Microsoft.DirectX.DirectDraw.Device()
            Dim d As New Microsoft.DirectX.DirectDraw.SurfaceDescription()
            Using w As New Bitmap(20, 20), k As New Bitmap(20, 20), gw As Graphics = Graphics.FromImage(w), gk As Graphics = Graphics.FromImage(k)
                gw.Clear(Color.White) : gk.Clear(Color.Black)
                Dim src As New Microsoft.DirectX.DirectDraw.Surface(w, d, dev), dst As New Microsoft.DirectX.DirectDraw.Surface(k, d, dev)
                Dim hs As IntPtr = src.GetDc(), hd As IntPtr = dst.GetDc()
                Functions.AlphaBlendDCs(0, 0, 20, 20, 0, 0, 10, 20, hs, hd, 128)
                src.ReleaseDc(hs) : dst.ReleaseDc(hd)
                Dim copy As New Bitmap(20, 20)
                Dim back As New Microsoft.DirectX.DirectDraw.Surface(copy, d, dev)
                back.DrawFast(0, 0, dst, Microsoft.DirectX.DirectDraw.DrawFastFlags.DoNotWait)
                Dim hb As IntPtr = back.GetDc()
                Dim px As Bitmap = StandIn.DirectDrawDc.BitmapOf(hb)
                Dim inside As Integer = px.GetPixel(5, 10).R, outside As Integer = px.GetPixel(15, 10).R
                back.ReleaseDc(hb)
                Assert.InRange(inside, 120, 136)   ' half white over black
                Assert.Equal(0, outside)           ' outside the target rectangle
            End Using
        End Sub

        <Fact>
        Public Sub SystemDirectoryIsTheProgramFolder()
            Dim buffer As String = Space(84)
            Assert.NotEqual(0L, GetSystemDirectory(buffer, 260))
            Dim folder As String = Left(buffer, InStr(buffer, vbNullChar) - 1)
            Dim name As String = "w32_" & Guid.NewGuid().ToString("N") & ".txt"
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), "")
            Try
                Assert.True(File.Exists(Path.Combine(folder, name)))
            Finally
                File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(dir, True)
        End Sub
    End Class
End Namespace
