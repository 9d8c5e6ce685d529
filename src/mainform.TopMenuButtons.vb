' Handles mouse and keyboard input for the top toolbar. First it converts the cursor position into
' screen coordinates, allowing for rotation, dead zone and windowed mode. Then it hit-tests each
' toolbar button, draws that button's focus or pressed image onto the back surface, and records
' which button is under the cursor as a code in isoverbut. It compares isoverbut with
' oldisoverbut, saved from the previous call, to decide when to play the focus or select sound. It
' then carries out the click action: back, help, exit, home, window toggle or a media control. The
' window-toggle and media buttons handle their sounds and actions inline and return early. Every
' other path runs to the shared sound and action blocks at the end.
Imports System
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbDataReader
Imports Microsoft.VisualBasic
Imports System.Data.OleDb.OleDbConnection
Imports System.Data.DataTable
Imports System.Data.DataSet
Imports System.Runtime.InteropServices
Imports RalveRix.XInput
Imports RalveRix.BassLib2
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound

Partial Public Class mainform
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Runs the hit tests in a fixed order, and later matches take precedence over earlier ones.
    ''' After a window-control or media-control hit it returns early. Otherwise it falls through to
    ''' the keyboard menu handling, then the sound logic, then the click actions. Button codes: 1
    ''' wheel, 2 back, 3 help, 4 exit, 6 home, 20 to 29 media buttons in pressed/hover pairs, 30/31
    ''' window toggle.
    ''' </summary>
    Public Sub processtopmenubuttons()


        ' Once closing has started, toolbar input is ignored entirely, so no further sounds or
        ' state changes can start during the close animation.
        If DoClose = True Then Exit Sub
        ' In arcade mode the toolbar is only live while the title is displayed; otherwise the
        ' whole routine is skipped.
        If ArcadeMode Then If DisplayTitle = False Then Exit Sub

        ' Codes 20 to 31 are the media and window buttons. If the previous call ended on one of
        ' them, ResetKey is set True here. A volume or direction button that is still held sets it
        ' back to False further down, so it stays True only once that press has ended.
        If oldisoverbut >= 20 And oldisoverbut < 32 Then
            ResetKey = True
        End If

        ' Local press flag for this call only, starting False. Each hit branch sets it True when
        ' the mouse is down on that button; the later sound, back and action blocks read it.
        Dim tdown As Boolean

        ' Vertical offset used only when drawing the exit and home images. It stays 0 outside
        ' arcade mode; for example, with globalamoffset at 10 in arcade mode, images meant for
        ' y=42 are drawn at y=32.
        Dim globalamoffsetMenu As Integer = 0
        If ArcadeMode Then globalamoffsetMenu = globalamoffset

        ' Swaps axes for a display rotated by 90 degrees. Unflipped, with heightScreen 1080 and
        ' the cursor at (100, 50), the result is x=50, y=980. Flipped, the X axis is mirrored
        ' against widthScreen instead.
        If RotatedPlus90 Then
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
        ' Removes half the dead zone from each axis, so a DeadZoneX of 40 shifts x left by 20,
        ' putting the cursor in the same frame as the drawn content.
        If DeadZoneApplied Then
            mouseposx3 -= CInt(DeadZoneX / 2)
            mouseposy3 -= CInt(DeadZoneY / 2)

        End If

        ' In a window, the form's screen position and the border/caption difference are
        ' subtracted. Only half of picdiffx is removed but all of picdiffy. With Left 100 and
        ' picdiffx 16, a cursor at 300 becomes 192.
        If Windowed = True Then mouseposx3 = mouseposx3 - Me.Left - CInt(picdiffx / 2)
        If Windowed = True Then mouseposy3 = mouseposy3 - Me.Top - picdiffy

        ' 0 means no toolbar button. The keyboard menu blocks below only act when this is still 0
        ' after the mouse hit tests.
        isoverbut = 0

        'check for mouse on top menu buttons
        If LastMouseShow = 1 And hsc = 0 And gamestage <> 15 Then

            'back to wheel
            If IsV2Theme = False Then
                ' Fixed hit box for the wheel button in the classic theme. The bounds are
                ' exclusive, so the active area is x 49 to 86 and y 5 to 39.
                If mouseposx3 > 48 And mouseposx3 < 87 And mouseposy3 > 4 And mouseposy3 < 40 Then
                    ' A HideToolbar value of 2 or more disables every toolbar button; the same
                    ' gate recurs on each button below.
                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            ' DialogBox is disabled on every toolbar press detected in this
                            ' routine, before the press is acted on.
                            DialogBox.Enabled = False
                            tdown = True
                            isoverbut = 5
                            back.DrawFast(0, 0, surfaceMCEselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                            ' With a start page, this button returns to list type 8 at game stage
                            ' 16. It also clears the filter and the start submenu and stops the
                            ' video.
                            If EnableStartPage Then
                                ' The DVD check must be taken before GameListType is overwritten
                                ' with 8 a few lines below, or it could never be true.
                                Dim wasDvdList As Boolean = (GameListType = 400)
                                ' Not applies to the comparison before Or does, so the reset runs
                                ' when the list is not already 8 or when a start submenu index
                                ' above 0 is active.
                                If Not GameListType = 8 Or GlobalStartMenu > 0 Then
                                    GlobalStartMenu = 0
                                    SpecialFilter = ""
                                    GameListTypedone = False
                                    GameListType = 8
                                    gamestage = 16
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gameselected = False
                                    VidStop = True
                                    oldselectedgame = -20

                                    ' When leaving the DVD list, a BACK key status is also issued
                                    ' and the right-hand menu animation is marked done.
                                    If wasDvdList Then
                                        DoneMenuAniRight = True
                                        KeyPressStatusActual = "BACK"
                                        VidStop = True
                                    End If
                                End If
                            Else
                                ' Without a start page, the button closes the program, but only if
                                ' exit is allowed (or service mode is on). The DoClose check keeps
                                ' the close from being triggered twice.
                                If DoClose = False Then
                                    If DisableExit = False Or ServiceMode Then
                                        If EnableStartPage = True Then

                                        Else
                                            DoClose = True
                                            DoneMenuAniLeft = True
                                            DoneMenuAniRight = False
                                            PlaySelectWAV()

                                        End If
                                    End If
                                End If


                            End If
                        Else
                            tdown = False
                            back.DrawFast(0, 0, surfaceMCEfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        End If
                        ' Whatever the press state, the code ends as 1, so the 5 set above never
                        ' survives this block. The later press handling therefore sees code 1,
                        ' which has no action block of its own.
                        isoverbut = 1
                    End If
                End If
            Else
                ' The theme button's hit box is shrunk by one sixth of its width on each side and
                ' one twenty-second of its height top and bottom. For a 120 by 66 image at X, the
                ' active x range is X+20 to X+100 and the active y range is Y+3 to Y+63.
                If mouseposx3 > ThemePositions.MCEButtonOver.X + CInt(ThemePositions.MCEButtonOver.Width / 6) And _
               mouseposx3 < ThemePositions.MCEButtonOver.X + ThemePositions.MCEButtonOver.Width - CInt(ThemePositions.MCEButtonOver.Width / 6) And _
               mouseposy3 > ThemePositions.MCEButtonOver.Y + CInt(ThemePositions.MCEButtonOver.Height / 22) And _
               mouseposy3 < ThemePositions.MCEButtonOver.Y + ThemePositions.MCEButtonOver.Height - CInt(ThemePositions.MCEButtonOver.Height / 22) Then
                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            DialogBox.Enabled = False
                            tdown = True
                            isoverbut = 5
                            ' The classic theme draws its state images at the origin. The V2 theme
                            ' draws them at separate Down and Over theme positions.
                            back.DrawFast(ThemePositions.MCEButtonDown.X, ThemePositions.MCEButtonDown.Y, surfaceMCEselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                            If EnableStartPage Then
                                Dim wasDvdList As Boolean = (GameListType = 400)
                                If Not GameListType = 8 Or GlobalStartMenu > 0 Then
                                    GlobalStartMenu = 0
                                    SpecialFilter = ""
                                    GameListTypedone = False
                                    GameListType = 8
                                    gamestage = 16
                                    DoneMenuAniLeft = False
                                    DoneMenuAniRight = False
                                    gameselected = False
                                    VidStop = True
                                    oldselectedgame = -20

                                    If wasDvdList Then
                                        DoneMenuAniRight = True
                                        KeyPressStatusActual = "BACK"
                                        VidStop = True
                                    End If
                                End If
                            Else
                                If DoClose = False Then
                                    If DisableExit = False Or ServiceMode Then
                                        If EnableStartPage = True Then

                                        Else
                                            DoClose = True
                                            DoneMenuAniLeft = True
                                            DoneMenuAniRight = False
                                            PlaySelectWAV()

                                        End If
                                    End If
                                End If


                            End If

                        Else
                            tdown = False
                            back.DrawFast(ThemePositions.MCEButtonOver.X, ThemePositions.MCEButtonOver.Y, surfaceMCEfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        End If
                        isoverbut = 1
                    End If
                End If
            End If


            'other
            If ShowWindowControls Then
                If HideToolbar < 2 Then
                    ' The window toggle is a 23-pixel-wide box starting where the window-controls
                    ' image begins at the right edge, between y 6 and 25. It is checked only when
                    ' window controls are shown.
                    If mouseposx3 > widthScreen - SurfaceWindow.SurfaceDescription.Width And mouseposx3 < widthScreen - SurfaceWindow.SurfaceDescription.Width + 23 And mouseposy3 > 5 And mouseposy3 < 26 Then
                        If MouseIsDown = True Then
                            ' MouseIsDown is cleared here so this press is consumed before the
                            ' display is rebuilt below.
                            MouseIsDown = False
                            DialogBox.Enabled = False
                            tdown = True
                            isoverbut = 30
                            gameselected = False
                            ' Comparing with the previous code keeps the toggle from running again
                            ' while the same button stays recorded as pressed.
                            If isoverbut <> oldisoverbut Then
                                PlaySelectWAV()
                                ' goto window mode
                                If GameListType = 400 Then
                                    ' While a DVD sits at its menu, the toggle is refused and the
                                    ' routine returns without changing modes.
                                    If DVDAtMenu = 1 Then Exit Sub
                                End If


                                If Windowed Then
                                    ' Before leaving windowed mode, the current window geometry is
                                    ' saved to the INTERNAL section of the ini file.
                                    ini.Write("INTERNAL", "windowx", Me.Left.ToString)
                                    ini.Write("INTERNAL", "windowy", Me.Top.ToString)
                                    ini.Write("INTERNAL", "windowwidth", Me.Width.ToString)
                                    ini.Write("INTERNAL", "windowheight", Me.Height.ToString)
                                    Windowed = False

                                    ' Outside the DVD list, hideos.exe is started from the program
                                    ' folder. The extra "second" argument is passed when output is
                                    ' on the secondary display. The 1.6 second sleep and DoEvents
                                    ' let it start before DirectDraw is rebuilt.
                                    If Not GameListType = 400 Then


                                        If DisplayOnSecondary = False Then
                                            HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34), AppWinStyle.NormalNoFocus, False)
                                        Else
                                            HideOSProcessID = Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34) & "  second", AppWinStyle.NormalNoFocus, False)
                                        End If
                                        Sleep(1600)
                                        Application.DoEvents()

                                    End If

                                    ' The full-screen size comes from XRESOLUTION and YRESOLUTION
                                    ' in the GENERAL section. When dontswitchres is set, the
                                    ' original desktop size is restored instead, so no mode change
                                    ' is requested.
                                    widthScreen = Int(iniReadString("GENERAL", "XRESOLUTION", ""))
                                    heightScreen = Int(iniReadString("GENERAL", "YRESOLUTION", ""))

                                    If Windowed = False Then
                                        If dontswitchres = True Then
                                            widthScreen = origwidthscreen
                                            heightScreen = origheightscreen

                                        End If
                                    End If
                                Else
                                    ' Going from full screen to windowed only flips the flag; the
                                    ' window geometry saved above is not restored in this routine.
                                    Windowed = True
                                End If

                                ' Release the created objects
                                front.Dispose()
                                ' The front, back and draw objects are disposed and set to Nothing
                                ' before InitDirectDraw runs, so the new surfaces replace them
                                ' completely. Any use of back before reinitialisation would fail.
                                front = Nothing
                                back.Dispose()
                                back = Nothing
                                draw.Dispose()
                                draw = Nothing

                                ' Full screen on the DVD list passes True as the first
                                ' InitDirectDraw argument. It then pins the form to the origin at
                                ' the original desktop size.
                                If Windowed = False And GameListType = 400 Then
                                    Application.DoEvents()
                                    InitDirectDraw(True, False, False, False, False)
                                    Me.Left = 0
                                    Me.Top = 0
                                    Me.Width = origwidthscreen
                                    Me.Height = origheightscreen


                                    ' The paired Refresh and DoEvents calls give the rebuilt
                                    ' surfaces and form time to repaint before the routine
                                    ' returns.
                                    Me.Refresh()
                                    Application.DoEvents()
                                    Me.Refresh()
                                    Application.DoEvents()

                                Else
                                    Application.DoEvents()
                                    InitDirectDraw(False, False, False, False, False)
                                    Me.Refresh()
                                    Application.DoEvents()
                                    Me.Refresh()
                                    Application.DoEvents()
                                End If
                                ' On list type 30, the browser control is re-laid out for the new
                                ' size. It sits at Top 30 below the toolbar, or at -5 in arcade
                                ' mode. It is 5 pixels wider than the screen and starts 5 pixels
                                ' left of it.
                                If GameListType = 30 Then
                                    If ArcadeMode Then
                                        axWebBrowser1.Top = -5
                                    Else
                                        axWebBrowser1.Top = 30
                                    End If

                                    axWebBrowser1.Left = -5
                                    axWebBrowser1.Width = widthScreen + 5
                                    axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                                    ' With a dead zone, the browser moves in by half of each
                                    ' dead-zone value and its height is recomputed from the new
                                    ' Top. With a 1280 by 720 screen, DeadZoneX 40 and DeadZoneY
                                    ' 20, Left becomes 20, Top becomes 40 and Height becomes 685.
                                    If DeadZoneApplied Then
                                        axWebBrowser1.Left += CInt(DeadZoneX / 2) + 5
                                        axWebBrowser1.Top += CInt(DeadZoneY / 2)
                                        axWebBrowser1.Width = widthScreen
                                        axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                                    End If

                                End If
                                ' After a mode switch the routine stops here, skipping the
                                ' oldisoverbut update and every later block.
                                Exit Sub
                            End If
                        Else
                            ' Hover code 31 plays the focus sound only when arriving from a
                            ' different code, and never when the previous code was 28 or 29.
                            tdown = False
                            isoverbut = 31

                            If Not oldisoverbut = isoverbut Then
                                If Not oldisoverbut = 28 Then
                                    If Not oldisoverbut = 29 Then
                                        PlayFocusWAV()
                                    End If
                                End If

                            End If
                        End If

                        ' Any hit on the window toggle returns here, so the hit tests below and
                        ' the shared sound and action blocks never run for it.
                        oldisoverbut = isoverbut
                        Exit Sub
                    End If
                End If
            End If

            ' Media controls sit in a row of 22-pixel boxes. In the classic theme they are
            ' measured from the start of the SurfaceControls image at the right edge, between y 6
            ' and 25; in the V2 theme they are measured from the MediaControl position.
            If EnableMediaControls Then
                If HideToolbar < 2 Then
                    ' Classic offsets: play/pause at +0, previous at +35, next at +59, volume down
                    ' at +95, volume up at +120. With widthScreen 1280 and a 150-pixel controls
                    ' image, volume down covers x 1226 to 1246.
                    If IsV2Theme = False Then

                        'vol down
                        If mouseposx3 > widthScreen - SurfaceControls.SurfaceDescription.Width + 95 AndAlso mouseposx3 < widthScreen - SurfaceControls.SurfaceDescription.Width + 22 + 95 AndAlso mouseposy3 > 5 AndAlso mouseposy3 < 26 Then
                            If MouseIsDown = True Then
                                DialogBox.Enabled = False
                                tdown = True
                                ' Pressed/hover pairs: 24/25 volume down, 26/27 volume up, 28/29
                                ' next, 22/23 previous, 20/21 play/pause.
                                isoverbut = 24

                                ' KeyWait resets to 0 only when the status first changes to
                                ' VOLDOWN. Holding the button keeps the same status, so KeyWait is
                                ' not zeroed again on each call.
                                If Not KeyPressStatusActual = "VOLDOWN" Then KeyWait = 0
                                KeyPressStatusActual = "VOLDOWN"

                                ' ResetKey goes back to False while the button is held, undoing
                                ' the True set at the top of the routine for this call.
                                ResetKey = False
                                ' The select sound plays only on the first call of a press, when
                                ' the code changes to 24, not on every call while the button is
                                ' held.
                                If isoverbut <> oldisoverbut Then
                                    PlaySelectWAV()

                                End If
                            Else
                                ' Moving from pressed (24) to hover (25) on the same button plays
                                ' no focus sound; any other previous code does.
                                isoverbut = 25
                                If Not oldisoverbut = isoverbut Then
                                    If Not oldisoverbut = 25 Then
                                        If Not oldisoverbut = 24 Then
                                            PlayFocusWAV()
                                        End If
                                    End If
                                End If
                                tdown = False
                            End If
                            oldisoverbut = isoverbut
                            Exit Sub
                        End If

                        'vol up
                        If mouseposx3 > widthScreen - SurfaceControls.SurfaceDescription.Width + 120 AndAlso mouseposx3 < widthScreen - SurfaceControls.SurfaceDescription.Width + 22 + 120 AndAlso mouseposy3 > 5 AndAlso mouseposy3 < 26 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 26
                                    ' Volume up mirrors volume down: VOLUP status, KeyWait zeroed
                                    ' only on a status change, and the select sound on the first
                                    ' call of the press.
                                    If Not KeyPressStatusActual = "VOLUP" Then KeyWait = 0
                                    KeyPressStatusActual = "VOLUP"

                                    ResetKey = False
                                    If isoverbut <> oldisoverbut Then
                                        PlaySelectWAV()

                                    End If
                                Else
                                    isoverbut = 27
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 26 Then
                                            If Not oldisoverbut = 27 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If
                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub
                            End If
                        End If

                        'next
                        If mouseposx3 > widthScreen - SurfaceControls.SurfaceDescription.Width + 59 AndAlso mouseposx3 < widthScreen - SurfaceControls.SurfaceDescription.Width + 22 + 59 AndAlso mouseposy3 > 5 AndAlso mouseposy3 < 26 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 28

                                    If isoverbut <> oldisoverbut Then
                                        ' On list types 45 and 400, next is sent as a RIGHT key
                                        ' status. Elsewhere it stops mp3stream when no station is
                                        ' set and resets Songchange to 0.
                                        If GameListType = 45 Or GameListType = 400 Then
                                            If Not KeyPressStatusActual = "RIGHT" Then KeyWait = 0
                                            KeyPressStatusActual = "RIGHT"

                                            ResetKey = False
                                        Else
                                            If CurrentStation = "" Then
                                                Bass.BASS_ChannelStop(mp3stream)
                                            End If

                                            Songchange = 0

                                        End If
                                        PlaySelectWAV()

                                    End If
                                Else
                                    isoverbut = 29
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 28 Then
                                            If Not oldisoverbut = 29 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If

                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If

                        'left
                        If mouseposx3 > widthScreen - SurfaceControls.SurfaceDescription.Width + 35 AndAlso mouseposx3 < widthScreen - SurfaceControls.SurfaceDescription.Width + 22 + 35 AndAlso mouseposy3 > 5 AndAlso mouseposy3 < 26 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 22

                                    If isoverbut <> oldisoverbut Then
                                        If GameListType = 45 Or GameListType = 400 Then
                                            If Not KeyPressStatusActual = "LEFT" Then KeyWait = 0
                                            KeyPressStatusActual = "LEFT"

                                            ResetKey = False
                                        Else
                                            ' Previous behaves like next, with two differences:
                                            ' the key status is LEFT, and on other list types it
                                            ' also sets min to True.
                                            min = True

                                            If CurrentStation = "" Then
                                                Bass.BASS_ChannelStop(mp3stream)
                                            End If

                                            Songchange = 0


                                        End If
                                        PlaySelectWAV()

                                    End If

                                Else
                                    isoverbut = 23

                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 22 Then
                                            If Not oldisoverbut = 23 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If

                                    tdown = False
                                End If
                                oldisoverbut = isoverbut

                                Exit Sub
                            End If
                        End If

                        'play/pause
                        If mouseposx3 > widthScreen - SurfaceControls.SurfaceDescription.Width AndAlso mouseposx3 < widthScreen - SurfaceControls.SurfaceDescription.Width + 22 AndAlso mouseposy3 > 5 AndAlso mouseposy3 < 26 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    ' Play/pause acts only on the first call of a press, because
                                    ' its action sits inside the code-change check.
                                    isoverbut = 20

                                    If isoverbut <> oldisoverbut Then
                                        If Not GameListType = 45 Then
                                            If GameListType = 400 Then
                                                ' On the DVD list, play/pause is sent as key status
                                                ' "1", so the following test always takes its empty
                                                ' branch.
                                                KeyPressStatusActual = "1"
                                                If KeyPressStatusActual = "1" Then
                                                Else
                                                    ResetKey = False
                                                End If
                                            Else
                                                ' And binds tighter than Or. Music starts
                                                ' (soundplaying True, fade 1) when both mp3stream
                                                ' and AmbMP3 are stopped, or when fade is 0 or 6.
                                                ' Otherwise it stops (fade 0, soundplaying False).
                                                ' For example, with mp3stream playing and fade at 1,
                                                ' the result is fade 0.
                                                If Bass.BASS_ChannelIsActive(mp3stream) = BassLib2.Bass.PlayingMode.Stopped And Bass.BASS_ChannelIsActive(AmbMP3) = BassLib2.Bass.PlayingMode.Stopped Or fade = 0 Or fade = 6 Then
                                                    soundplaying = True
                                                    If Not fade = 1 Then fade = 1
                                                Else
                                                    If Not fade = 0 Then fade = 0
                                                    soundplaying = False
                                                End If
                                            End If

                                        Else
                                            ' On list type 45, video is toggled instead: paused
                                            ' when IsPlaying returns 1, played otherwise.
                                            If IsPlaying() = 1 Then
                                                PauseVideo()
                                            Else
                                                PlayVideo()
                                            End If

                                        End If
                                        PlaySelectWAV()
                                    End If
                                Else
                                    isoverbut = 21
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 20 Then
                                            If Not oldisoverbut = 21 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If
                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If

                    Else


                        'vol down
                        If mouseposx3 > ThemePositions.MediaControl.X + 95 AndAlso mouseposx3 < ThemePositions.MediaControl.X + 22 + 95 AndAlso mouseposy3 > ThemePositions.MediaControl.Y + 5 AndAlso mouseposy3 < ThemePositions.MediaControl.Y + ThemePositions.MediaControl.Height - 5 Then

                            ' V2 layout uses the same x offsets from MediaControl.X. The y range
                            ' is MediaControl.Y+5 to Y+Height-5, exclusive, so a height of 32
                            ' gives Y+6 to Y+26.
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 24

                                    If Not KeyPressStatusActual = "VOLDOWN" Then KeyWait = 0
                                    KeyPressStatusActual = "VOLDOWN"

                                    ResetKey = False
                                    If isoverbut <> oldisoverbut Then
                                        PlaySelectWAV()

                                    End If
                                Else
                                    isoverbut = 25
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 25 Then
                                            If Not oldisoverbut = 24 Then
                                                PlayFocusWAV()
                                            End If
                                        End If

                                    End If
                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If

                        'vol up
                        If mouseposx3 > ThemePositions.MediaControl.X + 120 AndAlso mouseposx3 < ThemePositions.MediaControl.X + 22 + 120 AndAlso mouseposy3 > ThemePositions.MediaControl.Y + 5 AndAlso mouseposy3 < ThemePositions.MediaControl.Y + ThemePositions.MediaControl.Height - 5 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 26
                                    If Not KeyPressStatusActual = "VOLUP" Then KeyWait = 0
                                    KeyPressStatusActual = "VOLUP"

                                    ResetKey = False
                                    If isoverbut <> oldisoverbut Then
                                        PlaySelectWAV()

                                    End If
                                Else
                                    isoverbut = 27
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 26 Then
                                            If Not oldisoverbut = 27 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If
                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If


                        'next
                        If mouseposx3 > ThemePositions.MediaControl.X + 59 AndAlso mouseposx3 < ThemePositions.MediaControl.X + 22 + 59 AndAlso mouseposy3 > ThemePositions.MediaControl.Y + 5 AndAlso mouseposy3 < ThemePositions.MediaControl.Y + ThemePositions.MediaControl.Height - 5 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    ' The V2 next button repeats the classic next logic: it
                                    ' emulates a RIGHT key on list types 45 and 400, and stops the
                                    ' stream elsewhere.
                                    isoverbut = 28

                                    If isoverbut <> oldisoverbut Then
                                        If GameListType = 45 Or GameListType = 400 Then
                                            If Not KeyPressStatusActual = "RIGHT" Then KeyWait = 0
                                            KeyPressStatusActual = "RIGHT"

                                            ResetKey = False
                                        Else
                                            If CurrentStation = "" Then
                                                Bass.BASS_ChannelStop(mp3stream)
                                            End If

                                            Songchange = 0


                                        End If
                                        PlaySelectWAV()

                                    End If
                                Else
                                    isoverbut = 29
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 28 Then
                                            If Not oldisoverbut = 29 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If

                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If


                        'left
                        If mouseposx3 > ThemePositions.MediaControl.X + 35 AndAlso mouseposx3 < ThemePositions.MediaControl.X + 22 + 35 AndAlso mouseposy3 > ThemePositions.MediaControl.Y + 5 AndAlso mouseposy3 < ThemePositions.MediaControl.Y + ThemePositions.MediaControl.Height - 5 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    ' The V2 previous button repeats the classic previous logic,
                                    ' including setting min on other list types.
                                    isoverbut = 22

                                    If isoverbut <> oldisoverbut Then
                                        If GameListType = 45 Or GameListType = 400 Then
                                            If Not KeyPressStatusActual = "LEFT" Then KeyWait = 0
                                            KeyPressStatusActual = "LEFT"

                                            ResetKey = False
                                        Else
                                            min = True

                                            If CurrentStation = "" Then
                                                Bass.BASS_ChannelStop(mp3stream)
                                            End If

                                            Songchange = 0


                                        End If
                                        PlaySelectWAV()

                                    End If

                                Else
                                    isoverbut = 23

                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 22 Then
                                            If Not oldisoverbut = 23 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If

                                    tdown = False
                                End If
                                oldisoverbut = isoverbut

                                Exit Sub

                            End If

                        End If

                        'play/pause
                        If mouseposx3 > ThemePositions.MediaControl.X AndAlso mouseposx3 < ThemePositions.MediaControl.X + 22 AndAlso mouseposy3 > ThemePositions.MediaControl.Y + 5 AndAlso mouseposy3 < ThemePositions.MediaControl.Y + ThemePositions.MediaControl.Height - 5 Then
                            If HideToolbar < 2 Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    ' V2 play/pause repeats the classic logic: a "1" key on DVD,
                                    ' video toggle on type 45, and music fade elsewhere.
                                    isoverbut = 20

                                    If isoverbut <> oldisoverbut Then
                                        If Not GameListType = 45 Then
                                            If GameListType = 400 Then
                                                KeyPressStatusActual = "1"
                                                If KeyPressStatusActual = "1" Then
                                                Else
                                                    ResetKey = False
                                                End If
                                            Else
                                                If Bass.BASS_ChannelIsActive(mp3stream) = BassLib2.Bass.PlayingMode.Stopped And Bass.BASS_ChannelIsActive(AmbMP3) = BassLib2.Bass.PlayingMode.Stopped Or fade = 0 Or fade = 6 Then
                                                    soundplaying = True
                                                    If Not fade = 1 Then fade = 1
                                                Else
                                                    If Not fade = 0 Then fade = 0
                                                    soundplaying = False
                                                End If
                                            End If

                                        Else
                                            If IsPlaying() = 1 Then
                                                PauseVideo()
                                            Else
                                                PlayVideo()
                                            End If

                                        End If
                                        PlaySelectWAV()
                                    End If
                                Else
                                    isoverbut = 21
                                    If Not oldisoverbut = isoverbut Then
                                        If Not oldisoverbut = 20 Then
                                            If Not oldisoverbut = 21 Then
                                                PlayFocusWAV()
                                            End If
                                        End If
                                    End If
                                    tdown = False
                                End If
                                oldisoverbut = isoverbut
                                Exit Sub

                            End If
                        End If


                    End If

                End If

            End If


            If IsV2Theme = False Then
                'back
                If mouseposx3 > 132 And mouseposx3 < 153 And mouseposy3 > 9 And mouseposy3 < 31 Then
                    ' The classic back button's fixed box covers x 133 to 152 and y 10 to 30,
                    ' exclusive bounds.
                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            tdown = True
                            DialogBox.Enabled = False
                            isoverbut = 5
                            back.DrawFast(0, 0, surfaceBackselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        Else
                            tdown = False
                            back.DrawFast(0, 0, surfaceBackfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        End If
                        ' Code 2 replaces the 5 set while pressed. The back action itself happens
                        ' later, in the press block and the BACK handling at the end.
                        isoverbut = 2
                    End If
                End If
            Else
                ' The V2 back hit box is inset by width/7.5 and height/8, compared as Double
                ' without rounding. A 75 by 40 image at X gives x X+10 to X+65.
                If mouseposx3 > ThemePositions.BackButtonOver.X + (ThemePositions.BackButtonOver.Width / 7.5) And _
                mouseposx3 < ThemePositions.BackButtonOver.X + ThemePositions.BackButtonOver.Width - (ThemePositions.BackButtonOver.Width / 7.5) And _
                mouseposy3 > ThemePositions.BackButtonOver.Y + (ThemePositions.BackButtonOver.Height / 8) And _
                mouseposy3 < ThemePositions.BackButtonOver.Y + ThemePositions.BackButtonOver.Height - (ThemePositions.BackButtonOver.Height / 8) Then

                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            tdown = True
                            DialogBox.Enabled = False
                            isoverbut = 5
                            back.DrawFast(ThemePositions.BackButtonDown.X, ThemePositions.BackButtonDown.Y, surfaceBackselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        Else
                            tdown = False
                            back.DrawFast(ThemePositions.BackButtonOver.X, ThemePositions.BackButtonOver.Y, surfaceBackfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                        End If
                        isoverbut = 2
                    End If

                End If
            End If


            If IsV2Theme = False Then
                ' The classic help box covers x 195 to 215 and y 10 to 30.
                If mouseposx3 > 194 And mouseposx3 < 216 And mouseposy3 > 9 And mouseposy3 < 31 Then
                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            tdown = True
                            DialogBox.Enabled = False
                            isoverbut = 5
                            back.DrawFast(0, 0, surfaceHelpselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                        Else
                            tdown = False
                            back.DrawFast(0, 0, surfaceHelpfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                        End If
                        ' Code 3 triggers the help popup in the action block near the end when
                        ' pressed.
                        isoverbut = 3
                    End If
                End If
            Else
                ' V2 help uses the same width/7.5 and height/8 insets as the V2 back button.
                If mouseposx3 > ThemePositions.HelpButtonOver.X + (ThemePositions.HelpButtonOver.Width / 7.5) And _
              mouseposx3 < ThemePositions.HelpButtonOver.X + ThemePositions.HelpButtonOver.Width - (ThemePositions.HelpButtonOver.Width / 7.5) And _
              mouseposy3 > ThemePositions.HelpButtonOver.Y + (ThemePositions.HelpButtonOver.Height / 8) And _
              mouseposy3 < ThemePositions.HelpButtonOver.Y + ThemePositions.HelpButtonOver.Height - (ThemePositions.HelpButtonOver.Height / 8) Then
                    If HideToolbar < 2 Then
                        If MouseIsDown = True Then
                            tdown = True
                            DialogBox.Enabled = False
                            isoverbut = 5
                            back.DrawFast(ThemePositions.HelpButtonDown.X, ThemePositions.HelpButtonDown.Y, surfaceHelpselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                        Else
                            tdown = False
                            back.DrawFast(ThemePositions.HelpButtonOver.X, ThemePositions.HelpButtonOver.Y, surfaceHelpfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))

                        End If
                        isoverbut = 3
                    End If
                End If
            End If


            If IsV2Theme = False Then
                If ShowButtons Then
                    If Not ArcadeMode Then
                        If DisableExit = False Or ServiceMode Then
                            ' The classic exit box is the size of surfaceexitnofocus, placed 50
                            ' pixels from the right edge at y 42. It is tested only when exit is
                            ' allowed and arcade mode is off.
                            If mouseposx3 > widthScreen - 50 And mouseposx3 < widthScreen - 50 + surfaceexitnofocus.SurfaceDescription.Width And mouseposy3 > 42 And mouseposy3 < 42 + surfaceexitnofocus.SurfaceDescription.Height Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 5
                                    back.DrawFast(widthScreen - 50, 42, surfaceexitselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                Else
                                    tdown = False
                                    back.DrawFast(widthScreen - 50, 42, surfaceexitfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                End If
                                ' Code 4 runs the close sequence in the exit action block when
                                ' pressed.
                                isoverbut = 4
                            End If
                        End If
                    End If

                    If Not ArcadeMode Then
                        If ShowButtons Then

                            If EnableStartPage = True Then
                                ' Home sits immediately left of exit, one exit-image width plus 5
                                ' further left. With widthScreen 1280 and a 40-pixel exit image,
                                ' exit covers x 1230 to 1270 and home covers 1185 to 1225.
                                If mouseposx3 > widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5) And mouseposx3 < widthScreen - 50 + surfaceexitnofocus.SurfaceDescription.Width - (surfaceexitnofocus.SurfaceDescription.Width + 5) And mouseposy3 > 42 And mouseposy3 < 42 + surfaceexitnofocus.SurfaceDescription.Height Then
                                    If MouseIsDown = True Then
                                        DialogBox.Enabled = False
                                        tdown = True
                                        isoverbut = 6
                                        ' Pressed and hover both draw surfacehomefocus.
                                        ' globalamoffsetMenu is always 0 in this non-arcade
                                        ' branch, so the draw y matches the hit-test y of 42.
                                        back.DrawFast(widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5), 42 - globalamoffsetMenu, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                    Else
                                        tdown = False
                                        back.DrawFast(widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5), 42 - globalamoffsetMenu, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                    End If
                                    isoverbut = 6
                                End If
                            End If

                        End If
                    End If

                End If
            Else
                If ShowButtons Then
                    If Not ArcadeMode Then
                        If DisableExit = False Or ServiceMode Then
                            ' The V2 exit and home tests use inclusive bounds on the NoFocus
                            ' rectangle, unlike the exclusive tests used elsewhere.
                            If mouseposx3 >= ThemePositions.ExitNoFocus.X And mouseposx3 <= ThemePositions.ExitNoFocus.X + ThemePositions.ExitNoFocus.Width And mouseposy3 >= ThemePositions.ExitNoFocus.Y And mouseposy3 <= ThemePositions.ExitNoFocus.Y + ThemePositions.ExitNoFocus.Height Then
                                If MouseIsDown = True Then
                                    DialogBox.Enabled = False
                                    tdown = True
                                    isoverbut = 5
                                    back.DrawFast(ThemePositions.ExitSelect.X, ThemePositions.ExitSelect.Y, surfaceexitselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                Else
                                    tdown = False
                                    back.DrawFast(ThemePositions.ExitFocus.X, ThemePositions.ExitFocus.Y, surfaceexitfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                End If
                                isoverbut = 4
                            End If
                        End If
                    End If

                    If Not ArcadeMode Then
                        If ShowButtons Then

                            If EnableStartPage = True Then
                                ' V2 home draws at the HomeFocus position for both press states
                                ' and sets code 6.
                                If mouseposx3 >= ThemePositions.HomeNoFocus.X And mouseposx3 <= ThemePositions.HomeNoFocus.X + ThemePositions.HomeNoFocus.Width And mouseposy3 >= ThemePositions.HomeNoFocus.Y And mouseposy3 <= ThemePositions.HomeNoFocus.Y + ThemePositions.HomeNoFocus.Height Then
                                    If MouseIsDown = True Then
                                        DialogBox.Enabled = False
                                        tdown = True
                                        isoverbut = 6
                                        back.DrawFast(ThemePositions.HomeFocus.X, ThemePositions.HomeFocus.Y, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                    Else
                                        tdown = False
                                        back.DrawFast(ThemePositions.HomeFocus.X, ThemePositions.HomeFocus.Y, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                                    End If
                                    isoverbut = 6
                                End If
                            End If

                        End If
                    End If

                End If
            End If
        End If

        'do the menu
        If HorizMenuSelected = 4 And isoverbut = 0 Then
            If DisableExit = False Or ServiceMode Then
                ' When the keyboard menu highlights exit and no mouse hit occurred, an ENTER key
                ' status is turned into a mouse press, so exit follows the same path as a click.
                If KeyPressStatus = "ENTER" Then MouseIsDown = True
                If MouseIsDown = True Then
                    DialogBox.Enabled = False
                    tdown = True
                    ' Setting code 4 with tdown True here leads to the exit action block below on
                    ' this same call.
                    isoverbut = 4
                    If IsV2Theme = False Then
                        ' This draw uses the arcade offset because this block has no arcade-mode
                        ' check, unlike the mouse exit test.
                        back.DrawFast(widthScreen - 50, 42 - globalamoffsetMenu, surfaceexitselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    Else
                        back.DrawFast(ThemePositions.ExitSelect.X, ThemePositions.ExitSelect.Y, surfaceexitselect, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    End If
                Else
                    isoverbut = 4
                    ' Saving the old code now stops the change check below from playing a focus
                    ' sound merely because the keyboard selection sits on exit.
                    oldisoverbut = isoverbut
                    If tdown = True Then PlaySelectWAV()
                    oldisoverbut = isoverbut
                    tdown = False
                    If IsV2Theme = False Then
                        back.DrawFast(widthScreen - 50, 42 - globalamoffsetMenu, surfaceexitfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    Else
                        back.DrawFast(ThemePositions.ExitFocus.X, ThemePositions.ExitFocus.Y, surfaceexitfocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    End If

                End If

            End If
        End If
        ' The keyboard home selection works only when a start page exists. It reaches the home
        ' action block through code 6, the same way as a mouse press.
        If HorizMenuSelected = 3 And isoverbut = 0 Then
            If EnableStartPage = True Then
                If KeyPressStatus = "ENTER" Then MouseIsDown = True
                If MouseIsDown = True Then
                    DialogBox.Enabled = False
                    tdown = True
                    isoverbut = 6
                    If IsV2Theme = False Then
                        back.DrawFast(widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5), 42 - globalamoffsetMenu, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    Else
                        back.DrawFast(ThemePositions.HomeFocus.X, ThemePositions.HomeFocus.Y, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    End If
                    ' Unlike the exit case, MouseIsDown is cleared after drawing, so an
                    ' ENTER-driven press is consumed within this call.
                    MouseIsDown = False
                Else
                    isoverbut = 6
                    oldisoverbut = isoverbut
                    If tdown = True Then PlaySelectWAV()
                    oldisoverbut = isoverbut
                    tdown = False
                    If IsV2Theme = False Then
                        back.DrawFast(widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5), 42 - globalamoffsetMenu, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    Else
                        back.DrawFast(ThemePositions.HomeFocus.X, ThemePositions.HomeFocus.Y, surfacehomefocus, (DrawFastWait Or DrawFastFlags.SourceColorKey))
                    End If
                End If
            End If


        End If

        ' Sounds play only when the code changes to a nonzero value: select plus HorizMenuSelected
        ' 1 for a press, focus otherwise. Moving off every button (code 0) is silent.
        If isoverbut <> oldisoverbut Then
            If isoverbut > 0 Then
                oldisoverbut = isoverbut
                If tdown = True Then
                    PlaySelectWAV()
                    HorizMenuSelected = 1
                Else
                    PlayFocusWAV()
                End If
            End If

        End If
        ' The saved code becomes the baseline for the next call's change checks and for the
        ' ResetKey test at the top.
        oldisoverbut = isoverbut

        If Not axWebBrowser1 Is Nothing Then
            ' On list type 30, the browser control is disabled whenever the cursor is on any
            ' toolbar button and re-enabled once it leaves.
            If isoverbut = 0 And GameListType = 30 Then
                If axWebBrowser1.Enabled = False Then
                    axWebBrowser1.Enabled = True
                End If
            End If
            If isoverbut > 0 And GameListType = 30 Then
                If axWebBrowser1.Enabled = True Then
                    axWebBrowser1.Enabled = False
                End If
            End If
        End If

        ' playedselect limits this block to once per press: it becomes True on the first pressed
        ' call and resets only on a call with no press.
        If tdown = True Then
            If playedselect = False Then
                playedselect = True
                PlaySelectWAV()

                If isoverbut = 2 Then
                    If tdown = True Then
                        ' On the first call of a back press, list types 45 and 400 get a BACK key
                        ' status and a video stop; other lists get DoBackMouse.
                        If GameListType = 45 Or GameListType = 400 Then
                            KeyPressStatusActual = "BACK"
                            VidStop = True
                        Else
                            DoBackMouse = True
                        End If

                    End If
                End If

            End If
        Else
            ' Any call without a press re-arms the once-per-press block above.
            playedselect = False
        End If

        '**Do Button clicked functions
        'exit
        If isoverbut = 4 Then
            ' The exit action repeats the exit permission check, and DoClose makes the close
            ' sequence start only once. It sets the left menu animation running and stops the
            ' video.
            If tdown = True Then
                If DisableExit = False Or ServiceMode Then
                    If DoClose = False Then

                        VidStop = True
                        DoClose = True
                        DoneMenuAniRight = False
                        DoneMenuAniLeft = True
                        PlaySelectWAV()


                    End If
                End If
            End If

        End If

        'start page
        If isoverbut = 6 Then
            If tdown = True Then
                ' The home action mirrors the wheel button's start-page reset, and it is skipped
                ' when list 8 is already shown with no start submenu open.
                If Not GameListType = 8 Or GlobalStartMenu > 0 Then
                    GlobalStartMenu = 0
                    SpecialFilter = ""
                    GameListTypedone = False
                    GameListType = 8
                    gamestage = 16
                    DoneMenuAniLeft = False
                    DoneMenuAniRight = False
                    gameselected = False
                    VidStop = True
                    oldselectedgame = -20
                End If
            End If

        End If

        'popup help
        If isoverbut = 3 Then
            If tdown = True Then
                ' The help popup does not open when help is already showing (stage 10) or when the
                ' browser or DVD list is shown. Opening it sets stage 10 and LeftMenuScale 0.98.
                If gamestage <> 10 And GameListType <> 30 And GameListType <> 400 Then
                    VidStop = True
                    gamestage = 10
                    LeftMenuScale = 0.98
                    displaybak = True
                End If
            End If

        End If

        ' And binds tighter than Or, so this runs either on a pressed back button or on a BACK key
        ' status from any source.
        If isoverbut = 2 And tdown = True Or KeyPressStatus = "BACK" Then

            If gamestage = 10 Then
                gamestage = 5
                ' Closing help returns to stage 5 and clears every back flag. This includes the
                ' DoBackMouse set earlier in the same call, so a back press while help is open
                ' only closes help.
                DoBackMouse = False
                KeyPressStatus = ""
                KeyPressStatusActual = ""
                DoBack = False
            End If

        End If


    End Sub
End Class
