' Draws the title string glyph by glyph, shows or hides the mouse cursor from a polling timer, and
' lays out and draws the left menu's five stacked slots with their animated highlight. Both
' drawing methods blit onto the shared back surface and return without drawing while Dontredraw is
' set. DrawMenuImages writes the layout into shared fields (rectmenuitem,
' MenuRectX/Y/Width/Height, MenuCenter, startsnapy) and then calls DrawMenuText. It also advances
' per-call animation state (SelectedFrame, leftmenuselectedscale), so each call is one frame of
' the animation.
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each character's code is an index into menutextframe2, which gives that glyph's source
    ''' rectangle. The code range picks one of four font surfaces, and xoff moves right by the
    ''' glyph's width after each character.
    ''' </summary>
    Sub DrawtitleText(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)
        '##Desc       Handles writing the game text to screen
        Dim Rect, sourcerect As Rectangle
        Dim xoff, i As Integer
        Dim Center As Single

        ' When DisplayTitleText is off, nothing is drawn whatever the other flags are.
        If DisplayTitleText = False Then
            Exit Sub
        End If

        If Dontredraw = False Then
            ' A negative coordinate draws nothing; with a V2 theme the check still applies even
            ' though the theme position replaces the coordinates below.
            If x < 0 Then Exit Sub
            If y < 0 Then Exit Sub

            If DoAlphaAni = True And gamestage = 16 And GameListTypedone = False Then Exit Sub

            ' A V2 theme ignores the caller's position and uses the theme's Title position
            ' instead.
            If IsV2Theme = True Then
                x = ThemePositions.Title.X
                y = ThemePositions.Title.Y
            End If

            xoff = 0
            For i = 1 To Len(textstring)
                sourcerect = menutextframe2(Asc(Mid$(textstring, i, 1)))
                Rect.X = x + xoff
                Rect.Y = y
                Rect.Width = menutextframe2(Asc(Mid$(textstring, i, 1))).Width
                ' Every glyph uses the height of entry 1, so all glyphs in the string share one
                ' row height.
                Rect.Height = menutextframe2(1).Height

                ' While the left menu is shrunk below 0.97 in stage 16, each glyph's destination
                ' is scaled. For example, LeftMenuScale 0.5 turns X 200 and width 20 into X 100
                ' and width 10. xoff still advances by the unscaled width.
                If LeftMenuScale < 0.97 And gamestage = 16 And oldoldgamelist = 8 Then
                    If DoneMenuAniRight = True Then
                        Rect.X = Int(Rect.X * LeftMenuScale)
                        Rect.Width = Rect.Width * LeftMenuScale
                        Rect.Height = Rect.Height * LeftMenuScale
                    End If
                End If

                ' The right edge of the glyph plus a 25 pixel margin must stay left of
                ' widthScreen. For example, x 100, xoff 300 and width 20 give 445, which is drawn
                ' on a 640 wide screen. The first glyph that fails ends the loop, so the rest of
                ' the string is dropped.
                Center = x + xoff + sourcerect.Width + 25
                If Center < widthScreen Then

                    If DoneMenuAniRight = False Then
                        ' Returning here leaves any glyphs already drawn for this string on the
                        ' surface.
                        If oldoldgamelist = 8 Then Exit Sub
                    End If

                    ' A failed blit is swallowed, so xoff still advances and the following glyphs
                    ' stay in their places.
                    Try
                        If Mid$(textstring, i, 1) = " " Then
                            ' A space gets extra advance of entry 45's width minus 2, on top of
                            ' its own width added after the Try.
                            xoff = xoff + menutextframe2(45).Width - 2
                        End If
                        ' Codes 1 to 64 come from font surface 1, 65 to 128 from surface 2, 129 to
                        ' 192 from surface 3 and 193 and up from surface 4. Code 0 matches no
                        ' range and is not drawn. KeySource makes the source colour key
                        ' transparent.
                        If Asc(Mid$(textstring, i, 1)) > 0 And Asc(Mid$(textstring, i, 1)) < 65 Then
                            back.Draw(Rect, surfacetitlefont1, sourcerect, DrawWait Or DrawFlags.KeySource)
                        End If
                        If Asc(Mid$(textstring, i, 1)) > 64 And Asc(Mid$(textstring, i, 1)) < 129 Then
                            back.Draw(Rect, surfacetitlefont2, sourcerect, DrawWait Or DrawFlags.KeySource)
                        End If
                        If Asc(Mid$(textstring, i, 1)) > 128 And Asc(Mid$(textstring, i, 1)) < 193 Then
                            back.Draw(Rect, surfacetitlefont3, sourcerect, DrawWait Or DrawFlags.KeySource)
                        End If
                        If Asc(Mid$(textstring, i, 1)) > 192 Then
                            back.Draw(Rect, surfacetitlefont4, sourcerect, DrawWait Or DrawFlags.KeySource)
                        End If
                    Catch
                    End Try

                    xoff = xoff + menutextframe2(Asc(Mid$(textstring, i, 1))).Width
                Else
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Polls the cursor position on each tick. The cursor is hidden after 60 ticks in a row without
    ''' movement and shown again as soon as it moves. Arcade mode and DisableMouse skip this
    ''' entirely.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If ArcadeMode = True Then Exit Sub

        If DisableMouse = True Then Exit Sub

        MousePosX = Cursor.Position.X
        MousePosy = Cursor.Position.Y

        If MousePosX <> OldMousePosx Or MousePosy <> OldMousePosY Then
            ' Moving the mouse also resets KeyPressTimerCount, so mouse movement counts as
            ' activity for whatever uses that counter.
            KeyPressTimerCount = 0
            CursorShowTimerCount = 0
            ' LastMouseShow records 1 for shown and 0 for hidden, so Show and Hide are only called
            ' on a change and stay paired.
            If LastMouseShow = 0 Then
                Cursor.Show()
                LastMouseShow = 1
            End If
        Else
            CursorShowTimerCount = CursorShowTimerCount + 1
            If LastMouseShow = 1 Then
                ' Hide fires only on the tick that reaches exactly 60; the clamp below keeps the
                ' counter at 61 afterwards, so it is not called again and the counter cannot
                ' overflow.
                If CursorShowTimerCount = 60 Then
                    Cursor.Hide()
                    LastMouseShow = 0
                End If
            End If
            If CursorShowTimerCount > 60 Then CursorShowTimerCount = 61
        End If

        ' Stores the position so the next tick can compare against it.
        OldMousePosx = Cursor.Position.X
        OldMousePosY = Cursor.Position.Y

    End Sub

    ''' <summary>
    ''' Steps desrect4 down through five slots and draws the unselected background of each slot that
    ''' applies to the current GameListType. It records each slot in rectmenuitem, draws the
    ''' animated highlight at currentmenuitemrect, and positions desrect4 above slot 1 before
    ''' calling DrawMenuText.
    ''' </summary>
    Sub DrawMenuImages()
        '##Desc       Handles drawing the images on the menu
        Dim MenuSourceRect As Rectangle

        If Dontredraw = True Then Exit Sub

        OldCurrentMenuItem = currentmenuitem

        ' Adds 0.35 per call, and Int(SelectedFrame) picks the highlight frame later in this
        ' method. From 1.0, three calls reach 2.05 and show frame 2. Values outside 1 to 30 draw
        ' no highlight, and the value is not reset here.
        SelectedFrame = SelectedFrame + 0.35

        desrect4.X = 20
        ' Both branches start at 160. A combined height over 800 adds 60 and over 1000 adds
        ' another 60, so 768 plus 300 gives 280.
        If heightScreen > 480 Or heightscreenextra > 0 Then
            desrect4.Y = 160
            If heightScreen + heightscreenextra > 800 Then desrect4.Y = desrect4.Y + 60
            If heightScreen + heightscreenextra > 1000 Then desrect4.Y = desrect4.Y + 60
        Else
            desrect4.Y = 160
        End If

        ' In arcade mode the menu starts at 20. When a title is shown it moves down by 48 plus
        ' twice FontSizeExtra.
        If ArcadeMode = True Then
            desrect4.Y = 20
            If DisplayTitle = True Then desrect4.Y = desrect4.Y + 48
            If DisplayTitle = True Then desrect4.Y = desrect4.Y + (2 * FontSizeExtra)
        End If

        ' A V2 theme overrides any position computed above.
        If IsV2Theme = True Then
            desrect4.X = ThemePositions.Menu.X
            desrect4.Y = ThemePositions.Menu.Y
        End If

        ' Center is half the selected surface height less minusmenuarcademode, scaled by
        ' FontMultiply, plus 1.2 times FontSizeExtra. It is the offset added to a slot's Y to give
        ' startsnapy.
        Dim Center As Integer

        'Set Number one menu item

        Center = CInt(Int(surfaceselected2.SurfaceDescription.Height / 2 * 1 - minusmenuarcademode) * FontMultiply) + CInt(FontSizeExtra * 1.2)

        ' Outside stage 16 the height is scaled by LeftMenuScale, but only the plusw part of the
        ' width is. In stage 16 both are unscaled.
        If gamestage <> 16 Then
            desrect4.Width = Int(surfaceselected2.SurfaceDescription.Width / 1.5 + plusw * LeftMenuScale)
            desrect4.Height = CInt(Int(surfaceselected2.SurfaceDescription.Height / 2 * LeftMenuScale - minusmenuarcademode) * FontMultiply) + CInt(FontSizeExtra * 1.2)
            If IsV2Theme = True Then
                desrect4.Width = ThemePositions.Menu.Width * LeftMenuScale
            End If
        Else
            desrect4.Width = Int(surfaceselected2.SurfaceDescription.Width / 1.5 + plusw * 1)
            desrect4.Height = CInt(Int(surfaceselected2.SurfaceDescription.Height / 2 * 1 - minusmenuarcademode) * FontMultiply) + CInt(FontSizeExtra * 1.2)
            If IsV2Theme = True Then desrect4.Width = ThemePositions.Menu.Width
        End If

        ' srcrect4 covers the whole selected-frame surface and newsourcerect the whole unselected
        ' surface, so each blit stretches the full image into desrect4.
        srcrect4.X = 0
        srcrect4.Y = 0

        Dim newsourcerect As Rectangle
        newsourcerect.X = 0
        newsourcerect.Y = 0

        srcrect4.Width = surfaceselected2.SurfaceDescription.Width
        srcrect4.Height = surfaceselected2.SurfaceDescription.Height

        newsourcerect.Width = surfaceunselected.SurfaceDescription.Width
        newsourcerect.Height = surfaceunselected.SurfaceDescription.Height

        ' When item 1 is current, the highlight goes on the first slot.
        If currentmenuitem = 1 Then
            currentmenuitemrect.X = desrect4.X
            currentmenuitemrect.Y = desrect4.Y
            currentmenuitemrect.Width = desrect4.Width
            currentmenuitemrect.Height = desrect4.Height
        End If

        ' In stage 15 all five slot rectangles are worked out at once using the same step as
        ' below, CInt((H/2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra. For
        ' example, H 40, a minus of 0, a multiplier of 1 and an extra of 0 give a 26 pixel step.
        ' desrect4 is then put back on slot 1.
        If gamestage = 15 Then
            currentmenuitemrect.X = desrect4.X
            currentmenuitemrect.Y = desrect4.Y
            currentmenuitemrect.Width = desrect4.Width
            currentmenuitemrect.Height = desrect4.Height

            rectmenuitem(1) = desrect4
            desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
            rectmenuitem(2) = desrect4
            desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
            rectmenuitem(3) = desrect4
            desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
            rectmenuitem(4) = desrect4
            desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra
            rectmenuitem(5) = desrect4

            desrect4.X = currentmenuitemrect.X
            desrect4.Y = currentmenuitemrect.Y
        End If

        MenuCenter = desrect4.X + desrect4.Width / 2

        ' A degenerate or off-left rectangle returns before anything is drawn or DrawMenuText is
        ' called, leaving the shared layout fields from the previous call.
        If desrect4.X < 1 Then Exit Sub
        If desrect4.Width < 2 Then Exit Sub
        If desrect4.Height < 2 Then Exit Sub
        startsnapy = desrect4.Y
        ' With NoMenus set, startsnapy stays at the menu top and nothing is drawn.
        If GameListTypes(GameListType).NoMenus = True Then Exit Sub
        ' Zeroing the highlight Y means no slot matches it in stage 15, so every applicable slot
        ' gets its unselected background.
        If gamestage = 15 Then
            currentmenuitemrect.Y = 0
        End If
        If GameListType = 20 And Emulators(CurEmulator).DatabaseNAME <> "" Then Exit Sub

        ' Slot 1 is hidden for types 8, 9, 25 and 45, and for 20 unless HideCreateSnaps is off or
        ' ServiceMode is on. A slot whose Y equals the highlight's gets no background while
        ' HorizMenuSelected is 1, because the highlight covers it. DisplayBakSnap suppresses all
        ' backgrounds.
        If GameListType <> 8 And GameListType <> 9 And GameListType <> 25 And GameListType <> 45 Then
            If GameListType <> 20 Or HideCreateSnaps = False Or ServiceMode = True Then
                If currentmenuitemrect.Y <> desrect4.Y Or HorizMenuSelected <> 1 Then
                    If DisplayBakSnap = False Then
                        back.Draw(desrect4, surfaceunselected, newsourcerect, DrawWait Or DrawFlags.KeySource)
                        startsnapy = desrect4.Y + 12 + Center
                    End If
                End If
            End If
        End If

        ' startsnapy is set even when the background was not drawn, so after all five slots it
        ' lies below the last slot that applies to this type.
        If GameListType <> 8 And GameListType <> 9 And GameListType <> 25 And GameListType <> 45 Then
            If GameListType <> 20 Or HideCreateSnaps = False Or ServiceMode = True Then
                startsnapy = desrect4.Y + 12 + Center
            End If
        End If

        ' The top-left corner of the menu's bounds, reported through the shared fields.
        MenuRectX = desrect4.X
        MenuRectY = desrect4.Y

        'Set Number two menu item

        rectmenuitem(1) = desrect4
        ' Moves down one step to slot 2.
        desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra

        ' Slot 2 is hidden for a wider set of types than slot 1, including 20 always.
        If GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 45 Then
            If currentmenuitemrect.Y <> desrect4.Y Or HorizMenuSelected <> 1 Then
                If DisplayBakSnap = False Then
                    back.Draw(desrect4, surfaceunselected, newsourcerect, DrawWait Or DrawFlags.KeySource)
                    startsnapy = desrect4.Y + 12 + Center
                End If
            End If
        End If
        If GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 45 Then
            startsnapy = desrect4.Y + 12 + Center
        End If

        'Set Number three menu item

        rectmenuitem(2) = desrect4
        desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra

        ' ReusedInt is 1 when the slot may show. Karaoke types 110 to 117 hide slot 3 when
        ' Karaoke1click is set or the last entry in CurrentTracks has no title.
        ReusedInt = 1
        Select Case GameListType
            Case 110, 111, 112, 113, 114, 115, 116, 117
                If Karaoke1click = True Or CurrentTracks(UBound(CurrentTracks)).Title = "" Then
                    ReusedInt = 0
                End If
        End Select

        If ReusedInt = 1 Then
            If GameListType <> 8 And GameListType <> 410 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 Then
                ' Type 40 shows slot 3 only when HideCreateSnaps is off, and 410 never shows it.
                If GameListType <> 40 Or (GameListType = 40 And HideCreateSnaps = False) Then
                    If GameListType <> 45 Then
                        If currentmenuitemrect.Y <> desrect4.Y Or HorizMenuSelected <> 1 Then
                            If DisplayBakSnap = False Then
                                back.Draw(desrect4, surfaceunselected, newsourcerect, DrawWait Or DrawFlags.KeySource)
                                ' Slot 3 uses an offset of 6 below the slot rather than the 12
                                ' used for slots 1, 2 and 4.
                                startsnapy = desrect4.Y + 6 + Center
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If ReusedInt = 1 Then
            If GameListType <> 8 And GameListType <> 410 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 Then
                If GameListType <> 40 Or (GameListType = 40 And HideCreateSnaps = False) Then
                    If GameListType <> 45 Then
                        startsnapy = desrect4.Y + 6 + Center
                    End If
                End If
            End If
        End If

        'Set Number Four menu item

        rectmenuitem(3) = desrect4

        desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra

        ReusedInt = 1
        Select Case GameListType
            Case 110, 111, 112, 113, 114, 115, 116, 117
                If Karaoke1click = True Or CurrentTracks(UBound(CurrentTracks)).Title = "" Then
                    ReusedInt = 0
                End If
        End Select

        If ReusedInt = 1 Then
            ' Slot 4 uses slot 3's rules, except that type 40 always hides it.
            If GameListType <> 410 And GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 40 And GameListType <> 45 Then
                If currentmenuitemrect.Y <> desrect4.Y Or HorizMenuSelected <> 1 Then
                    If DisplayBakSnap = False Then
                        back.Draw(desrect4, surfaceunselected, newsourcerect, DrawWait Or DrawFlags.KeySource)
                        startsnapy = desrect4.Y + 12 + Center
                    End If
                End If
            End If
        End If
        If ReusedInt = 1 Then
            If GameListType <> 410 And GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 40 And GameListType <> 45 Then
                startsnapy = desrect4.Y + 12 + Center
            End If
        End If

        'Set Number Five menu item

        rectmenuitem(4) = desrect4

        desrect4.Y = desrect4.Y + CInt((surfaceselected2.SurfaceDescription.Height / 2 + 6 - minusmenuarcademode) * FontMultiply) + FontSizeExtra

        ReusedInt = 1
        ' Slot 5 is always hidden for the karaoke types.
        Select Case GameListType
            Case 110, 111, 112, 113, 114, 115, 116, 117 'Karaoke
                ReusedInt = 0
        End Select

        If ReusedInt = 1 Then
            If GameListType <> 410 And GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 40 And GameListType <> 45 Then
                If currentmenuitemrect.Y <> desrect4.Y Or HorizMenuSelected <> 1 Then
                    If DisplayBakSnap = False Then
                        ' When HideUpdateList is on, slot 5 is shown only for the listed types.
                        If HideUpdateList = False Or GameListType = 10 Or _
                           GameListType = 11 Or GameListType = 12 Or _
                           GameListType = 13 Or GameListType = 14 Or _
                           GameListType = 15 Or GameListType = 17 Or _
                           GameListType = 16 Or GameListType = 110 Or _
                           GameListType = 111 Or GameListType = 112 Or _
                           GameListType = 113 Or GameListType = 114 Or _
                           GameListType = 115 Or GameListType = 117 Or _
                           GameListType = 116 Then
                            back.Draw(desrect4, surfaceunselected, newsourcerect, DrawWait Or DrawFlags.KeySource)
                            startsnapy = desrect4.Y + 6 + Center
                        End If
                    End If
                End If
            End If
        End If
        If ReusedInt = 1 Then
            If GameListType <> 410 And GameListType <> 8 And GameListType <> 9 And GameListType <> 120 And GameListType <> 125 And GameListType <> 70 And GameListType <> 20 And GameListType <> 25 And GameListType <> 40 And GameListType <> 45 Then
                ' The same type list as the drawing test, so startsnapy follows slot 5 only when
                ' it applies.
                If HideUpdateList = False Or GameListType = 110 Or _
                       GameListType = 111 Or GameListType = 112 Or _
                       GameListType = 113 Or GameListType = 114 Or _
                       GameListType = 115 Or GameListType = 117 Or _
                       GameListType = 116 Or GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or _
                           GameListType = 13 Or GameListType = 14 Or _
                           GameListType = 15 Or GameListType = 17 Or _
                           GameListType = 16 Then
                    startsnapy = desrect4.Y + 6 + Center
                End If
            End If
        End If

        ' rectmenuitem(5) is the fifth slot, even when that slot was not drawn.
        rectmenuitem(5) = desrect4

        MenuRectWidth = desrect4.Width
        ' The height runs from the top of slot 1 to the bottom of slot 5. For example, a top of
        ' 160, a slot 5 Y of 264 and a height of 26 give 130.
        MenuRectHeight = desrect4.Y + desrect4.Height - MenuRectY

        'reset positions to match menu item positions
        desrect4.X = currentmenuitemrect.X
        ' desrect4 is moved back onto the highlighted slot for the highlight blit.
        desrect4.Y = currentmenuitemrect.Y

        ' The highlight is drawn only outside stage 15, when HorizMenuSelected is 1 and the type
        ' passes the same filter as slot 1.
        If gamestage <> 15 Then
            If HorizMenuSelected = 1 Then
                If GameListType <> 8 And GameListType <> 9 And GameListType <> 25 And GameListType <> 45 Then
                    If GameListType <> 20 Or HideCreateSnaps = False Or ServiceMode = True Then
                        Select Case Int(SelectedFrame)
                            Case 1 : back.Draw(desrect4, surfaceselected1, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 2 : back.Draw(desrect4, surfaceselected2, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 3 : back.Draw(desrect4, surfaceselected3, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 4 : back.Draw(desrect4, surfaceselected4, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 5 : back.Draw(desrect4, surfaceselected5, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 6 : back.Draw(desrect4, surfaceselected6, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 7 : back.Draw(desrect4, surfaceselected7, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 8 : back.Draw(desrect4, surfaceselected8, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 9 : back.Draw(desrect4, surfaceselected9, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 10 : back.Draw(desrect4, surfaceselected10, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 11 : back.Draw(desrect4, surfaceselected11, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 12 : back.Draw(desrect4, surfaceselected12, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 13 : back.Draw(desrect4, surfaceselected13, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 14 : back.Draw(desrect4, surfaceselected14, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 15 : back.Draw(desrect4, surfaceselected15, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 16 : back.Draw(desrect4, surfaceselected16, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 17 : back.Draw(desrect4, surfaceselected17, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 18 : back.Draw(desrect4, surfaceselected18, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 19 : back.Draw(desrect4, surfaceselected19, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 20 : back.Draw(desrect4, surfaceselected20, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 21 : back.Draw(desrect4, surfaceselected21, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 22 : back.Draw(desrect4, surfaceselected22, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 23 : back.Draw(desrect4, surfaceselected23, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 24 : back.Draw(desrect4, surfaceselected24, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 25 : back.Draw(desrect4, surfaceselected25, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 26 : back.Draw(desrect4, surfaceselected26, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 27 : back.Draw(desrect4, surfaceselected27, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 28 : back.Draw(desrect4, surfaceselected28, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 29 : back.Draw(desrect4, surfaceselected29, srcrect4, DrawWait Or DrawFlags.KeySource)
                            Case 30 : back.Draw(desrect4, surfaceselected30, srcrect4, DrawWait Or DrawFlags.KeySource)
                        End Select
                        ' A second overlay grows from the slot's left edge. Its width is W*s -
                        ' W*s/1.5, that is W*s/3, and s rises by 0.24 per call until it passes
                        ' 2.97. With W 300 it goes from 100 at s 1 to 292 at s 2.92.
                        If leftmenuselected = True Then
                            MenuSourceRect.X = desrect4.X
                            MenuSourceRect.Y = desrect4.Y
                            MenuSourceRect.Width = Int(desrect4.Width * leftmenuselectedscale - desrect4.Width * leftmenuselectedscale / 1.5)
                            MenuSourceRect.Height = desrect4.Height
                            ' The overlay is only drawn with positive size and position, but its
                            ' scale keeps advancing either way.
                            If MenuSourceRect.Width > 0 Then
                                If MenuSourceRect.Height > 0 Then
                                    If MenuSourceRect.X > 0 Then
                                        If MenuSourceRect.Y > 0 Then
                                            If GameListType <> 8 And GameListType <> 9 And GameListType <> 25 Then

                                                back.Draw(MenuSourceRect, surfaceselected, srcrect4, DrawWait Or DrawFlags.KeySource)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            leftmenuselectedscale = leftmenuselectedscale + 0.24
                            If leftmenuselectedscale > 2.97 Then
                                leftmenuselected = False
                            End If
                        End If
                    End If
                End If
            End If
        End If

        desrect4.Y = desrect4.Y - Int(surfaceselected2.SurfaceDescription.Height / 2 - 6 - minusmenuarcademode) + FontSizeExtra
        desrect4.Y = desrect4.Y - Int(surfaceselected2.SurfaceDescription.Height / 2 - 6 - minusmenuarcademode) + FontSizeExtra
        desrect4.Y = desrect4.Y - Int(surfaceselected2.SurfaceDescription.Height / 2 - 6 - minusmenuarcademode) + FontSizeExtra
        desrect4.Y = desrect4.Y - Int(surfaceselected2.SurfaceDescription.Height / 2 - 6 - minusmenuarcademode) + FontSizeExtra

        ' Places desrect4 above slot 1 by (H/2 + 2) * FontMultiply. For example, 160 - (20 + 2) *
        ' 1 gives 138. Arcade mode with small fonts then moves it down by CInt(6 / FontMultiply).
        desrect4.Y = rectmenuitem(1).Y - (surfaceselected2.SurfaceDescription.Height / 2 + 2) * FontMultiply
        If ArcadeMode = True Then
            If UseLargeFonts = False Then
                desrect4.Y = desrect4.Y + CInt(6 / FontMultiply)
            End If
        End If
        ' Outside stage 16 the menu text is drawn only at full scale. desrect4 is left at the
        ' position above when DrawMenuText is called.
        If gamestage = 16 Or (gamestage <> 16 And LeftMenuScale = 1) Then
            DrawMenuText()
        End If

    End Sub

End Class
