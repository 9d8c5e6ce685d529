' Polls DirectInput game devices and turns their axes and buttons into named commands for the
' form, sends key-up events for emulated keys, and checks exit, any-button and credit
' combinations. It also draws the on-screen volume bar and advances the music playlist on a timer.
' CheckJoystick stores the current command in KeyPressStatusActual. Its previous/next buttons may
' set min and stop mp3stream, which TimerPlayList_Tick then reads to step back or forward one
' track. Every poll loops over joy.applicationDevices and calls joy.GetData for a device before
' reading joystick.state.
#Region " Option Statements / Imports "
Imports System.Threading
Imports System.Windows.Forms.Application
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports Microsoft.DirectX.DirectInput
Imports System.Runtime.InteropServices
Imports Freedb
Imports RalveRix.BassLib2
Imports RalveRix.BassLib2.Bass
#End Region

Partial Public Class mainform
    Inherits System.Windows.Forms.Form


#Region " D e c l a r a t i o n s "



#End Region

#Region " P r o p e r t i e s "

#End Region

#Region " D i r e c t I n p u t "

#Region "B u t t o n ' s   Directinput "

    ''' <summary>
    ''' Releases emulated keys: for each direction or button flagged in PrevKeyJoy, it sends a
    ''' key-up for the key mapped to it in AdvEmuConfig.MapGamePadCont. It never assigns a return
    ''' value, so it yields the Boolean default False, and any exception is swallowed.
    ''' </summary>
    Private Function JoystickEmuUp() As Boolean
        Try

            ' Directions and buttons are handled independently, so several key-ups can go out in
            ' one call when several inputs were flagged.
            If PrevKeyJoy.Left = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Left, True)
            End If
            If PrevKeyJoy.Right = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Right, True)
            End If
            If PrevKeyJoy.Down = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Down, True)
            End If
            If PrevKeyJoy.Up = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Up, True)
            End If

            If PrevKeyJoy.Button1 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button1, True)
            End If
            If PrevKeyJoy.Button2 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button2, True)
            End If
            If PrevKeyJoy.Button3 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button3, True)
            End If
            If PrevKeyJoy.Button4 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button4, True)
            End If
            If PrevKeyJoy.Button5 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button5, True)
            End If
            If PrevKeyJoy.Button6 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button6, True)
            End If
            If PrevKeyJoy.Button7 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button7, True)
            End If
            If PrevKeyJoy.Button8 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button8, True)
            End If
            If PrevKeyJoy.Button9 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button9, True)
            End If
            If PrevKeyJoy.Button10 = True Then
                Functions.SendVKUP(1, AdvEmuConfig.MapGamePadCont.Button10, True)
            End If

        Catch
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the joystick is disabled, when no device matches, or on any exception.
    ''' The loop uses the counter ReusedInt, which is declared outside this method.
    ''' </summary>
    Private Function CheckJosytickExitADV() As Boolean
        Try
            ' testNoGo starts True for each device, and any configured part of the combination
            ' that is not currently held clears it.
            Dim testNoGo As Boolean = True
            Dim buf() As Byte
            If EnableJoystick = False Then Return False


            ' Returns True when one device holds every configured part of the exit combination.
            For ReusedInt = 0 To UBound(joy.applicationDevices)
                ' Loads device ReusedInt, so the following reads of joystick.state refer to that
                ' device.
                joy.GetData(ReusedInt)

                buf = joystick.state.GetButtons()
                testNoGo = True

                ' The axis thresholds are ±500. For example, Right is treated as held only when X
                ' is above 500, so X = 300 clears testNoGo.
                If AdvEmuConfig.GamePadExitCont.Right = True And joystick.state.X <= 500 Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Up = True And joystick.state.Y >= -500 Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Down = True And joystick.state.Y <= 500 Then
                    testNoGo = False
                End If

                ' A button counts as pressed when the high bit (128) of its byte is set. Button1
                ' maps to byte 0 and so on up to Button6 at byte 5.
                If AdvEmuConfig.GamePadExitCont.Button1 = True And 0 = (buf(0) And 128) Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button2 = True And 0 = (buf(1) And 128) Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button3 = True And 0 = (buf(2) And 128) Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button4 = True And 0 = (buf(3) And 128) Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button5 = True And 0 = (buf(4) And 128) Then
                    testNoGo = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button6 = True And 0 = (buf(5) And 128) Then
                    testNoGo = False
                End If
                If testNoGo = True Then
                    Return True
                End If
            Next

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any device has one of buttons 0 to 4 pressed.
    ''' </summary>
    Private Function CheckJoystickAny() As Boolean
        Dim buf() As Byte

        If EnableJoystick = False Then Return False
        Try

            For ReusedInt = 0 To UBound(joy.applicationDevices)
                joy.GetData(ReusedInt)

                buf = joystick.state.GetButtons()

                If 0 <> (buf(0) And 128) OrElse 0 <> (buf(1) And 128) OrElse 0 <> (buf(2) And 128) OrElse 0 <> (buf(3) And 128) OrElse 0 <> (buf(4) And 128) Then
                    Return True
                End If

            Next
            Return False
        Catch
            ' If reading fails, the joystick is switched off for the whole form, and every later
            ' call to these checks returns False straight away.
            Log("ERROR Checking Game Device buttons. Disabling Game Device")
            EnableJoystick = False
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns True when any device has button 5 (byte index 5) pressed. On error it disables the
    ''' joystick in the same way as CheckJoystickAny.
    ''' </summary>
    Private Function CheckJoystickCredit() As Boolean
        Dim buf() As Byte
        If EnableJoystick = False Then Return False
        Try
            For ReusedInt = 0 To UBound(joy.applicationDevices)
                joy.GetData(ReusedInt)
                buf = joystick.state.GetButtons()
                If 0 <> (buf(5) And 128) Then
                    Return True
                End If
            Next
            Return False
        Catch
            Log("ERROR Checking Game Device buttons. Disabling Game Device")
            EnableJoystick = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls each device and maps its stick and buttons to one command string. Later assignments
    ''' override earlier ones, so combinations win over single inputs. For example, button 0 with
    ''' the stick down first gives "DOWN" and then "PAGEDOWN". The result is stored in
    ''' KeyPressStatusActual unless the program is in GameListType 30, where keys or mouse moves are
    ''' sent directly.
    ''' </summary>
    Private Sub CheckJoystick()
        Dim holdpagetime As Boolean = False
        Dim holdpagesystem As Boolean = False
        ' joyprev collects the indexes of pressed buttons as digits; buttons 0 and 2 give "02". It
        ' is not cleared between devices, and it is only tested for being non-empty.
        Dim joyprev As String = Nothing
        Dim testNoGo As Boolean = False

        Dim joypressnumt As Integer




        Dim buf() As Byte

        For ReusedInt = 0 To UBound(joy.applicationDevices)
            joy.GetData(ReusedInt)

            buf = joystick.state.GetButtons()

            joypressnumt = 0
            For Each b As Byte In buf
                If 0 <> (b And 128) Then
                    joyprev = joyprev & joypressnumt.ToString
                End If
                joypressnumt = joypressnumt + 1
            Next

            ' A stick deflection beyond ±500 on either axis counts as input, just as a pressed
            ' button does.
            If joystick.state.X < -500 OrElse joystick.state.X > 500 OrElse joystick.state.Y < -500 OrElse joystick.state.Y > 500 Then
                testNoGo = True
                ' joyprevused remembers that the previous poll saw input, so the release handling
                ' after the loop can clear the held command.
                joyprevused = True
            End If

            If joyprev <> "" Then
                testNoGo = True
                joyprevused = True
            End If

            If testNoGo = True Then
                ' Any input resets KeyPressTimerCount.
                KeyPressTimerCount = 0

                Dim joypress As String
                If joystick.state.X < -500 Then joypress = "LEFT" : holdpagetime = True
                If joystick.state.X > 500 Then joypress = "RIGHT" : holdpagetime = True
                If joystick.state.Y < -500 Then joypress = "UP" : holdpagesystem = True
                If joystick.state.Y > 500 Then joypress = "DOWN" : holdpagesystem = True

                If EnableCustomJoyInput = False Then
                    ' Default layout: button 0 acts as a page shift with the vertical stick,
                    ' button 1 is ENTER, button 2 is a volume shift with the vertical stick, and
                    ' button 3 is BACK.
                    If 0 <> (buf(0) And 128) AndAlso joystick.state.Y > 500 Then joypress = "PAGEDOWN" : holdpagesystem = True
                    If 0 <> (buf(0) And 128) AndAlso joystick.state.Y < -500 Then joypress = "PAGEUP" : holdpagesystem = True
                    If 0 <> (buf(1) And 128) Then joypress = "ENTER"
                    If 0 <> (buf(2) And 128) AndAlso joystick.state.Y > 500 Then joypress = "VOLDOWN" : holdpagesystem = True
                    If 0 <> (buf(2) And 128) AndAlso joystick.state.Y < -500 Then joypress = "VOLUP" : holdpagesystem = True
                    If 0 <> (buf(3) And 128) Then joypress = "BACK"
                    If 0 <> (buf(1) And 128) AndAlso 0 <> (buf(0) And 128) AndAlso 0 <> (buf(2) And 128) Then joypress = "INFO"

                    ' Buttons 4 and 5 act as previous/next track outside GameListType 400. Button
                    ' 4 sets min, and when no station is playing both stop mp3stream, so
                    ' TimerPlayList_Tick moves back or forward one song. In GameListType 400 they
                    ' act as LEFT/RIGHT instead.
                    If 0 <> (buf(4) And 128) Then
                        If GameListType <> 400 Then
                            min = True
                            If CurrentStation = "" Then Bass_ChannelStop(mp3stream)
                        Else
                            joypress = "LEFT"
                        End If
                    End If
                    If 0 <> (buf(5) And 128) Then
                        If GameListType <> 400 Then
                            If CurrentStation = "" Then Bass_ChannelStop(mp3stream)
                        Else
                            joypress = "RIGHT"
                        End If
                    End If
                    If 0 <> (buf(2) And 128) AndAlso 0 <> (buf(0) And 128) Then joypress = "HOME"

                    If EnableAlphaPage = True Then
                        If 0 <> (buf(0) And 128) AndAlso joystick.state.X > 500 Then joypress = "ALPHAPAGEDOWN" : holdpagetime = True
                        If 0 <> (buf(0) And 128) AndAlso joystick.state.X < -500 Then joypress = "ALPHAPAGEUP" : holdpagetime = True
                    End If
                    ' Button 0 on its own, with no other command chosen, gives "1".
                    If joypress = "" AndAlso 0 <> (buf(0) And 128) Then joypress = "1"

                    ' "0 = (x And 128) = False" is True when the button is pressed. Buttons 1 and
                    ' 2 together give MENU, and the next line upgrades this to INFO when button 0
                    ' is also held.
                    If 0 = (buf(1) And 128) = False And 0 = (buf(2) And 128) = False Then joypress = "MENU"
                    If 0 <> (buf(1) And 128) AndAlso 0 <> (buf(0) And 128) AndAlso 0 <> (buf(2) And 128) Then joypress = "INFO"
                Else
                    ' Custom layout: the same command table is used, but the button indexes come
                    ' from CustomJoyInput instead of fixed positions.
                    If 0 <> (buf(CustomJoyInput._Shift1) And 128) AndAlso joystick.state.Y > 500 Then joypress = "PAGEDOWN" : holdpagesystem = True
                    If 0 <> (buf(CustomJoyInput._Shift1) And 128) AndAlso joystick.state.Y < -500 Then joypress = "PAGEUP" : holdpagesystem = True
                    If 0 <> (buf(CustomJoyInput._Select) And 128) Then joypress = "ENTER"
                    If 0 <> (buf(CustomJoyInput._Shift2) And 128) AndAlso joystick.state.Y > 500 Then joypress = "VOLDOWN" : holdpagesystem = True
                    If 0 <> (buf(CustomJoyInput._Shift2) And 128) AndAlso joystick.state.Y < -500 Then joypress = "VOLUP" : holdpagesystem = True
                    If 0 <> (buf(CustomJoyInput._Back) And 128) Then joypress = "BACK"


                    If 0 <> (buf(CustomJoyInput._Previous) And 128) Then
                        If GameListType <> 400 Then
                            min = True
                            If CurrentStation = "" Then Bass_ChannelStop(mp3stream)
                        Else
                            joypress = "LEFT"
                        End If
                    End If
                    If 0 <> (buf(CustomJoyInput._Next) And 128) Then
                        If GameListType <> 400 Then
                            If CurrentStation = "" Then Bass_ChannelStop(mp3stream)
                        Else
                            joypress = "RIGHT"
                        End If
                    End If
                    If 0 <> (buf(CustomJoyInput._Shift1) And 128) AndAlso 0 <> (buf(CustomJoyInput._Shift2) And 128) Then joypress = "HOME"

                    If EnableAlphaPage = True Then
                        If 0 <> (buf(CustomJoyInput._Shift1) And 128) AndAlso joystick.state.X > 500 Then joypress = "ALPHAPAGEDOWN" : holdpagetime = True
                        If 0 <> (buf(CustomJoyInput._Shift1) And 128) AndAlso joystick.state.X < -500 Then joypress = "ALPHAPAGEUP" : holdpagetime = True
                    End If
                    If joypress = "" AndAlso 0 <> (buf(CustomJoyInput._Shift1) And 128) Then joypress = "1"

                    If 0 = (buf(CustomJoyInput._Select) And 128) = False And 0 = (buf(CustomJoyInput._Shift2) And 128) = False Then joypress = "MENU"
                    ' All three of Shift1, Select and Shift2 held gives INFO, overriding MENU set
                    ' on the line above.
                    If 0 = (buf(CustomJoyInput._Shift1) And 128) = False And 0 = (buf(CustomJoyInput._Select) And 128) = False And 0 = (buf(CustomJoyInput._Shift2) And 128) = False Then joypress = "INFO"
                End If
                If Not joypress = "" Then VidStopped = True
                ' If this command is already the active one, it returns without changing anything,
                ' so a held input does not restart the command.
                If KeyPressStatusActual = joypress Then Exit Sub
                ' When a vertical-type and a horizontal-type command both set their hold flags,
                ' the stored status is cleared first.
                If Not holdpagesystem = False Then If holdpagetime = True Then KeyPressStatusActual = ""
                ' In GameListType 30 without mouse emulation, directions and ENTER become
                ' keystrokes through SendKeys, and the method returns without storing a command.
                If GameListType = 30 AndAlso HTMLApps(CurEmulator).MouseEmu = False Then
                    If joypress = "DOWN" Then SendKeys.SendWait("{DOWN}") : Exit Sub
                    If joypress = "UP" Then SendKeys.SendWait("{UP}") : Exit Sub
                    If joypress = "RIGHT" Then SendKeys.SendWait("{RIGHT}") : Exit Sub
                    If joypress = "LEFT" Then SendKeys.SendWait("{LEFT}") : Exit Sub
                    If joypress = "ENTER" Then SendKeys.SendWait("{ENTER}") : Exit Sub
                End If
                ' With mouse emulation, mouse_event flag 1 moves the cursor 4 pixels relative to
                ' its position, and flag 7 (move, left down, left up) clicks.
                If GameListType = 30 AndAlso HTMLApps(CurEmulator).MouseEmu = True Then
                    If joypress = "DOWN" Then mouse_event(1, 0, 4, 0, 0) : Exit Sub
                    If joypress = "UP" Then mouse_event(1, 0, -4, 0, 0) : Exit Sub
                    If joypress = "RIGHT" Then mouse_event(1, 4, 0, 0, 0) : Exit Sub
                    If joypress = "LEFT" Then mouse_event(1, -4, 0, 0, 0) : Exit Sub
                    If joypress = "ENTER" Then mouse_event(7, 0, 0, 0, 0) : Exit Sub
                End If
                KeyPressStatusActual = joypress
                ' A new non-empty command resets KeyWait to 0.
                If Not KeyPressStatusActual = "" Then KeyWait = 0
            End If

        Next
        ' On a poll with no input after one that had input, the held command is cleared, which
        ' acts as the release.
        If Not testNoGo = True AndAlso joyprevused = True Then KeyPressStatusActual = "" : joyprevused = False
        If Not testNoGo = True Then joyprevused = False
        If testNoGo = False Then Exit Sub
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Applies the VOLUP/VOLDOWN commands from KeyPressStatus and then draws a ten-segment volume
    ''' bar with a number while VolWaitShow is below VolWaitMax. Passing DontDraw skips the drawing
    ''' but still updates the counters. In GameListType 400, volume key commands are ignored.
    ''' </summary>
    Public Sub VolumeChange(Optional ByVal DontDraw As Boolean = False)
        If KeyPressStatus = "VOLUP" OrElse KeyPressStatus = "VOLDOWN" Then
            If GameListType = 400 Then Exit Sub
            Dim volt As Integer
            VolWaitShow = 0
            curvol = vol.GetMasterVolume()
            ' Each step changes the master volume by 10, then clamps it. For example, 245 + 10 =
            ' 255 stays 255, 250 becomes 255, and 5 − 10 = −5 becomes 1.
            If KeyPressStatus = "VOLUP" Then volt = curvol + 10
            If KeyPressStatus = "VOLDOWN" Then volt = curvol - 10
            If volt > 249 Then volt = 255
            If volt < 0 Then volt = 1
            DoEvents()
            vol.SetMasterVolume(CShort(volt))
            DoEvents()
            ' The volume is read back after setting, so curvol holds the value the mixer actually
            ' reports.
            curvol = vol.GetMasterVolume()
            DoEvents()
        End If
        ' The ...AUT commands only refresh curvol and restart the display counter, without
        ' changing the volume.
        If KeyPressStatus = "VOLUPAUT" OrElse KeyPressStatus = "VOLDOWNAUT" Then
            If GameListType = 400 Then Exit Sub
            VolWaitShow = 0
            DoEvents()
            curvol = vol.GetMasterVolume()
            DoEvents()
        End If
        If VolWaitShow < VolWaitMax Then
            ' In GameListType 400 the display expires three times faster. When it runs out there,
            ' the video is flagged for redraw instead of drawing the bar.
            If GameListType = 400 Then VolWaitShow = VolWaitShow + 3 Else VolWaitShow = VolWaitShow + 1
            If VolWaitShow >= VolWaitMax AndAlso GameListType = 400 Then
                VideoNeedRefresh = True
                Exit Sub
            End If
            Dim volgreens, volgreens1 As Integer
            If curvol > 0 Then
                ' volgreens is the number of lit segments out of 10. For curvol 128, 128 / 25.5 ≈
                ' 5.02, which gives 5 segments. volgreens1, the number shown, is Int(12.8) = 12.
                volgreens = curvol / 25.5
                volgreens1 = Int(curvol / 10)

            Else
                volgreens = 0
                volgreens1 = 0
            End If

            Dim Dest1 As Rectangle
            Dim Dest2 As Rectangle
            ' The first segment's rectangle is scaled from an 800×600 layout, using
            ' widthScreen/800 and heightScreen/600.
            Dest1.Y = heightScreen / 2 + Int((surfaceVolGreen.SurfaceDescription.Height + 5) * 5)
            Dest1.Width = (surfaceVolGreen.SurfaceDescription.Width / 2.92) * (widthScreen / 800)
            Dest1.X = widthScreen - (surfaceVolGreen.SurfaceDescription.Width + 26) * (widthScreen / 800)
            Dest1.Height = (surfaceVolGreen.SurfaceDescription.Height + 2) * (heightScreen / 600)


            If Not DontDraw Then
                If LeftMenuScale > 0.6 OrElse GameListType = 45 OrElse GameListType = 400 Then
                    Dest2.X = 0
                    Dest2.Y = 0
                    Dest2.Width = surfaceVolGreen.SurfaceDescription.Width
                    Dest2.Height = surfaceVolGreen.SurfaceDescription.Height

                    ' Each further segment is drawn higher up and wider. At 800 pixels wide, the
                    ' width grows by 8 and X moves left by 4, which keeps it centred. Y rises by
                    ' the segment height plus Int(9.8).
                    For ReusedInt = 1 To 10
                        If volgreens >= ReusedInt Then
                            back.Draw(Dest1, surfaceVolGreen, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)
                        Else
                            back.Draw(Dest1, surfaceVolGrey, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)
                        End If
                        Dest1.Width = Dest1.Width + ((4 * (widthScreen / 800))) * 2
                        Dest1.X = Dest1.X - ((4 * (widthScreen / 800)))
                        Dest1.Y = Dest1.Y - Int(surfaceVolGreen.SurfaceDescription.Height + (7 * ((heightScreen / 600) * 1.4)))
                    Next
                    If GameListType = 400 Then
                        ' In GameListType 400 a wider, 26-pixel-high grey strip is drawn over the
                        ' first segment's position.
                        Dest1.Y = heightScreen / 2 + Int((surfaceVolGreen.SurfaceDescription.Height + 5) * 5)
                        Dest1.Width = (surfaceVolGreen.SurfaceDescription.Width / 2.92) * (widthScreen / 800)
                        Dest1.X = widthScreen - (surfaceVolGreen.SurfaceDescription.Width + 26) * (widthScreen / 800)
                        Dest1.Height = (surfaceVolGreen.SurfaceDescription.Height + 2) * (heightScreen / 600)

                        Dest1.Width = Dest1.Width + 28
                        Dest1.Height = 26
                        Dest1.X = Dest1.X - 14
                        Dest1.Y = Dest1.Y + 8
                        back.Draw(Dest1, surfaceVolGrey, DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)
                    End If
                    ' The rectangle is reset to the first segment so the number is placed below
                    ' it.
                    Dest1.Y = heightScreen / 2 + Int((surfaceVolGreen.SurfaceDescription.Height + 5) * 5)
                    Dest1.Width = (surfaceVolGreen.SurfaceDescription.Width / 2.92) * (widthScreen / 800)
                    Dest1.X = widthScreen - (surfaceVolGreen.SurfaceDescription.Width + 26) * (widthScreen / 800)
                    Dest1.Height = (surfaceVolGreen.SurfaceDescription.Height + 2) * (heightScreen / 600)

                    ' Single-digit values are shifted left by 8 scaled units and two-digit values
                    ' by 13, which keeps the number roughly aligned with the bar.
                    If volgreens1 < 10 Then
                        DrawGameTextSelected(CInt(Dest1.X - (8 * ((0.494 * widthScreen / 800) * 1)) - (FontSizeExtra * 0.3)), Dest1.Y + Dest1.Height + 2, Str(volgreens1), False)
                    Else
                        DrawGameTextSelected(CInt(Dest1.X - (13 * ((0.494 * widthScreen / 800) * 1)) - (FontSizeExtra * 0.3)), Dest1.Y + Dest1.Height + 2, Str(volgreens1), False)
                    End If

                End If
            End If
        End If
    End Sub

#Region " P l a y L i s t   T i m e r "

    ''' <summary>
    ''' Starts the next playlist track once the current stream has stopped. It does nothing while a
    ''' radio station is active, while the video-loading thread is alive, or when fade is 6, and it
    ''' turns itself off when no playlist file is set. PlayList entries are used from index 1, so an
    ''' upper bound of 0 means there is nothing to play.
    ''' </summary>
    Private Sub TimerPlayList_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerPlayList.Tick
        If OKTOPLAY = False Then Exit Sub
        If fade = 6 Then Exit Sub
        If UBound(PlayList) = 0 Then Exit Sub

        Dim VidLoadNow As Boolean = False
        If ThreadLoadWMP Is Nothing = True Then
            VidLoadNow = False
        Else
            If ThreadLoadWMP.IsAlive = True Then
                VidLoadNow = True
            End If
        End If

        If Not CurrentStation = "" Then Exit Sub
        If VidLoadNow = True Then Exit Sub
        If MusicPlayListFile = "" Then TimerPlayList.Enabled = False : Exit Sub
        Try
            ' If the current entry no longer matches the playing file, the stream is stopped so
            ' the branch below loads a track.
            If Not PlayList(currentsong) = SongFile Then
                Bass_ChannelStop(mp3stream)
            End If

            If Bass_ChannelIsActive(mp3stream) = PlayingMode.Stopped Then
                LCDText.SongMovie = ""
                ' min makes the step go backwards. The wrap-around works both ways: with 5
                ' entries, 5 + 1 = 6 becomes 1, and 1 − 1 = 0 becomes 5.
                If min = True Then currentsong = currentsong - 1 Else currentsong = currentsong + 1
                If UBound(PlayList) < currentsong Then currentsong = 1
                If currentsong <= 0 Then currentsong = UBound(PlayList)
                Try
                    Try
                        Bass_StreamFree(mp3stream)
                    Catch ex As Exception
                    End Try
                    ' The format is chosen from the lowercased, trimmed path with spaces removed:
                    ' the last 3 or 4 characters pick the WMA, M4A, FLAC or CD loader, and
                    ' anything else uses the generic file stream.
                    If Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", ""), 3) = "wma" Then
                        mp3stream = Bass_WMA_StreamCreateFile(False, PlayList(currentsong), 0, 0, 0)
                        SongFile = PlayList(currentsong)
                    ElseIf Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", ""), 3) = "m4a" Then
                        mp3stream = Bass_MP4_StreamCreateFile(PlayList(currentsong), 0)
                    ElseIf Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", ""), 4) = "flac" Then
                        mp3stream = Bass_FLAC_StreamCreateFile(0, PlayList(currentsong), 0, 0, 0)
                    ElseIf Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", ""), 3) = ".cd" Then
                        ' For ".cd" entries the text before the first dot is the track number on
                        ' drivenum, so "3.cd" plays track 3.
                        mp3stream = Bass_CD_StreamCreate(drivenum, CInt(Split(PlayList(currentsong), ".")(0)), 0)
                    Else
                        mp3stream = Bass_StreamCreateFile(False, PlayList(currentsong), 0, 0, 0)
                    End If
                    SongFile = PlayList(currentsong)
                    Bass_ChannelPlay(mp3stream, -1)
                    ' The position is saved so playback can resume there. Str adds a leading space
                    ' for positive numbers.
                    ini.Write("INTERNAL", "PlayListPosition", Str(currentsong))
                    Exit Sub
                Catch
                    ' A failed load simply ends the tick, and the stopped stream makes the next
                    ' tick try the next entry.
                    Exit Sub
                End Try
            End If
            If EnableJukeBox = True AndAlso Not fade = 6 AndAlso Not fade = 0 Then LCDText.SongMovie = CurrentTracks(currentsong).Title Else LCDText.SongMovie = ""
            ' min is cleared only on a tick where the stream is still active, so a single
            ' previous-track request moves back exactly one song.
            min = False
        Catch
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Each tick runs the screen saver routine with the argument False.
    ''' </summary>
    Private Sub ScreenSaver_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ScreenSaver.Tick
        RunScreenSaver(False)
    End Sub

End Class
