' Builds the per-game menu shown for a ROM of the current emulator: a play entry, one entry per
' artwork image found, a favorites toggle, the wrapped description lines, and play statistics, all
' written into gamelist from index 1 up to maxgames. The ROM path is reduced to a database key and
' to a display name, and metadata is taken from the first matching Emulators(CurEmulator).dset
' record. Artwork comes from the emulator's TitlePath, BoxPath and CartPath folders, and when
' gxenabled the same files are pushed into every GameExtenderThreadinfos entry. With noc set, only
' tmpgamelist and the artwork paths are refreshed, and gamelist and maxgames are left as they
' were.
Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rows are written through the cursor ffother in a fixed order, so their indices depend on
    ''' which images and description exist; rows that are not actions carry romname "||TEXT||", and
    ''' the favorites row carries "Fav".
    ''' </summary>
    Public Sub LoadGameInfoEMU(ByVal RomPath As String, Optional ByVal noc As Boolean = False)
        ' With noc True the current list is kept, because the rest of the method never writes
        ' gamelist on that path.
        If noc = False Then ClearGameList()

        ' The filters are cleared on both paths, including when noc is True.
        YearFilter = ""
        CatFilter = ""
        ManuFilter = ""
        Dim curRom As String
        Dim extratext As String
        Dim artworkword As String

        curRom = RomPath

        ' A "(" or "[" only cuts when it is past the first character, and curRom keeps any
        ' directory part of RomPath, so the match below compares the lowercased GoodName with that
        ' whole remainder; for example "Tetris (USA).gb" becomes "tetris".
        If InStr(RomPath, "(") > 1 Then curRom = Mid(curRom, 1, InStr(curRom, "(") - 1)
        ' These tests read curRom itself, so they do not depend on gamelist or ReusedInt. The loop
        ' at 40 overwrites ReusedInt.
        If InStr(curRom, "[") > 1 Then curRom = Mid(curRom, 1, InStr(curRom, "[") - 1)
        ' The first "." only has to be present past position 1, but the cut is made at the last
        ' one, so "a.b.zip" becomes "a.b".
        If InStr(curRom, ".") > 1 Then curRom = Mid(curRom, 1, InStrRev(curRom, ".") - 1)

        curRom = LCase(Trim(curRom))

        Dim genre As String
        Dim year As String
        Dim manuf As String

        Dim ffother As Integer

        ' If no record matches, genre keeps this default, while extratext, year and manuf stay
        ' unassigned (Nothing), which VB compares as equal to "", so the later description test
        ' adds no text rows.
        genre = Emulators(CurEmulator).TitleText

        If CStr(Emulators(CurEmulator).DatabaseNAME) <> "" Then

            ' Element 0 of dset is never compared, and Exit For makes the first matching GoodName
            ' win over any duplicates.
            For ReusedInt = 1 To UBound(Emulators(CurEmulator).dset)

                If CStr(curRom) = LCase(CStr(Emulators(CurEmulator).dset(ReusedInt).GoodName)) Then
                    extratext = CStr(Emulators(CurEmulator).dset(ReusedInt).Description)
                    genre = CStr(Emulators(CurEmulator).dset(ReusedInt).Category)
                    year = CStr(Emulators(CurEmulator).dset(ReusedInt).Year)
                    manuf = CStr(Emulators(CurEmulator).dset(ReusedInt).Developer)
                    Exit For
                End If

            Next 'ReusedInt

        End If

        ' ffother is the index of the last row written; row 1 is the play entry, so artwork rows
        ' start at 2.
        ffother = 1

        Dim romcat As String

        romcat = RomPath
        ' All six image slots are emptied on every entry so artwork from an earlier game cannot
        ' linger; only slots 1 to 3 are refilled below.
        If gxenabled = True Then
            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                GameExtenderThreadinfos(ReusedInt).otherimage1 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage2 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage3 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage4 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage5 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage6 = ""
            Next ReusedInt
        End If

        Dim romfprev As String

        ' A dot after the last backslash is treated as an extension. With no backslash InStrRev
        ' returns 0 and the comparison still works.
        If InStrRev(romcat, ".") > InStrRev(romcat, "\") Then
            ' The length taken is lastdot minus lastslash, which includes the dot; for
            ' "C:\roms\Mario Bros.nes" that is Mid from 9 for 11 characters, "Mario Bros.", and
            ' the next line drops the dot.
            romfprev = Mid(romcat, InStrRev(romcat, "\") + 1, InStrRev(romcat, ".") - 1 - InStrRev(romcat, "\") + 1)
            If Microsoft.VisualBasic.Right(romfprev, 1) = "." Then romfprev = Microsoft.VisualBasic.Left(romfprev, Len(romfprev) - 1)
            ' Only one trailing space is removed here, as in "Game .zip"; Trim below handles the
            ' rest.
            If Microsoft.VisualBasic.Right(romfprev, 1) = " " Then romfprev = Microsoft.VisualBasic.Left(romfprev, Len(romfprev) - 1)

            romcat = romfprev
        Else
            ' Without an extension the whole tail after the last backslash is used, or the whole
            ' string when there is no backslash.
            romfprev = Mid(romcat, InStrRev(romcat, "\") + 1)
            If Microsoft.VisualBasic.Right(romfprev, 1) = " " Then romfprev = Microsoft.VisualBasic.Left(romfprev, Len(romfprev) - 1)
            romcat = romfprev
        End If

        Dim RomDOSPath As String

        ' RomDOSPath is the file name with its extension and ends up in GameInfo of the play row.
        RomDOSPath = Mid(RomPath, InStrRev(RomPath, "\") + 1)
        romcat = Trim(romcat)
        romfprev = Trim(romfprev)
        RomDOSPath = Trim(RomDOSPath)

        ' Dashes and underscores are replaced only in the display name; romcat keeps them because
        ' it is the name used for artwork lookups and for the favorites and stats keys.
        If Emulators(CurEmulator).ReplaceDash = True Then romfprev = Replace(romfprev, "-", " ")
        If Emulators(CurEmulator).ReplaceUnder = True Then romfprev = Replace(romfprev, "_", " ")

        ' Each pass turns a run of n spaces into ceil(n/2), so these 14 passes reduce any run of
        ' up to 16384 spaces to one.
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")
        romfprev = Replace(romfprev, "  ", " ")

        ' A single trailing space left by a replaced dash or underscore is dropped.
        If Microsoft.VisualBasic.Right(romfprev, 1) = " " Then romfprev = Microsoft.VisualBasic.Left(romfprev, Len(romfprev) - 1)

        Dim tStr As String
        Dim tmpstr As String
        Dim tmpstrfull As String

        Dim ii As Integer

        ' Title casing: the whole name is first lowercased with a capital first letter, then, if
        ' it has spaces, every word after a space is capitalised as well; a name without spaces
        ' only gets the first step.
        If Emulators(CurEmulator).Capitals = True Then

            tStr = ""

            tStr = UCase(Mid(romfprev, 1, 1))
            If Len(romfprev) > 1 Then tStr = tStr & LCase(Mid(romfprev, 2))

            romfprev = tStr

            ii = 1

            tmpstr = ""
            tmpstrfull = ""

            If InStr(ii, romfprev, " ") > 0 Then
                ' The appended space makes the last word end in a space too, so the loop can cut
                ' every word the same way.
                romfprev = romfprev & " "

                ' Trace for "Super mario bros ": words "Super", "mario" and "bros" are cut at
                ' spaces 6, 12 and 17, and ii ends at 18, which exceeds Len 17 and stops the loop.
                Do While InStr(ii, romfprev, " ") > 0 AndAlso ii < Len(romfprev)

                    If tmpstr <> "" Then tmpstr = tmpstr & " "
                    tmpstrfull = Mid(romfprev, ii, (InStr(ii, romfprev, " ") - ii))
                    ii = InStr(ii, romfprev, " ") + 1

                    tmpstr = tmpstr & UCase(Mid(tmpstrfull, 1, 1))
                    If Len(tmpstrfull) > 1 Then tmpstr = tmpstr & LCase(Mid(tmpstrfull, 2))

                Loop
                ' This appends whatever follows the last cut space; in the trace above Mid from 18
                ' is empty, so the added space is not kept and the result is "Super Mario Bros".
                tmpstr = tmpstr & Mid(romfprev, ii)

                romfprev = tmpstr

            End If

        End If

        ' Row 1 first receives the display name so that the bracket removal below can work on it
        ' before the row is finished.
        If noc = False Then
            gamelist(1).romname = romcat
            gamelist(1).GameName = romfprev
        End If

        ' Everything from the first "(" onward is dropped, for example "Tetris (USA)" becomes
        ' "Tetris". When noc is True gamelist(1) is read but never written.
        If Emulators(CurEmulator).RemoveBrackets = True Then
            If InStr(gamelist(1).GameName, "(") > 0 Then
                If noc = False Then
                    gamelist(1).GameName = Mid(gamelist(1).GameName, 1, InStr(gamelist(1).GameName, "(") - 1)
                    gamelist(1).GameName = Replace(gamelist(1).GameName, "(", "")
                    gamelist(1).GameName = Replace(gamelist(1).GameName, ")", "")
                    gamelist(1).GameName = Trim(gamelist(1).GameName)
                End If
            End If
        End If

        If noc = False Then
            gamelist(1).GameInfo = RomDOSPath
            gamelist(1).Category = genre

            gamelist(1).year = year
            gamelist(1).Manufacturer = manuf
            ' tmpgamelist is assigned here, before GameName is replaced, and serves as the
            ' template for each artwork row; its romname is the name used for every image lookup.
            tmpgamelist = gamelist(1)

            ' Row 1 is the play action, so its visible label is replaced by the language text.
            gamelist(1).GameName = LangText.PlayThisGame
        Else
            ' Only the fields needed for artwork lookups and later callers are refreshed; no row
            ' is added.
            With tmpgamelist

                tmpgamelist.romname = romcat
                tmpgamelist.GameInfo = RomDOSPath

                tmpgamelist.Category = Emulators(CurEmulator).TitleText

                tmpgamelist.Category = Emulators(CurEmulator).TitleText

            End With
        End If

        Dim megamatexts() As String
        ' Descriptions use "[-LF-]" as a paragraph break. Each Replace halves runs of the marker,
        ' so two passes turn runs of up to four into one before splitting.
        megamatexts = Split(Replace(Replace(extratext, "[-LF-][-LF-]", "[-LF-]"), "[-LF-][-LF-]", "[-LF-]"), "[-LF-]")

        Dim timessplayed As Integer
        Dim lastplayed As String

        ' Without best matching, an image must be named exactly romname plus ".png" or ".jpg" in
        ' each folder.
        If SnapBestMatch = False Then
            If CStr(Emulators(CurEmulator).TitlePath) <> "" Then
                ' Either extension adds the row; the file check is repeated below to decide which
                ' one the extender gets.
                If IO.File.Exists(Emulators(CurEmulator).TitlePath + "\" & tmpgamelist.romname & ".png") = True OrElse IO.File.Exists(Emulators(CurEmulator).TitlePath + "\" & tmpgamelist.romname & ".jpg") = True Then
                    If noc = False Then
                        ffother = ffother + 1
                        ' Rows are added in title, box, cartridge order, so with only a title and
                        ' a cartridge image these land at 2 and 3; NPlayers holds a fixed tag
                        ' naming the image kind.
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Title
                        gamelist(ffother).NPlayers = "TITLE"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then

                        ' When both files exist the png is used.
                        If IO.File.Exists(Emulators(CurEmulator).TitlePath + "\" & tmpgamelist.romname & ".png") = True Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage1 = Emulators(CurEmulator).TitlePath + "\" & tmpgamelist.romname & ".png"
                            Next ReusedInt
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage1 = Emulators(CurEmulator).TitlePath + "\" & tmpgamelist.romname & ".jpg"
                            Next ReusedInt
                        End If

                    End If
                End If
            End If

            If CStr(Emulators(CurEmulator).BoxPath) <> "" Then
                If IO.File.Exists(Emulators(CurEmulator).BoxPath + "\" & tmpgamelist.romname & ".png") = True OrElse IO.File.Exists(Emulators(CurEmulator).BoxPath + "\" & tmpgamelist.romname & ".jpg") = True Then
                    If noc = False Then
                        ffother = ffother + 1
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Box
                        gamelist(ffother).NPlayers = "BOX"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then

                        If IO.File.Exists(Emulators(CurEmulator).BoxPath + "\" & tmpgamelist.romname & ".png") = True Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage2 = Emulators(CurEmulator).BoxPath + "\" & tmpgamelist.romname & ".png"
                            Next ReusedInt
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage2 = Emulators(CurEmulator).BoxPath + "\" & tmpgamelist.romname & ".jpg"
                            Next ReusedInt
                        End If

                    End If
                End If
            End If

            If CStr(Emulators(CurEmulator).CartPath) <> "" Then
                If IO.File.Exists(Emulators(CurEmulator).CartPath + "\" & tmpgamelist.romname & ".png") = True OrElse IO.File.Exists(Emulators(CurEmulator).CartPath + "\" & tmpgamelist.romname & ".jpg") = True Then
                    If noc = False Then
                        ffother = ffother + 1
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Cartridge
                        gamelist(ffother).NPlayers = "CART"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then

                        If IO.File.Exists(Emulators(CurEmulator).CartPath + "\" & tmpgamelist.romname & ".png") = True Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage3 = Emulators(CurEmulator).CartPath + "\" & tmpgamelist.romname & ".png"
                            Next ReusedInt
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage3 = Emulators(CurEmulator).CartPath + "\" & tmpgamelist.romname & ".jpg"
                            Next ReusedInt
                        End If

                    End If
                End If
            End If

        Else
            ' With best matching, FindGoodSetFileMatch2 returns a file name that is joined to the
            ' folder with "\", or "" when nothing fits, and png is tried before jpg.
            If CStr(Emulators(CurEmulator).TitlePath) <> "" Then
                artworkword = ""
                artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).TitlePath, tmpgamelist.romname, "png")
                If CStr(artworkword) = "" Then

                    artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).TitlePath, tmpgamelist.romname, "jpg")

                End If

                If CStr(artworkword) <> "" Then
                    If noc = False Then

                        ffother = ffother + 1
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Title
                        gamelist(ffother).NPlayers = "TITLE"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage1 = Emulators(CurEmulator).TitlePath + "\" & artworkword
                        Next ReusedInt
                    End If
                End If
            End If

            If CStr(Emulators(CurEmulator).BoxPath) <> "" Then
                artworkword = ""
                artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).BoxPath, tmpgamelist.romname, "png")

                If CStr(artworkword) = "" Then
                    artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).BoxPath, tmpgamelist.romname, "jpg")
                End If

                If CStr(artworkword) <> "" Then
                    If noc = False Then
                        ffother = ffother + 1
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Box
                        gamelist(ffother).NPlayers = "BOX"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage2 = Emulators(CurEmulator).BoxPath + "\" & artworkword
                        Next ReusedInt
                    End If
                End If
            End If
            If CStr(Emulators(CurEmulator).CartPath) <> "" Then
                artworkword = ""
                artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).CartPath, tmpgamelist.romname, "png")
                If CStr(artworkword) = "" Then
                    artworkword = FindGoodSetFileMatch2(Emulators(CurEmulator).CartPath, tmpgamelist.romname, "jpg")
                End If

                If CStr(artworkword) <> "" Then
                    If noc = False Then
                        ffother = ffother + 1
                        gamelist(ffother) = tmpgamelist
                        gamelist(ffother).GameName = LangText.Cartridge
                        gamelist(ffother).NPlayers = "CART"
                        gamelist(ffother).Category = genre
                        gamelist(ffother).Year = year
                        gamelist(ffother).Manufacturer = manuf
                    End If
                    If gxenabled = True Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage3 = Emulators(CurEmulator).CartPath + "\" & artworkword
                        Next ReusedInt
                    End If
                End If
            End If

        End If

        Dim isfav As String
        Dim gfav As Boolean
        Dim nlast As Boolean
        Dim fgname As String
        Dim favparts() As String

        If noc = False Then
            ' This interim value is overwritten at the end once all rows are written.
            maxgames = ffother
            ' The cleaned rom name plus "EMU" and the emulator index form the key for both the
            ' favorites and the stats entries.
            fgname = ReplaceInvalidChars(tmpgamelist.romname)

            gfav = False
            nlast = False

            ' A missing entry reads as "", which leaves the game marked as not a favorite.
            isfav = Gameini.ReadString("GAMES", fgname & "EMU" & Trim(CurEmulator), "")
            If isfav = "" Then
                gfav = False
            Else
                ' The value must contain "|"; only the part before the first "|" is read, through
                ' CBool, so "True|…" marks a favorite and text that CBool cannot convert raises an
                ' error.
                If isfav Like "*|*" = False Then
                    gfav = False
                Else
                    nlast = True
                    favparts = Split(isfav, "|")

                    If CBool(favparts(0)) = False Then
                        gfav = False
                    Else
                        gfav = True
                    End If

                End If
            End If

            ' The favorites row always follows the artwork rows, and its label shows the action
            ' that choosing it would perform.
            ffother = ffother + 1


            If gfav = True Then
                gamelist(ffother).GameName = LangText.FavoritesRemove
            Else
                gamelist(ffother).GameName = LangText.FavoritesAdd
            End If
            ' "Fav" in romname and GameInfo marks this row as the favorites toggle rather than a
            ' game or text row.
            gamelist(ffother).romname = "Fav"
            gamelist(ffother).GameInfo = "Fav"
            gamelist(ffother).Category = genre
            gamelist(ffother).year = year
            gamelist(ffother).Manufacturer = manuf

            If noc = False Then

                Dim lstmes As New ArrayList

                Dim ix As Integer
                Dim strTemp As Object

                ' A blank text row separates the description from the favorites row and is only
                ' added when a description exists.
                If CStr(extratext) <> "" Then

                    ffother = ffother + 1
                    gamelist(ffother).GameName = " "
                    gamelist(ffother).romname = "||TEXT||"
                    gamelist(ffother).Category = genre
                    gamelist(ffother).year = year
                    gamelist(ffother).Manufacturer = manuf

                    If InStr(extratext, "[-LF-]") > 0 Then

                        ' Each paragraph is wrapped on its own, so a paragraph break always starts
                        ' a new row.
                        For ix = 0 To UBound(megamatexts)

                            ' SplitGameText fills SplitGameText2, which is read immediately after,
                            ' so the call and the loop must stay together; the second argument is
                            ' 10 here and 0 for undivided text.
                            Call SplitGameText(GameListTextX, 10, CStr(megamatexts(ix)) + " ")

                            For Each strTemp In SplitGameText2

                                ffother = ffother + 1
                                ' Every wrapped line gets its own "||TEXT||" row with a trailing
                                ' space.
                                gamelist(ffother).GameName = strTemp.ToString + " "
                                gamelist(ffother).romname = "||TEXT||"
                                gamelist(ffother).Category = genre
                                gamelist(ffother).year = year
                                gamelist(ffother).Manufacturer = manuf
                            Next strTemp

                        Next ix

                    Else


                        Call SplitGameText(GameListTextX, 0, CStr(extratext) + " ")

                        For Each strTemp In SplitGameText2

                            ffother = ffother + 1
                            gamelist(ffother).GameName = strTemp.ToString + " "
                            gamelist(ffother).romname = "||TEXT||"
                            gamelist(ffother).Category = genre
                            gamelist(ffother).year = year
                            gamelist(ffother).Manufacturer = manuf
                        Next strTemp

                    End If

                End If
            End If

            ' A blank row separates the statistics from what precedes them and is always added.
            ffother = ffother + 1

            gamelist(ffother).GameName = " "
            gamelist(ffother).romname = "||TEXT||"
            gamelist(ffother).Category = genre
            gamelist(ffother).year = year
            gamelist(ffother).Manufacturer = manuf

            ffother = ffother + 1

            ' Stats are read from a section named by the same key used for favorites; a missing
            ' count reads as 0 and a missing date as "".
            timessplayed = GameStatsini.ReadInteger(fgname & "EMU" & Trim(CurEmulator), "timesplayed", 0)
            lastplayed = GameStatsini.ReadString(fgname & "EMU" & Trim(CurEmulator), "lastplayed", "")

            Dim dDate As Date
            ' A stored date that IsDate accepts is shown as stored; anything else, or an empty
            ' value, shows as "N/A".
            If CStr(lastplayed) <> "" Then
                If IsDate(lastplayed) = True Then
                    dDate = dDate
                Else
                    lastplayed = "N/A"
                End If
            Else
                lastplayed = "N/A"
            End If

            Dim sTimesPlayed As String
            ' A count of 0 or less shows as "N/A", while 3 shows as "3".
            If timessplayed > 0 Then
                sTimesPlayed = Trim(CStr(timessplayed))
            Else
                sTimesPlayed = "N/A"
            End If

            gamelist(ffother).GameName = LangText.TimesPlayed & ": " & sTimesPlayed
            gamelist(ffother).romname = "||TEXT||"
            gamelist(ffother).Category = genre
            gamelist(ffother).year = year
            gamelist(ffother).Manufacturer = manuf

            ffother = ffother + 1

            gamelist(ffother).GameName = LangText.LastPlayed & ": " & lastplayed
            gamelist(ffother).romname = "||TEXT||"
            gamelist(ffother).Category = genre
            gamelist(ffother).year = year
            gamelist(ffother).Manufacturer = manuf

            ' maxgames is the index of the last row. With a title and box image and no description
            ' this gives play 1, title 2, box 3, favorites 4, blank 5, times played 6, last played
            ' 7, so maxgames is 7.
            maxgames = ffother
        End If

        If noc = True Then

            With tmpgamelist
            End With

        End If

    End Sub

End Class
