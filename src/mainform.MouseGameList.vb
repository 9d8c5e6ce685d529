' Turns mouse hovering and clicking over the on-screen game list into list selection.
' mousegamelist exits early for list types &H1E and &H32, when the mouse is disabled or hidden,
' when a dialog is open, or outside stage 5. Otherwise it works out the list's hit band from
' screen size, font settings or theme positions and maps the cursor into screen coordinates. It
' then walks rows down from gamelisttop. Hovering a new row moves selectedgame, plays a focus
' sound and resets GameMenuScale; a click consumes MouseIsDown and may set gameselected.
Imports RalveRix.RalveRix.Module1, DX = Microsoft.DirectX.DirectInput, System.Threading.Thread, System.IO, System.Text, System.Drawing, System.Math, System.Diagnostics.Process
Imports G = RalveRix.RalveRix.Global_Renamed
Imports System.Management
Imports MSXML


Partial Public Class mainform
    Inherits System.Windows.Forms.Form


    Sub mousegamelist()
        Dim ltstart As Integer
        Dim mposx, mposy, mposx2, linesize, fs As Integer
        If GameListType = &H1E Then Exit Sub
        If GameListType = &H32 Then Exit Sub
        If DisableMouse = True Then Exit Sub
        If DialogBox.Enabled = True Then Exit Sub
        If LastMouseShow = 0 Then Exit Sub
        If gamestage <> 5 Then Exit Sub
        mposx2 = widthScreen - 40
        ' Left edge of the hit band, scaled by LeftMenuScale; with widthScreen 1280, plusw 0 and
        ' scale 1 it is 1280 - 1030 = 250.
        mposx = Int(widthScreen - Math.Abs(250 + plusw - widthScreen) * LeftMenuScale)
        ltstart = gamelisttop

        fs = 20
        ' Compact arcade rows use a 12 pixel font on 14 pixel spacing; elsewhere linesize stays 0.
        If ArcadeMode = True And UseLargeFonts = False Then fs = 12 : linesize = 14
        fs = fs * FontMultiply
        ' The first row drops lower on taller screens, e.g. a total height of 1080 gives 160 + 60
        ' + 60 = 280.
        If ArcadeMode = False OrElse ArcadeMode = True AndAlso UseLargeFonts = True Then
            mposy = 160
            If heightScreen + heightscreenextra > 800 Then mposy += 60
            If heightScreen + heightscreenextra > 1000 Then mposy += 60
        Else
            mposy = 20
        End If
        If IsV2Theme = True Then
            ' With V2 themes the band comes from the theme's list rectangle, and its left edge
            ' moves right by X * (1 - LeftMenuScale).
            mposx = ThemePositions.List.X + (ThemePositions.List.X - ThemePositions.List.X * LeftMenuScale)
            mposy = ThemePositions.List.Y
            mposx2 = ThemePositions.List.X + ThemePositions.List.Width
        End If

        Dim usethismenu As Boolean = False
        If LastMouseShow = 1 AndAlso hsc = 0 AndAlso gamestage <> &HF Then

            ' When the display is rotated, the cursor axes are swapped and one is mirrored to
            ' match the rotated layout.
            If RotatedPlus90 = True Then
                If RotatedFlip = False Then
                    mouseposy3 = heightScreen - Cursor.Position.X
                    mouseposx3 = Cursor.Position.Y
                Else
                    mouseposy3 = Cursor.Position.X
                    mouseposx3 = widthScreen - Cursor.Position.Y
                End If
            Else
                mouseposx3 = Cursor.Position.X
                mouseposy3 = Cursor.Position.Y
            End If

            If DeadZoneApplied = True Then
                mouseposx3 -= CInt(DeadZoneX / 2)
                mouseposy3 -= CInt(DeadZoneY / 2)
            End If


            ' In a window, the form's position and border offsets are removed so the cursor is
            ' relative to the drawing area.
            If Windowed = True Then mouseposx3 = mouseposx3 - Left - CInt(picdiffx / 2)

            If Windowed = True Then mouseposy3 = mouseposy3 - Top - picdiffy

            Dim overItem As Integer

            ' Rows are tested while the next row still fits above heightScreen - 11 and entries
            ' remain. V2 themes skip the height check and stop at the bottom of their rectangle
            ' instead.
            Do While ((mposy + (25 * FontMultiply) + (24 * FontMultiply) + (22 * FontMultiply)) - linesize - 5 + (FontSizeExtra * 2) < heightScreen - 11 OrElse IsV2Theme = True) AndAlso ltstart <= maxgames
                usethismenu = False
                If IsV2Theme = True Then
                    If mposy < ThemePositions.List.Y + ThemePositions.List.Height Then usethismenu = True
                    If Not usethismenu Then Exit Sub
                Else
                    ' Rows with an empty GameName are not hit-tested, but the loop still moves
                    ' past them.
                    If gamelist(ltstart).GameName <> "" AndAlso ltstart <= maxgames Then usethismenu = True
                End If

                If usethismenu = True Then

                    ' A row's hit area is the horizontal band by fs + FontSizeExtra pixels down
                    ' from mposy.
                    If mouseposx3 >= mposx AndAlso mouseposx3 <= mposx2 AndAlso mouseposy3 >= mposy AndAlso mouseposy3 <= mposy + fs + FontSizeExtra Then overItem = 1 Else overItem = 0
                    If overItem = 1 And mouseposy3 < BotGlistY Then

                        selectedgame = ltstart

                        HorizMenuSelected = 2

                        ' gameovermouseold holds the last hovered row, so the sound and scale
                        ' reset fire once per newly hovered row.
                        If selectedgame <> gameovermouseold Then
                            If GameListType = 40 OrElse GameListType = 10 OrElse GameListType = 410 OrElse GameListType = 11 OrElse GameListType = 410 OrElse GameListType = 12 OrElse GameListType = 14 OrElse GameListType = 15 OrElse GameListType = 17 OrElse GameListType = 17 OrElse GameListType = 16 Then
                                DownloadAlbumStatus = 1
                            End If
                            PlayFocusWAV()
                            GameMenuScale = 0.01
                            gameovermouseold = selectedgame
                        End If

                        If MouseIsDown = True Then

                            ' The click is cleared here so one press acts only once.
                            MouseIsDown = False
                            ' A RomName starting with "||", other than "||text" ones, selects at
                            ' once unless the list type is 7 or &H3C.
                            If gamelist(ltstart).RomName Like "||*" AndAlso Not LCase(gamelist(ltstart).RomName) Like "||text*" AndAlso GameListType <> 7 AndAlso GameListType <> &H3C Then
                                gameselected = True
                                Exit Sub
                            End If
                            If ShowGameInfoPage = True OrElse ServiceMode = True Then
                                Select Case GameListType
                                    Case 0
                                    Case 1
                                    Case 2
                                    Case 3
                                    Case 4
                                    Case 5
                                    Case 6
                                End Select
                            End If
                            If gamelist(ltstart).RomName <> "" AndAlso Not gamelist(ltstart).RomName Like "||*" Then gameselected = True
                        End If

                        ' Only the first matching row is handled.
                        Exit Sub
                    End If
                End If
                    ltstart += 1
                    If ArcadeMode = False OrElse ArcadeMode = True AndAlso UseLargeFonts = True Then
                        ' The row step matches the drawing spacing: (22 + FontSizeExtra) *
                        ' FontMultiply, or 14 in compact arcade mode.
                        mposy = mposy + CInt((22 + FontSizeExtra) * FontMultiply)
                    Else
                        mposy = mposy + 14
                    End If


            Loop
        End If
    End Sub

End Class
