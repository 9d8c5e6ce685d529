' Stand-in for Managed DirectX AudioVideoPlayback: a Video opens its file, takes its duration from the
' file's header (AVI), plays by the clock without showing anything, and raises Ending at the end.
Imports System.Diagnostics

Namespace Microsoft.DirectX.AudioVideoPlayback

    Public Class Video
        Implements IDisposable

        Private ReadOnly clock As New Stopwatch
        Private startPosition As Double
        Private length As Double
        Private ended As Boolean
        Private WithEvents ticker As System.Windows.Forms.Timer

        Public Event Ending As EventHandler
        Public Property Owner As Control

        Public Sub New(fileName As String)
            Me.New(fileName, False)
        End Sub

        ''' <summary>Opens the file (a missing file raises FileNotFoundException). The timer that raises
        ''' Ending runs on the thread that made the Video.</summary>
        Public Sub New(fileName As String, autoRun As Boolean)
            ticker = New System.Windows.Forms.Timer With {.Interval = 50}
            Open(fileName, autoRun)
        End Sub

        Public Sub Open(fileName As String, autoRun As Boolean)
            [Stop]()
            length = ReadDuration(fileName)
            If autoRun Then Play()
        End Sub

        ' AVI: dwMicroSecPerFrame * dwTotalFrames of the 'avih' header; 0 when the file doesn't say.
        Private Shared Function ReadDuration(fileName As String) As Double
            Dim head(4095) As Byte, n As Integer
            Using fs = File.OpenRead(fileName)
                n = fs.Read(head, 0, head.Length)
            End Using
            If n < 12 OrElse Text.Encoding.ASCII.GetString(head, 8, 4) <> "AVI " Then Return 0
            For i = 12 To n - 28
                If head(i) = AscW("a"c) AndAlso Text.Encoding.ASCII.GetString(head, i, 4) = "avih" Then
                    Return CDbl(BitConverter.ToUInt32(head, i + 8)) * BitConverter.ToUInt32(head, i + 24) / 1000000.0
                End If
            Next
            Return 0
        End Function

        Public ReadOnly Property Duration As Double
            Get
                Return length
            End Get
        End Property

        ''' <summary>Seconds from the start, moving by the clock while playing.</summary>
        Public Property CurrentPosition As Double
            Get
                CheckEnd()
                Return Math.Min(startPosition + clock.Elapsed.TotalSeconds, length)
            End Get
            Set(value As Double)
                startPosition = Math.Max(0, Math.Min(value, length))
                If clock.IsRunning Then clock.Restart() Else clock.Reset()
                ended = False
            End Set
        End Property

        Public Sub Play()
            ended = False
            clock.Start()
            ticker.Start()
        End Sub

        Public Sub Pause()
            startPosition = CurrentPosition
            clock.Reset()
            ticker.Stop()
        End Sub

        Public Sub [Stop]()
            clock.Reset()
            startPosition = 0
            ticker.Stop()
        End Sub

        Private Sub CheckEnd()
            If ended OrElse Not clock.IsRunning OrElse startPosition + clock.Elapsed.TotalSeconds < length Then Return
            ended = True
            startPosition = length
            clock.Reset()
            ticker.Stop()
            RaiseEvent Ending(Me, EventArgs.Empty)
        End Sub

        Private Sub ticker_Tick(sender As Object, e As EventArgs) Handles ticker.Tick
            CheckEnd()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            ticker.Dispose()
        End Sub
    End Class
End Namespace
