' Draws the game list rows onto the back surface, starting with entry starttop: a background or
' animated highlight frame, an optional icon and the entry text for each row, then a position
' header and page arrows. Row geometry comes from ThemePositions when IsV2Theme is set, and
' otherwise from the screen size, font and arcade settings. It is scaled by lscale, so the list
' slides into place as the scale grows. The method also handles the page-arrow mouse input by
' reading the cursor itself. It writes module-level state as it goes: PageSize, BotGlistY,
' SpeakOutRect, gamelistscale, selectedgame and oldupdownover, plus KeyPressStatus, timeformouse
' and CountTimer on an arrow click.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports AVGA
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Security
Imports Microsoft.Win32
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Net.Sockets
Imports Microsoft.DirectX.DirectDraw
Imports RalveRix.Utility

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' starttop is the gamelist index drawn in the first row. current is the index that gets the
    ''' animated selected frame, but only while HorizMenuSelected is 2 and the menu has finished
    ''' animating.
    ''' </summary>
    Public Sub displaygamelist(ByVal starttop As Integer, ByVal current As Integer)
        Dim currentY As Integer
        Dim listpos As Integer
        Dim pagesizex As Integer
        Dim mouseover As Boolean

        ' When DoAlphaAni is on and gamestage is 16, the list is forced to full scale. Otherwise
        ' lscale drives horizontal position and width, and lscale2 divides the vertical spacing
        ' when TransitionType is 1.
        If DoAlphaAni And gamestage = 16 Then
            lscale = 1
            lscale2 = 1
        Else
            lscale = LeftMenuScale
            lscale2 = LeftMenuScale2

        End If

        If lscale < 0.01 Then Return

        If Dontredraw Then
            Exit Sub
        End If
        ' SpeakOutRect is cleared before any row is drawn, so a Width of 0 afterwards means no
        ' visible row matched the current song. It also stays cleared if one of the later early
        ' exits fires.
        SpeakOutRect.Width = 0

        ' When DoneMenuAniRight is set, list types 30 and 50 (current or previous) draw nothing. A
        ' previous type of 50 stops drawing in every case.
        If GameListType = 30 Then
            If DoneMenuAniRight Then
                Exit Sub
            End If
        End If
        If GameListType = 50 OrElse GameListTypeOld = 50 Then
            If DoneMenuAniRight Then
                Exit Sub
            End If
        End If
        If GameListTypeOld = 50 Then
            Exit Sub
        End If

        ' Stores the scale actually used for this frame.
        gamelistscale = lscale


        ' YPos and YOFF are bottom margins. The loop condition uses YPos, and the per-row fit test
        ' uses YPos - YOFF. The arcade values only survive in small-font arcade mode, because the
        ' large-font branch further down resets them to 24 and 0.
        Dim YPos As Integer
        Dim YOFF As Integer
        If Not ArcadeMode Then
            YPos = 24
            YOFF = 0
        Else
            YPos = 14
            YOFF = 13
            If heightScreen = 264 Then
                YOFF = 15
                YPos = 3
            End If
        End If

        ' For V2 themes, X = List.X * (2 - lscale): with List.X = 400 it is 400 at lscale 1 and
        ' 600 at 0.5. Otherwise, with widthScreen 800 and plusw 0, Abs(250 - 800) = 550, giving X
        ' = 250 at lscale 1 and 525 at 0.5. Either way, the list moves in from the right as lscale
        ' grows.
        If IsV2Theme Then
            desrect22.X = ThemePositions.List.X + ((ThemePositions.List.X - ThemePositions.List.X * lscale))
        Else
            desrect22.X = Int(widthScreen - Math.Abs(250 + plusw - widthScreen) * lscale)
        End If
        ' Without arcade mode, the list starts lower on taller screens: 160, then 220 above 800
        ' total pixels, then 280 above 1000.
        If Not ArcadeMode Then
            desrect22.Y = 160
            If heightScreen + heightscreenextra > 800 Then
                desrect22.Y = desrect22.Y + 60
            End If
            If heightScreen + heightscreenextra > 1000 Then
                desrect22.Y = desrect22.Y + 60
            End If
        Else
            desrect22.Y = 56
            If UseLargeFonts Then
                desrect22.Y = desrect22.Y + 7
            End If
            If DisplayTitle Then
                desrect22.Y = desrect22.Y + 48
            End If
            If DisplayTitle Then
                desrect22.Y = desrect22.Y + FontSizeExtra * 2
            End If

        End If

        ' V2 themes ignore the computed top and use the theme's list position.
        If IsV2Theme Then
            desrect22.Y = ThemePositions.List.Y
        End If
        ' currentY advances by unscaled row steps. desrect22.Y may be stretched by 1 / lscale2, so
        ' the row count (bounded by currentY) stays the same while the rows spread out during a
        ' TransitionType 1 animation.
        currentY = desrect22.Y

        ' The non-theme width shrinks with scale: X = 250 and widthScreen = 800 give Int(515 *
        ' lscale). The V2 width keeps the right edge fixed at List.X + List.Width however far X
        ' has moved.
        If Not IsV2Theme Then
            desrect22.Width = Int((widthScreen - (desrect22.X + 35)) * lscale)
        Else
            desrect22.Width = ThemePositions.List.Width - (desrect22.X - ThemePositions.List.X)
        End If

        If desrect22.Width < 1 Then Exit Sub


        ' AndAlso binds tighter than OrElse, so this is Not ArcadeMode OrElse (ArcadeMode AndAlso
        ' UseLargeFonts). For example, FontSizeExtra 2 and FontMultiply 1.5 give a row height of
        ' Math.Round(22 * 1.5) = 33.
        If Not ArcadeMode OrElse ArcadeMode AndAlso UseLargeFonts Then
            desrect22.Height = Math.Round((20 + FontSizeExtra) * FontMultiply)

            YPos = 24
            YOFF = 0
        Else
            desrect22.Height = 14
        End If

        ' Row height is stretched by the same 1 / lscale2 factor as the row spacing, so rows keep
        ' their proportions.
        If TransitionType = 1 Then
            desrect22.Height = desrect22.Height / lscale2
        End If

        srcrect22.X = 0
        srcrect22.Y = 0

        srcrect221.X = 0
        srcrect221.Y = 0


        ' Both source rectangles cover their whole surface, so each background image is stretched
        ' to the row rectangle.
        srcrect22.Width = surfaceselected1.SurfaceDescription.Width
        srcrect22.Height = surfaceselected1.SurfaceDescription.Height
        ' PageSize is rebuilt on every call: it starts at 1, gains 1 for each row that fits, and
        ' gains 1 more after the loop.
        PageSize = 1

        pagesizex = 1
        listpos = starttop

        srcrect221.Width = surfaceunselected.SurfaceDescription.Width
        srcrect221.Height = surfaceunselected.SurfaceDescription.Height


        ' Without a V2 theme, the loop stops when the next unscaled row would reach the bottom
        ' margin. For V2 themes the condition is always true, and the loop ends only through the
        ' Exit Do once a row no longer fits inside ThemePositions.List.
        Do While currentY + YPos + 21 * FontMultiply + FontSizeExtra * 2 < heightScreen - 11 OrElse IsV2Theme


            mouseover = False


            ' mouseover here only means the row fits. For V2 themes, a row fits while its
            ' stretched bottom edge stays above the list area's bottom.
            If IsV2Theme And desrect22.Y + desrect22.Height < ThemePositions.List.Y + ThemePositions.List.Height Then
                mouseover = True
            End If

            If IsV2Theme And Not mouseover Then
                Exit Do
            End If

            If Not IsV2Theme Then

                ' Example with FontMultiply 1, FontSizeExtra 0, YPos 24, YOFF 0 and heightScreen
                ' 600: currentY + 73 < 589, so rows are drawn while currentY < 516. Once listpos
                ' passes UBound(gamelist), no more rows are drawn, but the loop runs on until the
                ' height limit.
                If currentY + 25 * FontMultiply + 24 * FontMultiply + YPos - YOFF + FontSizeExtra * 2 < heightScreen - 11 AndAlso desrect22.Y > 1 AndAlso desrect22.Width > 0 AndAlso listpos <= UBound(gamelist) Then
                    mouseover = True
                End If

            End If


            If mouseover Then
                ' An entry with an empty GameName draws nothing and does not advance listpos.
                ' Later rows therefore test the same entry again.
                If gamelist(listpos).GameName <> "" Then


                    ' The plain background is drawn for every row except the selected one once it
                    ' has fully settled. Between lscale 0.95 and 1 the selected row gets both
                    ' backgrounds, with the frame drawn on top.
                    If current <> listpos OrElse HorizMenuSelected <> 2 OrElse lscale < 1.0 OrElse DoneMenuAniRight = False Then

                        ' A row is only drawn when it lies inside the screen with a 2-pixel
                        ' margin. DisplayBakSnap suppresses the plain backgrounds only.
                        If (
                            desrect22.X >= 0) AndAlso (
                            desrect22.X + 2) < widthScreen - desrect22.Width AndAlso (
                            desrect22.Y + 2) < heightScreen - desrect22.Height AndAlso DisplayBakSnap = False Then
                            back.Draw(desrect22, (surfaceunselected), (srcrect221), DrawWait Or DrawFlags.KeySource)
                        End If

                    End If

                    ' Marks the row of the entry whose RomName matches the song now playing; rows
                    ' with an empty RomName never match.
                    If currentsong <= UBound(PlayList) Then
                        If (gamelist(listpos).RomName = PlayList(currentsong)) And gamelist(listpos).RomName <> "" Then
                            SpeakOutRect = desrect22
                        End If
                    End If

                    If current = listpos AndAlso HorizMenuSelected = 2 Then
                        If (desrect22.X >= 0) AndAlso (desrect22.X + 2) < widthScreen - desrect22.Width AndAlso (desrect22.Y + 2) < heightScreen - desrect22.Height AndAlso lscale >= 0.95 AndAlso DoneMenuAniRight = True Then


                            ' Int truncates the animation counter to a frame number. Values
                            ' outside 1 to 30 leave the selected row without a frame for that
                            ' call.
                            Select Case Int(SelectedFrame)
                                Case 1
                                    back.Draw(desrect22, (surfaceselected1), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 2
                                    back.Draw(desrect22, (surfaceselected2), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 3
                                    back.Draw(desrect22, (surfaceselected3), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 4
                                    back.Draw(desrect22, (surfaceselected4), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 5
                                    back.Draw(desrect22, (surfaceselected5), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 6
                                    back.Draw(desrect22, (surfaceselected6), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 7
                                    back.Draw(desrect22, (surfaceselected7), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 8
                                    back.Draw(desrect22, (surfaceselected8), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 9
                                    back.Draw(desrect22, (surfaceselected9), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 10
                                    back.Draw(desrect22, (surfaceselected10), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 11
                                    back.Draw(desrect22, (surfaceselected11), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 12
                                    back.Draw(desrect22, (surfaceselected12), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 13
                                    back.Draw(desrect22, (surfaceselected13), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 14
                                    back.Draw(desrect22, (surfaceselected14), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 15
                                    back.Draw(desrect22, (surfaceselected15), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 16
                                    back.Draw(desrect22, (surfaceselected16), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 17
                                    back.Draw(desrect22, (surfaceselected17), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 18
                                    back.Draw(desrect22, (surfaceselected18), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 19
                                    back.Draw(desrect22, (surfaceselected19), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 20
                                    back.Draw(desrect22, (surfaceselected20), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 21
                                    back.Draw(desrect22, (surfaceselected21), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 22
                                    back.Draw(desrect22, (surfaceselected22), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 23
                                    back.Draw(desrect22, (surfaceselected23), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 24
                                    back.Draw(desrect22, (surfaceselected24), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 25
                                    back.Draw(desrect22, (surfaceselected25), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 26
                                    back.Draw(desrect22, (surfaceselected26), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 27
                                    back.Draw(desrect22, (surfaceselected27), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 28
                                    back.Draw(desrect22, (surfaceselected28), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 29
                                    back.Draw(desrect22, (surfaceselected29), (srcrect22), DrawWait Or DrawFlags.KeySource)
                                Case 30
                                    back.Draw(desrect22, (surfaceselected30), (srcrect22), DrawWait Or DrawFlags.KeySource)
                            End Select

                        End If


                    End If


                    Dim iconmove As Integer


                    iconmove = 0


                    ' Updated for each drawn row, so after the loop BotGlistY is one pixel below
                    ' the last drawn row.
                    BotGlistY = desrect22.Y + desrect22.Height + 1


                    ' Icons need an icon path and a non-empty frame rectangle for the entry. The
                    ' icon is a square as wide as the row is tall.
                    If (ICONPath <> "") AndAlso (ICONframe(gamelist(listpos).MemoryNumber).Width > 0 AndAlso gamelist(listpos).MemoryNumber > 0) Then
                        Dim iconrect As Rectangle
                        iconrect = desrect22
                        iconrect.Width = desrect22.Height

                        If (
                            iconrect.X >= 0) AndAlso (
                            iconrect.X + 2) < widthScreen - iconrect.Width AndAlso (
                            iconrect.Y + 2) < heightScreen - iconrect.Height Then

                            ' MemoryNumber chooses the sheet in blocks of 1000: 1 to 1000 uses
                            ' SurfaceICONS, 1001 to 2000 uses SurfaceICONS1, and so on up to 7000
                            ' on SurfaceICONS6. ICONframe is indexed by the full number, not by
                            ' the offset within a block.
                            If gamelist(listpos).MemoryNumber > 0 AndAlso gamelist(listpos).MemoryNumber < 1001 AndAlso SurfaceICONS IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 1000 AndAlso gamelist(listpos).MemoryNumber < 2001 AndAlso SurfaceICONS1 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS1), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 2000 AndAlso gamelist(listpos).MemoryNumber < 3001 AndAlso SurfaceICONS2 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS2), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 3000 AndAlso gamelist(listpos).MemoryNumber < 4001 AndAlso SurfaceICONS3 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS3), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 4000 AndAlso gamelist(listpos).MemoryNumber < 5001 AndAlso SurfaceICONS4 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS4), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 5000 AndAlso gamelist(listpos).MemoryNumber < 6001 AndAlso SurfaceICONS5 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS5), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            If gamelist(listpos).MemoryNumber > 6000 AndAlso gamelist(listpos).MemoryNumber < 7001 AndAlso SurfaceICONS6 IsNot Nothing Then
                                back.Draw(iconrect, (SurfaceICONS6), (ICONframe(gamelist(listpos).MemoryNumber)), DrawWait Or DrawFlags.KeySource)
                            End If
                            ' The text shift is applied whenever the icon square fits on screen,
                            ' even if no sheet matched the number or the sheet was Nothing.
                            iconmove = iconrect.Width + 1

                        End If

                    End If


                    ' Without a theme, the text starts 6 pixels right of the row background (256
                    ' against 250 in the X formula). The V2 branch adds the same 6 to the theme X.
                    ' Entries whose RomName is ||TEXT|| are drawn with the faded text style.
                    If Not IsV2Theme Then
                        If gamelist(listpos).RomName = "||TEXT||" Then
                            DrawGameTextFaded(iconmove + Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * lscale), desrect22.Y - 1, gamelist(listpos).GameName)
                        Else
                            DrawGameText(iconmove + Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * lscale), desrect22.Y - 1, gamelist(listpos).GameName, False)
                        End If
                    Else
                        If gamelist(listpos).RomName = "||TEXT||" Then
                            DrawGameTextFaded(iconmove + 6 + CInt(ThemePositions.List.X + ((ThemePositions.List.X - ThemePositions.List.X * lscale))), desrect22.Y - 1, gamelist(listpos).GameName)
                        Else
                            DrawGameText(iconmove + 6 + CInt(ThemePositions.List.X + ((ThemePositions.List.X - ThemePositions.List.X * lscale))), desrect22.Y - 1, gamelist(listpos).GameName, False)
                        End If
                    End If


                    ' listpos only advances after an entry with a name has been drawn, so it ends
                    ' one past the last drawn entry.
                    listpos = listpos + 1

                End If
                PageSize = PageSize + 1
            End If

            ' The row step matches the row height plus 2 pixels at the same font settings. For
            ' example, 24 * 1.5 = 36 per row, which becomes 72 on screen when TransitionType is 1
            ' and lscale2 is 0.5.
            If Not ArcadeMode OrElse ArcadeMode AndAlso UseLargeFonts Then
                If TransitionType = 1 Then
                    desrect22.Y = desrect22.Y + Math.Round((22 + FontSizeExtra) * FontMultiply / lscale2)
                Else
                    desrect22.Y = desrect22.Y + Math.Round((22 + FontSizeExtra) * FontMultiply)
                End If


                currentY = currentY + Math.Round((22 + FontSizeExtra) * FontMultiply)
            Else
                currentY = currentY + 16
                If TransitionType = 1 Then
                    desrect22.Y = desrect22.Y + CInt(16 / lscale2)
                Else
                    desrect22.Y = desrect22.Y + 16
                End If

            End If

            pagesizex = pagesizex + 1

        Loop

        PageSize = PageSize + 1

        pagesizex = pagesizex + 1

        ' Together these two tests cap selectedgame at the last drawn index. For example, starttop
        ' 10 with 12 drawn rows leaves listpos at 22, so a selectedgame of 30 becomes 21.
        If listpos < selectedgame Then
            selectedgame = listpos - 1
        End If

        If selectedgame > listpos - 1 Then
            selectedgame = listpos - 1
        End If

        Dim upanddown As Boolean


        upanddown = False

        ' The header, the page arrows and mouse handling only run once the list is at full scale.
        ' At any other scale, the final reset clears oldupdownover.
        If lscale = 1 Then
            Dim headtext As String
            Dim fulltext As String
            headtext = YearFilter
            ' Playlist and ripped-CD filter markers are swapped for readable titles. Other
            ' YearFilter values are shown as they are.
            If YearFilter = "-|-PLAYLIST-|- ()" OrElse YearFilter = "-|-PLAYLIST-|- ()*" Then headtext = "Playlist (Current)"
            If YearFilter = "-|-CD-|- ()" OrElse YearFilter = "-|-CD-|- ()*" OrElse YearFilter = "-|-CD-|- ()**" Then headtext = RippedAlbum
            ' The filters are joined without separators. For example, YearFilter 1985 with the
            ' other filters empty gives " (1985)", and no filter at all gives no suffix.
            If YearFilter <> "" OrElse CatFilter <> "" OrElse ManuFilter <> "" Then
                fulltext = " (" & headtext & CatFilter & ManuFilter & ")"
            Else
                fulltext = ""
            End If


            ' Str puts a leading space before non-negative numbers, and Trim removes it. Without a
            ' theme, the count is drawn just below the row after the last one.
            If showlistnumbers = True Then
                If Not IsV2Theme Then
                    If Not ArcadeMode Then
                        DrawGameText(256 + plusw, desrect22.Y + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), Trim(Str(selectedgame)) + " " + LangText.Of + " " + Trim(Str(maxgames)) + fulltext, False)
                    Else
                        DrawGameText(256 + plusw, desrect22.Y + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), Trim(Str(selectedgame)) + " " + LangText.Of + " " + Trim(Str(maxgames)) + fulltext, False)
                    End If
                Else
                    DrawGameText(ThemePositions.ListNum.X, ThemePositions.ListNum.Y, Trim(Str(selectedgame)) + " " + LangText.Of + " " + Trim(Str(maxgames)) + fulltext, False)
                End If
            End If

            ' Without a theme, the up arrow sits 35 pixels from the right edge and the down arrow
            ' 5 pixels to its left, both level with currentY after the loop.
            If Not ArcadeMode AndAlso Not DisableMouse AndAlso ShowButtons Then
                If Not IsV2Theme Then
                    back.DrawFast(widthScreen - 35 - surfacearrowup.SurfaceDescription.Width, currentY + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), (surfacearrowup), DrawFastWait Or DrawFastFlags.SourceColorKey)
                    back.DrawFast(widthScreen - 35 - surfacearrowup.SurfaceDescription.Width - surfacearrowdown.SurfaceDescription.Width - 5, currentY + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), (surfacearrowdown), DrawFastWait Or DrawFastFlags.SourceColorKey)
                Else
                    back.DrawFast(ThemePositions.ArrowUp.X, ThemePositions.ArrowUp.Y, (surfacearrowup), DrawFastWait Or DrawFastFlags.SourceColorKey)
                    back.DrawFast(ThemePositions.ArrowDown.X, ThemePositions.ArrowDown.Y, (surfacearrowdown), DrawFastWait Or DrawFastFlags.SourceColorKey)
                End If

            End If

            ' The cursor is mapped into the screen's own coordinates when the display is rotated
            ' by 90 degrees. The flip setting chooses which axis is mirrored.
            If RotatedPlus90 Then
                If RotatedFlip Then
                    mouseposy3 = Cursor.Position.X
                    mouseposx3 = widthScreen - Cursor.Position.Y
                Else

                    mouseposy3 = heightScreen - Cursor.Position.X
                    mouseposx3 = Cursor.Position.Y
                End If
            Else
                mouseposx3 = Cursor.Position.X
                mouseposy3 = Cursor.Position.Y
            End If

            ' The cursor is shifted by half the dead zone and, in a window, by the form position
            ' and the picture offsets, so it lines up with drawn coordinates.
            If DeadZoneApplied Then
                mouseposx3 = mouseposx3 - Math.Round(DeadZoneX / 2)
                mouseposy3 = mouseposy3 - Math.Round(DeadZoneY / 2)
            End If
            If Windowed Then mouseposx3 = mouseposx3 - Me.Left - Math.Round(picdiffx / 2)
            If Windowed Then mouseposy3 = mouseposy3 - Me.Top - picdiffy

            ' Mouse input is ignored while the dialog box is enabled. When timeformouse is False,
            ' GameMenuScale is zeroed and a press over an arrow is not acted on.
            If Not ArcadeMode AndAlso Not DisableMouse AndAlso Not DialogBox.Enabled AndAlso ShowButtons Then
                If timeformouse = False Then GameMenuScale = 0
                If Not IsV2Theme Then
                    ' The hit box for the up arrow is tested against desrect22.Y - 10, not against
                    ' the Y the arrow was drawn at.
                    If (mouseposx3) >= widthScreen - 35 - surfacearrowup.SurfaceDescription.Width AndAlso (mouseposx3) <= (widthScreen - 35 - surfacearrowup.SurfaceDescription.Width) + surfacearrowup.SurfaceDescription.Width AndAlso (mouseposy3) >= desrect22.Y - 10 AndAlso (mouseposy3) <= desrect22.Y - 10 + surfacearrowup.SurfaceDescription.Height Then
                        upanddown = True
                        If timeformouse Then
                            ' A press sets the key status and clears timeformouse, so further
                            ' presses are ignored until timeformouse is set True again. The
                            ' pressed image is drawn over the normal arrow for this frame.
                            If MouseIsDown Then
                                timeformouse = False
                                CountTimer = 0
                                KeyPressStatus = "PAGEUP"
                                back.DrawFast(widthScreen - 35 - surfacearrowup.SurfaceDescription.Width, desrect22.Y + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), (surfacearrowuppressed), DrawFastWait Or DrawFastFlags.SourceColorKey)
                            Else
                                ' oldupdownover records which arrow the cursor was last over (1
                                ' for up, 0 for down, -1 for none). The focus sound therefore
                                ' plays once when the cursor enters an arrow, not on every redraw.
                                If oldupdownover <> 1 Then
                                    PlayFocusWAV()
                                End If
                            End If
                        End If
                        oldupdownover = 1
                    End If
                    ' The down arrow's horizontal hit range starts at its drawn left edge, 5
                    ' pixels left of the up arrow.
                    If (mouseposx3) >= widthScreen - 35 - surfacearrowup.SurfaceDescription.Width - surfacearrowdown.SurfaceDescription.Width - 5 AndAlso (mouseposx3) <= (widthScreen - 35 - surfacearrowup.SurfaceDescription.Width) + surfacearrowup.SurfaceDescription.Width - surfacearrowdown.SurfaceDescription.Width - 5 Then
                        If (mouseposy3) >= desrect22.Y - 10 AndAlso (mouseposy3) <= desrect22.Y - 10 + surfacearrowup.SurfaceDescription.Height Then
                            upanddown = True
                            If timeformouse Then
                                If MouseIsDown Then
                                    timeformouse = False
                                    CountTimer = 0
                                    KeyPressStatus = "PAGEDOWN"
                                    back.DrawFast(widthScreen - 35 - surfacearrowup.SurfaceDescription.Width - surfacearrowdown.SurfaceDescription.Width - 5, desrect22.Y + Math.Round(4 * FontMultiply) - Math.Round(12 / FontMultiply), (surfacearrowdownpressed), DrawFastWait Or DrawFastFlags.SourceColorKey)
                                Else
                                    If oldupdownover <> 0 Then
                                        PlayFocusWAV()
                                    End If
                                End If
                            End If
                            oldupdownover = 0
                        End If
                    End If
                Else
                    ' V2 themes test the cursor against the theme's arrow positions and the arrow
                    ' image sizes, and draw the pressed images at their own theme positions.
                    If mouseposx3 >= ThemePositions.ArrowUp.X AndAlso mouseposx3 <= ThemePositions.ArrowUp.X + surfacearrowup.SurfaceDescription.Width _
                            AndAlso mouseposy3 >= ThemePositions.ArrowUp.Y AndAlso mouseposy3 <= ThemePositions.ArrowUp.Y + surfacearrowup.SurfaceDescription.Height Then
                        upanddown = True
                        If timeformouse Then
                            If MouseIsDown Then
                                timeformouse = False
                                CountTimer = 0
                                KeyPressStatus = "PAGEUP"
                                back.DrawFast(ThemePositions.ArrowUpPressed.X, ThemePositions.ArrowUpPressed.Y, (surfacearrowuppressed), DrawFastWait Or DrawFastFlags.SourceColorKey)
                            Else
                                If oldupdownover <> 1 Then
                                    PlayFocusWAV()
                                End If

                            End If
                        End If
                        oldupdownover = 1
                    End If


                    If mouseposx3 >= ThemePositions.ArrowDown.X AndAlso mouseposx3 <= ThemePositions.ArrowDown.X + surfacearrowdown.SurfaceDescription.Width _
                            AndAlso mouseposy3 >= ThemePositions.ArrowDown.Y AndAlso mouseposy3 <= ThemePositions.ArrowDown.Y + surfacearrowdown.SurfaceDescription.Height Then
                        upanddown = True
                        If timeformouse Then
                            If MouseIsDown Then
                                timeformouse = False
                                CountTimer = 0
                                KeyPressStatus = "PAGEDOWN"
                                back.DrawFast(ThemePositions.ArrowDownPressed.X, ThemePositions.ArrowDownPressed.Y, (surfacearrowdownpressed), DrawFastWait Or DrawFastFlags.SourceColorKey)
                            Else
                                If oldupdownover <> 0 Then
                                    PlayFocusWAV()
                                End If

                            End If

                        End If
                        oldupdownover = 0
                    End If

                End If

            End If
        End If

        ' When the cursor is over neither arrow, the hover memory is cleared, so the focus sound
        ' plays again on the next entry.
        If upanddown = False Then
            oldupdownover = -1
        End If



    End Sub





End Class
