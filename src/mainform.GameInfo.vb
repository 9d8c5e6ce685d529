' Builds the detail menu shown for one selected game, or, when called with noc set, refreshes only
' the shared side state without rebuilding that menu. The routine finds the game's record in
' gamelistmemory by ROM name and then fills gamelist from index 1 upward. The rows are, in order:
' a play row, one row per artwork type found (marquee, flyer, panel, cabinet, title), a controls
' row, a favorites toggle and the wrapped description text, followed by recommended games copied
' from gamelistmemory. Along the way it records found artwork paths into every
' GameExtenderThreadinfos entry, sets CurFavorite, and leaves maxgames pointing at the last filled
' row.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Imports System.Drawing.Imaging
Imports MediaTray.Win32
Imports System.Collections
Imports OrganicBit.Zip
Imports Microsoft.VisualBasic
Imports Freedb

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With noc False the menu, filters and ROMName are rebuilt for SelectedG; with noc True only
    ''' the GameExtender image paths and CurFavorite are updated, and tmpgamelist is put back as it
    ''' was on entry.
    ''' </summary>
    Public Sub LoadGameInfo(ByVal SelectedG As String, Optional ByVal noc As Boolean = False)
        ' Next free row in gamelist; it starts at 1, so rows are filled from index 1 and maxgames
        ' ends as c - 1.
        Dim c As Integer
        Dim tmpstr3() As String, tmpstr4() As String
        ' Loop index for the lookup; it is read again at the favorites step to tell whether the
        ' lookup matched, so the description loops that reuse it must run after that step.
        Dim i As Integer
        Dim tmpzr As ZipReader
        Dim tmplist As MameGameList
        Dim p0x As Object
        ' A full load starts with the year, category and manufacturer filters cleared; a refresh
        ' keeps them and saves tmpgamelist so it can be restored at the end.
        If noc = False Then
            YearFilter = ""
            CatFilter = ""
            ManuFilter = ""
        Else
            tmplist = tmpgamelist
        End If
        If noc = False Then ROMName = SelectedG

        ' Linear search from index 1; on a match tmpgamelist becomes that record and i stays at
        ' its index. With no match the loop ends with i = UBound + 1 and tmpgamelist keeps
        ' whatever record it held before.
        For i% = 1 To UBound(gamelistmemory)
            If gamelistmemory(i).RomName = SelectedG Then
                tmpgamelist = gamelistmemory(i)
                Exit For
            End If
        Next
        ' Cleared only after the lookup, so the search above reads gamelistmemory rather than the
        ' displayed list.
        If noc = False Then ClearGameList()
        c% = 1

        ' Applying the pair-to-one replacement twice collapses runs of up to four markers into
        ' one, for example A[-LF-][-LF-][-LF-][-LF-]B becomes A[-LF-][-LF-]B and then A[-LF-]B, so
        ' Split yields no empty paragraphs from those runs.
        tmpstr4 = Split(Replace(Replace(tmpgamelist.GameInfo, "[-LF-][-LF-]", "[-LF-]"), "[-LF-][-LF-]", "[-LF-]"), "[-LF-]")

        ' Recommended gets a single pass, so a run of three markers still leaves one empty
        ' element; the numeric check further down skips such elements.
        tmpstr3 = Split(Replace(tmpgamelist.Recommended, "[-LF-][-LF-]", "[-LF-]"), "[-LF-]")

        ' First row: a full copy of the game's record with only its label replaced, so selecting
        ' it carries the real ROM name and data.
        If noc = False Then
            gamelist(c) = tmpgamelist
            gamelist(c).GameName = LangText.PlayThisGame
            gamelist(c).RomName = tmpgamelist.RomName
            c += 1
        End If

        Dim pref As String

        Dim foundpng As Boolean = False
        ' Every thread info's six image slots are emptied first, so a game with no artwork of a
        ' kind never shows a path left over from the previously selected game.
        If gxenabled Then
            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                GameExtenderThreadinfos(ReusedInt).otherimage1 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage2 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage3 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage4 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage5 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage6 = ""
            Next
        End If
        ' Each artwork type follows the same pattern: an empty path disables it, a path ending in
        ' .zip (any case) is read as an archive, and any other value is treated as a folder of
        ' <name>.png or <name>.jpg files.
        If marqueepath <> "" Then
            If LCase(Strings.Right(marqueepath, 4)) <> ".zip" Then
                ' Folder lookup checks the game's own name first; the parent named by CloneOf is
                ' only tried when neither image exists for the game itself.
                If File.Exists(marqueepath & "\" & tmpgamelist.RomName & ".png") OrElse File.Exists(marqueepath & "\" & tmpgamelist.RomName & ".jpg") Then
                    If noc = False Then
                        gamelist(c) = tmpgamelist
                        gamelist(c).GameName = LangText.Marquee
                        gamelist(c).RomName = tmpgamelist.RomName
                        ' GameInfo holds the artwork kind and RomName holds the name whose image
                        ' was actually found, which may be the parent rather than the game.
                        gamelist(c).GameInfo = "Marquee"
                        c += 1
                    End If
                    If gxenabled Then
                        ' PNG wins when both files exist; the path is copied into slot 1 of every
                        ' thread info so all of them see the same marquee.
                        If File.Exists(marqueepath & "\" & tmpgamelist.RomName & ".png") Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage1 = marqueepath & "\" & tmpgamelist.RomName & ".png"
                            Next
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage1 = marqueepath & "\" & tmpgamelist.RomName & ".jpg"
                            Next
                        End If
                    End If

                ElseIf tmpgamelist.CloneOf <> "" Then
                    ' Parent fallback: for a clone with no own marquee, the parent's image is used
                    ' and the row's RomName is set to the parent name.
                    If File.Exists(marqueepath & "\" & tmpgamelist.CloneOf & ".png") OrElse File.Exists(marqueepath & "\" & tmpgamelist.CloneOf & ".jpg") Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Marquee
                            gamelist(c).RomName = tmpgamelist.CloneOf
                            gamelist(c).GameInfo = "Marquee"
                        End If
                        If gxenabled Then
                            If File.Exists(marqueepath & "\" & tmpgamelist.CloneOf & ".png") Then
                                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                    GameExtenderThreadinfos(ReusedInt).otherimage1 = marqueepath & "\" & tmpgamelist.CloneOf & ".png"
                                Next
                            Else
                                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                    GameExtenderThreadinfos(ReusedInt).otherimage1 = marqueepath & "\" & tmpgamelist.CloneOf & ".jpg"
                                Next
                            End If
                        End If
                        c += 1
                    End If
                End If

            Else
                ' Archive lookup: each Seek throws when the entry is missing, so the nested Try
                ' blocks try the game's png, then its jpg, then the parent's png and jpg, stopping
                ' at the first hit. foundpng and pref are set only after a Seek has succeeded.
                Try
                    tmpzr = New ZipReader(marqueepath)
                    Try
                        tmpzr.Seek(tmpgamelist.RomName & ".png")
                        foundpng = True
                        pref = tmpgamelist.RomName
                    Catch
                        Try
                            tmpzr.Seek(tmpgamelist.RomName & ".jpg")
                            foundpng = True
                            pref = tmpgamelist.RomName
                        Catch
                            If tmpgamelist.CloneOf <> "" Then
                                Try
                                    tmpzr.Seek(tmpgamelist.CloneOf & ".png")
                                    pref = tmpgamelist.CloneOf
                                    foundpng = True
                                Catch
                                    Try
                                        tmpzr.Seek(tmpgamelist.CloneOf & ".jpg")
                                        foundpng = True
                                        pref = tmpgamelist.CloneOf
                                    Catch
                                    End Try
                                End Try

                            End If
                        End Try
                    End Try
                    ' The archive is closed before the row is written; any failure opening or
                    ' reading it is swallowed by the outer Catch, and the marquee row is then
                    ' simply left out.
                    tmpzr.Close()

                    ' Archive hits add a menu row but do not fill the GameExtender image slots;
                    ' only folder hits set those paths.
                    If foundpng = True Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Marquee
                            gamelist(c).RomName = pref
                            gamelist(c).GameInfo = "Marquee"
                        End If
                        c += 1
                    End If

                Catch
                End Try
            End If
        End If
        ' Reset before each artwork section, because the archive branch of every section decides
        ' on foundpng alone and must not see the previous section's result.
        foundpng = False
        ' Flyer section: same folder, parent and archive rules as the marquee, writing to image
        ' slot 2.
        If flyerpath <> "" Then
            If LCase(Strings.Right(flyerpath, 4)) <> ".zip" Then
                If File.Exists(flyerpath & "\" & tmpgamelist.RomName & ".png") OrElse File.Exists(flyerpath & "\" & tmpgamelist.RomName & ".jpg") Then
                    If noc = False Then
                        gamelist(c) = tmpgamelist
                        gamelist(c).GameName = LangText.Flyer
                        gamelist(c).RomName = tmpgamelist.RomName
                        gamelist(c).GameInfo = "Flyer"
                    End If
                    ' The row counter advances even in refresh mode, so c counts the rows a full
                    ' load would create.
                    c += 1
                    ' The folder hit is written to slot 2 of every thread info, png preferred over
                    ' jpg.
                    If File.Exists(flyerpath & "\" & tmpgamelist.RomName & ".png") Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage2 = flyerpath & "\" & tmpgamelist.RomName & ".png"
                        Next
                    Else
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage2 = flyerpath & "\" & tmpgamelist.RomName & ".jpg"
                        Next
                    End If
                ElseIf tmpgamelist.CloneOf <> "" Then
                    ' Parent fallback for the flyer, tried only when the game has neither flyer
                    ' file of its own.
                    If File.Exists(flyerpath & "\" & tmpgamelist.CloneOf & ".png") OrElse File.Exists(flyerpath & "\" & tmpgamelist.CloneOf & ".jpg") Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Flyer
                            gamelist(c).RomName = tmpgamelist.CloneOf
                            gamelist(c).GameInfo = "Flyer"
                        End If
                        c += 1
                        If File.Exists(flyerpath & "\" & tmpgamelist.CloneOf & ".png") Then

                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage2 = flyerpath & "\" & tmpgamelist.CloneOf & ".png"
                            Next
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage2 = flyerpath & "\" & tmpgamelist.CloneOf & ".jpg"
                            Next
                        End If
                    End If

                End If

            Else
                ' Archive flyer lookup in the order own png, own jpg, parent png, parent jpg; a
                ' missing entry shows up as an exception from Seek.
                Try
                    tmpzr = New ZipReader(flyerpath)
                    Try
                        tmpzr.Seek(tmpgamelist.RomName & ".png")
                        foundpng = True
                        pref = tmpgamelist.RomName
                    Catch
                        Try
                            tmpzr.Seek(tmpgamelist.RomName & ".jpg")
                            foundpng = True
                            pref = tmpgamelist.RomName
                        Catch
                            If tmpgamelist.CloneOf <> "" Then
                                Try
                                    tmpzr.Seek(tmpgamelist.CloneOf & ".png")
                                    pref = tmpgamelist.CloneOf
                                    foundpng = True
                                Catch
                                    Try
                                        tmpzr.Seek(tmpgamelist.CloneOf & ".jpg")
                                        foundpng = True
                                        pref = tmpgamelist.CloneOf
                                    Catch
                                    End Try
                                End Try

                            End If
                        End Try
                    End Try
                    ' Closed once the search ends, whichever Seek matched; a failure opening the
                    ' archive skips the flyer row.
                    tmpzr.Close()

                    If foundpng = True Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Flyer
                            gamelist(c).RomName = pref
                            gamelist(c).GameInfo = "Flyer"
                        End If
                        c += 1
                    End If

                Catch
                End Try
            End If
        End If
        ' Cleared so the panel archive check starts without the flyer's result.
        foundpng = False
        ' Control panel artwork: same lookup order, with folder hits stored in image slot 3.
        If PanelPath <> "" Then

            If LCase(Strings.Right(PanelPath, 4)) <> ".zip" Then
                If File.Exists(PanelPath & "\" & tmpgamelist.RomName & ".png") OrElse File.Exists(PanelPath & "\" & tmpgamelist.RomName & ".jpg") Then
                    If noc = False Then
                        gamelist(c) = tmpgamelist
                        gamelist(c).GameName = LangText.Panel
                        gamelist(c).RomName = tmpgamelist.RomName
                        gamelist(c).GameInfo = "Panel"
                    End If
                    c += 1
                    ' Slot 3 receives the png path if that file exists, otherwise the jpg that the
                    ' check above guaranteed.
                    If File.Exists(PanelPath & "\" & tmpgamelist.RomName & ".png") Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage3 = PanelPath & "\" & tmpgamelist.RomName & ".png"
                        Next
                    Else
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage3 = PanelPath & "\" & tmpgamelist.RomName & ".jpg"
                        Next
                    End If
                ElseIf tmpgamelist.CloneOf <> "" Then
                    ' The parent's panel is used only for clones whose own files are both absent.
                    If File.Exists(PanelPath & "\" & tmpgamelist.CloneOf & ".png") OrElse File.Exists(PanelPath & "\" & tmpgamelist.CloneOf & ".jpg") Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Panel
                            gamelist(c).RomName = tmpgamelist.CloneOf
                            gamelist(c).GameInfo = "Panel"
                        End If
                        c += 1
                        If File.Exists(PanelPath & "\" & tmpgamelist.CloneOf & ".png") Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage3 = PanelPath & "\" & tmpgamelist.CloneOf & ".png"
                            Next
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage3 = PanelPath & "\" & tmpgamelist.CloneOf & ".jpg"
                            Next
                        End If
                    End If

                End If

            Else
                ' Archive panel lookup; pref records whether the game or its parent supplied the
                ' entry.
                Try
                    tmpzr = New ZipReader(PanelPath)
                    Try
                        tmpzr.Seek(tmpgamelist.RomName & ".png")
                        foundpng = True
                        pref = tmpgamelist.RomName
                    Catch
                        Try
                            tmpzr.Seek(tmpgamelist.RomName & ".jpg")
                            foundpng = True
                            pref = tmpgamelist.RomName
                        Catch
                            If tmpgamelist.CloneOf <> "" Then
                                Try
                                    tmpzr.Seek(tmpgamelist.CloneOf & ".png")
                                    pref = tmpgamelist.CloneOf
                                    foundpng = True
                                Catch
                                    Try
                                        tmpzr.Seek(tmpgamelist.CloneOf & ".jpg")
                                        foundpng = True
                                        pref = tmpgamelist.CloneOf
                                    Catch
                                    End Try
                                End Try

                            End If
                        End Try
                    End Try
                    ' Closing here releases the panel archive before the next section opens its
                    ' own.
                    tmpzr.Close()

                    If foundpng = True Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Panel
                            gamelist(c).RomName = pref
                            gamelist(c).GameInfo = "Panel"
                        End If
                        c += 1
                    End If
                Catch
                End Try
            End If
        End If
        ' Cleared so the cabinet archive check starts fresh.
        foundpng = False
        ' Cabinet artwork: same lookup rules, with folder hits stored in image slot 4.
        If cabinetpath <> "" Then
            If LCase(Strings.Right(cabinetpath, 4)) <> ".zip" Then
                If File.Exists(cabinetpath & "\" & tmpgamelist.RomName & ".png") OrElse File.Exists(cabinetpath & "\" & tmpgamelist.RomName & ".jpg") Then
                    If noc = False Then
                        gamelist(c) = tmpgamelist
                        gamelist(c).GameName = LangText.Cabinet
                        gamelist(c).RomName = tmpgamelist.RomName
                        gamelist(c).GameInfo = "Cabinet"
                    End If
                    c += 1
                    ' A png found in the folder is preferred over a jpg for slot 4.
                    If File.Exists(cabinetpath & "\" & tmpgamelist.RomName & ".png") Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage4 = cabinetpath & "\" & tmpgamelist.RomName & ".png"
                        Next
                    Else
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage4 = cabinetpath & "\" & tmpgamelist.RomName & ".jpg"
                        Next
                    End If
                ElseIf tmpgamelist.CloneOf <> "" Then
                    ' Parent fallback for cabinet images when the clone has none of its own.
                    If File.Exists(cabinetpath & "\" & tmpgamelist.CloneOf & ".png") OrElse File.Exists(cabinetpath & "\" & tmpgamelist.CloneOf & ".jpg") Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Cabinet
                            gamelist(c).RomName = tmpgamelist.CloneOf
                            gamelist(c).GameInfo = "Cabinet"
                        End If
                        c += 1
                        If File.Exists(cabinetpath & "\" & tmpgamelist.CloneOf & ".png") Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage4 = cabinetpath & "\" & tmpgamelist.CloneOf & ".png"
                            Next
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage4 = cabinetpath & "\" & tmpgamelist.CloneOf & ".jpg"
                            Next
                        End If
                    End If

                End If

            Else
                ' Archive cabinet lookup, falling from own png to own jpg to the parent's png and
                ' jpg.
                Try
                    tmpzr = New ZipReader(cabinetpath)
                    Try
                        tmpzr.Seek(tmpgamelist.RomName & ".png")
                        foundpng = True
                        pref = tmpgamelist.RomName
                    Catch
                        Try
                            tmpzr.Seek(tmpgamelist.RomName & ".jpg")
                            foundpng = True
                            pref = tmpgamelist.RomName
                        Catch
                            If tmpgamelist.CloneOf <> "" Then
                                Try
                                    tmpzr.Seek(tmpgamelist.CloneOf & ".png")
                                    pref = tmpgamelist.CloneOf
                                    foundpng = True
                                Catch
                                    Try
                                        tmpzr.Seek(tmpgamelist.CloneOf & ".jpg")
                                        foundpng = True
                                        pref = tmpgamelist.CloneOf
                                    Catch
                                    End Try
                                End Try

                            End If
                        End Try
                    End Try
                    ' Closed before the result is used; an archive that cannot be opened leaves
                    ' out only the cabinet row.
                    tmpzr.Close()

                    If foundpng = True Then

                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Cabinet
                            gamelist(c).RomName = pref
                            gamelist(c).GameInfo = "Cabinet"
                        End If
                        c += 1

                    End If
                Catch
                End Try
            End If
        End If
        ' Cleared so the title archive check starts fresh.
        foundpng = False
        ' Title screen artwork: last of the image sections, with folder hits stored in image slot
        ' 5; slot 6 is only ever cleared above.
        If TitlePath <> "" Then
            If LCase(Strings.Right(TitlePath, 4)) <> ".zip" Then
                If File.Exists(TitlePath & "\" & tmpgamelist.RomName & ".png") OrElse File.Exists(TitlePath & "\" & tmpgamelist.RomName & ".jpg") Then
                    If noc = False Then
                        gamelist(c) = tmpgamelist
                        gamelist(c).GameName = LangText.Title
                        gamelist(c).RomName = tmpgamelist.RomName
                        gamelist(c).GameInfo = "Title"
                    End If
                    c += 1
                    ' A png is preferred for slot 5 when both files exist.
                    If File.Exists(TitlePath & "\" & tmpgamelist.RomName & ".png") Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage5 = TitlePath & "\" & tmpgamelist.RomName & ".png"
                        Next
                    Else
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage5 = TitlePath & "\" & tmpgamelist.RomName & ".jpg"
                        Next
                    End If
                ElseIf tmpgamelist.CloneOf <> "" Then
                    ' The parent's title image is used only when the clone has neither file.
                    If File.Exists(TitlePath & "\" & tmpgamelist.CloneOf & ".png") OrElse File.Exists(TitlePath & "\" & tmpgamelist.CloneOf & ".jpg") Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Title
                            gamelist(c).RomName = tmpgamelist.CloneOf
                            gamelist(c).GameInfo = "Title"
                        End If
                        c += 1
                        If File.Exists(TitlePath & "\" & tmpgamelist.CloneOf & ".png") Then
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage5 = TitlePath & "\" & tmpgamelist.CloneOf & ".png"
                            Next
                        Else
                            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                                GameExtenderThreadinfos(ReusedInt).otherimage5 = TitlePath & "\" & tmpgamelist.CloneOf & ".jpg"
                            Next
                        End If
                    End If

                End If

            Else
                ' Archive title lookup in the same four-step order as the other sections.
                Try
                    tmpzr = New ZipReader(TitlePath)
                    Try
                        tmpzr.Seek(tmpgamelist.RomName & ".png")
                        foundpng = True
                        pref = tmpgamelist.RomName
                    Catch
                        Try
                            tmpzr.Seek(tmpgamelist.RomName & ".jpg")
                            foundpng = True
                            pref = tmpgamelist.RomName
                        Catch
                            If tmpgamelist.CloneOf <> "" Then
                                Try
                                    tmpzr.Seek(tmpgamelist.CloneOf & ".png")
                                    pref = tmpgamelist.CloneOf
                                    foundpng = True
                                Catch
                                    Try
                                        tmpzr.Seek(tmpgamelist.CloneOf & ".jpg")
                                        foundpng = True
                                        pref = tmpgamelist.CloneOf
                                    Catch
                                    End Try
                                End Try

                            End If
                        End Try
                    End Try
                    ' Closed before the row is added; open failures are swallowed by the
                    ' surrounding Catch.
                    tmpzr.Close()

                    If foundpng = True Then
                        If noc = False Then
                            gamelist(c) = tmpgamelist
                            gamelist(c).GameName = LangText.Title
                            gamelist(c).RomName = pref
                            gamelist(c).GameInfo = "Title"
                        End If
                        c += 1
                    End If
                Catch
                End Try
            End If
        End If

        ' The controls row appears when the controls INI has a non-empty gamename key in a section
        ' named after the game or after its parent. Only the label, RomName and GameInfo are set,
        ' and both fields use the tag CP.
        If CPEnabled Then
            If controlsini.ReadString(tmpgamelist.RomName, "gamename", "") <> "" OrElse controlsini.ReadString(tmpgamelist.CloneOf, "gamename", "") <> "" Then
                If noc = False Then
                    gamelist(c).GameName = LangText.ViewControls
                    gamelist(c).RomName = "CP"
                    gamelist(c).GameInfo = "CP"
                End If

                c += 1

            End If
        End If
        ' i is within bounds only when the lookup matched, so an unmatched ROM gets no favorites
        ' row and CurFavorite is left unchanged.
        If EnableFavorites AndAlso i% <= UBound(gamelistmemory) Then
            ' CurFavorite is set even in refresh mode, so the favorites toggle always refers to
            ' the record found by this call.
            CurFavorite = i%
            If noc = False Then
                ' The label reflects the current Favorite flag, offering remove for favorites and
                ' add otherwise, and both rows share the Fav tag.
                If gamelistmemory(i%).Favorite = True Then
                    gamelist(c).GameName = LangText.FavoritesRemove
                    gamelist(c).RomName = "Fav"
                    gamelist(c).GameInfo = "Fav"
                    c += 1
                Else
                    gamelist(c).GameName = LangText.FavoritesAdd
                    gamelist(c).RomName = "Fav"
                    gamelist(c).GameInfo = "Fav"
                    c += 1
                End If
            End If
        End If
        ' Everything below builds the text part of the menu and is skipped on a refresh, apart
        ' from restoring tmpgamelist.
        If noc = False Then

            ' A blank text row separates the action rows from the description.
            gamelist(c).GameName = " "
            gamelist(c).RomName = "||TEXT||"
            c += 1

            Dim tmpar As New ArrayList

            If tmpgamelist.GameInfo <> "" Then
                ' When the description has line markers, each paragraph is wrapped on its own
                ' through SplitGameText with 10 as the second argument. A description without
                ' markers is wrapped as a single block with 0.
                If InStr(tmpgamelist.GameInfo, "[-LF-]") > 0 Then
                    For i% = 0 To UBound(tmpstr4)

                        SplitGameText(GameListTextX, 10, tmpstr4(i%) & " ")
                        ' SplitGameText leaves its wrapped lines in SplitGameText2; each line
                        ' becomes one row tagged ||TEXT||, with a trailing space added.
                        For Each p0x In SplitGameText2
                            gamelist(c).GameName = p0x.ToString & " "
                            gamelist(c).RomName = "||TEXT||"
                            c += 1
                        Next
                    Next
                Else
                    SplitGameText(GameListTextX, 0, tmpstr4(0) & " ")
                    For Each p0x In SplitGameText2
                        gamelist(c).GameName = p0x.ToString & " "
                        gamelist(c).RomName = "||TEXT||"
                        c += 1
                    Next
                End If
            End If

            ' Blank row after the description; it may be reused or trimmed below.
            gamelist(c).GameName = " "
            gamelist(c).RomName = "||TEXT||"
            c += 1

            If tmpgamelist.Recommended <> "" Then
                ' When the last two rows are both blank, for example when there is no description
                ' so the two separator rows sit next to each other, c steps back one. The heading
                ' then overwrites the second blank, leaving a single blank row above it.
                If Replace(gamelist(c - 1).GameName, " ", "") = "" AndAlso Replace(gamelist(c - 2).GameName, " ", "") = "" Then
                    c -= 1
                End If
                gamelist(c).GameName = LangText.Recommended
                gamelist(c).RomName = "||TEXT||"
                c += 1

                gamelist(c).GameName = " "
                gamelist(c).RomName = "||TEXT||"
                c += 1

                ' Each recommendation is an index into gamelistmemory. Empty or non-numeric parts
                ' are skipped, Int truncates fractional values (so 12.7 selects record 12), and an
                ' index above UBound is ignored.
                If InStr(tmpgamelist.Recommended, "[-LF-]") > 0 Then
                    For i% = 0 To UBound(tmpstr3)

                        If tmpstr3(i%) <> "" AndAlso IsNumeric(tmpstr3(i%)) AndAlso CInt(Int(tmpstr3(i%))) <= UBound(gamelistmemory) Then
                            If gamelistmemory(Int(tmpstr3(i%))).GameName <> "" Then
                                ' The whole record is copied, so a recommended row carries that
                                ' game's real ROM name and data and differs from the ||TEXT||
                                ' rows.
                                gamelist(c) = gamelistmemory(Int(tmpstr3(i%)))
                                c += 1
                            End If

                        End If

                    Next
                Else
                    ' A single recommendation without markers goes through the same numeric,
                    ' bounds and non-empty-name checks.
                    If IsNumeric(tmpgamelist.Recommended) AndAlso CInt(Int(tmpgamelist.Recommended)) <= UBound(gamelistmemory) Then
                        If gamelistmemory(Int(tmpgamelist.Recommended)).GameName <> "" Then
                            gamelist(c) = gamelistmemory(Int(tmpgamelist.Recommended))
                            c += 1
                        End If

                    End If
                End If
            End If

            ' maxgames is the index of the last filled row, since c always points one past it.
            maxgames = c - 1

            ' Up to three trailing rows that are empty or only spaces are blanked and dropped. For
            ' example, with no recommendations the final blank separator is removed and maxgames
            ' lands on the last description line, which contains text and stops the trimming.
            If Trim(gamelist(maxgames).GameName) = "" Then
                gamelist(maxgames).GameName = ""
                gamelist(maxgames).RomName = ""
                maxgames -= 1
            End If
            If Trim(gamelist(maxgames).GameName) = "" Then
                gamelist(maxgames).GameName = ""
                gamelist(maxgames).RomName = ""
                maxgames -= 1
            End If
            If Trim(gamelist(maxgames).GameName) = "" Then
                gamelist(maxgames).GameName = ""
                gamelist(maxgames).RomName = ""
                maxgames -= 1
            End If

        End If

        ' In refresh mode the lookup overwrote tmpgamelist, so the record saved on entry is put
        ' back and the caller's state is unchanged.
        If noc = True Then tmpgamelist = tmplist

    End Sub

End Class
