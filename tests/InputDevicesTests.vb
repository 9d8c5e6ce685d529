Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Microsoft.DirectX.DirectInput
Imports RalveRix.RalveRix

''' <summary>The Media Center remote, the DirectInput keyboard and the joystick.</summary>
Public Class InputDevicesTests
    Private Const WM_APPCOMMAND As Integer = &H319, WM_INPUT As Integer = &HFF

    ' The X server's calls, to post a window message the way Mono's own PostMessage queues one.
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
    Private Declare Function XQueryTree Lib "libX11.so.6" (display As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
    Private Declare Function XSendEvent Lib "libX11.so.6" (display As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, xevent As Long()) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (display As IntPtr) As Integer

    ''' <summary>Posts WM_APPCOMMAND to the form in top-level window w, as a remote's button does: an
    ''' X ClientMessage of the atom that Mono's message queue reads as a posted message (hwnd, msg,
    ''' wParam, lParam).</summary>
    Private Shared Sub PostAppCommand(w As String, command As Integer)
        Dim d = XOpenDisplay(IntPtr.Zero), top = New IntPtr(CLng(w)), root, parent, children As IntPtr, count As Integer
        XQueryTree(d, top, root, parent, children, count)
        Dim form = Marshal.ReadIntPtr(children)
        Dim xevent(23) As Long
        xevent(0) = 33 : xevent(4) = top.ToInt64 : xevent(5) = XInternAtom(d, "_SWF_PostMessageAtom", False).ToInt64 : xevent(6) = 32
        xevent(7) = form.ToInt64 : xevent(8) = WM_APPCOMMAND : xevent(9) = form.ToInt64 : xevent(10) = command * 65536
        XSendEvent(d, top, False, IntPtr.Zero, xevent)
        XCloseDisplay(d)
    End Sub

    <Fact> Public Sub RunningWindowAnswersRemoteCommandsAndCustomDirectInputKeys()
        ' The program's folder, copied, with DirectInput keys of custominput.ini (W S J K for up,
        ' down, select, back) and the joystick asked for though none is attached.
        Dim dir = Copy("Input", "DisableMAME=True" & vbCrLf & "KeyboardDirectInput=True" & vbCrLf & "EnableCustomInput=True" & vbCrLf & "EnableJoystick=True" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "config", "custominput.ini"), "[KEYBOARD]" & vbCrLf & "Up=17" & vbCrLf & "Down=31" & vbCrLf & "Select=36" & vbCrLf & "Back=37" & vbCrLf)
        Dim app = Start(dir, "-quick")
        Try
            Dim w As String = Nothing
            Dim title = Function(expected As String, seconds As Integer) As String
                            Dim clock = Stopwatch.StartNew(), now As String = ""
                            Do
                                Threading.Thread.Sleep(200)
                                If w Is Nothing Then w = Window("^RalveRix\|Start")
                                now = ProgramRun.Title(w)
                            Loop Until now.StartsWith("RalveRix|" & expected & "|") OrElse clock.Elapsed.TotalSeconds > seconds OrElse app.HasExited
                            Return now
                        End Function
            ' A key held a fifth of a second, as the user presses it; DirectInput reads held keys.
            Dim press = Function(key As String, expected As String) As String
                            Run("xdotool", "keydown --window " & w & " " & key & " sleep 0.2 keyup --window " & w & " " & key)
                            Return title(expected, 10)
                        End Function
            Dim remote = Function(command As Integer, expected As String) As String
                             PostAppCommand(w, command)
                             Return title(expected, 10)
                         End Function
            Assert.StartsWith("RalveRix|Start..|Multimedia|", title("Start..|Multimedia", 120))
            Dim log = File.ReadAllText(Path.Combine(dir, "LOG", "log.txt"))
            Assert.Contains("Custom Keyboard Input enabled", log)
            Assert.Contains("Using DirectInput for keyboard input", log)
            Assert.Contains("Unable to create a joystick device", log)
            Assert.StartsWith("RalveRix|Start..|More Games & Programs|", press("s", "Start..|More Games & Programs"))
            ' Channel down and up page as PgDn and PgUp do; Back leaves a page as Backspace does.
            Assert.StartsWith("RalveRix|Start..|Exit/Shutdown|", remote(&H1034, "Start..|Exit/Shutdown"))
            Assert.StartsWith("RalveRix|Start..|Multimedia|", remote(&H1033, "Start..|Multimedia"))
            Assert.StartsWith("RalveRix|Media|JukeBox|", press("j", "Media|JukeBox"))
            Assert.StartsWith("RalveRix|Start..|Multimedia|", remote(1, "Start..|Multimedia"))
            Assert.StartsWith("RalveRix|Media|JukeBox|", press("j", "Media|JukeBox"))
            Assert.StartsWith("RalveRix|Start..|Multimedia|", press("k", "Start..|Multimedia"))
            Run("xdotool", "keydown --window " & w & " Escape sleep 0.2 keyup --window " & w & " Escape")
            Assert.True(app.WaitForExit(30000))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    ' mainform's own members, on a form that is not started (they use only the program's globals).
    Private Shared Function Own(form As Object, name As String, ParamArray args As Object()) As Object
        Return GetType(mainform).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    <Fact> Public Sub WndProcTurnsRemoteMessagesIntoKeyStatuses()
        Dim form = FormatterServices.GetUninitializedObject(GetType(mainform))
        Dim send = Function(msg As Integer, lParam As Integer) As String
                       KeyPressStatusActual = "" : KeyWait = 9
                       Own(form, "WndProc", Message.Create(IntPtr.Zero, msg, IntPtr.Zero, New IntPtr(lParam)))
                       Return KeyPressStatusActual & If(KeyWait = 0, "", "(waits)")
                   End Function
        ' The command in lParam's high word: play, pause, stop, next, previous, back, channel up
        ' and down (the OEM bit &H1000 set as the remote sends those).
        Dim commands = {&H102E, &H102F, 13, 11, 12, 1, &H1033, &H1034}
        Assert.Equal({"PLAY", "PAUSE", "STOP", "SKIP", "REPLAY", "BACK", "PAGEUP", "PAGEDOWN"}, commands.Select(Function(c) send(WM_APPCOMMAND, c * 65536)))
        Assert.True(remoteprevused)

        ' Raw input: a HID report from the remote, its RAWINPUT block followed by two report bytes.
        Dim head As New RAWINPUT
        head.header.dwType = 2
        head.hid.dwSizeHid = 2
        head.hid.dwCount = 1
        Dim size = Marshal.SizeOf(head)
        Dim p = Marshal.AllocHGlobal(size)
        Dim block(size + 1) As Byte
        Marshal.StructureToPtr(head, p, False)
        Marshal.Copy(p, block, 0, size)
        Marshal.FreeHGlobal(p)
        Dim raw = Function(byte1 As Byte, byte2 As Byte) As String
                      block(size) = byte1 : block(size + 1) = byte2
                      StandIn.Win32.User32.RawInputBlocks(New IntPtr(16)) = block
                      Return send(WM_INPUT, 16)
                  End Function
        Assert.Equal({"MENU", "VOLUMEUP", "MUTE", "DVDSUBTITLE"}, {raw(3, 36), raw(0, 233), raw(0, 226), raw(0, 77)})
        StandIn.Win32.User32.RawInputBlocks.Clear()
    End Sub

    <Fact> Public Sub DirectInputKeyNamesBecomeKeyStatusesAndLettersJump()
        Dim kb As New keyboard
        Assert.True(kb.InitDirectInput())
        EnableCustomKeybInput = False : EnableAlphaPage = False : DoClose = False
        ' Keys held together, by their names, as the user holds them in the window.
        Dim press = Function(held As String) As String
                        Dim vks = held.Split(" "c).Select(Function(k) CType([Enum].Parse(GetType(Keys), k), Keys)).ToArray()
                        KeyPressStatusActual = ""
                        For Each vk In vks
                            StandIn.HeldKeys.Press(vk)
                        Next
                        kb.ProcessInput()
                        Dim status = KeyPressStatusActual
                        For Each vk In vks
                            StandIn.HeldKeys.Release(vk)
                        Next
                        kb.ProcessInput()
                        Return status
                    End Function
        Dim combos = {"Down", "NumPad8", "Left", "Return", "Back", "BrowserBack", "Space", "ControlKey Up", "PageDown", "Menu Down", "Menu Return", "Menu D1", "ControlKey Menu D1", "ControlKey"}
        Assert.Equal({"DOWN", "UP", "LEFT", "ENTER", "BACK", "BACK", "BACK", "PAGEUP", "PAGEDOWN", "VOLDOWN", "MENU", "MENU", "INFO", "1"}, combos.Select(press))

        ' Letters and phone-pad digits jump to the first game of that letter in a game list.
        gamestage = 5 : GameListType = 20
        gamelist(1) = New MameGameList With {.RomName = "a", .GameName = "Asteroids"}
        gamelist(2) = New MameGameList With {.RomName = "m", .GameName = "Mappy"}
        gamelist(3) = New MameGameList With {.RomName = "z", .GameName = "Zaxxon"}
        Try
            press("Z")
            Assert.Equal(3, selectedgame)
            press("D6")
            Assert.Equal(2, selectedgame)
        Finally
            For i = 1 To 3
                gamelist(i) = New MameGameList
            Next
        End Try
    End Sub

    <Fact> Public Sub ControllerStateBecomesKeyStatuses()
        LogMainLoop = False
        Dim joy As New joystick
        Assert.False(joy.InitDirectInput())
        Dim form = FormatterServices.GetUninitializedObject(GetType(mainform))
        GetType(mainform).GetField("joy", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, joy)
        Dim state = Function(x As Integer, y As Integer, held As Integer()) As String
                        KeyPressStatusActual = ""
                        Manager.AttachController("Pad", x, y, held)
                        Own(form, "CheckJoystick")
                        Dim status = KeyPressStatusActual
                        Manager.AttachController("Pad", 0, 0)
                        Own(form, "CheckJoystick")
                        Return status & If(KeyPressStatusActual = "", "", "(held)")
                    End Function
        Manager.AttachController("Pad", 0, 0)
        Try
            Assert.True(joy.InitDirectInput())
            EnableCustomJoyInput = False : EnableAlphaPage = False : GameListType = 8
            Assert.Equal({"DOWN", "LEFT", "", "PAGEUP", "ENTER", "BACK", "VOLDOWN", "HOME", "1", "MENU", "INFO"},
                         {state(0, 1000, {}), state(-1000, 0, {}), state(400, -400, {}), state(0, -1000, {0}), state(0, 0, {1}), state(0, 0, {3}),
                          state(0, 1000, {2}), state(0, 0, {0, 2}), state(0, 0, {0}), state(0, 0, {1, 2}), state(0, 0, {0, 1, 2})})
            ' custominput.ini's [JOYSTICK] buttons: Select, Back, Shift1 (paging) and Shift2 (volume).
            EnableCustomJoyInput = True
            CustomJoyInput = New CustomInput With {._Select = 6, ._Back = 7, ._Shift1 = 8, ._Shift2 = 9, ._Next = 10, ._Previous = 11}
            Assert.Equal({"ENTER", "BACK", "PAGEDOWN", "VOLUP", "HOME", "MENU", "INFO"},
                         {state(0, 0, {6}), state(0, 0, {7}), state(0, 1000, {8}), state(0, -1000, {9}), state(0, 0, {8, 9}), state(0, 0, {6, 9}), state(0, 0, {6, 8, 9})})
        Finally
            Manager.AttachController(Nothing, 0, 0)
        End Try
    End Sub
End Class
