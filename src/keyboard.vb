' Reads the first attached keyboard through DirectInput and turns each snapshot of held keys into
' one command string for the rest of the program. InitDirectInput opens the device, GetData polls
' it and stores the held keys in the shared state array, and IsKeyPressed, IsKeyPressedCode and
' GetFirstKey all read that array. ProcessInput calls GetData on every pass, maps the keys to a
' command, and keeps the result in shared variables such as KeyPressStatusActual and KeyPrevUsed
' so that a held key counts once. InitDirectInput must succeed before any polling has an effect.
Imports System
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Media
Imports System.Timers
Imports System.Management

Imports Microsoft.VisualBasic
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput

Public Class keyboard
    ''' <summary>
    ''' Keys held at the last successful GetPressedKeys call. It is Nothing before the first read,
    ''' and it keeps its previous snapshot when a read fails. Being Shared, every instance sees the
    ''' same array.
    ''' </summary>
    Public Shared state() As Key

    ''' <summary>
    ''' Stays Nothing until InitDirectInput finds a keyboard; GetData does nothing while it is
    ''' Nothing.
    ''' </summary>
    Dim applicationDevice As Device = Nothing
    Public Shared numPOVs As Integer = -1

    Public Shared PrevUsed As Boolean = False

    ''' <summary>
    ''' Only the first attached keyboard is used, and it returns False when none is attached.
    ''' Foreground and NonExclusive mean input arrives only while the window has focus, and other
    ''' applications still receive the keys.
    ''' </summary>
    Public Function InitDirectInput() As Boolean
        Dim di As DeviceInstance
        For Each di In Manager.GetDevices(DeviceClass.Keyboard, EnumDevicesFlags.AttachedOnly)
            applicationDevice = New Device(di.InstanceGuid)
            Exit for 'take the 1st device...
        Next
        If applicationDevice Is Nothing Then
            Return false 'don't know..
        End If
        applicationDevice.SetDataFormat(DeviceDataFormat.Keyboard)
        applicationDevice.SetCooperativeLevel(Form.ActiveForm, CooperativeLevelFlags.Foreground Or CooperativeLevelFlags.NonExclusive)

        Dim doi As DeviceObjectInstance
        For Each doi In applicationDevice.Objects
        Next
        ' Fills state at once so the key checks have data before the first ProcessInput pass.
        GetData()
        Return true
    End Function

    ''' <summary>
    ''' Recreates the device. A Dispose on a device that is already Nothing throws and is swallowed.
    ''' The message pump and the 10 ms sleep run before re-initialising. The result of
    ''' InitDirectInput is ignored, so if no keyboard is found, applicationDevice stays Nothing and
    ''' state keeps its last value.
    ''' </summary>
    Public Sub RefreshDevice()
        Try
            applicationDevice.Dispose()
            applicationDevice = Nothing
        Catch
        End Try

        Try
            Application.DoEvents()
            Thread.Sleep(10)
            Application.DoEvents()

            InitDirectInput()
        Catch
        End Try
    End Sub

    Public Sub DestroyDevice()
        Try
            applicationDevice.Dispose()
            applicationDevice = Nothing
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Each If below overwrites KeyPressed, so a later rule wins over an earlier one. For example,
    ''' holding leftcontrol and uparrow first sets UP, and then the rule further down replaces it
    ''' with PAGEUP. Keep this order in mind when adding mappings.
    ''' </summary>
    Public Sub ProcessInput()
        Dim NewKeyFound As boolean = false
        Dim KeyPressed As String = ""
        Dim keypressedalpha As String = ""
        Dim i as integer
        Dim j as integer

        ' Once closing has started, no polling or mapping happens.
        if DoClose then exit sub

        GetData()

        If not EnableCustomKeybInput Then

        

        'this is a bit nasty but...
        'check for other crazy stuff

        If IsKeyPressed("downarrow") Then KeyPressed = "DOWN"
        If IsKeyPressed("numpad2") Then KeyPressed = "DOWN"
        If IsKeyPressed("uparrow") Then KeyPressed = "UP"
        If IsKeyPressed("numpad8") Then KeyPressed = "UP"
        If IsKeyPressed("down") Then KeyPressed = "DOWN"
        If IsKeyPressed("up") Then KeyPressed = "UP"
        If IsKeyPressed("leftarrow") Then KeyPressed = "LEFT"
        If IsKeyPressed("numpad4") Then KeyPressed = "LEFT"
        If IsKeyPressed("rightarrow") Then KeyPressed = "RIGHT"
        If IsKeyPressed("numpad6") Then KeyPressed = "RIGHT"
        If IsKeyPressed("left") Then KeyPressed = "LEFT"
        If IsKeyPressed("right") Then KeyPressed = "RIGHT"
        If IsKeyPressed("return") Then KeyPressed = "ENTER"
        If IsKeyPressed("home") then KeyPressed = "HOME"
        If IsKeyPressed("backspace") Then KeyPressed = "BACK"
        If IsKeyPressed("back") Then KeyPressed = "BACK"
        ' Space is treated as BACK here, the same as backspace.
        If IsKeyPressed("space") Then KeyPressed = "BACK"
        If IsKeyPressed("webback") Then KeyPressed = "BACK"
        If IsKeyPressed("leftcontrol") and IsKeyPressed("leftalt") Then KeyPressed = "HOME"
        If IsKeyPressed("leftcontrol") and IsKeyPressed("space") Then KeyPressed = "HOME"
        ' D1 acts as ENTER unless a later combination rule replaces it.
        If IsKeyPressed("d1") Then KeyPressed = "ENTER"
        If IsKeyPressed("d1") And IsKeyPressed("leftcontrol") and IsKeyPressed("leftalt") Then KeyPressed = "INFO"
        If IsKeyPressed("pageup") Or IsKeyPressed("prior") Then KeyPressed = "PAGEUP"
        If IsKeyPressed("pagedown") Then KeyPressed = "PAGEDOWN"
        If IsKeyPressed("leftcontrol") And (IsKeyPressed("up") Or IsKeyPressed("arrowup") or IsKeyPressed("uparrow") or IsKeyPressed("numpad8")) Then KeyPressed = "PAGEUP"
        If IsKeyPressed("leftcontrol") And (IsKeyPressed("down") Or IsKeyPressed("arrowdown") or IsKeyPressed("downarrow") or IsKeyPressed("numpad2")) Then KeyPressed = "PAGEDOWN"
        If EnableAlphaPage Then
            If IsKeyPressed("leftcontrol") And (IsKeyPressed("left") Or IsKeyPressed("arrowleft") or IsKeyPressed("leftarrow") or IsKeyPressed("numpad4")) Then KeyPressed = "ALPHAPAGEUP"
            If IsKeyPressed("leftcontrol") And (IsKeyPressed("right") Or IsKeyPressed("arrowright")  or IsKeyPressed("rightarrow") or IsKeyPressed("numpad6")) Then KeyPressed = "ALPHAPAGEDOWN"
        End If
        ' FLIP only applies full screen on displays of at most 589824 pixels. For example,
        ' 1024x576 gives exactly 589824 and qualifies, while 1024x768 gives 786432 and does not.
        If IsKeyPressed("tab") AND Not Windowed and widthScreen * heightScreen <=  589824 then 
            KeyPressed = "FLIP"
        End if
        If IsKeyPressed("leftalt") And (IsKeyPressed("up") Or IsKeyPressed("arrowup") or IsKeyPressed("uparrow") or IsKeyPressed("numpad8")) Then KeyPressed = "VOLUP"
        If IsKeyPressed("leftalt") And (IsKeyPressed("down") Or IsKeyPressed("arrowdown") or IsKeyPressed("downarrow") or IsKeyPressed("numpad2")) Then KeyPressed = "VOLDOWN"
        If IsKeyPressed("volumeup") Then KeyPressed = "VOLUP"
        If IsKeyPressed("volumedown") Then KeyPressed = "VOLDOWN"


        ' The track keys set Songchange but leave KeyPressed alone, so on their own they do not
        ' count as a new command. List type 400 also maps them to LEFT and RIGHT.
        If IsKeyPressed("a") or IsKeyPressed("prevtrack") Then Songchange = 2
        if GameListType = 400 And IsKeyPressed("prevtrack") then KeyPressed = "LEFT"
        If IsKeyPressed("s") or IsKeyPressed("nexttrack") Then Songchange = 1
        if GameListType = 400 And isKeyPressed("nexttrack") Then KeyPressed = "RIGHT"
        If IsKeyPressed("leftalt") and IsKeyPressed("d1") And Not IsKeyPressed("leftcontrol") Then KeyPressed = "RECORD" 
        ' For alt+D1 without ctrl, this line runs last and leaves MENU.
        If IsKeyPressed("leftalt") and IsKeyPressed("d1") And Not IsKeyPressed("leftcontrol") Then KeyPressed = "MENU"
        If IsKeyPressed("leftalt") and IsKeyPressed("return") Then KeyPressed = "MENU"
        ' Leftcontrol held alone yields "1", but only when no other rule has matched so far.
        if KeyPressed = "" And IsKeyPressed("leftcontrol") Then KeyPressed = "1"


        ' In this mode D7 plays the role of leftcontrol, and H or L play the role of leftalt.
        If EnableSlikStik Then
            If IsKeyPressed("d9") Then KeyPressed = "BACK"
            If IsKeyPressed("d7") And (IsKeyPressed("up") Or IsKeyPressed("arrowup") or IsKeyPressed("uparrow") or IsKeyPressed("numpad8")) Then KeyPressed = "PAGEUP"
            If IsKeyPressed("d7") And (IsKeyPressed("down") Or IsKeyPressed("arrowdown") or IsKeyPressed("downarrow") or IsKeyPressed("numpad2")) Then KeyPressed = "PAGEDOWN"
            If EnableAlphaPage Then
                If IsKeyPressed("d7") And (IsKeyPressed("left") Or IsKeyPressed("arrowleft") or IsKeyPressed("leftarrow") or IsKeyPressed("numpad4")) Then KeyPressed = "ALPHAPAGEUP"
                If IsKeyPressed("d7") And (IsKeyPressed("right") Or IsKeyPressed("arrowright") or IsKeyPressed("rightarrow") or IsKeyPressed("numpad6")) Then KeyPressed = "ALPHAPAGEDOWN"
            End If
            If (IsKeyPressed("h") Or IsKeyPressed("l")) And (IsKeyPressed("up") Or IsKeyPressed("arrowup") Or IsKeyPressed("uparrow") or IsKeyPressed("numpad8")) then KeyPressed = "VOLUP"
            If (IsKeyPressed("h") Or IsKeyPressed("l")) And (IsKeyPressed("down") Or IsKeyPressed("arrowdown") or IsKeyPressed("downarrow") or IsKeyPressed("numpad2")) then KeyPressed = "VOLDOWN"
            If IsKeyPressed("d7") And (IsKeyPressed("h") Or IsKeyPressed("l")) then KeyPressed = "HOME"
            If IsKeyPressed("d7") And IsKeyPressed("d9") Then KeyPressed = "HOME"
            If (IsKeyPressed("h") Or IsKeyPressed("l")) And IsKeyPressed("d1")  then KeyPressed = "MENU"
            If (IsKeyPressed("h") Or IsKeyPressed("l")) And IsKeyPressed("return")  then KeyPressed = "MENU"
            If IsKeyPressed("d1") And IsKeyPressed("d7") And (IsKeyPressed("h") Or IsKeyPressed("l")) Then KeyPressed = "INFO"
            if KeyPressed = "" And IsKeyPressed("d7") Then KeyPressed = "1"


        End If


        ' GetFirstKey only looks at state(0). When the first held key is H or L in this mode, the
        ' goto skips the tab, delete, escape and jump-to-letter handling, so those modifier keys
        ' never jump the list. The Else belongs to the outer EnableCustomKeybInput test, so the
        ' custom mapping below replaces the built-in one entirely.
        If EnableSlikStik And (LCase(CStr(GetFirstKey)) = "h" Or LCase(CStr(GetFirstKey)) = "l") Then goto ignorealpha
        else

        ' These compare raw Key values against the codes stored in CustomKeyboardInput, not key
        ' names.
        If IsKeyPressedCode(CustomKeyboardInput._Down) then KeyPressed = "DOWN"
        If IsKeyPressedCode(CustomKeyboardInput._Up) then KeyPressed = "UP"
        If IsKeyPressedCode(CustomKeyboardInput._Left) then KeyPressed = "LEFT"
        If IsKeyPressedCode(CustomKeyboardInput._Right) then KeyPressed = "RIGHT"
        If IsKeyPressedCode(CustomKeyboardInput._Select) Then KeyPressed = "ENTER"
        If IsKeyPressedCode(CustomKeyboardInput._Back) then KeyPressed = "BACK"
        If IsKeyPressedCode(CustomKeyboardInput._Home) then KeyPressed = "HOME"

        If IsKeyPressedCode(CustomKeyboardInput._Up) And IsKeyPressedCode(CustomKeyboardInput._Shift1) Then KeyPressed = "PAGEUP"
        If IsKeyPressedCode(CustomKeyboardInput._Down) And IsKeyPressedCode(CustomKeyboardInput._Shift1) Then KeyPressed = "PAGEDOWN"
        If IsKeyPressedCode(CustomKeyboardInput._Up) And IsKeyPressedCode(CustomKeyboardInput._Shift2) then KeyPressed = "VOLUP"
        If IsKeyPressedCode(CustomKeyboardInput._Down) And IsKeyPressedCode(CustomKeyboardInput._Shift2) then KeyPressed = "VOLDOWN"
        If IsKeyPressedCode(CustomKeyboardInput._Select) and IsKeyPressedCode(CustomKeyboardInput._Shift2) then KeyPressed = "MENU"

        If IsKeyPressedCode(CustomKeyboardInput._Previous) then Songchange = 2
        if GameListType = 400 And IsKeyPressedCode(CustomKeyboardInput._Previous) then KeyPressed = "LEFT"
        if IsKeyPressedCode(CustomKeyboardInput._Next) then Songchange = 1
        if GameListType = 400 And IsKeyPressedCode(CustomKeyboardInput._Next) then KeyPressed = "RIGHT"

        If EnableAlphaPage Then
            If IsKeyPressedCode(CustomKeyboardInput._Left) And IsKeyPressedCode(CustomKeyboardInput._Shift1) Then KeyPressed = "ALPHAPAGEUP"
            If IsKeyPressedCode(CustomKeyboardInput._Right) And IsKeyPressedCode(CustomKeyboardInput._Shift1) Then KeyPressed = "ALPHAPAGEDOWN"
        End If
        ' Shift1 held alone yields "1" only when nothing else matched.
        if KeyPressed = "" And IsKeyPressedCode(CustomKeyboardInput._Shift1) Then KeyPressed = "1"
        End If
        ' This runs in both the built-in and the custom mode.
        if IsKeyPressedCode(CustomKeyboardInput._Shift1) And IsKeyPressedCode(CustomKeyboardInput._Select) And IsKeyPressedCode(CustomKeyboardInput._Shift2) Then KeyPressed = "INFO"


        ' This repeats the FLIP test so that it also applies after the custom mapping.
        If IsKeyPressed("tab") AND Not Windowed and widthScreen * heightScreen <=  589824 Then 
            KeyPressed = "FLIP"
        End if

        If IsKeyPressed("delete") And Not DisableRemoveGame Then KeyPressed = "DELETE"

        ' Escape starts closing only when all the listed settings allow it and no game is running.
        ' It sets the closing flags and leaves before the key-repeat bookkeeping below.
        If IsKeyPressed("escape") And Not DoClose And (Not DisableExit Or Servicemode) and (GameStage = 5 OR GameListtype = 400) And Not DisableEscape Then
            if not Runninggame then
                DoClose = True
                DoneMenuAniRight = False
                DoneMenuAniLeft = True
                VidStopped = True
                exit sub
            End If
        End If


       'jump to letter
        if GetFirstKey <> "" and KeyPressed = "" And Not GameStage = 10 and not GameListType = 8 and Not GameListType = 7 And not GameListType = 30 and not GameListType = 45 and not gamelist(1).Romname = "" Then
            ' Jump-to-letter runs only when no command matched and the list has a first entry. For
            ' a letter a–z (codes 97–122), the scan selects the first game whose name starts with
            ' that letter, in either case. For example, pressing m selects the first name
            ' beginning with "m" or "M". Index 0 is never examined.
            If Len(LCase(CStr(GetFirstKey))) = 1 And Asc(LCase(CStr(GetFirstKey))) >= 97 And Asc(LCase(CStr(GetFirstKey))) <= 122 Then
                NewKeyFound = false
                For j = 1 To UBound(gamelist)
                    ' Empty names are skipped, because Asc on an empty string raises an error.
                    If Not gamelist(j).Gamename = "" Then
                        If Asc(LCase(Mid(gamelist(j).Gamename, 1, 1))) = Asc(LCase(CStr(GetFirstKey))) Then
                            gamelisttop = j
                            selectedgame = j
                            NewKeyFound = true
                            keyprevused = True
                            exit for
                        End If
                    End If
                Next
            End If
            ' Keys D2–D9 (digit codes 50–57) jump by phone-keypad letter groups, each mapping to
            ' the first letter of its group: 2 maps to a, 3 to d, and so on up to 9, which maps to
            ' w. D0 and D1 never jump. This branch does not set NewKeyFound or keyprevused, unlike
            ' the letter branch.
            If Len(LCase(CStr(GetFirstKey))) = 2 And LCase(Left(CStr(GetFirstKey), 1)) = "d" And Asc(LCase(Right(CStr(GetFirstKey), 1))) >= 50 And Asc(LCase(Right(CStr(GetFirstKey), 1))) <= 57 Then
                'get the digit after d
                Dim tempdchar As String
                tempdchar = LCase(Right(CStr(GetFirstKey), 1))
                Select Case tempdchar
                    Case "2"
                        keypressedalpha = "a"
                    Case "3"
                        keypressedalpha = "d"
                    Case "4"
                        keypressedalpha = "g"
                    Case "5"
                        keypressedalpha = "j"
                    Case "6"
                        keypressedalpha = "m"
                    Case "7"
                        keypressedalpha = "p"
                    Case "8"
                        keypressedalpha = "t"
                    Case "9"
                        keypressedalpha = "w"
                End Select
                NewKeyFound = false
                For i = 1 To UBound(gamelist)
                    If Not gamelist(i).Gamename = "" Then
                        If Asc(LCase(Mid(gamelist(i).Gamename, 1, 1))) = Asc(keypressedalpha) Then
                            gamelisttop = i
                            selectedgame = i
                            Exit for
                        End If
                    End If
                Next
            End If
        End If

        ' Target of the goto that skips the letter handling.
        ignorealpha:

        ' Any held key stops video, even one that maps to no command.
        If Not GetFirstKey = "" Then VidStopped = True
        If Not KeyPressed = "" Then
            newkeyfound = True
            keyprevused = True
        End If


        ' If nothing matched now but a key was used on the last pass, the key has been released.
        ' Clearing KeyPressStatusActual lets the next press of the same key count as new. If
        ' nothing matched and nothing was used before, the sub leaves early.
        If Not NewKeyFound And KeyPrevUsed Then
            KeyPressStatusActual = ""
            KeyPrevUsed = False
        Else If not NewKeyFound Then
            KeyPrevUsed = False
            Exit Sub
        End If


        ' Resets the repeat timer. A command equal to the one already recorded exits here, so
        ' holding a key does not reset KeyWait again on every pass.
        If NewKeyFound Then
            KeyPressTimerCount = 0
            If KeyPressStatusActual = KeyPressed Then Exit Sub
            ' With mouse emulation, the arrows pass relative offsets of 4 to mouse_event, and
            ' ENTER passes flag 7. These return before KeyPressStatusActual is updated, so the
            ' action repeats on every pass while the key is held.
            If GameListType = 30 And HTMLApps(CurEmulator).MouseEmu Then
                if keypressed = "DOWN" Then
                    mouse_event(1, 0, 4, 0, 0)
                    exit sub
                end if
                if keypressed = "UP" Then
                    mouse_event(1, 0, -4, 0, 0)
                    exit sub
                end if
                if keypressed = "RIGHT" Then
                    mouse_event(1, 4, 0, 0, 0)
                    exit sub
                end if
                If KeyPressed = "LEFT" Then
                    mouse_event(1, -4, 0, 0, 0)
                    exit sub
                end if
                If KeyPressed = "ENTER" Then
                    mouse_event(7, 0, 0, 0, 0)
                    exit sub
                END IF

            End If
            ' Records the command that the rest of the program reads, and zeroes KeyWait for any
            ' non-empty command.
            KeyPressStatusActual = KeyPressed
            If CStr(KeyPressStatusActual) <> "" Then KeyWait = 0

        End If
    End Sub

    ''' <summary>
    ''' Scans the whole state array and compares each Key value with the integer code. It returns
    ''' False when state is Nothing or empty.
    ''' </summary>
    Public Function IsKeyPressedCode(ByVal keytocheck As Integer) As Boolean
        Dim i As Integer
        IsKeyPressedCode = false
        If state Is Nothing OrElse UBound(state) = -1 Then Return False
        For i = 0 To UBound(state)
            If state(i) = keytocheck Then IsKeyPressedCode = True
        Next i
    End Function


    ''' <summary>
    ''' Compares the Key enum name of each held key with the argument, ignoring case, so "UpArrow"
    ''' and "uparrow" both match. A name that matches no member of the enum never returns True.
    ''' </summary>
    Public Function IsKeyPressed(ByVal keytocheck As String) As Boolean
        Dim i As Integer
        IsKeyPressed = false
        If state Is Nothing OrElse UBound(state) = -1 Then Return False
        For i = 0 To UBound(state)
            If LCase(state(i).ToString) = LCase(keytocheck) Then IsKeyPressed = True
        Next i
    End Function

    ''' <summary>
    ''' Returns the lowercased name of state(0) only. Which key comes first depends on the order
    ''' that GetPressedKeys returns.
    ''' </summary>
    Public Function GetFirstKey() As String
        If state Is Nothing OrElse UBound(state) = -1 Then Return ""
        Return LCase(state(0).ToString)
    End Function


    ''' <summary>
    ''' When Poll fails because the device is not acquired or input was lost, this tries to
    ''' reacquire it. If that fails it returns and leaves state unchanged. Other input errors are
    ''' ignored and the read still goes ahead.
    ''' </summary>
    Public Sub GetData()
        If applicationDevice Is Nothing Then Return
        Try
            'poll the input device...
            applicationDevice.Poll()
        Catch ie As InputException
            If TypeOf (ie) Is NotAcquiredException OrElse TypeOf (ie) Is InputLostException Then
                Try
                    applicationDevice.Acquire()
                Catch
                    Return
                End Try
            End If
        End Try

        Try
            ' If this read throws, state keeps the previous snapshot.
            state = applicationDevice.GetPressedKeys()
        Catch
        End Try
    End Sub
End Class
