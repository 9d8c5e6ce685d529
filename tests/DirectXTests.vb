Imports System.Linq
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX.DirectDraw
Imports DI = Microsoft.DirectX.DirectInput

Public Class DirectXTests
    Private Const Magenta = &HFF00FF, Red = &HFF0000, Green = &HFF00, Blue = &HFF, White = &HFFFFFF

    ' A 2x2 surface: magenta red / green blue, keyed on magenta.
    Private Shared Function Quad() As Surface
        Dim b As New Bitmap(2, 2)
        b.SetPixel(0, 0, Color.FromArgb(Magenta Or &HFF000000)) : b.SetPixel(1, 0, Color.Red)
        b.SetPixel(0, 1, Color.Lime) : b.SetPixel(1, 1, Color.Blue)
        Dim s As New Surface(b, New SurfaceDescription, Nothing)
        s.SetColorKey(ColorKeyFlags.SourceDraw, New ColorKey With {.ColorSpaceLowValue = Color.Magenta.ToArgb, .ColorSpaceHighValue = Color.Magenta.ToArgb})
        Return s
    End Function

    Private Shared Function Blank(w As Integer, h As Integer) As Surface
        Dim s As New Surface(New SurfaceDescription With {.Width = w, .Height = h}, Nothing)
        s.ColorFill(White)
        Return s
    End Function

    Private Shared Function Px(s As Surface, x As Integer, y As Integer) As Integer
        Dim p = s.Lock(LockFlags.ReadOnly).Data.InternalData
        Try
            Return Marshal.ReadInt32(p, (y * s.SurfaceDescription.Width + x) * 4) And &HFFFFFF
        Finally
            s.Unlock()
        End Try
    End Function

    <Fact> Public Sub StretchedKeyedDrawSkipsKeyColourButUnkeyedCopyKeepsIt()
        Dim src = Quad(), dest = Blank(4, 4)
        dest.Draw(New Rectangle(0, 0, 4, 4), src, New Rectangle(0, 0, 2, 2), DrawFlags.KeySource Or DrawFlags.Wait)
        Assert.Equal({White, White, Red, Red, Green, Blue}, {Px(dest, 0, 0), Px(dest, 1, 1), Px(dest, 2, 0), Px(dest, 3, 1), Px(dest, 0, 3), Px(dest, 3, 3)})
        dest.DrawFast(2, 2, src, DrawFastFlags.SourceColorKey)
        Assert.Equal({Blue, Red}, {Px(dest, 2, 2), Px(dest, 3, 2)})
        dest.DrawFast(2, 2, src, DrawFastFlags.NoColorKey)
        Assert.Equal(Magenta, Px(dest, 2, 2))
    End Sub

    <Fact> Public Sub MirrorEffectsFlipOnlyWithTheEffectsFlag()
        Dim src = Quad(), dest = Blank(2, 2)
        Dim fx As New DrawEffects With {.EffectOperationMirrorLeftRight = True, .EffectOperationMirrorUpDown = True}
        dest.Draw(src, DrawFlags.DDFX, fx)
        Assert.Equal({Blue, Green, Red, Magenta}, {Px(dest, 0, 0), Px(dest, 1, 0), Px(dest, 0, 1), Px(dest, 1, 1)})
        dest.Draw(New Rectangle(0, 0, 2, 2), src, New Rectangle(0, 0, 2, 1), CType(2048, DrawFlags), New DrawEffects With {.EffectOperationMirrorLeftRight = True})
        Assert.Equal({Red, Magenta}, {Px(dest, 0, 1), Px(dest, 1, 1)})
        dest.Draw(src, DrawFlags.Wait, fx)
        Assert.Equal(Magenta, Px(dest, 0, 0))
    End Sub

    <Fact> Public Sub GdiDrawingThroughGetDcLandsInTheSurface()
        Dim s = Blank(120, 40)
        s.ColorFill(0)
        Dim hdc = s.GetDc()
        Using g = Graphics.FromHdc(hdc)
            g.FillRectangle(Brushes.Red, 0, 0, 10, 10)
            g.DrawString("HELLO", New Font(FontFamily.GenericSansSerif, 20, FontStyle.Bold, GraphicsUnit.Pixel), Brushes.White, 20, 5)
        End Using
        s.ReleaseDc(hdc)
        Assert.Equal(Red, Px(s, 5, 5))
        Dim lit = 0
        For x = 20 To 119
            For y = 0 To 39
                If Px(s, x, y) <> 0 Then lit += 1
            Next
        Next
        Assert.True(lit > 50, "text pixels: " & lit)
    End Sub

    Private Shared Function Keyboard() As DI.Device
        For Each d As DI.DeviceInstance In DI.Manager.GetDevices(DI.DeviceClass.Keyboard, DI.EnumDevicesFlags.AttachedOnly)
            Return New DI.Device(d.InstanceGuid)
        Next
        Return Nothing
    End Function

    <Fact> Public Sub KeyboardReportsHeldKeysUnderDirectInputNamesAndCodes()
        Assert.Empty(CType(DI.Manager.GetDevices(DI.DeviceClass.GameControl, DI.EnumDevicesFlags.AttachedOnly), System.Collections.IEnumerable).Cast(Of Object))
        Dim kb = Keyboard()
        kb.Acquire()
        Dim vks = {Keys.Up, Keys.ControlKey, Keys.A, Keys.NumPad2, Keys.PageUp, Keys.BrowserBack, Keys.Return}
        Try
            For Each vk In vks
                StandIn.HeldKeys.Press(vk)
            Next
            Dim got = kb.GetPressedKeys()
            Assert.Equal("uparrow leftcontrol a numpad2 pageup webback return", String.Join(" ", got.Select(Function(k) LCase(k.ToString))))
            Assert.Equal({200, 29, 30, 80, 201, 234, 28}, got.Select(Function(k) CInt(k)).ToArray())
        Finally
            For Each vk In vks
                StandIn.HeldKeys.Release(vk)
            Next
        End Try
        Assert.Empty(kb.GetPressedKeys())
    End Sub

    <Fact> Public Sub ReadingTheKeyboardNeedsAcquire()
        Dim kb = Keyboard()
        Assert.Throws(Of DI.NotAcquiredException)(Sub() kb.Poll())
        Dim ex = Assert.Throws(Of DI.NotAcquiredException)(Function() kb.GetPressedKeys())
        Assert.IsAssignableFrom(Of DI.InputException)(ex)
        kb.Acquire()
        kb.Poll()
        kb.Unacquire()
        Assert.Throws(Of DI.NotAcquiredException)(Function() kb.GetPressedKeys())
    End Sub

    <Fact> Public Sub SoundBufferRejectsMissingOrBrokenWave()
        Dim dev As New Microsoft.DirectX.DirectSound.Device(Guid.Empty)
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, "not a wave")
        Assert.Throws(Of Microsoft.DirectX.DirectSound.SoundException)(Function() New Microsoft.DirectX.DirectSound.SecondaryBuffer(f, dev))
        Assert.Throws(Of Microsoft.DirectX.DirectSound.SoundException)(Function() New Microsoft.DirectX.DirectSound.SecondaryBuffer(f & ".none", dev))
    End Sub

    <Fact> Public Sub VideoTakesAviDurationAndRaisesEndingWhenPlayedThrough()
        ' RIFF 'AVI ' LIST 'hdrl' 'avih': 20000 us per frame, 10 frames = 0.2 s.
        Dim f = Path.GetTempFileName()
        Using w As New BinaryWriter(File.Create(f))
            w.Write("RIFF".ToCharArray()) : w.Write(4 + 12 + 64) : w.Write("AVI LIST".ToCharArray()) : w.Write(4 + 64)
            w.Write("hdrlavih".ToCharArray()) : w.Write(56) : w.Write(20000) : w.Write(0) : w.Write(0) : w.Write(0) : w.Write(10)
            w.Write(New Byte(35) {})
        End Using
        Assert.Throws(Of FileNotFoundException)(Function() New Microsoft.DirectX.AudioVideoPlayback.Video(f & ".none"))
        Dim v As New Microsoft.DirectX.AudioVideoPlayback.Video(f)
        Assert.Equal(0.2, v.Duration, 6)
        Dim endedAt As Double = -1
        Dim clock = Diagnostics.Stopwatch.StartNew()
        AddHandler v.Ending, Sub(sender, e) endedAt = clock.Elapsed.TotalSeconds
        v.Play()
        While endedAt < 0 AndAlso clock.Elapsed.TotalSeconds < 5
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.InRange(endedAt, 0.19, 1.0)
        v.Dispose()
    End Sub
End Class
