' Draws and drives the main form's left menu. DrawMenuText picks up to five localized labels for
' the current list type and stacks them downward from desrect4. processleftmenubuttons turns the
' cursor position and key status into a highlighted item, and on a click or Enter it switches to
' another list type. AniMenuRight and AniMenuLeft shrink and grow LeftMenuScale by one step per
' call. All four share form state, chiefly GameListType, currentmenuitem, HideUpdateList,
' HideCreateSnaps and Karaoke1click, so the rows drawn, the items that can be hovered and the
' items arrow keys visit follow the same per-list-type rules and must be changed together. A menu
' choice sets gamestage to 16 and clears DoneMenuAniLeft, DoneMenuAniRight and GameListTypedone,
' and the two animation methods set the first two flags back to True once LeftMenuScale reaches
' its limit.
Imports RalveRix.IniFile
Imports RalveRix.DXCompare
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Gif.Components
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.PrivateImplementationDetails

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws the left menu rows from top to bottom, one DrawMenuText(x, y, text) call per visible
    ''' row, starting from desrect4 and moving desrect4.Y down by one row step after each row. At
    ''' most five rows are drawn, and the nested list-type checks below cut that down for many list
    ''' types. desrect4 is changed in place, so its final position stays for whatever reads it next.
    ''' </summary>
    Public Sub DrawMenuText()
        ' While Dontredraw is set, or while the current list type's GameListTypes entry has
        ' NoMenus set, nothing is drawn and desrect4 is left untouched.
        If Dontredraw = True Then
            Exit Sub
        End If
        If GameListTypes(GameListType).NoMenus = True Then
            Exit Sub
        End If
        Dim MenuText As String
        ' Row 1 label: the by-name text when the list type's GameListTypes entry leaves
        ' NotByNameMenu False. Otherwise it is the slideshow text for list types 120 and 125 and
        ' the by-title text for every other type.
        If GameListTypes(GameListType).NotByNameMenu = False Then
            MenuText = LangText.byname
        Else
            If GameListType <> 120 Then
                If GameListType <> 125 Then
                    MenuText = LangText.bytitle
                Else
                    MenuText = LangText.ViewSlideShow
                End If
            Else
                MenuText = LangText.ViewSlideShow
            End If
        End If
        ' These overrides for row 1 apply after the choice above. List types 20 and 40 show the
        ' video-queue text when HideCreateSnaps is set and the create-snaps text when it is not.
        ' List type 410 always shows the video-queue text.
        If GameListType = 20 Or GameListType = 40 Then
            If HideCreateSnaps = True Then
                MenuText = LangText.VideoQueue
            Else
                MenuText = LangText.createsnaps
            End If
        Else
            If GameListType = 410 Then
                MenuText = LangText.VideoQueue
            End If
        End If
        ' For list types 110 to 117, row 1 is replaced by the karaoke all-songs text, whatever was
        ' chosen above.
        Select Case GameListType
            Case 110 To 117
                MenuText = LangText.KaraokAllSongs
        End Select
        ' Shifts the origin up one pixel and left two, then up by FontSizeExtra / 1.2, truncated
        ' by Int. For example, Y = 100 with FontSizeExtra = 6 gives 100 - 1 = 99, then Int(99 - 5)
        ' = 94.
        desrect4.Y = desrect4.Y - 1
        desrect4.X = desrect4.X - 2
        desrect4.Y = Int(desrect4.Y - (FontSizeExtra / 1.2))
        ' If the shift leaves X below 1 (desrect4.X was 2 or less on entry), no row is drawn at
        ' all, and desrect4 keeps its shifted values.
        If desrect4.X < 1 Then
            Exit Sub
        End If
        ' Row 1 is skipped for list types 8, 9, 70, 25 and 45. For list type 20 with
        ' HideCreateSnaps set, it is drawn only in ServiceMode, and the GoTo jumps past the normal
        ' draw so it is not drawn twice. Every other list type draws row 1 at X + 8, 4 pixels
        ' below the bottom edge of desrect4.
        If GameListType <> 8 Then
            If GameListType <> 9 Then
                If GameListType <> 70 Then
                    If GameListType <> 25 Then
                        If GameListType <> 45 Then
                            If GameListType = 20 Then
                                If HideCreateSnaps = True Then
                                    If ServiceMode = True Then
                                        DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
                                    End If
                                    GoTo thatsit
                                End If
                            End If
                            DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
thatsit:
                        End If
                    End If
                End If
            End If
        End If
        ' Moves down one row. The step is CInt(((selected surface height / 2) + 6 -
        ' minusmenuarcademode) * FontMultiply) + FontSizeExtra. With a surface height of 40,
        ' minusmenuarcademode 0, FontMultiply 1 and FontSizeExtra 0, the step is CInt(26) + 0 = 26
        ' pixels. The same formula is repeated before each later row, and the rows stay evenly
        ' spaced only while all copies match.
        desrect4.Y = desrect4.Y + CInt(((surfaceselected2.SurfaceDescription.Height / 2) + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
        ' Row 2 label: the by-artist text for list types 10 to 17, 110 to 117 and 70, and the
        ' by-category text for all other types.
        If GameListType <> 10 And _
        GameListType <> 110 And _
        GameListType <> 111 And _
        GameListType <> 112 And _
        GameListType <> 113 And _
        GameListType <> 114 And _
        GameListType <> 115 And _
        GameListType <> 116 And _
        GameListType <> 117 And _
        GameListType <> 70 And _
        GameListType <> 11 And _
        GameListType <> 12 And _
        GameListType <> 13 And _
        GameListType <> 14 And _
        GameListType <> 15 And _
        GameListType <> 17 And _
        GameListType <> 16 Then
            MenuText = LangText.bycat
        Else
            MenuText = LangText.byartist
        End If
        ' List type 40 uses the video-queue text for row 2 when create-snaps is shown, and the
        ' queue-all-random text when it is hidden; in the hidden case row 1 has already become the
        ' video-queue entry. List type 410 always uses queue-all-random here.
        If GameListType = 40 Then
            If HideCreateSnaps = False Then
                MenuText = LangText.VideoQueue
            Else
                MenuText = LangText.QueueAllRandom
            End If
        Else
            If GameListType = 410 Then
                MenuText = LangText.QueueAllRandom
            End If
        End If
        ' In the 110 to 117 range, row 2 shows the queue-mode text while Karaoke1click is set and
        ' the one-click text otherwise. Choosing item 2 in processleftmenubuttons flips
        ' Karaoke1click and reloads list type 110, so this label alternates with each choice.
        Select Case GameListType
            Case 110 To 117
                If Karaoke1click = True Then
                    MenuText = LangText.KaraokaModeQueue
                Else
                    MenuText = LangText.KaraokaMode1Click
                End If
        End Select
        ' Rows 2 to 5 are drawn only when the list type is none of 8, 120, 125, 70, 9, 25, 45 and
        ' 20. processleftmenubuttons likewise limits list types 20, 70 and 120 to item 1.
        If GameListType <> 8 Then
            If GameListType <> 120 Then
                If GameListType <> 125 Then
                    If GameListType <> 70 Then
                        If GameListType <> 9 Then
                            If GameListType <> 25 Then
                                If GameListType <> 45 Then
                                    If GameListType <> 20 Then
                                        DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
                                        ' Drawing stops after row 2 for list type 410, and for
                                        ' list type 40 with HideCreateSnaps set. This agrees with
                                        ' processleftmenubuttons, where 410 caps ReusedInt at 2
                                        ' and list type 40 skips items above 2 when
                                        ' HideCreateSnaps is set.
                                        If GameListType <> 40 Or (GameListType = 40 And HideCreateSnaps = False) Then
                                            If GameListType = 410 Then
                                                Exit Sub
                                            End If
                                            desrect4.Y = desrect4.Y + CInt(((surfaceselected2.SurfaceDescription.Height / 2) + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
                                            ' Row 3 label: the by-manufacturer text when
                                            ' NotByNameMenu is False, and the by-album text
                                            ' otherwise.
                                            If GameListTypes(GameListType).NotByNameMenu = False Then
                                                MenuText = LangText.bymanu
                                            Else
                                                MenuText = LangText.byalbum
                                            End If
                                            ' In the 110 to 117 range, row 3 is the playlist
                                            ' entry. Drawing ends after row 2 when Karaoke1click
                                            ' is set or the last element of CurrentTracks has an
                                            ' empty Title. processleftmenubuttons uses the same
                                            ' test to choose a ReusedInt of 2 instead of 4.
                                            Select Case GameListType
                                                Case 110 To 117
                                                    If Karaoke1click = True Or CurrentTracks(UBound(CurrentTracks)).Title = "" Then
                                                        Exit Sub
                                                    Else
                                                        MenuText = LangText.KaraokePlaylist
                                                    End If
                                            End Select
                                            ' List type 40 with create-snaps shown uses
                                            ' queue-all-random for row 3 and ends after it. That
                                            ' gives three rows, the same limit the hover loop and
                                            ' arrow navigation apply to list type 40.
                                            If GameListType = 40 Then
                                                MenuText = LangText.QueueAllRandom
                                            End If
                                            DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
                                            If GameListType = 40 Then
                                                Exit Sub
                                            End If
                                            desrect4.Y = desrect4.Y + CInt(((surfaceselected2.SurfaceDescription.Height / 2) + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
                                            ' Row 4 label: with NotByNameMenu False, it is the
                                            ' by-system text when SpecialFilter is "FAV" and the
                                            ' list type is 0 to 7, and the by-year text otherwise.
                                            ' Lists with NotByNameMenu set show the by-genre text.
                                            If GameListTypes(GameListType).NotByNameMenu = False Then
                                                If SpecialFilter = "FAV" And GameListType >= 0 And GameListType <= 7 Then
                                                    MenuText = LangText.bysys
                                                Else
                                                    MenuText = LangText.byyear
                                                End If
                                            Else
                                                MenuText = LangText.bygenre
                                            End If
                                            ' The 110 to 117 range repeats the end test from row
                                            ' 3, so rows 3 and 4 appear together or not at all.
                                            ' When shown, row 4 is the karaoke start-menu entry.
                                            Select Case GameListType
                                                Case 110 To 117
                                                    If Karaoke1click = True Or CurrentTracks(UBound(CurrentTracks)).Title = "" Then
                                                        Exit Sub
                                                    Else
                                                        MenuText = LangText.KaraokeStartMenu
                                                    End If
                                            End Select
                                            DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
                                            desrect4.Y = desrect4.Y + CInt(((surfaceselected2.SurfaceDescription.Height / 2) + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
                                            ' Row 5 label: the update-list text when NotByNameMenu
                                            ' is False, and the select-playlist text otherwise.
                                            ' The 110 to 117 range returns here without a fifth
                                            ' row, which is why ReusedInt is at most 4 there.
                                            If GameListTypes(GameListType).NotByNameMenu = False Then
                                                MenuText = LangText.updatelist
                                            Else
                                                MenuText = LangText.selectplaylist
                                            End If
                                            Select Case GameListType
                                                Case 110 To 117
                                                    Exit Sub
                                            End Select
                                            ' Row 5 is drawn only when HideUpdateList is False or
                                            ' the list type is one of 10 to 17.
                                            ' processleftmenubuttons uses the same condition to
                                            ' decide whether item 5 can be hovered.
                                            If HideUpdateList = False Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 13 Or GameListType = 14 Or GameListType = 15 Or GameListType = 17 Or GameListType = 16 Or GameListType = 110 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 117 Or GameListType = 116 Then
                                                If GameListType <> 8 Then
                                                    If GameListType <> 120 Then
                                                        If GameListType <> 125 Then
                                                            If GameListType <> 70 Then
                                                                If GameListType <> 9 Then
                                                                    If GameListType <> 20 Then
                                                                        If GameListType <> 25 Then
                                                                            If GameListType <> 40 Then
                                                                                If GameListType <> 45 Then
                                                                                    DrawMenuText(desrect4.X + 8, desrect4.Y + 4 + desrect4.Height, MenuText)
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
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles input on the left menu. It works out which item the mouse is over or which item an
    ''' arrow key moves to, and keeps currentmenuitem, isoverleftbut and currentmenuitemrect in step
    ''' with that choice. It plays the focus and select sounds, and on a click or Enter it switches
    ''' GameListType. The main work runs only when gamestage is 5, although the cursor mapping and a
    ''' few resets happen before that check.
    ''' </summary>
    Public Sub processleftmenubuttons()
        ' clicked becomes True from a hit while the mouse button is down, or from ENTER. It drives
        ' the select sound and the list switch at the end.
        Dim clicked As Boolean
        Dim reusecounter As Integer
        ' List types 50, 1002, 30, 8, 9, 399, 401, 500 and 501 take no left-menu input, and an
        ' enabled DialogBox blocks input as well. These returns happen before any state is
        ' touched.
        If GameListType = 50 Then
            Exit Sub
        End If
        If GameListType = 1002 Then
            Exit Sub
        End If
        If GameListType = 30 Then
            Exit Sub
        End If
        If GameListType = 8 Then
            Exit Sub
        End If
        If GameListType = 9 Then
            Exit Sub
        End If
        If GameListType = 399 Then
            Exit Sub
        End If
        If GameListType = 401 Then
            Exit Sub
        End If
        If GameListType = 500 Then
            Exit Sub
        End If
        If GameListType = 501 Then
            Exit Sub
        End If
        If DialogBox.Enabled = True Then
            Exit Sub
        End If
        ' Keeps the item that was current on entry, before the hover and key handling below may
        ' change currentmenuitem.
        OldCurrentMenuItem = currentmenuitem
        ' Converts the screen cursor into menu coordinates. With a 90-degree rotation and no flip,
        ' the axes swap and y counts back from heightScreen: with heightScreen 768 and the cursor
        ' at (100, 200), x = 200 and y = 668. With the flip, y is the cursor X and x counts back
        ' from widthScreen.
        If RotatedPlus90 = True Then
            If RotatedFlip = False Then
                mouseposy3 = heightScreen - System.Windows.Forms.Cursor.Position.X
                mouseposx3 = System.Windows.Forms.Cursor.Position.Y
            Else
                mouseposy3 = System.Windows.Forms.Cursor.Position.X
                mouseposx3 = widthScreen - System.Windows.Forms.Cursor.Position.Y
            End If
        Else
            mouseposx3 = System.Windows.Forms.Cursor.Position.X
            mouseposy3 = System.Windows.Forms.Cursor.Position.Y
        End If
        ' Removes half of DeadZoneX and DeadZoneY when a dead zone is applied. In windowed mode it
        ' also removes the form's Left plus half of picdiffx, and the form's Top plus all of
        ' picdiffy, so the point can be compared with the rectmenuitem rectangles.
        If DeadZoneApplied = True Then
            mouseposx3 = mouseposx3 - CInt(DeadZoneX / 2)
            mouseposy3 = mouseposy3 - CInt(DeadZoneY / 2)
        End If
        If Windowed = True Then
            mouseposx3 = mouseposx3 - Me.Left - CInt(picdiffx / 2)
        End If
        If Windowed = True Then
            mouseposy3 = mouseposy3 - Me.Top - picdiffy
        End If
        ' isoverleftbut is cleared on every call that reaches this line. It ends non-zero only
        ' when an item is hovered, stepped to or confirmed during this call.
        isoverleftbut = 0
        ' List type 120 has only item 1. When HideUpdateList is set, item 5 is pulled back to 1
        ' unless the list type is one of 10 to 17 or 110 to 117, which are exempt from
        ' HideUpdateList. These resets run even when gamestage is not 5.
        If GameListType = 120 Then
            currentmenuitem = 1
        End If
        If currentmenuitem = 5 And HideUpdateList = True Then
            If GameListType <> 10 And GameListType <> 11 And GameListType <> 12 And GameListType <> 13 And GameListType <> 14 And GameListType <> 15 And GameListType <> 17 And GameListType <> 16 And GameListType <> 110 And GameListType <> 111 And GameListType <> 112 And GameListType <> 113 And GameListType <> 114 And GameListType <> 115 And GameListType <> 117 And GameListType <> 116 Then
                currentmenuitem = 1
            End If
        End If
        If gamestage <> 5 Then
            Exit Sub
        End If
        ' ReusedInt is the highest item number that may be hovered or reached by arrow keys. A
        ' value of 20 sets no real limit, since items only run from 1 to 5. The 110 to 117 range
        ' gets 2 when only two rows are drawn (Karaoke1click set, or the last CurrentTracks title
        ' empty) and 4 otherwise, and list type 410 gets 2.
        ReusedInt = 20
        Select Case GameListType
            Case 110 To 117
                If Karaoke1click = True Or CurrentTracks(UBound(CurrentTracks)).Title = "" Then
                    ReusedInt = 2
                Else
                    ReusedInt = 4
                End If
            Case 410
                ReusedInt = 2
        End Select
        ' Handling starts in two cases, and hsc must be 0 in both. The first is when the mouse is
        ' showing (LastMouseShow = 1). The second is when the key status is UP, DOWN or ENTER
        ' while the menu is focused (HorizMenuSelected = 1) and item 1 to 5 is current.
        If (LastMouseShow = 1 And hsc = 0) Or (KeyPressStatus = "UP" And hsc = 0 And currentmenuitem >= 1 And currentmenuitem <= 5 And HorizMenuSelected = 1) Or (KeyPressStatus = "DOWN" And hsc = 0 And currentmenuitem >= 1 And currentmenuitem <= 5 And HorizMenuSelected = 1) Or (KeyPressStatus = "ENTER" And hsc = 0 And currentmenuitem >= 1 And currentmenuitem <= 5 And HorizMenuSelected = 1) Then
            If LastMouseShow = 1 Then
                If GameListTypes(GameListType).NoMenus = False Then
                    ' List type 20 with HideCreateSnaps set and ServiceMode off draws no rows, so
                    ' the hover test is skipped for it.
                    If GameListType = 20 Then
                        If HideCreateSnaps = True Then
                            If ServiceMode = False Then
                                GoTo skipme
                            End If
                        End If
                    End If
                    ' Hit-tests items 1 to 5 against rectmenuitem with strict comparisons, so a
                    ' cursor exactly on an edge does not count. The list-type checks mirror the
                    ' rows DrawMenuText shows. Item 5 counts only when the update list is shown or
                    ' the type is exempt. List types 20, 120 and 70 allow only item 1, and list
                    ' type 40 allows items 1 to 3, or 1 to 2 with HideCreateSnaps. The loop keeps
                    ' going after a hit, so where rectangles overlap, the highest matching item
                    ' wins.
                    For reusecounter = 1 To 5
                        If reusecounter <> 5 Or HideUpdateList = False Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 13 Or GameListType = 14 Or GameListType = 15 Or GameListType = 17 Or GameListType = 16 Or GameListType = 110 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 117 Or GameListType = 116 Then
                            If reusecounter > 1 Then
                                If GameListType = 20 Then
                                    GoTo nextcounter
                                End If
                            End If
                            If reusecounter > 3 Then
                                If GameListType = 40 Then
                                    GoTo nextcounter
                                End If
                            End If
                            If reusecounter > 2 Then
                                If GameListType = 40 Then
                                    If HideCreateSnaps = True Then
                                        GoTo nextcounter
                                    End If
                                End If
                            End If
                            If reusecounter > 1 Then
                                If GameListType = 120 Then
                                    GoTo nextcounter
                                End If
                            End If
                            If reusecounter > 1 Then
                                If GameListType = 70 Then
                                    GoTo nextcounter
                                End If
                            End If
                            If reusecounter <= ReusedInt And mouseposx3 > rectmenuitem(reusecounter).X And mouseposx3 < rectmenuitem(reusecounter).X + Int(rectmenuitem(reusecounter).Width) And mouseposy3 > rectmenuitem(reusecounter).Y And mouseposy3 < rectmenuitem(reusecounter).Y + rectmenuitem(reusecounter).Height Then
                                ' A hit while the mouse button is down counts as a click. Any hit
                                ' makes the item current, copies its rectangle for the highlight
                                ' and marks the menu focused through HorizMenuSelected.
                                If MouseIsDown = True Then
                                    clicked = True
                                    isoverleftbut = reusecounter
                                Else
                                    clicked = False
                                End If
                                isoverleftbut = reusecounter
                                currentmenuitem = reusecounter
                                currentmenuitemrect.X = rectmenuitem(reusecounter).X
                                currentmenuitemrect.Y = rectmenuitem(reusecounter).Y
                                currentmenuitemrect.Width = rectmenuitem(reusecounter).Width
                                currentmenuitemrect.Height = rectmenuitem(reusecounter).Height
                                HorizMenuSelected = 1
                            End If
                        End If
nextcounter:
                    Next
skipme:
                End If
            End If
            ' Arrow steps act only once the menu is focused, and never for list types 20, 120 and
            ' 70. UP or MOUSEUP moves to the previous item and wraps from item 1 to the last
            ' visible item. That is item 5 when the update list is shown or the type is exempt
            ' (410 counts as exempt here), otherwise item 4; for list type 40 it is item 3, or
            ' item 2 with HideCreateSnaps. The result is then capped at ReusedInt, so for list
            ' type 410, item 1 wraps to 5 and the cap brings it to 2.
            If HorizMenuSelected = 1 Then
                If KeyPressStatus = "UP" Or KeyPressStatus = "MOUSEUP" Then
                    If GameListType <> 20 Then
                        If GameListType <> 120 Then
                            If GameListType <> 70 Then
                                If currentmenuitem >= 1 Then
                                    If currentmenuitem <= 5 Then
                                        If currentmenuitem = 1 Then
                                            If (HideUpdateList = False And GameListType <> 40) Or GameListType = 10 Or GameListType = 11 Or GameListType = 410 Or GameListType = 12 Or GameListType = 13 Or GameListType = 14 Or GameListType = 15 Or GameListType = 17 Or GameListType = 16 Or GameListType = 110 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 117 Or GameListType = 116 Then
                                                currentmenuitem = 5
                                            Else
                                                currentmenuitem = 4
                                                If GameListType = 40 Then
                                                    If HideCreateSnaps = True Then
                                                        currentmenuitem = 2
                                                    Else
                                                        currentmenuitem = 3
                                                    End If
                                                End If
                                            End If
                                        Else
                                            currentmenuitem = currentmenuitem - 1
                                        End If
                                        If currentmenuitem > ReusedInt Then
                                            currentmenuitem = ReusedInt
                                        End If
                                        isoverleftbut = currentmenuitem
                                        currentmenuitemrect.X = rectmenuitem(currentmenuitem).X
                                        currentmenuitemrect.Y = rectmenuitem(currentmenuitem).Y
                                        ' After an UP step, the highlight is sized from the
                                        ' selected surface scaled by LeftMenuScale rather than
                                        ' copied from rectmenuitem. A surface of 300 by 40 with a
                                        ' scale of 1 and minusmenuarcademode 0 gives Int(200) by
                                        ' Int(20).
                                        currentmenuitemrect.Width = Int(surfaceselected2.SurfaceDescription.Width / 1.5 * LeftMenuScale)
                                        currentmenuitemrect.Height = Int(surfaceselected2.SurfaceDescription.Height / 2 * LeftMenuScale - minusmenuarcademode)
                                        ' Arrow steps hide the cursor and clear LastMouseShow.
                                        ' That stops the hover test above from overriding the
                                        ' keyed choice on later calls until the mouse shows again.
                                        If LastMouseShow = 1 Then
                                            Cursor.Hide()
                                            LastMouseShow = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' ENTER confirms the current item as if it were clicked. It does not check the
                ' list type, so the dispatch below decides what the item does.
                If KeyPressStatus = "ENTER" Then
                    If currentmenuitem >= 1 Then
                        If currentmenuitem <= 5 Then
                            isoverleftbut = currentmenuitem
                            clicked = True
                            If LastMouseShow = 1 Then
                                Cursor.Hide()
                                LastMouseShow = 0
                            End If
                        End If
                    End If
                End If
                ' DOWN or MOUSEDOWN moves to the next item and wraps back to 1 after the last
                ' visible item. That means after item 5, after item 4 when item 5 is hidden, and
                ' for list type 40 after item 3, or after item 2 with HideCreateSnaps. Any result
                ' above ReusedInt also wraps to 1, so for list type 410 item 2 becomes 3 and then
                ' 1.
                If KeyPressStatus = "DOWN" Or KeyPressStatus = "MOUSEDOWN" Then
                    If GameListType <> 20 Then
                        If GameListType <> 120 Then
                            If GameListType <> 70 Then
                                If currentmenuitem >= 1 Then
                                    If currentmenuitem <= 5 Then
                                        If currentmenuitem = 5 Then
                                            currentmenuitem = 1
                                        Else
                                            If currentmenuitem = 4 And HideUpdateList = True And GameListType <> 10 And GameListType <> 11 And GameListType <> 12 And GameListType <> 13 And GameListType <> 14 And GameListType <> 15 And GameListType <> 17 And GameListType <> 17 And GameListType <> 16 And GameListType <> 110 And GameListType <> 111 And GameListType <> 112 And GameListType <> 113 And GameListType <> 114 And GameListType <> 115 And GameListType <> 117 And GameListType <> 116 Then
                                                currentmenuitem = 1
                                            Else
                                                If currentmenuitem = 2 And GameListType = 40 And HideCreateSnaps = True Then
                                                    currentmenuitem = 1
                                                Else
                                                    If currentmenuitem = 3 And GameListType = 40 Then
                                                        currentmenuitem = 1
                                                    Else
                                                        currentmenuitem = currentmenuitem + 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If currentmenuitem > ReusedInt Then
                                            currentmenuitem = 1
                                        End If
                                        isoverleftbut = currentmenuitem
                                        currentmenuitemrect.X = rectmenuitem(currentmenuitem).X
                                        currentmenuitemrect.Y = rectmenuitem(currentmenuitem).Y
                                        currentmenuitemrect.Width = rectmenuitem(currentmenuitem).Width
                                        currentmenuitemrect.Height = rectmenuitem(currentmenuitem).Height
                                        If LastMouseShow = 1 Then
                                            Cursor.Hide()
                                            LastMouseShow = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' The focus sound plays when the hovered item changes to a non-zero one without a click.
        ' oldisoverleftbut is then updated on every call that gets here, so moving off the menu
        ' and back onto the same item plays the sound again.
        If gamestage <> 15 Then
            If isoverleftbut <> oldisoverleftbut Then
                If isoverleftbut > 0 Then
                    oldisoverleftbut = isoverleftbut
                    If clicked = False Then
                        PlayFocusWAV()
                    End If
                End If
            End If
        End If
        oldisoverleftbut = isoverleftbut
        ' playedselect2 latches a click, so the select sound and the list switch happen once per
        ' press. It clears only on a call where nothing is clicked. The click also sets
        ' leftmenuselected and starts leftmenuselectedscale at 0.001.
        If clicked = True Then
            If playedselect2 = False Then
                playedselect2 = True
                leftmenuselected = True
                leftmenuselectedscale = 0.001
                PlaySelectWAV()
                ' Every choice below follows the same pattern: gamestage is set to 16, both
                ' DoneMenuAni flags and GameListTypedone are cleared, and the new GameListType is
                ' set. For list types 10 to 17, items 1 to 5 lead to list types 10, 11, 12, 13 and
                ' 17.
                If GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 13 Or GameListType = 14 Or GameListType = 15 Or GameListType = 17 Or GameListType = 17 Or GameListType = 16 Then
                    If currentmenuitem = 1 Then
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListType = 10
                        GameListTypedone = False
                    End If
                    If currentmenuitem = 2 Then
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListType = 11
                        GameListTypedone = False
                    End If
                    If currentmenuitem = 3 Then
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListType = 12
                        GameListTypedone = False
                    End If
                    If currentmenuitem = 4 Then
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListType = 13
                        GameListTypedone = False
                    End If
                    If currentmenuitem = 5 Then
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListType = 17
                        GameListTypedone = False
                    End If
                Else
                    ' In the 110 to 117 range, item 1 reloads list type 110, item 3 goes to 117
                    ' and item 4 goes to 403. Item 2 flips Karaoke1click, writes it to the ini
                    ' file under KARAOKE, MODE as True or False via ToString, and reloads 110, so
                    ' the row count and ReusedInt follow the new mode.
                    If GameListType = 110 Or GameListType = 111 Or GameListType = 112 Or GameListType = 113 Or GameListType = 114 Or GameListType = 115 Or GameListType = 117 Or GameListType = 117 Or GameListType = 116 Then
                        If currentmenuitem = 1 Then
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            GameListType = 110
                            GameListTypedone = False
                        End If
                        If currentmenuitem = 2 Then
                            If Karaoke1click = True Then
                                Karaoke1click = False
                            Else
                                Karaoke1click = True
                            End If
                            ini.Write("KARAOKE", "MODE", Karaoke1click.ToString)
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            GameListType = 110
                            GameListTypedone = False
                        End If
                        If currentmenuitem = 4 Then
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            GameListType = 403
                            GameListTypedone = False
                        End If
                        If currentmenuitem = 3 Then
                            gamestage = 16
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            GameListType = 117
                            GameListTypedone = False
                        End If
                    Else
                        ' List type 20 has one action: item 1 leads to list type 25. List type 40
                        ' maps item 1 to 45, or to 401 with HideCreateSnaps, and maps the queue
                        ' items to 401 and 402. With HideCreateSnaps those items move up one, so
                        ' item 2 leads to 402.
                        If GameListType = 20 Then
                            If currentmenuitem = 1 Then
                                gamestage = 16
                                DoneMenuAniLeft = False
                                DoneMenuAniRight = False
                                GameListType = 25
                                GameListTypedone = False
                            End If
                        Else
                            If GameListType = 40 Then
                                If currentmenuitem = 1 Then
                                    If HideCreateSnaps = False Then
                                        gamestage = 16
                                        DoneMenuAniLeft = False
                                        DoneMenuAniRight = False
                                        GameListType = 45
                                        GameListTypedone = False
                                    Else
                                        gamestage = 16
                                        DoneMenuAniLeft = False
                                        DoneMenuAniRight = False
                                        GameListType = 401
                                        GameListTypedone = False
                                    End If
                                End If
                                If currentmenuitem = 2 And HideCreateSnaps = False Then
                                    gamestage = 16
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    GameListType = 401
                                    GameListTypedone = False
                                End If
                                If currentmenuitem = 3 Or (currentmenuitem = 2 And HideCreateSnaps = True) Then
                                    gamestage = 16
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    GameListType = 402
                                    GameListTypedone = False
                                End If
                            Else
                                ' List type 410 maps items 1 and 2 to list types 401 and 402.
                                If GameListType = 410 Then
                                    If currentmenuitem = 1 Then
                                        gamestage = 16
                                        DoneMenuAniLeft = False
                                        DoneMenuAniRight = False
                                        GameListType = 401
                                        GameListTypedone = False
                                    End If
                                    If currentmenuitem = 2 Then
                                        gamestage = 16
                                        DoneMenuAniLeft = False
                                        DoneMenuAniRight = False
                                        GameListType = 402
                                        GameListTypedone = False
                                    End If
                                Else
                                    ' List type 120 maps item 1, its only item, to list type 125.
                                    If GameListType = 120 Then
                                        If currentmenuitem = 1 Then
                                            gamestage = 16
                                            DoneMenuAniLeft = False
                                            DoneMenuAniRight = False
                                            GameListType = 125
                                            GameListTypedone = False
                                        End If
                                    Else
                                        ' List types 220 to 229 and 1003 map items 1 to 4 to list
                                        ' types 220, 221, 223 and 225. Item 5 does nothing for
                                        ' them.
                                        If (GameListType >= 220 And GameListType <= 229) Or GameListType = 1003 Then
                                            If currentmenuitem = 1 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 220
                                                GameListTypedone = False
                                            End If
                                            If currentmenuitem = 2 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 221
                                                GameListTypedone = False
                                            End If
                                            If currentmenuitem = 3 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 223
                                                GameListTypedone = False
                                            End If
                                            If currentmenuitem = 4 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 225
                                                GameListTypedone = False
                                            End If
                                        Else
                                            ' Every other list type, 0 to 7 among them, maps items
                                            ' 1 to 4 to list types 0, 1, 3 and 5. Item 5 changes
                                            ' no list type; it sets gamestage 15 and clears
                                            ' currentmenuitem. displaybak is set for items 2 to 5
                                            ' but not for item 1.
                                            If currentmenuitem = 5 Then
                                                gamestage = 15
                                                currentmenuitem = 0
                                                displaybak = True
                                            End If
                                            If currentmenuitem = 2 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 1
                                                GameListTypedone = False
                                                displaybak = True
                                            End If
                                            If currentmenuitem = 1 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 0
                                                GameListTypedone = False
                                            End If
                                            If currentmenuitem = 3 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 3
                                                GameListTypedone = False
                                                displaybak = True
                                            End If
                                            If currentmenuitem = 4 Then
                                                gamestage = 16
                                                DoneMenuAniLeft = False
                                                DoneMenuAniRight = False
                                                GameListType = 5
                                                GameListTypedone = False
                                                displaybak = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Nothing was clicked on this call, so the next press can select again.
            playedselect2 = False
        End If
        ' List types 20 and 70 end every call with item 1 current, since it is their only menu
        ' item.
        If GameListType = 20 Then
            currentmenuitem = 1
        End If
        If GameListType = 70 Then
            currentmenuitem = 1
        End If

    End Sub

    ''' <summary>
    ''' Shrinks LeftMenuScale by one step per call and sets DoneMenuAniRight once it has passed the
    ''' lower limit. The limit is 0.0001 when DoAlphaAni is off or the list type is 400, 404 or 405,
    ''' and 0.3 otherwise. The test comes before the step, so the flag is set one call after the
    ''' limit is crossed.
    ''' </summary>
    Public Sub AniMenuRight()
        If DoAlphaAni = False Or GameListType = 400 Or GameListType = 404 Or GameListType = 405 Then
            If LeftMenuScale < 0.0001 Then
                DoneMenuAniRight = True
                Exit Sub
            End If
        Else
            If LeftMenuScale < 0.3 Then
                DoneMenuAniRight = True
                Exit Sub
            End If
        End If
        ' The step is 0.07, or 0.053 while alpha animation runs and DoClose is False. Starting
        ' from 1 with 0.053 steps, the scale is 1 - 14 * 0.053 = 0.258 after 14 calls, and the
        ' 15th call reports done. Starting from 1 with 0.07 steps and the 0.0001 limit, 15 steps
        ' leave about -0.05, and the 16th call reports done.
        If DoAlphaAni = False Or GameListType = 400 Or GameListType = 404 Or GameListType = 405 Then
            LeftMenuScale = LeftMenuScale - 0.07
        Else
            If DoClose = False Then
                LeftMenuScale = LeftMenuScale - 0.053
            Else
                LeftMenuScale = LeftMenuScale - 0.07
            End If
        End If
    End Sub

    ''' <summary>
    ''' Grows LeftMenuScale by one step per call until a call finds it above 0.99. That call clamps
    ''' it to exactly 1 and sets DoneMenuAniLeft, so the scale can briefly exceed 1 before it is
    ''' clamped.
    ''' </summary>
    Public Sub AniMenuLeft()
        If LeftMenuScale > 0.99 Or LeftMenuScale = 1 Then
            DoneMenuAniLeft = True
            LeftMenuScale = 1
            Exit Sub
        End If
        ' The step is 0.07, or 0.053 while DoAlphaAni is on. Starting at 0 with 0.07 steps, the
        ' scale is 0.98 after 14 calls and 1.05 after the 15th, and the 16th call clamps it to 1
        ' and reports done.
        If DoAlphaAni = False Then
            LeftMenuScale = LeftMenuScale + 0.07
        Else
            LeftMenuScale = LeftMenuScale + 0.053
        End If
    End Sub

End Class
