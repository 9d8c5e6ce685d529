' Rebuilds the MAME game list on disk and reloads it into the form's in-memory lists, drawing
' progress on a dialog surface while the work runs on the UI thread. Data passes through the
' shared arrays gamelistmemory and gamelist and through DATA\gamelist.txt, which is rewritten
' three times: a dump of the current memory copy, a filtered build from the freshly updated list,
' and a final pass that drops parents displaced by working clones. Each rewrite is followed by
' LoadGameListMemory and, for the last two, LoadGamelist, so later steps run after what was just
' written. The year, manufacturer and category text files and the icon bitmap are regenerated from
' the final list before the menu selection state is reset.
Imports System.Threading
Imports System.IO
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Meant to be called repeatedly; each call that gets past the gamestage 5 check redraws the
    ''' updating dialog and lowers LeftMenuScale by 0.08, and the whole rebuild runs in the one call
    ''' where it first drops below -1. Starting from 0.1, the value the rebuild leaves behind,
    ''' thirteen calls reach 0.1 - 13 × 0.08 = -0.94 and still wait, and the fourteenth reaches
    ''' -1.02 and runs it.
    ''' </summary>
    Private Sub UpdateMAMEGameList()
        Dim i As Integer, j As Integer, tempCount As Integer, tempconter As Integer

        ' Stage 5 only draws the menu images and advances to stage 15, returning before any video
        ' is stopped or the dialog is drawn.
        If gamestage = 5 Then

            DrawMenuImages()
            gamestage = 15

            Exit Sub

        End If

        ' Both video players are stopped and reinitialized so no playback keeps running during the
        ' long rebuild; the first counts as playing only when IsPlaying returns exactly 1, while
        ' the second counts for any nonzero value and any exception from it is ignored.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If
        Try
            If Functions.IsPlaying <> 0 Then
                Functions.StopVideo()
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            End If
        Catch
        End Try

        ' The screen saver stays off during the rebuild and is turned back on at the end only when
        ' AttractModetimer is above zero.
        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0

        displaybak = True
        ' The destination rectangle spans the full screen width and sits flush with the bottom
        ' edge at the dialog's height, while the source rectangle is the whole dialog surface;
        ' DrawFlags.KeySource makes pixels in the source colour key transparent, and
        ' DrawFlags.Wait waits until the blit can be carried out.
        Dim r As New Rectangle, r2 As New Rectangle
        r2.X = 0 : r2.Y = 0
        r2.Width = surfacedialog.SurfaceDescription.Width
        r2.Height = surfacedialog.SurfaceDescription.Height
        r.X = 0 : r.Y = heightScreen - surfacedialog.SurfaceDescription.Height : r.Width = widthScreen
        r.Height = surfacedialog.SurfaceDescription.Height
        back.Draw(r, surfacedialog, r2, DrawFlags.Wait Or DrawFlags.KeySource)

        ' The three text lines are placed 6, 56 and 91 pixels below the top of the dialog, which
        ' itself starts at heightScreen minus the dialog height.
        DrawBlackGameText(15, 6 + heightScreen - surfacedialog.SurfaceDescription.Height, LangText.UpdatingList)
        DrawBlackGameText(15, 56 + heightScreen - surfacedialog.SurfaceDescription.Height, LangText.IsUpdatingList)
        DrawBlackGameText(15, 91 + heightScreen - surfacedialog.SurfaceDescription.Height, LangText.UpdatingPleaseWait)
        GameListType = 0

        LeftMenuScale -= 0.08

        ' Everything inside this block runs once per rebuild; the resets put the list back at its
        ' first entry with no special filter and no selection, and move gamestage to 16.
        If LeftMenuScale < -1 Then
            SpecialFilter = ""
            GameListTypedone = False
            GameListType = 0

            gamestage = 16
            DoneMenuAniLeft = False
            DoneMenuAniRight = False
            gameselected = False
            selectedgame = 1

            gamelisttop = 1
            ' -20 lies outside the 1-based list, so it can't equal any real selection index.
            oldselectedgame = -20

            displaybak = False

            ' The pauses are paired with Application.DoEvents so the window keeps handling paint
            ' and input messages while the rebuild blocks the UI thread.
            Sleep(100)

            Application.DoEvents()
            Dim temprec As Integer = 1
            Dim showok As Boolean
            Dim tempint As Integer, tempint2 As Integer
            Dim ArrFav() As String, tempint3 As Integer

            '///////////////////////////////////////////
            '// Write Game List to Disk First

            If gamelistmemory(1).RomName <> "" Then

                ' The current in-memory list is saved first, only when its first entry has a rom
                ' name; the file holds one line per game with 18 pipe-separated fields and ends
                ' with a line reading FFFF.
                Log("Writing Game List to disk")

                Dim zn_file3 As StreamWriter
                zn_file3 = File.CreateText(Application.StartupPath & "\DATA\gamelist.txt")

                ' Each pass writes three consecutive records and advances temprec by 3; the
                ' empty-name and UBound(gamelist) tests are made only at the start of a pass.
                While gamelistmemory(temprec).RomName <> "" And temprec <= UBound(gamelist)


                    ' Str puts a leading space before non-negative numbers, which is why XRes and
                    ' Yres are wrapped in Trim: Str(640) gives " 640" and Trim turns it into
                    ' "640".
                    zn_file3.WriteLine(gamelistmemory(temprec).RomName & "|" & _
                                    gamelistmemory(temprec).GameName & "|" & _
                                    gamelistmemory(temprec).Manufacturer & "|" & _
                                    gamelistmemory(temprec).Year & "|" & _
                                    Str(gamelistmemory(temprec).Working) & "|" & _
                                    gamelistmemory(temprec).Category & "|" & _
                                    Str(gamelistmemory(temprec).FullyWorking) & "|" & _
                                    gamelistmemory(temprec).Orientation & "|" & _
                                    Trim(Str(gamelistmemory(temprec).XRes)) & "|" & _
                                    Trim(Str(gamelistmemory(temprec).Yres)) & "|" & _
                                    Trim(gamelistmemory(temprec).CloneOf) & "|" & _
                                    Trim(gamelistmemory(temprec).GameInfo) & "|" & _
                                    Trim(gamelistmemory(temprec).Recommended) & "|" & _
                                    Trim(gamelistmemory(temprec).NPlayers) & "|" & _
                                      gamelistmemory(temprec).Zinc & "|" & _
                                    Str(gamelistmemory(temprec).Favorite) & "|" & _
                                    gamelistmemory(temprec).Cocktail & "|" & _
                                    gamelistmemory(temprec).Control)
                    zn_file3.WriteLine(gamelistmemory(temprec + 1).RomName & "|" & _
                                    gamelistmemory(temprec + 1).GameName & "|" & _
                                    gamelistmemory(temprec + 1).Manufacturer & "|" & _
                                    gamelistmemory(temprec + 1).Year & "|" & _
                                    Str(gamelistmemory(temprec + 1).Working) & "|" & _
                                    gamelistmemory(temprec + 1).Category & "|" & _
                                    Str(gamelistmemory(temprec + 1).FullyWorking) & "|" & _
                                    gamelistmemory(temprec + 1).Orientation & "|" & _
                                    Trim(Str(gamelistmemory(temprec + 1).XRes)) & "|" & _
                                    Trim(Str(gamelistmemory(temprec + 1).Yres)) & "|" & _
                                    Trim(gamelistmemory(temprec + 1).CloneOf) & "|" & _
                                    Trim(gamelistmemory(temprec + 1).GameInfo) & "|" & _
                                    Trim(gamelistmemory(temprec + 1).Recommended) & "|" & _
                                    Trim(gamelistmemory(temprec + 1).NPlayers) & "|" & _
                                      gamelistmemory(temprec + 1).Zinc & "|" & _
                                    Str(gamelistmemory(temprec + 1).Favorite) & "|" & _
                                    gamelistmemory(temprec + 1).Cocktail & "|" & _
                                    gamelistmemory(temprec + 1).Control)
                    zn_file3.WriteLine(gamelistmemory(temprec + 2).RomName & "|" & _
                                    gamelistmemory(temprec + 2).GameName & "|" & _
                                    gamelistmemory(temprec + 2).Manufacturer & "|" & _
                                    gamelistmemory(temprec + 2).Year & "|" & _
                                    Str(gamelistmemory(temprec + 2).Working) & "|" & _
                                    gamelistmemory(temprec + 2).Category & "|" & _
                                    Str(gamelistmemory(temprec + 2).FullyWorking) & "|" & _
                                    gamelistmemory(temprec + 2).Orientation & "|" & _
                                    Trim(Str(gamelistmemory(temprec + 2).XRes)) & "|" & _
                                    Trim(Str(gamelistmemory(temprec + 2).Yres)) & "|" & _
                                    Trim(gamelistmemory(temprec + 2).CloneOf) & "|" & _
                                    Trim(gamelistmemory(temprec + 2).GameInfo) & "|" & _
                                    Trim(gamelistmemory(temprec + 2).Recommended) & "|" & _
                                    Trim(gamelistmemory(temprec + 2).NPlayers) & "|" & _
                                      gamelistmemory(temprec + 2).Zinc & "|" & _
                                    Str(gamelistmemory(temprec + 2).Favorite) & "|" & _
                                    gamelistmemory(temprec + 2).Cocktail & "|" & _
                                    gamelistmemory(temprec + 2).Control)


                    temprec += 3
                End While


                Application.DoEvents()

                zn_file3.WriteLine("FFFF")
                zn_file3.Flush()
                zn_file3.Close()
            End If


            Application.DoEvents()
            Sleep(700)

            Application.DoEvents()

            ' Runs only after the dump has been flushed and closed, so anything it reads from
            ' gamelist.txt sees the complete file.
            LoadGameListMemory()
            Application.DoEvents()

            Sleep(700)
            Application.DoEvents()

            Application.DoEvents()

            ' Reset to 0.1, the value the 0.08 countdown in this method starts from.
            LeftMenuScale = 0.1
            'Init DB Update
            ClearGameList()


            Log("Updating MAME Game List")
            ' updategamelist builds the fresh list, which is sorted before history, catver and
            ' nplayers data are merged in, each only when its location setting is non-empty.
            updategamelist()

            Application.DoEvents()
            DrawUpdateGameListInfo("Sorting Game List (92%)")
            Log("Sorting MAME Game List")
            sorgamelist()

            Application.DoEvents()
            If HistoryLocation <> "" Then
                DrawUpdateGameListInfo("Adding history.dat to gamelist (70%)")
                Log("Adding History.dat info to gamelist")
                updatehistory()

            End If

            If catverpath <> "" Then
                DrawUpdateGameListInfo("Adding Catver.ini info to gamelist (96%)")
                Log("Adding Catver.ini info to gamelist")
                updatecatver()
            End If

            If nplayerslocation <> "" Then
                DrawUpdateGameListInfo("Adding Nplayers.ini info to gamelist (96%)")
                Log("Adding Nplayers.ini info to gamelist")
                updatenplayers()
            End If


            Thread.Sleep(10)

            Thread.Sleep(10)

            currentmenuitemrect = rectmenuitem(1)
            currentmenuitem = 0


            j = 1

            Application.DoEvents()

            Log("Writing MAME Game List To File")
            ' RomsMissing is sized like gamelist and collects, at the parent's index, the names of
            ' parents whose place is taken by a working clone.
            Dim RomsMissing(UBound(gamelist)) As String

            DrawUpdateGameListInfo("Writing MAME Game List To File")
            ' listWriter keeps a reference outside the Try so the Finally can close the file when
            ' a write throws, after which the failure is only logged.
            Dim listWriter As StreamWriter = Nothing
            Try
                Dim zn_file As StreamWriter
                Dim flag As Boolean, romflag As Boolean


                zn_file = File.CreateText(Application.StartupPath & "\DATA\gamelist.txt")
                listWriter = zn_file
                ' The loop stops at the first entry with an empty RomName or at the array's upper
                ' bound; flag starts True for each game, any filter below can clear it, and the
                ' DoNotFilterROMS check at the end can set it back.
                While j <= UBound(gamelist) AndAlso gamelist(j).RomName <> ""

                    flag = True


                    'This Code checks if file exists (ZIP), if not removes it from the list
                    If OnlyRoms Then
                        ' With OnlyRoms a game is kept only when a zip named after the rom or a
                        ' directory of that name exists; a semicolon in rompath switches to
                        ' checking every entry of RomPaths, where a match in any one path is
                        ' enough.
                        showok = False
                        If InStr(rompath, ";") > 0 Then
                            For tempint = 0 To UBound(RomPaths)

                                If File.Exists(RomPaths(tempint) & "\" & gamelist(j).RomName & ".zip") Then
                                    showok = True
                                ElseIf Directory.Exists(RomPaths(tempint) & "\" & gamelist(j).RomName) Then
                                    showok = True
                                End If
                            Next
                            If showok = False Then
                                flag = False
                            End If
                        Else
                            If File.Exists(rompath & "\" & gamelist(j).RomName & ".zip") = False Then
                                If Directory.Exists(rompath & "\" & gamelist(j).RomName) = False Then
                                    flag = False
                                End If
                            End If
                        End If
                    End If


                    ' Favourites match without regard to case, starting at index 1 of favarr; this
                    ' only ever sets Favorite to True, so a game flagged earlier stays flagged.
                    For tempint = 1 To UBound(favarr)
                        If LCase(gamelist(j).RomName) = LCase(favarr(tempint)) Then
                            If gamelist(j).RomName <> "" Then
                                gamelist(j).Favorite = True
                                Exit For
                            End If
                        End If

                    Next

                    If NoClones Then

                        Try
                            ' Appending a space and then removing all spaces leaves a non-empty
                            ' string only when CloneOf holds some non-space character; a CloneOf
                            ' of "  " becomes "" and the game is treated as a parent, as is one
                            ' whose CloneOf equals its own RomName.
                            If Len(Replace(gamelist(j).CloneOf & " ", " ", "")) > 0 Then
                                If gamelist(j).CloneOf <> "" Then
                                    If gamelist(j).CloneOf <> gamelist(j).RomName Then

                                        ' Without bestclone every clone is dropped. With it the
                                        ' parent is searched for by exact name up to the first
                                        ' empty entry; a missing parent drops the clone, and a
                                        ' found parent keeps the clone only when the parent is not
                                        ' working and the clone is, in which case the parent's
                                        ' name goes into RomsMissing.
                                        If bestclone Then
                                            romflag = False
                                            For tempconter = 1 To UBound(gamelist)
                                                If gamelist(tempconter).RomName = gamelist(j).CloneOf Then
                                                    romflag = True
                                                    Exit For
                                                End If
                                                If gamelist(tempconter).RomName = "" Then
                                                    Exit For
                                                End If

                                            Next
                                            If romflag = True Then
                                                romflag = False
                                                ' After Exit For, tempconter still holds the
                                                ' parent's index, which this line and the
                                                ' RomsMissing slot rely on.
                                                If gamelist(tempconter).Working = False And gamelist(j).Working = True Then
                                                    RomsMissing(tempconter) = gamelist(tempconter).RomName
                                                Else
                                                    flag = False
                                                End If
                                            Else
                                                flag = False

                                            End If

                                        Else

                                            flag = False
                                        End If
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    End If


                    If NoAdult Then
                        If LCase(gamelist(j).Category) <> "" Then
                            Try
                                ' LCase plus the Like pattern "*mature*" matches the word anywhere
                                ' in the category regardless of case, so a category such as "Quiz
                                ' / Mature" drops the game.
                                If LCase(gamelist(j).Category) Like "*mature*" Then
                                    flag = False
                                End If
                            Catch
                            End Try
                        End If
                    End If

                    If NoMahjong Then
                        If LCase(gamelist(j).Category) <> "" Then
                            Try
                                ' The same anywhere-in-category test, for "mahjong", applied under
                                ' NoMahjong.
                                If LCase(gamelist(j).Category) Like "*mahjong*" Then
                                    flag = False
                                End If
                            Catch

                            End Try
                        End If
                    End If

                    ' For a game whose Zinc value is -1, UseZinc looks its rom name up in ZincArr
                    ' (trimmed, case-insensitive), copies RomNumber and marks it working;
                    ' GameFilter is not applied to a game taking this branch.
                    If UseZinc AndAlso gamelist(j).Zinc = -1 Then
                        For tempint2 = 1 To UBound(ZincArr)
                            If Trim(LCase(ZincArr(tempint2).RomName)) = LCase(Trim(gamelist(j).RomName)) Then
                                gamelist(j).Zinc = ZincArr(tempint2).RomNumber
                                gamelist(j).Working = True
                                Exit For
                            End If
                        Next
                    ElseIf UseModel2 Then

                        ' With UseModel2 the listed rom names are marked working, and only other
                        ' names go through GameFilter.
                        Select Case LCase(gamelist(j).RomName)
                            Case "bel", "doab", "dynabb", "dynmcopb", "fvipers", "gunblade", "hotd", "indy500", "lastbexp", "lastbrxa", "pltkidsb", "stcc", "schamp", "sgt24h", "topskatr", "vstriker", "vstrikra", "von", "vonusa", "zerogunj", "zerogun"
                                gamelist(j).Working = True
                            Case Else
                                ' GameFilter is a semicolon-separated list; any non-blank term,
                                ' trimmed, found inside the lowercased game name drops the game.
                                ' For "Poker; quiz" the terms are "poker" and "quiz", so "Super
                                ' Quiz Show" is dropped. GameFilter itself is left lowercased
                                ' afterwards.
                                If GameFilter <> "" Then
                                    GameFilter = LCase(GameFilter)
                                    ArrFav = Split(LCase(GameFilter), ";")
                                    For tempint = 0 To UBound(ArrFav)
                                        If Replace(ArrFav(tempint), " ", "") <> "" Then
                                            If InStr(LCase(gamelist(j).GameName), Trim(ArrFav(tempint))) > 0 Then
                                                flag = False
                                            End If
                                        End If
                                    Next
                                End If

                        End Select
                    Else

                        ' Same GameFilter rule as in the UseModel2 branch, used when neither
                        ' UseZinc with Zinc -1 nor UseModel2 applies.
                        If GameFilter <> "" Then
                            GameFilter = LCase(GameFilter)
                            ArrFav = Split(LCase(GameFilter), ";")
                            For tempint = 0 To UBound(ArrFav)
                                If Replace(ArrFav(tempint), " ", "") <> "" Then
                                    If InStr(LCase(gamelist(j).GameName), Trim(ArrFav(tempint))) > 0 Then
                                        flag = False
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Runs after the Zinc and UseModel2 steps, so games they marked working
                    ' survive OnlyWorking.
                    If OnlyWorking Then
                        If gamelist(j).Working = False Then
                            flag = False
                        End If
                    End If

                    showok = False

                    ' With VerifyRoms any game whose name appears in VerifyArray is left out of
                    ' this file; when the paired VerifyArray2 entry reads "best", FullyWorking is
                    ' also cleared on the in-memory entry.
                    If VerifyRoms Then

                        For tempint3 = 1 To UBound(VerifyArray)
                            If LCase(gamelist(j).RomName) = LCase(VerifyArray(tempint3)) Then
                                showok = True
                                If LCase(VerifyArray2(tempint3)) = "best" Then
                                    gamelist(j).FullyWorking = False
                                End If
                            End If
                        Next
                        If showok Then
                            flag = False
                        End If
                    End If


                    If NoGameInfo Then
                        ' A name is cut only when "(" comes after the first character: "Pac-Man
                        ' (Midway)" has "(" at position 9, Mid keeps the first 8 characters
                        ' "Pac-Man " and Trim gives "Pac-Man". A name starting with "(" stays as
                        ' it is.
                        If InStr(gamelist(j).GameName, "(") > 1 Then
                            gamelist(j).GameName = Mid(gamelist(j).GameName, 1, InStr(gamelist(j).GameName, "(") - 1)
                            gamelist(j).GameName = Replace(gamelist(j).GameName, "(", "")
                            gamelist(j).GameName = Replace(gamelist(j).GameName, ")", "")
                            gamelist(j).GameName = Trim(gamelist(j).GameName)
                        End If

                    End If

                    ' This override has to stay after every filter; it compares against the
                    ' lowercased rom name, so DoNotFilterROMS entries match only when stored in
                    ' lower case, and it starts from index 0 unlike the other lookups.
                    For tempconter = 0 To UBound(DoNotFilterROMS)
                        If LCase(gamelist(j).RomName) = DoNotFilterROMS(tempconter) Then
                            flag = True
                            Exit For
                        End If
                    Next tempconter

                    ' tempCount counts every game visited, kept or not; once it passes 246 it
                    ' resets, so progress is drawn and messages are pumped every 247 games.
                    tempCount += 1
                    If flag = True Then
                        zn_file.WriteLine(gamelist(j).RomName & "|" & _
                                              gamelist(j).GameName & "|" & _
                                              gamelist(j).Manufacturer & "|" & _
                                              gamelist(j).Year & "|" & _
                                              Str(gamelist(j).Working) & "|" & _
                                              gamelist(j).Category & "|" & _
                                              Str(gamelist(j).FullyWorking) & "|" & _
                                              gamelist(j).Orientation & "|" & _
                                              Trim(Str(gamelist(j).XRes)) & "|" & _
                                              Trim(Str(gamelist(j).Yres)) & "|" & _
                                              Trim(gamelist(j).CloneOf) & "|" & _
                                              Trim(gamelist(j).GameInfo) & "|" & _
                                              Trim(gamelist(j).Recommended) & "|" & _
                                              Trim(gamelist(j).NPlayers) & "|" & _
                                              gamelist(j).Zinc & "|" & _
                                              Str(gamelist(j).Favorite) & "|" & _
                                              gamelist(j).Cocktail & "|" & _
                                              gamelist(j).Control)

                    End If

                    j += 1

                    If tempCount > 246 Then
                        tempCount = 0
                        DrawUpdateGameListInfo("Writing MAME Game List To File (" & Trim(Str(j)) & ")")
                        Application.DoEvents()
                    End If

                End While
                ' j is one past the last game visited, so RomsMissing is resized to that length
                ' while keeping the names already recorded.
                ReDim Preserve RomsMissing(j)

                Application.DoEvents()

                zn_file.WriteLine("FFFF")
                zn_file.Flush()
                zn_file.Close()

            Catch ex As Exception
                Log("Writing MAME Game List To File failed: " & ex.Message)
            Finally
                If listWriter IsNot Nothing Then listWriter.Close()
            End Try

            Application.DoEvents()

            ' The two loaders run after the filtered file has been closed, and MAMEInfo data is
            ' merged afterwards only when InfoLocation is set.
            Sleep(3200)

            LoadGameListMemory()

            Sleep(400)

            LoadGamelist()
            Application.DoEvents()


            If InfoLocation <> "" Then
                DrawUpdateGameListInfo("Adding MAMEInfo.dat to gamelist (80%)")
                Log("Adding MAMEInfo.dat info to gamelist")
                updateMAMEInfo()
            End If


            '///////////////////////
            '// Recreate without verifies Dat file
            tempCount = 0
            j = 1
            i = 1

            ' The list is sorted again and then written back without the parents recorded in
            ' RomsMissing; names are compared rather than indexes, so the reload and sort in
            ' between don't affect the match.
            sorgamelist()
            DrawUpdateGameListInfo("Writing MAME Game List To File")

            Try
                Dim zn_file As StreamWriter
                Dim flag As Boolean
                zn_file = File.CreateText(Application.StartupPath & "\DATA\gamelist.txt")
                While j <= UBound(gamelist) AndAlso gamelist(j).RomName <> ""
                    flag = False
                    tempCount += 1
                    ' Every RomsMissing entry is scanned with no early exit; empty slots never
                    ' match because this loop only reaches games with a non-empty RomName.
                    For i = 1 To UBound(RomsMissing)
                        If LCase(RomsMissing(i)) = LCase(gamelist(j).RomName) Then
                            flag = True

                        End If
                    Next

                    If flag = False Then
                        zn_file.WriteLine(gamelist(j).RomName & "|" & _
                                              gamelist(j).GameName & "|" & _
                                              gamelist(j).Manufacturer & "|" & _
                                              gamelist(j).Year & "|" & _
                                              Str(gamelist(j).Working) & "|" & _
                                              gamelist(j).Category & "|" & _
                                              Str(gamelist(j).FullyWorking) & "|" & _
                                              gamelist(j).Orientation & "|" & _
                                              Trim(Str(gamelist(j).XRes)) & "|" & _
                                              Trim(Str(gamelist(j).Yres)) & "|" & _
                                              Trim(gamelist(j).CloneOf) & "|" & _
                                              Trim(gamelist(j).GameInfo) & "|" & _
                                              Trim(gamelist(j).Recommended) & "|" & _
                                              Trim(gamelist(j).NPlayers) & "|" & _
                                              gamelist(j).Zinc & "|" & _
                                              Str(gamelist(j).Favorite) & "|" & _
                                              gamelist(j).Cocktail & "|" & _
                                              gamelist(j).Control)

                    End If

                    j += 1
                    ' Same 247-game progress step as the first filtered pass.
                    If tempCount > 246 Then
                        tempCount = 0
                        DrawUpdateGameListInfo("Writing MAME Game List To File (" & Trim(Str(j)) & ")")
                        Application.DoEvents()
                    End If

                End While

                Application.DoEvents()

                zn_file.WriteLine("FFFF")
                zn_file.Flush()
                zn_file.Close()

            Catch
            End Try
            Application.DoEvents()

            Sleep(3200)

            LoadGameListMemory()

            Sleep(400)

            ' The final file is loaded again, passing False as the fourth optional argument as the
            ' later reload also does.
            LoadGamelist(, , , False)

            Application.DoEvents()


            Log("Updating Year List")
            DrawUpdateGameListInfo("Updating Year List")
            ' The year, manufacturer and category lists are rebuilt from the final list, then each
            ' is written to its own text file in DATA starting from index 1, with empty entries
            ' left out.
            updateyearlist()

            Log("Updating Manufacturer List")
            DrawUpdateGameListInfo("Updating Manufacturer List")
            updateManlist()

            Log("Updating Category List")
            DrawUpdateGameListInfo("Updating Category List")
            updateCatlist()

            Log("Writing Year List To File")

            Dim zn_file2 As StreamWriter
            zn_file2 = File.CreateText(Application.StartupPath & "\DATA\yearlist.txt")
            j = 1
            For j = 1 To UBound(YearList)
                If YearList(j) <> "" Then
                    zn_file2.WriteLine(YearList(j))
                End If
            Next
            zn_file2.Flush()
            zn_file2.Close()

            Log("Writing Manufacturer List To File")
            zn_file2 = File.CreateText(Application.StartupPath & "\DATA\manulist.txt")
            j = 1
            For j = 1 To UBound(ManuList)
                If ManuList(j) <> "" Then
                    zn_file2.WriteLine(ManuList(j))
                End If
            Next
            zn_file2.Flush()
            zn_file2.Close()

            Application.DoEvents()
            Log("Writing Category List To File")
            zn_file2 = File.CreateText(Application.StartupPath & "\DATA\catlist.txt")
            j = 1
            For j = 1 To UBound(CatList)
                If CatList(j) <> "" Then

                    ' A "bios" category is left out of catlist.txt regardless of case.
                    If LCase(CatList(j)) <> "bios" Then
                        zn_file2.WriteLine(CatList(j))
                    End If
                End If
            Next
            zn_file2.Flush()
            zn_file2.Close()
            ' The existing icon bitmap is deleted before CreateICONS runs on the new list.
            If File.Exists(Application.StartupPath & "\MEDIA\SurfaceICONS.bmp") Then
                File.Delete(Application.StartupPath & "\MEDIA\SurfaceICONS.bmp")
            End If
            Log("Recreating ICONS")
            CreateICONS(False, True)

            Log("Loading Game List")
            LoadGameListMemory()
            LoadGamelist(, , , False)

            ' When filtering leaves no games, the first entry becomes a placeholder showing
            ' LangText.NoGamesFound with an empty rom name, and maxgames is set to 1.
            If gamelist(1).GameName = "" Then
                gamelist(1).GameName = LangText.NoGamesFound
                gamelist(1).RomName = ""
                maxgames = 1
            End If
            If AttractModetimer > 0 Then
                ScreenSaver.Enabled = True
                KeyPressTimerCount = 0
            End If

            ' Selection and menu state return to the top of the new list before the select sound
            ' is played.
            selectedgame = 1
            currentmenuitem = 1
            HorizMenuSelected = 2
            oldselectedgame = -20
            hsc = 0
            gamelisttop = 1
            PlaySelectWAV()

            ' With CMDUpdate set, DoClose is raised as the last step of the rebuild.
            If CMDUpdate Then DoClose = True
            Application.DoEvents()
        End If
    End Sub

End Class
