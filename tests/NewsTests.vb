Imports System.Diagnostics
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>News feeds and web pages (jobs J19, J20), run as their user runs them; feeds and pages served from 127.0.0.1.</summary>
Public Class NewsTests
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RalveRixNews" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly asked As New List(Of String), pages As New Dictionary(Of String, String)
    Private app As Process, window As String, title As String

    Private Shared Function Run(file As String, args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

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

    ' Starts a copy of the built program with the shipped settings plus the given ones; waits for the start page.
    Private Sub Start(settings As String)
        Dim built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin"))
        Run("cp", "-r """ & built & "/."" """ & dir & """")
        File.WriteAllText(Path.Combine(dir, "RalveRix.ini"), "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf &
                          "YRESOLUTION=768" & vbCrLf & "DisableMAME=True" & vbCrLf & settings)
        ' A second copy of the program does not start: an earlier one (or its cover) ends first.
        Dim clock = Stopwatch.StartNew()
        While Process.GetProcessesByName("RalveRix").Length > 0 AndAlso clock.Elapsed.TotalSeconds < 30
            Threading.Thread.Sleep(500)
        End While
        Dim info As New ProcessStartInfo(Path.Combine(dir, "RalveRix"), "RalveRix.exe -quick") With {.UseShellExecute = False, .WorkingDirectory = dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        app = Process.Start(info)
        Assert.True(Until("^RalveRix\|Start\.\.\|Multimedia\|", 120), title)
    End Sub

    ' Ends the program and its cover (hideos.exe, also named RalveRix), both started from this test's folder.
    Private Sub [Stop]()
        For Each p In Process.GetProcessesByName("RalveRix")
            Try
                If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(dir) Then p.Kill()
            Catch
            End Try
        Next
    End Sub

    ' Waits until the program's window title (RalveRix|page|item|…) matches.
    Private Function Until(pattern As String, Optional seconds As Integer = 20) As Boolean
        Dim clock = Stopwatch.StartNew()
        While clock.Elapsed.TotalSeconds < seconds AndAlso Not app.HasExited
            If window Is Nothing Then window = Run("xdotool", "search --name ""^RalveRix\|""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            If window IsNot Nothing Then title = Run("xdotool", "getwindowname " & window)
            If title IsNot Nothing AndAlso Regex.IsMatch(title, pattern) Then Return True
            Threading.Thread.Sleep(500)
        End While
        Return False
    End Function

    Private Sub Keys(ParamArray names As String())
        For Each k In names
            Run("xdotool", "key --window " & window & " " & k)
            Threading.Thread.Sleep(1200)
        Next
    End Sub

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
            "<item><title>First story</title><link>" & web & "1.html</link><description>One.</description></item></channel></rss>"
        pages("/c.xml") = "<?xml version=""1.0""?><rss version=""2.0""><channel><title>C Empty</title></channel></rss>"
        pages("/1.html") = "<html><body><h1>Story page 1</h1><p>Its text.</p></body></html>"
        Dim rdf = Path.Combine(dir, "b.rdf")
        File.WriteAllText(rdf, "<?xml version=""1.0""?><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"" xmlns=""http://purl.org/rss/1.0/"">" &
            "<channel><title>B News</title></channel><item><title>RDF story</title><link>" & web & "3.html</link></item></rdf:RDF>")
        Try
            Start("[News]" & vbCrLf & "URL_1=" & web & "a.xml" & vbCrLf & "URL_2=" & rdf & vbCrLf & "URL_3=" & web & "c.xml" & vbCrLf &
                  "URL_4=http://127.0.0.1:" & FreePort() & "/gone.xml" & vbCrLf)
            Keys("Down", "Down", "Return")
            Assert.True(Until("^RalveRix\|News\|A News\|"), title)
            Keys("Down")
            Assert.True(Until("\|News\|B News\|"), title)
            ' The feed that can't be reached is left out: C is the last row.
            Keys("Down", "Down")
            Assert.True(Until("\|News\|C Empty\|"), title)
            Keys("Return")
            Assert.True(Until("\|News\|- NO NEWS FOUND -\|"), title)
            Keys("BackSpace", "Up", "Up", "Return")
            Assert.True(Until("\|News\|First story *\|"), title)
            Keys("Return")
            Assert.True(PageShown("Story page 1", True))
            SyncLock asked
                Assert.Contains("/1.html", asked)
            End SyncLock
            Keys("BackSpace")
            Assert.True(PageShown("Story page 1", False))
            Assert.True(Until("\|News\|First story *\|"), title)
        Finally
            [Stop]()
        End Try
    End Sub

    <Fact> Public Sub HtmlApplicationRowOpensItsPageAndEscapeReturns()
        Dim page = Path.Combine(dir, "app.html")
        File.WriteAllText(page, "<html><body><h1>An app page</h1></body></html>")
        Try
            Start("[HTMLApplications]" & vbCrLf & "UseHTMLApps=True" & vbCrLf & "Enabled_1=True" & vbCrLf & "Name_1=Local App" & vbCrLf & "URL_1=" & page & vbCrLf)
            Keys("Down", "Return")
            Assert.True(Until("^RalveRix\|Games & Apps\|Themes\|"), title)
            Keys("Down", "Down")
            Assert.True(Until("\|Games & Apps\|Local App\|"), title)
            Keys("Return")
            Assert.True(PageShown("An app page", True))
            ' Keys on the page are read through the key state (GetAsyncKeyState): Escape goes back.
            Keys("Escape")
            Assert.True(PageShown("An app page", False))
            Assert.True(Until("\|Games & Apps\|Local App\|"), title)
        Finally
            [Stop]()
        End Try
    End Sub
End Class
