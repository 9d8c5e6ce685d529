Imports RalveRix.RalveRix

Namespace Global.RalveRix
Public Class Functions2

    ''' <summary>
    ''' The video player of PlayVideoBak.dll. Each member hands on to the stand-in player
    ''' (StandIn.VideoPlayer), which keeps this player's own state.
    ''' </summary>
    Private Shared ReadOnly player As New StandIn.VideoPlayer

Public Shared Function InitializeVideoPlayer() As Integer
        Return player.InitializeVideoPlayer()
    End Function
    Public Shared Function OpenVideo(ByRef fileName As String, ByVal hdc As IntPtr, ByVal sound As System.Boolean) As Integer
        Return player.OpenVideo(fileName)
    End Function

Public Shared Function UninitializeVideoPlayer() As Integer
        Return player.UninitializeVideoPlayer()
    End Function

    Public Shared Function DrawNewFrame(ByVal hdc As IntPtr, ByVal widthScreen As Integer, ByVal heightScreen As Integer, ByVal alpha As System.Byte) As Integer
        Return player.DrawNewFrame(hdc, widthScreen, heightScreen, alpha)
    End Function

Public Shared Function StartVideo() As Integer
        Return player.StartVideo()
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

    Public Shared Function PauseVideo() As Integer
        Return player.PauseVideo()
    End Function

Public Shared Function PlayVideo() As Integer
        Return player.PlayVideo()
    End Function

Public Shared Function GetVideoSize() As RECT
        Dim s As Size = player.GetVideoSize()
        Return New RECT With {.width = s.Width, .height = s.Height}
    End Function

    ''' <summary>
    ''' The video's size as GetVideoSize returns it: x and y stay 0, width and height are in pixels.
    ''' </summary>
    Public Structure RECT
        Dim x As Integer
        Dim y As Integer
        Dim width As Integer
        Dim height As Integer
    End Structure
End Class
End Namespace
