' Restores the frontend after an external emulator game exits, shuts down video and audio when the
' form closes, and turns remote-control and gamepad input into key states. WndProc maps Media
' Center remote messages to a button name in KeyPressStatusActual and resets KeyWait. Timer4_Tick
' then copies that name into KeyPressStatus on its first tick, and again once KeyWait reaches
' KeyDelay, which gives a repeat delay. The gamepad routines poll each device in
' joy.applicationDevices: two test for an exit combination, and the others compare every poll
' against PrevKeyJoy so that only changes send key-down or key-up calls. Form-level fields carry
' all state between these methods.
Imports RalveRix.support
Imports RalveRix.RalveRix.ModDB
Imports RalveRix.BassLib2
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Zip
Imports RalveRix.Tools
Imports System.Drawing.Imaging
Imports Microsoft.VisualBasic.FileIO
Imports DvdCore

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Mame Daphne Code "

    ''' <summary>
    ''' Brings the frontend back after a game run by an external program has ended, with wstate as
    ''' the window state to restore. It clears pending key input, shows the window again,
    ''' reinitialises drawing, and restarts the timers and input devices that a game run leaves off.
    ''' The DoEvents calls and short sleeps between steps let the form repaint and process queued
    ''' messages before the next step runs.
    ''' </summary>
    Private Sub DoneMAMEDaphneGame(ByVal wstate As FormWindowState)
        ' Both key fields are cleared so that a key captured before or during the game is not
        ' published by Timer4_Tick once the menu is live again.
        KeyPressStatusActual = ""
        KeyPressStatus = ""

        TimerPlayList.Enabled = True

        Application.DoEvents()
        Application.DoEvents()
        Sleep(100)
        ' The window is restored to the passed state and made visible before ReInitDDraw runs.
        ' SetWindowPos is called only in windowed mode.
        Me.WindowState = wstate
        Me.Visible = True
        Application.DoEvents()
        If Windowed = True Then
            SetWindowPos()
        End If
        Application.DoEvents()
        Sleep(100)

        ' Drawing is reinitialised only after the window is visible again; the three False
        ' arguments are passed as they stand.
        ReInitDDraw(False, False, False)

        Application.DoEvents()
        Application.DoEvents()

        Threading.Thread.Sleep(100)
        ' fade is set to 1 only when sound was already playing, so the flag is left alone if
        ' nothing is playing.
        If soundplaying = True Then
            fade = 1
        End If
        Application.DoEvents()
        Me.Visible = True
        Application.DoEvents()

        Threading.Thread.Sleep(100)

        Threading.Thread.Sleep(100)
        Application.DoEvents()
        Threading.Thread.Sleep(100)

        ' The current cursor position is stored as the new baseline in OldMousePosx and
        ' OldMousePosY.
        OldMousePosx = Cursor.Position.X
        OldMousePosY = Cursor.Position.Y

        ' The screensaver timer is re-armed only when an attract-mode delay is configured; with
        ' AttractModetimer at 0 it stays off.
        If AttractModetimer > 0 Then
            ScreenSaver.Enabled = True
        End If

        ' Timer4 drives key publishing and the mouse-hide flag, so remote and keyboard input do
        ' nothing until it runs again.
        Timer1.Enabled = True
        Timer4.Enabled = True


        ' These fields reset menu and cursor state, and RunningGame = False marks the game as
        ' finished for code that checks it.
        CursorShowTimerCount = 58
        LeftMenuScale = 0.05
        oldselectedgame = -21
        RunningGame = False


        ' Input devices are refreshed only when their input path is enabled, so that state read
        ' after the game comes from the devices as they are now.
        If EnableJoystick Then
            joy.RefreshDevice()
        End If
        If KeyboardDirectInput Then
            keyboard.RefreshDevice()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Runs when the form starts closing. DoClose is set first, and then the two video players and
    ''' the BASS audio library are released. The close is never cancelled.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        DoClose = True

        ' Each shutdown call has its own Try with an empty Catch, so a failure in one step does
        ' not skip the later steps. For each player, StopVideo runs before
        ' UninitializeVideoPlayer.
        Try
            Functions.StopVideo()
        Catch ex As Exception

        End Try
        Try
            Functions.UninitializeVideoPlayer()
        Catch ex As Exception

        End Try
        Try
            Functions2.StopVideo()
        Catch ex As Exception

        End Try
        Try
            Functions2.UninitializeVideoPlayer()
        Catch ex As Exception

        End Try

        ' BASS_Free releases the BASS audio output. It runs after both video players have been
        ' shut down.
        Try
            Bass.BASS_Free()
        Catch ex As Exception

        End Try

        ' Queued messages are pumped and the thread sleeps briefly so that pending work can run
        ' before the form goes away.
        Application.DoEvents()
        Sleep(40)
        Application.DoEvents()

    End Sub

#Region "remote"
    ' API constants for window proc and raw input
    ''' <summary>
    ''' RID_INPUT asks for the whole RAWINPUT block, header and device data.
    ''' </summary>
    ' Fields

#End Region

#Region "Timers"

    Private Sub Timer4_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer4.Tick
        'time for mouse to hide
        If CountTimer > 3 Then
            ' CountTimer runs 1, 2, 3, 4 and then resets on the fifth tick, setting timeformouse.
            ' Starting from 0, the flag is raised every fifth tick.
            CountTimer = 0

            timeformouse = True
        Else
            CountTimer = CountTimer + 1
        End If

        ' While no mouse button is held, timeformouse is raised on every tick, not only every
        ' fifth.
        If MouseIsDown = False Then
            timeformouse = True
        End If

        ' A negative timeforpress suppresses key publishing while it counts up. From -3, it
        ' becomes -2, -1 and 0 over three ticks with KeyPressStatus cleared each time, and
        ' publishing resumes on the fourth tick.
        If timeforpress > -1 Then
            timeforpress = 0
            ' KeyWait = 0 marks a fresh press, which WndProc sets, so it is published at once.
            ' After that, the key is hidden until KeyWait reaches KeyDelay, and from then on it is
            ' published every tick as a repeat.
            If KeyWait = 0 Or KeyWait >= KeyDelay Then
                KeyPressStatus = KeyPressStatusActual
                If KeyPressStatus <> "" Then
                    KeyPressStatusDone = True

                End If
            Else
                KeyPressStatus = ""
            End If
            ' KeyWait grows by 2 per tick until it reaches KeyDelay and then stays put. With
            ' KeyDelay 6: tick 1 publishes and sets 2, ticks 2 and 3 clear and set 4 and 6, and
            ' tick 4 onward publishes on every tick.
            If KeyWait = 0 Or KeyWait < KeyDelay Then
                KeyWait = KeyWait + 2
            End If
        Else
            KeyPressStatus = ""
            timeforpress = timeforpress + 1
        End If

        ' When a reset was requested and the key has been published at least once, the pending key
        ' is dropped. This means a ResetKey press is delivered once instead of repeating.
        If ResetKey = True And KeyPressStatusDone = True Then
            KeyPressStatusActual = ""
            ResetKey = False
            KeyPressStatusDone = False
        End If
    End Sub

#Region "Joystick"

    ''' <summary>
    ''' Intercepts window messages from a Media Center style remote. A recognised button is turned
    ''' into a name string and recorded as the pending key. The message is then consumed and not
    ''' passed on to the base form.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim remotepress As String = Nothing
        Dim remotepressx As Boolean = False
        ' Only WM_APPCOMMAND and WM_INPUT are examined; every other message falls through to the
        ' base handler at the end.
        Select Case m.Msg
            Case WM_APPCOMMAND
                ' Look up the raw button time, because apps DO NOT receive WM_INPUT raw input if WM_APPCOMMAND is handled
                Dim str As String = m.LParam.ToString
                ' Two specific LParam values are treated as PAGEUP and PAGEDOWN by comparing the
                ' LParam's decimal string. Other values go through LookupAppCommand.
                If str = "271777792" Then
                    remotepressx = True
                    remoteprevused = True
                    remotepress = "PAGEUP"
                ElseIf str = "271843328" Then
                    remotepressx = True
                    remoteprevused = True
                    remotepress = "PAGEDOWN"

                Else
                    ' Only the eight buttons listed below set a name. Any other recognised or
                    ' unknown button leaves remotepress as Nothing, so the message reaches the
                    ' base handler.
                    _button = LookupAppCommand(m.LParam.ToInt32)
                    ' Ignore unrecognized buttons
                    If _button <> MCEButton.Unknown Then

                        Select Case _button
                            Case MCEButton.Back
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "BACK"

                            Case MCEButton.Stop 'Issue after pressing ENTER and Media Center kicks in
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "STOP"

                            Case MCEButton.Play
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "PLAY"

                            Case MCEButton.Rewind
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "REWIND"

                            Case MCEButton.Forward
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "FORWARD"

                            Case MCEButton.Replay
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "REPLAY"

                            Case MCEButton.Skip 'Issue after pressing ENTER and Media Center kicks in
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "SKIP"

                            Case MCEButton.Pause
                                remotepressx = True
                                remoteprevused = True
                                remotepress = "PAUSE"
                        End Select

                    End If
                End If
            ' Raw input uses a two-call pattern. The first GetRawInputData call passes a null
            ' buffer only to learn dwSize, and the second fills a buffer of that size.
            Case WM_INPUT
                ' Look up the raw button time
                Dim dwSize As Integer
                ' First get the size of the Data
                GetRawInputData(m.LParam, RID_INPUT, IntPtr.Zero, dwSize, Marshal.SizeOf(GetType(RAWINPUTHEADER)))
                ' A protected buffer needs to be freed
                Dim buffer As IntPtr = IntPtr.Zero
                ' The Finally frees the unmanaged buffer even when marshalling or lookup throws.
                ' It frees only if the allocation succeeded.
                Try
                    ' Allocate some unmanaged memory
                    buffer = Marshal.AllocHGlobal(dwSize)
                    ' Get the Data
                    GetRawInputData(m.LParam, RID_INPUT, buffer, dwSize, Marshal.SizeOf(GetType(RAWINPUTHEADER)))
                    ' At this point, buffer points to an unmanaged chunk of memory
                    ' containing the RAWINPUT structure. Time to convert it to a
                    ' managed structure. We need to marshal this data back out
                    ' onto managed memory in order to work with it effectively.
                    Dim input As RAWINPUT = CType(Marshal.PtrToStructure(buffer, GetType(RAWINPUT)), RAWINPUT)
                    ' Ignore all input but HID devices
                    If (input.header.dwType <> RawInputType.RIM_TYPEHID) Then
                    Else
                        ' The array is sized to dwSizeHid, and LookupRaw reads its first two
                        ' bytes.
                        Dim controlString(input.hid.dwSizeHid - 1) As Byte
                        ' The last field of the RAWDEVICE is the first byte of the
                        ' controlData buffer, and we need to calculate a pointer to it.                        
                        Dim controlData As Int64 = buffer.ToInt64 + Marshal.SizeOf(GetType(RAWINPUT))
                        ' The HID report bytes begin directly after the fixed RAWINPUT structure.
                        ' For example, a buffer at address 1000 with a 40-byte structure gives
                        ' report data at 1040.
                        Dim dataPtr As IntPtr = New IntPtr(controlData)
                        ' Marshal the dat out to our byte array
                        Marshal.Copy(dataPtr, controlString, 0, input.hid.dwSizeHid)
                        ' Now we can access the data. For now, I'm ignoring the Usage
                        ' Page value, but it may be important.                        
                        _button = LookupRaw(controlString(0), controlString(1))
                        ' Only the listed HID buttons produce a name. Any other value leaves the
                        ' message to the base handler.
                        If _button <> MCEButton.Unknown Then
                            Select Case _button
                                Case MCEButton.DVDMenu
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "MENU"
                                Case MCEButton.Pause
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "PAUSE"
                                Case MCEButton.DVDAngle
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "DVDANGLE"
                                Case MCEButton.DVDAudio
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "DVDAUDIO"
                                Case MCEButton.DVDSubtitle
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "DVDSUBTITLE"
                                Case MCEButton.MCE
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "MCE"
                                Case MCEButton.Mute
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "MUTE"
                                Case MCEButton.VolumeDown
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "VOLUMEDOWN"
                                Case MCEButton.VolumeUp
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "VOLUMEUP"
                                Case MCEButton.ChannelDown
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "CHANNELDOWN"
                                Case MCEButton.ChannelUp
                                    remotepressx = True
                                    remoteprevused = True
                                    remotepress = "CHANNELUP"
                            End Select

                        End If
                    End If
                Finally
                    ' Clean up the unmanaged memory
                    If (Not (buffer.Equals(IntPtr.Zero))) Then
                        Marshal.FreeHGlobal(buffer)
                    End If
                End Try

        End Select
        ' In VB a Nothing string equals "", so an unmatched message fails this test. A matched
        ' press makes KeyWait 0 so Timer4_Tick publishes it on its next tick, and setting
        ' KeyPressTimerCount and GameMenuScale here restarts those values.
        If remotepress <> "" And remotepressx <> False Then
            KeyPressTimerCount = 0
            KeyPressStatusActual = remotepress
            KeyWait = 0
            GameMenuScale = 0.01

        Else
            ' Messages not turned into a remote key keep their default form handling. This
            ' includes non-HID raw input and unmatched app commands.
            MyBase.WndProc(m)

        End If

    End Sub

    ''' <summary>
    ''' Returns True when any enabled gamepad holds the stick left and up together with the fourth,
    ''' fifth and sixth buttons. The code treats a button as pressed when bit &amp;H80 of its byte
    ''' is set.
    ''' </summary>
    Private Function CheckJoystickExit() As Boolean
        Try
            If Not EnableJoystick Then
                Return (False)
            End If

            ' After GetData for each device index, the method reads the shared joystick.state, so
            ' each iteration sees that device's latest poll.
            For ReusedInt = 0 To joy.applicationDevices.GetUpperBound(0)
                joy.GetData(ReusedInt)
                Dim Buttons() As Byte = joystick.state.GetButtons
                ' An axis must pass -500 to count; for example, X = -300 is inside the dead zone
                ' and does not count as left.
                If joystick.state.X < -500 Then
                    If joystick.state.Y < -500 Then
                        If 0 <> (Buttons(3) And &H80) Then
                            If 0 <> (Buttons(4) And &H80) Then
                                If 0 <> (Buttons(5) And &H80) Then
                                    Return (True)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' No device matched, or the joystick is disabled. Any exception also returns False,
            ' for example a button array with fewer than six entries.
            Return (False)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Checks a configurable exit combination from AdvEmuConfig.GamePadExitCont. A device matches
    ''' when every control the configuration requires is active at the same moment. The first
    ''' matching device returns True.
    ''' </summary>
    Private Function CheckJoystickExitAdv() As Boolean
        Try
            If Not EnableJoystick Then
                Return (False)
            End If

            For ReusedInt = 0 To joy.applicationDevices.GetUpperBound(0)
                joy.GetData(ReusedInt)
                ' FirstLetAlone starts True and is cleared by any required control that is not
                ' active. If the configuration requires no controls, the first device polled
                ' matches at once.
                Dim FirstLetAlone As Boolean = True
                Dim Buttons() As Byte = joystick.state.GetButtons
                ' Each required direction must be past the 500 dead zone. For example, with Left
                ' required, X = -700 keeps the match, while X = -400 clears it because -400 >=
                ' -500.
                If AdvEmuConfig.GamePadExitCont.Left And joystick.state.X >= -500 Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Right And joystick.state.X <= 500 Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Up And joystick.state.Y >= -500 Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Down And joystick.state.Y <= 500 Then
                    FirstLetAlone = False
                End If


                If AdvEmuConfig.GamePadExitCont.Button1 And 0 = (Buttons(0) And &H80) Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button2 And 0 = (Buttons(1) And &H80) Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button3 And 0 = (Buttons(2) And &H80) Then
                    FirstLetAlone = False
                End If


                If AdvEmuConfig.GamePadExitCont.Button4 And 0 = (Buttons(3) And &H80) Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button5 And 0 = (Buttons(4) And &H80) Then
                    FirstLetAlone = False
                End If
                If AdvEmuConfig.GamePadExitCont.Button6 And 0 = (Buttons(5) And &H80) Then
                    FirstLetAlone = False
                End If
                ' Buttons 7 to 10 are checked only when the button array is long enough. An array
                ' with upper bound 7 tests buttons 7 and 8 and skips 9 and 10, so a requirement on
                ' a missing button never clears the match.
                If Buttons.GetUpperBound(0) > 5 Then
                    If AdvEmuConfig.GamePadExitCont.Button7 And 0 = (Buttons(6) And &H80) Then
                        FirstLetAlone = False
                    End If
                End If
                If Buttons.GetUpperBound(0) > 6 Then
                    If AdvEmuConfig.GamePadExitCont.Button8 And 0 = (Buttons(7) And &H80) Then
                        FirstLetAlone = False
                    End If
                End If
                If Buttons.GetUpperBound(0) > 7 Then
                    If AdvEmuConfig.GamePadExitCont.Button9 And 0 = (Buttons(8) And &H80) Then
                        FirstLetAlone = False
                    End If
                End If
                If Buttons.GetUpperBound(0) > 8 Then
                    If AdvEmuConfig.GamePadExitCont.Button10 And 0 = (Buttons(9) And &H80) Then
                        FirstLetAlone = False
                    End If
                End If
                ' The match is judged per device, so required controls must all be active on the
                ' same gamepad.
                If FirstLetAlone Then
                    Return (True)
                End If
            Next
            Return (False)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Turns gamepad state into synthesized key presses with a fixed mapping: four directions and
    ''' six buttons, each to its own key code. Each poll is compared with PrevKeyJoy, so a key-down
    ''' is sent only when a control becomes active and a key-up only when it is released.
    ''' </summary>
    Private Function JoystickDpahne() As Boolean
        Try
            If Not EnableJoystick Then
                Return (False)
            End If
            ' NewKey is a structure declared once before the loop; its fields start False and are
            ' only ever set to True below.
            Dim NewKey As GamePadControlExit


            ' Each device is polled in turn, and PrevKeyJoy is updated at the end of every
            ' iteration.
            For ReusedInt = 0 To joy.applicationDevices.GetUpperBound(0)
                joy.GetData(ReusedInt)

                Dim Buttons() As Byte = joystick.state.GetButtons
                ' The same ±500 dead zone as the exit checks applies, so a stick near centre sets
                ' no direction.
                If joystick.state.X < -500 Then
                    NewKey.Left = True
                End If
                If joystick.state.X > 500 Then
                    NewKey.Right = True
                End If
                If joystick.state.Y < -500 Then
                    NewKey.Up = True
                End If
                If joystick.state.Y > 500 Then
                    NewKey.Down = True
                End If
                ' Buttons count as pressed when bit &H80 is set. Only the first six buttons are
                ' mapped here.
                If 0 <> (Buttons(0) And &H80) Then
                    NewKey.Button1 = True
                End If
                If 0 <> (Buttons(1) And &H80) Then
                    NewKey.Button2 = True
                End If
                If 0 <> (Buttons(2) And &H80) Then
                    NewKey.Button3 = True
                End If
                If 0 <> (Buttons(3) And &H80) Then
                    NewKey.Button4 = True
                End If
                If 0 <> (Buttons(4) And &H80) Then
                    NewKey.Button5 = True
                End If
                If 0 <> (Buttons(5) And &H80) Then
                    NewKey.Button6 = True
                End If

                ' Key is set to 1 before every call. The same pattern follows for each control:
                ' down when newly active, up when newly released, nothing while unchanged.
                Dim Key As Byte
                ' For example, if Left is held for three polls, only the first poll sends a down.
                ' The poll after release sends the up.
                If NewKey.Left Then


                    If PrevKeyJoy.Left = False Then
                        Key = 1
                        Functions.SendVKx(Key, 37, True, False)

                    End If
                Else
                    If PrevKeyJoy.Left Then
                        Key = 1
                        Functions.SendVKUP(Key, 37, True)
                    End If
                End If
                If NewKey.Right Then
                    If PrevKeyJoy.Right = False Then
                        Key = 1
                        Functions.SendVKx(Key, 39, True, False)

                    End If
                Else
                    If PrevKeyJoy.Right Then
                        Key = 1
                        Functions.SendVKUP(Key, 39, True)
                    End If
                End If
                If NewKey.Down Then
                    If PrevKeyJoy.Down = False Then
                        Key = 1
                        Functions.SendVKx(Key, 40, True, False)

                    End If
                Else
                    If PrevKeyJoy.Down Then
                        Key = 1
                        Functions.SendVKUP(Key, 40, True)
                    End If
                End If
                If NewKey.Up Then
                    If PrevKeyJoy.Up = False Then
                        Key = 1
                        Functions.SendVKx(Key, 38, True, False)

                    End If
                Else
                    If PrevKeyJoy.Up Then
                        Key = 1
                        Functions.SendVKUP(Key, 38, True)
                    End If
                End If
                If NewKey.Button1 Then
                    If PrevKeyJoy.Button1 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 17, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button1 Then
                        Key = 1
                        Functions.SendVKUP(Key, 17, True)
                    End If
                End If
                If NewKey.Button2 Then
                    If PrevKeyJoy.Button2 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 18, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button2 Then
                        Key = 1
                        Functions.SendVKUP(Key, 18, True)
                    End If
                End If
                If NewKey.Button3 Then
                    If PrevKeyJoy.Button3 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 32, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button3 Then
                        Key = 1
                        Functions.SendVKUP(Key, 32, True)
                    End If
                End If
                If NewKey.Button4 Then
                    If PrevKeyJoy.Button4 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 53, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button4 Then
                        Key = 1
                        Functions.SendVKUP(Key, 53, True)
                    End If
                End If
                If NewKey.Button5 Then
                    If PrevKeyJoy.Button5 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 49, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button5 Then
                        Key = 1
                        Functions.SendVKUP(Key, 49, True)
                    End If
                End If
                If NewKey.Button6 Then
                    If PrevKeyJoy.Button6 = False Then
                        Key = 1
                        Functions.SendVKx(Key, 50, True, False)

                    End If
                Else
                    If PrevKeyJoy.Button6 Then
                        Key = 1
                        Functions.SendVKUP(Key, 50, True)
                    End If
                End If
                ' Storing the new state here lets the next poll detect changes, and lets
                ' JoystickDpahneUp know which keys are still held.
                PrevKeyJoy = NewKey
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Sends a key-up for every control that PrevKeyJoy still marks as held, using the same key
    ''' codes as JoystickDpahne. Without it, a synthesized key could stay down after gamepad polling
    ''' stops.
    ''' </summary>
    Private Function JoystickDpahneUp() As Boolean
        Try
            Dim Key As Byte
            ' PrevKeyJoy is not cleared here. If JoystickDpahne runs again with the controls idle,
            ' it will send these key-ups a second time.
            If PrevKeyJoy.Left Then

                Key = 1
                Functions.SendVKUP(Key, 37, True)
            End If


            If PrevKeyJoy.Right Then

                Key = 1
                Functions.SendVKUP(Key, 39, True)
            End If

            If PrevKeyJoy.Down Then

                Key = 1
                Functions.SendVKUP(Key, 40, True)
            End If

            If PrevKeyJoy.Up Then

                Key = 1
                Functions.SendVKUP(Key, 38, True)
            End If

            If PrevKeyJoy.Button1 Then

                Key = 1
                Functions.SendVKUP(Key, 17, True)
            End If

            If PrevKeyJoy.Button2 Then

                Key = 1
                Functions.SendVKUP(Key, 18, True)
            End If

            If PrevKeyJoy.Button3 Then

                Key = 1
                Functions.SendVKUP(Key, 32, True)
            End If

            If PrevKeyJoy.Button4 Then

                Key = 1
                Functions.SendVKUP(Key, 53, True)
            End If

            If PrevKeyJoy.Button5 Then
                Key = 1
                Functions.SendVKUP(Key, 49, True)
            End If

            If PrevKeyJoy.Button6 Then

                Key = 1
                Functions.SendVKUP(Key, 50, True)
            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Works like JoystickDpahne, but key codes come from AdvEmuConfig.MapGamePadCont and up to ten
    ''' buttons are supported. A control whose mapped code is 0 or less is ignored entirely.
    ''' </summary>
    Private Function JoystickEmu() As Boolean
        Try

            If Not EnableJoystick Then
                Return (False)
            End If
            ' NewKey fields start False, and only controls found active on this poll are set to
            ' True.
            Dim NewKey As GamePadControlExit


            For ReusedInt = 0 To joy.applicationDevices.GetUpperBound(0)
                joy.GetData(ReusedInt)

                Dim Buttons() As Byte = joystick.state.GetButtons
                If joystick.state.X < -500 Then
                    NewKey.Left = True
                End If
                If joystick.state.X > 500 Then
                    NewKey.Right = True
                End If
                If joystick.state.Y < -500 Then
                    NewKey.Up = True
                End If
                If joystick.state.Y > 500 Then
                    NewKey.Down = True
                End If


                If 0 <> (Buttons(0) And &H80) Then
                    NewKey.Button1 = True

                End If
                If 0 <> (Buttons(1) And &H80) Then
                    NewKey.Button2 = True

                End If
                If 0 <> (Buttons(2) And &H80) Then
                    NewKey.Button3 = True

                End If
                If 0 <> (Buttons(3) And &H80) Then
                    NewKey.Button4 = True

                End If
                If 0 <> (Buttons(4) And &H80) Then
                    NewKey.Button5 = True

                End If
                If 0 <> (Buttons(5) And &H80) Then
                    NewKey.Button6 = True

                End If
                ' Buttons 7 to 10 are read only if the device reports that many. With six buttons
                ' (upper bound 5), they stay False and never send keys.
                If Buttons.GetUpperBound(0) > 5 Then
                    If 0 <> (Buttons(6) And &H80) Then
                        NewKey.Button7 = True
                    End If
                End If
                If Buttons.GetUpperBound(0) > 6 Then
                    If 0 <> (Buttons(7) And &H80) Then
                        NewKey.Button8 = True
                    End If
                End If
                If Buttons.GetUpperBound(0) > 7 Then
                    If 0 <> (Buttons(8) And &H80) Then
                        NewKey.Button9 = True
                    End If
                End If
                If Buttons.GetUpperBound(0) > 8 Then
                    If 0 <> (Buttons(9) And &H80) Then
                        NewKey.Button10 = True
                    End If
                End If
                Dim Key As Byte
                ' The mapping value is both the on/off switch and the key code. A value of 0 means
                ' that control sends nothing, neither down nor up.
                If AdvEmuConfig.MapGamePadCont.Left > 0 Then


                    If NewKey.Left Then


                        If PrevKeyJoy.Left = False Then
                            Key = 1
                            ' Unlike JoystickDpahne, key-down here passes False as the third
                            ' argument, while key-up still passes True.
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Left, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Left Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Left, True)
                        End If
                    End If
                End If

                If AdvEmuConfig.MapGamePadCont.Right > 0 Then

                    If NewKey.Right Then
                        If PrevKeyJoy.Right = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Right, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Right Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Right, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Down > 0 Then

                    If NewKey.Down Then
                        If PrevKeyJoy.Down = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Down, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Down Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Down, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Up > 0 Then

                    If NewKey.Up Then
                        If PrevKeyJoy.Up = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Up, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Up Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Up, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button1 > 0 Then

                    If NewKey.Button1 Then
                        If PrevKeyJoy.Button1 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button1, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button1 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button1, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button2 > 0 Then

                    If NewKey.Button2 Then
                        If PrevKeyJoy.Button2 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button2, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button2 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button2, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button3 > 0 Then

                    If NewKey.Button3 Then
                        If PrevKeyJoy.Button3 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button3, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button3 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button3, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button4 > 0 Then

                    If NewKey.Button4 Then
                        If PrevKeyJoy.Button4 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button4, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button4 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button4, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button5 > 0 Then

                    If NewKey.Button5 Then
                        If PrevKeyJoy.Button5 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button5, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button5 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button5, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button6 > 0 Then

                    If NewKey.Button6 Then
                        If PrevKeyJoy.Button6 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button6, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button6 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button6, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button7 > 0 Then

                    If NewKey.Button7 Then
                        If PrevKeyJoy.Button7 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button7, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button7 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button7, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button8 > 0 Then

                    If NewKey.Button8 Then
                        If PrevKeyJoy.Button8 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button8, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button8 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button8, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button9 > 0 Then

                    If NewKey.Button9 Then
                        If PrevKeyJoy.Button9 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button9, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button9 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button9, True)
                        End If
                    End If
                End If
                If AdvEmuConfig.MapGamePadCont.Button10 > 0 Then

                    If NewKey.Button10 Then
                        If PrevKeyJoy.Button10 = False Then
                            Key = 1
                            Functions.SendVKx(Key, AdvEmuConfig.MapGamePadCont.Button10, False, False)

                        End If
                    Else
                        If PrevKeyJoy.Button10 Then
                            Key = 1
                            Functions.SendVKUP(Key, AdvEmuConfig.MapGamePadCont.Button10, True)
                        End If
                    End If
                End If
                ' As in JoystickDpahne, the state saved here drives change detection on the next
                ' poll. Unmapped controls are saved too, but they never send anything.
                PrevKeyJoy = NewKey
            Next
        Catch ex As Exception
        End Try
    End Function
#End Region
#End Region

End Class
