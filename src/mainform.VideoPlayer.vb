' The video-player, blending and key-sending calls that mainform makes unqualified: they are the
' members of Functions (a project-level Imports of Functions would make SendKeys ambiguous with
' System.Windows.Forms.SendKeys, so mainform hands them on).
Partial Public Class mainform
    Private Function InitializeVideoPlayer() As Integer
        Return Functions.InitializeVideoPlayer()
    End Function
    Private Function UninitializeVideoPlayer() As Integer
        Return Functions.UninitializeVideoPlayer()
    End Function
    Private Function OpenVideo(ByRef fileName As String, ByVal hdc As IntPtr, ByVal sound As Boolean) As Integer
        Return Functions.OpenVideo(fileName, hdc, sound)
    End Function
    Private Function StartVideo() As Integer
        Return Functions.StartVideo()
    End Function
    Private Function PauseVideo() As Integer
        Return Functions.PauseVideo()
    End Function
    Private Function StopVideo() As Integer
        Return Functions.StopVideo()
    End Function
    Private Function IsPlaying() As Integer
        Return Functions.IsPlaying()
    End Function
    Private Function VideoComplete() As Integer
        Return Functions.VideoComplete()
    End Function
    Private Function GetVideoSize() As Functions.RECT
        Return Functions.GetVideoSize()
    End Function
    Private Function DrawNewFrame(ByVal hdc As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte) As Integer
        Return Functions.DrawNewFrame(hdc, width, height, alpha)
    End Function
    Private Function ThreadRun(ByVal run As Integer) As Integer
        Return Functions.ThreadRun(run)
    End Function
    Private Function AlphaBlendDCs(ByVal destX As Integer, ByVal destY As Integer, ByVal destW As Integer, ByVal destH As Integer, ByVal srcX As Integer, ByVal srcY As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal destDC As IntPtr, ByVal srcDC As IntPtr, ByVal alpha As Integer) As Integer
        Return Functions.AlphaBlendDCs(destX, destY, destW, destH, srcX, srcY, srcW, srcH, destDC, srcDC, alpha)
    End Function
    Private Function SendKeysNormal(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Return Functions.SendKeysNormal(keys, wait)
    End Function
End Class
