Imports RalveRix.RalveRix

' Tests share global state (held keys, the BASS device, message loops of Mono's WinForms): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RSSReaderTests
    Private Shared Function Titles(r As RSSReader) As String
        Dim t As New List(Of String)
        For Each row As DataRow In r.GetDataSet().Tables("items").Rows
            t.Add(CStr(row("title")) & "|" & CStr(row("link")))
        Next
        Return String.Join(";", t)
    End Function

    <Fact> Public Sub LocalRss2FileLoadsItemsInOrder()
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "DATA"))
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, "<?xml version=""1.0""?><rss version=""2.0""><channel><title>T</title>" &
            "<item><title>One</title><link>http://127.0.0.1/1</link><description>a</description></item>" &
            "<!-- a comment --><item><title>Two</title><link>http://127.0.0.1/2</link></item></channel></rss>")
        Dim r As New RSSReader
        Assert.True(r.Load(f, False))
        Assert.Equal("One|http://127.0.0.1/1;Two|http://127.0.0.1/2", Titles(r))
    End Sub

    <Fact> Public Sub RdfStringLoadsItemsAndBrokenXmlFails()
        Dim r As New RSSReader
        Assert.True(r.Load("<?xml version=""1.0""?><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"" xmlns=""http://purl.org/rss/1.0/"">" &
            "<channel><title>R</title></channel><item><title>First</title><link>http://127.0.0.1/f</link></item></rdf:RDF>", True))
        Assert.Equal("First|http://127.0.0.1/f", Titles(r))
        Assert.False(New RSSReader().Load("this is not xml", True))
    End Sub
End Class
