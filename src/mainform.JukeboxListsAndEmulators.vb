' Fills the shared gamelist array, which is 1-based with maxgames as its last used index, with
' rows for three menu views: the music library grouped by artist, album or genre; the ROM list of
' one emulator; and the jukebox playlist menu. Each routine sets the YearFilter, CatFilter and
' ManuFilter globals, clears the list with ClearGameList and then writes rows from index 1.
' Afterwards it drops up to two trailing rows whose GameName is blank. If row 1 is still empty, it
' puts a localized "nothing found" text there with an empty RomName and sets maxgames to 1.
' LoadEmu scans the ROM folder only while the emulator has no map file; it saves what it finds as
' a .map file, stores that path, and then reads the list back through Loadmapfile, so later calls
' skip the scan.
Imports RalveRix.RalveRix.Module1
Imports RalveRix.FileTypesLIB
Imports RalveRix.SkinFileLIB
Imports RalveRix.RalveRix.FileZipNET
Imports RalveRix.RalveRix.ArtworkVideos
Imports RalveRix.RalveRix.RomImages
Imports RalveRix.RalveRix.ImageNLD2
Imports RalveRix.RalveRix.Memory
Imports RalveRix.RalveRix.DTOOLS
Imports RalveRix.RalveRix.USBLIBRARY
Imports RalveRix.RalveRix.WMP
Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Jukebox Load Routines for new version "

    Public Sub LoadJukeBoxByType(Optional ByVal typeto As Integer = 0)

        'ByArtist = 0
        'ByAlbum = 1
        'ByGenre = 2

        DownloadAlbumStatus = 1

        ' In every grouping view, YearFilter and ManuFilter are cleared and CatFilter holds the
        ' localized name of the chosen view.
        YearFilter = ""
        ManuFilter = ""
        CatFilter = ""

        If typeto = 0 Then CatFilter = LangText.byartist
        If typeto = 1 Then CatFilter = LangText.byalbum
        If typeto = 2 Then CatFilter = LangText.bygenre

        Dim i As Integer
        Dim e As Integer = 1

        Dim szTriArray() As String
        Dim sztemp As String

        i = 1
        ClearGameList()
        ' The array starts with slots 0 and 1, and each track grows it by one, so after the loop
        ' there are unset slots at index 0 and at the end. Nothing sorts before any string, so
        ' both move to the front; the loop from 1 meets one of them, Split turns it into a single
        ' empty field, and the empty-key test skips it.
        ReDim szTriArray(e)
        For i = 1 To UBound(mpl)

            If typeto = 0 Then szTriArray(e) = mpl(i).Artist
            If typeto = 1 Then
                If mpl(i).Artist = "" Then
                    szTriArray(e) = mpl(i).Album + " (Unknown)"
                Else
                    szTriArray(e) = mpl(i).Album + " (" + mpl(i).Artist + ")"
                End If
            End If
            If typeto = 2 Then szTriArray(e) = mpl(i).Genre

            ' Each entry holds six fields joined by "[|SP|]": the sort key, the artist, the album
            ' label, the genre, the raw album and the folder. For example, in album view a track
            ' by A on album X in D:\Music\A\x.mp3 gives "X (A)[|SP|]A[|SP|]X
            ' (A)[|SP|]Rock[|SP|]X[|SP|]D:\Music\A".
            szTriArray(e) = szTriArray(e) + "[|SP|]" + mpl(i).Artist
            If mpl(i).Artist = "" Then
                szTriArray(e) = szTriArray(e) + "[|SP|]" + mpl(i).Album + " (Unknown)"
            Else
                szTriArray(e) = szTriArray(e) + "[|SP|]" + mpl(i).Album + " (" + mpl(i).Artist + ")"
            End If
            szTriArray(e) = szTriArray(e) + "[|SP|]" + mpl(i).Genre
            szTriArray(e) = szTriArray(e) + "[|SP|]" + mpl(i).Album
            ' The folder is taken up to the last backslash only when that backslash comes after
            ' the first character; otherwise "c:\" is stored.
            If InStrRev(mpl(i).SourceURL, "\") > 1 Then
                szTriArray(e) = szTriArray(e) + "[|SP|]" + Mid(mpl(i).SourceURL, 1, InStrRev(mpl(i).SourceURL, "\") - 1)
            Else
                szTriArray(e) = szTriArray(e) + "[|SP|]" + "c:\"
            End If
            e = e + 1
            ReDim Preserve szTriArray(e)

            If typeto = 0 Then sztemp = mpl(i).Artist
            If typeto = 1 Then
                If mpl(i).Artist = "" Then
                    sztemp = mpl(i).Album + " (Unknown)"
                Else
                    sztemp = mpl(i).Album + " (" + mpl(i).Artist + ")"
                End If
            End If
            If typeto = 2 Then sztemp = mpl(i).Genre
        Next

        'now do the sort
        Array.Sort(szTriArray)
        e = 1
        sztemp = ""
        For i = 1 To UBound(szTriArray)
            Dim megainfo2() As String = Split(szTriArray(i), "[|SP|]")
            ' The key must be non-empty and differ, ignoring case, from the last key that made a
            ' row, so after sorting "ABBA" followed by "abba" gives one row. sztemp changes only
            ' when a row is written.
            If megainfo2(0) = "" = False AndAlso LCase(megainfo2(0)) <> LCase(sztemp) Then
                ' In album view, a key of " (Unknown)" (no album and no artist) is skipped, as is
                ' a key of " (artist)" (no album but a known artist).
                If typeto <> 1 OrElse megainfo2(0) <> " (Unknown)" Then
                    If megainfo2(0) <> " (" + megainfo2(1) + ")" Then

                        gamelist(e).RomName = "||typejke||"
                        gamelist(e).GameName = megainfo2(0)
                        gamelist(e).Category = megainfo2(1)
                        ' Year is tested here before the next line sets it, so this test sees the
                        ' value the row already held.
                        If gamelist(e).Category = "" AndAlso Trim(gamelist(e).Year) = "" Then gamelist(e).Category = "ABC|Unknown|ABC"
                        gamelist(e).Year = megainfo2(2)
                        ' Row fields, in order: Category is the artist, Year is the album label,
                        ' Recommended is the raw album and GameInfo2 is the folder.
                        gamelist(e).Recommended = megainfo2(4) 'used to store real album name as A - B frequently messes with GameName when used as a NORMAL album

                        gamelist(e).GameInfo2 = megainfo2(5)

                        ' In album view, two rows with the same raw album (ignoring case) are
                        ' merged. "X (A)" directly followed by "X (B)" turns the earlier row into
                        ' "X (Various Artists)" with the newer folder. Decrementing e makes the
                        ' next distinct key overwrite the current slot.
                        If e <> 1 And typeto = 1 Then
                            If LCase(gamelist(e).Recommended) = LCase(gamelist(e - 1).Recommended) Then
                                gamelist(e - 1).Year = gamelist(e).Recommended + " (" + LangText.VariousArtists + ")"
                                gamelist(e - 1).GameName = gamelist(e).Recommended + " (" + LangText.VariousArtists + ")"
                                gamelist(e - 1).GameInfo2 = gamelist(e).GameInfo2
                                e -= 1
                            Else
                                ' When the album's row is not directly before this one, the search
                                ' walks back to row 1. The nearest earlier row with the same raw
                                ' album is relabelled, and the current slot is freed the same way.
                                Dim k As Integer = e - 1
                                Dim fallenalbum As Boolean = False
                                For k = e - 1 To 1 Step -1
                                    If LCase(gamelist(e).Recommended) = LCase(gamelist(k).Recommended) Then
                                        gamelist(k).Year = gamelist(e).Recommended + " (" + LangText.VariousArtists + ")"
                                        gamelist(k).GameName = gamelist(e).Recommended + " (" + LangText.VariousArtists + ")"
                                        gamelist(k).GameInfo2 = gamelist(e).GameInfo2
                                        e -= 1
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' maxgames follows the last row kept, so a slot freed by a merge falls
                        ' outside the list.
                        maxgames = e

                        e = e + 1
                        sztemp = megainfo2(0)
                    End If
                End If
            End If
        Next

        ' Blank rows at the end are trimmed, at most two of them.
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1


        If gamelist(1).GameName = "" Then
            If typeto = 0 Then gamelist(1).GameName = LangText.NoArtistsFound
            If typeto = 1 Then gamelist(1).GameName = LangText.NoAlbumsFound
            If typeto = 2 Then gamelist(1).GameName = LangText.NoGenresFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If


    End Sub


#End Region


#Region " Normal Emulators Loading Routine "

    ''' <summary>
    ''' The cat, manu and yr arguments become the filter globals and are also passed on to
    ''' Loadmapfile, which builds the list in both branches.
    ''' </summary>
    Public Sub LoadEmu(ByVal EmuNum As Integer, Optional ByVal cat As String = "", Optional ByVal manu As String = "", Optional ByVal yr As String = "")

        ' ValidateEmus runs only while the ValidatedEMUS flag is False, which is once until
        ' something resets the flag.
        If ValidatedEMUS = False Then ValidateEmus() : ValidatedEMUS = True

        YearFilter = yr
        CatFilter = cat
        ManuFilter = manu

        LoadAdvancedEmuConfig(EmuNum)

        ClearGameList()


        Dim countert As Integer = 1
        Dim trm As String
        Dim tempDesc As String = ""
        Dim tempName As String = ""
        Dim tempFull As String = ""
        Dim tmpmpan As String = ""
        Dim szPrev As String = ""

        ' An empty MapFile means no map exists yet for this emulator, so the ROM folder is
        ' scanned.
        If Emulators(EmuNum).MapFile = "" Then


            ' RomPath has doubled backslashes collapsed and forward slashes turned into
            ' backslashes before RomFilter selects the files.
            For Each _file As IO.FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(Emulators(EmuNum).RomPath, "\\", "\"), "/", "\"), "", Emulators(EmuNum).RomFilter, False)
                ' The name is taken with backslashes, as Windows gives it, on any host.
                trm = Replace(_file.FullName, IO.Path.DirectorySeparatorChar, "\")

                If TypeOf _file Is IO.DirectoryInfo Then Continue For

                ' The name is cut from after the last backslash to the last dot. For "C:\roms\Pac
                ' Man.zip" the last backslash is at 8 and the last dot at 16, so Mid(trm, 9, 8)
                ' gives "Pac Man."; its trailing dot is removed, leaving "Pac Man".
                If InStr(trm, ".") > 0 Then
                    tmpmpan = Mid(trm, InStrRev(trm, "\") + 1, InStrRev(trm, ".") - 1 - InStrRev(trm, "\") + 1)
                    If Strings.Right(tmpmpan, 1) = "." Then tmpmpan = Strings.Left(tmpmpan, Len(tmpmpan) - 1)
                    If Strings.Right(tmpmpan, 1) = " " Then tmpmpan = Strings.Left(tmpmpan, Len(tmpmpan) - 1)

                    szPrev = tmpmpan
                Else
                    tmpmpan = Mid(trm, InStrRev(trm, "\") + 1)
                    If Strings.Right(tmpmpan, 1) = " " Then tmpmpan = Strings.Left(tmpmpan, Len(tmpmpan) - 1)
                    szPrev = tmpmpan
                End If

                ' tempDesc is the file name with its extension. It becomes GameInfo and the first
                ' token of each map line.
                tempDesc = Mid(trm, InStrRev(trm, "\") + 1)

                szPrev = Trim(szPrev)
                tmpmpan = Trim(tmpmpan)
                tempDesc = Trim(tempDesc)

                If Emulators(EmuNum).ReplaceDash = True Then
                    tmpmpan = Replace(tmpmpan, "-", " ")
                End If
                If Emulators(EmuNum).ReplaceUnder = True Then
                    tmpmpan = Replace(tmpmpan, "_", " ")
                End If
                ' Each pass shrinks a run of n spaces to ceil(n/2), so these 14 passes reduce any
                ' run of up to 16384 spaces to a single space.
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                tmpmpan = Replace(tmpmpan, "  ", " ")
                If Strings.Right(tmpmpan, 1) = " " Then tmpmpan = Strings.Left(tmpmpan, Len(tmpmpan) - 1)

                ' The name is first turned into sentence case, then each word is capitalized. A
                ' space is appended so that the last word also ends at a space. For example,
                ' "super MARIO bros" becomes "Super mario bros ", and the loop then builds "Super
                ' Mario Bros"; the closing Mid adds the empty remainder.
                If Emulators(EmuNum).Capitals = True Then
                    Dim mysz = ""
                    mysz = UCase(Mid(tmpmpan, 1, 1))
                    If Len(tmpmpan) > 1 Then mysz += LCase(Mid(tmpmpan, 2))
                    tmpmpan = mysz

                    Dim j As Integer = 1
                    tempName = ""
                    tempFull = ""
                    If InStr(j, tmpmpan, " ") > 0 Then
                        tmpmpan = tmpmpan + " "
                        Do While InStr(j, tmpmpan, " ") > 0 AndAlso j < Len(tmpmpan)
                            If tempName <> "" Then tempName += " "
                            tempFull = Mid(tmpmpan, j, InStr(j, tmpmpan, " ") - j)
                            j = InStr(j, tmpmpan, " ") + 1
                            tempName += UCase(Mid(tempFull, 1, 1))
                            If Len(tempFull) > 1 Then tempName += LCase(Mid(tempFull, 2))
                        Loop
                        tempName += Mid(tmpmpan, j)
                        tmpmpan = tempName
                    End If
                End If

                ' RomName keeps the file name without extension, unaffected by the dash,
                ' underscore and capital options, while GameName carries the cleaned display name.
                gamelist(countert).RomName = szPrev
                gamelist(countert).GameName = tmpmpan

                ' Everything from the first "(" onward is cut, so "Pac Man (USA)" becomes "Pac
                ' Man".
                If Emulators(EmuNum).RemoveBrackets Then
                    If InStr(gamelist(countert).GameName, "(") > 0 Then
                        gamelist(countert).GameName = Mid(gamelist(countert).GameName, 1, InStr(gamelist(countert).GameName, "(") - 1)
                        gamelist(countert).GameName = Replace(gamelist(countert).GameName, "(", "")
                        gamelist(countert).GameName = Replace(gamelist(countert).GameName, ")", "")
                        gamelist(countert).GameName = Trim(gamelist(countert).GameName)
                    End If
                End If

                gamelist(countert).GameInfo = tempDesc
                maxgames = countert
                countert = countert + 1
            Next
            'end not mame version

            If gamelist(1).RomName <> "" Then
                ' Each map line holds the file name, a space and the display name in double
                ' quotes, for example Pac Man.zip "Pac Man". Trim(EmuNum) turns the number into
                ' text for the file name.
                Dim testy As IO.StreamWriter = IO.File.CreateText(Application.StartupPath + "\DATA\EMU_" + Trim(EmuNum) + ".map")
                For countert = 1 To maxgames
                    testy.WriteLine(gamelist(countert).GameInfo + " " + Chr(34) + gamelist(countert).GameName + Chr(34))
                Next
                testy.Flush()
                testy.Close()
                ' Once MapFile is stored, later calls take the Else branch. A scan that finds
                ' nothing writes no map, so the next call scans again.
                Emulators(EmuNum).MapFile = Application.StartupPath + "\DATA\EMU_" + Trim(EmuNum) + ".map"
                '>>2.726
                ClearGameList()
                ' The list is cleared and rebuilt from the new map, so both branches produce their
                ' rows through Loadmapfile with the same filters.
                Loadmapfile(Emulators(EmuNum).MapFile, EmuNum, cat, manu, yr)
                '<<2.726
            End If
        Else
            Loadmapfile(Emulators(EmuNum).MapFile, EmuNum, cat, manu, yr)
        End If
        ' sorgamelist runs before the trailing-blank trim and the empty check.
        sorgamelist()

        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1

        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoGamesFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If

    End Sub

#End Region

#Region " JukeBox File Loading Routines"


    ''' <summary>
    ''' The parameters come in the order year, manufacturer, category, while LoadEmu takes category,
    ''' manufacturer, year.
    ''' </summary>
    Public Sub LoadJukeBoxPlaylists(Optional ByVal yr As String = "", Optional ByVal manu As String = "", Optional ByVal cat As String = "")

        DownloadAlbumStatus = 1

        YearFilter = yr
        CatFilter = cat
        ManuFilter = manu

        Dim filtering As Boolean = False
        If YearFilter <> "" OrElse CatFilter <> "" OrElse ManuFilter <> "" Then filtering = True
        Dim intx As Integer = 1
        Dim i As Integer

        i = 1
        ClearGameList()
        Dim islazy As Boolean = True

        ' In list types 110 to 117, a karaoke start row leads the menu when PlayList has entries
        ' and CurrentTracks has a title at index 0, 1 or its last index.
        If GameListType >= 110 AndAlso GameListType <= 117 AndAlso UBound(PlayList) > 0 AndAlso (CurrentTracks(1).Title <> "" = True Or CurrentTracks(UBound(CurrentTracks)).Title <> "" = True Or CurrentTracks(0).Title <> "" = True) Then
            gamelist(intx).GameName = "[" + LangText.startkaraoke + "]"
            gamelist(intx).RomName = "[" + LangText.startkaraoke + "]"
            gamelist(intx).Category = ""
            gamelist(intx).Year = ""
            gamelist(intx).Manufacturer = ""
            gamelist(intx).GameInfo = ""
            maxgames = intx
            intx += 1
        End If

        ' The action rows carry the same bracketed localized text in RomName and GameName.
        gamelist(intx).GameName = "[" + LangText.ClearCurrentPlaylist + "]"
        gamelist(intx).RomName = "[" + LangText.ClearCurrentPlaylist + "]"
        gamelist(intx).Category = ""
        gamelist(intx).Year = ""
        gamelist(intx).Manufacturer = ""
        gamelist(intx).GameInfo = ""
        maxgames = intx
        intx += 1

        gamelist(intx).GameName = "[" + LangText.ShufflePlaylist + "]"
        gamelist(intx).RomName = "[" + LangText.ShufflePlaylist + "]"
        gamelist(intx).Category = ""
        gamelist(intx).Year = ""
        gamelist(intx).Manufacturer = ""
        gamelist(intx).GameInfo = ""
        maxgames = intx
        intx += 1

        gamelist(intx).GameName = "[" + LangText.ViewPlaylist + "]"
        gamelist(intx).RomName = "[" + LangText.ViewPlaylist + "]"
        gamelist(intx).Category = ""
        gamelist(intx).Year = ""
        gamelist(intx).Manufacturer = ""
        gamelist(intx).GameInfo = ""
        maxgames = intx

        ' List types 10 to 17 also get a Visualize row. The field resets below apply to whichever
        ' row intx now points at.
        If GameListType >= 10 AndAlso GameListType <= 17 Then
            intx += 1
            gamelist(intx).GameName = "[" + LangText.Visualize + "]"
            gamelist(intx).RomName = "[" + LangText.Visualize + "]"
            maxgames = intx
        End If

        gamelist(intx).Category = ""
        gamelist(intx).Year = ""
        gamelist(intx).Manufacturer = ""
        gamelist(intx).GameInfo = ""


        If GameListType >= 10 AndAlso GameListType <= 17 Then


            Dim cdtitle As String = ""
            ' An error from getcdtitle is swallowed, leaving the title empty so that no CD rows
            ' are added.
            Try
                cdtitle = getcdtitle()
            Catch
            End Try

            If cdtitle <> "" Then
                intx += 1
                gamelist(intx).GameName = "[CD: " + cdtitle + "]"
                gamelist(intx).RomName = "-|-CD-|-"
                gamelist(intx).Category = ""
                gamelist(intx).Year = ""
                gamelist(intx).Manufacturer = ""
                gamelist(intx).GameInfo = ""
                maxgames = intx
                ' The rip row is added only when a CD title was found and EnableRipCD is True.
                If EnableRipCD = True Then
                    intx += 1
                    gamelist(intx).GameName = "[CD: " + LangText.ripthiscd + "]"
                    gamelist(intx).RomName = "-|-CDRIP-|-"
                    gamelist(intx).Category = ""
                    gamelist(intx).Year = ""
                    gamelist(intx).Manufacturer = ""
                    gamelist(intx).GameInfo = ""
                    maxgames = intx

                End If
            End If

            intx += 1
            gamelist(intx).GameName = LangText.allmusic
            gamelist(intx).RomName = LangText.allmusic
            gamelist(intx).Category = ""
            gamelist(intx).Year = ""
            gamelist(intx).Manufacturer = ""
            gamelist(intx).GameInfo = ""
            maxgames = intx
            intx += 1

            ' Playlist names are read from WMPPlaylists starting at index 1, and empty names are
            ' skipped.
            For i = 1 To UBound(WMPPlaylists)
                If WMPPlaylists(i) <> "" Then
                    gamelist(intx).GameName = WMPPlaylists(i)
                    gamelist(intx).RomName = WMPPlaylists(i)
                    gamelist(intx).Category = ""
                    gamelist(intx).Year = ""
                    gamelist(intx).Manufacturer = ""
                    gamelist(intx).GameInfo = ""
                    maxgames = intx
                    intx += 1
                End If
            Next

        End If

        ' In list types 10 to 17, the action rows are sorted together with the playlist names.
        If GameListType >= 10 And GameListType <= 17 Then
            sorgamelist()
        End If
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoMusicFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If

    End Sub

#End Region


End Class
