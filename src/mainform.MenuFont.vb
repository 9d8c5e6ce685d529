' Builds two bitmap-font atlases, one for menu text and one for faded game text. Each routine
' draws characters 1 to 255 with GDI+ onto an 800 by 800 bitmap in a 20-column grid and records
' each glyph's rectangle in menutextframe or menutextframe4. It then turns the bitmap into a
' DirectDraw surface whose fill colour is a source colour key. A Graphics on the back surface's
' device context is used only for measuring, and that DC is held from the start of each routine
' until just before the new surface is created. Font size follows ArcadeMode, UseLargeFonts,
' FontSizingExtra, widthScreen, FontSizeExtra and FontMultiply, while the ini settings TextColor
' and OutlineColor override colours and, outside 16-bit mode, move the key colour to (1,1,1).
Option Strict Off
Option Explicit On 

Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Standard Stuff "

    'Common Variables
#End Region

    'Variables for this module ONLY

    Sub CreateMenuFont()

        ' The back surface's device context is held from here until ReleaseDc; both the normal end
        ' and the missing-font path release it.
        MyDC = back.GetDc()

        ' MyDraw only measures strings; glyphs are drawn onto the bitmap through f.
        MyDraw = Graphics.FromHdc(MyDC)

        Dim mygamefont As Font

        Dim i As Integer

        Dim myfontboxarray As Rectangle

        Dim myx As Integer
        Dim myupdowny As Integer

        Dim z As Integer
        Dim mysolidarray As SolidBrush

        Dim fontarrayerror As Boolean = False
        Dim mystrwidth As Integer
        Dim mystrheight As Integer
        Dim mytext As String
        Dim myarraybox As Bitmap
        Dim f As Graphics
        Dim myfontname As FontFamily
        Dim mysizeextra As Double
        Dim myfontframeoffset As Integer
        Dim myformat As StringFormat
        Dim mysolidblack As SolidBrush = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
        Dim myoutline As SolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        If Use16BitColour = True Then myoutline = New SolidBrush(Color.FromArgb(11, 11, 11))

        Dim title As String = titletext
        mysizeextra = 0
        ' The negative extra is subtracted below, so rotated screens get 1.5 px more before
        ' scaling: with FontMultiply 1, 18 becomes CInt(19.5) = 20 and 14 becomes CInt(15.5) = 16,
        ' since CInt rounds halves to even.
        If RotatedPlus90 = True Then
            mysizeextra = -1.5
        End If

        Try
            myfontname = New FontFamily(GameFont)
            ' The larger base is used outside arcade mode when FontSizingExtra is set or the
            ' screen is wider than 800, or in arcade mode with UseLargeFonts; it is 18 (frame
            ' offset 3), or 14 (offset 1) when rotated. The style argument 1 is FontStyle.Bold.
            If (ArcadeMode = False And FontSizingExtra <> -1) Or (ArcadeMode = False And widthScreen > 800) Or (ArcadeMode = True And UseLargeFonts = True) Then
                If RotatedPlus90 <> True Then
                    mygamefont = New Font(myfontname, CInt((18 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                    myfontframeoffset = 3
                Else
                    mygamefont = New Font(myfontname, CInt((14 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                    myfontframeoffset = 1
                End If
            Else
                mygamefont = New Font(myfontname, CInt((14 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                myfontframeoffset = 1
            End If
            ' The FontSizeExtra checks run in rising order, so the last match wins: 10 gives base
            ' 26 and 20 gives 30, each with a frame offset of 3, replacing the size picked above.
            If FontSizeExtra > 0 Then
                mygamefont = New Font(myfontname, CInt((20 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                myfontframeoffset = 3
            End If
            If FontSizeExtra > 5 Then ' big font
                mygamefont = New Font(myfontname, CInt((26 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                myfontframeoffset = 3
            End If
            If FontSizeExtra > 14 Then ' big font
                mygamefont = New Font(myfontname, CInt((30 - mysizeextra) * FontMultiply), 1, GraphicsUnit.Pixel)
                myfontframeoffset = 3
            End If
        Catch ex As Exception
            ' Any failure here, such as a GameFont family that is not installed, is only flagged
            ' and handled after the block.
            fontarrayerror = True
        End Try


        ' The measuring Graphics and the back DC are released before Err.Raise(2), so the error
        ' reaching the caller does not leave the back surface held.
        If fontarrayerror = True Then
            Log("Error: Font " & GameFont & " does not exist")
            MyDraw.Dispose()
            back.ReleaseDc(MyDC)
            Err.Raise(2)
        End If

        mytext = "MMMMMM"
        Dim stringboundry As SizeF
        stringboundry.Height = 400
        stringboundry.Width = 800
        myformat = New StringFormat
        myformat.FormatFlags = StringFormatFlags.DirectionRightToLeft


        Dim mysizef As SizeF = New SizeF
        mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)


        myarraybox = Nothing
        ' 20 cells of 36 px across (720) and 13 rows of 40 px down (520) hold all 255 characters.
        myarraybox = New Bitmap(800, 800)
        f = Graphics.FromImage(myarraybox)
        ' The fill colour is also the source colour key, so untouched background is transparent
        ' when the surface is blitted; in 16-bit mode the fill is black instead and setckblack()
        ' is called after the fill.
        mysolidarray = New SolidBrush(Color.FromArgb(84, 84, 255))
        If Use16BitColour = True Then mysolidarray = New SolidBrush(Color.FromArgb(0, 0, 0))
        ck.ColorSpaceHighValue = Color.FromArgb(84, 84, 255).ToArgb()
        ck.ColorSpaceLowValue = Color.FromArgb(84, 84, 255).ToArgb()

        ' TextColor is a signed ARGB integer; adding and subtracting 16777216 leaves it unchanged,
        ' and -1 (0xFFFFFFFF, the default opaque white) means no override.
        If iniReadString("GENERAL", "TextColor", "") <> "" Then
            If iniReadInteger("GENERAL", "TextColor", -1) <> -1 Then
                mysolidblack = New SolidBrush(Color.FromArgb(16777216 + iniReadInteger("GENERAL", "TextColor", -1) - 16777216))
                If Use16BitColour = False Then
                    mysolidarray = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb()
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb()
                End If
                ' Antialiasing is switched off before SetAntiAlias(f) runs below.
                AntiAliasFonts = False
            End If
        End If

        If iniReadString("GENERAL", "OutlineColor", "") <> "" Then
            ' The default -16777216 is 0xFF000000, opaque black, the colour the outline brush
            ' already has, so only other values replace it.
            If iniReadInteger("GENERAL", "OutlineColor", -16777216) <> -16777216 Then
                myoutline = New SolidBrush(Color.FromArgb(16777216 + iniReadInteger("GENERAL", "OutlineColor", -16777216) - 16777216))
                If Use16BitColour = False Then
                    mysolidarray = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb()
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb()
                End If
                AntiAliasFonts = False
            End If
        End If


        myfontboxarray.X = 0
        myfontboxarray.Y = 0

        myfontboxarray.Width = myarraybox.Width
        myfontboxarray.Height = myarraybox.Height

        f.FillRectangle(mysolidarray, myfontboxarray)

        If Use16BitColour = True Then setckblack()

        SetAntiAlias(f)

        ' Character i sits in column (i-1) mod 20 and row (i-1)\20, so 'A' (65) lands in column 4,
        ' row 3, drawn at (144, 120).
        For i = 1 To 255
            'Work out the correct font size etc
            If i = 13 Or i = 10 Then
                ' CR and LF are measured as four hyphens; only the measurement uses mytext, and
                ' the drawn glyph is still Chr(i).
                mytext = "----"
            Else
                mytext = (Chr(i) & Chr(i) & Chr(i) & Chr(i))
            End If
            myformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)
            ' Four copies are measured and divided by 3.9 rather than 4, giving a cell slightly
            ' wider than one glyph: a 100 px measure gives CInt(25.64) = 26.
            Dim myfontwidth As Integer = CInt(mysizef.Width / 3.9)
            myformat.FormatFlags = StringFormatFlags.DirectionVertical
            mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)

            If OutlineFonts = True Then
                ' The nine (x, y) pairs with eight draws each repaint the glyph in the outline
                ' colour at every offset from -1 to 1 on both axes, 72 draws per character,
                ' leaving a one-pixel border around the main glyph.
                For y As Integer = -1 To 1
                    For x As Integer = -1 To 1
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) - y, (z * 40) - x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) + y, (z * 40) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) - y, (z * 40) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) + y, (z * 40) - x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) + y, (z * 40) + 1)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) - y, (z * 40) + 1)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) + 1, (z * 40) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 36) + 1, (z * 40) - x)
                    Next x
                Next y
            End If
            ' Drawn last so the text colour sits on top of the outline.
            f.DrawString(Chr(i), mygamefont, mysolidblack, (myupdowny * 36), (z * 40))
            ' The frame records where character i sits on the atlas: X is moved right by the frame
            ' offset (3 or 1), and Height 39 stays one pixel inside the 40 px row pitch.
            menutextframe(i).X = ((myupdowny * 36) + myfontframeoffset)
            menutextframe(i).Y = (z * 40)
            menutextframe(i).Width = Int(myfontwidth)
            menutextframe(i).Height = 39
            myx += myfontwidth - myfontframeoffset
            myupdowny += 1
            ' After 20 cells the column resets and z moves down one row.
            If myupdowny = 20 Then
                myupdowny = 0
                z += 1
                myx = 0
            End If
        Next



        ' description is shared form state, cleared so no fields from earlier use reach the new
        ' surface.
        description.Clear()
        ' The back DC is returned before the new surface is created from the bitmap.
        MyDraw.Dispose()
        back.ReleaseDc(MyDC)

        description.Clear()

        surfacemenufont = New Surface(myarraybox, description, draw)
        ' SourceDraw keying with ck makes pixels in the fill colour transparent when this surface
        ' is the blit source.
        surfacemenufont.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        ' The GDI+ objects are disposed only after the surface has been built from myarraybox.
        f.Dispose()
        myarraybox.Dispose()
        mysolidarray.Dispose()
        mysolidblack.Dispose()
        myoutline.Dispose()
        myfontname.Dispose()
        mygamefont.Dispose()

    End Sub

    ''' <summary>
    ''' Follows the same steps as CreateMenuFont but fills surfacegamefontfaded and menutextframe4,
    ''' with smaller fonts, translucent text, a different key colour and a 38 px pitch on both axes.
    ''' </summary>
    Sub CreateGameFontFaded()

        ' The DC is held from here until ReleaseDc below.
        MyDC = back.GetDc()

        MyDraw = Graphics.FromHdc(MyDC)

        Dim mygamefont As Font

        Dim i As Integer

        Dim myfontboxarray As Rectangle

        Dim myx As Integer
        Dim myupdowny As Integer

        Dim z As Integer
        Dim mysolidarray As SolidBrush

        Dim mystrwidth As Integer
        Dim mystrheight As Integer
        Dim mytext As String
        Dim myarraybox As Bitmap
        Dim f As Graphics
        Dim myfontname As FontFamily
        Dim myfontX As Integer

        Dim myformat As StringFormat
        ' Alpha 190 makes the default text translucent white, while the outline stays opaque.
        Dim mysolid4 As SolidBrush = New SolidBrush(Color.FromArgb(190, 255, 255, 255))
        Dim myoutline As SolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        If Use16BitColour = True Then myoutline = New SolidBrush(Color.FromArgb(11, 11, 11))

        Dim title As String = titletext
        myfontname = New FontFamily(GameFont)

        ' Same conditions as CreateMenuFont with bases 14 or 12, then 18, 22 and 28, and no
        ' rotation adjustment: with FontMultiply 1.5 and FontSizeExtra 10 the size is CInt(33) =
        ' 33 px.
        If (ArcadeMode = False And FontSizingExtra <> -1) Or (ArcadeMode = False And widthScreen > 800) Or (ArcadeMode = True And UseLargeFonts = True) Then
            mygamefont = New Font(myfontname, CInt(14 * FontMultiply), 1, GraphicsUnit.Pixel)
        Else
            mygamefont = New Font(myfontname, CInt(12 * FontMultiply), 1, GraphicsUnit.Pixel)
        End If
        If FontSizeExtra > 0 Then
            mygamefont = New Font(myfontname, CInt(18 * FontMultiply), 1, GraphicsUnit.Pixel)
        End If
        If FontSizeExtra > 5 Then
            mygamefont = New Font(myfontname, CInt(22 * FontMultiply), 1, GraphicsUnit.Pixel)
        End If
        If FontSizeExtra > 14 Then
            mygamefont = New Font(myfontname, CInt(28 * FontMultiply), 1, GraphicsUnit.Pixel)
        End If

        ' myfontX moves each frame's X right by one pixel, except in arcade mode without large
        ' fonts.
        If ArcadeMode = True And UseLargeFonts = False Then
            myfontX = 0
        Else
            myfontX = 1
        End If

        mytext = "MMMMMM"
        Dim stringboundry As SizeF
        stringboundry.Height = 400
        stringboundry.Width = 800
        myformat = New StringFormat
        myformat.FormatFlags = StringFormatFlags.DirectionRightToLeft

        Dim mysizef As SizeF = New SizeF
        mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)


        myarraybox = Nothing
        ' At 38 px pitch the 20 columns span 760 px and the 13 rows 494 px, inside the bitmap.
        myarraybox = New Bitmap(800, 800)
        f = Graphics.FromImage(myarraybox)
        ' (115,115,255) is both fill and key colour; in 16-bit mode the fill is black and
        ' setckblack() runs after the fill.
        mysolidarray = New SolidBrush(Color.FromArgb(115, 115, 255))

        If Use16BitColour = True Then mysolidarray = New SolidBrush(Color.FromArgb(0, 0, 0))
        ck.ColorSpaceHighValue = Color.FromArgb(115, 115, 255).ToArgb()
        ck.ColorSpaceLowValue = Color.FromArgb(115, 115, 255).ToArgb()

        If iniReadString("GENERAL", "TextColor", "") <> "" Then
            If iniReadInteger("GENERAL", "TextColor", -1) <> -1 Then
                ' The faded text keeps the setting's colour with its alpha lowered by 85, but not
                ' below 0; 0xFF000000 becomes 0xAA000000.
                Dim fadedtextcolor As Color = Color.FromArgb(iniReadInteger("GENERAL", "TextColor", -1))
                mysolid4 = New SolidBrush(Color.FromArgb(Math.Max(0, CInt(fadedtextcolor.A) - 85), fadedtextcolor))
                If Use16BitColour = False Then
                    mysolidarray = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb()
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb()
                End If
                AntiAliasFonts = False
            End If
        End If

        If iniReadString("GENERAL", "OutlineColor", "") <> "" Then
            ' As in CreateMenuFont, -16777216 is opaque black, the outline brush's existing
            ' colour, so only other values replace it.
            If iniReadInteger("GENERAL", "OutlineColor", -16777216) <> -16777216 Then
                myoutline = New SolidBrush(Color.FromArgb(16777216 + iniReadInteger("GENERAL", "OutlineColor", -16777216) - 16777216))
                If Use16BitColour = False Then
                    mysolidarray = New SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb()
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb()
                End If
                AntiAliasFonts = False
            End If
        End If

        myfontboxarray.X = 0
        myfontboxarray.Y = 0

        myfontboxarray.Width = myarraybox.Width
        myfontboxarray.Height = myarraybox.Height

        f.FillRectangle(mysolidarray, myfontboxarray)

        If Use16BitColour = True Then setckblack()
        SetAntiAlias(f)
        ' Character i sits in column (i-1) mod 20 and row (i-1)\20, so 'A' (65) is drawn at (152,
        ' 114).
        For i = 1 To 255

            If i = 13 Or i = 10 Then
                mytext = ("----")
            Else
                mytext = (Chr(i) & Chr(i) & Chr(i) & Chr(i))
            End If
            ' Space is measured as hyphens too, so its cell width comes from hyphen width rather
            ' than the blank glyph.
            If Chr(i) = " " Then mytext = "----"
            myformat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)
            Dim myfontwidth As Integer = CInt(mysizef.Width / 3.9)
            ' Unlike the menu font, the frame height is the measured height of the four-character
            ' string, taken before the vertical measure replaces mysizef.
            Dim myfontheight2 As Integer = CInt(mysizef.Height)
            myformat.FormatFlags = StringFormatFlags.DirectionVertical
            mysizef = MyDraw.MeasureString(mytext, mygamefont, stringboundry, myformat, mystrwidth, mystrheight)
            ' The same nine-pair, 72-draw outline pass as CreateMenuFont, placed on the 38 px
            ' grid.
            If OutlineFonts = True Then
                For y As Integer = -1 To 1
                    For x As Integer = -1 To 1
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) - y, (z * 38) - x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) + y, (z * 38) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) - y, (z * 38) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) + y, (z * 38) - x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) + y, (z * 38) + 1)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) - y, (z * 38) + 1)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) + 1, (z * 38) + x)
                        f.DrawString(Chr(i), mygamefont, myoutline, (myupdowny * 38) + 1, (z * 38) - x)
                    Next x
                Next y
            End If
            f.DrawString(Chr(i), mygamefont, mysolid4, (myupdowny * 38), (z * 38))
            ' 'A' gets X = 152 + myfontX and Y = 114.
            menutextframe4(i).X = (myupdowny * 38) + myfontX
            menutextframe4(i).Y = (z * 38)
            menutextframe4(i).Width = myfontwidth
            menutextframe4(i).Height = myfontheight2
            myx += myfontwidth - myfontX
            myupdowny += 1
            If myupdowny = 20 Then
                myupdowny = 0
                z += 1
                myx = 0
            End If

        Next


        ' The DC is released and description cleared before the surface is built, as in
        ' CreateMenuFont.
        description.Clear()
        MyDraw.Dispose()
        back.ReleaseDc(MyDC)

        description.Clear()

        surfacegamefontfaded = New Surface(myarraybox, description, draw)
        ' Source colour keying with ck makes the (115,115,255) or (1,1,1) background transparent
        ' when blitting.
        surfacegamefontfaded.SetColorKey(ColorKeyFlags.SourceDraw, ck)

        ' Disposal happens only after the surface has been created from myarraybox.
        f.Dispose()
        myarraybox.Dispose()
        f = Nothing
        myarraybox = Nothing

        mysolid4.Dispose()
        myoutline.Dispose()
        myfontname.Dispose()
        mygamefont.Dispose()
        mysolid4 = Nothing
        myoutline = Nothing
        myfontname = Nothing
        mygamefont = Nothing

    End Sub

End Class
