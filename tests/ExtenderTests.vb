Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>The extender (src/mainform.GameExtender.vb) of RalveRix.exe run with [RalveRixTender] settings, asked over 127.0.0.1.</summary>
Public Class ExtenderTests
    Private Shared Function Ask(port As Integer, request As String) As Byte()
        Using client As New TcpClient("127.0.0.1", port), reply As New MemoryStream()
            Dim stream = client.GetStream()
            Dim bytes = Encoding.ASCII.GetBytes(request)
            stream.Write(bytes, 0, bytes.Length)
            stream.CopyTo(reply)
            Return reply.ToArray()
        End Using
    End Function

    Private Shared Function HeaderAndBody(reply As Byte(), ByRef body As Byte()) As String
        Dim text = Encoding.ASCII.GetString(reply)
        Dim at = text.IndexOf(vbCrLf & vbCrLf)
        Assert.True(at > 0, "no HTTP header in the reply: " & text)
        body = reply.Skip(at + 4).ToArray()
        Return text.Substring(0, at + 2)
    End Function

    <Fact> Public Sub AnswersThePageAndThePictureInTheSizeAskedWithoutHeaderForJusti()
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim dir = Copy("Extender", "DisableMAME=True" & vbCrLf & "[RalveRixTender]" & vbCrLf & "ENABLED=True" & vbCrLf & "IPADDRESS=127.0.0.1" & vbCrLf & "port=" & port & vbCrLf)
        Dim app = Start(dir, "-quick")
        Try
            ' Unregistered, the server answers for 30 seconds from its start, while the nag screen shows.
            Dim logFile = Path.Combine(dir, "LOG", "Extenderlog.txt")
            Dim clock = Stopwatch.StartNew()
            While Not (File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains("Initialization success")) AndAlso clock.Elapsed.TotalSeconds < 60 AndAlso Not app.HasExited
                Threading.Thread.Sleep(200)
            End While
            Assert.False(app.HasExited)

            Dim body As Byte() = Nothing
            Dim header = HeaderAndBody(Ask(port, "GET / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf), body)
            Dim page = File.ReadAllBytes(Path.Combine(dir, "DATA", "GX.htm"))
            Assert.Equal("HTTP/1.1 200 OK" & vbCrLf & "Server: RalveRix" & vbCrLf & "Content-Type: text/html" & vbCrLf & "Accept-Ranges: bytes" & vbCrLf & "Content-Length: " & page.Length & vbCrLf, header)
            Assert.Equal(page, body)
            Assert.Contains("<img src=""getimage"">", Encoding.ASCII.GetString(page))

            header = HeaderAndBody(Ask(port, "GET /getimagegxre320|200endre HTTP/1.1" & vbCrLf & vbCrLf), body)
            Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, header)
            Assert.Contains("Content-Type: image/png" & vbCrLf & "Accept-Ranges: bytes" & vbCrLf & "Content-Length: " & body.Length & vbCrLf, header)
            Assert.Equal(body, File.ReadAllBytes(Path.Combine(dir, "DATA", "GX.png")))
            Using picture = Image.FromStream(New MemoryStream(body))
                Assert.Equal(New Size(320, 200), picture.Size)
            End Using

            ' justi: the PNG alone; a width beyond the screen is cut to the screen's; no size asked: 760 x 530.
            Dim reply = Ask(port, "GET /getimage?justi&gxre5000|90endre HTTP/1.1" & vbCrLf & vbCrLf)
            Using picture = Image.FromStream(New MemoryStream(reply))
                Assert.Equal(New Size(SystemInformation.VirtualScreen.Width, 90), picture.Size)
            End Using
            Using picture = Image.FromStream(New MemoryStream(Ask(port, "GET /getimage?justi HTTP/1.0" & vbCrLf & vbCrLf)))
                Assert.Equal(New Size(760, 530), picture.Size)
            End Using
            Assert.Contains("First Connection handling Success", File.ReadAllText(logFile))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
