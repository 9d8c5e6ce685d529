' Builds the game list the form shows in two stages: LoadGameListMemory parses the pipe-delimited
' DATA\gamelist.txt into the 1-based gamelistmemory array and gathers favourite rom names into
' favarr. LoadGamelist then copies the entries that pass the year, manufacturer, category, special
' and orientation filters into gamelist, keeping maxgames at the last filled slot. In favourites
' mode it also appends emulator favourites read from DATA\gamelist.ini, records each distinct
' emulator in EmuDaphFavs and calls sorgamelist. LoadGameListMemory must run first, because
' LoadGamelist reads only gamelistmemory and stops at its first blank rom name.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Net.Cache
Imports freedb
Imports System.Collections.Generic
Imports Microsoft.DirectX.DirectSound
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Media.SystemSounds
Imports System.Security.Cryptography.MD5CryptoServiceProvider
Imports System.Security.Cryptography
Imports System.Management
Imports framealbumart
Imports System.Web
Imports ArtDownloader


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region "Load GameList"


    ''' <summary>
    ''' Fills gamelist from index 1 with the gamelistmemory entries that pass every filter. An empty
    ''' yr, manu or cat applies no restriction. LoadallL clears SpecialFilter and admits every
    ''' entry, exclusions included.
    ''' </summary>
    Sub LoadGamelist(Optional ByVal yr As String = "", Optional ByVal manu As String = "", Optional ByVal cat As String = "",
                     Optional ByVal LoadallL As Boolean = False)

        Dim Addgame As Boolean


        'load from memeory
        YearFilter = yr
        CatFilter = cat
        ManuFilter = manu
        ' SpecialFilter is otherwise left as the caller set it, so a special filter stays active
        ' across calls until LoadallL is passed.
        If LoadallL Then SpecialFilter = ""

        ' Counts the distinct emulators written to EmuDaphFavs, so the first one goes to index 1.
        Dim dapctr As Integer = 0


        ClearGameList()

        ' amaxgames is the next free gamelist slot. Both it and ctr start at 1 because index 0 of
        ' both arrays is not used.
        Dim amaxgames As Integer = 1
        Dim ctr As Integer = 1
        Dim line As String
        Dim arr1(20) As String
        line = ""


        Dim file As System.IO.StreamReader
        Dim length As Long
        Dim pos As Long


        'check "exclude" file has any games to NOT be loaded.

        While ctr <= UBound(gamelistmemory) AndAlso gamelistmemory(ctr).RomName <> ""
            ' Each entry starts as included and every test below can only clear the flag, so the
            ' tests act as a logical AND. Only the LoadallL override further down sets it back.
            Addgame = True

            ' ExcludedMAMERoms is a semicolon-separated list, and the rom name is wrapped in
            ' semicolons before the search. For example, "pac" does not match ";pacman;". The
            ' first and last names in the list match only if the list itself starts and ends with
            ' ";". In favourites mode the exclusion is skipped, so an excluded favourite still
            ' shows.
            If LCase(SpecialFilter) <> "fav" And InStr(LCase(ExcludedMAMERoms), ";" & Trim(LCase(gamelistmemory(ctr).RomName)) & ";") > 0 _
                    Then
                Addgame = False
            End If

            ' The year test ignores case and surrounding spaces. A yr of "MAME" switches the test
            ' off, which lets that value be passed without restricting by year.
            If Trim(yr) <> "" _
                    AndAlso Trim(LCase(yr)) <> Trim(LCase(gamelistmemory(ctr).Year)) _
                    AndAlso yr <> "MAME" Then
                Addgame = False
            End If
            If Trim(manu) <> "" _
                    AndAlso Trim(LCase(manu)) <> Trim(LCase(gamelistmemory(ctr).Manufacturer)) _
                    Then
                Addgame = False
            End If
            If Trim(cat) <> "" _
                    AndAlso Trim(LCase(cat)) <> Trim(LCase(gamelistmemory(ctr).Category)) _
                    Then
                Addgame = False
            End If
            'Special Filters
            If LCase(SpecialFilter) = "multi" AndAlso Not LCase(gamelistmemory(ctr).NPlayers) Like "*sim*" Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "zinc" Then
                ' Zinc keeps values from 1 to 999. The values 1000 and 2000 are matched by the
                ' neogeo and cps filters below.
                If gamelistmemory(ctr).Zinc <= 0 OrElse gamelistmemory(ctr).Zinc >= 1000 Then Addgame = False
            End If
            If LCase(SpecialFilter) = "fav" Then
                If Not gamelistmemory(ctr).Favorite Then Addgame = False
            End If
            ' Vector keeps only entries whose XRes is 0.
            If LCase(SpecialFilter) = "vector" AndAlso gamelistmemory(ctr).XRes <> 0 Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "neogeo" AndAlso gamelistmemory(ctr).Zinc <> 1000 Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "cps" AndAlso gamelistmemory(ctr).Zinc <> 2000 Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "atari" AndAlso (InStr(LCase(gamelistmemory(ctr).Manufacturer), "atari") <= 0) _
                    Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "gun" AndAlso LCase(gamelistmemory(ctr).Control) <> "lightgun" Then
                Addgame = False
            End If
            ' The "?" characters are removed and "0" is prefixed, so a blank year becomes 0 and
            ' "198?" becomes 198, and both are rejected. "1985" stays 1985 and is kept, since only
            ' 1980 to 1989 pass.
            If LCase(SpecialFilter) = "golden" AndAlso
               (CInt("0" & Replace(gamelistmemory(ctr).Year, "?", "")) < 1980 OrElse
                CInt("0" & Replace(gamelistmemory(ctr).Year, "?", "")) > 1989) Then Addgame = False

            If LCase(SpecialFilter) = "horizontal" AndAlso gamelistmemory(ctr).Orientation <> "H" Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "vertical" AndAlso gamelistmemory(ctr).Orientation <> "V" Then
                Addgame = False
            End If
            If LCase(SpecialFilter) = "original" AndAlso gamelistmemory(ctr).CloneOf <> "" Then Addgame = False

            If LCase(SpecialFilter) = "adult" AndAlso Not LCase(gamelistmemory(ctr).Category) Like "*mature*" _
                    Then
                Addgame = False
            End If


            ' ShowHorizVert applies whatever SpecialFilter is: 1 hides vertical games and 2 hides
            ' horizontal ones. 3 keeps non-horizontal games that are flagged Cocktail or whose
            ' name contains "Cocktail" (a case-sensitive match).
            If ShowHorizVert = 1 And gamelistmemory(ctr).Orientation = "V" Then Addgame = False
            If ShowHorizVert = 2 And gamelistmemory(ctr).Orientation = "H" Then Addgame = False
            If ShowHorizVert = 3 Then
                If gamelistmemory(ctr).Orientation = "H" Then Addgame = False
                If Not gamelistmemory(ctr).Cocktail Then
                    If InStr(gamelistmemory(ctr).GameName, "Cocktail") <= 0 Then
                        Addgame = False
                    End If
                End If
            End If

            ' Model2 keeps only the rom names listed here. The comparison is case-insensitive on
            ' the rom name, but the list entries must be lower case.
            If LCase(SpecialFilter) = "model2" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "bel" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "doab" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "dynabb" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "dynmcopb" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "fvipers" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "gunblade" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "hotd" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "indy500" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "lastbexp" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "lastbrxa" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "pltkidsb" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "stcc" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "schamp" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "sgt24h" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "topskatr" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "vstriker" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "vstrikra" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "von" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "vonusa" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "zerogunj" AndAlso
               LCase(gamelistmemory(ctr).RomName) <> "zerogun" _
                    Then
                Addgame = False
            End If


            ' LoadallL overrides every earlier test.
            If LoadallL Then Addgame = True

            If Addgame Then
                ' Matching entries are packed from slot 1 upward, and maxgames tracks the last
                ' slot filled.
                gamelist(amaxgames) = gamelistmemory(ctr)
                maxgames = amaxgames


                amaxgames += 1
            End If
            ctr += 1
        End While

        'load emus into gamelisting
        If LCase(SpecialFilter) = "fav" AndAlso yr = "" AndAlso manu = "" Then
            ' Emulator favourites are added only when no year or manufacturer is given.
            ' EmuDaphFavs is reset here and holds distinct emulators at indexes 1 to 120.
            ReDim EmuDaphFavs(120)
            pos = 0
            If System.IO.File.Exists(Application.StartupPath & "\DATA\gamelist.ini") Then
                Dim FInfo As New System.IO.FileInfo(Application.StartupPath & "\DATA\gamelist.ini")
                ' Open file and Store length of the file
                length = FInfo.Length
                file = System.IO.File.OpenText(Application.StartupPath & "\DATA\gamelist.ini")
                ' Reading stops once the counted characters reach the file's byte length. Each
                ' line counts as its text plus the two characters of vbNewLine, which matches the
                ' byte count for a single-byte file with CRLF line ends.
                While pos < length
                    line = file.ReadLine
                    pos += Len(line & vbNewLine)
                    If InStr(line, "=") > 0 Then
                        arr1 = Split(line, "=")
                        ' Accepts keys ending in EMU followed by 1 to 999 without a leading zero,
                        ' or 1000. For example, "FAVEMU12" passes, while "EMU0" and "EMU05" do
                        ' not.
                        If Trim(arr1(0)) Like "*EMU[1-9]" Or Trim(arr1(0)) Like "*EMU[1-9][0-9]" Or
                           Trim(arr1(0)) Like "*EMU[1-9][0-9][0-9]" Or Trim(arr1(0)) Like "*EMU1000" _
                                Then
                            ' The value holds pipe-separated fields: an enabled flag, the emulator
                            ' number, the game name, the game info and the rom name. An optional
                            ' sixth field gives a category for emulator 1000.
                            line = Trim(arr1(1))
                            If InStr(line, "|") > 0 Then
                                arr1 = Split(line, "|")
                                If CBool(arr1(0)) = True Then
                                    ' Emulator 1000 is the laserdisc entry and is admitted when
                                    ' UseDaphne is set. Emulators is indexed before the OrElse, so
                                    ' it must have an element for every number read, including
                                    ' 1000.
                                    If Emulators(CInt(arr1(1))).Enabled = True _
                                            OrElse (CInt(arr1(1)) = 1000 AndAlso UseDaphne = True) _
                                            Then
                                        ' The initial text is overwritten in both branches below.
                                        Dim CheckGameType As String = "dsfjdsoifjosijrewo"
                                        If CInt(arr1(1)) = 1000 Then
                                            CheckGameType = LangText.Laserstart
                                        Else
                                            CheckGameType = Emulators(CInt(arr1(1))).StartPageName
                                        End If
                                        ' Here cat filters emulator favourites by the emulator's
                                        ' start page name, or by the laserdisc label for 1000. An
                                        ' empty cat keeps them all.
                                        If CheckGameType = cat OrElse cat = "" Then
                                            ' Zinc holds the emulator number for these rows.
                                            ' Together with the "[EMU]" or "[DAPHNE]" marker in
                                            ' Recommended, this sets them apart from MAME rows.
                                            gamelist(amaxgames).Zinc = CInt(arr1(1))
                                            gamelist(amaxgames).GameName = arr1(2)
                                            gamelist(amaxgames).GameInfo = arr1(3)
                                            gamelist(amaxgames).RomName = arr1(4)
                                            gamelist(amaxgames).Recommended = ("[EMU]")

                                            Dim isaddedalready As Boolean = False

                                            'do we include daphs or other utilities?
                                            If gamelist(amaxgames).Zinc = 1000 Then
                                                If UBound(arr1) > 4 Then gamelist(amaxgames).Category = arr1(5)
                                                gamelist(amaxgames).Recommended = ("[DAPHNE]")
                                                ' Linear search from index 1 stops at the first slot
                                                ' holding this emulator number, so each emulator is
                                                ' recorded once.
                                                For ctr3 As Integer = 1 To UBound(EmuDaphFavs)
                                                    If EmuDaphFavs(ctr3).Emunum = 1000 Then
                                                        isaddedalready = True
                                                        Exit For
                                                    End If
                                                Next

                                                If Not isaddedalready Then
                                                    ' A new emulator goes into the next free EmuDaphFavs
                                                    ' slot under the laserdisc label.
                                                    dapctr += 1
                                                    EmuDaphFavs(dapctr).EmuName = LangText.Laserstart
                                                    EmuDaphFavs(dapctr).Emunum = 1000
                                                End If
                                            Else
                                                For ctr3 As Integer = 1 To UBound(EmuDaphFavs)
                                                    If EmuDaphFavs(ctr3).Emunum = CInt(arr1(1)) Then
                                                        isaddedalready = True
                                                        Exit For
                                                    End If
                                                Next

                                                If Not isaddedalready Then
                                                    dapctr += 1
                                                    EmuDaphFavs(dapctr).EmuName =
                                                        Emulators(CInt(arr1(1))).StartPageName
                                                    EmuDaphFavs(dapctr).Emunum = CInt(arr1(1))
                                                End If
                                            End If


                                            ' Emulator rows are appended after the filtered MAME
                                            ' rows, continuing the same slot counter.
                                            maxgames = amaxgames
                                            amaxgames += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While

                file.Close()
            End If
            ' sorgamelist is called only when at least one row was placed in gamelist.
            If amaxgames > 1 Then
                sorgamelist()
            End If
        End If

        'cater for emu favs with category filter
        If LCase(SpecialFilter) = "fav" AndAlso cat = "" AndAlso yr <> "" AndAlso
           yr <> "MAME" AndAlso manu = "" Then
            ' In this case yr carries an emulator's start page name (or the laserdisc label), not
            ' a year. Only favourites of that emulator are appended, while EmuDaphFavs is rebuilt
            ' from every enabled flagged favourite.
            ReDim EmuDaphFavs(120)
            pos = 0
            If System.IO.File.Exists(Application.StartupPath & "\DATA\gamelist.ini") Then
                Dim FInfo As New System.IO.FileInfo(Application.StartupPath & "\DATA\gamelist.ini")
                ' Open file and Store length of the file
                length = FInfo.Length
                file = System.IO.File.OpenText(Application.StartupPath & "\DATA\gamelist.ini")
                While pos < length
                    line = file.ReadLine
                    pos += Len(line & vbNewLine)
                    If InStr(line, "=") > 0 Then
                        arr1 = Split(line, "=")
                        If Trim(arr1(0)) Like "*EMU[1-9]" Or Trim(arr1(0)) Like "*EMU[1-9][0-9]" Or
                           Trim(arr1(0)) Like "*EMU[1-9][0-9][0-9]" Or Trim(arr1(0)) Like "*EMU1000" _
                                Then
                            line = Trim(arr1(1))
                            If InStr(line, "|") > 0 Then
                                arr1 = Split(line, "|")
                                If CBool(arr1(0)) = True Then
                                    If Emulators(CInt(arr1(1))).Enabled = True _
                                            OrElse (CInt(arr1(1)) = 1000 AndAlso UseDaphne = True) _
                                            Then
                                        Dim CheckGameType As String = "dsfjdsoifjosijrewo"
                                        If CInt(arr1(1)) = 1000 Then
                                            CheckGameType = LangText.Laserstart
                                        Else
                                            CheckGameType = Emulators(CInt(arr1(1))).StartPageName
                                        End If
                                        ' A row is written only when the emulator matches yr. A
                                        ' non-matching entry leaves the slot unwritten, and the
                                        ' EmuDaphFavs bookkeeping below still runs for it.
                                        If CheckGameType = yr Then
                                            gamelist(amaxgames).Zinc = CInt(arr1(1))
                                            gamelist(amaxgames).GameName = arr1(2)
                                            gamelist(amaxgames).GameInfo = arr1(3)
                                            gamelist(amaxgames).RomName = arr1(4)
                                            gamelist(amaxgames).Recommended = ("[EMU]")
                                        End If

                                        Dim isaddedalready As Boolean = False

                                        'do we include daphs or other utilities?
                                        If gamelist(amaxgames).Zinc = 1000 Then
                                            If UBound(arr1) > 4 AndAlso CheckGameType = yr _
                                                    Then gamelist(amaxgames).Category = arr1(5)
                                            If CheckGameType = yr _
                                                    Then gamelist(amaxgames).Recommended = ("[DAPHNE]")
                                            For ctr3 As Integer = 1 To UBound(EmuDaphFavs)
                                                If EmuDaphFavs(ctr3).Emunum = 1000 Then
                                                    isaddedalready = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not isaddedalready Then
                                                dapctr += 1
                                                EmuDaphFavs(dapctr).EmuName = LangText.Laserstart
                                                EmuDaphFavs(dapctr).Emunum = 1000
                                            End If
                                        Else
                                            For ctr3 As Integer = 1 To UBound(EmuDaphFavs)
                                                If EmuDaphFavs(ctr3).Emunum = CInt(arr1(1)) Then
                                                    isaddedalready = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not isaddedalready Then
                                                dapctr += 1
                                                EmuDaphFavs(dapctr).EmuName =
                                                    Emulators(CInt(arr1(1))).StartPageName
                                                EmuDaphFavs(dapctr).Emunum = CInt(arr1(1))
                                            End If
                                        End If

                                        ' Only matching entries take up a slot, so the next match
                                        ' reuses a slot that was left unwritten.
                                        If CheckGameType = yr _
                                                Then
                                            maxgames = amaxgames
                                            amaxgames += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While

                file.Close()
            End If
            If amaxgames > 1 Then
                sorgamelist()
            End If
        End If

        ' Drops up to two trailing blank names. For example, maxgames 5 with slots 5 and 4 blank
        ' becomes 3.
        If maxgames > 1 Then
            'check last item in the list for blank filter gamelist entry
            If Trim(gamelist(maxgames).GameName) = "" Then
                maxgames -= 1
            End If
            If Trim(gamelist(maxgames).GameName) = "" Then
                maxgames -= 1
            End If
        End If

        ' When slot 1 has no rom name, a single "no games" row is shown and maxgames is 1, so the
        ' list always has at least one row.
        If gamelist(1).RomName = "" Then
            gamelist(1).GameName = LangText.NoGamesFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds gamelistmemory and favarr from DATA\gamelist.txt, filling from index 1. The filter
    ''' arguments are only stored and do not limit what is loaded.
    ''' </summary>
    Sub LoadGameListMemory(Optional ByVal yr As String = "", Optional ByVal manu As String = "", Optional ByVal cat As String = "")
        YearFilter = yr
        CatFilter = cat
        ManuFilter = manu

        'refresh gamelistmemory
        ReDim gamelistmemory(10000)
        ' Both arrays start with 10000 slots and grow in steps of 10000 when a record passes the
        ' end.
        ReDim favarr(10000)
        Dim ctr As Integer = 1
        Dim nctr As Integer = 1
        Dim fInfo As New System.IO.FileInfo(Application.StartupPath & "\DATA\gamelist.txt")
        Dim line As String
        Dim linearray() As String
        Dim arr1(20) As String
        Dim f As Integer
        f = 0

        If fInfo.Exists Then

            Try
                line = ""
                Dim file As System.IO.StreamReader = System.IO.File.OpenText(Application.StartupPath & "\DATA\gamelist.txt")

                Dim search As String = file.ReadToEnd

                ' Lines split on CRLF, or on LF, which the program's writers end lines with on a
                ' host whose line end is LF. A file without any line break loads no games.
                search = Replace(search, vbCrLf, vbLf)
                If InStr(search, vbLf) > 0 Then
                    linearray = Split(search, vbLf)

                    For f = 0 To UBound(linearray)
                        line = linearray(f)
                        ' Requires a "|" at position 2 or later, so lines without a rom name
                        ' before the first "|", or without any "|", are skipped.
                        If InStr(line, "|") > 1 Then
                            arr1 = Split(line, "|")
                            ' A blank rom name or game name ends parsing of the whole file, not
                            ' just the current line.
                            If arr1(1) = "" OrElse arr1(0) = "" Then Exit For
                            If ctr > UBound(gamelistmemory) Then ReDim Preserve gamelistmemory(ctr + 10000)
                            ' Each entry records its own index in gamelistmemory.
                            gamelistmemory(ctr).MemoryNumber = ctr
                            gamelistmemory(ctr).RomName = arr1(0)
                            gamelistmemory(ctr).GameName = arr1(1)
                            ' Fields 2 to 5 are required. A line with fewer than six fields
                            ' throws, and the empty Catch then ends loading with the entries
                            ' parsed so far kept.
                            gamelistmemory(ctr).Manufacturer = arr1(2)
                            gamelistmemory(ctr).Year = arr1(3)

                            gamelistmemory(ctr).Working = CBool(arr1(4))
                            gamelistmemory(ctr).Category = arr1(5)

                            ' The optional fields come in groups (6; 7 to 9; 10 to 12; 13 to 15;
                            ' 16 and 17). Each test checks only the group's first index, so each
                            ' group must be present in full. Fields missing from a shorter line
                            ' keep their default values, apart from FullyWorking, which defaults
                            ' to True.
                            If UBound(arr1) > 5 Then
                                gamelistmemory(ctr).FullyWorking = CBool(arr1(6))
                            Else
                                gamelistmemory(ctr).FullyWorking = True
                            End If

                            If UBound(arr1) > 6 Then
                                gamelistmemory(ctr).Orientation = arr1(7)
                                gamelistmemory(ctr).XRes = CInt(arr1(8))
                                gamelistmemory(ctr).Yres = CInt(arr1(9))
                            End If
                            If UBound(arr1) > 9 Then
                                gamelistmemory(ctr).CloneOf = arr1(10)
                                gamelistmemory(ctr).GameInfo = arr1(11)
                                gamelistmemory(ctr).Recommended = arr1(12)
                            End If
                            If UBound(arr1) > 12 Then
                                gamelistmemory(ctr).NPlayers = arr1(13)
                                gamelistmemory(ctr).Zinc = CInt(arr1(14))
                                gamelistmemory(ctr).Favorite = CBool(arr1(15))
                            End If
                            If UBound(arr1) > 15 Then
                                gamelistmemory(ctr).Cocktail = CBool(arr1(16))
                                gamelistmemory(ctr).Control = arr1(17)
                            End If

                            ' Rom names of favourites are gathered in file order from favarr index
                            ' 1.
                            If gamelistmemory(ctr).Favorite = True _
                                    Then
                                If nctr > UBound(favarr) Then ReDim Preserve favarr(nctr + 10000)
                                favarr(nctr) = gamelistmemory(ctr).RomName
                                nctr += 1
                            End If
                            ctr += 1
                        End If
                    Next
                End If

                ' Shrinks the array to 200 blank slots past the last entry. LoadGamelist stops at
                ' the first blank rom name, so those slots end its scan.
                ReDim Preserve gamelistmemory(ctr + 200)

                file.Close()
            Catch ex As Exception
            End Try

        End If
        ' Trims favarr so that its last index, nctr, is one past the last favourite and is left
        ' blank.
        ReDim Preserve favarr(nctr)

        ' Runs when nothing was parsed. The placeholder keeps a blank rom name, so LoadGamelist's
        ' scan stops at slot 1 and shows its own "no games" row instead of copying this one.
        If gamelistmemory(1).GameName = "" Then
            ReDim Preserve gamelistmemory(2000)
            gamelistmemory(1).GameName = (LangText.NoGamesFound)
            gamelistmemory(1).RomName = ("")
            maxgames = 1
        End If
    End Sub

#End Region
End Class
