' Builds the news list from up to 100 RSS feed URLs in the ini file's news section, filling
' gamelist with each feed's channel title, description and build date before sorting. Feed XML is
' cached in XMLFeedStrings by ini number and reused within the same clock hour. StripHTML removes
' tags and entities from text.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region "Media Collections"


    Public Sub LoadNewsRoot()

        'clear gamelistview and list
        ClearGameList()

        Dim XMLFeed As Data.DataSet
        Dim newscount As Integer
        ' Slots fill from 1 and advance only on a successful load, so failed feeds leave no gaps
        ' in gamelist.
        Dim curnewsitem As Integer = 1

        'reset cache if old
        If newscachehour <> Hour(Now) Then
            ' A change of clock hour forces every feed to be downloaded again from its URL.
            newsfeedscached = False
        End If

        'load multiple feeds
        For newscount = 1 To 100
            'check if feed enabled
            If iniReadString("news", "URL_" & Replace(Str(newscount), " ", ""), "") <> "" Then
                Dim RSSOK As Boolean
                'open feed
                Dim objRSSGetter As New RSSReader

                'is feed cached?
                If newsfeedscached = False Then
                    RSSOK = objRSSGetter.Load(iniReadString("news", "URL_" & Replace(Str(newscount), " ", ""), ""), False)
                Else
                    ' The cache is indexed by the ini number, not the list slot, so feed 3 reuses
                    ' XMLFeedStrings(3) even if feed 2 failed.
                    RSSOK = objRSSGetter.Load(XMLFeedStrings(newscount), True)
                End If

                If RSSOK Then
                    XMLFeed = New DataSet

                    'read feed data
                    XMLFeed = objRSSGetter.GetDataSet

                    'copy info to gamelist
                    gamelist(curnewsitem).RomName = iniReadString("news", "URL_" & Replace(Str(newscount), " ", ""), "")
                    gamelist(curnewsitem).GameInfo = objRSSGetter.GetXmlString
                    ' This expects a channel table with at least one row.
                    gamelist(curnewsitem).GameName = XMLFeed.Tables("channel").Rows(0).Item("title").ToString
                    gamelist(curnewsitem).Category = XMLFeed.Tables("channel").Rows(0).Item("description").ToString
                    gamelist(curnewsitem).Year = XMLFeed.Tables("channel").Rows(0).Item("lastbuilddate").ToString

                    'update cache
                    gamelist(curnewsitem).RomName = objRSSGetter.GetXmlString
                    XMLFeedStrings(newscount) = objRSSGetter.GetXmlString

                    'set max games
                    maxgames = curnewsitem
                    curnewsitem += 1
                End If
            End If
        Next

        'set hour feeds cached
        If newsfeedscached = False Then
            ' Only a fresh download stamps the hour, so cached reloads never extend the cache's
            ' lifetime.
            newscachehour = Hour(Now)
        End If

        newsfeedscached = True

        ' An empty first slot means no feed loaded, so one placeholder entry carries the message.
        If gamelist(1).RomName = "" Then
            gamelist(1).RomName = ""
            gamelist(1).GameName = LangText.NoNewsFound
            'add no data string
            maxgames = 1
        End If

        'sort gamelist
        sorgamelist()

    End Sub

    ''' <summary>
    ''' Walks the text one character at a time. A &lt; opens a tag and a &amp; opens an entity, and
    ''' these characters are dropped up to the closing character. A finished tag found, ignoring
    ''' case, in LineBreaksStr adds a line break. Text after a tag found in ExcludeStr is dropped
    ''' until the next tag, so "&lt;b&gt;Hi&lt;/b&gt;" with empty lists gives "Hi".
    ''' </summary>
    Private Function StripHTML(ByVal Source As String, ByVal ExcludeStr As String, ByVal LineBreaksStr As String) As String
        Dim StartPos As Integer
        Dim EndPos As String
        Dim Chr As String
        Dim Excluding As String
        Dim ExcludeList As String
        Dim LoopPos As Integer
        Dim LineBreaks As String
        Dim CheckingText As Boolean
        Dim LastExclude As String
        Dim TempCont As String

        TempCont = Source
        ExcludeList = ExcludeStr
        LoopPos = Len(TempCont)
        LineBreaks = LineBreaksStr
        For LoopPos = 1 To LoopPos
            Chr = Mid(TempCont, LoopPos, 1)

            'Check for end of current exclude
            If CheckingText Then
                Excluding = Excluding & Chr
                If UCase(Chr) = UCase(EndPos) Then
                    CheckingText = False
                    If InStr(UCase(LineBreaks), UCase(Excluding)) > 0 Then
                        StripHTML = StripHTML & vbCrLf

                    End If
                End If
            Else

                'Check for start of new Exclude
                If InStr(UCase("<&"), UCase(Chr)) > 0 Then
                    StartPos = InStr(UCase("<&"), UCase(Chr))
                    ' The opener's position picks its closer: position 1 (<) gives >, and position
                    ' 2 (&) gives ;.
                    EndPos = Mid(">;", StartPos, 1)
                    CheckingText = True
                    LastExclude = Chr
                    Excluding = Chr

                Else

                    'Check for current exclusion
                    If Excluding = "" OrElse InStr(UCase(ExcludeList), UCase(Excluding)) = 0 Then
                        StripHTML = StripHTML & Chr

                    End If
                End If
            End If
        Next LoopPos

        'output original string
        If Replace(StripHTML, " ", "") = "" Then
            ' If only spaces remain, the original text is returned.
            StripHTML = Source
        End If

    End Function

#End Region


End Class
