' Stand-in for Managed DirectX DirectDraw: a renderer whose surfaces are 32bpp bitmaps; the primary
' surface stands for the screen and is shown in the window given to SetCooperativeLevel.
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX

Namespace Microsoft.DirectX.DirectDraw

    <Flags> Public Enum DrawFlags
        DoEffects = &H800
        DrawEffects = &H800
        DDFX = &H800
        KeySource = &H8000
        Wait = &H1000000
        DoNotWait = &H8000000
    End Enum

    <Flags> Public Enum DrawFastFlags
        NoColorKey = 0
        SourceColorKey = 1
        DoNotWait = &H20
    End Enum

    <Flags> Public Enum ColorKeyFlags
        SourceDraw = 8
        SourceBlt = 8
    End Enum

    <Flags> Public Enum CooperativeLevelFlags
        FullscreenExclusive = 1
        Normal = 8
        ExclusiveMode = &H10
    End Enum

    <Flags> Public Enum WaitVbFlags
        BlockBegin = 1
        BlockEnd = 4
    End Enum

    <Flags> Public Enum FlipFlags
        Wait = 1
        NoVSync = 8
    End Enum

    <Flags> Public Enum LockFlags
        Wait = 1
        [ReadOnly] = &H10
        [WriteOnly] = &H20
        DoNotWait = &H4000
    End Enum

    <Flags> Public Enum GetDevicesFlags
        None = 0
        AttachedToDesktop = 1
        IncludeDetached = 2
        IncludeNonDisplay = 4
    End Enum

    Public Class SurfaceCaps
        Public Property PrimarySurface As Boolean
        Public Property Flip As Boolean
        Public Property Complex As Boolean
        Public Property SystemMemory As Boolean
        Public Property BackBuffer As Boolean
    End Class

    Public Structure SurfaceDescription
        Private caps As SurfaceCaps
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property BackBufferCount As Integer

        ' Made on first use, so that "description.SurfaceCaps.PrimarySurface = True" sticks to the variable.
        Public ReadOnly Property SurfaceCaps As SurfaceCaps
            Get
                If caps Is Nothing Then caps = New SurfaceCaps
                Return caps
            End Get
        End Property

        Public Sub Clear()
            Width = 0 : Height = 0 : BackBufferCount = 0 : caps = Nothing
        End Sub
    End Structure

    Public Structure ColorKey
        Public Property ColorSpaceLowValue As Integer
        Public Property ColorSpaceHighValue As Integer
    End Structure

    Public Structure DrawEffects
        Public Property FillColor As Integer
        Public Property EffectOperationMirrorLeftRight As Boolean
        Public Property EffectOperationMirrorUpDown As Boolean
    End Structure

    Public Class DeviceInformation
        Public ReadOnly Property Description As String = "Primary Display Driver"
        Public ReadOnly Property Driver As Guid = Guid.Empty
    End Class

    Public Class DevicesCollection
        Implements IEnumerable

        Public Sub New(flags As GetDevicesFlags)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New DeviceInformation() {New DeviceInformation}.GetEnumerator()
        End Function
    End Class

    Public Class LockedData
        Public ReadOnly Property Data As GraphicsStream

        Friend Sub New(pointer As IntPtr)
            Data = New GraphicsStream(pointer)
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Private Shared ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        Private window As Control
        Private fullScreen As Boolean
        Private raisedAt As Long
        Private mode As Size
        Friend Primary As Surface

        Public Sub New()
        End Sub

        Public Sub New(driverGuid As Guid)
        End Sub

        Public Sub SetCooperativeLevel(control As Control, flags As CooperativeLevelFlags)
            If window IsNot Nothing Then RemoveHandler window.Paint, AddressOf OnPaint : RemoveHandler window.ControlAdded, AddressOf Watch
            window = control
            fullScreen = (flags And CooperativeLevelFlags.FullscreenExclusive) <> 0
            If window IsNot Nothing Then
                AddHandler window.Paint, AddressOf OnPaint
                AddHandler window.ControlAdded, AddressOf Watch
                For Each child As Control In window.Controls
                    Watch(window, New ControlEventArgs(child))
                Next
            End If
            ' Exclusive mode puts the window over the whole screen, as DirectDraw does.
            If fullScreen AndAlso window IsNot Nothing Then window.Bounds = Screen.PrimaryScreen.Bounds
        End Sub

        Public Sub SetDisplayMode(width As Integer, height As Integer, bpp As Integer, refreshRate As Integer, useStandardVgaMode As Boolean)
            mode = New Size(width, height)
        End Sub

        Public Sub RestoreDisplayMode()
            mode = Size.Empty
        End Sub

        Public Sub RestoreAllSurfaces()
        End Sub

        Public Sub FlipToGdiSurface()
        End Sub

        Public Function TestCooperativeLevel() As Boolean
            Return window IsNot Nothing AndAlso Not window.IsDisposed
        End Function

        Public Sub WaitForVerticalBlank(flags As WaitVbFlags)
            WaitFrame()
        End Sub

        ''' <summary>Sleeps until the next 1/60 s boundary.</summary>
        Friend Shared Sub WaitFrame()
            Dim period = 1000.0 / 60
            Dim now = clock.Elapsed.TotalMilliseconds
            Dim ms = CInt(Math.Ceiling((Math.Floor(now / period) + 1) * period - now))
            If ms > 0 Then Threading.Thread.Sleep(ms)
        End Sub

        ''' <summary>The size of the screen the primary surface stands for.</summary>
        Friend ReadOnly Property ScreenSize As Size
            Get
                If fullScreen AndAlso Not mode.IsEmpty Then Return mode
                Return Screen.PrimaryScreen.Bounds.Size
            End Get
        End Property

        ''' <summary>Shows the primary surface in the window at once.</summary>
        Friend Sub Present()
            Dim w = window
            If w Is Nothing OrElse w.IsDisposed OrElse Not w.IsHandleCreated OrElse Not w.Visible OrElse Primary Is Nothing Then Return
            ' An exclusive full-screen window owns the display: it stays above every other window.
            If fullScreen AndAlso clock.ElapsedMilliseconds - raisedAt > 1000 Then
                raisedAt = clock.ElapsedMilliseconds
                w.BringToFront()
            End If
            PresentIn(w, w)
        End Sub

        ' The primary surface is the screen: it shows through the window and every child window on it, where it has pixels.
        Private Sub PresentIn(w As Control, c As Control)
            Using g = c.CreateGraphics()
                PaintPrimary(w, c, g)
            End Using
            For Each child As Control In c.Controls
                If child.Visible AndAlso child.IsHandleCreated Then PresentIn(w, child)
            Next
        End Sub

        ' A child window (a GDI window such as the web browser) paints itself over the screen when it is shown,
        ' moved or resized: the primary surface keeps no pixels there until DirectDraw draws on them again
        ' (a colour-keyed draw leaves its keyed pixels to the window).
        Private Sub Watch(sender As Object, e As ControlEventArgs)
            RemoveHandler e.Control.VisibleChanged, AddressOf Uncover : AddHandler e.Control.VisibleChanged, AddressOf Uncover
            RemoveHandler e.Control.LocationChanged, AddressOf Uncover : AddHandler e.Control.LocationChanged, AddressOf Uncover
            RemoveHandler e.Control.SizeChanged, AddressOf Uncover : AddHandler e.Control.SizeChanged, AddressOf Uncover
        End Sub

        Private Sub Uncover(sender As Object, e As EventArgs)
            Dim c = CType(sender, Control)
            If Primary Is Nothing OrElse window Is Nothing OrElse c.Parent IsNot window OrElse Not c.Visible OrElse Not window.IsHandleCreated Then Return
            Dim r = c.Bounds
            If Not fullScreen Then r.Location = window.PointToScreen(r.Location)
            Primary.Uncover(r)
        End Sub

        Private Sub OnPaint(sender As Object, e As PaintEventArgs)
            If Primary IsNot Nothing Then PaintPrimary(CType(sender, Control), CType(sender, Control), e.Graphics)
        End Sub

        ' The window shows the part of the screen under its client area (all of it from the top left when full screen).
        Private Sub PaintPrimary(w As Control, c As Control, g As Graphics)
            Dim client = c.ClientRectangle
            Dim origin = c.PointToScreen(Point.Empty)
            If fullScreen Then origin -= New Size(w.PointToScreen(Point.Empty))
            g.CompositingMode = If(c Is w, CompositingMode.SourceCopy, CompositingMode.SourceOver)
            g.DrawImage(Primary.Bitmap, client, New Rectangle(origin, client.Size), GraphicsUnit.Pixel)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If window IsNot Nothing Then RemoveHandler window.Paint, AddressOf OnPaint
        End Sub
    End Class

    Public Class Surface
        Implements IDisposable

        Friend Shared ReadOnly Dcs As New Dictionary(Of IntPtr, Tuple(Of Surface, Graphics))
        Private bmp As Bitmap
        Private ReadOnly dev As Device
        Private ReadOnly isPrimary As Boolean
        Private attached As Surface
        Private keySet As Boolean, keyLow As Integer, keyHigh As Integer
        Private keyed As Bitmap, keyedVersion As Integer = -1, version As Integer
        Private locked As BitmapData

        Public Property ForeColor As Color
        Public Property FillColor As Color

        Public Sub New(surfaceDescription As SurfaceDescription, device As Device)
            dev = device
            isPrimary = surfaceDescription.SurfaceCaps.PrimarySurface
            Dim size = New Size(surfaceDescription.Width, surfaceDescription.Height)
            If isPrimary OrElse size.Width <= 0 OrElse size.Height <= 0 Then
                size = If(device Is Nothing, Screen.PrimaryScreen.Bounds.Size, device.ScreenSize)
            End If
            bmp = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
            ColorFill(0)
            If isPrimary AndAlso dev IsNot Nothing Then dev.Primary = Me
        End Sub

        Public Sub New(image As Bitmap, surfaceDescription As SurfaceDescription, device As Device)
            dev = device
            Load(image, surfaceDescription)
        End Sub

        ''' <summary>Loads an image file; read through a stream, so backslash paths work under MONO_IOMAP.</summary>
        Public Sub New(fileName As String, surfaceDescription As SurfaceDescription, device As Device)
            dev = device
            Using fs = File.OpenRead(fileName), img = Image.FromStream(fs)
                Load(img, surfaceDescription)
            End Using
        End Sub

        ' Opaque copy of the image (transparent parts black), stretched to the size asked if any.
        Private Sub Load(img As Image, d As SurfaceDescription)
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
            End Using
            Dim w = If(d.Width > 0, d.Width, img.Width), h = If(d.Height > 0, d.Height, img.Height)
            If w = img.Width AndAlso h = img.Height Then Return
            Dim natural = bmp
            bmp = Stretch(natural, Bounds, w, h, False, False)
            natural.Dispose()
        End Sub

        ''' <summary>The bitmap holding this surface's pixels (for the stand-ins that draw through its DC).</summary>
        Friend ReadOnly Property Bitmap As Bitmap
            Get
                Return bmp
            End Get
        End Property

        Public ReadOnly Property SurfaceDescription As SurfaceDescription
            Get
                Dim d As New SurfaceDescription With {.Width = bmp.Width, .Height = bmp.Height}
                d.SurfaceCaps.PrimarySurface = isPrimary
                Return d
            End Get
        End Property

        Private ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(0, 0, bmp.Width, bmp.Height)
            End Get
        End Property

        ' Every change of the pixels: drops the colour-keyed copy, and shows the primary surface.
        Private Sub Changed()
            version += 1
            If isPrimary AndAlso dev IsNot Nothing Then dev.Present()
        End Sub

        ''' <summary>Leaves the pixels in r transparent: a child window shows its own there.</summary>
        Friend Sub Uncover(r As Rectangle)
            Using g = Graphics.FromImage(bmp)
                g.SetClip(r)
                g.Clear(Color.Transparent)
            End Using
            version += 1
        End Sub

        Public Sub SetColorKey(flags As ColorKeyFlags, key As ColorKey)
            keySet = True
            keyLow = key.ColorSpaceLowValue And &HFFFFFF
            keyHigh = key.ColorSpaceHighValue And &HFFFFFF
            version += 1
        End Sub

        ' A copy of the pixels where those inside the colour key are fully transparent, remade after changes.
        Private Function KeyedImage() As Bitmap
            If keyed IsNot Nothing AndAlso keyedVersion = version Then Return keyed
            Dim n = bmp.Width * bmp.Height
            Dim px(n - 1) As Integer
            Dim bd = bmp.LockBits(Bounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(bd.Scan0, px, 0, n)
            bmp.UnlockBits(bd)
            For i = 0 To n - 1
                Dim c = px(i) And &HFFFFFF
                px(i) = If(c >= keyLow AndAlso c <= keyHigh, 0, px(i) Or &HFF000000)
            Next
            If keyed Is Nothing Then keyed = New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format32bppArgb)
            bd = keyed.LockBits(Bounds, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(px, 0, bd.Scan0, n)
            keyed.UnlockBits(bd)
            keyedVersion = version
            Return keyed
        End Function

        Private Sub Blit(dest As Rectangle, src As Surface, srcRect As Rectangle, useKey As Boolean, mirrorX As Boolean, mirrorY As Boolean)
            If dest.Width <= 0 OrElse dest.Height <= 0 OrElse srcRect.Width <= 0 OrElse srcRect.Height <= 0 Then Return
            useKey = useKey AndAlso src.keySet
            Dim img As Bitmap = If(useKey, src.KeyedImage(), src.bmp)
            Dim temp As Bitmap = Nothing
            If mirrorX OrElse mirrorY OrElse dest.Size <> srcRect.Size Then
                temp = Stretch(img, srcRect, dest.Width, dest.Height, mirrorX, mirrorY)
                If temp Is Nothing Then Return
                srcRect = New Rectangle(0, 0, dest.Width, dest.Height)
                img = temp
            ElseIf img Is bmp Then
                temp = bmp.Clone(Bounds, bmp.PixelFormat)
                img = temp
            End If
            Using g = Graphics.FromImage(bmp)
                g.CompositingMode = If(useKey, CompositingMode.SourceOver, CompositingMode.SourceCopy)
                g.DrawImage(img, New Rectangle(dest.Location, srcRect.Size), srcRect, GraphicsUnit.Pixel)
            End Using
            If temp IsNot Nothing Then temp.Dispose()
            Changed()
        End Sub

        ' Nearest-neighbour stretch (and mirror) of srcRect to a w x h bitmap; done here because libgdiplus always filters.
        Private Shared Function Stretch(img As Bitmap, srcRect As Rectangle, w As Integer, h As Integer, mirrorX As Boolean, mirrorY As Boolean) As Bitmap
            Dim r = Rectangle.Intersect(srcRect, New Rectangle(0, 0, img.Width, img.Height))
            If r.Width <= 0 OrElse r.Height <= 0 Then Return Nothing
            Dim s(r.Width * r.Height - 1) As Integer, d(w * h - 1) As Integer, xs(w - 1) As Integer
            Dim bd = img.LockBits(r, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            For y = 0 To r.Height - 1
                Marshal.Copy(IntPtr.Add(bd.Scan0, y * bd.Stride), s, y * r.Width, r.Width)
            Next
            img.UnlockBits(bd)
            For x = 0 To w - 1
                xs(If(mirrorX, w - 1 - x, x)) = CInt((2L * x + 1) * r.Width \ (2L * w))
            Next
            For y = 0 To h - 1
                Dim so = CInt((2L * y + 1) * r.Height \ (2L * h)) * r.Width, dOff = If(mirrorY, h - 1 - y, y) * w
                For x = 0 To w - 1
                    d(dOff + x) = s(so + xs(x))
                Next
            Next
            Dim out As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            bd = out.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(d, 0, bd.Scan0, d.Length)
            out.UnlockBits(bd)
            Return out
        End Function

        Private Sub DrawWith(dest As Rectangle, src As Surface, srcRect As Rectangle, flags As DrawFlags, effects As DrawEffects)
            Dim fx = (flags And DrawFlags.DDFX) <> 0
            Blit(dest, src, srcRect, (flags And DrawFlags.KeySource) <> 0,
                 fx AndAlso effects.EffectOperationMirrorLeftRight, fx AndAlso effects.EffectOperationMirrorUpDown)
        End Sub

        Public Sub Draw(destRect As Rectangle, sourceSurface As Surface, srcRect As Rectangle, flags As DrawFlags)
            DrawWith(destRect, sourceSurface, srcRect, flags, New DrawEffects)
        End Sub

        Public Sub Draw(destRect As Rectangle, sourceSurface As Surface, srcRect As Rectangle, flags As DrawFlags, effects As DrawEffects)
            DrawWith(destRect, sourceSurface, srcRect, flags, effects)
        End Sub

        Public Sub Draw(destRect As Rectangle, sourceSurface As Surface, flags As DrawFlags)
            DrawWith(destRect, sourceSurface, sourceSurface.Bounds, flags, New DrawEffects)
        End Sub

        Public Sub Draw(destRect As Rectangle, sourceSurface As Surface, flags As DrawFlags, effects As DrawEffects)
            DrawWith(destRect, sourceSurface, sourceSurface.Bounds, flags, effects)
        End Sub

        Public Sub Draw(sourceSurface As Surface, flags As DrawFlags)
            DrawWith(Bounds, sourceSurface, sourceSurface.Bounds, flags, New DrawEffects)
        End Sub

        Public Sub Draw(sourceSurface As Surface, flags As DrawFlags, effects As DrawEffects)
            DrawWith(Bounds, sourceSurface, sourceSurface.Bounds, flags, effects)
        End Sub

        Public Sub DrawFast(x As Integer, y As Integer, sourceSurface As Surface, flags As DrawFastFlags)
            DrawFast(x, y, sourceSurface, sourceSurface.Bounds, flags)
        End Sub

        Public Sub DrawFast(x As Integer, y As Integer, sourceSurface As Surface, srcRect As Rectangle, flags As DrawFastFlags)
            Blit(New Rectangle(x, y, srcRect.Width, srcRect.Height), sourceSurface, srcRect, (flags And DrawFastFlags.SourceColorKey) <> 0, False, False)
        End Sub

        ''' <summary>Fills the surface with an integer colour 0x00RRGGBB.</summary>
        Public Sub ColorFill(color As Integer)
            Using g = Graphics.FromImage(bmp)
                g.Clear(System.Drawing.Color.FromArgb(color Or &HFF000000))
            End Using
            Changed()
        End Sub

        ''' <summary>An HDC that Graphics.FromHdc draws into this surface, until ReleaseDc.</summary>
        Public Function GetDc() As IntPtr
            Dim g = Graphics.FromImage(bmp)
            Dim hdc = g.GetHdc()
            SyncLock Dcs
                Dcs(hdc) = Tuple.Create(Me, g)
            End SyncLock
            Return hdc
        End Function

        Public Sub ReleaseDc(hdc As IntPtr)
            Dim t As Tuple(Of Surface, Graphics) = Nothing
            SyncLock Dcs
                If Not Dcs.TryGetValue(hdc, t) Then Return
                Dcs.Remove(hdc)
            End SyncLock
            t.Item2.ReleaseHdc(hdc)
            t.Item2.Dispose()
            Changed()
        End Sub

        ''' <summary>The back buffer of a flipping primary surface: a surface of the same size.</summary>
        Public Function GetAttachedSurface(caps As SurfaceCaps) As Surface
            If attached Is Nothing Then
                attached = New Surface(New SurfaceDescription With {.Width = bmp.Width, .Height = bmp.Height}, dev)
            End If
            Return attached
        End Function

        ''' <summary>Copies the back buffer (or the given surface) to this one, shows it and waits for the next frame.</summary>
        Public Sub Flip(surfaceTargetOverride As Surface, flags As FlipFlags)
            Dim src = If(surfaceTargetOverride, attached)
            If src IsNot Nothing Then Blit(New Rectangle(0, 0, src.bmp.Width, src.bmp.Height), src, src.Bounds, False, False, False)
            If (flags And FlipFlags.NoVSync) = 0 Then DirectDraw.Device.WaitFrame()
        End Sub

        ''' <summary>Gives the 32bpp pixels (stride = width * 4) until Unlock.</summary>
        Public Function Lock(flags As LockFlags) As LockedData
            locked = bmp.LockBits(Bounds, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            Return New LockedData(locked.Scan0)
        End Function

        Public Sub Unlock()
            If locked Is Nothing Then Return
            bmp.UnlockBits(locked)
            locked = Nothing
            Changed()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If isPrimary AndAlso dev IsNot Nothing AndAlso dev.Primary Is Me Then dev.Primary = Nothing
            If attached IsNot Nothing Then attached.Dispose()
            If keyed IsNot Nothing Then keyed.Dispose()
            bmp.Dispose()
        End Sub
    End Class
End Namespace

Namespace StandIn
    ''' <summary>For the stand-ins that receive a DirectDraw surface's HDC (GDI blits, video frames).</summary>
    Public Class DirectDrawDc
        ''' <summary>The bitmap of the surface that handed out this HDC with GetDc, or Nothing.</summary>
        Public Shared Function BitmapOf(hdc As IntPtr) As Bitmap
            Dim t As Tuple(Of Microsoft.DirectX.DirectDraw.Surface, Graphics) = Nothing
            SyncLock Microsoft.DirectX.DirectDraw.Surface.Dcs
                If Microsoft.DirectX.DirectDraw.Surface.Dcs.TryGetValue(hdc, t) Then Return t.Item1.Bitmap
            End SyncLock
            Return Nothing
        End Function
    End Class
End Namespace
