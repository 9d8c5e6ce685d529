' Renders a 255-character outlined glyph sheet into a bitmap, wraps it in a colour-keyed
' DirectDraw surface, and records each character's cell rectangle in standardtextframe (and
' standardtextframe2 for the fixed 24 px font when gxenabled). The drawing methods walk a string
' one character at a time, look up the character code in a frame array (menutextframe,
' menutextframe3, menutextframe6 or menutextframe7), and blit that source rectangle from the
' matching font surface onto back, adding the glyph width to a running offset. SplitGameText uses
' the same per-character widths from menutextframe4 to word-wrap a string into SplitGameText2.
' SplitGameText, DrawMenuText and DrawGameText share the class-level rectangles srcrecttx and
' desrecttx, so each sets the fields it needs before using them. The drawing methods index the
' frame arrays and surfaces directly, so those must already be filled.
Option Strict Off
Option Explicit On

Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
	Inherits System.Windows.Forms.Form
	
	'Direct-X Variables
	

    Public Sub CreateGameFontStandard()
		
		Dim CFont As Font
		
		Dim cnt As Integer
		
		' The back surface's device context is borrowed only so GDI+ can measure text. It is
		' released with ReleaseDc at the end of the method.
		MyDC = back.GetDc()
		MyDraw = Graphics.FromHdc(MyDC)
		
		Dim loc As Integer
		
		Dim linewidth As Integer
		Dim lineheight As Integer
		
		Dim Loc1, loc2, loc3 As Integer
		
		Dim x, y As Integer
		
		Dim ng As Graphics
		
		Dim cpf As Integer
		Dim linesfilled As Integer
		
		Dim myBrush As New SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255, 255))
		Dim myBrush1 As New SolidBrush(System.Drawing.Color.FromArgb(255, 0, 0, 0))
		
		' In 16-bit mode the sheet background is pure black (see BrushBG below), so the outline
		' brush uses 11,11,11 to stay distinct from that background.
		If Use16BitColour = True Then
			myBrush1 = New SolidBrush(System.Drawing.Color.FromArgb(11, 11, 11))
		End If
		
		'New Bitmap used for Font.
		Dim text As String
		text = titletext
		
		Dim fam As FontFamily
		fam = New FontFamily(GameFont)
		
		' Pixel size scales with screen height. For example, 1080 gives 16*FontMultiply. Heights
		' of exactly 920 or 1100, and anything from 371 to 700, fall to the 12*FontMultiply case.
		' Heights of 370 or less use 9*FontMultiply.
		If heightScreen > 370 Then
			If heightScreen > 700 AndAlso heightScreen < 920 Then
				CFont = New Font(fam, CInt(14 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
				
			ElseIf heightScreen > 920 AndAlso heightScreen < 1100 Then
				CFont = New Font(fam, CInt(16 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
			ElseIf heightScreen > 1100 Then 
				CFont = New Font(fam, CInt(22 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
			Else
				CFont = New Font(fam, CInt(12 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
			End If
		Else
			CFont = New Font(fam, CInt(9 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
		End If
		
		text = "MMMMMM"
		
		Dim monsize As New SizeF(800, 400)
		
		Dim stringformat As New StringFormat()
		stringformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
		
		Dim strsize As New SizeF
		
		strsize = MyDraw.MeasureString(text, CFont, monsize, stringformat, cpf, linesfilled)
		
		' The sheet is laid out as 38 px cells, 20 per row. Characters 1–255 fill 13 rows, so the
		' last row starts at y = 12*38 = 456, well inside 800.
		CPFontBitmap = New Bitmap(800, 800)
		
		ng = Graphics.FromImage(CPFontBitmap)
		
		Dim BrushBG As New SolidBrush(System.Drawing.Color.FromArgb(115, 115, 255))
		
		If Use16BitColour = True Then
			BrushBG = New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 0))
		End If
		
		Dim rec As Rectangle
		
		rec.X = 0
		rec.Y = 0
		rec.Width = CPFontBitmap.Width
		rec.Height = CPFontBitmap.Height
		
		ng.FillRectangle(BrushBG, rec)
		
		' Low and high key values are both the background fill colour, so only that exact colour
		' becomes transparent when the surface is drawn with the source key.
		ck.ColorSpaceHighValue = System.Drawing.Color.FromArgb(115, 115, 255).ToArgb
		ck.ColorSpaceLowValue = System.Drawing.Color.FromArgb(115, 115, 255).ToArgb
		
		If Use16BitColour = True Then
			setckblack()
		End If
		
		Dim linehold As Integer
		' cnt is a fixed 2 px offset added to each recorded frame X.
		cnt = 2
		
		Dim ccnt As Integer
		
		Dim linehold2 As Integer
		
		linehold = 0
		linehold2 = 1
		
		For loc = 1 To &HFF
			
			' CR and LF are measured as dashes so the measurement isn't split across lines.
			If loc = 13 Or loc = 10 Then
				text = "----"
			Else
				text = Chr(loc) & Chr(loc) & Chr(loc) & Chr(loc)
			End If
			
			stringformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
			
			strsize = MyDraw.MeasureString(text, CFont, monsize, stringformat, cpf, linesfilled)
			
			' Four copies are measured and the total is divided by 3.9, which gives slightly more
			' than one glyph's width. For example, 80 becomes 20.51 and is rounded to 21 on
			' assignment to the Integer.
			linewidth = strsize.Width / 3.9
			
			lineheight = strsize.Height
			
			stringformat.FormatFlags = StringFormatFlags.DirectionVertical
			
			strsize = MyDraw.MeasureString(text, CFont, monsize, stringformat, cpf, linesfilled)
			
			' Drawing the glyph in the dark brush at offsets of up to one pixel in every
			' direction, then drawing it in white at the cell origin, gives each character a 1 px
			' outline. loc2 and loc3 start at zero as fresh Integer locals.
			For y = -1 To 1
				For x = -1 To 1
					
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) - x)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) + x)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) + x)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) - x)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) + 1)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) + 1)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + 1, (loc3 * 38) + x)
					ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + 1, (loc3 * 38) - x)
					
				Next x
			Next y
			
			ng.DrawString(Chr(loc), CFont, myBrush, (loc2 * 38), (loc3 * 38))
			
			' The frame records where the glyph sits in the sheet, so drawing code can use
			' standardtextframe(code) directly as a source rectangle.
			standardtextframe(loc).X = Int((loc2 * 38) + cnt)
			standardtextframe(loc).Y = Int((loc3 * 38))
			
			standardtextframe(loc).Width = linewidth
			standardtextframe(loc).Height = lineheight
			
			linehold = linehold + linewidth - cnt
			linehold2 = linehold2 + 1
			
			loc2 = loc2 + 1
			
			' After 20 cells the column resets and the next row begins.
			If loc2 = 20 Then
				loc2 = 0
				loc3 = loc3 + 1
				linehold = 0
			End If
		Next loc
		
		description.Clear()
		'Create gamefont surface.
		
		description.Clear()
		
		' The surface is built from the finished sheet. The colour key set here is what makes the
		' background transparent when glyphs are drawn with the source key.
		surfacegamefontstandard = New Surface(CPFontBitmap, description, draw)
		surfacegamefontstandard.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        ' For gxenabled, the same bitmap is cleared and redrawn at a fixed 24 px font. The grid
        ' position is reset so standardtextframe2 starts from cell 0.
        If gxenabled = True Then
            ng.Clear(System.Drawing.Color.Black)

            loc2 = 0
            loc3 = 0

            linehold = 0

            CFont = New Font(fam, 24, FontStyle.Bold, GraphicsUnit.Pixel)

            For loc = 1 To &HFF

                If loc = 13 Or loc = 10 Then
                    text = "----"
                Else
                    text = Chr(loc) & Chr(loc) & Chr(loc) & Chr(loc)
                End If

                stringformat.FormatFlags = StringFormatFlags.DirectionRightToLeft

                strsize = MyDraw.MeasureString(text, CFont, monsize, stringformat, cpf, linesfilled)

                linewidth = strsize.Width / 3.9

                lineheight = strsize.Height

                stringformat.FormatFlags = StringFormatFlags.DirectionVertical

                strsize = MyDraw.MeasureString(text, CFont, monsize, stringformat, cpf, linesfilled)

                For y = -1 To 1
                    For x = -1 To 1

                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) - x)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) + x)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) + x)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) - x)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + y, (loc3 * 38) + 1)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) - y, (loc3 * 38) + 1)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + 1, (loc3 * 38) + x)
                        ng.DrawString(Chr(loc), CFont, myBrush1, (loc2 * 38) + 1, (loc3 * 38) - x)

                    Next x
                Next y

                ng.DrawString(Chr(loc), CFont, myBrush, (loc2 * 38), (loc3 * 38))

                standardtextframe2(loc).X = Int((loc2 * 38) + cnt)
                standardtextframe2(loc).Y = Int((loc3 * 38))

                standardtextframe2(loc).Width = linewidth
                standardtextframe2(loc).Height = lineheight

                linehold = linehold + linewidth - cnt

                loc2 = loc2 + 1

                If loc2 = 20 Then loc2 = 0 : loc3 = loc3 + 1 : linehold = 0

            Next loc
        End If

        ' The DC must go back to back via ReleaseDc. The GDI+ objects created above are disposed
        ' here.
        MyDraw.Dispose()
        back.ReleaseDc(MyDC)
        ng.Dispose()
        ng = Nothing
        myBrush.Dispose()
        myBrush1.Dispose()
        fam.Dispose()
        CFont.Dispose()

        myBrush = Nothing
        myBrush1 = Nothing
        fam = Nothing
        CFont = Nothing
    End Sub
	
	''' <summary>
	''' x2a is recalculated below, so the value passed in is not used.
	''' </summary>
	Public Sub SplitGameText(ByVal x2a As Integer, ByVal y As Integer, ByVal textstring2 As String)
		
		Dim linecrap3 As String
		
		Dim cnt4, cnt5, cnt7 As Integer
		
		Dim maxwidth As Integer
		
		Dim passed As Boolean
		
		' The right wrap limit is the screen width less 10, or the right edge of the theme's list
		' area for V2 themes.
		maxwidth = (widthScreen - 10)
		
		If IsV2Theme Then
			maxwidth = ThemePositions.List.X + ThemePositions.List.Width
		End If
		
		' Example: with widthScreen 1024 and plusw 0, x2a = 1024 - |253 - 1024| = 253. Whenever
		' 253+plusw is below widthScreen, the start is simply 253+plusw.
		x2a = Int(widthScreen - (System.Math.Abs((253 + plusw) - widthScreen) * 1))
		
		Try
			' The list is cleared first, so blank input leaves it empty and nothing is added.
			SplitGameText2.Clear() 'Clear Game Text Arraylist.
			
			If Trim(textstring2) = "" Then Exit Sub
			
			Dim bbb As Integer
			bbb = 0
			
			srcrecttx.X = 0
            srcrecttx.Y = 0
            desrecttx.Y = y
            desrecttx.X = 0
            desrecttx.Width = 0

            ' bbb is the running width of the current line, taken from menutextframe4 for each
            ' character.
            For cnt4 = 1 To Len(textstring2)
                desrecttx.X = (x2a + bbb)
                ' desrecttx.Width is 0 here, so the test reduces to x2a + bbb + 45 < maxwidth. For
                ' example, with x2a 253 and maxwidth 1014, a line breaks once bbb reaches 716.
                If ((desrecttx.X + 44) + desrecttx.Width) + 1 < (maxwidth - desrecttx.Width) Then
                    linecrap3 = linecrap3 & Mid(textstring2, cnt4, 1)
                Else
                    passed = False
                    linecrap3 = linecrap3 & Mid(textstring2, cnt4, 1)
                    ' This scan finds the last space in the full text at or before the current
                    ' character. If there is none, the loop leaves cnt5 at 0.
                    For cnt5 = cnt4 To 1 Step -1
                        If Mid(textstring2, cnt5, 1) = " " Then Exit For
                    Next cnt5
                    ' passed becomes True only when the current line has no space at all. In that
                    ' case the line is cut mid-word at the current character.
                    For cnt7 = Len(linecrap3) To 1 Step -1
                        If Mid(linecrap3, cnt7, 1) = " " Then Exit For
                        If cnt7 = 1 Then passed = True
                    Next cnt7

                    If passed = False Then
                        ' The line is cut just after its last space, and cnt4 rewinds to that
                        ' space. The Next step then resumes at the character after it, with bbb
                        ' starting at the space's width.
                        linecrap3 = Mid(linecrap3, 1, cnt7)

                        If cnt5 > 1 Then cnt4 = cnt5
                    End If
                    'Add line to Game Text class.
						
                    SplitGameText2.Add(linecrap3)

                    bbb = 0
                    linecrap3 = ""

                End If

                ' Any exception, for example an out-of-range character code, ends the split
                ' silently. Lines already added stay, and the unfinished last line is not added.
                bbb = bbb + menutextframe4(Asc(Mid(textstring2, cnt4, 1))).Width
            Next cnt4
            'Add remaining line to Game Text class.

            SplitGameText2.Add(linecrap3)
        Catch 'Silent run.
        End Try

    End Sub
	
	''' <summary>
	''' Negative x draws nothing. Glyphs come from surfacemenufont using menutextframe.
	''' </summary>
	Public Sub DrawMenuText(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)
		
		If x < 0 Then Exit Sub
		
		Dim maxxr As Integer
		
		Dim cnt1 As Integer
		
		Dim bbb As Integer
		maxxr = (widthScreen - 30)
		
		If IsV2Theme Then
			maxxr = (ThemePositions.Menu.X + ThemePositions.Menu.Width)
		End If
		
		desrecttx.Y = y
		'MenuFont.
		For cnt1 = 1 To Len(textstring)
			
			srcrecttx = menutextframe(Asc(Mid(textstring, cnt1, 1)))
			desrecttx.X = x + bbb
			desrecttx.Width = srcrecttx.Width
			' Every glyph uses the height of frame 1, so a line has a uniform height.
			desrecttx.Height = menutextframe(1).Height
			
			' A space advances by its own width plus menutextframe(45).Width - 2. For example, if
			' frame 45 is 12 wide, a space gets 10 px extra.
			If Mid(textstring, cnt1, 1) = " " Then
				bbb = bbb + menutextframe(45).Width - 2
			End If
			
			' Zero-width glyphs and glyphs crossing maxxr are skipped, but the loop continues and
			' still advances. Later characters are tested individually.
			If desrecttx.Width > 0 Then
				If desrecttx.X + desrecttx.Width < maxxr Then
					back.Draw(desrecttx, surfacemenufont, srcrecttx, DrawWait Or DrawFlags.KeySource)
				End If
			End If
			bbb = bbb + srcrecttx.Width
		Next 
	End Sub
	
	Public Sub DrawBlackGameText(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)
		
		' Dontredraw suppresses all drawing. The position checks that follow also return without
		' drawing anything if the start point is off screen.
		If Dontredraw = True Then Exit Sub
		
		Dim b1 As Integer
		
		Dim bbb As Integer
		
		Dim s1 As New Rectangle
		Dim d1 As New Rectangle
		
		If x < 0 Then Exit Sub
		
		If y < 0 Then Exit Sub
		
		If y > (heightScreen - 30) Then Exit Sub
		
		If x > (widthScreen - 24) Then Exit Sub
		
		'GameFont.
		For b1 = 1 To Len(textstring)
			
			s1.Width = 640
			s1.Height = 400
			s1.X = 0
			s1.Y = 0
			
			s1 = menutextframe6(Asc(Mid(textstring, b1, 1)))
			
			d1.X = x + bbb
			d1.Y = y
			d1.Width = menutextframe6(Asc(Mid(textstring, b1, 1))).Width
			d1.Height = menutextframe6(1).Height
			
			If Mid(textstring, b1, 1) = " " Then
				bbb = bbb + menutextframe6(45).Width - 2
			End If
			
			' Drawing stops at the first glyph whose right edge plus 7 px passes the screen width.
			If d1.X + d1.Width + 7 > widthScreen Then Exit For
			
			' A failed blit skips only that glyph. The offset still advances.
			Try
				back.Draw(d1, surfaceblackgamefont, s1, DrawWait Or DrawFlags.KeySource)
			Catch
			End Try
			
			bbb = bbb + menutextframe6(Asc(Mid(textstring, b1, 1))).Width
			
		Next 
		
	End Sub
	
	''' <summary>
	''' In this method d1 holds the source frame and s1 the destination rectangle.
	''' </summary>
	Public Sub DrawBlackSmallGameText(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String)
		
		If Dontredraw = True Then Exit Sub
		
		Dim b1 As Integer
		
		Dim bbb As Integer
		
		Dim s1 As New Rectangle
		Dim d1 As New Rectangle
		
		Dim maxx As Integer
		
		If x < 0 Then Exit Sub
		
		If y < 0 Then Exit Sub
		
		If y > (heightScreen - 30) Then Exit Sub
		
		If x > (widthScreen - 24) Then Exit Sub
		
		maxx = widthScreen
		' This simplifies to maxx = ChanOutPutPos.X - 22. For example, X = 600 stops text at 578,
		' keeping it left of that position.
		If ChanOutPutPos.X > 0 Then
			maxx = widthScreen - (widthScreen - (ChanOutPutPos.X - 22))
		End If
		'GameFont.
		For b1 = 1 To Len(textstring)
			
			d1.Width = 640
			d1.Height = 400
			d1.X = 0
			d1.Y = 0
			d1 = menutextframe7(Asc(Mid(textstring, b1, 1)))
			
			s1.X = x + bbb
			s1.Y = y
			s1.Width = menutextframe7(Asc(Mid(textstring, b1, 1))).Width
			s1.Height = menutextframe7(1).Height
			
			If Mid(textstring, b1, 1) = " " Then
				bbb = bbb + menutextframe7(45).Width - 2
			End If
			
			If s1.X + s1.Width + 7 > maxx Then Exit For
			' A character with no glyph width ends the whole string, not just that character.
			If s1.Width <= 0 Then Exit For
			Try
				back.Draw(s1, surfaceblacksmallgamefont, d1, DrawWait Or DrawFlags.KeySource)
			Catch
			End Try
			
			bbb = bbb + menutextframe7(Asc(Mid(textstring, b1, 1))).Width
			
		Next 'b1
		
	End Sub
	
	Public Sub DrawGameText(ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, Optional ByVal notrans As Boolean = False)
		
		If x < 0 Then Exit Sub
		' Text is hidden while the left menu scale is near zero, unless the list type is 400.
		If LeftMenuScale < 0.01 And GameListType <> 400 Then Exit Sub
		
		If Dontredraw = True Then Exit Sub
		
		Dim b1 As Integer
		
		Dim maxx As Integer
		
		Dim bbb As Integer
		
		If y < 0 Then Exit Sub
		
		' The bottom limit uses the height of frame 65 plus 2 px.
		If y > (heightScreen - (menutextframe3(65).Height + 2)) Then Exit Sub
		
		maxx = widthScreen
		
		If IsV2Theme Then
			maxx = (ThemePositions.List.X + ThemePositions.List.Width) + 20
		End If
		
		srcrecttx.X = 0
        srcrecttx.Y = 0

        desrecttx.Y = y

        ' With notrans, each glyph is drawn over a box from SurfaceBlack placed 3 px right and 1
        ' px up, 26 px wider and 2 px taller than the glyph.
        If notrans = True Then

            For b1 = 1 To Len(textstring)

                ' Characters with no glyph width are drawn using frame 45 in place of their own
                ' frame.
                If menutextframe3(Asc(Mid(textstring, b1, 1))).Width < 1 Then
                    srcrecttx = menutextframe3(45)

                    srcrecttx = menutextframe3(45)
                    desrecttx.X = x + bbb
                    desrecttx.Width = menutextframe3(45).Width
                Else

                    srcrecttx = menutextframe3(Asc(Mid(textstring, b1, 1)))
                    desrecttx.X = x + bbb
                    desrecttx.Width = menutextframe3(Asc(Mid(textstring, b1, 1))).Width
                    desrecttx.Height = menutextframe3(1).Height - 0

                End If

                ' The first glyph that would cross maxx ends the string.
                If desrecttx.X + 34 < (maxx - desrecttx.Width) Then

					back.Draw(New Rectangle(((x + bbb) + 3), (y - 1), (srcrecttx.Width + 26), (srcrecttx.Height + 2)), SurfaceBlack, New Rectangle(0, 0, 10, 10), CType(2048, DrawFlags) Or DrawWait, ble)
					back.DrawFast(x + bbb, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)
				Else
					Exit For
				End If
				bbb = bbb + menutextframe3(Asc(Mid(textstring, b1, 1))).Width
			Next 
			
		Else
			
			'GameFont.Change to this when forms removed.
            If TransitionType = 0 Or GameListType = 400 Then

                ' This unscaled path copies glyphs at source size with DrawFast, used when there
                ' is no transition or the list type is 400.
                For b1 = 1 To Len(textstring)

                    If menutextframe3(Asc(Mid(textstring, b1, 1))).Width < 1 Then
                        srcrecttx = menutextframe3(45)
                    Else
                        srcrecttx = menutextframe3(Asc(Mid(textstring, b1, 1)))

                    End If

                    If x + bbb + 34 < (maxx - srcrecttx.Width) Then

                        back.DrawFast(x + bbb, y, surfacegamefont, srcrecttx, DrawFastWait Or DrawFastFlags.SourceColorKey)
                    Else
                        Exit For
                    End If
                    bbb = bbb + menutextframe3(Asc(Mid(textstring, b1, 1))).Width
                Next

            Else

                ' This scaled path divides the destination size and the advance by LeftMenuScale2.
                ' For example, a 20 px glyph at scale 2 is drawn and advanced 10 px.
                For b1 = 1 To Len(textstring)

                    If menutextframe3(Asc(Mid(textstring, b1, 1))).Width < 1 Then
                        desrecttx.X = x + bbb
                        desrecttx.Width = menutextframe3(45).Width / LeftMenuScale2
                        desrecttx.Height = menutextframe3(1).Height / LeftMenuScale2

                    Else
                        srcrecttx = menutextframe3(Asc(Mid(textstring, b1, 1)))
                        desrecttx.X = x + bbb
                        desrecttx.Width = menutextframe3(Asc(Mid(textstring, b1, 1))).Width / LeftMenuScale2
                        desrecttx.Height = menutextframe3(Asc(Mid(textstring, b1, 1))).Height / LeftMenuScale2

                    End If

                    ' Here both horizontal and vertical fit are checked before drawing, and the
                    ' first glyph that fails either check stops the string.
                    If desrecttx.X + 34 < (maxx - desrecttx.Width) And desrecttx.Y + 3 < (heightScreen - desrecttx.Height) Then

                        back.Draw(desrecttx, surfacegamefont, srcrecttx, DrawWait Or DrawFlags.KeySource)

                    Else
                        Exit For
                    End If
                    bbb = bbb + CInt(menutextframe3(Asc(Mid(textstring, b1, 1))).Width / LeftMenuScale2)
                Next
            End If

        End If

    End Sub
End Class
