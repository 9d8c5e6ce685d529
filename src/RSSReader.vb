' Parses an RSS 2.0 or RDF feed into an XmlDocument and then into a DataSet with three tables:
' channel, image and items. The feed can be given as XML text or as a location to load. Load is
' the only entry point: it fills the private fields and then calls LoadDataSet, which reads the
' parsed document, so the getters only return useful data after a Load that returned True. When
' loading from a location, the document is saved to DATA\tmp.xml under the startup path and read
' back as text. That text is trimmed after the closing rss tag and stripped of comment blocks,
' then parsed again.
Imports System.Xml
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Data.DataColumn
Imports System.Data.DataSet
Imports System.Data.DataTable
Imports System.Data.DataRow
Imports System.Text.UTF8Encoding

Public Class RSSReader

        Dim url_ As String ' url or xml text of the rss, filled in Load
        Dim isRSS2 As Boolean ' indicates if the rss is already in rss2.0 format, or RDF
        Dim xml As XmlDocument ' The XMLDocument that results from selecting a feed link
        Dim xmlstring As String ' the XML string
        ''' <summary>
        ''' Rebuilt by each LoadDataSet call. If a later Load fails, this can still hold an earlier
        ''' feed's tables while xml already refers to a new document object.
        ''' </summary>
        Dim ds As DataSet ' The Dataset containing the xml info

        Public Sub New()

        End Sub

    ''' <summary>
    ''' Returns False on any exception from loading, the temp file round trip or parsing, and True
    ''' once the DataSet is built. Errors inside the On Error sections of LoadDataSet never reach
    ''' here.
    ''' </summary>
    Public Function Load(ByVal URL As String, ByVal IsString As Boolean) As Boolean

        Try
            url_ = URL
            xml = New XmlDocument
            ' With no resolver, DTDs and external entities named in the feed are not fetched.
            xml.XmlResolver = Nothing
            If IsString Then
                ' RSS 2.0 is detected only by a lowercased closing rss tag found past the first
                ' two characters; anything else is read the RDF way by LoadDataSet.
                If URL.ToLower.IndexOf("</rss>") > 1 Then
                    isRSS2 = True
                Else
                    isRSS2 = False
                End If
                xmlstring = URL
                ' Text input is parsed as given, without the truncation and comment stripping done
                ' on the other path.
                xml.LoadXml(URL)
            Else
                xml.Load(URL)
                ' The DATA folder must already exist, or Save throws and Load returns False.
                xml.Save(Application.StartupPath & "\DATA\tmp.xml")
                Dim sr As StreamReader
                sr = File.OpenText(Application.StartupPath & "\DATA\tmp.xml")
                Dim sload As String
                sload = sr.ReadToEnd()
                sr.Close()
                If sload.ToLower.IndexOf("</rss>") > 1 Then
                    isRSS2 = True
                    ' Keeps the text through the closing tag. If "</rss>" starts at 1-based
                    ' position 100, Mid keeps 105 characters, ending on its final ">", so anything
                    ' after the root is dropped.
                    sload = Mid(sload, 1, InStr(LCase(sload), "</rss>") + 5)
                Else
                    isRSS2 = False
                End If
                Dim xx, yy As Integer
                yy = 1
                ' Cuts out one comment block per pass, from the first "<!--" to just past the
                ' first "-->". Stops when none is left or after 200 removals.
                Do
                    xx = InStr(sload, "<!--")
                    Dim endx As Integer
                    endx = InStr(sload, "-->") + 3
                    If xx <= 0 Then Exit Do
                    sload = Mid(sload, 1, xx - 1) & Mid(sload, endx)
                    yy += 1
                    If yy > 200 Then Exit Do
                Loop
                ' xmlstring holds the cleaned text that is parsed next, not the raw saved file.
                xmlstring = sload
                xml.LoadXml(sload)
            End If
            LoadDataSet()

        Catch e As Exception
            Return False
        End Try

        Return True

    End Function

        Public Function GetXmlDocument() As XmlDocument
            Return xml
        End Function
        Public Function GetXmlString() As String
            Return xmlstring
        End Function


        Public Function GetDataSet() As DataSet
            Return ds
        End Function

        ''' <summary>
        ''' Adds the tables in the order channel, image, items, so they sit at indices 0, 1 and 2 of
        ''' ds. Every column is a string; a value the feed lacks stays DBNull unless a fallback text
        ''' is set.
        ''' </summary>
        Private Sub LoadDataSet()


            ds = New DataSet

            Dim tbl As DataTable
            Dim row As DataRow
            Dim col As DataColumn

            Dim root As XmlNode

            'construct channel table
            tbl = New DataTable("channel")

            col = New DataColumn("title", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("link", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("description", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("lastBuildDate", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("ttl", Type.GetType("System.String"))
            tbl.Columns.Add(col)

            row = tbl.NewRow
            ' For both formats the root element is LastChild, and channel is its child. This runs
            ' before any error handler, so an exception here propagates to Load.
            root = xml.LastChild.Item("channel")

            ' ignore error if title body is not present
            On Error Resume Next
            row(0) = root.Item("title").InnerText
            row(1) = root.Item("link").InnerText
            row(2) = root.Item("description").InnerText
            row(3) = root.Item("lastBuildDate").InnerText
            row(4) = root.Item("ttl").InnerText
            On Error GoTo 0

            tbl.Rows.Add(row)

            'make channel table accessable from outside
            ds.Tables.Add(tbl)

            'construct image table
            tbl = New DataTable("image")

            col = New DataColumn("title", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("width", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("height", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("link", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("url", Type.GetType("System.String"))
            tbl.Columns.Add(col)

            row = tbl.NewRow

            ' ignore error if title body is not present
            On Error Resume Next
            ' A feed without an image element still yields one image row, all DBNull.
            row(0) = root.Item("image").Item("title").InnerText
            row(1) = root.Item("image").Item("width").InnerText
            row(2) = root.Item("image").Item("height").InnerText
            row(3) = root.Item("image").Item("link").InnerText
            row(4) = root.Item("image").Item("url").InnerText
            On Error GoTo 0

            tbl.Rows.Add(row)

            'make image table accessable from outside
            ds.Tables.Add(tbl)

            'construct table containing all items
            tbl = New DataTable("items")

            col = New DataColumn("title", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("link", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("guid", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("guid_isPermaLink", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("pubDate", Type.GetType("System.String"))
            tbl.Columns.Add(col)
            col = New DataColumn("description", Type.GetType("System.String"))
            tbl.Columns.Add(col)

            'iterate trough all items
            If isRSS2 Then
                ' In RSS 2.0 items are children of channel; the name check skips the other
                ' children.
                For Each node As XmlNode In xml.LastChild.Item("channel").ChildNodes
                    Dim xx As New XmlConvert
                    If node.Name = "item" Then
                        row = tbl.NewRow
                        ' Clears any error left from the previous item, so the Err.Number checks
                        ' react only to this item.
                        Err.Clear()
                        'ignore error if title body is not present
                        On Error Resume Next
                        ' DecodeName turns _xHHHH_ escape sequences back into characters. A
                        ' missing title throws and is replaced below with No Title.
                        row(0) = XmlConvert.DecodeName(node.Item("title").InnerText)
                        If Err.Number Then
                            Err.Clear()
                            row(0) = "No Title"
                        End If
                        row(1) = node.Item("link").InnerText
                        If Err.Number Then
                            Err.Clear()
                            row(1) = "||TEXT||"
                        End If
                        row(2) = node.Item("guid").InnerText
                        ' isPermaLink is read from the guid's first attribute, whatever its name.
                        ' A guid without attributes leaves the cell DBNull.
                        row(3) = node.Item("guid").Attributes(0).Value
                        row(4) = node.Item("pubDate").InnerText
                        ' Cleared again so that a missing guid or pubDate does not trigger the
                        ' description fallback.
                        Err.Clear()
                        row(5) = XmlConvert.DecodeName(node.Item("description").InnerText)
                        If Err.Number Then
                            Err.Clear()
                            row(5) = "No Description"
                        End If
                        On Error GoTo 0

                        tbl.Rows.Add(row)
                    End If
                Next
            Else

                ' In RDF the items are siblings of channel under the root, found by the exact
                ' prefixed name rdf:RDF. If that root is absent, this throws outside any handler
                ' and Load returns False.
                For Each node As XmlNode In xml.Item("rdf:RDF").ChildNodes
                    Dim xx As New XmlConvert
                    If node.Name = "item" Then
                        row = tbl.NewRow
                        ' ignore error if title body is not present
                        On Error Resume Next
                        row(0) = XmlConvert.DecodeName(node.Item("title").InnerText)
                        row(1) = node.Item("link").InnerText
                        row(2) = node.Item("guid").InnerText
                        row(3) = node.Item("guid").Attributes(0).Value
                        row(4) = node.Item("pubDate").InnerText
                        row(5) = XmlConvert.DecodeName(node.Item("description").InnerText)
                        On Error GoTo 0

                        tbl.Rows.Add(row)
                    End If
                Next

            End If

            'make items table accessable from outside
            ds.Tables.Add(tbl)

        End Sub


    End Class
