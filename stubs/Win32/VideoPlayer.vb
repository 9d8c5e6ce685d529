' Stand-in for the native video players (PlayVideoBak.dll behind Functions2, the MNG player behind
' Functions): a plain renderer. A file opens if it exists, its size and length come from its AVI
' ('avih') or MNG (MHDR) header, playing follows the clock, and each frame is a dark panel with the
' file name and the time. One instance per player.
Namespace StandIn
    Public Class VideoPlayer
        ''' <summary>Used when the file's header gives no size or length.</summary>
        Public Shared ReadOnly DefaultSize As New Size(320, 240)
        Public Shared ReadOnly DefaultLength As TimeSpan = TimeSpan.FromSeconds(10)
        Private Shared ReadOnly captionFont As New Font(FontFamily.GenericSansSerif, 10)

        Private fileName As String
        Private frameSize As Size
        Private length As TimeSpan
        Private started As Boolean
        Private ReadOnly clock As New Diagnostics.Stopwatch

        Public Function InitializeVideoPlayer() As Integer
            Return Reset()
        End Function

        Public Function UninitializeVideoPlayer() As Integer
            Return Reset()
        End Function

        Private Function Reset() As Integer
            fileName = Nothing : started = False : clock.Reset()
            Return 0
        End Function

        ''' <summary>0 when the file exists and is taken, 1 otherwise.</summary>
        Public Function OpenVideo(ByVal name As String) As Integer
            Reset()
            If String.IsNullOrEmpty(name) OrElse Not File.Exists(name) Then Return 1
            frameSize = DefaultSize : length = DefaultLength
            Try
                ReadHeader(name)
            Catch ex As IOException
            End Try
            fileName = name
            Return 0
        End Function

        Private Sub ReadHeader(ByVal name As String)
            Using s As FileStream = File.OpenRead(name)
                Dim head(4095) As Byte
                Dim n As Integer = s.Read(head, 0, head.Length)
                If n >= 12 AndAlso Text.Encoding.ASCII.GetString(head, 0, 4) = "RIFF" Then
                    Dim at As Integer = Text.Encoding.ASCII.GetString(head, 0, n).IndexOf("avih")
                    If at < 0 OrElse at + 48 > n Then Return
                    Dim usPerFrame As Long = BitConverter.ToUInt32(head, at + 8)
                    Dim frames As Long = BitConverter.ToUInt32(head, at + 24)
                    Take(BitConverter.ToInt32(head, at + 40), BitConverter.ToInt32(head, at + 44), usPerFrame * frames / 1000000.0)
                ElseIf n >= 40 AndAlso head(0) = &H8A AndAlso head(1) = AscW("M"c) AndAlso Text.Encoding.ASCII.GetString(head, 12, 4) = "MHDR" Then
                    Dim ticks As Long = BigEndian(head, 24), playTime As Long = BigEndian(head, 36)
                    If ticks > 0 AndAlso playTime = 0 Then playTime = CountFrames(s)
                    Take(CInt(BigEndian(head, 16)), CInt(BigEndian(head, 20)), If(ticks > 0, playTime / ticks, 0))
                End If
            End Using
        End Sub

        Private Sub Take(ByVal w As Integer, ByVal h As Integer, ByVal seconds As Double)
            If w > 0 AndAlso h > 0 Then frameSize = New Size(w, h)
            If seconds > 0 Then length = TimeSpan.FromSeconds(seconds)
        End Sub

        Private Shared Function BigEndian(ByVal b As Byte(), ByVal i As Integer) As Long
            Return (CLng(b(i)) << 24) Or (CLng(b(i + 1)) << 16) Or (CLng(b(i + 2)) << 8) Or b(i + 3)
        End Function

        ''' <summary>MNG frames (embedded PNG IHDR chunks), when MHDR leaves the play time out.</summary>
        Private Shared Function CountFrames(ByVal s As FileStream) As Long
            Dim count As Long = 0, chunk(7) As Byte
            s.Position = 8
            While s.Read(chunk, 0, 8) = 8
                If Text.Encoding.ASCII.GetString(chunk, 4, 4) = "IHDR" Then count += 1
                s.Position += BigEndian(chunk, 0) + 4
            End While
            Return count
        End Function

        Private ReadOnly Property Complete As Boolean
            Get
                Return started AndAlso clock.Elapsed >= length
            End Get
        End Property

        ''' <summary>Starts from the beginning, or resumes a paused video.</summary>
        Public Function StartVideo() As Integer
            If fileName Is Nothing Then Return 1
            If Not started OrElse Complete Then clock.Reset()
            started = True
            clock.Start()
            Return 0
        End Function

        Public Function PlayVideo() As Integer
            Return StartVideo()
        End Function

        Public Function PauseVideo() As Integer
            clock.Stop()
            Return 0
        End Function

        Public Function StopVideo() As Integer
            started = False
            clock.Reset()
            Return 0
        End Function

        Public Function IsPlaying() As Integer
            Return If(started AndAlso clock.IsRunning AndAlso Not Complete, 1, 0)
        End Function

        Public Function VideoComplete() As Integer
            Return If(Complete, 1, 0)
        End Function

        Public Function GetVideoSize() As Size
            Return If(fileName Is Nothing, Size.Empty, frameSize)
        End Function

        ''' <summary>Draws the current frame over width x height of hdc; alpha 0 is opaque.</summary>
        Public Function DrawNewFrame(ByVal hdc As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal alpha As Byte) As Integer
            If fileName Is Nothing OrElse hdc = IntPtr.Zero Then Return 1
            Dim a As Integer = If(alpha = 0, 255, alpha)
            Dim at As TimeSpan = If(clock.Elapsed > length, length, clock.Elapsed)
            Using g As Graphics = Graphics.FromHdc(hdc), back As New SolidBrush(Color.FromArgb(a, 16, 16, 24)), fore As New SolidBrush(Color.FromArgb(a, Color.White))
                g.FillRectangle(back, 0, 0, width, height)
                g.DrawString(fileName.Substring(fileName.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1) & vbCrLf & at.ToString("mm\:ss") & " / " & length.ToString("mm\:ss"), captionFont, fore, 4, 4)
            End Using
            Return 0
        End Function

        ''' <summary>The native decoding thread: nothing to run here.</summary>
        Public Function ThreadRun(ByVal run As Integer) As Integer
            Return 0
        End Function

        Public Function Update() As Integer
            Return 0
        End Function
    End Class
End Namespace
