' Renders one frame of the full-screen menu and runs the logic that goes with it: pending key
' commands, dialog confirmations, music transport keys, a hidden service key sequence and back
' navigation. Housekeeping is spread over a four-pass counter, and passes are skipped while
' DirectDraw cannot use the display. Drawing goes onto the back surface in a fixed order
' (background, logo intro, title, clock, selected-item text, game list, dialog, menus), then the
' frame is flipped, blitted, rotated or handed to GDI. While gamestage is 16 and GameListTypedone
' is False, navigation history in backs is pushed or popped and a dispatch on GameListType loads
' the next list or plays media. Almost all state is shared form and module fields, so the order of
' steps matters, and exceptions are counted across calls.
Imports RalveRix.BassLib2.Bass
Imports System.IO
Imports System.Threading
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Management
Imports Zip
Imports System.Windows.Forms.Form
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Environment
Imports System.IO.Compression
Imports Microsoft.Win32
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call is one pass. It can return early on a rotation change, a pending fatal error, a
    ''' lost or missing display, a small or minimised window, a theme change or an ehshell shutdown;
    ''' otherwise it updates state, draws into back and presents it. Any exception goes to the Catch
    ''' at the end, which counts consecutive failures in CountExceptions. A pass that finishes with
    ''' Dontredraw False sets the count back to 0, so only unbroken runs of failing passes escalate
    ''' to reinitialisation or exit.
    ''' </summary>
    Private Sub DisplayFrame()
        Try
            ' A FLIP request is handled only in full screen and only when widthScreen times
            ' heightScreen is at most 589824. 800 x 600 gives 480000 and qualifies; 1024 x 768
            ' gives 786432 and does not. A request that does not qualify gets no handling here and
            ' is dropped when KeyPressStatus is cleared at the end of the pass.
            If KeyPressStatus = "FLIP" And Windowed = False And widthScreen * heightScreen <= 589824 Then
                KeyPressStatus = ""
                ' RotatePlus90 cycles through three stored values, read lower-cased: false, no or
                ' empty becomes True; true or yes becomes 1; 1 becomes false. Any other text
                ' matches no branch, so nothing is written and the setting stays as it was. For
                ' example a stored Yes is read as yes and rewritten as 1.
                Dim isitonoff As String = LCase(iniReadString("GENERAL", "RotatePlus90", "False"))
                If isitonoff = "false" Or isitonoff = "no" Or isitonoff = "" Then
                    ini.Write("GENERAL", "RotatePlus90", "True")
                ElseIf isitonoff = "true" Or isitonoff = "yes" Then
                    ini.Write("GENERAL", "RotatePlus90", "1")
                ElseIf isitonoff = "1" Then
                    ini.Write("GENERAL", "RotatePlus90", "false")
                End If
                ' The dead-zone values from the ini are doubled here. The presentation code later
                ' offsets front by DeadZoneX / 2 and DeadZoneY / 2, so the offset in pixels equals
                ' the configured number: Deadzonex 10 gives DeadZoneX 20 and a horizontal offset
                ' of 10. DeadZoneApplied is cleared so the reinitialisation below decides again
                ' whether the offset is used.
                DeadZoneX = iniReadInteger("GENERAL", "Deadzonex", 0) * 2
                DeadZoneY = iniReadInteger("GENERAL", "Deadzoney", 0) * 2

                ' The resolution is reloaded from the ini so the rebuilt surfaces use the
                ' configured size. When dontswitchres is set the saved original size wins instead,
                ' and the flip does not change the display mode.
                widthScreen = Int(iniReadString("GENERAL", "XRESOLUTION", ""))
                heightScreen = Int(iniReadString("GENERAL", "YRESOLUTION", ""))
                If dontswitchres = True Then
                    widthScreen = origwidthscreen
                    heightScreen = origheightscreen
                End If
                DeadZoneApplied = False
                ' ReInitDDraw rebuilds the DirectDraw objects after the rotation setting changed.
                ' The reset to gamestage 16, with both animation flags cleared and
                ' GameListTypedone False, makes the following passes replay the menu transition
                ' and reload the current list. LeftMenuScale starts at 0.001 so the menu grows
                ' from almost nothing. The pass returns here without drawing.
                ReInitDDraw(False, False, True)

                gamestage = 16
                DoneMenuAniLeft = False
                DoneMenuAniRight = False
                LeftMenuScale = 0.001
                GameListTypedone = False
                Exit Sub

            End If


            ' notdrawn stays True until the background has been drawn further down. At the 21st
            ' consecutive failure the Catch reads it to tell whether the failure came before any
            ' drawing; only in that case does it try a display reinitialisation instead of
            ' exiting.
            notdrawn = True

            ' ExitWithError is raised by a failed restart, for example when the theme change in
            ' case 551 cannot reinitialise. It is acted on here, at the start of the next pass.
            If ExitWithError = True Then
                Log("ERROR")
                ExitWithErrors(Nothing)
                Exit Sub

            End If

            'animation for nicer looking menu elments
            If LeftMenuScale3 < LeftMenuScale Then
                ' LeftMenuScale2 follows LeftMenuScale by one third of each change since the
                ' previous pass; LeftMenuScale3 holds that previous value. Example: LeftMenuScale3
                ' 0.4 and LeftMenuScale 0.7 add 0.1 to LeftMenuScale2, and a fall from 0.7 to 0.4
                ' subtracts 0.1.
                LeftMenuScale2 = LeftMenuScale2 + ((LeftMenuScale - LeftMenuScale3) / 3)
            End If

            If LeftMenuScale3 > LeftMenuScale Then
                LeftMenuScale2 = LeftMenuScale2 - (LeftMenuScale3 - LeftMenuScale) / 3
            End If

            ' LeftMenuScale2 is kept between 0.081 and 1. It jumps straight to 1 whenever
            ' LeftMenuScale is exactly 1, so a finished animation does not leave it lagging below
            ' full size.
            If LeftMenuScale2 > 1 Then LeftMenuScale2 = 1
            If LeftMenuScale = 1 Then LeftMenuScale2 = 1
            If LeftMenuScale2 < 0.081 Then LeftMenuScale2 = 0.081

            ' This is recorded after the two adjustments so the next pass measures its own change.
            ' If it were moved above them, every delta would be zero and LeftMenuScale2 would
            ' never move.
            LeftMenuScale3 = LeftMenuScale


            ' FCount cycles 1, 2, 3, 4, 1, so each block keyed on one value runs on one pass in
            ' four. Phases 1 and 2 refresh the extender entries. Phase 2 also drives suspend, the
            ' ehshell check and song changes. Phase 1 starts update checks, phase 3 polls keys in
            ' the web view, and phase 4 reads the update result.
            FCount = FCount + 1
            If FCount > 4 Then
                FCount = 1
            End If


            'reset key button pressed
            If FCount = 1 Then
                ' The extender entries are refreshed in two halves: indexes 126 to 250 on phase 1
                ' and 0 to 125 on phase 2. While gxenabled is set, all 251 entries get the current
                ' GameListType and CurEmulator, and have StatusLaunched cleared, once every four
                ' passes.
                If gxenabled Then
                    For ReusedInt = 126 To 250
                        GameExtenderThreadinfos(ReusedInt).GameListType = GameListType
                        GameExtenderThreadinfos(ReusedInt).CurEmulator = CurEmulator
                        GameExtenderThreadinfos(ReusedInt).StatusLaunched = False
                    Next
                End If


            End If
            If FCount = 2 Then
                If gxenabled Then
                    For ReusedInt = 0 To 125
                        GameExtenderThreadinfos(ReusedInt).GameListType = GameListType
                        GameExtenderThreadinfos(ReusedInt).CurEmulator = CurEmulator
                        GameExtenderThreadinfos(ReusedInt).StatusLaunched = False
                    Next
                End If
                ' dosuspend is a state machine advanced on phase 2. Value 1 minimises the window
                ' and moves to 2. Value 2 moves to 3 and asks the OS to suspend. Value 3 waits
                ' until the window is no longer minimised, then clears keys, refreshes the input
                ' devices, rebuilds DirectDraw and returns to 0. The checks run from 3 down to 1,
                ' so a value set by one check is not acted on by another in the same pass.
                If dosuspend = 3 Then
                    If Me.WindowState <> FormWindowState.Minimized Then
                        dosuspend = 0
                        KeyPressStatus = ""
                        KeyPressStatusActual = ""
                        If Module1.KeyboardDirectInput Then keyboard.RefreshDevice()
                        If Module1.EnableJoystick Then joy.RefreshDevice()
                        ReInitDDraw(False, False, False)
                    End If
                End If

                If dosuspend = 2 Then
                    dosuspend = 3
                    ' Pending window messages are pumped twice before the suspend request, so the
                    ' minimise from the previous step has been processed by then.
                    Application.DoEvents()
                    Application.DoEvents()

                    Dim winctrl As New WindowsController
                    ' Suspend is requested through WindowsController.ExitWindows with
                    ' RestartOptions.Suspend. After resume, the dosuspend 3 branch above does the
                    ' rebuild once the window is restored.
                    WindowsController.ExitWindows(RestartOptions.Suspend, False)

                End If
                If dosuspend = 1 Then
                    Me.WindowState = FormWindowState.Minimized
                    dosuspend = 2
                End If


                ' With StandAloneDVD set and no logging pass running, the list is forced to type
                ' 400 whenever it is something else. gamestage 16 with GameListTypedone False
                ' sends the next dispatch to Case 400, which plays video media. CurEmulator comes
                ' from the Zinc field of the selected row. Both filters are set to DVD so
                ' OldSpecialFilter matches. Three rounds of a 50 ms sleep and message pumping
                ' follow.
                If Module1.LogMainLoop = False Then
                    If StandAloneDVD = True Then
                        If Module1.GameListType <> 400 Then
                            gamestage = 16
                            LeftMenuScale = 0.5
                            GameListTypedone = False
                            GameListType = 400
                            DoneMenuAniLeft = False
                            DoneMenuAniRight = False
                            gameselected = False
                            CurEmulator = gamelist(selectedgame).Zinc
                            VideoMediaType = "DVD"
                            SpecialFilter = "DVD"
                            OldSpecialFilter = SpecialFilter
                            Sleep(50)
                            Application.DoEvents()
                            Sleep(50)
                            Application.DoEvents()
                            Sleep(50)
                            Application.DoEvents()
                        End If
                    End If
                End If


            End If

            If FCount = 1 Then
                If AutoUpdateDialogShown = False Then

                    ' The update check thread starts at most once per calendar day, compared by
                    ' day of month, and only if the previous run has ended. Only a registered copy
                    ' has started Threadreg (InitRalveRix), so an unregistered one skips this.
                    If Now.Day <> AutoUpdateCurrentDay Then
                        If DoAutoUpdate AndAlso OrigNag = False Then
                            If Threadreg.IsAlive = False Then
                                ' CheckedforUpdate is cleared so the phase-4 block reads the
                                ' result again once this new thread has finished.
                                CheckedforUpdate = False
                                Threadreg = New Threading.Thread(AddressOf CheckReg) With {
                                .IsBackground = True,
                                    .Priority = ThreadPriority.BelowNormal
                                }

                                ' AutoUpdateCurrentDay is written only after a thread was started.
                                ' While the previous thread is still alive the day stays
                                ' unrecorded, so every later phase-1 pass tries again until one
                                ' starts.
                                Threadreg.Start()
                                AutoUpdateCurrentDay = Now.Day
                            End If
                        End If

                    End If
                End If
            End If

            ' On phase 4, once the update thread has ended and the current list is loaded, the
            ' AutoUpdate Config.ini is read a single time, because CheckedforUpdate is set before
            ' reading. If IsON reports Update on and VERSION equals versionnumber, dialog 6 offers
            ' the update. If IsON reports it off, both keys are rewritten as False and empty.
            ' Update on with a different version shows nothing.
            If FCount = 4 Then
                If DoAutoUpdate Then

                    If CheckedforUpdate = False Then
                        If GameListTypedone = True Then
                            If OrigNag = False Then
                                If Threadreg.IsAlive = False Then


                                    CheckedforUpdate = True
                                    If Directory.Exists(Application.StartupPath & "\DATA\AutoUpdate") = True Then
                                        Dim AutoUpdateini As New IniReader(Application.StartupPath & "\DATA\AutoUpdate\Config.ini")
                                        If IsON(AutoUpdateini.ReadString("SETTINGS", "Update", "FALSE")) = True Then
                                            If AutoUpdateini.ReadString("SETTINGS", "VERSION", "") = versionnumber Then
                                                ' Dialog code 6 is confirmed in the dialog block
                                                ' below, which calls AutoUpdate and ends that pass.
                                                ' gameselected is cleared at the same time the
                                                ' dialog is raised.
                                                DialogBox.Enabled = True
                                                DialogBox.DialogInstruction = 6
                                                DialogBox.text1 = LangText.AutoUpdate1
                                                DialogBox.text2 = LangText.AutoUpdate2
                                                AutoUpdateDialogShown = True
                                                gameselected = False
                                            End If
                                        Else
                                            AutoUpdateini.Write("SETTINGS", "Update", "False")
                                            AutoUpdateini.Write("SETTINGS", "Version", "")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' While the dialog is shown it takes all input. Any key other than BACK or ENTER is
            ' discarded by clearing both status fields, so navigation keys do not reach the
            ' handlers later in this pass. BACK closes the dialog with no action; ENTER, or a
            ' mouse button released since the flags were last set, confirms it.
            If DialogBox.Enabled = True Then

                If KeyPressStatusActual <> "" And Not (KeyPressStatusActual = "BACK" Or KeyPressStatusActual = "ENTER") Then
                    KeyPressStatusActual = ""
                    KeyPressStatus = ""
                End If

                If KeyPressStatus = "BACK" Then
                    DialogBox.Enabled = False
                    KeyPressStatusActual = ""
                    KeyPressStatus = ""
                End If
                ' A click is recognised as MouseIsDown False while LastMouseIsDown is still True,
                ' meaning the button went up. Both flags are cleared here so the same release
                ' cannot confirm a second dialog.
                If KeyPressStatus = "ENTER" Or (Not MouseIsDown And LastMouseIsDown) Then
                    KeyPressStatus = ""
                    LastMouseIsDown = False
                    KeyPressStatusActual = ""
                    MouseIsDown = False
                    DialogBox.Enabled = False
                    ' Dialog codes used in this method: 1 excludes a MAME rom, 2 excludes an
                    ' emulator file, 3 removes a favourite, 4 asks for a game list update, and 6
                    ' starts the update. Code 6 ends the pass right after AutoUpdate, so nothing
                    ' below runs for it.
                    If DialogBox.DialogInstruction = 6 Then
                        AutoUpdate()
                        Exit Sub
                    End If
                    ' gamestage 15 makes the update block near the end of this pass run
                    ' UpdateMAMEGameList. It is set for code 4 on the start page (list 8), and for
                    ' any confirmation while list 0 is showing. The code 1 and code 3 handlers
                    ' below can still overwrite gamestage with 16 on the same confirmation.
                    If (DialogBox.DialogInstruction = 4 And GameListType = 8) Or (GameListType = 0) Then
                        gamestage = 15
                        gameselected = False
                        currentmenuitem = 0
                        displaybak = True
                    End If

                    If DialogBox.DialogInstruction = 1 Then

                        If GameListType = 0 Or GameListType = 2 Or GameListType = 4 Or GameListType = 6 Then

                            ' The rom is appended as ;name; so every entry is delimited on both
                            ' sides: ;abc; followed by ;xyz; gives ;abc;;xyz;. The whole string is
                            ' then written back to the ini at once.
                            ExcludedMAMERoms = ExcludedMAMERoms & ";" & gamelist(selectedgame).RomName & ";"

                            ini.Write("General", "ExcludedMAMERoms", ExcludedMAMERoms)
                            If selectedgame = maxgames Then selectedgame = selectedgame - 1
                            ' If the last row (maxgames) was selected, the selection first moves
                            ' up one row. GameListType 69 is a placeholder. The drawing code swaps
                            ' gamelisttype69 back in while drawing, and the dispatcher's Case 69
                            ' sets BackAfter, so the following pass runs as a back navigation and
                            ' reloads a list from history.
                            gamelisttype69 = GameListType
                            GameListType = 69
                            DoneMenuAniRight = True
                            DoneMenuAniLeft = False
                            GameListTypedone = False
                            gamestage = 16
                        End If
                    End If

                    If DialogBox.DialogInstruction = 3 Then

                        If GameListType = 0 Or GameListType = 2 Or GameListType = 4 Or GameListType = 6 Then


                            ' Removing a favourite applies only under the fav filter and with a
                            ' non-empty rom name. Emulator items get their Gameini record
                            ' rewritten with False in the first field, keyed by the cleaned rom
                            ' name plus EMU plus the emulator number. Laserdisc items use 1000 as
                            ' that number. Other items have Favorite cleared in gamelistmemory.
                            If LCase(SpecialFilter) = "fav" AndAlso gamelist(selectedgame).RomName <> "" Then
                                Dim gameinfofav As String = ReplaceInvalidChars(gamelist(selectedgame).RomName)
                                Select Case gamelist(selectedgame).Recommended

                                    Case "[EMU]"
                                        gameinfofav = ReplaceInvalidChars(gamelist(selectedgame).RomName)

                                        ' The record is pipe-separated: False, emulator number,
                                        ' game name, info, rom, category, play count. The play
                                        ' count is read from GameStatsini under the same key, so
                                        ' rewriting the record keeps it. Example: rom abc on
                                        ' emulator 3 is stored under the key abcEMU3.
                                        Gameini.Write("GAMES", gameinfofav & "EMU" & gamelist(selectedgame).Zinc.ToString, "False|" & gamelist(selectedgame).Zinc.ToString & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger(gameinfofav & "EMU" & gamelist(selectedgame).Zinc.ToString, "TimesPlayed", 0))

                                    Case "[DAPHNE]"
                                        gameinfofav = ReplaceInvalidChars(gamelist(selectedgame).RomName)
                                        Gameini.Write("GAMES", gameinfofav & "EMU" & (1000).ToString, "False|" & (1000).ToString & "|" & gamelist(selectedgame).GameName & "|" & gamelist(selectedgame).GameInfo & "|" & gamelist(selectedgame).RomName & "|" & gamelist(selectedgame).Category & "|" & GameStatsini.ReadInteger(gameinfofav & "EMU" & (1000).ToString, "TimesPlayed", 0))

                                    Case Else
                                        ' gamelistmemory is scanned from index 1 and compared
                                        ' case-insensitively. The loop stops at the first match,
                                        ' so only one entry has Favorite cleared.
                                        For titleloop As Integer = 1 To UBound(gamelistmemory)
                                            If LCase(gamelistmemory(titleloop).RomName) = LCase(gamelist(selectedgame).RomName) Then
                                                gamelistmemory(titleloop).Favorite = False
                                                Exit For
                                            End If
                                        Next


                                End Select

                                ' This is the same placeholder-69 reload as for code 1, including
                                ' the step up from the last row.
                                If selectedgame = maxgames Then selectedgame = selectedgame - 1
                                gamelisttype69 = GameListType
                                GameListType = 69
                                DoneMenuAniRight = True
                                DoneMenuAniLeft = False
                                GameListTypedone = False
                                gamestage = 16
                            End If
                        End If
                    End If
                    If (DialogBox.DialogInstruction = 2 And GameListType = 20) Then
                        ' On emulator list 20, the selected file's GameInfo is appended as ;value;
                        ' to that emulator's ExcludedRoms. The whole list is saved under a section
                        ' built from the emulator number, for example EMULATOR_3 for emulator 3.
                        ' The list is then reloaded through placeholder 69.
                        Emulators(CurEmulator).ExcludedRoms = Emulators(CurEmulator).ExcludedRoms & ";" & gamelist(selectedgame).GameInfo & ";"
                        ini.Write("EMULATOR_" & Trim(CurEmulator), "ExcludedFiles", Emulators(CurEmulator).ExcludedRoms)
                        If selectedgame = maxgames Then selectedgame = selectedgame - 1

                        gamelisttype69 = GameListType
                        GameListType = 69

                        DoneMenuAniRight = True
                        DoneMenuAniLeft = False
                        GameListTypedone = False
                        gamestage = 16

                    End If
                End If


            End If
            ' Key commands are handled here. Each handler that acts clears both KeyPressStatus and
            ' KeyPressStatusActual, so the same press is not seen again by later code in this
            ' pass.
            If KeyPressStatus <> "" Then

                If KeyPressStatus = "DELETE" Then
                    ' DELETE opens a confirmation only on the list column (HorizMenuSelected 2)
                    ' with a non-empty selected row. MAME lists 0, 2, 4 and 6 get code 1, or code
                    ' 3 under the fav filter; emulator list 20 gets code 2. With a non-empty row,
                    ' other list types just clear the key. The removal itself waits for the
                    ' confirmation.
                    If HorizMenuSelected = 2 Then
                        If gamelist(selectedgame).RomName <> "" Then
                            If GameListType = 0 Or GameListType = 2 Or GameListType = 4 Or GameListType = 6 Then


                                DialogBox.Enabled = True
                                If LCase(SpecialFilter) <> "fav" Then
                                    DialogBox.DialogInstruction = 1
                                Else
                                    DialogBox.DialogInstruction = 3
                                End If
                                DialogBox.text1 = (LangText.RemoveGame)
                            End If
                            If GameListType = 20 Then
                                DialogBox.Enabled = True
                                DialogBox.DialogInstruction = 2
                                DialogBox.text1 = LangText.RemoveGame
                            End If
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""

                        End If
                    End If

                End If
                If KeyPressStatus = "FORWARD" Then
                    ' FORWARD moves the channel position 500000 ahead, in BASS's default byte
                    ' units. It acts only while the channel is active, fade is neither 0 nor 6,
                    ' and no radio station is playing (CurrentStation empty).
                    If (BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped) Then
                        If fade <> 0 And fade <> 6 Then

                            If Module1.CurrentStation = "" Then
                                BASS_ChannelSetPosition(mp3stream, BASS_ChannelGetPosition(mp3stream) + 500000)
                            End If
                        End If
                    End If
                    KeyPressStatus = ""
                    KeyPressStatusActual = ""
                End If

                If KeyPressStatus = "REWIND" Then
                    If (BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped) Then
                        If fade <> 0 And fade <> 6 Then
                            If Module1.CurrentStation = "" Then
                                ' REWIND subtracts the same 500000 and clamps at the start: a
                                ' position of 300000 gives -200000, which is stored as 0.
                                Dim rewindpos As Long = BASS_ChannelGetPosition(mp3stream) - 500000
                                If rewindpos < 0 Then rewindpos = 0
                                BASS_ChannelSetPosition(mp3stream, rewindpos)
                            End If
                        End If
                    End If
                    KeyPressStatus = ""
                    KeyPressStatusActual = ""
                End If
                If KeyPressStatus = "PAUSE" Then

                    ' PAUSE toggles. While music is active and fade is not 0 or 6, it sets fade 0
                    ' and soundplaying False. In every other state it sets fade 1 and soundplaying
                    ' True. So all the transport keys here treat fade 0 and fade 6 as not-playing
                    ' states.
                    If (BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped) AndAlso fade <> 0 AndAlso fade <> 6 Then
                        If fade <> 0 Then fade = 0
                        soundplaying = False
                    Else
                        soundplaying = True
                        If fade <> 1 Then fade = 1
                    End If
                    KeyPressStatus = ""
                    KeyPressStatusActual = ""
                End If
                If KeyPressStatus = "PLAY" Then

                    ' PLAY acts only from a not-playing state (channel stopped, or fade 0 or 6).
                    ' Pressing it while music plays changes nothing.
                    If (BASS_ChannelIsActive(mp3stream) = PlayingMode.Stopped Or fade = 0 Or fade = 6) Then
                        soundplaying = True
                        If fade <> 1 Then fade = 1
                    End If
                    KeyPressStatus = ""
                    KeyPressStatusActual = ""
                End If
                If KeyPressStatus = "STOP" Then

                    ' STOP uses the same test and assignments as the pausing side of PAUSE, but
                    ' has no branch that restarts playback.
                    If (BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped) Then
                        If fade <> 0 And fade <> 6 Then
                            If fade <> 0 Then fade = 0
                            soundplaying = False
                        End If
                    End If
                    KeyPressStatus = ""
                    KeyPressStatusActual = ""
                End If
            End If

            ' In a window narrower than 630 or shorter than 260, or a minimised one, the pass
            ' sleeps 600 ms and returns before drawing; DoClose bypasses this. Keys pressed
            ' meanwhile stay in KeyPressStatus, because the end-of-pass clear is not reached.
            If Windowed AndAlso Not DoClose Then
                If Me.Width < 630 OrElse Me.Height < 260 OrElse Me.WindowState = FormWindowState.Minimized Then
                    Sleep(600)
                    Exit Sub
                End If
            End If

            'this bit handles alphanumeric codes
            If KeyPressStatusActual = "BACK" Then
                ' servicepass has six slots, 0 to 5, because New String(5) gives upper bound 5.
                ' curservicepass is the next slot to fill and starts at 1. BACK in
                ' KeyPressStatusActual starts the sequence again.
                servicepass = New String(5) {}
                curservicepass = 1
            End If
            ' Every key except 1 goes into the sequence. A key equal to the one just stored resets
            ' the sequence instead of being stored: LEFT then LEFT leaves it empty, and the second
            ' LEFT does not start a new one. Slot 0 is never assigned, so the first key after a
            ' reset always differs from it and lands in slot 1.
            If KeyPressStatus <> "" AndAlso KeyPressStatus <> "1" Then
                If curservicepass < 1 Then
                    curservicepass = 1
                End If
                If servicepass(curservicepass - 1) <> KeyPressStatus Then

                    servicepass(curservicepass) = KeyPressStatus
                    curservicepass = curservicepass + 1
                Else
                    servicepass = New String(5) {}
                    curservicepass = 1
                End If

                ' After five stored keys (curservicepass 6) the sequence is checked and then
                ' always cleared. On the start page (list 8), the order PAGEUP, PAGEDOWN, LEFT,
                ' UP, then VOLUP or VOLUPAUT toggles ServiceMode and reloads the start page. Any
                ' other five keys are simply discarded.
                If curservicepass = 6 Then
                    Dim itisavol As Boolean = False
                    If GameListType = 8 Then
                        If servicepass(1) = "PAGEUP" Then
                            If servicepass(2) = "PAGEDOWN" Then
                                If servicepass(3) = "LEFT" Then
                                    If servicepass(4) = "UP" Then
                                        If servicepass(5) = "VOLUP" Or servicepass(5) = "VOLUPAUT" Then
                                            itisavol = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If itisavol = True Then
                        If Module1.ServiceMode = True Then
                            Module1.ServiceMode = False
                        Else
                            Module1.ServiceMode = True
                        End If
                        loadstartpage(0)
                    End If
                    curservicepass = 1
                    servicepass = New String(5) {}
                End If
            End If



            'this bit sets some bools
            If (ThreadLoadWMP Is Nothing) Then
                isrun2 = False
            ElseIf (ThreadLoadWMP.IsAlive) Then
                isrun2 = True
            End If

            'sets max for these vars
            If LeftMenuScale > 1 Then LeftMenuScale = 1

            ' On phase 3, keys are polled directly with GetAsyncKeyState when all of these hold:
            ' web view (list 30), built-in keyboard handling, list loaded, no key pending. Browser
            ' Back, Backspace, Escape and, with EnableSlikStik, the 9 key set DoBackMouse, which
            ' the back handler treats like BACK. The 1 key is turned into an Enter keystroke
            ' through SendKeys.
            If FCount = 3 Then
                If EnableCustomKeybInput = False Then
                    If GameListType = 30 Then
                        If KeyPressStatusActual = "" Then
                            If GameListTypedone = True Then
                                If DoBackMouse = False Then

                                    ' GetAsyncKeyState returns a nonzero Short when the key is
                                    ' down or was pressed since the previous call, and VB treats
                                    ' any nonzero value as True in these tests.
                                    If GetAsyncKeyState(VirtualKeyCode.BrowserBack) Then
                                        DoBackMouse = True
                                    End If
                                    If GetAsyncKeyState(VirtualKeyCode.[Back]) Then
                                        DoBackMouse = True
                                    End If

                                    If GetAsyncKeyState(VirtualKeyCode.Escape) Then
                                        DoBackMouse = True
                                    End If

                                    If GetAsyncKeyState(VirtualKeyCode.ControlKey) Then
                                    End If
                                    If GetAsyncKeyState(VirtualKeyCode.Alt) Then
                                    End If

                                    If EnableSlikStik = True Then
                                        If GetAsyncKeyState(VirtualKeyCode.D9) Then
                                            DoBackMouse = True
                                        End If
                                    End If
                                    If GetAsyncKeyState(VirtualKeyCode.D1) Then
                                        SendKeys.SendWait("{ENTER}")
                                    End If

                                    If KeyPressStatusActual = "BACK" Then
                                        desrectw.X = 0
                                        desrectw.Y = 0
                                        desrectw.Width = widthScreen
                                        desrectw.Height = heightScreen
                                        srcrectw.X = 0
                                        srcrectw.Y = 0
                                        srcrectw.Width = surfacebak.SurfaceDescription.Width
                                        srcrectw.Height = surfacebak.SurfaceDescription.Height

                                    End If

                                End If

                            End If
                        End If
                    End If
                End If
            End If






            ' On phase 2, once generalcount is past 50, the ehshell check runs. Any running
            ' ehshell process is killed, with a 3.4 second pause after each one. Then DoClose is
            ' set, MediaCenterMode becomes 2 and the form closes.
            If FCount = 2 Then
                If CheckEhShell = True And generalcount > 50 Then

                    If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then

                        Log("Detected Media Center launched")
                        Module1.DoClose = True
                        For Each proc1 As Process In Process.GetProcessesByName("ehshell")
                            Log("Killing Media Center")
                            proc1.Kill()
                            MediaCenterClosed = True
                            Sleep(3000)
                            Application.DoEvents()
                            Sleep(400)
                        Next
                        MediaCenterMode = 2
                        Me.Close()
                        Exit Sub
                    End If
                End If




                ' Songchange 2 sets min and stops the music stream; Songchange 1 only stops it.
                ' Both reset Songchange to 0 so each request acts once. The stream is left alone
                ' while a radio station is playing.
                If Songchange = 2 Then
                    min = True
                    If Module1.CurrentStation = "" Then BASS_ChannelStop(mp3stream)

                    Songchange = 0
                End If
                If Songchange = 1 Then
                    If Module1.CurrentStation = "" Then BASS_ChannelStop(mp3stream)

                    Songchange = 0
                End If
            End If
            ' DirectInput keyboard events are processed every pass when that input is enabled.
            ' They are also processed in the web view, once it is loaded, when the HTML app has
            ' MouseEmu set.
            If KeyboardDirectInput = True Or (GameListType = 30 AndAlso HTMLApps(CurEmulator).MouseEmu AndAlso GameListTypedone = True) Then
                keyboard.ProcessInput()
            End If

            ' In full screen with no front surface there is nothing to draw on. The hideos helper
            ' is killed, and desktop icons and wallpaper are restored if they were hidden, with
            ' errors in these steps ignored. The pass then sleeps one second and returns, and this
            ' repeats each pass until front exists.
            If Windowed = False Then
                If front Is Nothing Then
                    If Windowed = False Then
                        Try
                            HideOSProcess = System.Diagnostics.Process.GetProcessById(HideOSProcessID)
                            HideOSProcess.Kill()
                        Catch
                        End Try


                        Try
                            If HideDesktop Then
                                ShowDesktopICONS()
                                RestoreDesktopWallpaper()
                            End If
                        Catch ex As Exception


                        End Try
                    End If

                    Sleep(1000)
                    Exit Sub
                End If
            End If

            ' TestCooperativeLevel fails while DirectDraw cannot use the display, for example
            ' after exclusive mode was lost. Each such pass sets needRestore. In full screen it
            ' also kills hideos and restores the desktop and taskbar, ignoring errors, then sleeps
            ' one second and returns.
            If Not draw.TestCooperativeLevel() Then
                needRestore = True

                If Windowed = False Then
                    Try
                        HideOSProcess = System.Diagnostics.Process.GetProcessById(HideOSProcessID)
                        HideOSProcess.Kill()
                    Catch
                    End Try


                    Try
                        If HideDesktop Then
                            ShowDesktopICONS()
                            RestoreDesktopWallpaper()
                        End If
                    Catch ex As Exception


                    End Try
                    Try
                        vol.TaskBar(True)
                    Catch
                    End Try

                End If

                Sleep(1000)
                Exit Sub
            Else

                ' The first pass on which the test succeeds again does the restore. Full screen
                ' relaunches hideos, with the second argument when DisplayOnSecondary is set,
                ' waits 1.6 seconds with message pumping, and rebuilds DirectDraw. A window only
                ' restores its surfaces. oldselectedgame -20 is negative, so no row index equals
                ' it and any comparison with the selection sees a change.
                If needRestore = True Then
                    needRestore = False
                    If Not Module1.Windowed Then
                        Try
                            If Not DisplayOnSecondary Then
                                HideOSProcessID = Shell("""" & Application.StartupPath & "\hideos.exe""", AppWinStyle.NormalNoFocus, False)
                            Else
                                HideOSProcessID = Shell("""" & Application.StartupPath & "\hideos.exe""" & "  second", AppWinStyle.NormalNoFocus, False)
                            End If
                        Catch
                        End Try

                        Sleep(1600)
                        Application.DoEvents()
                        oldselectedgame = -20

                        ReInitDDraw(False, False, False)
                    Else
                        RestoreSurfaces(False, False)
                    End If
                End If
            End If
            'slows down ani

            If LogoTrans > 60 Then
                ' hsc drops by 1 per pass while LogoTrans is above 60 and is set back to 0 on
                ' reaching -1. Starting at 0 it therefore stays at 0; a positive value counts down
                ' and stops at 0.
                hsc = hsc - (1)
            End If

            If hsc = -1 Then
                hsc = 0
            End If

            ' Joystick input is polled once per pass when it is enabled.
            If Module1.EnableJoystick Then CheckJoystick()

            'draws background image
            drawnbackground = False
            ' The background is drawn in full unless a gamestage 16 alpha transition is running on
            ' a non-video list. In that case, while LeftMenuScale is between 0.01 and 1, back is
            ' only filled black and drawnbackground stays False. The blending block before
            ' presentation then draws the background itself. Video types 400, 404 and 405 always
            ' get the normal draw.
            If gamestage <> 16 OrElse DoAlphaAni = False Or GameListType = 400 Or GameListType = 404 Or GameListType = 405 Then
                drawnbackground = True
                DrawBackground()
            ElseIf LeftMenuScale > 0.01 And LeftMenuScale < 1 Then
                back.ColorFill(0)
            Else
                drawnbackground = True
                DrawBackground()

            End If
            DoneAlphaBlendAni = False

            notdrawn = False

            'placed here so it is after the backgournd is drawn so this makes it overlay the background and allows freeing the memory when off screen
            prevprevgamemenuscale = prevgamemenuscale
            ' GameMenuScale from this pass becomes prevgamemenuscale, and the old
            ' prevgamemenuscale moves to prevprevgamemenuscale, giving a two-pass history of the
            ' game menu scale.
            prevgamemenuscale = GameMenuScale


            ' Cover art is fetched when DownloadArt is on and the list is a jukebox list (with
            ' EnableJukeBox), the DVD list 410 or the video list 40, and only while
            ' DownloadAlbumStatus is 1. At most one download thread runs at a time: a new one
            ' starts only when thread1 is Nothing or has ended. DownloadAlbumStatus is 2 while it
            ' runs.
            If (EnableJukeBox AndAlso DownloadArt AndAlso GameListTypes(GameListType).IsJuke) OrElse (GameListType = 410 AndAlso DownloadArt) OrElse (GameListType = 40 AndAlso DownloadArt) Then
                If DownloadAlbumStatus = 1 Then

                    If (GameListType <> 410 AndAlso GameListType <> 40) Then
                        Dim found1 As Boolean = False
                        ' For jukebox rows, a cover already in the album folder (the GameInfo2
                        ' prefix) counts as found under any of six names: folder or album, each
                        ' with jpg, png or jpeg.
                        If File.Exists(gamelist(selectedgame).GameInfo2 & "folder.jpg") = True Then
                            found1 = True
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "folder.png") = True Then
                            found1 = True
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "album.jpg") = True Then
                            found1 = True
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "album.png") = True Then
                            found1 = True
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "folder.jpeg") = True Then
                            found1 = True
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "album.jpeg") = True Then
                            found1 = True
                        End If
                        ' The cache file name is the category and year joined by an underscore and
                        ' passed through strip. A download starts only when neither that cached
                        ' file nor a folder cover exists.
                        If File.Exists(Application.StartupPath & "\MEDIA\ALBUMS\" & strip(gamelist(selectedgame).Category & "_" & gamelist(selectedgame).Year & ".jpg")) = False Then
                            If found1 = False Then
                                If LCase(oldalbum) <> LCase(gamelist(selectedgame).Year & gamelist(selectedgame).Category) Then

                                End If

                                If thread1 Is Nothing Then
                                    ' The Art_ fields are the inputs shared with
                                    ' DownloadAlbumName, and all of them are assigned before
                                    ' Start. For jukebox rows the Year field is passed as the
                                    ' album and Category as the artist. oldalbum records the row
                                    ' the request was for.
                                    Art_PATH = Application.StartupPath & "\MEDIA\ALBUMS"
                                    Art_FILE = strip(gamelist(selectedgame).Category & "_" & gamelist(selectedgame).Year & ".jpg")
                                    Art_Album = gamelist(selectedgame).Year
                                    Art_ArtistAlbum = gamelist(selectedgame).Category & " " & gamelist(selectedgame).Year
                                    Art_Artist = gamelist(selectedgame).Category
                                    thread1 = New Threading.Thread(AddressOf DownloadAlbumName)
                                    thread1.Start()
                                    DownloadAlbumStatus = 2
                                    oldalbum = gamelist(selectedgame).Year & gamelist(selectedgame).Category
                                ElseIf thread1.IsAlive = False Then
                                    Art_PATH = Application.StartupPath & "\MEDIA\ALBUMS"
                                    Art_FILE = strip(gamelist(selectedgame).Category & "_" & gamelist(selectedgame).Year & ".jpg")
                                    Art_Album = gamelist(selectedgame).Year
                                    Art_ArtistAlbum = gamelist(selectedgame).Category & " " & gamelist(selectedgame).Year
                                    Art_Artist = gamelist(selectedgame).Category
                                    thread1 = New Threading.Thread(AddressOf DownloadAlbumName)
                                    thread1.Start()
                                    DownloadAlbumStatus = 2
                                    oldalbum = gamelist(selectedgame).Year & gamelist(selectedgame).Category
                                End If
                            End If
                        End If
                    Else
                        If (GameListType <> 40) Then
                            ' DVD rows (list 410) look for the game name plus .jpg under
                            ' MEDIA\DVD. They download with DownloadDVDName, passing the game name
                            ' as Art_ArtistAlbum.
                            If File.Exists(Application.StartupPath & "\MEDIA\DVD\" & gamelist(selectedgame).GameName & ".jpg") = False Then
                                If LCase(oldalbum) <> LCase(gamelist(selectedgame).RomName) Then

                                End If
                                If thread1 Is Nothing Then
                                    Art_PATH = Application.StartupPath & "\MEDIA\DVD"
                                    Art_FILE = gamelist(selectedgame).GameName & ".jpg"
                                    Art_Album = gamelist(selectedgame).Year
                                    Art_ArtistAlbum = gamelist(selectedgame).GameName
                                    Art_Artist = gamelist(selectedgame).Category
                                    thread1 = New Threading.Thread(AddressOf DownloadDVDName)
                                    thread1.Start()
                                    DownloadAlbumStatus = 2
                                    oldalbum = gamelist(selectedgame).GameName
                                ElseIf thread1.IsAlive = False Then
                                    Art_PATH = Application.StartupPath & "\MEDIA\DVD"
                                    Art_FILE = gamelist(selectedgame).GameName & ".jpg"
                                    Art_Album = gamelist(selectedgame).Year
                                    Art_ArtistAlbum = gamelist(selectedgame).GameName
                                    Art_Artist = gamelist(selectedgame).Category

                                    thread1 = New Threading.Thread(AddressOf DownloadDVDName)
                                    thread1.Start()
                                    DownloadAlbumStatus = 2
                                    oldalbum = gamelist(selectedgame).GameName
                                End If
                            End If

                        Else
                            ' Video rows (list 40) skip names containing [\], the marker the
                            ' shuffle case 402 also filters out. Other rows look for a BOXART_
                            ' file under MEDIA\VIDEOS.
                            If InStr(gamelist(selectedgame).GameName, "[\]") <= 0 Then
                                If File.Exists(Application.StartupPath & "\MEDIA\VIDEOS\BOXART_" & gamelist(selectedgame).GameName & ".jpg") = False Then
                                    If LCase(oldalbum) <> LCase(gamelist(selectedgame).RomName) Then

                                    End If
                                    If thread1 Is Nothing Then
                                        Art_PATH = Application.StartupPath & "\MEDIA\VIDEOS"
                                        Art_FILE = "BOXART_" & gamelist(selectedgame).GameName & ".jpg"
                                        Art_Album = gamelist(selectedgame).Year
                                        Art_ArtistAlbum = gamelist(selectedgame).GameName
                                        Art_Artist = gamelist(selectedgame).Category
                                        thread1 = New Threading.Thread(AddressOf DownloadDVDName)
                                        thread1.Start()
                                        DownloadAlbumStatus = 2
                                        oldalbum = gamelist(selectedgame).GameName
                                    ElseIf thread1.IsAlive = False Then
                                        Art_PATH = Application.StartupPath & "\MEDIA\VIDEOS"
                                        Art_FILE = "BOXART_" & gamelist(selectedgame).GameName & ".jpg"
                                        Art_Album = gamelist(selectedgame).Year
                                        Art_ArtistAlbum = gamelist(selectedgame).GameName
                                        Art_Artist = gamelist(selectedgame).Category


                                        thread1 = New Threading.Thread(AddressOf DownloadDVDName)
                                        thread1.Start()
                                        DownloadAlbumStatus = 2
                                        oldalbum = gamelist(selectedgame).GameName
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
                ' When the download thread has ended, the status becomes 3, snapfilename is
                ' cleared and oldselectedgame is set to -30, so the artwork is looked up again.
                ' This method never sets the status back to 1.
                If DownloadAlbumStatus = 2 Then
                    If thread1.IsAlive = False Then
                        DownloadAlbumStatus = 3
                        snapfilename = ""
                        oldselectedgame = -30
                    End If
                End If
            End If
            'finished draing background image and doing placing download buttons
            If gxenabled AndAlso dsnapoldgame <> selectedgame Then

                ' With gxenabled, drawsnaps is called once with its second argument True whenever
                ' the selection differs from dsnapoldgame. dsnapoldgame then records the selection
                ' so that call is not repeated. The ordinary drawsnaps call below runs on every
                ' pass.
                drawsnaps(False, True, False)
                dsnapoldgame = selectedgame
            End If

            drawsnaps(False, False, False)

            'stuff for handling changing games lists

            If remoteprevused And KeyPressStatusDone = True Then
                ' Once a remote key has been marked done, the remote repeat state is cleared, so
                ' the next remote press starts fresh.
                KeyPressStatusActual = ""
                ResetKey = False
                KeyPressStatusDone = False
                remoteprevused = False
            End If

            ' Placeholder 69 is replaced by gamelisttype69 while the menu images are drawn and put
            ' back right after, with flag1 remembering the swap. The same swap is repeated around
            ' the title drawing below.
            If GameListType = 69 Then
                flag1 = True
                GameListType = gamelisttype69
            Else
                flag1 = False
            End If

            ' On gamestage 5 the left menu grows by 0.06 per pass unless a game is selected, and
            ' snaps to 1 once above 0.98. From 0 it reads 0.96 after 16 passes and becomes 1 on
            ' the 17th.
            If gamestage = 5 Then
                If LeftMenuScale < 1 Then
                    If gameselected = False Then
                        LeftMenuScale += 0.06
                        If LeftMenuScale > 0.98 Then
                            LeftMenuScale = 1
                        End If
                    End If
                Else
                    LeftMenuScale = 1
                End If
                If LeftMenuScale > 0 Then
                    DrawMenuImages()
                    ' With a version 2 theme, the snapshot row starts at the theme's image Y
                    ' position.
                    If IsV2Theme Then startsnapy = ThemePositions.Image.Y
                End If
            End If
            ' Stages 10, 15 and 16 also draw the menu images. Stage 16 draws them even when
            ' LeftMenuScale is 0 or below.
            If gamestage = 10 Or gamestage = 15 Or gamestage = 16 Then
                If LeftMenuScale > 0 Or gamestage = 16 Then

                    DrawMenuImages()

                    If IsV2Theme Then startsnapy = ThemePositions.Image.Y


                End If
            End If

            If flag1 = True Then
                GameListType = 69
                flag1 = False
            End If

            ' SelectedFrame wraps from 30 back to 1.
            If SelectedFrame > 29 Then SelectedFrame = 1


            ' The logo intro runs while showlogowait is under 180. While showlogowait is 0, trans
            ' rises by 0.03 per pass, or by 0.014 with DoAlphaAni. Reaching 0.98 sets trans to 1
            ' and starts the counter. Past 120, trans falls by 0.02 per pass and the counter keeps
            ' rising.
            If showlogowait < 180 Then
                If showlogowait = 0 Then
                    If trans < 0.98 Then
                        If DoAlphaAni = False Then
                            trans = trans + (0.03)
                        Else
                            trans = trans + (0.014)
                        End If

                    End If
                End If

                ' Trace without alpha: on the pass where the counter goes from 120 to 121, trans
                ' drops to 0.98 and the counter reaches 122, which ends the hold. Each later pass
                ' lowers trans by 0.02 and raises the counter by 1 until it reaches 173.
                If trans >= 0.98 And showlogowait < 122 Then
                    showlogowait = showlogowait + 1
                    trans = 1
                End If
                If showlogowait > 120 Then
                    If trans >= 0.03 Then trans = trans - 0.02
                End If
                If showlogowait > 120 Then
                    If showlogowait < 3000 Then showlogowait = showlogowait + 1
                End If
                ' The intro finishes when the counter is between 173 and 2999. With DoAlphaAni it
                ' also finishes as soon as trans reaches 0.95, which from 0 takes 68 passes of
                ' 0.014. Otherwise GoTo 1 skips the finishing steps and only draws the logo.
                If Not (showlogowait > 172 AndAlso showlogowait < 3000) Then
                    If DoAlphaAni = False OrElse trans < 0.95 Then GoTo 1
                End If

                hsc = 0
                ' showlogowait 5000 keeps this block from running again. LogoX and LogoY end at
                ' -34 and -36 (-148 + 114 and -150 + 114). The title is drawn at LogoX + 54, LogoY
                ' + 69, which is 20, 33 with no title offset.
                showlogowait = 5000
                LogoX = -148
                LogoY = -150


                LogoX += 114
                LogoY += 114

                LogoTrans = 5
                If DoAlphaAni = True Then
                    If trans >= 0.87 Then
                    End If
                End If


                ' After the intro, the start page is shown through a stage 16 transition when
                ' EnableStartPAge and showstartpagefirst are both set. Otherwise the list stage 5
                ' begins.
                If EnableStartPAge = True And showstartpagefirst = True Then
                    gamestage = 16
                    DoneMenuAniLeft = False
                    DoneMenuAniRight = False
                    GameListType = 8

                    GameListTypedone = False
                Else
                    gamestage = 5
                End If
1:
                ' desrect6 centres the logo scaled by trans. A 400 x 200 logo at trans 0.5 on 800
                ' x 600 becomes 200 x 100 at X 300, Y 250.
                Dim gamelogoheight As Integer = surfacegameexlogo.SurfaceDescription.Width
                Dim gamelogowidth As Integer = surfacegameexlogo.SurfaceDescription.Height

                srcrect6.X = (0)
                srcrect6.Y = (0)
                srcrect6.Width = (surfacegameexlogo.SurfaceDescription.Width)
                srcrect6.Height = (surfacegameexlogo.SurfaceDescription.Height)

                desrect6.Y = (Int(((heightScreen / 2) - ((gamelogowidth / 2) * trans))))
                desrect6.X = (Int(((widthScreen / 2) - ((gamelogoheight / 2) * trans))))
                desrect6.Width = (Int(surfacegameexlogo.SurfaceDescription.Width * trans))
                desrect6.Height = (Int(surfacegameexlogo.SurfaceDescription.Height * trans))


                If DoAlphaAni = True Then

                    ' With DoAlphaAni the logo is instead scaled so its width fills the screen,
                    ' times trans, keeping its aspect ratio. On 800 x 600, a 400 x 200 logo at
                    ' trans 1 becomes 800 x 400, centred at Y 100.
                    desrect6.Width = (Int(((widthScreen / (surfacegameexlogo.SurfaceDescription.Width)) * (surfacegameexlogo.SurfaceDescription.Width) * trans)))
                    desrect6.Height = (Int(((widthScreen / (surfacegameexlogo.SurfaceDescription.Width)) * (surfacegameexlogo.SurfaceDescription.Height) * trans)))

                    desrect6.Y = (Int(((heightScreen / 2) - ((widthScreen / (surfacegameexlogo.SurfaceDescription.Width)) * (surfacegameexlogo.SurfaceDescription.Height) / 2 * trans))))
                    desrect6.X = (Int(((widthScreen / 2) - ((widthScreen / (surfacegameexlogo.SurfaceDescription.Width)) * (surfacegameexlogo.SurfaceDescription.Width) / 2 * trans))))
                End If


                If DoAlphaAni Then


                    ' For the alpha intro, the background is drawn to back and copied to BackBak2.
                    ' The logo is drawn onto BackBak2 with its source colour key, and the two
                    ' surfaces are then blended.
                    DrawBackground()
                    BackBak2.ColorFill(0)
                    BackBak2.Draw(back, DrawWait)
                    BackBak2.Draw(desrect6, surfacegameexlogo, srcrect6, DrawWait Or DrawFlags.KeySource)
                    hdc = back.GetDc
                    HDC2 = BackBak2.GetDc
                    ' The blend weight is (1 - trans) times 255 as a byte: trans 0.6 gives 102 and
                    ' trans 1 gives 0. Blending runs only for weights 1 to 254. Both DCs taken
                    ' with GetDc are released right after, so the surfaces can be drawn to again.
                    Dim betweensnap As Byte = CByte((1 - trans) * 255)

                    If betweensnap <= 254 AndAlso betweensnap > 0 Then

                        AlphaBlendDCs(0, 0, widthScreen, heightScreen, 0, 0, widthScreen, heightScreen, HDC2, hdc, betweensnap)
                    End If
                    back.ReleaseDc(hdc)
                    BackBak2.ReleaseDc(HDC2)
                Else
                    ' Without alpha, the logo is drawn straight onto back using its colour key.
                    back.Draw(desrect6, surfacegameexlogo, srcrect6, DrawWait Or DrawFlags.KeySource)
                End If
            End If
            titleoffset = 0

            ' On gamestage 2 the logo moves and grows each pass while LogoTrans rises by 1.5.
            ' Starting from 5, LogoTrans first exceeds 170 after 111 passes, and the stage
            ' advances to 3.
            If gamestage = 2 Then
                LogoFontSize = LogoFontSize + (0.1)
                LogoTrans = LogoTrans + 1.5
                LogoX = LogoX + 1
                LogoY = LogoY + 1
                If LogoTrans > 170 Then
                    gamestage = 3
                End If
            End If

            ' In arcade mode with the title shown, the title is raised by 17 pixels.
            If ArcadeMode = True And DisplayTitle = True Then
                titleoffset = 17
            Else
                titleoffset = 0
            End If
            ' The page title is drawn once LogoTrans is above 1, outside the about screen (stage
            ' 10) and the web view (list 30). Arcade mode draws it only when DisplayTitle is set.
            ' The title position must also be inside the screen.
            If LogoTrans > 1 Then
                If gamestage <> 10 Then
                    If ArcadeMode = False Or (ArcadeMode = True And DisplayTitle = True) Then
                        If GameListType <> 30 Then
                            If LogoX + 59 - 5 > 1 Then
                                If LogoY + 69 > 1 Then

                                    If GameListType = 69 Then
                                        flag1 = True
                                        GameListType = gamelisttype69
                                    Else
                                        flag1 = False
                                    End If

                                    'draws the top menu items

                                    If GameListType <> 8 Then

                                        ' Non-emulator lists draw a title chosen by SpecialFilter,
                                        ' compared lower-cased. List 25, emulator lists (20, types
                                        ' with isemudb set, 1003) and list 1001 without the FAV
                                        ' filter skip this and draw the emulator's TitleText
                                        ' instead. The FAV test on 1001 is case-sensitive, unlike
                                        ' the Select below.
                                        If GameListType <> 20 AndAlso GameListTypes(GameListType).isemudb = False AndAlso GameListType <> 1003 Then
                                            If (GameListType <> 1001) OrElse GameListType = 1001 AndAlso SpecialFilter = "FAV" Then
                                                If GameListType <> 25 Then

                                                    Select Case LCase(SpecialFilter)

                                                        ' An empty filter titles the full list. Filters not
                                                        ' named in this Select fall to Case Else: news lists
                                                        ' 500 and 501 get the news title, jukebox types 10
                                                        ' to 17 and karaoke types 110 to 117 get their
                                                        ' titles, and anything else draws no title.
                                                        Case ""
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamealllist)
                                                            ' Each branch gives LCDText.PageStatus the same text
                                                            ' as the drawn title, so the two stay in step.
                                                            LCDText.PageStatus = LangText.mamealllist


                                                        Case "multi"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamemultilist)
                                                            LCDText.PageStatus = LangText.mamemultilist


                                                        Case "themes"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.ThemePickerList)
                                                            LCDText.PageStatus = LangText.ThemePickerList

                                                        Case "zinc"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.playstationlist)
                                                            LCDText.PageStatus = LangText.playstationlist

                                                        Case "fav"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mameafavlist)
                                                            LCDText.PageStatus = LangText.mameafavlist

                                                        Case "daphne"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.laserlist)
                                                            LCDText.PageStatus = LangText.laserlist

                                                        Case "jukebox"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.jukelist)
                                                            LCDText.PageStatus = LangText.jukelist


                                                        Case "karaoke"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Karaokelist)
                                                            LCDText.PageStatus = LangText.Karaokelist

                                                        Case "dvddisk"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.DVDOnDiskList)
                                                            LCDText.PageStatus = LangText.DVDOnDiskList
                                                        Case "vector"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamevectorlist)
                                                            LCDText.PageStatus = LangText.mamevectorlist

                                                        Case "original"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.MAMEOriginalList)
                                                            LCDText.PageStatus = LangText.MAMEOriginalList

                                                        Case "adult"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.MAMEAdultList)
                                                            LCDText.PageStatus = LangText.MAMEAdultList

                                                        Case "neogeo"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mameneolist)
                                                            LCDText.PageStatus = LangText.mameneolist

                                                        Case "cps"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamecpslist)
                                                            LCDText.PageStatus = LangText.mamecpslist

                                                        Case "golden"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamegoldenlist)
                                                            LCDText.PageStatus = LangText.mamegoldenlist

                                                        Case "atari"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mameatarilist)
                                                            LCDText.PageStatus = LangText.mameatarilist

                                                        Case "gun"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamegunlist)
                                                            LCDText.PageStatus = LangText.mamegunlist

                                                        Case "model2"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mamemodel2list)
                                                            LCDText.PageStatus = LangText.mamemodel2list

                                                        Case "horizontal"

                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mameHorizlist)
                                                            LCDText.PageStatus = LangText.mameHorizlist

                                                        Case "vertical"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.mameVertlist)
                                                            LCDText.PageStatus = LangText.mameVertlist

                                                        Case "video"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.videoslist)
                                                            LCDText.PageStatus = LangText.videoslist

                                                        Case "pictures"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Pictures)
                                                            LCDText.PageStatus = LangText.Pictures

                                                        Case "most"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.MostPlayedList)
                                                            LCDText.PageStatus = LangText.MostPlayedList

                                                        Case "radio"
                                                            DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Radio)
                                                            LCDText.PageStatus = LangText.Radio



                                                        Case Else

                                                            If GameListType = 501 OrElse GameListType = 500 Then

                                                                DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.News)
                                                                LCDText.PageStatus = LangText.News
                                                            Else
                                                                Select Case GameListType

                                                                    Case 10 To 17
                                                                        DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.jukelist)
                                                                        LCDText.PageStatus = LangText.jukelist
                                                                    Case 110 To 117
                                                                        DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Karaokelist)
                                                                        LCDText.PageStatus = LangText.Karaokelist
                                                                End Select
                                                            End If
                                                    End Select
                                                    ' GoTo done2 skips the emulator-title line below, so
                                                    ' only lists that did not enter this branch draw
                                                    ' TitleText.
                                                    GoTo done2
                                                End If
                                            End If
                                        End If
                                        ' Emulator-based lists use the title configured for
                                        ' CurEmulator.
                                        DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, Emulators(CurEmulator).TitleText)
                                        LCDText.PageStatus = Emulators(CurEmulator).TitleText

                                    Else
                                        ' The start page (list 8) is titled by GlobalStartMenu 0
                                        ' to 5. AndAlso binds tighter than OrElse, so the test
                                        ' reads (stage not 2 and not 3) or DoAlphaAni off. The
                                        ' title is therefore hidden during stages 2 and 3 of an
                                        ' alpha intro.
                                        If gamestage <> 2 AndAlso gamestage <> 3 OrElse DoAlphaAni = False Then

                                            Select Case GlobalStartMenu
                                                Case 0

                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Start)
                                                    LCDText.PageStatus = LangText.Start

                                                Case 1
                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.ListMAME)
                                                    LCDText.PageStatus = LangText.ListMAME

                                                Case 2
                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.ListEmu)
                                                    LCDText.PageStatus = LangText.ListEmu

                                                Case 3
                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.ListMedia)
                                                    LCDText.PageStatus = LangText.ListMedia

                                                Case 4
                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.Listapps)
                                                    LCDText.PageStatus = LangText.Listapps

                                                Case 5
                                                    DrawtitleText(CInt(LogoX) + 59 - 5, CInt(LogoY) + 69 - titleoffset, LangText.ListControl)
                                                    LCDText.PageStatus = LangText.ListControl

                                            End Select
                                        End If
                                    End If
done2:
                                    ' Placeholder 69 is put back after the title was drawn for the
                                    ' list it stands for.
                                    If flag1 = True Then
                                        GameListType = 69
                                        flag1 = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'set y position for top text
            If ArcadeMode = False Then
                ' The top text row starts at 135 and moves down on taller displays, counting
                ' heightscreenextra: 30 more above 800 and 40 more above 1000. A height of 900
                ' gives 165 and 1080 gives 205. Arcade mode uses 56.
                ypos = 135
                If heightScreen + heightscreenextra > 800 Then
                    ypos = ypos + 30
                End If
                If heightScreen + heightscreenextra > 1000 Then
                    ypos = ypos + 40
                End If
            Else
                ypos = 56

                If UseLargeFonts = True Then

                End If
            End If
            'gamelists
            If gamestage = 5 Or gamestage = 10 Or gamestage = 15 Or gamestage = 16 Then
                ' While the left menu is still animating, GameMenuScale is held at 1 so only one
                ' scale drives the text.
                If LeftMenuScale <> 1 Then GameMenuScale = 1

                'draws date & time
                If gamestage <> 10 Then
                    If ArcadeMode = False Then
                        If GameListType <> 30 Then
                            If ShowDateTime Then

                                ' The clock uses 12-hour form: hour 0 is 12 AM, 1 to 11 are AM, 12
                                ' is 12 PM, and 13 to 23 subtract 12 and are PM. With TimeFormat
                                ' False the raw 24-hour value is used with no suffix.
                                Select Case Now.Hour
                                    Case 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11
                                        ampm = "AM"
                                        hr = Now.Hour.ToString

                                    Case 0
                                        ampm = "AM"
                                        hr = (12).ToString
                                    Case 12
                                        ampm = "PM"
                                        hr = (12).ToString
                                    Case Else
                                        hr = (Now.Hour - 12).ToString
                                        ampm = "PM"

                                End Select
                                If TimeFormat = False Then
                                    hr = Now.Hour.ToString
                                    ampm = ""
                                End If
                                If Not IsV2Theme Then
                                    ' Classic themes place the date relative to the logo. Version
                                    ' 2 themes use their DateText and TimeText positions.
                                    DrawGameTextClock(CInt(LogoX) + 62 - 5, CInt(LogoY) + ypos, MonthName(Month(Now), False) & " " & DatePart(DateInterval.Day, Now) & " ", False)
                                Else
                                    DrawGameTextClock(ThemePositions.DateText.X, ThemePositions.DateText.Y, MonthName(Month(Now), False) & " " & DatePart(DateInterval.Day, Now) & " ", False)

                                End If
                                ' Hours and minutes are padded to two digits by prefixing 00 and
                                ' keeping the last two characters: 7 becomes 007 and then 07. At
                                ' 14:05 the text is 02:05 PM, or 14:05 with TimeFormat False.
                                str1 = (Mid((("00") & Trim(hr)), Len((("00") & Trim(hr))) - 1))
                                str2 = (Mid((("00") & DatePart(DateInterval.Minute, Now)), Len((("00") & DatePart(DateInterval.Minute, Now))) - 1))
                                If Not IsV2Theme Then

                                    DrawGameTextClock(CInt(LogoX) + 62 - 5, CInt(LogoY) + ypos + 21 + FontSizeExtra, str1 & ":" & str2 & " " & ampm, False)

                                Else
                                    DrawGameTextClock(ThemePositions.TimeText.X, ThemePositions.TimeText.Y, str1 & ":" & str2 & " " & ampm, False)

                                End If

                            End If
                        End If
                    End If
                End If
                ' The control panel (list 50) is drawn only once its list is loaded.
                If GameListType = 50 AndAlso GameListTypedone = True Then
                    displayCP(False, Nothing)
                End If

                ' The list rectangle is computed once, while GameRectX is 0. X is 250 plus plusw,
                ' and the width runs to 25 pixels from the right edge: an 800-wide screen with
                ' plusw 0 gives X 250 and width 525. Y is 14 below the top text row in arcade mode
                ' and 33 below otherwise.
                If GameRectX = 0 Then
                    GameRectX = 250 + plusw
                    GameRectWidth = widthScreen - 25 - GameRectX
                    If ArcadeMode Then
                        GameRectY = CInt(LogoY) + ypos + 14
                    Else
                        GameRectY = CInt(LogoY) + ypos + 33
                    End If
                End If

                ' largefontoffset is 6 with large fonts. Arcade mode with the title shown adds 48
                ' to both offsets, and adds FontSizeExtra to the large-font one when positive.
                largefontoffset = 0
                titleoffset = 0
                If UseLargeFonts Then largefontoffset = 6

                If DisplayTitle And ArcadeMode Then
                    titleoffset = titleoffset + 48
                    largefontoffset = largefontoffset + 48
                    If FontSizeExtra > 0 Then largefontoffset = largefontoffset + FontSizeExtra
                End If

                'drawgametextmedium 
                If gamestage <> 10 Then
                    If GameListType <> 30 Then
                        If Not IsV2Theme Then


                            ' And binds tighter than Or in VB. So this reads: the left menu is
                            ' mid-animation, or the game menu is mid-animation above 0.35 with no
                            ' key held. Y is then multiplied by LeftMenuScale times GameMenuScale,
                            ' so the text slides in from the top: with LogoY -36, ypos 135 and no
                            ' offset, Y 99 becomes 49 at a combined scale of 0.5.
                            If LeftMenuScale > 0.01 And (LeftMenuScale <> 1) Or (GameMenuScale > 0.01 And (GameMenuScale <> 1)) And GameMenuScale > 0.35 And KeyPressStatusActual = "" Then

                                ' The second line (category, year, manufacturer) is left out for
                                ' laserdisc rows, and for rom names starting with || except on
                                ' news feed 501; Like treats | as a literal. It is also left out
                                ' for list types 7, 60, 1001, 1002, 1003, 9 and 8. An empty
                                ' category leaves just year and manufacturer.
                                If gamelist(selectedgame).Recommended <> "[DAPHNE]" Then

                                    If gamelist(selectedgame).RomName Like "||*" = False OrElse GameListType = 501 Then

                                        If GameListType <> 7 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 1002 AndAlso GameListType <> 9 AndAlso GameListType <> 8 Then
                                            If gamelist(selectedgame).Category <> "" Then
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(245 + plusw, Int(Int(Int((LogoY) + ypos + 12 + largefontoffset)) * (LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                Else
                                                    DrawGameTextFadedSelected(190 + plusw, Int(Int(Int((LogoY) + ypos + 21)) * (LeftMenuScale * GameMenuScale)) + FontSizeExtra, gamelist(selectedgame).Category & ".  " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            Else
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(245 + plusw, Int(Int(Int((LogoY) + ypos + 12 + largefontoffset)) * (LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                Else
                                                    DrawGameTextFadedSelected(190 + plusw, CInt(Int((LogoY + ypos + 21) * LeftMenuScale) * GameMenuScale) + FontSizeExtra, gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' The first line is the game name with the [\] marker removed. The
                                ' news feed (501) shows its Recommended field instead. Info types
                                ' 7, 60, 1001, 399, 1002 and 1003 take their text from tmpgamelist
                                ' further down. Arcade mode indents by 245 rather than 190, both
                                ' plus plusw.
                                If GameListType <> 7 AndAlso GameListType <> 501 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 399 AndAlso GameListType <> 1002 AndAlso GameListType <> 1003 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(190 + plusw, Int(Int(Int((LogoY) + ypos + titleoffset)) * (LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(245 + plusw, Int(Int(Int((LogoY) + ypos + titleoffset)) * (LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    End If

                                ElseIf GameListType = 501 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(190 + plusw, Int(Int(Int((LogoY) + ypos + titleoffset)) * (LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(245 + plusw, Int(Int(Int((LogoY) + ypos + titleoffset)) * (LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    End If
                                End If

                            End If
                            ' With both scales at 1, the same text is drawn unscaled at its final
                            ' position.
                            If LeftMenuScale = 1 AndAlso GameMenuScale = 1 Then
                                If gamelist(selectedgame).Recommended <> "[DAPHNE]" Then

                                    If gamelist(selectedgame).RomName Like "||*" = False OrElse GameListType = 501 Then
                                        If GameListType <> 7 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 1002 AndAlso GameListType <> 60 AndAlso GameListType <> 9 AndAlso GameListType <> 8 Then

                                            If gamelist(selectedgame).Category <> "" Then
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(245 + plusw, Int((LogoY) + ypos + 12 + largefontoffset), gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)

                                                Else
                                                    DrawGameTextFadedSelected(190 + plusw, Int((LogoY + ypos + 21)) + FontSizeExtra, gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            Else
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(245 + plusw, Int((LogoY) + ypos + 12 + largefontoffset), gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                Else
                                                    DrawGameTextFadedSelected(190 + plusw, Int((LogoY + ypos + 21)) + FontSizeExtra, gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                                If GameListType <> 7 AndAlso GameListType <> 501 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 399 AndAlso GameListType <> 1002 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(190 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(245 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    End If
                                ElseIf GameListType = 501 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(190 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(245 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    End If
                                End If
                            End If
                            ' Info-page types show tmpgamelist instead of the current row, and
                            ' only after the left animation has finished. Type 1002 shows only the
                            ' manufacturer on the second line.
                            If (GameListType = 7 OrElse GameListType = 60 OrElse GameListType = 1001 OrElse GameListType = 399 OrElse GameListType = 1002 OrElse GameListType = 1003) AndAlso DoneMenuAniLeft = True Then

                                If ArcadeMode = False Then
                                    DrawGameTextSelected(190 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                Else
                                    DrawGameTextSelected(245 + plusw, CInt(LogoY) + ypos + titleoffset, Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                End If

                                If tmpgamelist.Category <> "" AndAlso GameListType <> 1002 Then
                                    If ArcadeMode Then
                                        DrawGameTextFadedSelected(245 + plusw, Int((LogoY) + ypos + 12 + largefontoffset), tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)

                                    Else
                                        DrawGameTextFadedSelected(190 + plusw, Int((LogoY + ypos + 21)) + FontSizeExtra, tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                    End If
                                ElseIf GameListType <> 1002 Then
                                    If ArcadeMode Then
                                        DrawGameTextFadedSelected(245 + plusw, Int((LogoY) + ypos + 12 + largefontoffset), tmpgamelist.Year & " " & tmpgamelist.Manufacturer)

                                    Else
                                        DrawGameTextFadedSelected(190 + plusw, Int((LogoY) + ypos + 21) + FontSizeExtra, tmpgamelist.Year & " " & tmpgamelist.Manufacturer)

                                    End If
                                Else
                                    If ArcadeMode Then
                                        DrawGameTextFadedSelected(245 + plusw, Int((LogoY) + ypos + 12 + largefontoffset), tmpgamelist.Manufacturer)

                                    Else
                                        DrawGameTextFadedSelected(190 + plusw, Int((LogoY) + ypos + 21) + FontSizeExtra, tmpgamelist.Manufacturer)

                                    End If
                                End If

                            End If

                        Else 'these are when using theme v2

                            ' Version 2 themes use the same conditions but take their positions
                            ' from ThemePositions.SelectLine1 and SelectLine2, with Y scaled by
                            ' both menu scales.
                            If LeftMenuScale > 0.01 And (LeftMenuScale <> 1) Or (GameMenuScale > 0.01 And (GameMenuScale <> 1)) And GameMenuScale > 0.35 And KeyPressStatusActual = "" Then

                                If gamelist(selectedgame).Recommended <> "[DAPHNE]" Then

                                    If gamelist(selectedgame).RomName Like "||*" = False OrElse GameListType = 501 Then

                                        If GameListType <> 7 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 1002 AndAlso GameListType <> 9 AndAlso GameListType <> 8 Then
                                            If gamelist(selectedgame).Category <> "" Then
                                                DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)

                                            Else
                                                DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                            End If
                                        End If
                                    End If
                                End If

                                If GameListType <> 7 AndAlso GameListType <> 501 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 399 AndAlso GameListType <> 1002 Then
                                    DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                ElseIf GameListType = 501 Then
                                    If ArcadeMode = False Then

                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    End If
                                End If

                            End If
                            ' At full scale the multiplication by 1 leaves the theme positions as
                            ' they are. The arcade and non-arcade branches here draw the same text
                            ' at the same place.
                            If LeftMenuScale = 1 AndAlso GameMenuScale = 1 Then
                                If gamelist(selectedgame).Recommended <> "[DAPHNE]" Then

                                    If gamelist(selectedgame).RomName Like "||*" = False OrElse GameListType = 501 Then
                                        If GameListType <> 7 AndAlso GameListType <> 1001 AndAlso GameListType <> 1002 AndAlso GameListType <> 1003 AndAlso GameListType <> 60 AndAlso GameListType <> 9 AndAlso GameListType <> 8 Then

                                            If gamelist(selectedgame).Category <> "" Then
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)

                                                Else
                                                    DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Category & ". " & gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            Else
                                                If ArcadeMode Then
                                                    DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)

                                                Else
                                                    DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), gamelist(selectedgame).Year & " " & gamelist(selectedgame).Manufacturer)
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                                If GameListType <> 7 AndAlso GameListType <> 501 AndAlso GameListType <> 60 AndAlso GameListType <> 1001 AndAlso GameListType <> 1003 AndAlso GameListType <> 399 AndAlso GameListType <> 1002 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).GameName, "[\] ", ""), False)
                                    End If
                                ElseIf GameListType = 501 Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(gamelist(selectedgame).Recommended, "[\] ", ""), False)
                                    End If
                                End If
                            End If
                            ' Info pages in version 2 themes, drawn from tmpgamelist once the left
                            ' animation is done.
                            If GameListType = 7 OrElse GameListType = 60 OrElse GameListType = 1001 OrElse GameListType = 399 OrElse GameListType = 1002 OrElse GameListType = 1003 Then

                                If DoneMenuAniLeft = True Then
                                    If ArcadeMode = False Then
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                    Else
                                        DrawGameTextSelected(ThemePositions.SelectLine1.X, CInt((ThemePositions.SelectLine1.Y * LeftMenuScale * GameMenuScale)), Replace(tmpgamelist.GameName, "[\] ", ""), False)
                                    End If

                                    If tmpgamelist.Category <> "" AndAlso GameListType <> 1002 Then
                                        If ArcadeMode Then

                                            DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)

                                        Else

                                            DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), tmpgamelist.Category & ". " & tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                        End If

                                    ElseIf GameListType <> 1002 Then
                                        DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), tmpgamelist.Year & " " & tmpgamelist.Manufacturer)
                                    Else
                                        DrawGameTextFadedSelected(ThemePositions.SelectLine2.X, CInt((ThemePositions.SelectLine2.Y * LeftMenuScale * GameMenuScale)), tmpgamelist.Manufacturer)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                'end draw game list
            End If

            ' GameMenuScale grows toward 1 at a rate set by SnapDelay, and SnapDelayGreater is set
            ' with it. Delay -1 adds 0.02, 0 adds 0.03, 1 adds 0.04, 2 adds 0.049, 3 adds 0.054,
            ' and 4 to 7 add 0.065. Any other value adds 0.05 with SnapDelayGreater 0.15. Each
            ' listed case jumps to label 3 to skip that default.
            If GameMenuScale < 1 Then
                Select Case SnapDelay
                    Case -1
                        GameMenuScale += 0.02
                        SnapDelayGreater = 0
                        GoTo 3
                    Case 0
                        GameMenuScale += 0.03
                        SnapDelayGreater = 0.05
                        GoTo 3
                    Case 1
                        GameMenuScale += 0.04
                        SnapDelayGreater = 0.1
                        GoTo 3
                    Case 2
                        GameMenuScale += 0.049
                        SnapDelayGreater = 0.15
                        GoTo 3
                    Case 3
                        GameMenuScale += 0.054
                        SnapDelayGreater = 0.2
                        GoTo 3
                    Case 4
                        GameMenuScale += 0.065
                        SnapDelayGreater = 0.25
                        GoTo 3
                    Case 5
                        GameMenuScale += 0.065
                        SnapDelayGreater = 0.3
                        GoTo 3
                    Case 6
                        GameMenuScale += 0.065
                        SnapDelayGreater = 0.35
                        GoTo 3
                    Case 7
                        GameMenuScale += 0.065
                        SnapDelayGreater = 0.4
                        GoTo 3
                End Select
                GameMenuScale += (0.05)
                SnapDelayGreater = 0.15
            End If
3:
            ' Values above 0.93 snap to 1. With SnapDelay 1, starting from 0, the scale reads 0.92
            ' after 23 passes and 0.96 after 24, which then becomes 1.
            If GameMenuScale > 0.93 Then
                GameMenuScale = 1
            End If
            'draws game list normally
            If gamelisttop > UBound(gamelist) OrElse selectedgame > UBound(gamelist) OrElse selectedgame < gamelisttop OrElse gamelist(selectedgame).RomName = "" OrElse gamelist(1).RomName = "" Then
                ' Before the list is drawn, row 1 becomes both top and selection in any of these
                ' cases: top or selection past the array, selection above the top, an empty
                ' selected row, or an empty first row.
                gamelisttop = 1 : selectedgame = 1
            End If
            displaygamelist(gamelisttop, selectedgame)
            'draws vol message

            If SpeakOutRect.Width > 0 Then
                ' The audio-output overlay is drawn only while SpeakOutRect has a width.
                DrawAudioOutput()
            End If
            If DialogBox.Enabled = True Then
                ' The dialog sits 20 pixels from the bottom-right corner: a 300 x 150 dialog on
                ' 800 x 600 is drawn at 480, 430. Its two texts start 10 pixels inside and 30
                ' apart. The two confirm prompts sit 100 and 60 pixels above the bottom of the
                ' screen.
                back.DrawFast(widthScreen - surfacesmalldialog.SurfaceDescription.Width - 20, heightScreen - surfacesmalldialog.SurfaceDescription.Height - 20, surfacesmalldialog, DrawFastWait Or DrawFastFlags.SourceColorKey)

                DrawGameTextSelected((widthScreen - surfacesmalldialog.SurfaceDescription.Width - 20) + 10, (heightScreen - surfacesmalldialog.SurfaceDescription.Height - 20) + 10, DialogBox.text1, False)
                DrawGameTextSelected((widthScreen - surfacesmalldialog.SurfaceDescription.Width - 20) + 10, (heightScreen - surfacesmalldialog.SurfaceDescription.Height - 20) + 10 + 30, DialogBox.text2, False)
                DrawGameTextSelected((widthScreen - surfacesmalldialog.SurfaceDescription.Width - 20) + 10, heightScreen - 20 - 20 - 30 - 30, LangText.ConfirmDialog1, False)
                DrawGameTextSelected((widthScreen - surfacesmalldialog.SurfaceDescription.Width - 20) + 10, heightScreen - 20 - 20 - 20, LangText.ConfirmDialog2, False)
            End If

            'aniscreen
            'allows menu to be left from place current user left it from

            If gamestage = 16 Then
                ' Stage 16 is the list transition: the right animation plays out, then the left
                ' one, and the new list is loaded on a pass where GameListTypedone is False.
                ' BackAfter is cleared here and set by the cases that return to the previous list
                ' after running.
                BackAfter = False
                ' Leaving the control panel, or going forward from playlists (17) to the jukebox
                ' (10), skips the right animation and restarts the left one at 0.06.
                If GameListTypeOld = 50 OrElse (GameListTypeOld = 17 And GameListType = 10 AndAlso DoBack = False) Then
                    If DoneMenuAniRight = False Then
                        DoneMenuAniRight = True
                        LeftMenuScale = 0.06
                    End If
                End If

                ' For video types, a black rectangle is drawn centred and shrinks as LeftMenuScale
                ' grows. On 800 x 600 at scale 0.5 it starts at 201, 151 and measures 401 x 301.
                ' At scale 0.01 or less it covers the whole screen.
                If GameListType = 400 Or GameListType = 404 Or GameListType = 405 Then
                    If LeftMenuScale > 0.01 Then
                        back.Draw(New Rectangle(1 + CInt(((widthScreen / 2) * LeftMenuScale)), 1 + CInt(((heightScreen / 2) * LeftMenuScale)), 1 + CInt(2 * ((widthScreen / 2) - ((widthScreen / 2) * LeftMenuScale))), 1 + CInt(2 * ((heightScreen / 2) - ((heightScreen / 2) * LeftMenuScale)))), SurfaceBlack, DrawWait)
                    Else
                        back.Draw(New Rectangle(0, 0, widthScreen, heightScreen), SurfaceBlack, DrawWait)
                    End If
                End If


                ' Until DoneMenuAniRight is set, the right animation runs. After that the left
                ' animation runs (not in the web view), and the load below happens while
                ' GameListTypedone is False. When both animations are done, the else branch
                ' selects the list column and starts stage 5.
                If DoneMenuAniRight = False Then
                    AniMenuRight()
                Else

                    If DoneMenuAniLeft = False OrElse GameListType = 30 Then
                        If GameListType <> 30 Then
                            AniMenuLeft()
                        End If

                        'selected menu items dissapear when not selected
                        If GameListTypedone = False Then

                            'get new gamelist

                            If GameListTypeOld = 30 Then

                                ' When leaving the web view, the saved background is stretched
                                ' over the whole back surface and flipped at once, so the screen
                                ' shows it before the new list loads.
                                Dim assr As Rectangle
                                desrectw.X = 0
                                desrectw.Y = 0
                                desrectw.Width = widthScreen
                                desrectw.Height = heightScreen
                                assr.X = 0
                                assr.Y = 0
                                assr.Width = surfacebak.SurfaceDescription.Width
                                assr.Height = surfacebak.SurfaceDescription.Height
                                back.Draw(desrectw, surfacebak, assr, DrawWait)
                                FlipSurfaces(True)
                            End If
                            ' oldBak keeps the background that was in use before the switch. The
                            ' tmp values below snapshot positions and filters before the load. On
                            ' a back navigation they are written, after the load, into the history
                            ' slot just popped, so that slot then holds the state that was left.
                            oldBak = curBak
                            'if we are going back to an older gamelist set that list to it's old values
                            'if the category matches the filter
                            Dim tmp1 As Integer = selectedgame
                            Dim tmp2 As Integer = gamelisttop
                            Dim tmp3 As String = CatFilter
                            Dim tmp4 As String = YearFilter
                            Dim tmp5 As String = ManuFilter
                            Dim tmp6 As Integer = catselectedgame
                            Dim tmp7 As Integer = catlisttop
                            Dim tmp8 As Integer = manuselectedgame
                            Dim tmp9 As Integer = manulisttop
                            Dim tmp10 As Integer = yearselectedgame
                            Dim tmp11 As Integer = yearlisttop
                            Dim tmp12 As Integer = nameselectedgame
                            Dim tmp13 As Integer = namelisttop

                            Dim tmp14 As String = tmpgamelist.RomName
                            Dim tmp15 As String = gamelist(selectedgame).GameInfo
                            Dim tmp16 As String = gamelist(1).GameInfo
                            Dim tmp17 As String = OldSpecialFilter

                            Dim tmp18 As Integer = EmulatorOld
                            Dim tmp19 As Integer = GameListTypeOld
                            If DoBack = False Then
                                ' Going forward pushes the list being left onto backs. Emulators
                                ' marked TreatAsApp on list 20 are not pushed, and neither are
                                ' types 45, 551, 125, 300 and 135. The entry stores
                                ' GameListTypeOld, the type loaded before, and GameListTypeOld
                                ' then becomes the new type.
                                If GameListType <> 20 OrElse GameListType = 20 AndAlso Emulators(CurEmulator).TreatAsApp = False Then
                                    'adds it to back list for returning to original list of stuff when pressing back
                                    If GameListType <> 45 AndAlso GameListType <> 551 AndAlso GameListType <> 125 AndAlso GameListType <> 300 AndAlso GameListType <> 135 Then

                                        backs(countbacks).SelectedGame = selectedgame
                                        backs(countbacks).ListTop = gamelisttop

                                        backs(countbacks).CatFilter = CatFilter
                                        backs(countbacks).YearFilter = YearFilter
                                        backs(countbacks).ManuFilter = ManuFilter
                                        backs(countbacks).CatSelectedGame = catselectedgame
                                        backs(countbacks).CatListTop = catlisttop
                                        backs(countbacks).ManuSelectedGame = manuselectedgame
                                        backs(countbacks).ManuListTop = manulisttop
                                        backs(countbacks).YearSelectedGame = yearselectedgame
                                        backs(countbacks).YearListTop = yearlisttop
                                        backs(countbacks).NameSelectedGame = nameselectedgame
                                        backs(countbacks).NameListTop = namelisttop
                                        backs(countbacks).RomName = tmpgamelist.RomName
                                        backs(countbacks).GameInfo = gamelist(selectedgame).GameInfo
                                        backs(countbacks).GameInfoTop = gamelist(1).GameInfo
                                        backs(countbacks).SpecialFilter = OldSpecialFilter
                                        backs(countbacks).GameListType = GameListTypeOld
                                        backs(countbacks).Emulator = EmulatorOld

                                        GameListTypeOld = GameListType
                                        EmulatorOld = CurEmulator

                                        ' When countbacks reaches UBound(backs) + 1 the history is
                                        ' full. Entries 2 to UBound move down one slot, dropping
                                        ' entry 1, and countbacks becomes UBound. With UBound 10,
                                        ' countbacks 11 becomes 10 and the newest entry now sits
                                        ' at 9.
                                        countbacks += 1
                                        If countbacks = UBound(backs) + 1 Then
                                            For backindex As Integer = 1 To UBound(backs) - 1
                                                backs(backindex) = backs(backindex + 1)
                                            Next
                                            countbacks = UBound(backs)
                                        End If
                                    End If
                                End If
                            End If
                            If DoBack = True Then
                                ' Going back needs at least two entries. countbacks drops by one
                                ' and that slot, the most recent push, is restored: countbacks 3
                                ' restores slot 2. GameListTypeOld and EmulatorOld then follow the
                                ' restored list.
                                If countbacks - 1 > 0 Then
                                    countbacks -= 1
                                    If GameListType = 30 AndAlso backs(countbacks).GameListType <> 30 Then

                                    End If

                                    selectedgame = backs(countbacks).SelectedGame
                                    gamelisttop = backs(countbacks).ListTop

                                    manuselectedgame = backs(countbacks).ManuSelectedGame
                                    manulisttop = backs(countbacks).ManuListTop

                                    yearselectedgame = backs(countbacks).YearSelectedGame
                                    yearlisttop = backs(countbacks).YearListTop

                                    catselectedgame = backs(countbacks).CatSelectedGame
                                    catlisttop = backs(countbacks).CatListTop

                                    nameselectedgame = backs(countbacks).NameSelectedGame
                                    namelisttop = backs(countbacks).NameListTop

                                    GameListType = backs(countbacks).GameListType

                                    SpecialFilter = backs(countbacks).SpecialFilter
                                    CurEmulator = backs(countbacks).Emulator

                                    GameListTypeOld = GameListType
                                    EmulatorOld = CurEmulator
                                End If
                            End If
                            ' Keeps countbacks inside the array whichever branch ran.
                            If countbacks = UBound(backs) + 1 Then countbacks = UBound(backs)

                            ' RestoreListPositions puts every saved list position back to row 1,
                            ' and is cleared so this happens once.
                            If RestoreListPositions = True Then
                                gamelisttop = 1 : selectedgame = 1
                                catlisttop = 1 : catselectedgame = 1
                                yearlisttop = 1 : yearselectedgame = 1
                                nameselectedgame = 1 : namelisttop = 1
                                manuselectedgame = 1 : manulisttop = 1
                                RestoreListPositions = False
                            End If
                            ' Karaoke types and types 403 and 404 clear OKTOPLAY and stop the
                            ' music. Jukebox types 10 to 17 set OKTOPLAY.
                            Select Case GameListType
                                Case 110 To 117, 403, 404
                                    OKTOPLAY = False
                                    If (BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped) Then
                                        BASS_ChannelStop(mp3stream)
                                    End If
                                Case 10 To 17
                                    OKTOPLAY = True
                            End Select
                            ' Dispatch on the list type to load. Most cases pick the background
                            ' surface (with advancedGfx) and curBak, then load the list. Going
                            ' forward they start at row 1; going back they use the popped entry's
                            ' row and top. Then GameListTypedone and oldselectedgame -20 are set.
                            ' Cases that play media set DoneMenuAniRight and BackAfter instead, so
                            ' the next pass returns.
                            Select Case GameListType

                                Case 50

                                    ' Control panel: the list is marked loaded before
                                    ' displayCPInit runs.
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                    curBak = BakSelected.bak

                                    displayCPInit()

                                Case 40
                                    ' Video folders: going forward, the selected row is kept in
                                    ' tmpgamelist and its RomName is the folder loaded. Going
                                    ' back, the folder comes from the history entry.
                                    If advancedGfx = True Then surfacebak = videosurfacebak
                                    curBak = BakSelected.video
                                    If DoBack = False Then

                                        tmpgamelist = gamelist(selectedgame)
                                        LoadVideosPathNew(gamelist(selectedgame).RomName)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        tmpgamelist.RomName = backs(countbacks).RomName
                                        LoadVideosPathNew(backs(countbacks).RomName)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 410
                                    If advancedGfx = True Then surfacebak = videosurfacebak
                                    curBak = BakSelected.video
                                    ' The DVD load runs between StartPleaseWaitAni and
                                    ' StopPleaseWaitAni, so the wait animation covers it.
                                    StartPleaseWaitAni()

                                    If DoBack = False Then

                                        tmpgamelist = gamelist(selectedgame)
                                        LoadDVD()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        tmpgamelist.RomName = backs(countbacks).RomName
                                        LoadDVD()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    StopPleaseWaitAni()
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 120
                                    ' Pictures here, and radio below, follow the same pattern as
                                    ' the video folder case.
                                    If advancedGfx = True Then surfacebak = picsurfacebak
                                    curBak = BakSelected.pictures
                                    If DoBack = False Then
                                        tmpgamelist = gamelist(selectedgame)
                                        LoadPicsPathNew(gamelist(selectedgame).RomName)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        tmpgamelist.RomName = backs(countbacks).RomName
                                        LoadPicsPathNew(backs(countbacks).RomName)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If

                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 130
                                    If advancedGfx = True Then surfacebak = Radiosurfacebak
                                    curBak = BakSelected.radio
                                    If DoBack = False Then
                                        tmpgamelist = gamelist(selectedgame)
                                        LoadRadioList()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        tmpgamelist.RomName = backs(countbacks).RomName
                                        LoadRadioList()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If

                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 399
                                    ' Video info (399) loads from the selected rom name going
                                    ' forward, or from the history rom name going back.
                                    If advancedGfx = True Then surfacebak = videosurfacebak
                                    curBak = BakSelected.video
                                    If DoBack = False Then
                                        loadvideoinfo(gamelist(selectedgame).RomName, False)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        loadvideoinfo(backs(countbacks).RomName, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If

                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 341
                                    Try
                                        ' Screensaver case: errors from RunScreenSaver are
                                        ' ignored, and BackAfter returns to the previous list.
                                        RunScreenSaver(True)
                                    Catch
                                    End Try
                                    DoneMenuAniRight = True
                                    BackAfter = True

                                Case 404
                                    ' Single karaoke tracks (404 from CurrentTracks, 405 from mpl)
                                    ' switch the type to 400 and play the track indexed by the
                                    ' row's XRes field. cdgname ends up as the track's SourceURL,
                                    ' and that is what PlayVideoMedia receives. Errors during
                                    ' playback are ignored.
                                    GameListType = 400
                                    Dim cdgname As String
                                    cdgname = Mid(CurrentTracks(gamelist(selectedgame).XRes).SourceURL, 1, Len(CurrentTracks(gamelist(selectedgame).XRes).SourceURL) - 4) & ".cdg"
                                    cdgname = CurrentTracks(gamelist(selectedgame).XRes).SourceURL
                                    Try
                                        PlayVideoMedia(False, False, cdgname, CurrentTracks(gamelist(selectedgame).XRes).Title, True)
                                    Catch
                                    End Try
                                    DoneMenuAniRight = True
                                    BackAfter = True

                                Case 405
                                    GameListType = 400
                                    Dim cdgname As String
                                    cdgname = Mid(mpl(gamelist(selectedgame).XRes).SourceURL, 1, Len(mpl(gamelist(selectedgame).XRes).SourceURL) - 4) & ".cdg"
                                    cdgname = mpl(gamelist(selectedgame).XRes).SourceURL
                                    Try
                                        PlayVideoMedia(False, False, cdgname, mpl(gamelist(selectedgame).XRes).Title, True)
                                    Catch
                                    End Try
                                    DoneMenuAniRight = True
                                    BackAfter = True

                                ' Plays CurrentTracks in order, from track 1, or from track 2 when
                                ' track 1 has an empty title. The first call passes False as the
                                ' second argument and later calls pass True. The last argument is
                                ' True only for the final track.
                                Case 403
                                    GameListType = 400
                                    Dim tmp As MameGameList
                                    tmp = gamelist(selectedgame)
                                    Dim oldselected As Integer = selectedgame
                                    Dim skipit As Boolean = False
                                    If DoBack = False Then
                                        If advancedGfx = True Then surfacebak = videosurfacebak
                                        curBak = BakSelected.video
                                        Dim nextonistheonedoubleclickedon As Boolean = False
                                        nextonistheonedoubleclickedon = True
                                        Dim startscreennumb As Integer = 1

                                        If UBound(CurrentTracks) > 0 AndAlso CurrentTracks(1).Title = "" Then startscreennumb = 2
                                        For trackindex As Integer = startscreennumb To UBound(CurrentTracks)
                                            tmp = gamelist(selectedgame)
                                            Dim cdgname As String
                                            cdgname = Mid(CurrentTracks(trackindex).SourceURL, 1, Len(CurrentTracks(trackindex).SourceURL) - 4) & ".cdg"
                                            cdgname = CurrentTracks(trackindex).SourceURL
                                            Dim ifitsthelastone As Boolean = False
                                            If trackindex = UBound(CurrentTracks) Then ifitsthelastone = True
                                            Try
                                                If skipit Then
                                                    PlayVideoMedia(False, True, cdgname, CurrentTracks(trackindex).Title, ifitsthelastone)
                                                Else
                                                    PlayVideoMedia(False, False, cdgname, CurrentTracks(trackindex).Title, ifitsthelastone)
                                                End If

                                            Catch
                                            End Try
                                            skipit = True
                                            ' KaraNextPrev -1 steps back. Subtracting 2 before the
                                            ' loop's own +1 lands on the previous track, so after
                                            ' track 5 the next track played is 4. At track 1 or 2
                                            ' the index is set to 0, and the next track is 1.
                                            If KaraNextPrev = -1 Then
                                                If trackindex - 2 >= 0 Then
                                                    trackindex = trackindex - 2
                                                Else
                                                    trackindex = 0
                                                End If
                                            End If
                                            ' The loop stops after the last track, or when
                                            ' playback did not reach its end and neither next nor
                                            ' previous was requested.
                                            If trackindex = UBound(CurrentTracks) OrElse (ReachedEnd = False And KaraNextPrev = 0) Then Exit For
                                        Next
                                    End If
                                    DoneMenuAniRight = True
                                    ' gamelist(selectedgame) is put back to the copy taken just
                                    ' before the last PlayVideoMedia call.
                                    gamelist(selectedgame) = tmp
                                    BackAfter = True

                                ' Plays every row in order until the first empty name, skipping
                                ' rows whose Recommended is 1000. It stops early when a playback
                                ' did not reach its end. selectedgame points at each row while it
                                ' plays and is restored afterwards.
                                Case 401
                                    GameListType = 400
                                    Dim oldselected As Integer = selectedgame
                                    Dim skipit As Boolean = False
                                    If DoBack = False Then
                                        If advancedGfx = True Then surfacebak = videosurfacebak
                                        curBak = BakSelected.video
                                        For listindex As Integer = 1 To UBound(gamelist)
                                            If gamelist(listindex).GameName = "" Then Exit For
                                            If gamelist(listindex).Recommended <> "1000" Then
                                                Dim tmp As MameGameList
                                                selectedgame = listindex
                                                tmp = gamelist(selectedgame)
                                                If skipit Then
                                                    PlayVideoMedia(True, True, "", "", False)
                                                Else
                                                    PlayVideoMedia(True, False, "", "", False)
                                                End If
                                                skipit = True
                                                gamelist(selectedgame) = tmp
                                                If ReachedEnd = False Then Exit For
                                            End If

                                        Next
                                        selectedgame = oldselected
                                    End If
                                    DoneMenuAniRight = True
                                    If gamestage = 16 AndAlso GameListType = 400 Then
                                        BackAfter = True
                                    End If


                                ' Shuffle: the first maxgames rows are copied to tmpcur and the
                                ' list is cleared. Rows without the [\] marker are packed into
                                ' tmplist from index 1, counter ending one past the last. If no
                                ' row qualifies, nothing plays.
                                Case 402
                                    Dim tmpcur(maxgames) As MameGameList
                                    Dim tmplist(maxgames) As MameGameList
                                    Dim listsize As Integer = UBound(gamelist)

                                    For ReusedInt = 1 To maxgames
                                        tmpcur(ReusedInt) = gamelist(ReusedInt)
                                    Next

                                    ClearGameList()

                                    Dim counter As Integer = 1
                                    For ReusedInt = 1 To maxgames

                                        If InStr(tmpcur(ReusedInt).GameName, "[\]") <= 0 Then
                                            tmplist(counter) = tmpcur(ReusedInt)
                                            counter += 1
                                        End If
                                    Next
                                    If counter > 1 Then

                                        maxgames = counter - 1
                                        ReDim Preserve tmplist(counter - 1)

                                        GameListType = 400
                                        Dim oldselected As Integer = selectedgame
                                        Dim skipit As Boolean = False
                                        If DoBack = False Then
                                            If advancedGfx = True Then surfacebak = videosurfacebak
                                            curBak = BakSelected.video
                                            Dim tmp As MameGameList
                                            Dim selectedchooser As Integer

                                            ' Each round of the Do loop reshuffles by swapping
                                            ' every position with a random index Int(Rnd x
                                            ' (maxgames - 1)) + 1. The result is copied to
                                            ' gamelist, gamelist is trimmed to maxgames, and the
                                            ' rows play in order. The last row gets False as the
                                            ' first argument instead of True. The whole round
                                            ' repeats while the last playback reached its end.
                                            Do
                                                For ReusedInt = 1 To counter - 1
                                                    tmp = tmplist(ReusedInt)
                                                    selectedchooser = Int(VB.Rnd() * (maxgames - 1)) + 1
                                                    tmplist(ReusedInt) = tmplist(selectedchooser)
                                                    tmplist(selectedchooser) = tmp
                                                Next
                                                For ReusedInt = 1 To maxgames
                                                    gamelist(ReusedInt) = tmplist(ReusedInt)
                                                Next

                                                ReDim Preserve gamelist(maxgames)
                                                skipit = False

                                                For listindex As Integer = 1 To UBound(gamelist)
                                                    If gamelist(listindex).GameName = "" Then Exit For
                                                    If gamelist(listindex).Recommended <> "1000" Then

                                                        Dim tmpGame As MameGameList
                                                        selectedgame = listindex
                                                        tmpGame = gamelist(selectedgame)
                                                        If listindex = UBound(gamelist) Then
                                                            If skipit Then
                                                                PlayVideoMedia(False, True, "", "", False)

                                                            Else
                                                                PlayVideoMedia(False, False, "", "", False)
                                                            End If
                                                        Else
                                                            If skipit Then
                                                                PlayVideoMedia(True, True, "", "", False)

                                                            Else
                                                                PlayVideoMedia(True, False, "", "", False)
                                                            End If
                                                        End If
                                                        skipit = True
                                                        gamelist(selectedgame) = tmpGame
                                                        If ReachedEnd = False Then Exit For
                                                    End If

                                                Next
                                            Loop While ReachedEnd
                                            selectedgame = oldselected
                                        End If
                                        ' The original list is rebuilt from tmpcur. ReDim without
                                        ' Preserve clears it at its former size, and maxgames
                                        ' returns to the original count.
                                        ReDim gamelist(listsize)
                                        maxgames = UBound(tmpcur)
                                        ClearGameList()
                                        For ReusedInt = 1 To maxgames
                                            gamelist(ReusedInt) = tmpcur(ReusedInt)
                                        Next

                                    End If
                                    DoneMenuAniRight = True
                                    If gamestage = 16 AndAlso GameListType = 400 Then
                                        BackAfter = True
                                    End If

                                ' Placeholder 69 loads nothing. BackAfter makes the next pass a
                                ' back navigation, which pops the entry pushed on this pass and
                                ' reloads the list type recorded in it.
                                Case 69
                                    DoneMenuAniRight = True
                                    BackAfter = True
                                    DoneMenuAniLeft = False

                                Case 400
                                    ' Plays the selected item once going forward and restores its
                                    ' row afterwards. Going back only the flags are set.
                                    If DoBack = False Then
                                        If advancedGfx = True Then surfacebak = videosurfacebak
                                        curBak = BakSelected.video
                                        Dim tmp As MameGameList
                                        tmp = gamelist(selectedgame)
                                        PlayVideoMedia(False, False, "", "", False)
                                        gamelist(selectedgame) = tmp
                                    End If

                                    DoneMenuAniRight = True
                                    If gamestage = 16 AndAlso GameListType = 400 Then
                                        BackAfter = True
                                    End If

                                Case 300
                                    ' Start page through 300: the page is loaded and the type
                                    ' becomes 8, but GameListTypedone stays False, so the next
                                    ' pass dispatches again through Case 8.
                                    loadstartpage(0)
                                    GameListType = 8


                                Case 10, 110 'that is a jukebox thingy, For juke box

                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke

                                    ' Jukebox (10) first waits, pumping messages in 100 ms steps,
                                    ' until ThreadLoadWMP is not running. It then loads the
                                    ' playlists at most once until JukeBoxLoaded is cleared.
                                    Dim isrunningkaraoke As Boolean = False
                                    StartPleaseWaitAni()
                                    If GameListType <> 110 Then

                                        Do
                                            KaraokeLoaded = False
                                            Dim thr1 As Boolean = False
                                            Try

                                                If (ThreadLoadWMP Is Nothing) Then
                                                    thr1 = False
                                                ElseIf (ThreadLoadWMP.IsAlive) Then
                                                    thr1 = True
                                                End If
                                            Catch
                                            End Try
                                            If thr1 = True Then
                                                Try
                                                    If isrunningkaraoke = False Then isrunningkaraoke = True
                                                Catch
                                                End Try
                                            End If
                                            If thr1 = False Then Exit Do
                                            Application.DoEvents()
                                            Sleep(100)

                                        Loop

                                        If DoBack = False Then
                                            If JukeBoxLoaded = False Then

                                                Try

                                                    ' The timer is disabled while both LoadWMPPlayList
                                                    ' calls run. JukeBoxLoaded is set only after both
                                                    ' return, so a load that throws is tried again on a
                                                    ' later visit.
                                                    TimerPlayList.Enabled = False
                                                    LoadWMPPlayList(True, False, False)
                                                    LoadWMPPlayList(False, False, False)
                                                    JukeBoxLoaded = True
                                                    TimerPlayList.Enabled = True

                                                Catch
                                                End Try
                                            End If

                                            LoadJukeBoxInit("", "", "")
                                            selectedgame = 1
                                            gamelisttop = 1
                                        Else
                                            LoadJukeBoxInit("", "", "")
                                            selectedgame = backs(countbacks).SelectedGame
                                            gamelisttop = backs(countbacks).ListTop
                                        End If
                                        GameListTypedone = True
                                        oldselectedgame = -20
                                    Else

                                        ' Karaoke (110) skips the thread wait, clears
                                        ' JukeBoxLoaded and loads the karaoke list if it is not
                                        ' loaded yet.
                                        JukeBoxLoaded = False
                                        If DoBack = False Then
                                            If KaraokeLoaded = False Then LoadKaroake(False, False, False)
                                            LoadJukeBoxInit("", "", "")
                                            selectedgame = 1
                                            gamelisttop = 1

                                        Else
                                            If KaraokeLoaded = False Then LoadKaroake(False, False, False)
                                            LoadJukeBoxInit("", "", "")
                                            selectedgame = backs(countbacks).SelectedGame
                                            gamelisttop = backs(countbacks).ListTop
                                        End If
                                        GameListTypedone = True
                                        oldselectedgame = -20
                                    End If
                                    StopPleaseWaitAni()

                                ' Web view: marked loaded and left-animated at once, with keys and
                                ' mouse state cleared. For app 500 the URL comes from the selected
                                ' row's RomName going forward, with that row kept in tmpgamelist.
                                ' Going back it comes from the history entry. Mouse emulation is
                                ' turned on in both cases.
                                Case 30 'that is a html thingy, For web sites stuff

                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.Start
                                    KeyPressStatusActual = ""
                                    KeyPressStatus = ""
                                    GameListTypedone = True
                                    DoneMenuAniLeft = True
                                    MouseIsDown = False

                                    StartPleaseWaitAni()
                                    If GetAsyncKeyState(VirtualKeyCode.BrowserBack) Then

                                    End If
                                    If GetAsyncKeyState(VirtualKeyCode.[Back]) Then

                                    End If


                                    If DoBack = False Then
                                        If CurEmulator = 500 Then
                                            HTMLApps(500).MouseEmu = True

                                            tmpgamelist = gamelist(selectedgame)
                                            HTMLApps(500).URL = gamelist(selectedgame).RomName

                                        End If
                                        LoadHTML(CurEmulator)
                                    Else
                                        If GetAsyncKeyState(VirtualKeyCode.BrowserBack) Then

                                        End If
                                        If GetAsyncKeyState(VirtualKeyCode.[Back]) Then

                                        End If

                                        If backs(countbacks).Emulator = 500 Then
                                            HTMLApps(500).MouseEmu = True
                                            HTMLApps(500).URL = backs(countbacks).RomName
                                        End If
                                        LoadHTML(backs(countbacks).Emulator)
                                    End If
                                    StopPleaseWaitAni()

                                ' Emulator lists validate all emulators the first time, showing
                                ' the wait animation. The animation is also shown when this
                                ' emulator's MapFile is empty. It is stopped only if this case
                                ' started it.
                                Case 220, 20
                                    'validate emulators
                                    Dim doesitneedpleasewait As Boolean = False
                                    If ValidatedEMUS = False Then
                                        StartPleaseWaitAni()
                                        ValidateEmus()
                                        ValidatedEMUS = True
                                        doesitneedpleasewait = True
                                    Else
                                        If Emulators(CurEmulator).MapFile = "" Then
                                            StartPleaseWaitAni()
                                            doesitneedpleasewait = True
                                        End If
                                    End If
                                    LoadEmuBak()
                                    curBak = BakSelected.emu
                                    If DoBack = False Then
                                        LoadEmu(CurEmulator, "", "", "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                        ' An emulator marked TreatAsApp is launched at once
                                        ' through processgamemenu, with gameselected set and both
                                        ' animations marked done. GameListTypedone is set True
                                        ' afterwards in either case.
                                        If Emulators(CurEmulator).TreatAsApp = True Then
                                            GameListTypedone = False
                                            selectedgame = 1
                                            gamelisttop = 1

                                            gameselected = True
                                            processgamemenu()
                                            DoneMenuAniRight = True
                                            DoneMenuAniLeft = True
                                        End If
                                    Else
                                        LoadEmu(backs(countbacks).Emulator, "", "", "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                        If Emulators(backs(countbacks).Emulator).TreatAsApp = True Then
                                            GameListTypedone = False
                                            selectedgame = 1
                                            gamelisttop = 1

                                            gameselected = True
                                            processgamemenu()
                                            DoneMenuAniRight = True
                                            DoneMenuAniLeft = True
                                        End If
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20
                                    If doesitneedpleasewait = True Then
                                        StopPleaseWaitAni()
                                    End If
                                    ' Emulators with a database move to type 220, so the stored
                                    ' type can differ from the dispatched one.
                                    If Emulators(CurEmulator).DatabaseNAME <> "" Then

                                        GameListType = 220

                                    End If


                                ' Jukebox filters 14/114, 15/115 and 16/116 pass the selected
                                ' row's name in the third, first and second argument of
                                ' LoadJukeBoxInit. Going back they reuse CatFilter, YearFilter and
                                ' ManuFilter from the history entry.
                                Case 14, 114

                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxInit("", "", gamelist(selectedgame).GameName)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxInit("", "", backs(countbacks).CatFilter)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 800
                                    'picks starting point of all gamelists and displays that list
                                    If advancedGfx = True Then surfacebak = startsurfacebak
                                    curBak = BakSelected.Start
                                    If DoBack = False Then
                                        LoadMostPlayed()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadMostPlayed()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 1151
                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    If DoBack = False Then
                                        loadcDPlayList()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        loadcDPlayList()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 15, 115
                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxInit(gamelist(selectedgame).GameName, "", "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxInit(backs(countbacks).YearFilter, "", "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 17, 117
                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    StartPleaseWaitAni()
                                    If DoBack = False Then

                                        LoadJukeBoxPlaylists("", "", "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxPlaylists("", "", "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20
                                    StopPleaseWaitAni()

                                Case 16, 116
                                    If advancedGfx = True Then surfacebak = jukesurfacebak

                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxInit("", gamelist(selectedgame).GameName, "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxInit("", backs(countbacks).ManuFilter, "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 11, 111
                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxByType(0)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxByType(0)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 12, 112
                                    If advancedGfx = True Then surfacebak = jukesurfacebak
                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxByType(1)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxByType(1)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 13, 113
                                    If advancedGfx = True Then surfacebak = jukesurfacebak

                                    curBak = BakSelected.juke
                                    If DoBack = False Then

                                        LoadJukeBoxByType(2)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadJukeBoxByType(2)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                ' Emulator filters 222, 224 and 226 pass the selected name as the
                                ' second, third and fourth LoadEmu argument. Going back they use
                                ' the history entry's CatFilter, ManuFilter and YearFilter.
                                Case 224
                                    If advancedGfx = True Then surfacebak = emusurfacebak

                                    curBak = BakSelected.emu
                                    If DoBack = False Then

                                        LoadEmu(CurEmulator, "", gamelist(selectedgame).GameName, "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadEmu(CurEmulator, "", backs(countbacks).ManuFilter, "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True


                                Case 226
                                    If advancedGfx = True Then surfacebak = emusurfacebak
                                    curBak = BakSelected.emu
                                    If DoBack = False Then

                                        LoadEmu(CurEmulator, "", "", gamelist(selectedgame).GameName)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadEmu(CurEmulator, "", "", backs(countbacks).YearFilter)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 222
                                    If advancedGfx = True Then surfacebak = emusurfacebak

                                    curBak = BakSelected.emu
                                    If DoBack = False Then

                                        LoadEmu(CurEmulator, gamelist(selectedgame).GameName, "", "")
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadEmu(CurEmulator, backs(countbacks).CatFilter, "", "")
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                Case 0
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.bak
                                    If DoBack = False Then
                                        ' Full game list: going forward, the remembered name-list
                                        ' position is restored only if SpecialFilter equals
                                        ' OldSpecialFilter; otherwise it starts at row 1.
                                        LoadGamelist("", "", "", False)

                                        If SpecialFilter = OldSpecialFilter Then
                                            selectedgame = nameselectedgame
                                            gamelisttop = namelisttop

                                        Else
                                            selectedgame = 1
                                            gamelisttop = 1
                                        End If

                                    Else

                                        LoadGamelist("", "", "", False)

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    ' Without DATA\gamelist.txt, a code 4 dialog asks for an
                                    ' update. Confirming it on list 0 sets gamestage 15.
                                    If File.Exists(Application.StartupPath & "\DATA\gamelist.txt") = False Then
                                        DialogBox.Enabled = True
                                        DialogBox.DialogInstruction = 4
                                        DialogBox.text1 = LangText.UpdateGameList ' "Game list needs updating."

                                        gameselected = False

                                    End If

                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 1
                                    If advancedGfx = True Then surfacebak = savesurfacebak

                                    curBak = BakSelected.bak
                                    ' The category list (1), manufacturer list (3) and year list
                                    ' (5) restore their remembered positions with the same
                                    ' SpecialFilter test.
                                    LoadcatList()

                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    'selects button that you left the category on

                                    If DoBack = False Then

                                        If SpecialFilter = OldSpecialFilter Then
                                            selectedgame = catselectedgame
                                            gamelisttop = catlisttop
                                        Else
                                            selectedgame = 1
                                            gamelisttop = 1
                                        End If

                                    Else

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If
                                Case 2
                                    If advancedGfx = True Then surfacebak = savesurfacebak

                                    curBak = BakSelected.bak
                                    'picks subcategory and displays that list
                                    If DoBack = False Then
                                        ' Games in a category (2), by manufacturer (4) and by year
                                        ' (6) pass the selected name as the third, second and
                                        ' first argument of LoadGamelist. Going back they use
                                        ' CatFilter, ManuFilter and YearFilter from history.
                                        LoadGamelist("", "", gamelist(selectedgame).GameName, False)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadGamelist("", "", backs(countbacks).CatFilter, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 3
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.bak
                                    LoadManuList()
                                    oldselectedgame = -20
                                    If DoBack = False Then
                                        If SpecialFilter = OldSpecialFilter Then
                                            selectedgame = manuselectedgame
                                            gamelisttop = manulisttop
                                        Else
                                            selectedgame = 1
                                            gamelisttop = 1
                                        End If


                                    Else

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True

                                Case 4
                                    If advancedGfx = True Then surfacebak = savesurfacebak

                                    curBak = BakSelected.bak
                                    If DoBack = False Then
                                        LoadGamelist("", gamelist(selectedgame).GameName, "", False)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadGamelist("", backs(countbacks).ManuFilter, "", False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If

                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    oldselectedgame = -20

                                Case 5
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.bak
                                    oldselectedgame = -20
                                    LoadYearList()
                                    If DoBack = False Then
                                        If SpecialFilter = OldSpecialFilter Then
                                            selectedgame = yearselectedgame
                                            gamelisttop = yearlisttop
                                        Else
                                            selectedgame = 1
                                            gamelisttop = 1
                                        End If
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True

                                Case 9
                                    If advancedGfx = True Then surfacebak = daphsurfacebak
                                    curBak = BakSelected.daphne
                                    oldselectedgame = -20
                                    ' Laserdisc list (9): both forward branches start at row 1.
                                    LoadDaphne()
                                    If DoBack = False Then
                                        If SpecialFilter = OldSpecialFilter Then
                                            selectedgame = 1
                                            gamelisttop = 1
                                        Else
                                            selectedgame = 1
                                            gamelisttop = 1
                                        End If
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    GameListTypedone = True

                                Case 6
                                    curBak = BakSelected.bak
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    If DoBack = False Then
                                        LoadGamelist(gamelist(selectedgame).GameName, "", "", False)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadGamelist(backs(countbacks).YearFilter, "", "", False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 45
                                    If advancedGfx = True Then surfacebak = videosurfacebak

                                    curBak = BakSelected.video
                                    If DoBack = False Then
                                        ' Video launch (45) plays and then returns through
                                        ' BackAfter. GameListTypedone stays False, and this type
                                        ' never gets a history entry.
                                        LaunchVideo(True)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = False
                                    DoneMenuAniRight = True
                                    BackAfter = True

                                Case 125
                                    If advancedGfx = True Then surfacebak = picsurfacebak

                                    curBak = BakSelected.pictures
                                    If DoBack = False Then
                                        ' The slideshow (125) plays, then the list is relabelled
                                        ' as pictures (120).
                                        PlaySlideShow()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        PlaySlideShow()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    GameListType = 120
                                Case 600
                                    If DoBack = False Then
                                        If advancedGfx = True Then surfacebak = jukesurfacebak

                                        curBak = BakSelected.juke
                                        ' The visualizer (600) returns through BackAfter. A random
                                        ' game (700) does too, unless ShowGameInfoPage is set and
                                        ' this was not a back navigation.
                                        Visualize()
                                    End If
                                    BackAfter = True

                                Case 700
                                    StartPleaseWaitAni()
                                    If DoBack = False Then
                                        If advancedGfx = True Then surfacebak = startsurfacebak
                                        curBak = BakSelected.Start
                                        randomgame()
                                    End If
                                    StopPleaseWaitAni()

                                    If ShowGameInfoPage = False OrElse DoBack Then
                                        BackAfter = True
                                    End If


                                Case 550
                                    If advancedGfx = True Then surfacebak = startsurfacebak
                                    'picks the theme picker
                                    curBak = BakSelected.Start

                                    If DoBack = False Then
                                        LoadThemePicker()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadThemePicker()
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 551
                                    If advancedGfx = True Then surfacebak = startsurfacebak
                                    'changes the theme

                                    curBak = BakSelected.Start
                                    ' Theme change: the theme and position are saved, then
                                    ' surfaces, front, back and the DirectDraw object are disposed
                                    ' in that order, each with errors ignored. InitRalveRix
                                    ' restarts with the new theme, with merror True in full
                                    ' screen. A False result sets ExitWithError, handled at the
                                    ' top of the next pass. The pass ends here.
                                    ini.Write("GENERAL", "THEME", gamelist(selectedgame).RomName)
                                    ini.Write("INTERNAL", "SelectedGame", Str(selectedgame))
                                    ini.Write("INTERNAL", "GameListTop", Str(gamelisttop))
                                    Try

                                    Catch
                                    End Try
                                    Try
                                        RestoreSurfaces(True, False)
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        front.Dispose()
                                        front = Nothing
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        back.Dispose()
                                        back = Nothing
                                    Catch ex As Exception
                                    End Try
                                    Try
                                        draw.Dispose()
                                        draw = Nothing
                                    Catch ex As Exception
                                    End Try
                                    ' LogMainLoop True makes the next successful pass log that it
                                    ' ran. It also makes an exception during that pass close the
                                    ' program with the log viewer instead of being counted.
                                    LogMainLoop = True
                                    Dim merror As Boolean = False
                                    If Not Windowed Then merror = True
                                    Try

                                    Catch
                                    End Try
                                    If InitRalveRix(True, gamelist(selectedgame).RomName, merror) = False Then
                                        ExitWithError = True

                                    End If
                                    PictureBox1.Visible = False
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    Exit Sub

                                Case 500
                                    If advancedGfx = True Then surfacebak = startsurfacebak
                                    curBak = BakSelected.Start
                                    ' News root: the screensaver is off during the load. It is
                                    ' turned back on, with the idle count reset, when
                                    ' AttractModetimer is positive.
                                    ScreenSaver.Enabled = False
                                    StartPleaseWaitAni()
                                    If DoBack = False Then
                                        LoadNewsRoot()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadNewsRoot()

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    If AttractModetimer > 0 Then
                                        KeyPressTimerCount = 0
                                        ScreenSaver.Enabled = True
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    StopPleaseWaitAni()

                                Case 501
                                    If advancedGfx = True Then surfacebak = startsurfacebak
                                    curBak = BakSelected.Start
                                    If DoBack = False Then
                                        ' A news feed loads from the URL in the selected row's
                                        ' GameInfo, or from the history entry's GameInfo going
                                        ' back.
                                        LoadNewsFeed(gamelist(selectedgame).GameInfo)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadNewsFeed(backs(countbacks).GameInfo)

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 135
                                    If advancedGfx = True Then surfacebak = Radiosurfacebak
                                    curBak = BakSelected.radio
                                    StartPleaseWaitAni()
                                    If DoBack = False Then
                                        ' Radio station (135): PlayStation gets the selected row's
                                        ' rom name in both branches, and the list becomes the
                                        ' radio list 130.
                                        PlayStation(gamelist(selectedgame).RomName, True)
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        PlayStation(gamelist(selectedgame).RomName, True)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    GameListType = 130
                                    StopPleaseWaitAni()
                                Case 25
                                    If advancedGfx = True Then surfacebak = emusurfacebak

                                    curBak = BakSelected.emu
                                    If DoBack = False Then
                                        LoadCreate()
                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        LoadCreate()

                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 60
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.bak
                                    If DoBack = False Then
                                        ' Game info: 60 loads romname2, and 7 loads the selected
                                        ' rom. Types 1003, 1001 and 1002 load from the row's
                                        ' GameInfo going forward, and from GameInfoTop (the first
                                        ' row's GameInfo when pushed) going back.
                                        LoadGameInfo(romname2, False)
                                        selectedgame = 1
                                        gamelisttop = 1

                                    Else

                                        LoadGameInfo(backs(countbacks).RomName, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 7
                                    If advancedGfx = True Then surfacebak = savesurfacebak
                                    curBak = BakSelected.bak
                                    If DoBack = False Then
                                        LoadGameInfo(gamelist(selectedgame).RomName, False)

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadGameInfo(backs(countbacks).RomName, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop


                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 1003
                                    If advancedGfx = True Then surfacebak = emusurfacebak
                                    curBak = BakSelected.emu
                                    If DoBack = False Then
                                        LoadGameInfoEMU(gamelist(selectedgame).GameInfo, False)

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadGameInfoEMU(backs(countbacks).GameInfoTop, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop


                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 221
                                    If advancedGfx = True Then surfacebak = emusurfacebak

                                    curBak = BakSelected.emu
                                    ' Lists 221, 223 and 225 are built from the emulator's
                                    ' Categories, Developers and Years arrays, from index 1. Each
                                    ' non-empty entry becomes a row with the same text as name and
                                    ' rom, and maxgames is the last row filled. Entries empty, A,
                                    ' empty, B at indexes 1 to 4 give rows A and B with maxgames
                                    ' 2.
                                    ClearGameList()
                                    YearFilter = "" : CatFilter = "" : ManuFilter = ""
                                    Dim Counter As Integer = 1
                                    For ReusedInt = 1 To UBound(Emulators(CurEmulator).Categories)
                                        If Emulators(CurEmulator).Categories(ReusedInt) <> "" Then
                                            gamelist(Counter).GameName = Emulators(CurEmulator).Categories(ReusedInt)
                                            gamelist(Counter).RomName = Emulators(CurEmulator).Categories(ReusedInt)

                                            maxgames = Counter
                                            Counter = Counter + 1
                                        End If
                                    Next

                                    ' When no entry was non-empty, a single row shows NoGamesFound
                                    ' with an empty rom name. That empty first row later sets
                                    ' displaybak and keeps the selection at row 1.
                                    If gamelist(1).GameName = "" Then
                                        maxgames = 1

                                        gamelist(1).GameName = LangText.NoGamesFound ' " No games have been found for this list"
                                    End If
                                    If DoBack Then
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    Else
                                        selectedgame = 1
                                        gamelisttop = 1
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 223
                                    If advancedGfx = True Then surfacebak = emusurfacebak

                                    curBak = BakSelected.emu
                                    YearFilter = "" : CatFilter = "" : ManuFilter = ""
                                    ClearGameList()
                                    Dim Counter As Integer = 1
                                    For ReusedInt = 1 To UBound(Emulators(CurEmulator).Developers)
                                        If Emulators(CurEmulator).Developers(ReusedInt) <> "" Then
                                            gamelist(Counter).GameName = Emulators(CurEmulator).Developers(ReusedInt)
                                            gamelist(Counter).RomName = Emulators(CurEmulator).Developers(ReusedInt)

                                            maxgames = Counter
                                            Counter = Counter + 1
                                        End If
                                    Next
                                    If gamelist(1).GameName = "" Then
                                        maxgames = 1

                                        gamelist(1).GameName = LangText.NoGamesFound ' " No games have been found for this list"
                                    End If
                                    If DoBack Then
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    Else
                                        selectedgame = 1
                                        gamelisttop = 1
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 225
                                    If advancedGfx = True Then surfacebak = emusurfacebak
                                    curBak = BakSelected.emu

                                    ClearGameList()
                                    YearFilter = "" : CatFilter = "" : ManuFilter = ""
                                    Dim Counter As Integer = 1
                                    For ReusedInt = 1 To UBound(Emulators(CurEmulator).Years)
                                        If Emulators(CurEmulator).Years(ReusedInt) <> "" Then
                                            gamelist(Counter).GameName = Emulators(CurEmulator).Years(ReusedInt)
                                            gamelist(Counter).RomName = Emulators(CurEmulator).Years(ReusedInt)

                                            maxgames = Counter
                                            Counter = Counter + 1
                                        End If
                                    Next
                                    If gamelist(1).GameName = "" Then
                                        maxgames = 1

                                        gamelist(1).GameName = LangText.NoGamesFound ' " No games have been found for this list"
                                    End If
                                    If DoBack Then
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    Else
                                        selectedgame = 1
                                        gamelisttop = 1
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 1001
                                    If advancedGfx = True Then surfacebak = emusurfacebak
                                    curBak = BakSelected.emu
                                    ' List 1001 validates emulators and loads the emulator's
                                    ' database first when needed. It moves to type 1003 once the
                                    ' database is loaded.
                                    If ValidatedEMUS = False OrElse (Emulators(CurEmulator).DatabaseNAME <> "" AndAlso Emulators(CurEmulator).databaseloaded = False) Then
                                        StartPleaseWaitAni()
                                        If ValidatedEMUS = False Then ValidateEmus()
                                        If Emulators(CurEmulator).DatabaseNAME <> "" AndAlso Emulators(CurEmulator).databaseloaded = False Then LoadEmu(CurEmulator, "", "", "")
                                        StopPleaseWaitAni()
                                    End If


                                    If DoBack = False Then
                                        LoadGameInfoEMU(gamelist(selectedgame).GameInfo, False)

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadGameInfoEMU(backs(countbacks).GameInfoTop, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                    If Emulators(CurEmulator).DatabaseNAME <> "" AndAlso Emulators(CurEmulator).databaseloaded = True Then
                                        GameListType = 1003
                                    End If

                                Case 1002
                                    If advancedGfx = True Then surfacebak = daphsurfacebak
                                    curBak = BakSelected.daphne

                                    If DoBack = False Then
                                        LoadGameInfoDaphne(gamelist(selectedgame).GameInfo, False)

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else

                                        LoadGameInfoDaphne(backs(countbacks).GameInfoTop, False)
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop
                                    End If
                                    oldselectedgame = -20
                                    GameListTypedone = True

                                Case 8
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    ' Start page (8). Types 81 to 85 load start-page menu 1 to 5
                                    ' and then become type 8.
                                    loadstartpage(0)
                                    oldselectedgame = -20
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                                Case 81
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    loadstartpage(1)
                                    oldselectedgame = -20
                                    GameListType = 8
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                                Case 82
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    loadstartpage(2)
                                    oldselectedgame = -20
                                    GameListType = 8
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                                Case 83
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    loadstartpage(3)
                                    oldselectedgame = -20
                                    GameListType = 8
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                                Case 84
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    loadstartpage(4)
                                    oldselectedgame = -20
                                    GameListType = 8
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                                Case 85
                                    If advancedGfx = True Then surfacebak = startsurfacebak

                                    curBak = BakSelected.Start
                                    loadstartpage(5)
                                    oldselectedgame = -20
                                    GameListType = 8
                                    GameListTypedone = True
                                    If DoBack = False Then

                                        selectedgame = 1
                                        gamelisttop = 1
                                    Else
                                        selectedgame = backs(countbacks).SelectedGame
                                        gamelisttop = backs(countbacks).ListTop

                                    End If

                            End Select
                            ' After a back navigation, the popped slot is overwritten with the
                            ' snapshot taken before the load.
                            If DoBack Then
                                backs(countbacks).SelectedGame = tmp1
                                backs(countbacks).ListTop = tmp2
                                backs(countbacks).CatFilter = tmp3
                                backs(countbacks).YearFilter = tmp4
                                backs(countbacks).ManuFilter = tmp5
                                backs(countbacks).CatSelectedGame = tmp6
                                backs(countbacks).CatListTop = tmp7
                                backs(countbacks).ManuSelectedGame = tmp8
                                backs(countbacks).ManuListTop = tmp9
                                backs(countbacks).YearSelectedGame = tmp10
                                backs(countbacks).YearListTop = tmp11
                                backs(countbacks).NameSelectedGame = tmp12
                                backs(countbacks).NameListTop = tmp13
                                backs(countbacks).RomName = tmp14
                                backs(countbacks).GameInfo = tmp15
                                backs(countbacks).GameInfoTop = tmp16
                                backs(countbacks).GameListType = tmp19
                                backs(countbacks).Emulator = tmp18
                                backs(countbacks).SpecialFilter = tmp17
                            End If
                            ' An empty first row sets displaybak.
                            If gamelist(1).RomName = "" Then
                                displaybak = True
                            End If
                            ' DoBack is consumed here. BackAfter re-arms it, so the next dispatch
                            ' is a back navigation.
                            DoBack = False
                            If BackAfter Then DoBack = True
                            drawsnaps(False, False, False)
                        End If

                    Else
                        ' Both animations are done: the list type is remembered in oldoldgamelist,
                        ' the list column is selected and stage 5 begins.
                        oldoldgamelist = GameListType
                        HorizMenuSelected = 2
                        gamestage = 5
                    End If
                End If
            End If
            ' A second guard after loading also checks the selection and top against maxgames,
            ' resetting both to row 1.
            If UBound(gamelist) < selectedgame OrElse UBound(gamelist) < gamelisttop OrElse gamelist(1).RomName = "" OrElse gamelist(selectedgame).RomName = "" OrElse selectedgame < gamelisttop OrElse selectedgame > maxgames OrElse gamelisttop > maxgames Then
                selectedgame = 1
                gamelisttop = 1
            End If
            ' Outside the web view, a browser that is still visible is disabled and hidden, and
            ' the form takes focus. In full screen, back is taken from BackBak if it is the same
            ' object as front. The keyboard device is then recreated.
            If Not GameListType = 30 AndAlso UseWeb AndAlso Not axWebBrowser1 Is Nothing AndAlso axWebBrowser1.Visible = True Then
                Me.Focus()

                axWebBrowser1.Enabled = False

                axWebBrowser1.Visible = False

                Me.Focus()
                Me.Activate()
                Me.Select()

                If Windowed = False AndAlso back Is front Then
                    back = BackBak
                End If
                KeyPressStatusActual = ""

                keyboard.DestroyDevice()
                If KeyboardDirectInput Then keyboard.RefreshDevice()
            End If

            ' Positions for lists 0, 1, 3 and 5 are remembered here. A later forward visit with
            ' the same SpecialFilter returns to them.
            If GameListTypedone = True Then
                Select Case GameListType
                    Case 0
                        nameselectedgame = selectedgame
                        namelisttop = gamelisttop
                    Case 1
                        catselectedgame = selectedgame
                        catlisttop = gamelisttop
                    Case 3
                        manuselectedgame = selectedgame
                        manulisttop = gamelisttop
                    Case 5
                        yearselectedgame = selectedgame
                        yearlisttop = gamelisttop
                End Select
            End If
            ' Top and selection past the array both go back to row 1.
            If gamelisttop > UBound(gamelist) OrElse selectedgame > UBound(gamelist) Then
                gamelisttop = 1
                selectedgame = 1
            End If

            ' During the alpha transition, the horizontal menu, buttons and top buttons are
            ' skipped here. They are drawn after the blend instead, so they sit on top of the
            ' blended image.
            If gamestage <> 16 OrElse DoAlphaAni = False OrElse GameListType = 30 Then
                DrawHorizMenu(False)
            End If
            If gamestage = 10 Then

                ' About screen: LeftMenuScale falls by 0.06 per pass and is reset to 0 only once
                ' below -0.1. So 0.04 goes to -0.02, then -0.08, then -0.14, which becomes 0.
                LeftMenuScale = LeftMenuScale - 0.06
                If LeftMenuScale < -0.1 Then
                    LeftMenuScale = 0
                End If
                Dim introscreenoffset As Integer
                introscreenoffset = 2
                ' The text lines stack 42 pixels below the first and then 21 plus 90 percent of
                ' FontSizeExtra per line. The intro logo is drawn only if its bottom plus 2 pixels
                ' stays above heightScreen. Screens wider than 640 use x 250; narrower ones use x
                ' 70, with the logo at 60.
                If widthScreen > 640 Then

                    DrawGameTextClock(250, CInt(LogoY) + introscreenoffset + 135 + 0, "RalveRix - Version 6.14", False)
                    DrawGameTextClock(250, CInt(LogoY) + introscreenoffset + 135 + 42, LangText.About1, False)
                    DrawGameTextClock(250, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9), LangText.About2 & " Sam Rivers.", False)
                    DrawGameTextClock(250, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9), LangText.About3, False)
                    DrawGameTextClock(250, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9), "http://www.frontend-author.example/RalveRix", False)

                    If Int(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 85 + surfaceintrologo.SurfaceDescription.Height + 2 < heightScreen Then
                        back.DrawFast(245, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 85, surfaceintrologo, DrawFastWait Or DrawFastFlags.SourceColorKey)
                    End If
                Else

                    DrawGameTextClock(70, CInt(LogoY) + introscreenoffset + 135 + 0, "RalveRix - Version 6.14", False)
                    DrawGameTextClock(70, CInt(LogoY) + introscreenoffset + 135 + 42, LangText.About1, False)
                    DrawGameTextClock(70, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9), LangText.About2 & " Sam Rivers.", False)
                    DrawGameTextClock(70, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9), LangText.About3, False)
                    DrawGameTextClock(70, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9), "http://www.frontend-author.example/RalveRix", False)

                    If Int(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 85 + surfaceintrologo.SurfaceDescription.Height + 2 < heightScreen Then
                        back.DrawFast(60, CInt(LogoY) + introscreenoffset + 135 + 42 + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 21 + CInt(FontSizeExtra * 0.9) + 85, surfaceintrologo, DrawFastWait Or DrawFastFlags.SourceColorKey)
                    End If
                End If


            End If
            ' Arcade mode takes its offset from globalamoffset on every pass.
            If ArcadeMode Then
                amoffset = globalamoffset
            End If
            If gamestage <> 16 OrElse DoAlphaAni = False OrElse GameListType = 30 Then
                DrawButtons()
            End If
            If GameListType <> 8 OrElse GlobalStartMenu > 0 Then
                ' HOME returns to the start page when it is enabled, unless already at the start
                ' page's top level (list 8 with GlobalStartMenu 0).
                If KeyPressStatus = "HOME" Then
                    If EnableStartPAge = True Then
                        GlobalStartMenu = 0
                        SpecialFilter = ""

                        GameListTypedone = False
                        GameListType = 8
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        gameselected = False
                        oldselectedgame = -20
                        PlaySelectWAV()
                    End If
                End If
            End If
            If ArcadeMode = False OrElse DisplayTitle = True Then
                If gamestage <> 16 OrElse DoAlphaAni = False OrElse GameListType = 30 Then
                    processtopmenubuttons()
                End If
            End If

            If KeyPressStatus = "BACK" OrElse DoBackMouse Then
                ' BACK, or DoBackMouse from the web view, goes back only when no dialog is open
                ' and an earlier history entry exists whose type is not -1. The select sound plays
                ' even when there is nowhere to go back to.
                If DialogBox.Enabled = False Then
                    PlaySelectWAV()
                    If countbacks > 1 AndAlso backs(countbacks - 1).GameListType <> -1 AndAlso countbacks - 1 > 0 Then
                        DoBack = True
                        gamestage = 16
                        DoneMenuAniLeft = False
                        DoneMenuAniRight = False
                        GameListTypedone = False
                        displaybak = True
                        CountNoScreenshots = 0

                    End If
                End If
            End If
            ' DoBackMouse is cleared every pass, so each poll yields at most one back request.
            DoBackMouse = False
            ' Menu processing runs after drawing, in this order. Mouse list handling is off in
            ' arcade mode and in the web view.
            processleftmenubuttons()
            VerMenuSelection()

            processgamemenu()
            If ArcadeMode = False AndAlso GameListType <> 30 Then mousegamelist()

            ' A list update (stage 15 or CMDUpdate) runs here, with the wait animation on displays
            ' taller than 480.
            If (gamestage = 15 OrElse CMDUpdate = True) Then
                If heightScreen > 480 Then
                    StartPleaseWaitAni()
                End If

                Dontredraw = False
                UpdateMAMEGameList()
                If heightScreen > 480 Then
                    StopPleaseWaitAni()
                End If

            End If
            VolumeChange(False)

            ' While closing, fade is set to 0 and the right animation runs twice per pass. The
            ' form closes once that animation is done.
            If DoClose Then
                fade = 0

                AniMenuRight()
                AniMenuRight()
                DoneMenuAniLeft = True
                If DoneMenuAniRight Then
                    Me.Close()
                    Exit Sub
                End If
            End If

            ' A positive SleepWait adds that delay to every pass.
            If SleepWait > 0 Then

                Sleep(SleepWait)
            End If

            ' Presentation is skipped entirely while Dontredraw is set. The web view, once its
            ' animation is done, uses the GDI branch at the end.
            If Dontredraw = False Then
                If (GameListType <> 30 OrElse DoneMenuAniRight = False) Then
                    If (DoAlphaAni = True And gamestage = 16) Then
                        BackBak2.ColorFill(0)
                        BackBak2.Draw(back, DrawWait)
                        ' Alpha transition: the frame drawn so far is copied to BackBak2. prevgam
                        ' is its zoom and pfe its opacity, both derived from LeftMenuScale s.
                        ' While loading, prevgam is 0.6 + 0.4s and pfe is 0.15 + 0.85s; once
                        ' loaded, prevgam is 0.5 + 0.5s and pfe is s. At s 0.5 while loading,
                        ' prevgam is 0.8 and pfe 0.575, an alpha of about 147.
                        Dim prevgam As Double
                        If GameListTypedone = True Then
                            prevgam = LeftMenuScale * 0.5 + 0.5
                        Else
                            prevgam = LeftMenuScale * 0.4 + 0.6
                        End If
                        If LeftMenuScale > 1 Then prevgam = 1
                        Dim pfe As Double

                        If GameListTypedone = False Then
                            pfe = LeftMenuScale * 0.85 + 0.15

                        Else

                            pfe = LeftMenuScale
                        End If

                        If LeftMenuScale > 1 Then pfe = 1

                        If (GameListType <> 400 And GameListType <> 404 And GameListType <> 405) Then
                            ' Forward while loading, or back after loading, stretches a centred
                            ' crop of BackBak2 (prevgam of the screen) to full size, which zooms
                            ' in. The other combinations shrink the whole frame into a centred
                            ' rectangle of that size, which zooms out. Above scale 0.29 the frame
                            ' is layered with its colour key over a fresh background, and the
                            ' result is blended onto back.
                            If (GameListTypedone = False AndAlso DoBack = False) OrElse (GameListTypedone = True AndAlso DoBack = True) Then
                                If LeftMenuScale > 0.01 And drawnbackground = False Then

                                    ' The background is drawn here because back was only filled
                                    ' black earlier in this transition.
                                    DrawBackground()
                                    DoneAlphaBlendAni = True
                                    description = backbak3.SurfaceDescription
                                    backbak3.ColorFill(0)

                                    backbak3.Draw(New Rectangle(0, 0, description.Width, description.Height), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait)
                                    If LeftMenuScale > 0.29 Then
                                        backbak3.Draw(New Rectangle(0, 0, description.Width, description.Height), BackBak2, New Rectangle(CInt((widthScreen / 2) - ((widthScreen * prevgam) / 2)), CInt((heightScreen / 2) - ((heightScreen * prevgam) / 2)), CInt(widthScreen * prevgam), CInt(heightScreen * prevgam)), DrawWait Or DrawFlags.KeySource)

                                    End If
                                    HDC2 = backbak3.GetDc
                                    hdc = back.GetDc

                                    AlphaBlendDCs(0, 0, description.Width, description.Height, 0, 0, widthScreen, heightScreen, HDC2, hdc, 255 * pfe)
                                    back.ReleaseDc(hdc)
                                    backbak3.ReleaseDc(HDC2)

                                End If
                            Else
                                If drawnbackground = False Then
                                    DrawBackground()
                                    DoneAlphaBlendAni = True
                                    description = backbak3.SurfaceDescription
                                    backbak3.ColorFill(0)
                                    backbak3.Draw(New Rectangle(0, 0, description.Width, description.Height), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait)

                                    If LeftMenuScale > 0.29 Then
                                        backbak3.Draw(New Rectangle(CInt((description.Width / 2) - ((description.Width * prevgam) / 2)), CInt((description.Height / 2) - ((description.Height * prevgam) / 2)), CInt(description.Width * prevgam), CInt(description.Height * prevgam)), BackBak2, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait Or DrawFlags.KeySource)

                                    End If
                                    HDC2 = backbak3.GetDc
                                    hdc = back.GetDc

                                    AlphaBlendDCs(0, 0, description.Width, description.Height, 0, 0, widthScreen, heightScreen, HDC2, hdc, 255 * pfe)
                                    back.ReleaseDc(hdc)
                                    backbak3.ReleaseDc(HDC2)
                                End If
                            End If
                        End If
                        ' The menus skipped earlier are drawn over the blended result.
                        DrawHorizMenu(False)
                        DrawButtons()
                        processtopmenubuttons()
                        OldGameListTypeDone = GameListTypedone
                    End If
                    If Windowed = False Then

                        ' Rotated full screen: after an optional vertical-blank wait, back is
                        ' copied to SurfaceBackRotatedSrc and both surfaces are locked. The pixels
                        ' are rotated by the 16-bit or the other routine, and both surfaces are
                        ' unlocked before any blit. The result goes to front at the dead-zone
                        ' offset, or with the DDFX flags in bleflip when RotatedFlip is set.
                        If RotatedPlus90 = True Then
                            If NoWaitVsync = False Then

                                Try
                                    draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)
                                Catch


                                End Try
                            End If
                            ' When OrigNag is set, a registration notice is drawn onto the frame
                            ' before rotation, so it is rotated with the frame.
                            If OrigNag Then
                                back.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255)
                                DrawGameText(20, (heightScreen) - 125, "ROTATION IS A REGISTERED VERSION FEATURE.", False)
                                DrawGameText(20, (heightScreen) - 100, "REGISTRATION OF RALVERIX WILL REMOVE THIS TEXT.", False)

                            End If
                            SurfaceBackRotatedSrc.DrawFast(0, 0, back, DrawFastWait)
                            hdc = SurfaceBackRotatedSrc.Lock(LockFlags.Wait Or LockFlags.ReadOnly).Data.InternalData
                            HDC2 = SurfaceBackRotated.Lock(LockFlags.Wait Or LockFlags.WriteOnly).Data.InternalData
                            If dc16BitColour = True Then
                                SurfaceRotateSix(hdc, HDC2, widthScreen, heightScreen)
                            Else
                                SurfaceRotate(hdc, HDC2, widthScreen, heightScreen)

                            End If
                            SurfaceBackRotatedSrc.Unlock()
                            SurfaceBackRotated.Unlock()
                            If RotatedFlip = False Then
                                If DeadZoneApplied = False Then
                                    front.DrawFast(0, 0, SurfaceBackRotated, DrawFastWait)
                                Else
                                    front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, SurfaceBackRotated, DrawFastWait)

                                End If
                            ElseIf DeadZoneApplied = False Then
                                front.Draw(SurfaceBackRotated, DrawWait Or DrawFlags.DDFX, bleflip)

                            Else
                                front.Draw(New Rectangle(DeadZoneX / 2, DeadZoneY / 2, SurfaceBackRotated.SurfaceDescription.Width, SurfaceBackRotated.SurfaceDescription.Height), SurfaceBackRotated, DrawWait Or DrawFlags.DDFX, bleflip)

                            End If
                        Else

                            ' Without rotation and with no dead zone, the frame is shown with a
                            ' page flip, which waits for vertical blank unless NoWaitVsync is set.
                            ' With a dead zone, back is blitted to front at half the doubled
                            ' offsets, after a manual vertical-blank wait when vsync is on.
                            If NoWaitVsync = False Then
                                If DeadZoneApplied = False Then
                                    front.Flip(back, FlipFlags.Wait)
                                Else
                                    Try
                                        draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)

                                    Catch


                                    End Try
                                    front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.NoColorKey Or DrawFastFlags.DoNotWait)
                                End If
                            ElseIf DeadZoneApplied = False Then
                                front.Flip(back, FlipFlags.Wait Or FlipFlags.NoVSync)

                            Else
                                front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.NoColorKey Or DrawFastFlags.DoNotWait)

                            End If

                        End If


                    Else
                        ' Windowed: the frame is blitted to the form's screen position only while
                        ' the form has focus. It then waits for the start of vertical blank unless
                        ' NoWaitVsync is set.
                        If Me.Focused = True Then
                            front.Draw(New Rectangle(Me.Left + CInt(picdiffx / 2), Me.Top + picdiffy, widthScreen, heightScreen), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait)
                        End If
                        If NoWaitVsync = False Then
                            Try
                                draw.WaitForVerticalBlank(WaitVbFlags.BlockBegin)

                            Catch


                            End Try
                        End If
                    End If


                Else

                    ' Web view: after an optional vertical-blank wait, a fuller refresh runs when
                    ' refreshbrowsercount passes 504. After the reset the count reads 1, so the
                    ' refresh repeats every 505 passes.
                    If NoWaitVsync = False Then

                        Try
                            draw.WaitForVerticalBlank(WaitVbFlags.BlockBegin)

                        Catch
                        End Try
                    End If
                    If Module1.refreshbrowsercount > 504 Then
                        Application.DoEvents()
                        Me.Refresh()

                        refreshbrowsercount = 0
                        If Windowed = False Then
                            If DeadZoneApplied = False Then
                                front.DrawFast(0, 0, back, DrawFastFlags.SourceColorKey)
                            Else
                                front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.SourceColorKey)

                            End If
                        Else
                            front.Draw(New Rectangle(Left + CInt(picdiffx / 2), Top + picdiffy, widthScreen, heightScreen), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait Or DrawFlags.KeySource)
                        End If
                    End If

                    refreshbrowsercount = refreshbrowsercount + 1

                    If Windowed = False Then
                        ' FlipToGdiSurface makes the GDI surface the visible one. Back is then
                        ' blitted with its source colour key, so pixels in the key colour leave
                        ' what is already on front. A window copies only the top 200 rows.
                        draw.FlipToGdiSurface()
                    End If

                    If Windowed = False Then
                        If DeadZoneApplied = False Then
                            front.DrawFast(0, 0, back, DrawFastFlags.SourceColorKey)
                        Else
                            front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.SourceColorKey)

                        End If
                    Else
                        front.Draw(New Rectangle(Left + CInt(picdiffx / 2), Top + picdiffy, widthScreen, 200), back, New Rectangle(0, 0, widthScreen, 200), DrawFlags.KeySource Or DrawWait)
                    End If

                End If
            End If

            ' A pass that reaches this point after LogMainLoop was set logs its success once and
            ' clears the flag.
            If LogMainLoop Then Log("Testing Main Loop Once: Main Loop ran successfully") : LogMainLoop = False



            RunningGame = False
            ' Keys left unhandled are dropped at the end of every pass that gets this far. A pass
            ' that drew (Dontredraw False) also resets the failure count.
            KeyPressStatus = ""
            If Dontredraw = False Then
                CountExceptions = 0
            End If
        Catch ex As Exception

            ' During a logged pass any exception is fatal. The stack trace is logged and the log
            ' viewer starts maximised. The display mode and taskbar are restored and DoClose is
            ' set. The viewer is activated and the form closes.
            If Module1.LogMainLoop Then
                Log("ERRORS DETECTED: EXITING")
                LogSplit(ex.StackTrace)

                Dim prior1 As Integer
                prior1 = VB.Interaction.Shell(("""" & Application.StartupPath & "\showlog.exe" & """"), AppWinStyle.MaximizedFocus)
                Dim volctl As VolControl.Class1 = New VolControl.Class1Class
                Application.DoEvents()
                Try
                    draw.RestoreDisplayMode()
                Catch
                End Try
                Application.DoEvents()
                volctl.TaskBar(True)

                DoClose = True


                Application.DoEvents()

                Try
                    AppActivate(prior1)
                Catch
                End Try
                Application.DoEvents()

                Sleep(100)
                Me.Close()
            Else
                ' Otherwise failures are counted. At 21 consecutive failures the program exits,
                ' unless the failure came before the background was drawn and the display looks
                ' changed. At 40 it reinitialises with LogMainLoop set. Reaching 40 requires
                ' passes to keep failing after the 21st left the count unreset.
                CountExceptions = CountExceptions + 1
                If CountExceptions = 40 Then
                    Log("16 Consecutive Exceptions Occured: Trying reinitialisation")
                    LogMainLoop = True

                    Sleep(200)
                    Application.DoEvents()

                    Sleep(100)
                    Application.DoEvents()

                    Sleep(100)
                    Application.DoEvents()

                    Sleep(100)
                    Application.DoEvents()

                    Sleep(100)
                    Application.DoEvents()

                    InitRalveRix(True, "", False)


                ElseIf CountExceptions = 21 Then
                    If notdrawn = True Then

                        Sleep(10)
                        Application.DoEvents()

                        Sleep(10)
                        Application.DoEvents()
                        Dim doit22 As Boolean = False
                        ' minutesrunning holds the minutes since midnight at the last
                        ' reinitialisation. A retry is allowed 3 or more minutes later, or when
                        ' the clock is more than 20 minutes behind it, as after midnight. For
                        ' example, minutesrunning 1430 (23:50) and 00:05 gives 5, which is below
                        ' 1410.
                        If (minutesrunning + 3 <= Now.Minute + (Now.Hour * 60)) Or Now.Minute + (Now.Hour * 60) < minutesrunning - 20 Then doit22 = True
                        Dim prec As Integer
                        prec = widthScreen
                        Dim prec2 As Integer
                        prec2 = heightScreen
                        If Windowed = False Then
                            ' In full screen, a changed screen size also allows a retry, unless
                            ' the last reinitialisation happened in this same minute.
                            GetScreenSize()

                            If Not prec = widthScreen Or Not prec2 = heightScreen Then
                                If Not minutesrunning = Now.Minute + (Now.Hour * 60) Then
                                    doit22 = True

                                End If

                            End If
                        End If

                        If doit22 = True Then

                            minutesrunning = Now.Minute + (Now.Hour * 60)
                            Log("RalveRix has detected a problem or change in your display such as running under remote desktop")
                            Log("RalveRix will now reinitialize the display")

                            ' If a retry is allowed, the display is rebuilt and the count reset.
                            ' Otherwise the failure is logged and ExitWithErrors is called.
                            ReInitDDraw(False, False, False)
                            CountExceptions = 0
                            Exit Sub
                        End If
                    End If
                    Log("21 Consecutive Exceptions Occured: Exiting")

                    ExitWithErrors(ex)


                    Exit Sub
                End If
                Exit Sub
            End If


        End Try
    End Sub


End Class
