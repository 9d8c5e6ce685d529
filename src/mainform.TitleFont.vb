' Builds three bitmap-font sheets for title text with GDI+ and turns each into a DirectDraw
' surface with a source colour key, so that the glyphs can be blitted over other graphics with
' their background dropped. One bitmap is reused for each sheet in turn: it is filled with the key
' colour, one 64-character block is drawn onto it in an 8-column grid, and a surface is made from
' it. Each glyph's source rectangle is recorded in menutextframe2 under its character code. Font
' size, cell pitch and bitmap size come from the screen width, arcade mode, rotation, the size
' settings and the V2 theme.
Imports RalveRix.Utils
Imports System
Imports System.ComponentModel
Imports System.Management
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports RalveRix.Import
Imports RalveRix.Skin
Imports RalveRix.Update

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound

Imports AxMSVidCtlLib
Imports AxWMPLib
Imports SHDocVw
Imports WMPLib
Imports MSVidCtlLib
Imports VolControl

Partial Public Class mainform
    Inherits system.Windows.Forms.Form

#Region " Declares "

#End Region

#Region " Functions eg. Create GDI images which are converted into textures"

    ''' <summary>
    ''' Codes 1–64 go to surfacetitlefont1, 65–128 to surfacetitlefont2 and 129–192 to
    ''' surfacetitlefont3. Each pass resets the grid to the top left, so rectangles repeat across
    ''' sheets, and the code range alone tells a caller which surface to blit from. menutextframe2
    ''' must accept indexes up to 192.
    ''' </summary>
    Public Sub CreateTitleFont()

        Dim font As Font
        Dim size As SizeF
        Dim fontfamily As FontFamily
        Dim foreBrush As SolidBrush
        Dim backBrush As SolidBrush
        Dim fontspacing, fontcharacterwidth, spacediff As Integer

        ' These are the defaults: an opaque black outline and a translucent (alpha 140) near-white
        ' fill.
        backBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
        foreBrush = New SolidBrush(Color.FromArgb(140, 250, 250, 255))

        ' In 16-bit colour the text is drawn fully opaque.
        If Use16BitColour = True Then
            foreBrush = New SolidBrush(Color.FromArgb(180, 180, 255))
        End If

        ' This is kept just off pure black, because black is the 16-bit background fill and the
        ' outline must not match it.
        If Use16BitColour = True Then backBrush = New SolidBrush(Color.FromArgb(11, 11, 11))

        ' startpos is the horizontal cell pitch and rowheight the vertical one. With eight
        ' columns, 100 px gives an 800 px wide sheet.
        Dim startpos As Integer = 100
        Dim rowheight As Integer = 116

        Dim myString As String = titletext
        fontfamily = New FontFamily(TitleFont)

        size = New SizeF
        Dim mText As String = "MMMMMM"
        ' This is the layout box handed to every MeasureString call.
        Dim myRectF As New SizeF(800, 600)
        Dim myBrush As System.Drawing.Brush
        Dim myFontFormat As StringFormat
        myFontFormat = New StringFormat
        ' The sheet background is filled with this colour, and the colour key is set to exactly
        ' the same value, so background pixels are skipped when the surface is blitted.
        myBrush = New System.Drawing.SolidBrush(Color.FromArgb(78, 116, 249))
        If Use16BitColour = True Then myBrush = New System.Drawing.SolidBrush(Color.FromArgb(0, 0, 0))

        ck.ColorSpaceHighValue = Color.FromArgb(78, 116, 249).ToArgb
        ck.ColorSpaceLowValue = Color.FromArgb(78, 116, 249).ToArgb

        ' A stored TextColor replaces the fill brush. A value of -1, the read default, counts as
        ' no setting.
        If iniReadString("GENERAL", "TextColor", "") <> "" Then
            If iniReadInteger("GENERAL", "TextColor", -1) <> -1 Then

                ' The two constants cancel, so the integer is used unchanged as a packed ARGB
                ' value, alpha byte included. For example, a stored value of &HFFFF0000 gives
                ' opaque red.
                foreBrush = New SolidBrush(Color.FromArgb(&H1000000 + iniReadInteger("GENERAL", "TextColor", -1) + -&H1000000))

                ' In 32-bit mode, both the background and the key move to (1,1,1) whenever a
                ' custom colour is set, so that the text colour does not accidentally match the
                ' key.
                If Use16BitColour = False Then
                    myBrush = New System.Drawing.SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb
                End If

                ' AntiAliasFonts is cleared whenever a custom text or outline colour is applied.
                AntiAliasFonts = False

            End If
        End If

        If iniReadString("GENERAL", "OutlineColor", "") <> "" Then
            ' The sentinel here is opaque black, the same as the default outline, so storing black
            ' leaves the settings untouched.
            If iniReadInteger("GENERAL", "OutlineColor", &HFF000000) <> &HFF000000 Then

                backBrush = New SolidBrush(Color.FromArgb(&H1000000 + iniReadInteger("GENERAL", "OutlineColor", &HFF000000) + -&H1000000))

                If Use16BitColour = False Then
                    myBrush = New System.Drawing.SolidBrush(Color.FromArgb(1, 1, 1))
                    ck.ColorSpaceHighValue = Color.FromArgb(1, 1, 1).ToArgb
                    ck.ColorSpaceLowValue = Color.FromArgb(1, 1, 1).ToArgb
                End If

                AntiAliasFonts = False

            End If
        End If

        description.Clear()

        Dim tempadj As Integer = 0
        ' A rotated display uses a font 6 px smaller at every size step below.
        If RotatedPlus90 = True Then tempadj = 6

        ' This chooses the base size: 56 px with wide spacing outside arcade mode when
        ' FontSizingExtra is set or the screen is wider than 800, otherwise 38 px with narrow
        ' spacing.
        If (ArcadeMode = False And FontSizingExtra <> -1) OrElse (ArcadeMode = False And widthScreen > 800) Then
            fontspacing = 14
            fontcharacterwidth = 10
            spacediff = 3
            font = New Font(fontfamily, CSng(56 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            fontspacing = 7
            fontcharacterwidth = 5
            spacediff = 2
            font = New Font(fontfamily, CSng(38 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
        End If

        ' The three FontSizeExtra checks run in order, and each later match overrides the earlier
        ' ones. For example, a value of 10 outside arcade mode gives 72 px and rowheight 124. The
        ' same value with rotation gives 66 px.
        If FontSizeExtra > 0 Then

            If ArcadeMode = False Then
                fontspacing = 14
                fontcharacterwidth = 10
                spacediff = 3
                font = New Font(fontfamily, CSng(58 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            Else
                fontspacing = 7
                fontcharacterwidth = 5
                spacediff = 2
                font = New Font(fontfamily, CSng(40 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            End If

        End If

        If FontSizeExtra > 5 Then

            If ArcadeMode = False Then
                fontspacing = 14
                fontcharacterwidth = 10
                spacediff = 3
                rowheight = 124
                font = New Font(fontfamily, CSng(72 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            Else
                fontspacing = 7
                fontcharacterwidth = 5
                spacediff = 2
                font = New Font(fontfamily, CSng(44 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            End If

        End If

        ' Above 14, the font reaches 88 px and the row pitch 144 outside arcade mode. Arcade mode
        ' stays at 44 px.
        If FontSizeExtra > 14 Then

            If ArcadeMode = False Then
                fontspacing = 14
                fontcharacterwidth = 10
                spacediff = 3
                rowheight = 144
                font = New Font(fontfamily, CSng(88 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            Else
                fontspacing = 7
                fontcharacterwidth = 5
                spacediff = 2
                font = New Font(fontfamily, CSng(44 - tempadj), FontStyle.Bold, GraphicsUnit.Pixel)
            End If

        End If

        Dim vBmp As Bitmap
        Dim gr As Graphics

        Dim rec As Rectangle
        myFontFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft

        Dim cpf As Integer
        Dim lf As Integer


        If IsV2Theme = False Then
            ' For screens narrower than 1024, the cell pitch is fixed at 78×84 whatever the size
            ' steps chose. After the +2 below, eight rows take 688 px and eight columns 624 px,
            ' which fits the 800×800 sheet.
            If widthScreen < 1024 Then
                If FontSizingExtra <> 0 Then
                    vBmp = New Bitmap(800, 996)
                Else
                    vBmp = New Bitmap(800, 800)
                End If
                startpos = 78
                rowheight = 84
            ElseIf widthScreen < 1030 Then
                vBmp = New Bitmap(912, 1264)
            Else
                vBmp = New Bitmap(1152, 1516)
            End If
        Else
            ' A V2 theme overrides the font size with its own value, but keeps the row pitch
            ' chosen above.
            font = New Font(fontfamily, ThemePositions.TitleFontSize, FontStyle.Bold, GraphicsUnit.Pixel)

            ' The small sheet is used only when eight rows fit in 996 px. For example, rowheight
            ' 116 gives 118 × 8 = 944, which fits, while 124 gives 126 × 8 = 1008, which needs the
            ' large sheet.
            If ThemePositions.TitleFontSize < 59 AndAlso (rowheight + 2) * 8 <= 996 Then
                vBmp = New Bitmap(800, 996)
            Else
                vBmp = New Bitmap(1152, 1516)
            End If

            ' This is the left offset applied to each recorded rectangle. A 56 px font gives 10.
            fontcharacterwidth = ThemePositions.TitleFontSize / 5.6
        End If


        ' Two pixels of gap are added between rows. Glyphs are drawn at y*rowheight+1, and
        ' rectangles are rowheight-1 high.
        rowheight = rowheight + 2
        gr = Graphics.FromImage(vBmp)

        size = gr.MeasureString(mText, font, myRectF, myFontFormat, cpf, lf)

        Dim x, y, z As Integer
        Dim charwidth As Integer

        rec.X = 0
        rec.Y = 0
        rec.Width = vBmp.Width
        rec.Height = vBmp.Height
        ' The sheet is flooded with the key colour so that everything except the glyphs becomes
        ' transparent.
        gr.FillRectangle(myBrush, rec)
        If Use16BitColour = True Then setckblack()

        '//////////////////////////////////////////////////////////////////////
        x = 0 : y = 0
        z = 0
        SetAntiAlias(gr)
        Dim ll As Integer
        ' Each glyph goes to cell (x, y). The column wraps after 8, so 64 codes fill 8 rows. For
        ' example, code 20 is the 20th glyph: x = 3, y = 2, drawn at (3*startpos, 2*rowheight+1).
        For ll = 1 To 64


            ' Codes 10 and 13 are line breaks to GDI+, so a dash string is measured in their
            ' place.
            If ll = 13 Or ll = 10 Then
                myString = "----"

            Else
                myString = Chr(ll) & Chr(ll) & Chr(ll) & Chr(ll)
            End If

            myFontFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)
            ' Four copies are measured and divided by 3.9 rather than 4, which leaves a little
            ' padding. For example, a 156 px measurement gives a width of 40 after conversion to
            ' Integer.
            charwidth = size.Width / 3.9

            myFontFormat.FormatFlags = StringFormatFlags.DirectionVertical

            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)
            Dim charheight As Integer = size.Height

            ' Copies of the glyph are drawn in the outline colour at offsets of up to one pixel
            ' around the cell position. The glyph is then drawn on top, which leaves a border
            ' about one pixel wide, slightly heavier towards the lower right.
            If OutlineFonts = True Then
                'this is the outline
                Dim outlinex, outliney As Integer
                For outlinex = -1 To 1
                    For outliney = -1 To 1
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + outlinex, (y * rowheight) + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) - outlinex, y * rowheight + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 - outliney)
                    Next
                Next
            End If
            gr.DrawString(Chr(ll), font, foreBrush, x * startpos, y * rowheight + 1)

            ' The rectangle starts fontcharacterwidth to the right of the draw point, is charwidth
            ' wide, and spans the full row height.
            menutextframe2(ll).X = x * startpos + fontcharacterwidth
            menutextframe2(ll).Y = y * rowheight + 1
            menutextframe2(ll).Width = Int(charwidth)
            menutextframe2(ll).Height = rowheight - 1

            z = z + Int(charwidth) - spacediff
            x = x + 1
            If x = 8 Then
                x = 0
                y = y + 1
                z = 0
            End If
        Next

        description.Clear()
        ' Any failure here is swallowed. If the Surface constructor throws, the field keeps its
        ' previous value. If SetColorKey throws, the surface has no colour key.
        Try
            ' description is cleared before each surface is created, so no settings carry over
            ' from an earlier use.
            surfacetitlefont1 = New Surface(vBmp, description, draw)
            surfacetitlefont1.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Catch
        End Try

        ' The shared bitmap is refilled with the key colour so that the previous block's glyphs do
        ' not show through on the next sheet.
        rec.X = 0
        rec.Y = 0
        rec.Width = vBmp.Width
        rec.Height = vBmp.Height
        gr.FillRectangle(myBrush, rec)

        '///////////////////////////////////////////////////////////////////////////////////

        'these are the capitals on 2nd surface.
        x = 0 : y = 0
        SetAntiAlias(gr)
        ' The second sheet holds codes 65–128, laid out in the same grid from cell (0,0).
        For ll = 65 To 128

            If ll = 13 Or ll = 10 Then
                myString = "----"

            Else
                myString = Chr(ll) & Chr(ll) & Chr(ll) & Chr(ll)
            End If

            myFontFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)
            charwidth = size.Width / 3.9

            myFontFormat.FormatFlags = StringFormatFlags.DirectionVertical

            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)
            Dim charheight As Integer = size.Height

            If OutlineFonts Then
                'this is the outline
                Dim outlinex, outliney As Integer
                For outlinex = -1 To 1
                    For outliney = -1 To 1
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + outlinex, (y * rowheight) + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) - outlinex, y * rowheight + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 - outliney)
                    Next
                Next
            End If
            gr.DrawString(Chr(ll), font, foreBrush, x * startpos, y * rowheight + 1)
            menutextframe2(ll).X = x * startpos + fontcharacterwidth
            menutextframe2(ll).Y = y * rowheight + 1
            menutextframe2(ll).Width = Int(charwidth)
            menutextframe2(ll).Height = rowheight - 1
            z = z + Int(charwidth) - spacediff
            x = x + 1
            If x = 8 Then
                x = 0
                y = y + 1
                z = 0
            End If
        Next


        description.Clear()

        Try
            surfacetitlefont2 = New Surface(vBmp, description, draw)
            surfacetitlefont2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Catch

        End Try

        rec.X = 0
        rec.Y = 0
        rec.Width = vBmp.Width
        rec.Height = vBmp.Height
        gr.FillRectangle(myBrush, rec)

        '////////////////////////////////////////////////////////////

        x = 0 : y = 0
        SetAntiAlias(gr)
        ' The third sheet holds codes 129–192.
        For ll = 129 To 192

            If ll = 13 Or ll = 10 Then
                myString = "----"

            Else
                myString = Chr(ll) & Chr(ll) & Chr(ll) & Chr(ll)
            End If

            myFontFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft
            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)
            charwidth = size.Width / 3.9
            myFontFormat.FormatFlags = StringFormatFlags.DirectionVertical

            size = gr.MeasureString(myString, font, myRectF, myFontFormat, cpf, lf)

            If OutlineFonts Then
                'this is the outline
                Dim outlinex, outliney As Integer
                For outlinex = -1 To 1
                    For outliney = -1 To 1
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos - outlinex, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, x * startpos + outlinex, y * rowheight + 1 - outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + outlinex, (y * rowheight) + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) - outlinex, y * rowheight + 1 + 1)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 + outliney)
                        gr.DrawString(Chr(ll), font, backBrush, (x * startpos) + 1, y * rowheight + 1 - outliney)
                    Next
                Next
            End If
            gr.DrawString(Chr(ll), font, foreBrush, x * startpos, y * rowheight + 1)
            menutextframe2(ll).X = x * startpos + fontcharacterwidth
            menutextframe2(ll).Y = y * rowheight + 1
            menutextframe2(ll).Width = Int(charwidth)
            menutextframe2(ll).Height = rowheight - 1
            z = z + Int(charwidth) - spacediff
            x = x + 1
            If x = 8 Then
                x = 0
                y = y + 1
                z = 0
            End If
        Next

        description.Clear()


        Try
            surfacetitlefont3 = New Surface(vBmp, description, draw)
            surfacetitlefont3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
        Catch

        End Try

        ' The GDI+ objects created above are released here. gr is disposed before the bitmap it
        ' draws on.
        gr.Dispose()
        vBmp.Dispose()
        font.Dispose()
        fontfamily.Dispose()
        foreBrush.Dispose()
        backBrush.Dispose()
        myBrush.Dispose()
        myFontFormat.Dispose()
    End Sub

#End Region


End Class
