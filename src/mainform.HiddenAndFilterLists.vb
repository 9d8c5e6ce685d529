' Builds the rows of the form's game list from several sources: a filtered copy of the in-memory
' MAME list, category or manufacturer pick lists read from text files under DATA, and Daphne games
' or radio stations read from ini settings. Each loader fills a shared array from slot 1, leaving
' slot 0 unused, and sets maxgames to the number of rows to show. Pick-list rows carry a marker
' RomName such as "||catlist||" in place of a ROM name. When nothing qualifies, slot 1 gets a
' localized "not found" text with an empty RomName.
Imports ArtDownloader
Imports MSXML
Imports System.IO
Imports System.Management
Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies each gamelistmemory entry that passes every filter into gamelisthidden from slot 1
    ''' on, keeping its order. An empty yr, manu or cat means no filter on that field; otherwise the
    ''' value must be a trimmed, case-insensitive exact match.
    ''' </summary>
    Public Sub LoadGameListHidden(Optional ByVal yr As String = "", Optional ByVal manu As String = "", Optional ByVal cat As String = "", Optional ByVal OnlyFav As Boolean = False)

        Dim i As Integer, Igoodrom As Integer, igamesfound As Integer, showit As Boolean, testres As Integer
        ReDim gamelisthidden(12000)
        igamesfound = 1
        Igoodrom = 1
        ' Any exception ends the scan silently and keeps the matches copied so far.
        Try
            Dim templine As String = ""
            Dim lines(20) As String
            For Igoodrom = 1 To UBound(gamelistmemory)
                showit = True
                ' ShowHorizVert 1 hides vertical games, 2 hides horizontal ones, and 3 keeps only
                ' cocktail games whose orientation is not "H".
                If ShowHorizVert = 1 And gamelistmemory(Igoodrom).Orientation = "V" Then showit = False
                If ShowHorizVert = 2 And gamelistmemory(Igoodrom).Orientation = "H" Then showit = False
                If ShowHorizVert = 3 And Not (gamelistmemory(Igoodrom).Orientation <> "H" And gamelistmemory(Igoodrom).Cocktail = True) Then showit = False
                Select Case LCase(gamelistmemory(Igoodrom).RomName)
                    Case "bel", "doab", "dynabb", "dynmcopb", "fvipers", "gunblade", "hotd", "indy500", "lastbexp", "lastbrxa", "pltkidsb", "stcc", "schamp", "sgt24h", "topskatr", "vstriker", "vstrikra", "von", "vonusa", "zerogunj", "zerogun" : showit = False
                End Select
                If OnlyFav = True And gamelistmemory(Igoodrom).Favorite = False Then showit = False
                If Trim(yr) <> "" Then If Trim(LCase(yr)) <> Trim(LCase(gamelistmemory(Igoodrom).Year)) Then showit = False
                If Trim(manu) <> "" Then If Trim(LCase(manu)) <> Trim(LCase(gamelistmemory(Igoodrom).Manufacturer)) Then showit = False
                If Trim(cat) <> "" Then If Trim(LCase(cat)) <> Trim(LCase(gamelistmemory(Igoodrom).Category)) Then showit = False
                ' ExcludedMAMERoms is matched as a semicolon-delimited list, so a name is excluded
                ' only when it appears whole; for example ";pacman;" excludes pacman but not
                ' pacmanf.
                If InStr(LCase(ExcludedMAMERoms), ";" & Trim(LCase(gamelistmemory(Igoodrom).RomName)) & ";") > 0 Then showit = False
                If showit = True Then
                    gamelisthidden(igamesfound) = gamelistmemory(Igoodrom)
                    igamesfound += 1
                End If
            Next Igoodrom
        Catch
        End Try
        ' With no match, slot 1 still holds an empty entry, so it becomes the placeholder row.
        If gamelisthidden(1).GameName = "" Then gamelisthidden(1).GameName = LangText.NoGamesFound : gamelisthidden(1).RomName = "" : Exit Sub
    End Sub
    ''' <summary>
    ''' Builds a pick list of the categories in DATA\catlist.txt that at least one loaded game uses,
    ''' sorted alphabetically. When SpecialFilter is "fav", emulator favourites are added to the
    ''' list as well.
    ''' </summary>
    Public Sub LoadcatList()
        Dim i As Integer, cls(20) As String, imaxlines As Integer, igamesfound As Integer, iuserlist As Integer
        Dim testres As Integer
        YearFilter = "" : ManuFilter = "" : CatFilter = "" : CatFilter = LangText.bycat
        maxgames = 0 : ClearGameList()
        igamesfound = 1
        Dim infoReader As System.IO.FileInfo
        infoReader = New System.IO.FileInfo(Application.StartupPath & "\DATA\catlist.txt")
        If infoReader.Exists = True Then
            Dim templine As String = "", sr As StreamReader
            templine = ""
            Dim finallist(3000, 1) As String, pass2(3000) As String
            sr = File.OpenText(Application.StartupPath & "\DATA\catlist.txt")
            ' Reading stops at a "FFFF" line, a blank line, the end of the file, or a read error.
            ' At the end of the file ReadLine returns Nothing, which VB compares as equal to "".
            ' Lines fill finallist(n, 0) from row 1 with no gaps.
            Do While templine <> "sdsdsdsdsd"
                Try
                    templine = sr.ReadLine()
                Catch
                    GoTo 3646
                End Try
                If templine = "FFFF" Or templine = "" Then GoTo 3646
                finallist(igamesfound, 0) = templine
                igamesfound += 1
            Loop
3646:
            sr.Close()
            ' LoadGamelist refills gamelist with games so that their categories can be tested
            ' against the file's list.
            LoadGamelist() : maxgames = 0 : CatFilter = LangText.bycat : igamesfound = 1 : iuserlist = 1
            If gamelist(1).RomName <> "" Then
                Dim i2 As Integer
                ' For each game, the first case-insensitive match sets the flag finallist(n, 1) =
                ' "1". The inner scan stops at the first empty row because rows were filled
                ' contiguously, and games with an empty category flag nothing.
                While gamelist(igamesfound).RomName <> ""
                    For i2 = 1 To UBound(finallist)
                        If LCase(gamelist(igamesfound).Category) <> "" Then
                            If LCase(gamelist(igamesfound).Category) = LCase(finallist(i2, 0)) Then finallist(i2, 1) = "1" : GoTo 4567
                        End If
                        If finallist(i2, 0) = "" Then GoTo 4567
                    Next
4567:               igamesfound += 1
                End While
                igamesfound = 1
                For i2 = 1 To UBound(finallist)
                    ' Flagged names are packed into pass2 from index 1, in file order.
                    If finallist(i2, 1) = "1" Then pass2(igamesfound) = finallist(i2, 0) : igamesfound += 1
                    If finallist(i2, 0) = "" Then GoTo 7896
                Next
7896:           If igamesfound > 1 Then ReDim Preserve pass2(igamesfound - 1) Else ReDim Preserve pass2(1)
                'sort list alphabetically
                Array.Sort(pass2)
                ' Array.Sort also sorted the unused index 0, which holds Nothing and sorts first,
                ' so the names stay at 1..n. Example: flagged "Shooter" and "Racing" give pass2 =
                ' {Nothing, "Racing", "Shooter"} and maxgames 2.
                ClearGameList()
                For i2 = 1 To UBound(pass2)
                    If pass2(i2) <> "" Then gamelist(i2).GameName = pass2(i2) : gamelist(i2).RomName = "||catlist||"
                Next
                maxgames = UBound(pass2)
            End If
        End If
        ' When no category matched, slot 1 is empty, so the count drops to 0 and any favourites
        ' are appended from slot 1.
        If gamelist(1).RomName = "" Then maxgames = 0
        If LCase(SpecialFilter) = "fav" Then
            Dim i2 As Integer
            For i2 = 1 To UBound(EmuDaphFavs)
                ' Each favourite row keeps its Emunum in Zinc and uses the same catlist marker.
                If EmuDaphFavs(i2).EmuName <> "" Then maxgames += 1 : gamelist(maxgames).GameName = EmuDaphFavs(i2).EmuName : gamelist(maxgames).RomName = "||catlist||" : gamelist(maxgames).Zinc = EmuDaphFavs(i2).Emunum
            Next
        End If
        'sort list alphabetically
        If maxgames = 0 Then maxgames = 1 Else sorgamelist()
        If gamelist(1).GameName = "" Then gamelist(1).GameName = LangText.NoGamesFound : gamelist(1).RomName = "" : maxgames = 1 : Exit Sub
    End Sub
    ''' <summary>
    ''' Builds manufacturers from DATA\manulist.txt the same way LoadcatList builds categories,
    ''' marking rows "||manulist||". It adds no favourites and does not call sorgamelist, since
    ''' Array.Sort has already ordered the rows.
    ''' </summary>
    Public Sub LoadManuList()
        Dim i As Integer, cls(20) As String, imaxlines As Integer, igamesfound As Integer, iuserlist As Integer
        Dim testres As Integer
        YearFilter = "" : ClearGameList() : ManuFilter = "" : CatFilter = "" : CatFilter = LangText.bymanu
        igamesfound = 1
        Dim infoReader As System.IO.FileInfo
        infoReader = New System.IO.FileInfo(Application.StartupPath & "\DATA\manulist.txt")
        If infoReader.Exists = True Then
            Dim templine As String = "", sr As StreamReader
            templine = ""
            Dim finallist(3000, 1) As String, pass2(3000) As String
            sr = File.OpenText(Application.StartupPath & "\DATA\manulist.txt")
            Do While templine <> "sdsdsdsdsd"
                Try
                    templine = sr.ReadLine()
                Catch
                    GoTo 374644
                End Try
                If templine = "FFFF" Or templine = "" Then GoTo 374644
                finallist(igamesfound, 0) = templine
                igamesfound += 1
            Loop
374644:
            sr.Close()
            LoadGamelist() : CatFilter = LangText.bymanu : igamesfound = 1 : iuserlist = 1
            If gamelist(1).RomName <> "" Then
                Dim i2 As Integer
                While gamelist(igamesfound).RomName <> ""
                    For i2 = 1 To UBound(finallist)
                        If LCase(gamelist(igamesfound).Manufacturer) <> "" Then
                            ' A match flags that manufacturer row and ends the scan for this game.
                            If LCase(gamelist(igamesfound).Manufacturer) = LCase(finallist(i2, 0)) Then finallist(i2, 1) = "1" : GoTo 45369
                        End If
                        If finallist(i2, 0) = "" Then GoTo 45369
                    Next
45369:              igamesfound += 1
                End While
                igamesfound = 1
                For i2 = 1 To UBound(finallist)
                    If finallist(i2, 1) = "1" Then pass2(igamesfound) = finallist(i2, 0) : igamesfound += 1
                    If finallist(i2, 0) = "" Then GoTo 579676
                Next
579676:         If igamesfound > 1 Then ReDim Preserve pass2(igamesfound - 1) Else ReDim Preserve pass2(1)
                'sort list alphabetically
                Array.Sort(pass2)
                ClearGameList()
                For i2 = 1 To UBound(pass2)
                    If pass2(i2) <> "" Then gamelist(i2).GameName = pass2(i2) : gamelist(i2).RomName = "||manulist||"
                Next
                maxgames = UBound(pass2)
            End If
        End If
        ' A missing file or no matching manufacturer leaves slot 1 empty, so the list becomes the
        ' placeholder with maxgames 1.
        If gamelist(1).GameName = "" Then gamelist(1).GameName = LangText.NoGamesFound : gamelist(1).RomName = "" : maxgames = 1
    End Sub
    ''' <summary>
    ''' Lists enabled Daphne games from the ini section "daphne", checking slots 1 to 100.
    ''' </summary>
    Public Sub LoadDaphne()
        Dim igamesfound As Integer, i As Integer
        ClearGameList()
        Dim tempgamename() As String
        ReDim tempgamename(200) : igamesfound = 1
        For i = 1 To 100
            ' Str puts a leading space before positive numbers, and Replace strips it to form keys
            ' such as "Enabled_7". A slot is kept only if it is enabled and has a non-empty
            ' GameName.
            If IsON(iniReadString("daphne", "Enabled_" & Replace(Str(i), " ", ""), "False")) Then
                If iniReadString("daphne", "GameName_" & Replace(Str(i), " ", ""), "") <> "" Then
                    gamelist(igamesfound).RomName = iniReadString("daphne", "RomName_" & Replace(Str(i), " ", ""), "")
                    gamelist(igamesfound).GameName = iniReadString("daphne", "GameName_" & Replace(Str(i), " ", ""), "")
                    ' The game options are stored in Category and the slot number, as text, in
                    ' GameInfo.
                    gamelist(igamesfound).Category = iniReadString("daphne", "GameOptions_" & Replace(Str(i), " ", ""), "")
                    gamelist(igamesfound).GameInfo = Replace(Str(i), " ", "")
                    igamesfound = igamesfound + 1
                End If
            End If
        Next
        ' igamesfound points one past the last filled row, so subtracting 1 gives the count.
        maxgames = igamesfound - 1
        If gamelist(1).GameName = "" Then gamelist(1).GameName = LangText.NoGamesFound : gamelist(1).RomName = "" : maxgames = 1
        sorgamelist()
    End Sub
    ''' <summary>
    ''' Lists enabled radio stations from the ini section "Radio", checking slots 1 to 200. A slot
    ''' needs both a Name and a URL, and the URL is stored in RomName.
    ''' </summary>
    Public Sub LoadRadioList()
        Dim igamesfound As Integer, i As Integer
        ClearGameList()
        Dim tempgamename() As String
        ReDim tempgamename(200) : igamesfound = 1
        For i = 1 To 200
            If IsON(iniReadString("Radio", "Enabled_" & Replace(Str(i), " ", ""), "False")) Then
                If iniReadString("Radio", "Name_" & Replace(Str(i), " ", ""), "") <> "" Then
                    If iniReadString("Radio", "URL_" & Replace(Str(i), " ", ""), "") <> "" Then
                        gamelist(igamesfound).RomName = iniReadString("Radio", "URL_" & Replace(Str(i), " ", ""), "")
                        gamelist(igamesfound).GameName = iniReadString("Radio", "Name_" & Replace(Str(i), " ", ""), "")
                        igamesfound = igamesfound + 1
                    End If
                End If
            End If
        Next
        maxgames = igamesfound - 1
        ' With no station found, slot 1 gets the NoStationsFound text and sorgamelist still runs
        ' on that single row.
        If gamelist(1).GameName = "" Then gamelist(1).GameName = LangText.NoStationsFound : gamelist(1).RomName = "" : maxgames = 1
        sorgamelist()
    End Sub
End Class
