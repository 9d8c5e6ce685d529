Imports System.Diagnostics
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>News feeds and web pages, run as their user runs them; feeds and pages served from 127.0.0.1.</summary>
Public Class NewsTests
    Private ReadOnly dir As String = Copy("News", "DisableMAME=True" & vbCrLf)
    Private ReadOnly asked As New List(Of String), pages As New Dictionary(Of String, String)
    Private app As Process, window As String, lastTitle As String

    Private Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' Serves the pages at http://127.0.0.1:port/name and notes each path asked for.
    Private Function Serve() As String
        Dim port = FreePort(), listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Threading.Thread(
            Sub()
                While True
                    Dim ctx = listener.GetContext(), name = ctx.Request.Url.AbsolutePath
                    SyncLock asked
                        asked.Add(name)
                    End SyncLock
                    Dim body = Text.Encoding.UTF8.GetBytes(If(pages.ContainsKey(name), pages(name), ""))
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                End While
            End Sub) With {.IsBackground = True}
        t.Start()
        Return "http://127.0.0.1:" & port & "/"
    End Function

    ' Starts the copy of the program with the given settings added; waits for the start page.
    Private Sub Start(settings As String)
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), settings)
        app = ProgramRun.Start(dir, "-quick")
        Assert.True(Until("^RalveRix\|Start\.\.\|Multimedia\|", 120), lastTitle)
    End Sub

    ' Waits until the program's window title (RalveRix|page|item|…) matches.
    Private Function Until(pattern As String, Optional seconds As Integer = 20) As Boolean
        Dim clock = Stopwatch.StartNew()
        While clock.Elapsed.TotalSeconds < seconds AndAlso Not app.HasExited
            If window Is Nothing Then window = ProgramRun.Window("^RalveRix\|")
            lastTitle = Title(window)
            If Regex.IsMatch(lastTitle, pattern) Then Return True
            Threading.Thread.Sleep(500)
        End While
        Return False
    End Function

    ' Whether a shown window holds the text (the browser stand-in shows a page's text) and the screen shows it (not black).
    Private Function PageShown(text As String, shown As Boolean) As Boolean
        For i = 1 To 20
            If (Run("xdotool", "search --onlyvisible --name """ & text & """").Trim() <> "" AndAlso ScreenPixel(500, 400) <> 0) = shown Then Return True
            Threading.Thread.Sleep(500)
        Next
        Return False
    End Function

    ' The colour the screen shows at a point (the page, not the DirectDraw screen drawn over it).
    Private Shared Function ScreenPixel(x As Integer, y As Integer) As Integer
        Using bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
            g.CopyFromScreen(x, y, 0, 0, New Size(1, 1))
            Return bmp.GetPixel(0, 0).ToArgb() And &HFFFFFF
        End Using
    End Function

    <Fact> Public Sub NewsListsFeedsThenItemsThenOpensAnItemsPageAndBackReturns()
        Dim web = Serve()
        pages("/a.xml") = "<?xml version=""1.0""?><rss version=""2.0""><channel><title>A News</title>" &
            "<item><title>First story</title><link>" & web & "1.html</link><description>Its &lt;b&gt;own&lt;/b&gt; text.</description></item></channel></rss>"
        pages("/c.xml") = "<?xml version=""1.0""?><rss version=""2.0""><channel><title>C Empty</title></channel></rss>"
        pages("/1.html") = "<html><body><h1>Story page 1</h1><p>Its text.</p></body></html>"
        Dim rdf = Path.Combine(dir, "b.rdf")
        File.WriteAllText(rdf, "<?xml version=""1.0""?><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"" xmlns=""http://purl.org/rss/1.0/"">" &
            "<channel><title>B News</title></channel><item><title>RDF story</title><link>" & web & "3.html</link></item></rdf:RDF>")
        Try
            Start("[News]" & vbCrLf & "URL_1=" & web & "a.xml" & vbCrLf & "URL_2=" & rdf & vbCrLf & "URL_3=" & web & "c.xml" & vbCrLf &
                  "URL_4=http://127.0.0.1:" & FreePort() & "/gone.xml" & vbCrLf)
            Press(window, "Down", "Down", "Return")
            Assert.True(Until("^RalveRix\|News\|A News\|"), lastTitle)
            Press(window, "Down")
            Assert.True(Until("\|News\|B News\|"), lastTitle)
            ' The feed that can't be reached is left out: C is the last row.
            Press(window, "Down", "Down")
            Assert.True(Until("\|News\|C Empty\|"), lastTitle)
            Press(window, "Return")
            Assert.True(Until("\|News\|- NO NEWS FOUND -\|"), lastTitle)
            Press(window, "BackSpace", "Up", "Up", "Return")
            Assert.True(Until("\|News\|First story *\|"), lastTitle)
            ' The item's text, with what stands before its first tag.
            Press(window, "Down")
            Assert.True(Until("\|News\|Its own text\.\|"), lastTitle)
            Press(window, "Up")
            Press(window, "Return")
            Assert.True(PageShown("Story page 1", True))
            SyncLock asked
                Assert.Contains("/1.html", asked)
            End SyncLock
            Press(window, "BackSpace")
            Assert.True(PageShown("Story page 1", False))
            Assert.True(Until("\|News\|First story *\|"), lastTitle)
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    <Fact> Public Sub HtmlApplicationRowOpensItsPageAndEscapeReturns()
        Dim page = Path.Combine(dir, "app.html")
        File.WriteAllText(page, "<html><body><h1>An app page</h1></body></html>")
        Try
            Start("[HTMLApplications]" & vbCrLf & "UseHTMLApps=True" & vbCrLf & "Enabled_1=True" & vbCrLf & "Name_1=Local App" & vbCrLf & "URL_1=" & page & vbCrLf)
            Press(window, "Down", "Return")
            Assert.True(Until("^RalveRix\|Games & Apps\|Themes\|"), lastTitle)
            Press(window, "Down", "Down")
            Assert.True(Until("\|Games & Apps\|Local App\|"), lastTitle)
            Press(window, "Return")
            Assert.True(PageShown("An app page", True))
            ' Keys on the page are read through the key state (GetAsyncKeyState): Escape goes back.
            Press(window, "Escape")
            Assert.True(PageShown("An app page", False))
            Assert.True(Until("\|Games & Apps\|Local App\|"), lastTitle)
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
