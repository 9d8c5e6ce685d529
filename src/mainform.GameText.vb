' Draws strings one character at a time by copying glyph rectangles from font surfaces onto the
' DirectDraw back or front surface, or onto a GDI+ Graphics. Each routine looks up the character
' code in a per-character rectangle table, uses table entry 45 when a glyph has no size, and adds
' the glyph's width to a running x offset held in amountoftext. Drawing stops once the next glyph
' would pass a right margin. The menu variants either blit glyphs at native size, stretch them by
' LeftMenuScale2, or put a translucent black box behind each glyph. srcrecttx and desrecttx are
' declared outside these methods and every routine except DrawGameTextFrontOLD writes to them, so
' their values carry over from one call to the next.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    '=====DRAW GAME TEXT=========================================================================
    '============================================================================================


#Region "DRAW GAME TEXT"
    ''' <summary>
    ''' Draws game-list text on the back surface in one of three modes chosen by notrans,
    ''' TransitionType and GameListType; x and y are the top-left pixel of the first glyph.
    ''' </summary>
    Public Sub DrawGameTextSelected(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, Optional ByVal notrans As System.Boolean = False)

        'draws text on the game list
        If x < 0 Then Exit Sub
        ' When the left menu is scaled down to almost nothing the text is skipped, except in list
        ' type 400, which also always takes the unscaled branch below.
        If LeftMenuScale < 0.01 And GameListType <> 400 Then Exit Sub
        If Dontredraw Then Exit Sub

        Dim rightedge As Integer
        Dim w, amountoftext As Integer
        Dim titellocal As String

        If y < 0 Then Exit Sub
        ' Rejects the whole string if a glyph row starting at y would not fit above the bottom
        ' edge, using the height of table entry 65 plus 2 pixels.
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        titellocal = titletext
        rightedge = widthScreen

        srcrecttx.X = 0
        srcrecttx.Y = 0

        desrecttx.Y = y

        ' notrans mode draws each glyph at native size over a translucent black box.
        If notrans Then

            For w = 1 To Len(textstring)

                ' A glyph whose table entry has a width below 1 is drawn with entry 45, but the
                ' advance at the end of the loop still uses the original character's width.
                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height
                End If

                ' The 34-pixel right margin works like this: with rightedge 800 and a 12-pixel
                ' glyph, the loop ends once the glyph's x reaches 754.
                If desrecttx.X + 34 >= rightedge - desrecttx.Width Then Exit For


                ' The backing box starts 3 pixels right of and 1 pixel above the glyph and is 26
                ' pixels wider and 2 taller. It is stretched from a 10x10 corner of SurfaceBlack
                ' using the effects in ble, so the boxes of neighbouring glyphs overlap.
                back.Draw(New Rectangle(x + amountoftext + 3, y - 1, srcrecttx.Width + 26, srcrecttx.Height + 2), SurfaceBlack, New Rectangle(0, 0, 10, 10), DrawFlags.DrawEffects Or DrawWait, ble)
                ' SourceColorKey leaves the font surface's key colour undrawn, so only glyph
                ' pixels cover the box.
                back.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        ElseIf TransitionType = 0 Or GameListType = 400 Then

            ' Unscaled mode tests the margin directly on x + amountoftext because desrecttx is not
            ' updated in this branch.
            For w = 1 To Len(textstring)

                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                End If

                If x + amountoftext + 34 >= rightedge - srcrecttx.Width Then Exit For


                back.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        Else

            ' Scaled mode divides the source size by LeftMenuScale2 and blits with Draw, which
            ' stretches: a 20x24 glyph with LeftMenuScale2 = 2 becomes 10x12.
            For w = 1 To Len(textstring)

                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Y = y
                    desrecttx.Width = CInt(menutextframe3(45).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe3(1).Height / LeftMenuScale2)

                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Y = y
                    desrecttx.Width = CInt(menutextframe3(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe3(Asc(Mid(textstring, w, 1))).Height / LeftMenuScale2)

                End If

                ' Besides the right margin, a scaled glyph must end more than 3 pixels above the
                ' bottom of the screen.
                If Not (desrecttx.X + 34 < rightedge - desrecttx.Width And desrecttx.Y + 3 < heightScreen - desrecttx.Height) Then Exit For

                back.Draw(desrecttx, surfacegamefont, srcrecttx, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)

                ' The advance uses the scaled width so glyphs stay adjacent at the reduced size;
                ' CInt rounds each glyph on its own, so rounding differences add up along the
                ' string.
                amountoftext += CInt(menutextframe3(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
            Next w

        End If

    End Sub
    ''' <summary>
    ''' Draws game-list text at native size on the back surface, without the menu-scale check; only
    ''' the notrans mode adds backing boxes.
    ''' </summary>
    Public Sub DrawGameTextClock(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, Optional ByVal notrans As System.Boolean = False)

        'draws text on the game list
        If x < 0 Then Exit Sub
        ' Drawing is skipped entirely while stage 16 and all three of these animation flags hold
        ' together.
        If gamestage = 16 And DoAlphaAni And drawnbackground And Not GameListTypedone Then Exit Sub

        If Dontredraw Then Exit Sub
        Dim w, amountoftext As Integer

        If y < 0 Then Exit Sub
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        srcrecttx.X = 0
        srcrecttx.Y = 0

        desrecttx.Y = y


        If notrans Then

            For w = 1 To Len(textstring)

                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height
                End If
                ' Here the margin is measured against the full screen width rather than a separate
                ' right edge.
                If desrecttx.X + 34 >= widthScreen - desrecttx.Width Then Exit For

                back.Draw(New Rectangle(x + amountoftext + 3, y - 1, srcrecttx.Width + 26, srcrecttx.Height + 2), SurfaceBlack, New Rectangle(0, 0, 10, 10), DrawFlags.DrawEffects Or DrawWait, ble)
                back.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        Else

            For w = 1 To Len(textstring)

                ' In this branch desrecttx.Height is set only for glyphs with a real width, so a
                ' fallback glyph is tested against the height left from the previous glyph or the
                ' previous call.
                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height
                End If
                ' Stops at the first glyph that breaks the right margin, sits within 3 pixels of
                ' the bottom, or has a non-positive height, x or source width. Because X must be
                ' above 0, a string starting at x = 0 draws nothing in this mode.
                If Not (desrecttx.X + 34 < widthScreen - desrecttx.Width And desrecttx.Y + 3 < heightScreen - desrecttx.Height And desrecttx.Height > 0 And desrecttx.X > 0 And srcrecttx.Width > 0) Then Exit For

                back.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        End If

    End Sub
    ''' <summary>
    ''' Same glyph layout as the clock text, but it writes to the front surface instead of the back
    ''' surface.
    ''' </summary>
    Public Sub DrawGameTextFront(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, Optional ByVal notrans As System.Boolean = False)

        'draws text on the game list
        If x < 0 Then Exit Sub
        If Dontredraw Then Exit Sub
        Dim w, amountoftext As Integer
        Dim titellocal As String

        If y < 0 Then Exit Sub
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        titellocal = titletext

        srcrecttx.X = 0
        srcrecttx.Y = 0

        desrecttx.Y = y

        If notrans Then

            For w = 1 To Len(textstring)

                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                    desrecttx.Height = menutextframe3(1).Height
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height
                End If
                ' This uses the same 34-pixel right margin as the other menu routines, measured
                ' against widthScreen.
                If desrecttx.X + 34 >= widthScreen - desrecttx.Width Then Exit For

                ' The backing box uses the same offsets and effects as on the back surface, but is
                ' drawn straight onto front.
                front.Draw(New Rectangle(x + amountoftext + 3, y - 1, srcrecttx.Width + 26, srcrecttx.Height + 2), SurfaceBlack, New Rectangle(0, 0, 10, 10), DrawFlags.DrawEffects Or DrawWait, ble)
                front.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        Else

            For w = 1 To Len(textstring)

                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                End If

                If desrecttx.X + 34 >= widthScreen - desrecttx.Width Then Exit For


                front.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)
                amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width
            Next

        End If


    End Sub
    ''' <summary>
    ''' Draws on back when NoBuffering is set and on front otherwise, using its own local rectangles
    ''' so the shared ones are left untouched.
    ''' </summary>
    Public Sub DrawGameTextFrontOLD(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)

        'draws text on the game list
        If Dontredraw Then Exit Sub
        Dim w, amountoftext As Integer
        Dim srcrecttx, desrecttx As Rectangle
        Dim titellocal As String
        If y < 0 Then Exit Sub
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        titellocal = titletext

        srcrecttx.X = 0
        srcrecttx.Y = 0

        desrecttx.Y = y

        ' Any exception, such as a character code outside the table, ends the drawing silently and
        ' leaves the glyphs already drawn in place.
        Try

            For w = 1 To Len(textstring)

                ' A glyph falls back to entry 45 when either its width or its height is below 1.
                If menutextframe3(Asc(Mid(textstring, w, 1))).Width < 1 OrElse menutextframe3(Asc(Mid(textstring, w, 1))).Height < 1 Then
                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(45).Width
                    desrecttx.Height = menutextframe3(1).Height
                Else
                    srcrecttx = menutextframe3(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height
                End If

                ' A space gets an extra advance of entry 45's width minus 3 before it is drawn,
                ' which widens word gaps; the clip test below still uses the x computed before
                ' this extra.
                If (Mid(textstring, w, 1) = " ") Then
                    amountoftext = amountoftext + menutextframe3(45).Width - 3
                End If

                ' The first glyph that starts left of 0 or passes the 34-pixel margin ends the
                ' whole routine, not just the loop.
                If (desrecttx.X >= 0 AndAlso desrecttx.X + 34 < widthScreen - desrecttx.Width) Then

                    If NoBuffering Then

                        back.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                    Else

                        front.DrawFast(x + amountoftext, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                    End If
                Else

                    Exit Sub

                End If
                ' Characters past the table's upper bound advance by entry 45's width.
                If Asc(Mid(textstring, w, 1)) > UBound(menutextframe3) Then

                    amountoftext += menutextframe3(45).Width
                Else

                    amountoftext += menutextframe3(Asc(Mid(textstring, w, 1))).Width

                End If
            Next

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Draws with the standard font table onto back, or hands the call to the GDI+ overload when a
    ''' Graphics is passed.
    ''' </summary>
    Public Sub DrawGameTextStandard(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, Optional ByRef gfxopt As Graphics = Nothing)

        If gfxopt IsNot Nothing Then
            ' A call with five arguments resolves to the Graphics overload below.
            DrawGameTextStandard(x, y, textstring, gfxopt, True)
            Exit Sub
        End If

        'draws text on the game list
        Dim w, amountoftext As Integer

        Dim titellocal As String
        Try


            ' Uses a fixed 30-pixel bottom limit instead of the glyph-height test used by the menu
            ' routines.
            If y < 0 OrElse y > heightScreen - 30 Then
                Exit Sub
            End If

            titellocal = titletext

            srcrecttx.X = 0
            srcrecttx.Y = 0


            desrecttx.Y = y

            For w = 1 To Len(textstring)

                ' Any exception inside the Try, such as a character code beyond the table, ends
                ' the drawing quietly.
                If standardtextframe(Asc(Mid(textstring, w, 1))).Width < 1 OrElse standardtextframe(Asc(Mid(textstring, w, 1))).Height < 1 Then
                    srcrecttx = standardtextframe(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = standardtextframe(45).Width
                    desrecttx.Height = standardtextframe(1).Height
                Else
                    srcrecttx = standardtextframe(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = standardtextframe(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = standardtextframe(1).Height
                End If

                ' A space gets an extra advance of entry 45's width minus 2, applied before the
                ' space itself is drawn.
                If (Mid(textstring, w, 1) = " ") Then
                    amountoftext = amountoftext + standardtextframe(45).Width - 2
                End If

                ' A glyph may reach up to 4 pixels past the right edge: with widthScreen 640 and a
                ' 10-pixel glyph, x must stay below 634.
                If desrecttx.X >= 0 AndAlso desrecttx.X + 3 < widthScreen + 7 - desrecttx.Width Then
                    back.DrawFast(x + amountoftext, y, surfacegamefontstandard, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)
                Else
                    Exit Sub
                End If

                If Asc(Mid(textstring, w, 1)) > UBound(standardtextframe) Then
                    amountoftext += standardtextframe(45).Width
                Else
                    amountoftext += standardtextframe(Asc(Mid(textstring, w, 1))).Width

                End If


            Next w
        Catch
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' GDI+ version with the same layout rules, using standardtextframe2 and copying glyph
    ''' rectangles from CPFontBitmap into cpgfx.
    ''' </summary>
    Public Sub DrawGameTextStandard(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, ByRef cpgfx As Graphics, ByVal dome As Boolean)


        'draws text on the game list
        Dim w, amountoftext As Integer

        Dim titellocal As String

        Try


            If y < 0 OrElse y > heightScreen - 30 Then
                Exit Sub
            End If

            titellocal = titletext

            srcrecttx.X = 0
            srcrecttx.Y = 0


            desrecttx.Y = y

            For w = 1 To Len(textstring)

                If standardtextframe2(Asc(Mid(textstring, w, 1))).Width < 1 OrElse standardtextframe2(Asc(Mid(textstring, w, 1))).Height < 1 Then
                    srcrecttx = standardtextframe2(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = standardtextframe2(45).Width
                    desrecttx.Height = standardtextframe2(1).Height
                Else
                    srcrecttx = standardtextframe2(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = standardtextframe2(Asc(Mid(textstring, w, 1))).Width
                    desrecttx.Height = standardtextframe2(1).Height
                End If

                If (Mid(textstring, w, 1) = " ") Then
                    amountoftext = amountoftext + standardtextframe2(45).Width - 2
                End If

                If desrecttx.X >= 0 AndAlso desrecttx.X + 3 < widthScreen + 7 - desrecttx.Width Then
                    ' DrawImage with a pixel source rectangle copies the glyph at its native size;
                    ' no colour key is applied, so transparency comes from the bitmap's own
                    ' pixels.
                    cpgfx.DrawImage(CPFontBitmap, x + amountoftext, y, srcrecttx, GraphicsUnit.Pixel)
                Else
                    Exit Sub
                End If

                If Asc(Mid(textstring, w, 1)) > UBound(standardtextframe2) Then
                    amountoftext += standardtextframe2(45).Width
                Else
                    amountoftext += standardtextframe2(Asc(Mid(textstring, w, 1))).Width

                End If


            Next w
        Catch
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Faded-font version of the selected-menu text using menutextframe4 and surfacegamefontfaded.
    ''' It has no notrans mode, and its scale check has no exception for list type 400.
    ''' </summary>
    Public Sub DrawGameTextFadedSelected(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)

        If LeftMenuScale < 0.01 Then Exit Sub
        'draws text on the game list

        If x < 0 Then Exit Sub
        If Dontredraw Then Exit Sub
        Dim rightedge As Integer
        Dim w, amountoftext As Integer

        If y < 0 Then Exit Sub
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        rightedge = widthScreen

        If TransitionType = 0 Or GameListType = 400 Then

            For w = 1 To Len(textstring)

                ' A glyph falls back to entry 45 when either its width or its height is below 1.
                If menutextframe4(Asc(Mid(textstring, w, 1))).Width < 1 Or menutextframe4(Asc(Mid(textstring, w, 1))).Height < 1 Then
                    srcrecttx = menutextframe4(45)
                Else
                    srcrecttx = menutextframe4(Asc(Mid(textstring, w, 1)))
                End If

                If x + amountoftext + 34 >= rightedge - srcrecttx.Width Then Exit For


                back.DrawFast(x + amountoftext, y, surfacegamefontfaded, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe4(Asc(Mid(textstring, w, 1))).Width
            Next

        Else

            For w = 1 To Len(textstring)

                ' For a zero-width glyph, this branch takes its width from menutextframe3 entry 45
                ' and its height from menutextframe4 entry 1, and srcrecttx keeps the rectangle it
                ' already held.
                If menutextframe4(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    desrecttx.X = x + amountoftext
                    desrecttx.Y = y
                    desrecttx.Width = CInt(menutextframe3(45).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe4(1).Height / LeftMenuScale2)

                Else
                    srcrecttx = menutextframe4(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Y = y
                    desrecttx.Width = CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Height / LeftMenuScale2)

                End If

                If Not (desrecttx.X + 34 < rightedge - desrecttx.Width And desrecttx.Y + 3 < heightScreen - desrecttx.Height) Then Exit For

                back.Draw(desrecttx, surfacegamefontfaded, srcrecttx, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)

                ' The advance is the scaled width, rounded per glyph by CInt.
                amountoftext += CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
            Next w

        End If

    End Sub
    ''' <summary>
    ''' Faded text like DrawGameTextFadedSelected, except that in V2 themes the right limit is tied
    ''' to the theme's list area.
    ''' </summary>
    Public Sub DrawGameTextFaded(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)

        If LeftMenuScale < 0.01 Then Exit Sub
        'draws text on the game list

        If x < 0 Then Exit Sub
        If Dontredraw Then Exit Sub
        Dim rightedge As Integer
        Dim w, amountoftext As Integer
        If y < 0 Then Exit Sub
        If y > heightScreen - (menutextframe3(65).Height + 2) Then Exit Sub

        rightedge = widthScreen
        If IsV2Theme Then
            ' Example: a list at X 100 with width 400 gives rightedge 520, so with the 34-pixel
            ' margin a 10-pixel glyph must start before x 476.
            rightedge = ThemePositions.List.X + ThemePositions.List.Width + 20
        End If

        If TransitionType = 0 Or GameListType = 400 Then

            For w = 1 To Len(textstring)

                If menutextframe4(Asc(Mid(textstring, w, 1))).Width < 1 Or menutextframe4(Asc(Mid(textstring, w, 1))).Height < 1 Then
                    srcrecttx = menutextframe4(45)
                Else
                    srcrecttx = menutextframe4(Asc(Mid(textstring, w, 1)))
                End If

                If x + amountoftext + 34 >= rightedge - srcrecttx.Width Then Exit For


                back.DrawFast(x + amountoftext, y, surfacegamefontfaded, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)

                amountoftext += menutextframe4(Asc(Mid(textstring, w, 1))).Width
            Next

        Else
            ' Y is set once before the loop because every glyph in the scaled branch shares the
            ' same top row.
            desrecttx.Y = y

            For w = 1 To Len(textstring)

                If menutextframe4(Asc(Mid(textstring, w, 1))).Width < 1 Then
                    srcrecttx = menutextframe4(45)
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = CInt(menutextframe3(45).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe4(1).Height / LeftMenuScale2)

                Else
                    srcrecttx = menutextframe4(Asc(Mid(textstring, w, 1)))
                    desrecttx.X = x + amountoftext
                    desrecttx.Width = CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
                    desrecttx.Height = CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Height / LeftMenuScale2)

                End If

                ' This test uses the same right-margin and bottom rules as the scaled branch of
                ' DrawGameTextSelected, measured against the theme-adjusted rightedge.
                If Not (desrecttx.X + 34 < rightedge - desrecttx.Width And desrecttx.Y + 3 < heightScreen - desrecttx.Height) Then Exit For

                back.Draw(desrecttx, surfacegamefontfaded, srcrecttx, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)

                ' Glyphs are placed at scaled widths so the string shrinks along with the menu.
                amountoftext += CInt(menutextframe4(Asc(Mid(textstring, w, 1))).Width / LeftMenuScale2)
            Next w

        End If

    End Sub

#End Region

End Class
