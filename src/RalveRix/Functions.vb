' The program's missing class Functions (its native helper DLL), written from its callers over the stand-ins.
Imports System.Drawing.Imaging

Namespace Global.RalveRix
''' <summary>
''' The MNG player, key sending and DC blending of the program's native helper DLL, over the
''' stand-ins (StandIn.VideoPlayer, keybd_event of StandIn.Win32.User32, StandIn.DirectDrawDc).
''' </summary>
Public Class Functions
    Private Shared ReadOnly player As New StandIn.VideoPlayer

    Public Structure RECT
        Public width As Integer
        Public height As Integer
    End Structure

    Public Shared Function InitializeVideoPlayer() As Integer
        Return player.InitializeVideoPlayer()
    End Function

    Public Shared Function UninitializeVideoPlayer() As Integer
        Return player.UninitializeVideoPlayer()
    End Function

    Public Shared Function OpenVideo(ByRef fileName As String, ByVal hdc As IntPtr, ByVal sound As Boolean) As Integer
        Return player.OpenVideo(fileName)
    End Function

    Public Shared Function StartVideo() As Integer
        Return player.StartVideo()
    End Function

    Public Shared Function PauseVideo() As Integer
        Return player.PauseVideo()
    End Function

    Public Shared Function StopVideo() As Integer
        Return player.StopVideo()
    End Function

    Public Shared Function IsPlaying() As Integer
        Return player.IsPlaying()
    End Function

    Public Shared Function VideoComplete() As Integer
        Return player.VideoComplete()
    End Function

    Public Shared Function GetVideoSize() As RECT
        Dim s As Size = player.GetVideoSize()
        Return New RECT With {.width = s.Width, .height = s.Height}
    End Function

    Public Shared Function DrawNewFrame(ByVal hdc As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte) As Integer
        Return player.DrawNewFrame(hdc, width, height, alpha)
    End Function

    Public Shared Function ThreadRun(ByVal run As Integer) As Integer
        Return player.ThreadRun(run)
    End Function

    Public Shared Function Update() As Integer
        Return player.Update()
    End Function

    ''' <summary>
    ''' Blends the rectangle (srcX, srcY, srcW, srcH) of srcDC over (destX, destY, destW, destH) of
    ''' destDC at alpha/255, stretching. The callers pass the picture first and the target second
    ''' (ShowPictureFullScreen, PlaySlideShow, DisplayFrame). Only HDCs handed out by DirectDraw surfaces can be read.
    ''' </summary>
    Public Shared Function AlphaBlendDCs(ByVal srcX As Integer, ByVal srcY As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal destX As Integer, ByVal destY As Integer, ByVal destW As Integer, ByVal destH As Integer, ByVal srcDC As IntPtr, ByVal destDC As IntPtr, ByVal alpha As Integer) As Integer
        Dim src As Bitmap = StandIn.DirectDrawDc.BitmapOf(srcDC)
        If src Is Nothing OrElse destDC = IntPtr.Zero OrElse srcW <= 0 OrElse srcH <= 0 Then Return 0
        Dim m As New ColorMatrix()
        m.Matrix33 = Math.Max(0, Math.Min(255, alpha)) / 255.0F
        Using attr As New ImageAttributes(), g As Graphics = Graphics.FromHdc(destDC)
            attr.SetColorMatrix(m)
            g.DrawImage(src, New Rectangle(destX, destY, destW, destH), srcX, srcY, srcW, srcH, GraphicsUnit.Pixel, attr)
        End Using
        Return 1
    End Function

    ''' <summary>Taps each byte as a virtual-key code (down, then up).</summary>
    Public Shared Function SendKeys(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        For Each k As Byte In keys
            StandIn.Win32.User32.keybd_event(k, 0, 0, 0)
            StandIn.Win32.User32.keybd_event(k, 0, 2, 0)
        Next
        Return 0
    End Function

    ''' <summary>Taps each byte as a character (letters as their key).</summary>
    Public Shared Function SendKeysNormal(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Dim vks(keys.Length - 1) As Byte
        For i As Integer = 0 To keys.Length - 1
            vks(i) = AscW(Char.ToUpperInvariant(ChrW(keys(i))))
        Next
        Return SendKeys(vks, wait)
    End Function

    ''' <summary>Presses the key vk (the callers release it with SendVKUP).</summary>
    Public Shared Function SendVKx(ByVal key As Byte, ByVal vk As Integer, ByVal up As Boolean, ByVal extended As Boolean) As Integer
        StandIn.Win32.User32.keybd_event(CByte(vk And &HFF), 0, 0, 0)
        Return 0
    End Function

    ''' <summary>Releases the key vk.</summary>
    Public Shared Function SendVKUP(ByVal key As Byte, ByVal vk As Integer, ByVal up As Boolean) As Integer
        StandIn.Win32.User32.keybd_event(CByte(vk And &HFF), 0, 2, 0)
        Return 0
    End Function
End Class
End Namespace
