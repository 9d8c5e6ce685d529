' Handles one pass of input for the list-style menu. Arrow, wheel, page and letter keys move the
' highlight through gamelist. A confirm switches to another list, rebuilds the music playlist,
' toggles a favourite, rewrites the stored list, or starts a game, emulator, application or system
' action. processgamemenu works only on shared form state: KeyPressStatus and gameselected carry
' the input, selectedgame and gamelisttop index the 1-based gamelist, GameListType names the
' current list and SpecialFilter the active filter. It acts only while gamestage is 5 and no
' dialog is enabled, and most list switches set gamestage to 16, so following passes return at
' once until the stage is set back to 5. Some actions span several passes: a True gameselected
' lets the next call run with no key at all, which drives the shrinking countdown before a
' playlist command in lists 17 and 117.
Imports System.Data.OleDb
Imports RalveRix.BassLib2
Imports RalveRix.BassLib2.Bass
Imports System.IO
Imports System.Runtime.InteropServices
Imports WMPLib
Imports System.Management
Imports System.Math
Imports System.Drawing.Drawing2D
Imports freedb
Imports ArtDownloader.Structures

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once per call with the pending key in KeyPressStatus. Navigation keys adjust
    ''' selectedgame and gamelisttop. ENTER, MENU or a pending gameselected then dispatch on
    ''' GameListType and on tag fields of the selected gamelist row (RomName, GameInfo, Recommended,
    ''' NPlayers, Zinc, XRes). Lists end at the first row with an empty name or RomName, while
    ''' maxgames caps downward moves. Nearly every confirm branch ends with Exit Sub, so at most one
    ''' action runs per call. The order of the If blocks decides which rule wins when a row matches
    ''' more than one.
    ''' </summary>
    Public Sub processgamemenu()


        ' With no key and no pending selection there is nothing to do. A True gameselected lets
        ' the call through with an empty key so that multi-pass actions, such as the LeftMenuScale
        ' countdown further down, keep advancing one step per call.
        If KeyPressStatus = "" And gameselected = False Then Return

        ' While a dialog is enabled, this method leaves input alone. The Update row near the end
        ' enables the dialog, so from then on this check keeps the menu idle until
        ' DialogBox.Enabled is cleared again.
        If DialogBox.Enabled = True Then
            Return
        End If
        ' List type 50 gets no handling here. Because list switches below set gamestage to 16, the
        ' stage check also makes the first calls after a switch return immediately.
        If GameListType = 50 Then Exit Sub
        If gamestage <> 5 Then Exit Sub

        ' Single-step and wheel movement apply only when hsc is 0 and item 2 of the horizontal
        ' menu is selected. The page and alphabetic jumps further down do not test these two
        ' values.
        If hsc = 0 And HorizMenuSelected = 2 Then

            ' UP moves the highlight one row and scrolls only when the highlight leaves the
            ' window. Example: top 5, selected 5 → selected 4, offset 4 - 5 = -1, so top becomes 4
            ' and the highlight stays on the first visible row.
            If KeyPressStatus = "UP" And selectedgame > 1 Then
                ' Keyboard movement hides a shown mouse cursor. LastMouseShow records that it is
                ' hidden, so Cursor.Hide is not called again on every key; the same check follows
                ' every movement key below.
                If LastMouseShow = 1 Then
                    Cursor.Hide()
                    LastMouseShow = 0
                End If

                If selectedgame > 1 Then
                    ' For these list types a change of selection sets DownloadAlbumStatus to 1.
                    ' Each later place that moves the selection tests a similar list of types
                    ' before setting it.
                    If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                        DownloadAlbumStatus = 1
                    End If
                    selectedgame = selectedgame - 1

                    PlayFocusWAV()
                    ' GameMenuScale restarts at 0.01 whenever the highlighted row changes.
                    GameMenuScale = 0.01
                    If selectedgame - gamelisttop = -1 Then
                        gamelisttop = gamelisttop - 1
                    End If

                End If
            End If

            ' MOUSEUP scrolls the window and the highlight together, so the highlight keeps its
            ' visible row. It needs gamelisttop above 1, so once the window shows the first row
            ' the wheel no longer moves the selection. Example: top 6, selected 9 → top 5,
            ' selected 8.
            If KeyPressStatus = "MOUSEUP" And selectedgame > 1 And gamelisttop > 1 Then
                If LastMouseShow = 1 Then
                    Cursor.Hide()
                    LastMouseShow = 0
                End If
                If selectedgame > 1 And gamelisttop > 1 Then
                    If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 117 Or GameListType = 117 Or GameListType = 116 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                        DownloadAlbumStatus = 1
                    End If
                    selectedgame = selectedgame - 1
                    gamelisttop = gamelisttop - 1

                    PlayFocusWAV()
                    GameMenuScale = 0.01
                    ' Both values dropped by one, so this extra scroll fires only if the highlight
                    ' was already one row above the window before the wheel step.
                    If selectedgame - gamelisttop = -1 Then
                        gamelisttop = gamelisttop - 1
                    End If

                End If


            End If

            ' DOWN mirrors UP. The window shows offsets 0 to PageSize - 3 from gamelisttop, that
            ' is PageSize - 2 rows, and the top follows once the offset passes that. Example with
            ' PageSize 12: top 1, selected 10 (offset 9) → selected 11, offset 10 > 9, so top
            ' becomes 2.
            If KeyPressStatus = "DOWN" And selectedgame < maxgames Then
                If LastMouseShow = 1 Then
                    Cursor.Hide()
                    LastMouseShow = 0
                End If
                If selectedgame < maxgames Then
                    If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                        DownloadAlbumStatus = 1
                    End If
                    selectedgame = selectedgame + 1

                    PlayFocusWAV()
                    GameMenuScale = 0.01
                    If selectedgame - gamelisttop > PageSize - 3 Then
                        gamelisttop = gamelisttop + 1
                    End If
                End If
            End If
            ' MOUSEDOWN shifts window and highlight down together and stops when either value
            ' reaches maxgames. Example: top 3, selected 7 → top 4, selected 8, with the offset
            ' unchanged so the follow-up scroll does not fire.
            If KeyPressStatus = "MOUSEDOWN" And gamelisttop < maxgames And selectedgame < maxgames Then
                If LastMouseShow = 1 Then
                    Cursor.Hide()
                    LastMouseShow = 0
                End If
                If selectedgame < maxgames Then
                    If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                        DownloadAlbumStatus = 1
                    End If
                    selectedgame = selectedgame + 1
                    gamelisttop = gamelisttop + 1

                    PlayFocusWAV()
                    GameMenuScale = 0.01
                    If selectedgame - gamelisttop > PageSize - 3 Then
                        gamelisttop = gamelisttop + 1
                    End If
                End If
            End If
        End If

        If gamestage <> 10 Then

            ' Alphabetic jumps are not offered in lists 30, 45, 8, 7 and 60. They also need a
            ' non-empty RomName on row 1.
            If GameListType <> 30 Then
                If GameListType <> 45 Then
                    If GameListType <> 8 Then
                        If GameListType <> 7 Then
                            If GameListType <> 60 Then

                                If gamelist(1).RomName <> "" Then
                                    ' ALPHAPAGEDOWN jumps to the first row whose name starts with
                                    ' a later letter, comparing lowercase first characters by
                                    ' character code. If the current name starts at code 122 ('z')
                                    ' or above, the else branch jumps straight to the last row
                                    ' instead.
                                    If KeyPressStatus = "ALPHAPAGEDOWN" Then
                                        If Asc(LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))) < 122 Then
                                            Dim x As Integer
                                            Dim searchstring As String
                                            ' Names that start below 'a', such as digits, use the
                                            ' backtick (code 96) as the search letter. The scan
                                            ' below then stops at the first row whose initial is
                                            ' 'a' or later. Example: current '7 seas' → search for
                                            ' an initial with code 97 or more.
                                            If Asc(LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))) < 97 Then
                                                searchstring = "`"
                                            Else
                                                searchstring = LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))
                                            End If
                                            Dim foundentry As Boolean = False
                                            ' Scans forward from row 1, and an empty Gamename ends
                                            ' the scan. Example: on 'puzzle' (p = 112) the first
                                            ' row whose initial has code 113 or more, such as
                                            ' 'quest', becomes both the window top and the
                                            ' selection. If no later initial exists, nothing
                                            ' changes and no sound plays.
                                            For x = 1 To UBound(gamelist)
                                                If gamelist(x).Gamename = "" Then
                                                    Exit For

                                                End If

                                                If Asc(LCase(Mid(gamelist(x).Gamename, 1, 1))) >= Asc(searchstring) + 1 Then

                                                    gamelisttop = x
                                                    selectedgame = x
                                                    PlayFocusWAV()

                                                    If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                                                        DownloadAlbumStatus = 1
                                                    End If
                                                    GameMenuScale = 0.01
                                                    Exit For

                                                End If

                                            Next

                                        Else
                                            ' From a name starting with 'z' or a later character,
                                            ' the jump goes to maxgames, which makes the last row
                                            ' both the top and the selection. If both already
                                            ' equal maxgames, nothing happens.
                                            If gamelisttop <> maxgames Or selectedgame <> maxgames Then


                                                PlayFocusWAV()

                                                If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                                                    DownloadAlbumStatus = 1
                                                End If
                                                gamelisttop = maxgames
                                                selectedgame = maxgames
                                                GameMenuScale = 0.01
                                            End If

                                        End If

                                    End If

                                    ' ALPHAPAGEUP moves to the first row of the current letter
                                    ' group, or to the first row of the previous group when the
                                    ' highlight is already at the start of its group. It applies
                                    ' when the initial comes after 'a', or when the previous row
                                    ' also starts with 'a'. Otherwise it goes to row 1.
                                    If KeyPressStatus = "ALPHAPAGEUP" Then
                                        If Asc(LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))) > 97 Or LCase(Mid(gamelist(selectedgame - 1).Gamename, 1, 1)) = "a" Then

                                            Dim x As Integer
                                            Dim searchstring As String
                                            Dim foundentry As Boolean = False
                                            ' When the previous row shares the initial, the target
                                            ' is the start of this group, so the search letter is
                                            ' raised one code. Otherwise the current initial is
                                            ' used, which finds the group before it. Example:
                                            ' 'pine' after 'park' searches with 'q'; 'park' after
                                            ' 'orbit' searches with 'p'.
                                            If LCase(Mid(gamelist(selectedgame).Gamename, 1, 1)) = LCase(Mid(gamelist(selectedgame - 1).Gamename, 1, 1)) Then
                                                searchstring = Chr(Asc(LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))) + 1)
                                            Else
                                                searchstring = LCase(Mid(gamelist(selectedgame).Gamename, 1, 1))
                                            End If

                                            ' Scans backwards from the end for the last row whose
                                            ' initial code is below the search letter, skipping
                                            ' empty names because trailing slots can be blank.
                                            ' Example: with search letter 'q' it stops on the last
                                            ' 'p' row, and the inner loop then finds the first 'p'
                                            ' row.
                                            For x = UBound(gamelist) To 1 Step -1
                                                If gamelist(x).Gamename = "" Then
                                                    Continue For

                                                End If

                                                If Asc(LCase(Mid(gamelist(x).Gamename, 1, 1))) <= Asc(searchstring) - 1 Then
                                                    Dim y As Integer

                                                    ' Searches from row 1, so the first row with the
                                                    ' matched initial wins, and both the window top and
                                                    ' the highlight move there.
                                                    For y = 1 To UBound(gamelist)
                                                        If Asc(LCase(Mid(gamelist(x).Gamename, 1, 1))) = Asc(LCase(Mid(gamelist(y).Gamename, 1, 1))) Then

                                                            gamelisttop = y
                                                            selectedgame = y
                                                            PlayFocusWAV()
                                                            If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                                                                DownloadAlbumStatus = 1
                                                            End If
                                                            GameMenuScale = 0.01

                                                            foundentry = True

                                                            Exit For

                                                        End If
                                                    Next

                                                End If

                                                ' foundentry ends the outer backward scan once the
                                                ' inner loop has moved the selection. Without it,
                                                ' the scan would carry on towards row 1 and keep
                                                ' matching earlier rows.
                                                If foundentry = True Then Exit For

                                            Next
                                        Else
                                            ' From the first 'a' row, or from a name starting
                                            ' before 'a', the jump goes to row 1. If the window
                                            ' and the highlight are both already at row 1, nothing
                                            ' happens.
                                            If gamelisttop <> 1 Or selectedgame <> 1 Then


                                                PlayFocusWAV()
                                                If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                                                    DownloadAlbumStatus = 1
                                                End If
                                                GameMenuScale = 0.01
                                                gamelisttop = 1
                                                selectedgame = 1

                                            End If


                                        End If

                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' PAGEDOWN does not depend on hsc or the horizontal menu. Away from the end, a first press
        ' puts the highlight on the last visible row, and a second press turns a whole page of
        ' PageSize - 2 rows. Example with PageSize 12 and maxgames 100: top 1, selected 4 →
        ' selected 10; again → selected 20, top 11.
        If KeyPressStatus = "PAGEDOWN" And selectedgame < maxgames Then

            If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                DownloadAlbumStatus = 1
            End If

            If gamelisttop < maxgames - (PageSize - 3) Then

                If selectedgame = gamelisttop + (PageSize - 3) Then
                    selectedgame = selectedgame + (PageSize - 2)
                    GameMenuScale = 0.01
                    gamelisttop = gamelisttop + (PageSize - 2)

                    ' Only the selection is clamped to maxgames here; gamelisttop keeps the full
                    ' page step.
                    If selectedgame > maxgames Then
                        selectedgame = maxgames
                    End If
                Else
                    selectedgame = gamelisttop + (PageSize - 3)
                End If
                PlayFocusWAV()

            Else
                PlayFocusWAV()

                selectedgame = maxgames

            End If

            If LastMouseShow = 1 Then
                Cursor.Hide()
                LastMouseShow = 0
            End If
        End If

        ' PAGEUP first snaps the highlight to the top visible row, and a second press moves window
        ' and highlight up by PageSize - 2, each clamped at 1. Example with PageSize 12: top 21,
        ' selected 25 → selected 21; again → selected 11, top 11.
        If KeyPressStatus = "PAGEUP" And selectedgame > 1 Then

            If GameListType = 40 Or GameListType = 110 Or GameListType = 410 Or GameListType = 111 Or GameListType = 112 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Or GameListType = 17 Then
                DownloadAlbumStatus = 1
            End If
            ' Selections up to PageSize - 1 go straight to row 1 with the window at the top.
            If selectedgame > PageSize - 1 Then


                If selectedgame <> gamelisttop Then
                    selectedgame = gamelisttop
                Else
                    selectedgame = selectedgame - (PageSize - 2)
                    GameMenuScale = 0.01
                    gamelisttop = gamelisttop - (PageSize - 2)

                    If selectedgame < 1 Then
                        selectedgame = 1
                    End If
                    If gamelisttop < 1 Then
                        gamelisttop = 1
                    End If
                End If
                PlayFocusWAV()

            Else
                PlayFocusWAV()

                gamelisttop = 1
                selectedgame = 1

            End If

            If LastMouseShow = 1 Then
                Cursor.Hide()
                LastMouseShow = 0
            End If
        End If

        ' RECORDX in list 20 or 220 opens list 25. Both key fields are cleared first, so the same
        ' key is not handled again on a later pass before new input arrives.
        If KeyPressStatus = "RECORDX" Then
            If GameListType = 20 Or GameListType = 220 Then
                KeyPressStatusActual = ""
                KeyPressStatus = ""
                GameListTypedone = False

                GameListType = 25
                gamestage = 16

                DoneMenuAniLeft = False
                DoneMenuAniRight = False
                gameselected = False
                PlaySelectWAV()

                Return
            End If

        End If

        ' RECORD in list 40 opens list 45, with the same clearing of both key fields and the same
        ' switch sequence as RECORDX.
        If KeyPressStatus = "RECORD" Then
            If GameListType = 40 Then
                KeyPressStatusActual = ""
                KeyPressStatus = ""
                GameListTypedone = False

                GameListType = 45
                gamestage = 16

                DoneMenuAniLeft = False
                DoneMenuAniRight = False
                gameselected = False
                PlaySelectWAV()

                Return
            End If

        End If


        ' ENTER and MENU confirm the highlighted row. A True gameselected also enters here with no
        ' key, which the countdowns for lists 17 and 117 rely on.
        If KeyPressStatus = "ENTER" Or KeyPressStatus = "MENU" Or gameselected = True Then

            ' ShowGameInfoPage is restored from OrigShowGameInfoPage on each confirm, except in
            ' lists 7, 1001, 1002 and 1003, where the current value is kept. MENU then forces the
            ' info page on for this confirm.
            If GameListType <> 7 And GameListType <> 1001 And GameListType <> 1002 And GameListType <> 1003 Then
                ShowGameInfoPage = OrigShowGameInfoPage
            End If
            If KeyPressStatus = "MENU" Then
                ShowGameInfoPage = True
            End If

            ' Rows with an empty RomName, and rows whose RomName starts with '||text' in any
            ' letter case, skip the whole confirm dispatch below.
            If gamelist(selectedgame).RomName <> "" Then


                If Not LCase(gamelist(selectedgame).RomName) Like "||text*" Then

                    ' In list 25, a row whose RomName is 'yes' in any case calls CreateSnaps and
                    ' returns with gameselected left True.
                    If LCase(gamelist(selectedgame).RomName) = "yes" Then
                        If GameListType = 25 Then
                            gameselected = True

                            CreateSnaps()
                            Exit Sub
                        End If
                    End If
                    ' Switching lists here follows one sequence: GameListTypedone is cleared,
                    ' GameListType gets the new number, gamestage becomes 16, both DoneMenuAni
                    ' flags and gameselected are cleared, and the select sound plays. List 11 goes
                    ' to 14; below, 111 goes to 114, 500 to 501, 550 to 551, 12 to 15, 13 to 16,
                    ' 112 to 115, 113 to 116, 221 to 222, 223 to 224, 225 to 226, 1 to 2, 3 to 4
                    ' and 5 to 6.
                    If GameListType = 11 Then

                        GameListTypedone = False

                        GameListType = 14
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()

                        Exit Sub
                    End If
                    If GameListType = 111 Then

                        GameListTypedone = False

                        GameListType = 114
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()

                        Exit Sub
                    End If
                    ' When the RotatePlus90 entry in GENERAL is on (read with 'False' as the
                    ' default), confirming in list 501 only clears gameselected. Otherwise the
                    ' menu switches to list 30 with the HTML filter and CurEmulator 500, setting
                    ' DoneMenuAniLeft to True rather than False.
                    If GameListType = 501 Then
                        If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = True Then
                            gameselected = False
                            Exit Sub
                        End If

                        GameListTypedone = False

                        GameListType = 30
                        gamestage = 16

                        DoneMenuAniLeft = True
                        DoneMenuAniRight = False
                        gameselected = False
                        CurEmulator = 500
                        PlaySelectWAV()
                        SpecialFilter = "HTML"
                        OldSpecialFilter = SpecialFilter
                        ' -20 is not a valid row index, so oldselectedgame does not match
                        ' selectedgame after the switch.
                        oldselectedgame = -20
                        Exit Sub
                    End If
                    If GameListType = 500 Then

                        GameListTypedone = False
                        GameListType = 501
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If
                    If GameListType = 550 Then

                        GameListTypedone = False

                        GameListType = 551
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()

                        Exit Sub
                    End If


                    ' A confirm in list 17 runs over several passes. The first pass needs
                    ' LeftMenuScale at exactly 1: it plays the sound, sets gameselected and starts
                    ' the scale at 0.89, then takes 0.06 off in the same pass (0.83). Each later
                    ' pass, driven by gameselected, takes another 0.06. After fifteen subtractions
                    ' the value is about -0.01, and the pass after that runs the chosen command.
                    If GameListType = 17 Then
                        If LeftMenuScale = 1 Then
                            PlaySelectWAV()
                            gameselected = True
                            LeftMenuScale = 0.89
                        End If
                        If LeftMenuScale > 0 Then
                            LeftMenuScale = LeftMenuScale - 0.06

                        Else
                            ' Every command branch below starts from a switch back to list 10 at
                            ' stage 16. View Playlist, CD play and a successful rip then change
                            ' GameListType to 15; karaoke and visualize change it to 403 and 600.
                            GameListTypedone = False
                            GameListType = 10
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False

                            ' Command rows are recognised by their bracketed LangText labels. The
                            ' first three are compared in lowercase; karaoke and visualize are
                            ' compared exactly.
                            If LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ClearCurrentPlaylist) & "]" Then
                                ' Clearing resets PlayList and CurrentTracks to one slot, stops
                                ' the stream and sets currentsong to 1. Any exception in this
                                ' block is caught and ignored, and the switch to list 10 set above
                                ' still applies.
                                Try
                                    ' A playing radio station is dropped whenever the playlist is
                                    ' replaced, so later checks of CurrentStation treat the player
                                    ' as not on a station. The same reset appears before every
                                    ' playlist rebuild.
                                    If CurrentStation <> "" Then


                                        CurrentStation = ""
                                        CurrentStationURL = ""
                                    End If

                                    ReDim PlayList(1)
                                    ReDim CurrentTracks(1)
                                    ' After a reset, slot 1 always holds this fixed path. Slot 1
                                    ' is therefore never empty, and the append steps below start
                                    ' writing tracks at slot 2.
                                    PlayList(1) = "C:\nothingness.mp3"
                                    Bass.BASS_ChannelStop(mp3stream)

                                    currentsong = 1

                                Catch

                                End Try

                            ElseIf LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ShufflePlaylist) & "]" Then
                                If CurrentStation <> "" Then


                                    CurrentStation = ""
                                    CurrentStationURL = ""
                                End If


                                ' Shuffle swaps each slot cf with a random slot tmpnum in
                                ' 1..UBound(PlayList), and moves the matching CurrentTracks record
                                ' too, so each title stays with its file. Example with UBound 5:
                                ' Rnd 0.6 → 1 + CInt(2.4) = 3, so slots cf and 3 swap; Rnd close
                                ' to 1 gives 5. A swap is skipped when either PlayList entry is
                                ' empty.
                                Dim tmpnum As Integer
                                Dim Tmp41 As String
                                Dim cf As Integer
                                Dim SwitchBuffer() As MediaPlayList
                                Dim Switcher() As MediaPlayList

                                ReDim SwitchBuffer(0)
                                ReDim Switcher(0)
                                For cf = 1 To UBound(PlayList)
                                    tmpnum = 1 + CInt(Rnd() * (UBound(PlayList) - 1))
                                    If tmpnum > 0 And tmpnum <= UBound(PlayList) _
                                    And PlayList(tmpnum) <> "" And PlayList(cf) <> "" Then

                                        Tmp41 = PlayList(cf)

                                        ' Switcher(0) holds one CurrentTracks record during the
                                        ' swap, and Tmp41 holds one PlayList string.
                                        Switcher(0) = CurrentTracks(cf)
                                        CurrentTracks(cf) = CurrentTracks(tmpnum)
                                        CurrentTracks(tmpnum) = Switcher(0)
                                        PlayList(cf) = PlayList(tmpnum)
                                        PlayList(tmpnum) = Tmp41

                                    End If
                                Next
                                ' The stream stops after the shuffle and currentsong goes back to
                                ' 1.
                                Bass.BASS_ChannelStop(mp3stream)

                                currentsong = 1

                            ElseIf LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ViewPlaylist) & "]" Then

                                ' View Playlist moves to row 1 of list 15 and renames row 1 to
                                ' '-|-PLAYLIST-|- ()'. Stage 16 and the cleared flags set above
                                ' still apply.
                                selectedgame = 1
                                gamelisttop = 1

                                GameListType = 15
                                gamelist(selectedgame).Gamename = "-|-PLAYLIST-|- ()"

                            ElseIf gamelist(selectedgame).Gamename = "[" & LangText.startkaraoke & "]" Then

                                GameListTypedone = False
                                GameListType = 403
                                gamestage = 16

                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False

                            ElseIf gamelist(selectedgame).Gamename = "[" & LangText.Visualize & "]" Then

                                GameListTypedone = False
                                GameListType = 600
                                gamestage = 16

                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False

                            Else
                                ' Any other row is a stored playlist or a CD entry. RomName
                                ' '-|-CD-|-' marks the CD play row and '-|-CDRIP-|-' the rip row.
                                If CurrentStation <> "" Then


                                    CurrentStation = ""
                                    CurrentStationURL = ""
                                End If
                                If gamelist(selectedgame).RomName <> "-|-CD-|-" And _
                                gamelist(selectedgame).RomName <> "-|-CDRIP-|-" Then

                                    ' The chosen name is written to GENERAL/JukeboxPlayList
                                    ' through ini; CD rows are not written.
                                    ini.Write("GENERAL", "JukeboxPlayList", gamelist(selectedgame).Gamename)

                                End If

                                ' The current playlist is dropped and playback stops before
                                ' anything is loaded. TimerPlayList stays off until the new list
                                ' is in place and is switched on again at the end of this branch.
                                ReDim PlayList(1)
                                PlayList(1) = "C:\nothingness.mp3"
                                Bass.BASS_ChannelStop(mp3stream)

                                TimerPlayList.Enabled = False

                                If gamelist(selectedgame).RomName <> "-|-CD-|-" And _
                                gamelist(selectedgame).RomName <> "-|-CDRIP-|-" Then
                                    ' LoadWMPPlayList runs between StartPleaseWaitAni and
                                    ' StopPleaseWaitAni, here with all three arguments False.
                                    StartPleaseWaitAni()
                                    LoadWMPPlayList(False, False, False)
                                    StopPleaseWaitAni()

                                ElseIf gamelist(selectedgame).RomName = "-|-CDRIP-|-" Then
                                    ' ScreenSaver is off while the CD is ripped. Afterwards it is
                                    ' turned on again only if AttractModetimer is above 0, whether
                                    ' or not the rip worked.
                                    ScreenSaver.Enabled = False
                                    StartPleaseWaitAni()
                                    ' A rip counts only if RipCDToWMA returns True and RippedAlbum
                                    ' is not empty. Then the menu goes to row 1 of list 15,
                                    ' LoadWMPPlayList runs with its first argument True, and row 1
                                    ' gets the album name plus ' (Ripped CD)' before
                                    ' LoadJukeBoxInit is called with it. A failed rip keeps the
                                    ' list 10 switch set above.
                                    If RipCDToWMA() = True And RippedAlbum <> "" Then
                                        selectedgame = 1
                                        gamelisttop = 1

                                        GameListType = 15
                                        TimerPlayList.Enabled = False
                                        LoadWMPPlayList(True, False, False)


                                        gamelist(selectedgame).Gamename = RippedAlbum & " (Ripped CD)"
                                        LoadJukeBoxInit(gamelist(selectedgame).Gamename, "", "")

                                        If CurrentStation <> "" Then


                                            CurrentStation = ""
                                            CurrentStationURL = ""
                                        End If

                                        ' The playlist is reset and rebuilt from the list rows.
                                        ' Rows are read from 2 up to the first empty RomName, so
                                        ' row 1 is not copied.
                                        ReDim PlayList(1)
                                        ReDim CurrentTracks(1)
                                        PlayList(1) = "C:\nothingness.mp3"
                                        TimerPlayList.Enabled = False

                                        Bass.BASS_ChannelStop(mp3stream)
                                        currentsong = 0
                                        JukeStatus = 1
                                        Dim i As Integer
                                        For i = 2 To UBound(gamelist)
                                            If gamelist(i).RomName = "" Then
                                                Exit For

                                            End If

                                            ' Append step used by every playlist build: both
                                            ' arrays grow by one only when the last PlayList slot
                                            ' is filled, and then that slot is written. Example:
                                            ' after a reset, UBound is 1 and slot 1 is filled, so
                                            ' the first track goes to slot 2 and the next to 3. A
                                            ' row's Year, Category and Gamename become the track's
                                            ' Album, Artist and Title, and its RomName is both the
                                            ' file and the SourceURL.
                                            If PlayList(UBound(PlayList)) <> "" Then
                                                ReDim Preserve PlayList(UBound(PlayList) + 1)
                                                ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                            End If
                                            PlayList(UBound(PlayList)) = gamelist(i).RomName

                                            CurrentTracks(UBound(PlayList)).Album = gamelist(i).Year
                                            CurrentTracks(UBound(PlayList)).Artist = gamelist(i).Category
                                            CurrentTracks(UBound(PlayList)).Title = gamelist(i).Gamename
                                            CurrentTracks(UBound(PlayList)).SourceURL = gamelist(i).RomName

                                        Next
                                        gamelist(selectedgame).Gamename = RippedAlbum & " (Ripped CD)"
                                        currentsong = 0
                                        TimerPlayList.Enabled = True

                                    End If
                                    StopPleaseWaitAni()
                                    If AttractModetimer > 0 Then
                                        ScreenSaver.Enabled = True
                                    End If


                                Else
                                    ' Playing a CD switches to row 1 of list 15, names row 1
                                    ' '-|-CD-|- ()' and passes that name to LoadJukeBoxInit. It
                                    ' then copies every row from 1 up to the first empty RomName
                                    ' into a fresh playlist.
                                    currentsong = -1

                                    selectedgame = 1
                                    gamelisttop = 1

                                    GameListType = 15
                                    TimerPlayList.Enabled = False
                                    currentsong = 0
                                    Bass.BASS_ChannelStop(mp3stream)
                                    gamelist(selectedgame).Gamename = "-|-CD-|- ()"
                                    LoadJukeBoxInit(gamelist(selectedgame).Gamename, "", "")

                                    If CurrentStation <> "" Then


                                        CurrentStation = ""
                                        CurrentStationURL = ""
                                    End If

                                    ReDim PlayList(1)
                                    ReDim CurrentTracks(1)
                                    PlayList(1) = "C:\nothingness.mp3"
                                    JukeStatus = 1
                                    Dim i As Integer
                                    For i = 1 To UBound(gamelist)
                                        If gamelist(i).RomName = "" Then
                                            Exit For

                                        End If
                                        If PlayList(UBound(PlayList)) <> "" Then
                                            ReDim Preserve PlayList(UBound(PlayList) + 1)
                                            ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                        End If
                                        PlayList(UBound(PlayList)) = gamelist(i).RomName

                                        CurrentTracks(UBound(PlayList)).Album = gamelist(i).Year
                                        CurrentTracks(UBound(PlayList)).Artist = gamelist(i).Category
                                        CurrentTracks(UBound(PlayList)).Title = gamelist(i).Gamename
                                        CurrentTracks(UBound(PlayList)).SourceURL = gamelist(i).RomName

                                    Next
                                    TimerPlayList.Enabled = True

                                    selectedgame = 1
                                    gamelisttop = 1

                                    ' The trailing '*' is added after the tracks are copied, so no
                                    ' copied title carries it.
                                    gamelist(selectedgame).Gamename = "-|-CD-|- ()*"
                                    currentsong = 0

                                End If

                                ' After the playlist, CD or rip path, the new list starts at
                                ' currentsong 0 with TimerPlayList running.
                                currentsong = 0
                                TimerPlayList.Enabled = True


                            End If


                        End If

                        ' Every list 17 confirm ends here, countdown passes included, so no later
                        ' rule sees it.
                        Exit Sub
                    End If


                    ' List 117 repeats the list 17 countdown and commands. It returns to list 110
                    ' instead of 10, and uses list 115 instead of 15 for the playlist view, CD
                    ' play and ripped tracks.
                    If GameListType = 117 Then
                        If LeftMenuScale = 1 Then
                            PlaySelectWAV()
                            gameselected = True
                            LeftMenuScale = 0.89
                        End If
                        If LeftMenuScale > 0 Then
                            LeftMenuScale = LeftMenuScale - 0.06

                        Else
                            GameListTypedone = False
                            GameListType = 110
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            ' Clear, shuffle, karaoke and visualize behave exactly as in list 17.
                            ' Karaoke still opens list 403 and visualize list 600.
                            If LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ClearCurrentPlaylist) & "]" Then
                                Try
                                    If CurrentStation <> "" Then


                                        CurrentStation = ""
                                        CurrentStationURL = ""
                                    End If
                                    ReDim PlayList(1)
                                    ReDim CurrentTracks(1)
                                    PlayList(1) = "C:\nothingness.mp3"
                                    Bass.BASS_ChannelStop(mp3stream)

                                    currentsong = 1
                                Catch

                                End Try

                            ElseIf LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ShufflePlaylist) & "]" Then
                                If CurrentStation <> "" Then


                                    CurrentStation = ""
                                    CurrentStationURL = ""
                                End If

                                Dim tmpnum As Integer
                                Dim Tmp41 As String
                                Dim cf As Integer
                                Dim SwitchBuffer() As MediaPlayList
                                Dim Switcher() As MediaPlayList

                                ReDim SwitchBuffer(0)
                                ReDim Switcher(0)
                                For cf = 1 To UBound(PlayList)
                                    tmpnum = 1 + CInt(Rnd() * (UBound(PlayList) - 1))
                                    If tmpnum > 0 And tmpnum <= UBound(PlayList) _
                                    And PlayList(tmpnum) <> "" And PlayList(cf) <> "" Then

                                        Tmp41 = PlayList(cf)

                                        Switcher(0) = CurrentTracks(cf)
                                        CurrentTracks(cf) = CurrentTracks(tmpnum)
                                        CurrentTracks(tmpnum) = Switcher(0)
                                        PlayList(cf) = PlayList(tmpnum)
                                        PlayList(tmpnum) = Tmp41

                                    End If
                                Next
                                Bass.BASS_ChannelStop(mp3stream)

                                currentsong = 1

                            ElseIf LCase(gamelist(selectedgame).Gamename) = "[" & LCase(LangText.ViewPlaylist) & "]" Then

                                selectedgame = 1
                                gamelisttop = 1

                                GameListType = 115
                                gamelist(selectedgame).Gamename = "-|-PLAYLIST-|- ()"

                            ElseIf gamelist(selectedgame).Gamename = "[" & LangText.startkaraoke & "]" Then

                                GameListTypedone = False
                                GameListType = 403
                                gamestage = 16

                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False

                            ElseIf gamelist(selectedgame).Gamename = "[" & LangText.Visualize & "]" Then

                                GameListTypedone = False
                                GameListType = 600
                                gamestage = 16

                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False

                            Else
                                If CurrentStation <> "" Then


                                    CurrentStation = ""
                                    CurrentStationURL = ""
                                End If

                                ' As in list 17, only non-CD rows write their name to
                                ' GENERAL/JukeboxPlayList.
                                If gamelist(selectedgame).RomName <> "-|-CD-|-" And gamelist(selectedgame).RomName <> "-|-CDRIP-|-" Then

                                    ini.Write("GENERAL", "JukeboxPlayList", gamelist(selectedgame).Gamename)

                                End If

                                ReDim PlayList(1)

                                PlayList(1) = "C:\nothingness.mp3"
                                Bass.BASS_ChannelStop(mp3stream)

                                TimerPlayList.Enabled = False



                                If gamelist(selectedgame).RomName <> "-|-CD-|-" And gamelist(selectedgame).RomName <> "-|-CDRIP-|-" Then
                                    StartPleaseWaitAni()
                                    LoadWMPPlayList(False, False, False)
                                    StopPleaseWaitAni()

                                ElseIf gamelist(selectedgame).RomName = "-|-CDRIP-|-" Then
                                    ScreenSaver.Enabled = False
                                    StartPleaseWaitAni()
                                    ' A successful rip here shows the copied tracks in list 115
                                    ' under the album name plus ' (Ripped CD)'.
                                    If RipCDToWMA() = True And RippedAlbum <> "" Then
                                        selectedgame = 1
                                        gamelisttop = 1

                                        GameListType = 115
                                        TimerPlayList.Enabled = False
                                        LoadWMPPlayList(True, False, False)


                                        gamelist(selectedgame).Gamename = RippedAlbum & " (Ripped CD)"
                                        LoadJukeBoxInit(gamelist(selectedgame).Gamename, "", "")

                                        If CurrentStation <> "" Then


                                            CurrentStation = ""
                                            CurrentStationURL = ""
                                        End If

                                        ReDim PlayList(1)
                                        ReDim CurrentTracks(1)
                                        PlayList(1) = "C:\nothingness.mp3"
                                        TimerPlayList.Enabled = False

                                        Bass.BASS_ChannelStop(mp3stream)

                                        currentsong = 0
                                        JukeStatus = 1
                                        Dim i As Integer
                                        For i = 2 To UBound(gamelist)
                                            If gamelist(i).RomName = "" Then
                                                Exit For

                                            End If

                                            If PlayList(UBound(PlayList)) <> "" Then
                                                ReDim Preserve PlayList(UBound(PlayList) + 1)
                                                ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                            End If
                                            PlayList(UBound(PlayList)) = gamelist(i).RomName

                                            CurrentTracks(UBound(PlayList)).Album = gamelist(i).Year
                                            CurrentTracks(UBound(PlayList)).Artist = gamelist(i).Category
                                            CurrentTracks(UBound(PlayList)).Title = gamelist(i).Gamename
                                            CurrentTracks(UBound(PlayList)).SourceURL = gamelist(i).RomName

                                        Next
                                        gamelist(selectedgame).Gamename = RippedAlbum & " (Ripped CD)"
                                        currentsong = 0
                                        TimerPlayList.Enabled = True

                                    End If
                                    StopPleaseWaitAni()
                                    If AttractModetimer > 0 Then
                                        ScreenSaver.Enabled = True
                                    End If

                                Else
                                    ' Playing a CD from the karaoke lists shows list 115 with row
                                    ' 1 named '-|-CD-|- ()', then '-|-CD-|- ()*' once the tracks
                                    ' are copied.
                                    currentsong = -1

                                    selectedgame = 1
                                    gamelisttop = 1

                                    GameListType = 115
                                    TimerPlayList.Enabled = False
                                    currentsong = 0
                                    Bass.BASS_ChannelStop(mp3stream)

                                    gamelist(selectedgame).Gamename = "-|-CD-|- ()"
                                    LoadJukeBoxInit(gamelist(selectedgame).Gamename, "", "")

                                    If CurrentStation <> "" Then


                                        CurrentStation = ""
                                        CurrentStationURL = ""
                                    End If

                                    ReDim PlayList(1)
                                    ReDim CurrentTracks(1)
                                    PlayList(1) = "C:\nothingness.mp3"
                                    JukeStatus = 1
                                    Dim i As Integer
                                    For i = 1 To UBound(gamelist)
                                        If gamelist(i).RomName = "" Then
                                            Exit For

                                        End If


                                        If PlayList(UBound(PlayList)) <> "" Then
                                            ReDim Preserve PlayList(UBound(PlayList) + 1)
                                            ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                        End If
                                        PlayList(UBound(PlayList)) = gamelist(i).RomName

                                        CurrentTracks(UBound(PlayList)).Album = gamelist(i).Year
                                        CurrentTracks(UBound(PlayList)).Artist = gamelist(i).Category
                                        CurrentTracks(UBound(PlayList)).Title = gamelist(i).Gamename
                                        CurrentTracks(UBound(PlayList)).SourceURL = gamelist(i).RomName

                                    Next
                                    TimerPlayList.Enabled = True

                                    selectedgame = 1
                                    gamelisttop = 1
                                    gamelist(selectedgame).Gamename = "-|-CD-|- ()*"

                                    currentsong = 0

                                End If

                                currentsong = 0
                                TimerPlayList.Enabled = True

                            End If


                        End If

                        Exit Sub
                    End If


                    ' List 12 opens list 15, and list 13 below opens 16, with the standard switch
                    ' sequence.
                    If GameListType = 12 Then

                        GameListTypedone = False

                        GameListType = 15
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()

                        Exit Sub
                    End If
                    If GameListType = 13 Then

                        GameListTypedone = False

                        GameListType = 16
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()

                        Exit Sub
                    End If

                    If GameListType = 112 Then

                        GameListTypedone = False

                        GameListType = 115
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If

                    If GameListType = 113 Then

                        GameListTypedone = False

                        GameListType = 116
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If

                    If GameListType = 221 Then

                        GameListTypedone = False

                        GameListType = 222
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If
                    If GameListType = 223 Then

                        GameListTypedone = False

                        GameListType = 224
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If
                    If GameListType = 225 Then

                        GameListTypedone = False

                        GameListType = 226
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub
                    End If
                    ' Lists 1, 3 and 5 each open the next number up (2, 4 and 6).
                    If GameListType = 1 Then

                        GameListTypedone = False

                        GameListType = 2
                        gamestage = 16


                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub

                    End If
                    If GameListType = 3 Then

                        GameListTypedone = False

                        GameListType = 4
                        gamestage = 16


                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub

                    End If
                    If GameListType = 5 Then

                        GameListTypedone = False

                        GameListType = 6
                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        PlaySelectWAV()
                        Exit Sub

                    End If

                    ' In the music and karaoke track lists (10, 14, 15, 16, 110, 114, 115, 116),
                    ' confirming a row queues tracks rather than switching lists. Rows whose
                    ' NPlayers is '1CLICK' instead jump straight to a playlist position.
                    If GameListType = 110 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 10 _
                    Or GameListType = 14 Or GameListType = 15 Or GameListType = 16 Then
                        PlaySelectWAV()
                        If gamelist(selectedgame).NPlayers <> "1CLICK" Then
                            ' A fresh playlist is started when JukeStatus is 0, when the row is
                            ' ENTIRELIST, or when a radio station is playing. JukeStatus 1 is then
                            ' set, so later single confirms add to this list instead of starting
                            ' over.
                            If JukeStatus = 0 Or gamelist(selectedgame).RomName = "ENTIRELIST" _
                            Or CurrentStation <> "" Then


                                If CurrentStation <> "" Then


                                    CurrentStation = ""
                                    CurrentStationURL = ""
                                End If

                                ReDim PlayList(1)
                                ReDim CurrentTracks(1)
                                PlayList(1) = "C:\nothingness.mp3"
                                Bass.BASS_ChannelStop(mp3stream)

                                currentsong = 1
                                JukeStatus = 1

                            End If
                        End If

                        ' ENTIRELIST appends every row from 2 up to the first empty RomName, using
                        ' the same append step as above.
                        If gamelist(selectedgame).RomName = "ENTIRELIST" Then

                            Dim i As Integer
                            For i = 2 To UBound(gamelist)
                                If gamelist(i).RomName = "" Then
                                    Exit For

                                End If

                                If PlayList(UBound(PlayList)) <> "" Then
                                    ReDim Preserve PlayList(UBound(PlayList) + 1)
                                    ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                End If

                                PlayList(UBound(PlayList)) = gamelist(i).RomName

                                CurrentTracks(UBound(PlayList)).Album = gamelist(i).Year
                                CurrentTracks(UBound(PlayList)).Artist = gamelist(i).Category
                                CurrentTracks(UBound(PlayList)).Title = gamelist(i).Gamename
                                CurrentTracks(UBound(PlayList)).SourceURL = gamelist(i).RomName
                            Next


                        Else
                            If gamelist(selectedgame).NPlayers <> "1CLICK" Then
                                ' A single track is appended unless it is already the last entry,
                                ' so confirming the same row twice in a row does not queue it
                                ' twice.
                                If PlayList(UBound(PlayList)) <> gamelist(selectedgame).RomName Then
                                    If PlayList(UBound(PlayList)) <> "" Then
                                        ReDim Preserve PlayList(UBound(PlayList) + 1)
                                        ReDim Preserve CurrentTracks(UBound(CurrentTracks) + 1)

                                    End If

                                    PlayList(UBound(PlayList)) = gamelist(selectedgame).RomName

                                    CurrentTracks(UBound(PlayList)).Album = gamelist(selectedgame).Year
                                    CurrentTracks(UBound(PlayList)).SourceURL = gamelist(selectedgame).RomName
                                    CurrentTracks(UBound(PlayList)).Artist = gamelist(selectedgame).Category
                                    CurrentTracks(UBound(PlayList)).Title = gamelist(selectedgame).Gamename

                                End If

                            Else
                                ' A 1CLICK row keeps its playlist index in XRes; currentsong is
                                ' set one below it and the stream stops. Example: XRes 4 →
                                ' currentsong 3.
                                currentsong = gamelist(selectedgame).XRes - 1

                                Bass.BASS_ChannelStop(mp3stream)

                                ' Only the karaoke lists leave from here: list 110 goes to 405 and
                                ' the other karaoke lists to 404. In the music lists the call ends
                                ' below with the stream stopped and the list unchanged.
                                If GameListType = 110 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 116 Or GameListType = 117 Then
                                    GameListTypedone = False

                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gamestage = 16


                                    If GameListType <> 110 Then
                                        GameListType = 404
                                    Else
                                        GameListType = 405
                                    End If

                                    gameselected = False

                                    Exit Sub
                                End If

                            End If
                        End If
                        ' Queuing never switches lists. gameselected is cleared so the next call
                        ' does not confirm again without a key.
                        gameselected = False

                        Exit Sub
                    End If
                    ' With the info page on or in service mode, lists 0, 2, 4, 6 and 800 open a
                    ' detail list instead of launching. '[EMU]' rows open 1001 with CurEmulator
                    ' taken from Zinc, '[DAPHNE]' rows open 1002 with CurEmulator 1000, and all
                    ' other rows open 7.
                    If ShowGameInfoPage = True Or ServiceMode = True Then

                        Select Case GameListType

                            Case 0, 2, 4, 6, 800
                                If gamelist(selectedgame).Recommended = "[EMU]" Then
                                    GameListTypedone = False

                                    GameListType = 1001
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    CurEmulator = gamelist(selectedgame).Zinc
                                    PlaySelectWAV()
                                    gamestage = 16
                                    gameselected = False
                                    Exit Sub

                                ElseIf gamelist(selectedgame).Recommended = "[DAPHNE]" Then

                                    GameListTypedone = False

                                    GameListType = 1002
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    CurEmulator = 1000
                                    PlaySelectWAV()
                                    gamestage = 16
                                    gameselected = False
                                    Exit Sub

                                Else


                                    GameListTypedone = False

                                    GameListType = 7
                                    gamestage = 16

                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gameselected = False
                                    PlaySelectWAV()
                                    Exit Sub
                                End If

                            ' In detail list 7, a row re-enters list 7 at stage 16 when it is not
                            ' the PlayThisGame label, its RomName does not start with '||', and
                            ' its GameInfo is none of cabinet, panel, title, marquee, flyer, fav
                            ' or cp. Rows that match no case here fall through to the launch rules
                            ' at the end.
                            Case 7
                                If LCase(gamelist(selectedgame).Gamename) <> LCase(LangText.PlayThisGame) And Not gamelist(selectedgame).RomName Like "||*" Then

                                    If LCase(gamelist(selectedgame).GameInfo) <> "cabinet" Then
                                        If LCase(gamelist(selectedgame).GameInfo) <> "panel" Then
                                            If LCase(gamelist(selectedgame).GameInfo) <> "title" Then
                                                If LCase(gamelist(selectedgame).GameInfo) <> "marquee" Then
                                                    If LCase(gamelist(selectedgame).GameInfo) <> "flyer" Then
                                                        If LCase(gamelist(selectedgame).GameInfo) <> "fav" Then


                                                            If LCase(gamelist(selectedgame).GameInfo) <> "cp" Then
                                                                GameListTypedone = False

                                                                GameListType = 7
                                                                gamestage = 16

                                                                DoneMenuAniLeft = False
                                                                DoneMenuAniRight = False
                                                                gameselected = False
                                                                PlaySelectWAV()
                                                                Exit Sub

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' The 'cp' row opens list 50, which the check at the top of this
                                ' method leaves alone.
                                If LCase(gamelist(selectedgame).GameInfo) = "cp" Then
                                    GameListTypedone = False

                                    GameListType = 50
                                    gamestage = 16

                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gameselected = False
                                    PlaySelectWAV()
                                    Exit Sub


                                End If

                                ' The 'fav' row flips Favorite on the gamelistmemory entry at
                                ' CurFavorite, sets NeedToSaveList, and calls LoadGameInfo for
                                ' tmpgamelist.RomName with False.
                                If LCase(gamelist(selectedgame).GameInfo) = "fav" Then
                                    NeedToSaveList = True
                                    If gamelistmemory(CurFavorite).Favorite = True Then
                                        gamelistmemory(CurFavorite).Favorite = False
                                    Else
                                        gamelistmemory(CurFavorite).Favorite = True
                                    End If


                                    PlaySelectWAV()
                                    gameselected = False


                                    LoadGameInfo(tmpgamelist.RomName, False)

                                    Exit Sub
                                End If
                            ' List 60 follows the same rules as list 7, but its 'fav' row calls
                            ' LoadGameInfo with romname2 and does not set NeedToSaveList.
                            Case 60
                                If LCase(gamelist(selectedgame).Gamename) <> LCase(LangText.PlayThisGame) And Not gamelist(selectedgame).RomName Like "||*" Then

                                    If LCase(gamelist(selectedgame).GameInfo) <> "cabinet" Then
                                        If LCase(gamelist(selectedgame).GameInfo) <> "panel" Then
                                            If LCase(gamelist(selectedgame).GameInfo) <> "title" Then
                                                If LCase(gamelist(selectedgame).GameInfo) <> "marquee" Then
                                                    If LCase(gamelist(selectedgame).GameInfo) <> "flyer" Then
                                                        If LCase(gamelist(selectedgame).GameInfo) <> "fav" Then


                                                            If LCase(gamelist(selectedgame).GameInfo) <> "cp" Then
                                                                GameListTypedone = False

                                                                GameListType = 7
                                                                gamestage = 16

                                                                DoneMenuAniLeft = False
                                                                DoneMenuAniRight = False
                                                                gameselected = False
                                                                PlaySelectWAV()
                                                                Exit Sub

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If LCase(gamelist(selectedgame).GameInfo) = "cp" Then
                                    GameListTypedone = False

                                    GameListType = 50
                                    gamestage = 16

                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gameselected = False
                                    PlaySelectWAV()
                                    Exit Sub


                                End If

                                If LCase(gamelist(selectedgame).GameInfo) = "fav" Then
                                    If gamelistmemory(CurFavorite).Favorite = True Then
                                        gamelistmemory(CurFavorite).Favorite = False
                                    Else
                                        gamelistmemory(CurFavorite).Favorite = True
                                    End If


                                    PlaySelectWAV()
                                    gameselected = False

                                    LoadGameInfo(romname2, False)

                                    Exit Sub
                                End If

                        End Select
                    End If

                    ' Video lists 40, 399 and 410. 'BOX' rows only clear gameselected, and
                    ' Recommended '1000' rows reopen list 40. Other rows set the filter and open a
                    ' player list: 400 directly, or 399 first when the info page is on and the
                    ' current list is 40. Example: info page on in list 40 → 399; confirming in
                    ' 399 → 400.
                    If GameListType = 40 Or GameListType = 399 Or GameListType = 410 Then

                        If gamelist(selectedgame).GameInfo = "BOX" Then
                            gameselected = False
                            Exit Sub
                        End If

                        If gamelist(selectedgame).Recommended = "1000" Then
                            GameListTypedone = False

                            GameListType = 40
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            PlaySelectWAV()

                            Exit Sub
                        End If

                        ' The previous filter is saved before it is replaced. It is overwritten
                        ' with the new filter before the exit, so on return both fields hold the
                        ' new value.
                        OldSpecialFilter = SpecialFilter
                        If GameListType <> 410 Then
                            ' In lists 40 and 399, an XRes at or below 0 selects the VIDEO filter
                            ' and a positive XRes selects DVDDISK. List 410 always uses DVDDISK.
                            If gamelist(selectedgame).XRes <= 0 Then
                                SpecialFilter = "VIDEO"
                            Else
                                SpecialFilter = "DVDDISK"
                            End If
                        Else
                            SpecialFilter = "DVDDISK"
                        End If

                        displaybak = True

                        gamestage = 16

                        GameListTypedone = False

                        If Not ShowGameInfoPage Or GameListType = 399 Or GameListType = 410 Then
                            GameListType = 400
                        Else
                            GameListType = 399
                        End If

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False

                        VideoMediaType = "VIDEO"
                        PlaySelectWAV()
                        OldSpecialFilter = SpecialFilter

                        Exit Sub
                    End If

                    ' Radio list 130 opens list 135.
                    If GameListType = 130 Then

                        GameListTypedone = False

                        GameListType = 135

                        gamestage = 16

                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False


                        PlaySelectWAV()

                        Exit Sub
                    End If

                    ' In picture list 120, Recommended '1000' rows reopen list 120. Other rows
                    ' call ShowPictureFullScreen with False.
                    If GameListType = 120 Then
                        If gamelist(selectedgame).Recommended = "1000" Then
                            GameListTypedone = False

                            GameListType = 120
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            PlaySelectWAV()

                            Exit Sub
                        Else
                            PlaySelectWAV()

                            gameselected = False
                            ShowPictureFullScreen(False)
                            Exit Sub
                        End If

                    End If


                    ' In list 1002, a row whose RomName and GameInfo are both 'fav' toggles the
                    ' favourite. The row's label decides the direction: a row showing FavoritesAdd
                    ' writes True and is relabelled FavoritesRemove, and the reverse writes False.
                    If GameListType = 1002 Then
                        If LCase(gamelist(selectedgame).RomName) = "fav" And LCase(gamelist(selectedgame).GameInfo) = "fav" Then
                            PlaySelectWAV()

                            CurEmulator = 1000
                            Dim tmpdate As String
                            ' The GAMES key is the cleaned rom name plus 'EMU' plus the emulator
                            ' number. For a rom 'abc' that ReplaceInvalidChars returns unchanged,
                            ' with CurEmulator 1000, the key is 'abcEMU1000'. The value joins the
                            ' flag, emulator, name, info, rom, category and the TimesPlayed count
                            ' read from GameStatsini under that same key, separated by '|'.
                            tmpdate = ReplaceInvalidChars(tmpgamelist.RomName)

                            If gamelist(selectedgame).Gamename = LangText.FavoritesAdd Then

                                gamelist(selectedgame).Gamename = LangText.FavoritesRemove
                                Gameini.Write("GAMES", tmpdate & "EMU" & CurEmulator.ToString, "True|" & CurEmulator.ToString & "|" & tmpgamelist.Gamename & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(tmpdate & "EMU" & CurEmulator.ToString, "TimesPlayed", 0))
                            Else
                                gamelist(selectedgame).Gamename = LangText.FavoritesAdd
                                Gameini.Write("GAMES", tmpdate & "EMU" & CurEmulator.ToString, "False|" & CurEmulator.ToString & "|" & tmpgamelist.Gamename & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(tmpdate & "EMU" & CurEmulator.ToString, "TimesPlayed", 0))
                            End If

                            gameselected = False

                            Exit Sub
                        Else
                            ' Artwork rows (NPlayers TITLE, FLYER, CABINET, PANEL or MARQUEE) are
                            ' shown full screen with True. Any other row launches the Daphne game.
                            Select Case gamelist(selectedgame).NPlayers

                                Case "TITLE", "FLYER", "CABINET", "PANEL", "MARQUEE"
                                    gameselected = False
                                    ShowPictureFullScreen(True)
                                    Exit Sub
                                Case Else
                                    LaunchSelectedDaphneGame()
                                    Exit Sub
                            End Select
                        End If
                    End If


                    ' Lists 1001 and 1003 toggle favourites in the same way, using the current
                    ' CurEmulator. Otherwise they show CART, BOX and TITLE rows full screen, or
                    ' launch the emulator with gameselected left True.
                    If GameListType = 1001 Or GameListType = 1003 Then
                        If LCase(gamelist(selectedgame).RomName) = "fav" And LCase(gamelist(selectedgame).GameInfo) = "fav" Then
                            PlaySelectWAV()
                            Dim tmpdate As String
                            tmpdate = ReplaceInvalidChars(tmpgamelist.RomName)

                            If gamelist(selectedgame).Gamename = LangText.FavoritesAdd Then
                                gamelist(selectedgame).Gamename = LangText.FavoritesRemove
                                Gameini.Write("GAMES", tmpdate & "EMU" & CurEmulator.ToString, "True|" & CurEmulator.ToString & "|" & tmpgamelist.Gamename & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(tmpdate & "EMU" & CurEmulator.ToString, "TimesPlayed", 0))
                            Else
                                gamelist(selectedgame).Gamename = LangText.FavoritesAdd
                                Gameini.Write("GAMES", tmpdate & "EMU" & CurEmulator.ToString, "False|" & CurEmulator.ToString & "|" & tmpgamelist.Gamename & "|" & tmpgamelist.GameInfo & "|" & tmpgamelist.RomName & "|" & tmpgamelist.Category & "|" & GameStatsini.ReadInteger(tmpdate & "EMU" & CurEmulator.ToString, "TimesPlayed", 0))
                            End If

                            gameselected = False

                            Exit Sub
                        Else
                            Select Case gamelist(selectedgame).NPlayers

                                Case "CART", "BOX", "TITLE"
                                    gameselected = False
                                    ShowPictureFullScreen(True)
                                    Exit Sub
                                Case Else

                                    gameselected = True

                                    LaunchEmu()
                                    Exit Sub
                            End Select

                        End If
                    End If


                    ' In lists 220, 222, 224 and 226, the info page or service mode opens detail
                    ' list 1003. Otherwise the emulator starts at once with gameselected True.
                    If GameListType = 220 Or GameListType = 222 Or GameListType = 224 Or GameListType = 226 Then
                        If ShowGameInfoPage = True Or ServiceMode = True Then
                            GameListTypedone = False
                            GameListType = 1003
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            PlaySelectWAV()
                            gameselected = False
                            gamestage = 16


                            Exit Sub
                        Else
                            gameselected = True

                            LaunchEmu()
                            Exit Sub
                        End If

                    End If


                    ' List 20 does the same with detail list 1001.
                    If GameListType = 20 Then

                        If ShowGameInfoPage = True Or ServiceMode = True Then
                            GameListTypedone = False
                            GameListType = 1001
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            PlaySelectWAV()
                            gameselected = False
                            gamestage = 16

                            Exit Sub
                        Else
                            gameselected = True

                            LaunchEmu()
                            Exit Sub
                        End If
                    End If

                    ' List 8 dispatches on tag strings in GameInfo. Each tag chooses a target list
                    ' and a SpecialFilter, and sets oldselectedgame to -20 except for the
                    ' last-game tag. RestoreListPositions is requested depending on the previous
                    ' filter, and only while DoBack is False.
                    If GameListType = 8 Then
                        ' The start-list tags set the LIST filter and open lists 81 to 85:
                        ' STARTMAME 81, STARTEMU 82, STARTMEDIA 83, STARTAPPS 84, STARTCONTROL 85.
                        If gamelist(selectedgame).GameInfo = "-|-STARTMAME-|-" Then

                            GameListTypedone = False

                            GameListType = 81
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False

                            PlaySelectWAV()
                            oldselectedgame = -20
                            ' For these tags a restore is requested whenever any filter was
                            ' active, not only a different one. Example: previous filter 'FAV' →
                            ' restore; previous filter '' → none.
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "LIST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-STARTEMU-|-" Then

                            GameListTypedone = False

                            GameListType = 82
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "LIST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-STARTMEDIA-|-" Then

                            GameListTypedone = False

                            GameListType = 83
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False

                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "LIST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If


                        If gamelist(selectedgame).GameInfo = "-|-STARTAPPS-|-" Then

                            GameListTypedone = False

                            GameListType = 84
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "LIST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-STARTCONTROL-|-" Then

                            GameListTypedone = False

                            GameListType = 85
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "LIST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If


                        ' MAMEALL shows list 0 with no filter, requesting a restore when a filter
                        ' was active.
                        If gamelist(selectedgame).GameInfo = "-|-MAMEALL-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = ""
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        ' The theme picker opens list 550 with the THEMES filter; confirming in
                        ' 550 then opens 551.
                        If gamelist(selectedgame).GameInfo = "-|-THEMEPICKER-|-" Then

                            GameListTypedone = False

                            GameListType = 550
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "THEMES"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        ' NEWS opens list 500 with the NEWS filter. Confirming there opens 501,
                        ' and from 501 the switch to list 30 follows.
                        If gamelist(selectedgame).GameInfo = "-|-NEWS-|-" Then

                            GameListTypedone = False

                            GameListType = 500
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "NEWS"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        ' Random opens list 700 with the RANDOM filter and plays the launch sound,
                        ' not the select sound. No position restore is requested. Most below (list
                        ' 800, MOST filter) behaves the same way with the select sound.
                        If gamelist(selectedgame).GameInfo = "-|-Random-|-" Then

                            GameListTypedone = False

                            GameListType = 700
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlayLaunchWAV()
                            oldselectedgame = -20
                            SpecialFilter = "RANDOM"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-Most-|-" Then

                            GameListTypedone = False

                            GameListType = 800
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            SpecialFilter = "MOST"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        ' From here on, most filter tags reuse list 0 and differ only in
                        ' SpecialFilter. A restore is requested only when the previous filter
                        ' differs. Example: entering FAV from 'NEOGEO' with DoBack False sets
                        ' RestoreListPositions; entering FAV again from FAV does not.
                        If gamelist(selectedgame).GameInfo = "-|-MAMEF-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "FAV" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "FAV"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-NeoGeo-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "NEOGEO" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If


                            SpecialFilter = "NEOGEO"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-ORIGINAL-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "ORIGINAL" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If


                            SpecialFilter = "ORIGINAL"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-ADULT-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "ADULT" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If


                            SpecialFilter = "ADULT"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-HORIZONTAL-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20

                            If OldSpecialFilter <> "HORIZONTAL" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "HORIZONTAL"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-VERTICAL-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "VERTICAL" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "VERTICAL"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-ATARI-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "ATARI" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "ATARI"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-GUN-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "GUN" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If


                            SpecialFilter = "GUN"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-GOLDEN-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20

                            If OldSpecialFilter <> "GOLDEN" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "GOLDEN"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If


                        If gamelist(selectedgame).GameInfo = "-|-CPS-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20

                            If OldSpecialFilter <> "CPS" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "CPS"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If


                        ' The last-game tag opens list 60 with no filter and, unlike the other
                        ' tags, leaves oldselectedgame unchanged.
                        If gamelist(selectedgame).GameInfo = "-|-LASTGAME-|-" Then

                            GameListTypedone = False

                            GameListType = 60
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()

                            If OldSpecialFilter <> "" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = ""
                            OldSpecialFilter = SpecialFilter


                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-Vector-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "VECTOR" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "VECTOR"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        ' Daphne has its own list 9 with the DAPHNE filter. Confirming in list 9
                        ' is handled in the final branch below.
                        If gamelist(selectedgame).GameInfo = "-|-Daphne-|-" Then

                            GameListTypedone = False

                            GameListType = 9
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "DAPHNE" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "DAPHNE"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-MAMEMulti-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "MULTI" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "MULTI"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        ' Jukebox opens list 10 with the JUKEBOX filter; Karaoke below opens list
                        ' 110 with KARAOKE.
                        If gamelist(selectedgame).GameInfo = "-|-Jukebox-|-" Then

                            GameListTypedone = False

                            GameListType = 10
                            gamestage = 16
                            If CurrentStation <> "" Then
                                If Bass.BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped Then

                                End If

                            End If


                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "JUKEBOX" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "JUKEBOX"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-Karaoke-|-" Then

                            GameListTypedone = False

                            GameListType = 110
                            gamestage = 16

                            If CurrentStation <> "" Then
                                If Bass.BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped Then

                                End If

                            End If
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "KARAOKE" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "KARAOKE"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        ' This tag opens list 300 with the RANDOM filter and requests no position
                        ' restore.
                        If gamelist(selectedgame).GameInfo = "-|-RandomEXNOTHING-|-" Then

                            GameListTypedone = False

                            GameListType = 300
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            SpecialFilter = "RANDOM"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        ' The emulator entry takes CurEmulator from the row's Zinc field before
                        ' switching to list 20 with the EMU filter.
                        If gamelist(selectedgame).GameInfo = "-|-Emu-|-" Then

                            GameListTypedone = False

                            GameListType = 20
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            CurEmulator = gamelist(selectedgame).Zinc

                            If OldSpecialFilter <> "EMU" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "EMU"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        ' App rows launch directly through LaunchApp, with gameselected left True.
                        If gamelist(selectedgame).GameInfo = "-|-App-|-" Then
                            gameselected = True
                            LaunchApp()
                            Exit Sub
                        End If
                        ' HTML opens list 30 with DoneMenuAniLeft True and CurEmulator taken from
                        ' Zinc; this is the same target as the list 501 confirm.
                        If gamelist(selectedgame).GameInfo = "-|-HTML-|-" Then
                            GameListTypedone = False

                            GameListType = 30
                            gamestage = 16

                            DoneMenuAniLeft = True
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            SpecialFilter = "HTML"
                            OldSpecialFilter = SpecialFilter
                            oldselectedgame = -20
                            Exit Sub
                        End If
                        ' SCREENIE opens list 341 with the SCREENIE filter.
                        If gamelist(selectedgame).GameInfo = "-|-SCREENIE-|-" Then
                            GameListTypedone = False

                            GameListType = 341
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            PlaySelectWAV()
                            SpecialFilter = "SCREENIE"
                            OldSpecialFilter = SpecialFilter
                            oldselectedgame = -20


                            Exit Sub

                        End If
                        ' The video, DVD disc, pictures, DVD and radio tags each set displaybak,
                        ' take CurEmulator from Zinc, and open lists 40, 410, 120, 400 and 130
                        ' with the matching filter. The DVD tag also sets VideoMediaType to 'DVD'.
                        If gamelist(selectedgame).GameInfo = "-|-VIDEO-|-" Then
                            GameListTypedone = False

                            GameListType = 40
                            displaybak = True
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            SpecialFilter = "VIDEO"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub
                        End If
                        If gamelist(selectedgame).GameInfo = "-|-DVDDISK-|-" Then
                            GameListTypedone = False

                            GameListType = 410
                            displaybak = True
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            SpecialFilter = "DVDDISK"
                            OldSpecialFilter = SpecialFilter


                            Exit Sub
                        End If

                        If gamelist(selectedgame).GameInfo = "-|-Pictures-|-" Then
                            GameListTypedone = False

                            GameListType = 120
                            displaybak = True
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            SpecialFilter = "PICTURES"
                            OldSpecialFilter = SpecialFilter


                            Exit Sub
                        End If

                        If gamelist(selectedgame).GameInfo = "-|-DVD-|-" Then

                            displaybak = True
                            gamestage = 16
                            GameListTypedone = False

                            GameListType = 400
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False

                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            VideoMediaType = "DVD"
                            SpecialFilter = "DVD"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub
                        End If
                        If gamelist(selectedgame).GameInfo = "-|-Radio-|-" Then
                            GameListTypedone = False

                            GameListType = 130
                            displaybak = True
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            PlaySelectWAV()
                            SpecialFilter = "RADIO"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub
                        End If


                        ' Update enables the dialog with instruction 4 and the UpdateGameList
                        ' text. The DialogBox.Enabled check at the top then keeps this method
                        ' idle.
                        If gamelist(selectedgame).GameInfo = "-|-Update-|-" Then

                            DialogBox.Enabled = True
                            DialogBox.DialogInstruction = 4
                            DialogBox.text1 = LangText.UpdateGameList

                            gameselected = False
                            Exit Sub

                        End If

                        ' Zinc and MODEL2 are two more filter tags on list 0.
                        If gamelist(selectedgame).GameInfo = "-|-Zinc-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20

                            If OldSpecialFilter <> "ZINC" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "ZINC"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        If gamelist(selectedgame).GameInfo = "-|-MODEL2-|-" Then

                            GameListTypedone = False

                            GameListType = 0
                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False


                            PlaySelectWAV()
                            oldselectedgame = -20
                            If OldSpecialFilter <> "MODEL2" Then
                                If DoBack = False Then
                                    RestoreListPositions = True
                                End If
                            End If

                            SpecialFilter = "MODEL2"
                            OldSpecialFilter = SpecialFilter

                            Exit Sub

                        End If
                        ' Exit only sets DoClose and the left animation flag. SpecialFilter and
                        ' the settings are left as they are.
                        If gamelist(selectedgame).GameInfo = "-|-Exit-|-" Then
                            DoClose = True
                            gameselected = False
                            DoneMenuAniRight = False
                            DoneMenuAniLeft = True
                            PlaySelectWAV()

                            Exit Sub
                        End If
                        ' Shutdown clears the filter before SaveSettings runs, so SaveSettings
                        ' sees an empty filter. It then asks a new WindowsController to shut
                        ' Windows down. Restart and LogOff below follow the same steps with Reboot
                        ' and LogOff.
                        If gamelist(selectedgame).GameInfo = "-|-Shutdown-|-" Then
                            SpecialFilter = ""
                            SaveSettings()
                            DoClose = True
                            DoneMenuAniRight = False
                            DoneMenuAniLeft = True

                            gameselected = False
                            PlaySelectWAV()

                            Dim winControl As New WindowsController
                            winControl.ExitWindows(RestartOptions.ShutDown, False)

                            Exit Sub
                        End If
                        If gamelist(selectedgame).GameInfo = "-|-Restart-|-" Then
                            SpecialFilter = ""
                            SaveSettings()
                            DoClose = True
                            DoneMenuAniRight = False
                            DoneMenuAniLeft = True

                            gameselected = False
                            PlaySelectWAV()

                            Dim winControl As New WindowsController
                            winControl.ExitWindows(RestartOptions.Reboot, False)

                            Exit Sub
                        End If

                        ' Deleting favourites keeps the current list type but sets gamestage 16
                        ' and clears the filter. If gamelistmemory has entries, it deletes
                        ' DATA\gamelist.ini and rewrites DATA\gamelist.txt from memory.
                        If gamelist(selectedgame).GameInfo = "-|-DELETEFAV-|-" Then

                            GameListTypedone = False

                            gamestage = 16

                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            SpecialFilter = ""

                            If gamelistmemory(1).RomName <> "" Then
                                Dim i As Integer = 1


                                Log("Deleting all favorites")
                                If File.Exists(Application.StartupPath & "\DATA\gamelist.ini") Then
                                    File.Delete(Application.StartupPath & "\DATA\gamelist.ini")
                                End If

                                ' Each line holds 18 '|'-separated fields in a fixed order. The
                                ' 16th field is Str(False) for every row, so no row is written
                                ' with a favourite mark. Trim removes the leading space that Str
                                ' puts before non-negative numbers.
                                Dim objReader2 As System.IO.StreamWriter = System.IO.File.CreateText(Application.StartupPath & "\DATA\gamelist.txt")


                                Try
                                ' Up to three rows are written per pass, and the loop stops at the
                                ' first row with an empty RomName or at the end of the array.
                                Do While i <= UBound(gamelistmemory) AndAlso gamelistmemory(i).RomName <> ""
                                    objReader2.WriteLine(gamelistmemory(i).RomName & "|" & gamelistmemory(i).Gamename & "|" _
                                     & gamelistmemory(i).Manufacturer & "|" & gamelistmemory(i).Year & "|" & _
                                     Str(gamelistmemory(i).Working) & "|" & _
                                     gamelistmemory(i).Category & "|" & Str(gamelistmemory(i).FullyWorking) & "|" & gamelistmemory(i).Orientation _
                                     & "|" & Trim(Str(gamelistmemory(i).XRes)) & "|" & Trim(Str(gamelistmemory(i).Yres)) & "|" & Trim(gamelistmemory(i).CloneOf) _
                                     & "|" & Trim(gamelistmemory(i).GameInfo) & "|" & Trim(gamelistmemory(i).Recommended) & "|" & Trim(gamelistmemory(i).NPlayers) _
                                     & "|" & gamelistmemory(i).Zinc.ToString & "|" & Str(False) & "|" & gamelistmemory(i).Cocktail & "|" & gamelistmemory(i).Control)
                                    ' Each extra write in a pass first checks the array bound and
                                    ' an empty RomName, so the file ends after the last filled
                                    ' entry even when the count is not a multiple of three.
                                    ' Example: 5 entries → the first pass writes 1 to 3, the
                                    ' second writes 4 and 5, then stops at entry 6 or the array
                                    ' end.
                                    If i + 1 > UBound(gamelistmemory) OrElse gamelistmemory(i + 1).RomName = "" Then Exit Do
                                    objReader2.WriteLine(gamelistmemory(i + 1).RomName & "|" & gamelistmemory(i + 1).Gamename & "|" _
                                    & gamelistmemory(i + 1).Manufacturer & "|" & gamelistmemory(i + 1).Year & "|" & _
                                    Str(gamelistmemory(i + 1).Working) & "|" & _
                                    gamelistmemory(i + 1).Category & "|" & Str(gamelistmemory(i + 1).FullyWorking) & "|" & gamelistmemory(i + 1).Orientation _
                                    & "|" & Trim(Str(gamelistmemory(i + 1).XRes)) & "|" & Trim(Str(gamelistmemory(i + 1).Yres)) & "|" & Trim(gamelistmemory(i + 1).CloneOf) _
                                    & "|" & Trim(gamelistmemory(i + 1).GameInfo) & "|" & Trim(gamelistmemory(i + 1).Recommended) & "|" & Trim(gamelistmemory(i + 1).NPlayers) _
                                    & "|" & gamelistmemory(i + 1).Zinc.ToString & "|" & Str(False) & "|" & gamelistmemory(i + 1).Cocktail & "|" & gamelistmemory(i + 1).Control)
                                    If i + 2 > UBound(gamelistmemory) OrElse gamelistmemory(i + 2).RomName = "" Then Exit Do

                                    objReader2.WriteLine(gamelistmemory(i + 2).RomName & "|" & gamelistmemory(i + 2).Gamename & "|" _
                                    & gamelistmemory(i + 2).Manufacturer & "|" & gamelistmemory(i + 2).Year & "|" & _
                                    Str(gamelistmemory(i + 2).Working) & "|" & _
                                    gamelistmemory(i + 2).Category & "|" & Str(gamelistmemory(i + 2).FullyWorking) & "|" & gamelistmemory(i + 2).Orientation _
                                    & "|" & Trim(Str(gamelistmemory(i + 2).XRes)) & "|" & Trim(Str(gamelistmemory(i + 2).Yres)) & "|" & Trim(gamelistmemory(i + 2).CloneOf) _
                                    & "|" & Trim(gamelistmemory(i + 2).GameInfo) & "|" & Trim(gamelistmemory(i + 2).Recommended) & "|" & Trim(gamelistmemory(i + 2).NPlayers) _
                                    & "|" & gamelistmemory(i + 2).Zinc.ToString & "|" & Str(False) & "|" & gamelistmemory(i + 2).Cocktail & "|" & gamelistmemory(i + 2).Control)

                                    i += 3

                                Loop
                                Application.DoEvents()
                                ' An 'FFFF' line follows the last row.
                                objReader2.WriteLine("FFFF")
                                objReader2.Flush()
                                Finally
                                    ' Finally closes the writer even if a write throws.
                                    objReader2.Close()
                                End Try
                            End If


                            PlaySelectWAV()

                            Exit Sub

                        End If

                        If gamelist(selectedgame).GameInfo = "-|-LogOff-|-" Then
                            SpecialFilter = ""
                            SaveSettings()
                            DoClose = True
                            DoneMenuAniRight = False
                            DoneMenuAniLeft = True

                            gameselected = False
                            PlaySelectWAV()

                            Dim winControl As New WindowsController

                            winControl.ExitWindows(RestartOptions.LogOff, False)

                            Exit Sub
                        End If

                        ' Suspend clears both key fields, sets dosuspend to 1 and moves the window
                        ' and the highlight back to row 1.
                        If gamelist(selectedgame).GameInfo = "-|-Suspend-|-" Then
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            dosuspend = 1
                            gamelisttop = 1
                            selectedgame = 1

                            gameselected = False
                            PlaySelectWAV()


                            Exit Sub
                        End If
                    Else

                        ' Every list other than 8 that reaches this point launches or shows the
                        ' selected row. List 9 opens detail list 1002 when the info page or
                        ' service mode is on, and otherwise launches the Daphne game.
                        If GameListType = 9 Then
                            If ShowGameInfoPage = True Or ServiceMode = True Then
                                GameListTypedone = False

                                GameListType = 1002
                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False
                                PlaySelectWAV()
                                gameselected = False
                                gamestage = 16

                                Exit Sub
                            Else
                                LaunchSelectedDaphneGame()
                                Exit Sub
                            End If

                        End If

                        ' Row markers take priority over the list type: '[EMU]' rows launch the
                        ' emulator chosen by Zinc, and '[DAPHNE]' rows launch Daphne, in any list.
                        If gamelist(selectedgame).Recommended = "[EMU]" Then
                            CurEmulator = gamelist(selectedgame).Zinc
                            gameselected = True

                            LaunchEmu()
                            Exit Sub
                        End If
                        If gamelist(selectedgame).Recommended = "[DAPHNE]" Then

                            LaunchSelectedDaphneGame()
                            Exit Sub
                        End If

                        ' Rows whose RomName starts with '||' only clear gameselected.
                        If gamelist(selectedgame).RomName Like "||*" Then
                            gameselected = False
                            Exit Sub
                        End If

                        ' List 30 returns without any change, leaving gameselected as it was.
                        If GameListType = 30 Then

                            Exit Sub
                        Else

                            ' Rows tagged cabinet, panel, title, marquee or flyer in GameInfo show
                            ' the picture full screen with True. A 'fav' row only clears
                            ' gameselected.
                            If LCase(gamelist(selectedgame).GameInfo) = "cabinet" Then
                                gameselected = False
                                ShowPictureFullScreen(True)
                                Exit Sub
                            End If
                            If LCase(gamelist(selectedgame).GameInfo) = "panel" Then
                                gameselected = False

                                ShowPictureFullScreen(True)


                                Exit Sub
                            End If
                            If LCase(gamelist(selectedgame).GameInfo) = "title" Then
                                gameselected = False
                                ShowPictureFullScreen(True)

                                Exit Sub
                            End If
                            If LCase(gamelist(selectedgame).GameInfo) = "marquee" Then
                                gameselected = False

                                ShowPictureFullScreen(True)

                                Exit Sub
                            End If
                            If LCase(gamelist(selectedgame).GameInfo) = "flyer" Then
                                gameselected = False

                                ShowPictureFullScreen(True)


                                Exit Sub
                            End If
                            If LCase(gamelist(selectedgame).GameInfo) = "fav" Then
                                gameselected = False
                                Exit Sub
                            End If

                            ' Any remaining row is started through LaunchSelectedMAMEGame.
                            LaunchSelectedMAMEGame()
                            Exit Sub

                        End If

                    End If

                End If

            End If
        End If


    End Sub


End Class
