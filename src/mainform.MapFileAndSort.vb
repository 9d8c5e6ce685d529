' Builds the shared gamelist array, 1-based with maxgames as its last used slot. The list comes
' from a two-column map file of rom file and title, or, for the year view, from a text list of
' years. When an emulator's database is not yet loaded, the first map load sorts the list and
' fills Emulators(emunum).dset slot for slot from an Access GameData table, matching on cut rom
' names. It then sets databaseloaded and builds the sorted distinct Years, Developers and
' Categories lists. Later map loads look each rom up in dset by name to filter by year, category
' and developer. sorgamelist re-sorts gamelist by title and is called by both loaders.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data
Imports RalveRix.freedb
Imports System.Data.OleDb
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectDraw
Imports DvdLib.Dvd
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.Media.SoundPlayer
Imports Microsoft.DirectX.DirectSound
Imports WMPLib.WMPPlaylistArray
Imports WMPLib
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Management


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

''' <summary>
''' Reads mapfile from gamelist slot 1 onward. maxgames is written only when a line is kept. Empty
''' yr, cat or manu means no filter on that field. The filters act only once databaseloaded is True;
''' before that, a first load runs the database fill below instead.
''' </summary>
Public Sub Loadmapfile(ByVal mapfile As String, ByVal emunum As Integer, ByVal cat As String, ByVal manu As String, ByVal yr As String)
    Dim numgamesfound As Integer = 1
    Dim thefile As FileInfo
    thefile = New FileInfo(mapfile)
    Dim dbok As Boolean
    Dim g As Integer
    If thefile.Exists Then
        Dim sLine As String = ""
        Dim sr As StreamReader
        Dim filesize, countsize As Long
        Dim check As Boolean
        Dim nosplit() As String
        Dim ItemToDisplay As String
        Dim ServerRomName As String
        countsize = 0
        filesize = 0
        check = False
        filesize = thefile.Length
        sLine = ""
        sr = File.OpenText(mapfile)
        g = 0
        Dim dsetnames As Dictionary(Of String, Integer) = Nothing
        ' The name index is built once per call, so each map line costs one dictionary lookup
        ' rather than a scan of dset.
        If Emulators(emunum).databaseloaded = True Then dsetnames = DsetIndexByName(emunum)
        'do the loop until the file finished
        Do While countsize < filesize
            check = False
            Try
                sLine = sr.ReadLine
                ' Each line counts its length plus the host's line end (2 for CRLF on Windows),
                ' e.g. "abc.zip|Abc" adds 13, as the program writes its map files. The loop stops
                ' once the total reaches the file length; a read error also ends it.
                countsize = countsize + Len(sLine + Environment.NewLine)
            Catch
                Exit Do
            End Try

            ' A line such as "abc.zip|Abc Game" splits into the rom file and the title; text after
            ' a second "|" is ignored.
            If InStr(sLine, "|") > 0 Then
                nosplit = Split(sLine, "|")
                check = True
            ElseIf InStr(sLine, """") > 0 Then
                ' Without a "|", the title is quoted: abc.zip "Abc Game" splits into "abc.zip "
                ' and "Abc Game". Lines with neither character are skipped.
                nosplit = Split(sLine, """")
                nosplit(0) = Replace(nosplit(0), """", "")
                nosplit(1) = Replace(nosplit(1), """", "")
                check = True
            End If

            If check = True Then
                nosplit(0) = Trim(nosplit(0))
                nosplit(1) = Trim(nosplit(1))
                Dim ItemToDisplay2 As String
                ' The cut name is everything before the last dot. "Game (U).v1.zip" gives "Game
                ' (U).v1", and one trailing "." or space is also dropped, so "abc..zip" gives
                ' "abc".
                If InStr(nosplit(0), ".") > 0 Then
                    ItemToDisplay2 = Mid(nosplit(0), 1, InStrRev(nosplit(0), ".") - 1)
                    If Strings.Right(ItemToDisplay2, 1) = "." Then ItemToDisplay2 = Strings.Left(ItemToDisplay2, Len(ItemToDisplay2) - 1)
                    If Strings.Right(ItemToDisplay2, 1) = " " Then ItemToDisplay2 = Strings.Left(ItemToDisplay2, Len(ItemToDisplay2) - 1)
                    ItemToDisplay = ItemToDisplay2
                Else
                    ItemToDisplay2 = nosplit(0)
                    If Strings.Right(ItemToDisplay2, 1) = " " Then ItemToDisplay2 = Strings.Left(ItemToDisplay2, Len(ItemToDisplay2) - 1)
                    ItemToDisplay = ItemToDisplay2
                End If
                ServerRomName = nosplit(0)
                ItemToDisplay = Trim(ItemToDisplay)
                ItemToDisplay2 = Trim(ItemToDisplay2)
                ServerRomName = Trim(ServerRomName)
                ' ExcludedRoms is matched case-insensitively against the full file name wrapped in
                ' semicolons. An entry is only found when it has ";" on both sides, as in
                ' ";abc.zip;".
                If InStr(LCase(Emulators(emunum).ExcludedRoms), ";" & LCase(ServerRomName) & ";") <= 0 Then
                    dbok = True
                    g += 1
                    If Emulators(emunum).databaseloaded = True Then
                        ' dset is looked up by the game's cut name, so these filters do not
                        ' depend on the order of the lines of this file. A name with no dset
                        ' entry gives index 0, which holds no data.
                        g = FindDsetIndex(dsetnames, ItemToDisplay)
                        ' Each set filter needs an exact match on the dset slot. A rom with no
                        ' slot gets index 0, which holds no data, so it fails any filter that is
                        ' set.
                        If yr <> "" And Emulators(emunum).dset(g).Year <> yr Then dbok = False
                        If cat <> "" And Emulators(emunum).dset(g).Category <> cat Then dbok = False
                        If manu <> "" And Emulators(emunum).dset(g).Developer <> manu Then dbok = False
                    End If
                    If dbok = True Then
                        ' RomName keeps the cut name and GameInfo the full file name. The cut name
                        ' is what the dset lookup above and the GoodName fill below work from.
                        gamelist(numgamesfound).RomName = ItemToDisplay
                        gamelist(numgamesfound).GameName = nosplit(1)
                        gamelist(numgamesfound).GameInfo = ServerRomName
                        If Emulators(emunum).databaseloaded = True Then
                            gamelist(numgamesfound).Category = Emulators(emunum).dset(g).Category
                            gamelist(numgamesfound).Year = Emulators(emunum).dset(g).Year
                            gamelist(numgamesfound).Manufacturer = Emulators(emunum).dset(g).Developer
                        End If
                        ' maxgames always ends as the last filled slot, one less than
                        ' numgamesfound.
                        maxgames = numgamesfound
                        numgamesfound = numgamesfound + 1
                    End If
                End If
            End If
        Loop
        sr.Close()
    End If
    ' The database is tried only when the map produced at least one game. If nothing matches, or
    ' any step throws, DatabaseNAME is cleared, so this block is not tried again for the emulator.
    If Emulators(emunum).databaseloaded = False And Emulators(emunum).DatabaseNAME <> "" And gamelist(1).RomName <> "" Then
        Dim cn As OleDbConnection = Nothing
        Dim dr As OleDbDataReader = Nothing
        Try
            ' The sort comes first because dset is then filled slot for slot against the sorted
            ' gamelist. dset(k) describes gamelist(k) at the time of this load.
            sorgamelist()
            ReDim Emulators(emunum).dset(maxgames)
            Dim sqlstring As String = "SELECT * From GameData" & " order by goodname"
            Dim cmd As OleDbCommand
            Dim EmuDataSource As String
            ' The Jet 4.0 provider opens data\emulators\<DatabaseNAME>.mdb under the application
            ' folder.
            EmuDataSource = "Provider=Microsoft.Jet.OLEDB.4.0; Data source=" & Application.StartupPath & "\data\emulators\" & Emulators(emunum).DatabaseNAME & ".mdb"
            cn = New OleDbConnection(EmuDataSource)
            cmd = New OleDbCommand(sqlstring, cn)
            Dim ServerRomName As String
            Dim i, c As Integer
            cn.Open()
            ' With CloseConnection, closing the reader also closes cn.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            For ReusedInt = 1 To maxgames
                ServerRomName = gamelist(ReusedInt).RomName
                ' GoodName is the rom name cut at the first "(" and then at the first "[". "Abc
                ' (U) [!]" becomes "Abc". A name that begins with "(" is left whole, because InStr
                ' returns 1.
                If InStr(ServerRomName, "(") > 1 Then ServerRomName = Mid(ServerRomName, 1, (InStr(ServerRomName, "(") - 1))
                If InStr(ServerRomName, "[") > 1 Then ServerRomName = Mid(ServerRomName, 1, (InStr(ServerRomName, "[") - 1))
                Emulators(emunum).dset(ReusedInt).GoodName = Trim(ServerRomName)
            Next
            i = 1
            g = -1
            Dim fnd As Boolean
            fnd = False
            ' Each table row is cut the same way and compared case-insensitively with the GoodName
            ' slots, scanning from slot i. The rows come sorted by goodname, and i moves forward
            ' by one for every match.
            Do While dr.Read() = True
                c = 0
                g += 1
                Dim dbn As Boolean
                dbn = False
                For ReusedInt = i To maxgames
                    Dim DBName As String
                    DBName = LCase(Trim(dr.Item("goodname").ToString))
                    If InStr(DBName, "(") > 1 Then DBName = Mid(DBName, 1, (InStr(DBName, "(") - 1))
                    If InStr(DBName, "[") > 1 Then DBName = Mid(DBName, 1, (InStr(DBName, "[") - 1))
                    If DBName = LCase(Trim(Emulators(emunum).dset(ReusedInt).GoodName)) Then
                        dbn = True
                        fnd = True
                        Emulators(emunum).dset(ReusedInt).Name = Trim(dr.Item("Name").ToString)
                        Emulators(emunum).dset(ReusedInt).Category = Trim(dr.Item("category").ToString)
                        If Len(Emulators(emunum).dset(ReusedInt).Category) < 2 Then Emulators(emunum).dset(ReusedInt).Category = ""
                        Emulators(emunum).dset(ReusedInt).Developer = Trim(dr.Item("developer").ToString)
                        Emulators(emunum).dset(ReusedInt).NumPlayers = Trim(dr.Item("NumPlayers").ToString)
                        Emulators(emunum).dset(ReusedInt).Description = Trim(dr.Item("description").ToString)
                        ' Line breaks become "[-LF-]" markers before HTML is stripped. "a" CR LF
                        ' "b" becomes "a[-LF-][-LF-]b", because LF and CR are each replaced in
                        ' turn.
                        Emulators(emunum).dset(ReusedInt).Description = Replace(Emulators(emunum).dset(ReusedInt).Description, vbLf, "[-LF-]")
                        Emulators(emunum).dset(ReusedInt).Description = Replace(Emulators(emunum).dset(ReusedInt).Description, vbCr, "[-LF-]")
                        Emulators(emunum).dset(ReusedInt).Description = Replace(Emulators(emunum).dset(ReusedInt).Description, vbCrLf, "[-LF-]")
                        Emulators(emunum).dset(ReusedInt).Description = Replace(Emulators(emunum).dset(ReusedInt).Description, Chr(10), "[-LF-]")
                        Emulators(emunum).dset(ReusedInt).Description = Replace(Emulators(emunum).dset(ReusedInt).Description, Chr(13), "[-LF-]")
                        Emulators(emunum).dset(ReusedInt).Description = StripHTML(Emulators(emunum).dset(ReusedInt).Description, "", "")
                        ' CDate throws on a date text it cannot parse. That ends the whole load in
                        ' the Catch below and clears DatabaseNAME.
                        If dr.Item("date").ToString <> "" Then Emulators(emunum).dset(ReusedInt).Year = CDate(dr.Item("date").ToString).Year.ToString
                        gamelist(ReusedInt).Category = Emulators(emunum).dset(ReusedInt).Category
                        gamelist(ReusedInt).Year = Emulators(emunum).dset(ReusedInt).Year
                        gamelist(ReusedInt).Manufacturer = Emulators(emunum).dset(ReusedInt).Developer
                        i += 1
                    End If

                    If dbn = True Then
                        c = c + 1
                    End If
                    ' Once a row has matched, c grows on every later slot. The scan for that row
                    ' stops 40 slots past its first match instead of running to maxgames.
                    If c > 40 Then Exit For
                Next
            Loop
            If dr.IsClosed = False Then
                dr.Close()
                dr = Nothing
            End If
            ' The reader close has normally closed cn already; the explicit close and Dispose
            ' cover the case where it did not.
            If cn.State <> ConnectionState.Closed Then cn.Close()
            If Not cn Is Nothing Then
                cn.Dispose()
                cn = Nothing
            End If
            ' Each of the three lists is built the same way. The dset values are sorted, then
            ' empty values and repeats are dropped. Years from "1990", "1985", "1990", "" become
            ' Years(1) = "1985" and Years(2) = "1990".
            If fnd Then
                g = maxgames
                Emulators(emunum).databaseloaded = True
                ReDim Emulators(emunum).Categories(g)
                ReDim Emulators(emunum).Developers(g)
                ReDim Emulators(emunum).Years(g)
                Dim nsplit(1) As String
                ' nsplit(0) is never filled and stays Nothing, which VB compares as equal to "",
                ' so it is skipped like an empty value.
                ReDim nsplit(g)
                For ReusedInt = 1 To g
                    nsplit(ReusedInt) = Emulators(emunum).dset(ReusedInt).Year
                Next
                Array.Sort(nsplit)
                Dim oldnsplit As String = ""
                numgamesfound = 0
                For ReusedInt = 0 To g
                    If oldnsplit <> nsplit(ReusedInt) And nsplit(ReusedInt) <> "" Then
                        numgamesfound = numgamesfound + 1
                        Emulators(emunum).Years(numgamesfound) = nsplit(ReusedInt)
                    End If
                    oldnsplit = nsplit(ReusedInt)
                Next
                ' Each list keeps slot 0 unused. With no values at all, it shrinks to that single
                ' slot.
                ReDim Preserve Emulators(emunum).Years(numgamesfound)
                ReDim nsplit(g)
                For ReusedInt = 1 To g
                    nsplit(ReusedInt) = Emulators(emunum).dset(ReusedInt).Developer
                Next
                Array.Sort(nsplit)
                oldnsplit = ""
                numgamesfound = 0
                For ReusedInt = 0 To g
                    If oldnsplit <> nsplit(ReusedInt) And nsplit(ReusedInt) <> "" Then
                        numgamesfound = numgamesfound + 1
                        Emulators(emunum).Developers(numgamesfound) = nsplit(ReusedInt)
                    End If
                    oldnsplit = nsplit(ReusedInt)
                Next
                ReDim Preserve Emulators(emunum).Developers(numgamesfound)
                ReDim nsplit(g)
                For ReusedInt = 1 To g
                    nsplit(ReusedInt) = Emulators(emunum).dset(ReusedInt).Category
                Next
                Array.Sort(nsplit)
                oldnsplit = ""
                numgamesfound = 0
                For ReusedInt = 0 To g
                    If oldnsplit <> nsplit(ReusedInt) And nsplit(ReusedInt) <> "" Then
                        numgamesfound = numgamesfound + 1
                        Emulators(emunum).Categories(numgamesfound) = nsplit(ReusedInt)
                    End If
                    oldnsplit = nsplit(ReusedInt)
                Next
                ReDim Preserve Emulators(emunum).Categories(numgamesfound)
            Else
                Emulators(emunum).DatabaseNAME = ""
            End If
        Catch
            ' Any failure in the block leaves the fill partial, but DatabaseNAME is cleared so no
            ' later call retries it.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()
            If Not cn Is Nothing Then cn.Dispose()
            Emulators(emunum).DatabaseNAME = ""
        End Try
    End If
End Sub

' dset's slots by lower-cased GoodName; where two share a name, the first slot is kept.
Private Function DsetIndexByName(ByVal emunum As Integer) As Dictionary(Of String, Integer)
    Dim index As New Dictionary(Of String, Integer)
    ' Walking down from the top lets a lower slot overwrite a higher one with the same key. Slot 0
    ' is never indexed.
    For k As Integer = UBound(Emulators(emunum).dset) To 1 Step -1
        index(LCase(Emulators(emunum).dset(k).GoodName)) = k
    Next
    Return index
End Function

' The name is cut as GoodName is when dset is filled; a name with no slot gives 0.
Private Function FindDsetIndex(ByVal dsetnames As Dictionary(Of String, Integer), ByVal romname As String) As Integer
    Dim goodname As String = romname
    ' "Abc (U) [!]" is cut at "(" to "Abc ", then trimmed and lower-cased to the key "abc".
    If InStr(goodname, "(") > 1 Then goodname = Mid(goodname, 1, (InStr(goodname, "(") - 1))
    If InStr(goodname, "[") > 1 Then goodname = Mid(goodname, 1, (InStr(goodname, "[") - 1))
    Dim k As Integer
    If dsetnames.TryGetValue(LCase(Trim(goodname)), k) Then Return k
    Return 0
End Function

    ''' <summary>
    ''' Fills gamelist with one entry per year that some game uses, or with system entries under the
    ''' "fav" filter. An empty result always ends as a single NoGamesFound entry.
    ''' </summary>
    Public Sub LoadYearList()
        YearFilter = ""
        ClearGameList()
        ManuFilter = ""
        CatFilter = ""

        CatFilter = LangText.byyear
        Dim fileExistssspipe2 As New System.IO.FileInfo(Application.StartupPath & "\DATA\yearlist.txt")
        ' Under the "fav" filter the list shows systems instead of years. RomName "||syslist||"
        ' marks these entries, and Zinc carries the emulator number, with -1 for MAME.
        If LCase(SpecialFilter) = "fav" Then
            CatFilter = LangText.bysys
            Dim tempfav As Boolean
            maxgames = 0
            tempfav = False
            ' The MAME entry is added only if some entry in gamelistmemory is a favourite. The
            ' scan stops at the first entry with an empty name.
            If gamelistmemory(1).GameName <> "" And DisableMAME = False Then
                For ReusedInt = 1 To UBound(gamelistmemory)
                    If gamelistmemory(ReusedInt).GameName = "" Then Exit For
                    If gamelistmemory(ReusedInt).Favorite = True Then tempfav = True
                Next
                If tempfav = True Then
                    maxgames += 1
                    gamelist(maxgames).GameName = LangText.ListMAME
                    gamelist(maxgames).RomName = "||syslist||"
                    gamelist(maxgames).Zinc = -1
                End If
            End If
            For ReusedInt = 1 To UBound(EmuDaphFavs)
                If EmuDaphFavs(ReusedInt).EmuName <> "" Then
                    maxgames += 1
                    gamelist(maxgames).GameName = EmuDaphFavs(ReusedInt).EmuName
                    gamelist(maxgames).RomName = "||syslist||"
                    gamelist(maxgames).Zinc = EmuDaphFavs(ReusedInt).Emunum
                End If
            Next
            sorgamelist()
        Else
            If fileExistssspipe2.Exists Then
                Dim strLine As String = ""
                Dim sr As StreamReader
                sr = File.OpenText(Application.StartupPath & "\DATA\yearlist.txt")
                Dim yearlist(,) As String
                Dim yearname0() As String
                ' Slots 1 to 3000 hold year text in column 0 and a "1" flag in column 1 once a
                ' game uses that year.
                ReDim yearlist(3000, 1)
                ReDim yearname0(3000)
                Dim sortcount As Integer
                sortcount = 1
                Do While strLine <> "sdsdsdsdsd"
                    Try
                        strLine = sr.ReadLine
                    Catch
                        Exit Do
                    End Try
                    ' Reading stops at "FFFF", at an empty line, or at end of file, where ReadLine
                    ' returns Nothing, which compares equal to "".
                    If strLine = "FFFF" OrElse strLine = "" Then Exit Do 'check for an empty line. For sdl.
                    yearlist(sortcount, 0) = strLine
                    sortcount += 1
                Loop
                sr.Close()
                ' All games are loaded with empty arguments so their Year values can be checked.
                ' CatFilter is set back to the year label afterwards.
                LoadGamelist("", "", "", False)
                CatFilter = LangText.byyear
                sortcount = 1
                Dim u As Integer
                If gamelist(1).RomName <> "" Then
                    ' For each game with a year, the year list is searched up to its first empty
                    ' slot. A matching year is flagged case-insensitively. Years in the file that
                    ' no game uses are never flagged.
                    Do While gamelist(sortcount).RomName <> ""
                        For u = 1 To UBound(yearlist)
                            If LCase(gamelist(sortcount).Year) <> "" Then
                                If LCase(gamelist(sortcount).Year) = LCase(yearlist(u, 0)) Then
                                    yearlist(u, 1) = "1"
                                    Exit For
                                End If
                            End If
                            If yearlist(u, 0) = "" Then
                                Exit For
                            End If
                        Next
                        sortcount += 1
                    Loop
                    sortcount = 1
                    For u = 1 To UBound(yearlist)
                        If yearlist(u, 1) = "1" Then
                            yearname0(sortcount) = yearlist(u, 0)
                            sortcount += 1
                        End If
                        If yearlist(u, 0) = "" Then Exit For
                    Next
                    ' With no flagged year, the array is cut to slots 0 and 1, both empty. The
                    ' fill loop then writes nothing and the placeholder below is shown.
                    If sortcount > 1 Then
                        ReDim Preserve yearname0(sortcount - 1)
                    Else
                        ReDim Preserve yearname0(1)
                    End If
                    ' Slot 0 holds Nothing, which sorts first, so the sorted years stay in slots 1
                    ' and up. File 1980, 1981, 1982 with games from 1981 and 1980 gives 1980,
                    ' 1981.
                    Array.Sort(yearname0)
                    ClearGameList()
                    For u = 1 To UBound(yearname0)
                        If yearname0(u) <> "" Then
                            gamelist(u).GameName = yearname0(u)
                            gamelist(u).RomName = "||yearlist||"
                        End If
                    Next
                    ' maxgames is the number of flagged years, or 1 when none were flagged.
                    maxgames = UBound(yearname0)
                End If
            End If
        End If

        ' A list with no first entry is shown as a single NoGamesFound line with an empty RomName.
        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoGamesFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If
    End Sub

    ''' <summary>
    ''' Sorts gamelist by GameName and moves entries with an empty GameName out. Kept entries end up
    ''' in slots 1 and up, in sorted order. maxgames is not changed here.
    ''' </summary>
    Public Sub sorgamelist()
        Dim countt As Integer
        Dim ChecCC As Integer
        countt = 1
        ChecCC = 1
        Dim gamefav1() As String
        ReDim gamefav1(UBound(gamelist))
        Dim namesplit() As String
        For countt = 1 To UBound(gamelist)
            If gamelist(countt).GameName <> "" Then
                ' Each entry is packed into one string with GameName first, so sorting the strings
                ' orders by title. No field value may contain "|--|||--|", or the unpacking below
                ' would shift fields. The space after GameName is trimmed off again on unpacking.
                gamefav1(ChecCC) = gamelist(countt).GameName & " |--|||--|" & _
                gamelist(countt).Category & "|--|||--|" & gamelist(countt).CloneOf & "|--|||--|" & CStr(gamelist(countt).Favorite) & _
                "|--|||--|" & gamelist(countt).FullyWorking.ToString & "|--|||--|" & gamelist(countt).GameInfo & "|--|||--|" & gamelist(countt).Manufacturer & _
                "|--|||--|" & gamelist(countt).NPlayers & "|--|||--|" & gamelist(countt).Orientation & "|--|||--|" & gamelist(countt).Recommended & _
                "|--|||--|" & gamelist(countt).RomName & "|--|||--|" & gamelist(countt).Working.ToString & "|--|||--|" & gamelist(countt).XRes.ToString & _
                "|--|||--|" & gamelist(countt).Year & "|--|||--|" & gamelist(countt).GameInfo2 & "|--|||--|" & gamelist(countt).Yres.ToString & _
                "|--|||--|" & gamelist(countt).Zinc.ToString & "|--|||--|" & gamelist(countt).Control & "|--|||--|" & gamelist(countt).Cocktail.ToString
                ChecCC += 1
            End If
        Next
        ' Slots 0 and ChecCC stay Nothing; they sort first and are skipped on unpacking as empty.
        ReDim Preserve gamefav1(ChecCC)
        Array.Sort(gamefav1)
        ' The ReDim resets every entry, so any gamelist field not packed above is lost.
        ReDim gamelist(UBound(gamelist))
        ChecCC = 1
        For countt = 1 To UBound(gamefav1)
            If gamefav1(countt) <> "" Then
                ' Fields are read back by position in packing order. Boolean and number fields
                ' round-trip through CBool and CInt from their ToString text.
                namesplit = Split(gamefav1(countt), "|--|||--|")
                gamelist(ChecCC).GameName = Trim(namesplit(0))
                gamelist(ChecCC).Category = namesplit(1)
                gamelist(ChecCC).CloneOf = namesplit(2)
                gamelist(ChecCC).Favorite = CBool(namesplit(3))
                gamelist(ChecCC).FullyWorking = CBool(namesplit(4))
                gamelist(ChecCC).GameInfo = namesplit(5)
                gamelist(ChecCC).Manufacturer = namesplit(6)
                gamelist(ChecCC).NPlayers = namesplit(7)
                gamelist(ChecCC).Orientation = namesplit(8)
                gamelist(ChecCC).Recommended = namesplit(9)
                gamelist(ChecCC).RomName = namesplit(10)
                gamelist(ChecCC).Working = CBool(namesplit(11))
                gamelist(ChecCC).XRes = CInt(namesplit(12))
                gamelist(ChecCC).Year = namesplit(13)
                gamelist(ChecCC).GameInfo2 = namesplit(14)
                gamelist(ChecCC).Yres = CInt(namesplit(15))
                gamelist(ChecCC).Zinc = CInt(namesplit(16))
                gamelist(ChecCC).Control = namesplit(17)
                gamelist(ChecCC).Cocktail = CBool(namesplit(18))
                ChecCC += 1
            End If
        Next
    End Sub

End Class
