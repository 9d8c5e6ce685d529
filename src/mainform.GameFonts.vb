' Builds three bitmap font sheets for DirectDraw. Each sub draws characters 1 to 255 into a grid
' of 20 cells per row on a bitmap filled with one flat colour, and stores each glyph's source
' rectangle in a menutextframe array. It then turns the bitmap into a Surface whose source colour
' key matches that fill, so only glyph pixels show when blitted. CreateBlackGameFont and
' CreateBlackSmallGameFont draw dark text, measure through a Graphics on the back surface's DC,
' and fill menutextframe6 and menutextframe7. CreateGameFont draws light text with an optional
' outline, measures on the sheet itself and fills menutextframe3. All three overwrite the shared
' ck and description before building their surface.
Option Strict On
Option Explicit On 
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Imaging.PixelFormat
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports System.Management

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


    Sub CreateBlackGameFont()
        Dim SL, ST As Integer
        ' Pure black by default; 16-bit mode uses 11,11,11 so the text differs from the black fill
        ' that mode gives the sheet, and DialogTextWhite, checked last, overrides both.
        Dim AB As SolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        ' The back surface's DC is taken only for measuring; it is handed back with ReleaseDc
        ' after MyDraw has been disposed near the end.
        MyDC = back.GetDc()
        MyDraw = Graphics.FromHdc(MyDC)
        If Use16BitColour Then AB.Dispose() : AB = New SolidBrush(Color.FromArgb(11, 11, 11))
        If DialogTextWhite Then AB.Dispose() : AB = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
        Dim fn As String = titletext
        Dim MyFontFamily As New FontFamily(GameFont)
        'SizeF.width= maximum width of the text rectangle. 
        'SizeF.Height= maximum height of this text rectangle.
        Dim mytextlayout As System.Drawing.SizeF
        Dim myfont As Font
        ' Size in pixels is 20 when not in arcade mode, the screen is wider than 640 and either
        ' FontSizingExtra is not -1 or the width exceeds 800; otherwise it is 18. FontSizeExtra
        ' then overrides in rising steps, the last match winning: 10 passes >0 and >5 and ends at
        ' 24, while 15 ends at 30.
        If ArcadeMode = False Then
            If widthScreen > 640 Then
                If FontSizingExtra <> -1 OrElse widthScreen > 800 Then myfont = New Font(MyFontFamily, 20, FontStyle.Bold, GraphicsUnit.Pixel)
            End If
        End If
        If myfont Is Nothing Then myfont = New Font(MyFontFamily, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        If FontSizeExtra > 0 Then myfont.Dispose() : myfont = New Font(MyFontFamily, 22, FontStyle.Bold, GraphicsUnit.Pixel)
        If FontSizeExtra > 5 Then myfont.Dispose() : myfont = New Font(MyFontFamily, 24, FontStyle.Bold, GraphicsUnit.Pixel)
        If FontSizeExtra > 14 Then myfont.Dispose() : myfont = New Font(MyFontFamily, 30, FontStyle.Bold, GraphicsUnit.Pixel) 'large launchbox bug fix
        SetAntiAlias(MyDraw)
        Dim g1 As String = "MMMMMM"
        'max size control will take up to draw text...not actual measure of text  
        mytextlayout = New System.Drawing.SizeF(800.0F, 400.0F)
        Dim textformat As New StringFormat()
        textformat.FormatFlags = System.Drawing.StringFormatFlags.DirectionRightToLeft
        Dim mysize As New SizeF()
        mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST) 'SL = Chars that fits in Area
        Dim tmpbmp2 As System.Drawing.Bitmap = Nothing
        Dim MG2 As System.Drawing.Graphics
        ' 740 by 600 holds 13 rows of 39 pixels (255 glyphs at 20 per row), so the last row starts
        ' at y 468.
        tmpbmp2 = New System.Drawing.Bitmap(740, 600)
        MG2 = Graphics.FromImage(tmpbmp2)
        ' The sheet is filled with grey 180 and the colour key is set to that same grey, so the
        ' fill drops out on blits; 16-bit mode fills black instead and then calls setckblack.
        Dim oBrush As New SolidBrush(Color.FromArgb(180, 180, 180))
        If Use16BitColour Then oBrush.Dispose() : oBrush = New SolidBrush(Color.FromArgb(0, 0, 0))
        Dim DestinationArea As Rectangle
        DestinationArea.X = 0
        DestinationArea.Y = 0
        DestinationArea.Width = tmpbmp2.Width
        DestinationArea.Height = tmpbmp2.Height
        MG2.FillRectangle(oBrush, DestinationArea)
        oBrush.Dispose()
        ck.ColorSpaceHighValue = Color.FromArgb(180, 180, 180).ToArgb
        ck.ColorSpaceLowValue = Color.FromArgb(180, 180, 180).ToArgb
        If Use16BitColour Then setckblack()

        SetAntiAlias(MG2)
        Dim Counter As Integer = 1
        Dim linewidth, xval, yval, charwidth As Integer
        ' Character n sits in cell n-1, at column (n-1) mod 20 and row (n-1)\20; 'A' (65) lands in
        ' column 4, row 3, drawn at 144,117 with its frame starting at x 147. Character 0 is never
        ' drawn, so frame index 0 is left untouched.
        Do
            g1 = Chr(Counter)
            textformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            'tmpType is a TEST Rect for ONE Character get the width with Clipping...
            mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST)
            ' Width comes from measuring the single character right-to-left through the back DC's
            ' Graphics, rounded by CInt.
            charwidth = CInt(mysize.Width)
            textformat.FormatFlags = StringFormatFlags.DirectionVertical
            mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST)
            MG2.DrawString(Chr(Counter), myfont, AB, xval * 36, yval * 39)
            ' The frame skips the leftmost 3 pixels of the cell, is 3 pixels narrower than the
            ' measured width, and stops one pixel short of the next 39-pixel row.
            menutextframe6(Counter).X = xval * 36 + 3
            menutextframe6(Counter).Y = yval * 39
            menutextframe6(Counter).Width = charwidth - 3
            menutextframe6(Counter).Height = 38
            linewidth += charwidth - 3
            xval += 1
            ' After 20 cells the column wraps to 0 and the row advances.
            If xval = 20 Then
                xval = 0
                yval += 1
                linewidth = 0
            End If
            Counter += 1
        Loop Until Counter > 255
        description.Clear()
        ' MyDraw is disposed before ReleaseDc returns the DC to the back surface; the bitmap stays
        ' alive until the Surface has been built from it and keyed, and only then are it and its
        ' Graphics disposed.
        MyDraw.Dispose()
        back.ReleaseDc(MyDC)
        description.Clear()
        surfaceblackgamefont = New Surface(tmpbmp2, description, draw)
        surfaceblackgamefont.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        MG2.Dispose()
        tmpbmp2.Dispose()
        MG2 = Nothing
        tmpbmp2 = Nothing
        AB.Dispose()
        MyFontFamily.Dispose()
        myfont.Dispose()
        AB = Nothing
        MyFontFamily = Nothing
        myfont = Nothing
    End Sub
    Sub CreateBlackSmallGameFont()
        'dark buttons-small game fonts
        Dim SL, ST As Integer
        MyDC = back.GetDc()
        MyDraw = Graphics.FromHdc(MyDC)
        ' Near-black 2,2,2 text, or 11,11,11 in 16-bit mode, so the glyphs don't match the black
        ' fill that 16-bit mode uses.
        Dim AB As SolidBrush = New SolidBrush(Color.FromArgb(255, 2, 2, 2))
        If Use16BitColour Then AB = New SolidBrush(Color.FromArgb(11, 11, 11))
        Dim fn As String = titletext
        Dim MyFontFamily As New FontFamily(GameFont)
        'SizeF.width= maximum width of the text rectangle. 
        'SizeF.Height= maximum height of this text rectangle.
        Dim mytextlayout As System.Drawing.SizeF
        Dim myfont As Font
        ' Both branches give an 11-pixel bold font, so screen width and arcade mode don't change
        ' this sheet's size.
        If ArcadeMode = False AndAlso widthScreen > 640 Then
            myfont = New Font(MyFontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            myfont = New Font(MyFontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        SetAntiAlias(MyDraw)
        Dim g1 As String = "MMMMMM"
        'max size control will take up to draw text...not actual measure of text  
        mytextlayout = New System.Drawing.SizeF(800.0F, 400.0F)
        Dim textformat As New StringFormat()
        textformat.FormatFlags = System.Drawing.StringFormatFlags.DirectionRightToLeft
        Dim mysize As New SizeF()
        mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST) 'SL = Chars that fits in Area
        Dim tmpbmp2 As System.Drawing.Bitmap = Nothing
        Dim MG2 As System.Drawing.Graphics
        ' 20-pixel cells in 13 rows use only the top 260 pixels of the 500-pixel-high sheet.
        tmpbmp2 = New System.Drawing.Bitmap(740, 500)
        MG2 = Graphics.FromImage(tmpbmp2)
        Dim oBrush As New SolidBrush(Color.FromArgb(180, 180, 180))
        If Use16BitColour Then oBrush = New SolidBrush(Color.FromArgb(0, 0, 0))
        Dim DestinationArea As Rectangle
        DestinationArea.X = 0
        DestinationArea.Y = 0
        DestinationArea.Width = tmpbmp2.Width
        DestinationArea.Height = tmpbmp2.Height
        MG2.FillRectangle(oBrush, DestinationArea)
        ' Same scheme as the large dark sheet: key equals the grey 180 fill, with setckblack
        ' called in 16-bit mode.
        ck.ColorSpaceHighValue = Color.FromArgb(180, 180, 180).ToArgb
        ck.ColorSpaceLowValue = Color.FromArgb(180, 180, 180).ToArgb
        If Use16BitColour Then setckblack()
        SetAntiAlias(MG2)
        Dim Counter As Integer = 1
        Dim linewidth, xval, yval, charwidth As Integer
        Do
            g1 = Chr(Counter)
            textformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            'tmpType is a TEST Rect for ONE Character get the width with Clipping...
            mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST)
            charwidth = CInt(mysize.Width)
            textformat.FormatFlags = StringFormatFlags.DirectionVertical
            mysize = MyDraw.MeasureString(g1, myfont, mytextlayout, textformat, SL, ST)
            ' Cells here are 20 by 20; the frame starts one pixel in on both axes, is 2 pixels
            ' narrower than the measured width and 18 high, so 'A' (65, column 4, row 3) is drawn
            ' at 80,60 with its frame at 81,61.
            MG2.DrawString(Chr(Counter), myfont, AB, xval * 20, yval * 20)
            menutextframe7(Counter).X = xval * 20 + 1
            menutextframe7(Counter).Y = yval * 20 + 1
            menutextframe7(Counter).Width = charwidth - 2
            menutextframe7(Counter).Height = 18
            linewidth += charwidth
            xval += 1
            If xval = 20 Then
                xval = 0
                yval += 1
                linewidth = 0
            End If
            Counter += 1
        Loop Until Counter > 255
        description.Clear()
        ' As in the large sheet, the Graphics goes before the DC is released, and the Surface is
        ' made before the bitmap is disposed.
        MyDraw.Dispose()
        back.ReleaseDc(MyDC)
        description.Clear()
        surfaceblacksmallgamefont = New Surface(tmpbmp2, description, draw)
        surfaceblacksmallgamefont.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        MG2.Dispose()
        tmpbmp2.Dispose()
        MG2 = Nothing
        tmpbmp2 = Nothing
        AB.Dispose()
        MyFontFamily.Dispose()
        myfont.Dispose()
        AB = Nothing
        MyFontFamily = Nothing
        myfont = Nothing
    End Sub

    Sub CreateGameFont()
        ' White text AB over a black outline AC; in 16-bit mode the outline is 11,11,11 instead of
        ' pure black.
        Dim AB As SolidBrush = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
        Dim AC As SolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        If Use16BitColour Then AC = New SolidBrush(Color.FromArgb(11, 11, 11))
        Dim fn As String = titletext
        Dim MyFontFamily As New FontFamily(GameFont)
        Dim mytextlayout As System.Drawing.SizeF
        Dim myfont As Font
        ' And binds tighter than OrElse, so the larger base size is chosen when not in arcade mode
        ' with FontSizingExtra not -1, when not in arcade mode with width over 800, or in arcade
        ' mode with UseLargeFonts. Base sizes 14 or 12 are scaled by FontMultiply and rounded by
        ' CInt, so 14 times 1.5 gives 21.
        If ArcadeMode = False And FontSizingExtra <> -1 OrElse ArcadeMode = False And widthScreen > 800 OrElse ArcadeMode = True AndAlso UseLargeFonts = True Then
            myfont = New Font(MyFontFamily, CInt(14 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            myfont = New Font(MyFontFamily, CInt(12 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        ' FontSizeExtra steps the base to 18, 22 or 28 before scaling, the highest threshold
        ' passed winning.
        If FontSizeExtra > 0 Then myfont.Dispose() : myfont = New Font(MyFontFamily, CInt(18 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
        If FontSizeExtra > 5 Then myfont.Dispose() : myfont = New Font(MyFontFamily, CInt(22 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
        If FontSizeExtra > 14 Then myfont.Dispose() : myfont = New Font(MyFontFamily, CInt(28 * FontMultiply), FontStyle.Bold, GraphicsUnit.Pixel)
        Dim g1 As String = "MMMMMM"
        mytextlayout = New System.Drawing.SizeF(800.0F, 400.0F)
        Dim textformat As New StringFormat
        textformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
        ' cxt and Counter only receive the characters-fitted and lines-filled outputs of
        ' MeasureString; the loop itself is driven by BW.
        Dim cxt, BW As Integer
        cxt = 4
        Dim Counter As Integer = 1
        Dim linewidth, xval, yval, charwidth, charheight, pad As Integer
        Dim mysize As New SizeF
        Dim tmpbmp As Bitmap = Nothing
        ' 800 by 800 gives room for 13 rows of 38-pixel cells.
        tmpbmp = New Bitmap(800, 800)
        Dim MG As Graphics = Graphics.FromImage(tmpbmp)
        ' The fill 115,115,255 and the colour key share one value, so the background drops out on
        ' blits.
        Dim j3 As SolidBrush = New SolidBrush(Color.FromArgb(115, 115, 255))
        If Use16BitColour Then j3.Dispose() : j3 = New SolidBrush(Color.FromArgb(0, 0, 0))

        ck.ColorSpaceHighValue = Color.FromArgb(115, 115, 255).ToArgb
        ck.ColorSpaceLowValue = Color.FromArgb(115, 115, 255).ToArgb
        ' StrComp returns nonzero for any non-empty TextColor, so the inner check runs only when
        ' the key has text. The stored integer is then used as the ARGB value, since adding
        ' &H1000000 and -16777216 cancels out; -16711936 gives opaque green.
        If CBool(StrComp(iniReadString("GENERAL", "TextColor", ""), "")) = True Then
            'found textcolor
            If iniReadInteger("GENERAL", "TextColor", -1) <> -1 Then
                AB = New SolidBrush(Color.FromArgb(&H1000000 + iniReadInteger("GENERAL", "TextColor", -1) + -16777216))
                ' Outside 16-bit mode a custom colour moves the fill and key to 1,1,1, and
                ' AntiAliasFonts is cleared before SetAntiAlias runs below.
                If Use16BitColour = False Then
                    'black doesn't work in 16bit colour-future if black color=black go to 1,1,1
                    j3.Dispose()
                    j3 = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb
                End If
                AntiAliasFonts = False
            End If
        End If
        If CBool(StrComp(iniReadString("GENERAL", "OutlineColor", ""), "")) = True Then
            'found outlinecolor
            If iniReadInteger("GENERAL", "OutlineColor", -16777216) <> -16777216 Then
                AC = New SolidBrush(Color.FromArgb(&H1000000 + iniReadInteger("GENERAL", "OutlineColor", -16777216) + -16777216))
                If Use16BitColour = False Then
                    'black doesn't work in 16bit colour
                    j3.Dispose()
                    j3 = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb
                End If
                AntiAliasFonts = False
            End If
        End If
        Dim DestinationArea As Rectangle
        DestinationArea.X = 0
        DestinationArea.Y = 0
        DestinationArea.Width = tmpbmp.Width
        DestinationArea.Height = tmpbmp.Height
        ' The fill happens after both INI checks, so it uses whichever background j3 ended with.
        MG.FillRectangle(j3, DestinationArea)
        j3.Dispose()
        If Use16BitColour Then setckblack()
        ' pad shifts each frame one pixel right, except in arcade mode without large fonts.
        If ArcadeMode = True AndAlso UseLargeFonts = False Then pad = 0 Else pad = 1
        SetAntiAlias(MG)
        BW = 1
        Do
            ' Carriage return, line feed and space are measured as "----" instead of four copies
            ' of themselves.
            If BW = 13 Or BW = 10 Then
                g1 = "----"
            Else
                g1 = Chr(BW) & Chr(BW) & Chr(BW) & Chr(BW)
            End If
            If StrComp(Chr(BW), " ") = 0 Then 'spaces
                g1 = "----"
            End If
            textformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            'tmpType is a TEST Rect for ONE Character get the width with Clipping...
            mysize = MG.MeasureString(g1, myfont, mytextlayout, textformat, cxt, Counter)
            ' Width is the four-character measure divided by 3.9 rather than 4, leaving a little
            ' extra per glyph; a measure of 80 pixels gives 20.51, rounded to 21.
            charwidth = CInt(mysize.Width / 3.9)
            charheight = CInt(mysize.Height)
            textformat.FormatFlags = StringFormatFlags.DirectionVertical
            mysize = MG.MeasureString(g1, myfont, mytextlayout, textformat, cxt, Counter)
            ' With OutlineFonts the character is first stamped in AC at every offset within one
            ' pixel in each direction, repeats included, then drawn once in AB at the cell origin
            ' on top, leaving a one-pixel border.
            If OutlineFonts = True Then
                For xxx As Integer = -1 To 1
                    For YYY As Integer = -1 To 1
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 - xxx, yval * 38 - YYY)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 + xxx, yval * 38 + YYY)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 - xxx, yval * 38 + YYY)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 + xxx, yval * 38 - YYY)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 + xxx, yval * 38 + 1)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 - xxx, yval * 38 + 1)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 + 1, yval * 38 + YYY)
                        MG.DrawString(Chr(BW), myfont, AC, xval * 38 + 1, yval * 38 - YYY)
                    Next
                Next
            End If
            MG.DrawString(Chr(BW), myfont, AB, xval * 38, yval * 38)
            ' Cells are 38 by 38; the frame is as wide as the per-glyph estimate and 2 pixels
            ' shorter than the measured height.
            menutextframe3(BW).X = xval * 38 + pad
            menutextframe3(BW).Y = yval * 38
            menutextframe3(BW).Width = charwidth
            menutextframe3(BW).Height = charheight - 2
            linewidth += charwidth
            xval += 1
            If xval = 20 Then
                xval = 0
                yval += 1
                linewidth = 0
            End If
            BW += 1
        Loop Until BW > 255
        description.Clear()
        description.Clear()
        ' The surface takes ck as it stands after the INI and 16-bit adjustments; the bitmap is
        ' disposed only once the Surface exists.
        surfacegamefont = New Surface(tmpbmp, description, draw)
        surfacegamefont.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        MG.Dispose()
        tmpbmp.Dispose()
        MG = Nothing
        tmpbmp = Nothing
        AB.Dispose()
        AC.Dispose()
        MyFontFamily.Dispose()
        myfont.Dispose()
        AB = Nothing
        AC = Nothing
        MyFontFamily = Nothing
        myfont = Nothing
    End Sub


#End Region

End Class
