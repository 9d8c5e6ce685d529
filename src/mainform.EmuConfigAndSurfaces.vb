' Holds main-form routines that run around emulator launches and screen setup.
' LoadAdvancedEmuConfig fills the shared AdvEmuConfig record for one emulator, and CloseKillProc
' and APISendKeys act on running programs. LoadSurface builds DirectDraw surfaces from theme
' images and falls back to the default theme, while SetSizing derives font and width offsets from
' the screen width. LoadMostPlayed rebuilds gamelist, maxgames and EmuDaphFavs from the play
' counts in DATA\gamelist.ini. The remaining methods play the ambience sound through Bass and swap
' the desktop wallpaper through the registry.
Imports RalveRix.BassLib2
Imports System.IO
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform

    Inherits Form

    ''' <summary>
    ''' Matching compares names in upper case, so "mame" matches "MAME". Every error, including one
    ''' from listing processes, is swallowed, so the caller never learns whether anything closed.
    ''' </summary>
    Public Sub CloseKillProc(ByVal processname As String, ByVal kill As Boolean)
        Try

            For Each p As Process In Process.GetProcesses
                If UCase(p.ProcessName) = UCase(processname) Then

                    ' With kill set, only the first matching process is killed and the method
                    ' returns at once, skipping both the polite close and the second pass.
                    If kill Then
                        p.Kill()
                        Exit Sub
                    End If


                    ' The program is first asked to close its main window, then given about 1.3
                    ' seconds. DoEvents keeps this form painting and handling messages during the
                    ' wait.
                    p.CloseMainWindow()
                    Application.DoEvents()
                    Sleep(400)
                    Application.DoEvents()
                    Sleep(400)
                    Application.DoEvents()
                    Sleep(500)

                    Try
                        ' Kill throws when the process already left after CloseMainWindow. The
                        ' empty Catch lets the loop go on to the next match.
                        p.Kill()
                        Sleep(500)
                        Application.DoEvents()
                        Sleep(400)
                    Catch ex As Exception
                    End Try
                End If
            Next
            Sleep(400)
            Application.DoEvents()

            Try

                ' A second scan repeats close-then-kill for any process of that name still present
                ' after the first pass, with slightly different waits.
                For Each p As Process In Process.GetProcesses
                    If UCase(p.ProcessName) = UCase(processname) Then
                        Try
                            p.CloseMainWindow()
                            Application.DoEvents()
                            Sleep(300)
                            Application.DoEvents()
                            Sleep(300)
                            Application.DoEvents()
                            Sleep(650)
                        Catch
                        End Try

                        Try
                            p.Kill()
                            Sleep(400)
                            Application.DoEvents()
                            Sleep(400)
                        Catch ex As Exception
                        End Try

                    End If
                Next
            Catch

            End Try
        Catch

        End Try

    End Sub
    Public Sub LoadAdvancedEmuConfig(ByVal EmulatorNum As Integer)
        Dim configfile As String
        ' The section name is built from the number, e.g. 3 reads EMULATOR_3. A value such as
        ' "snes" then points to config\EMULATORS\snes.ini under the startup path.
        configfile = ini.ReadString("EMULATOR_" & Trim(CStr(EmulatorNum)), "configFile", "")
        ' Only these six flags are reset before reading. Process1 to Process4, Sleep, the joystick
        ' mappings, ExitKey and EmuWaitForKey keep the values from the previous call when no file
        ' is named or found.
        AdvEmuConfig.Enabled = False
        AdvEmuConfig.MapBack = False
        AdvEmuConfig.MapEscape = False
        AdvEmuConfig.MapGamePadExit = False
        AdvEmuConfig.JoyMappingEnabled = False
        AdvEmuConfig.WaitForKey = False
        If Not configfile = "" Then
            If File.Exists(Application.StartupPath & "\config\EMULATORS\" & configfile & ".ini") Then

                Dim iniadv As New IniReader(Application.StartupPath & "\config\EMULATORS\" & configfile & ".ini")
                ' A flag turns on only when IsON accepts the text, and a missing key falls back to
                ' "FALSE".
                If IsON(iniadv.ReadString("GENERAL", "Enabled", "FALSE")) = True Then
                    AdvEmuConfig.Enabled = True
                End If
                If IsON(iniadv.ReadString("GENERAL", "MapBack", "FALSE")) = True Then
                    AdvEmuConfig.MapBack = True
                End If
                If IsON(iniadv.ReadString("GENERAL", "MapEscape", "FALSE")) = True Then
                    AdvEmuConfig.MapEscape = True
                End If

                If IsON(iniadv.ReadString("GAMEPADEXIT", "MapGamePadExit", "FALSE")) = True Then
                    AdvEmuConfig.MapGamePadExit = True
                End If

                If IsON(iniadv.ReadString("JOYMAPPING", "JoymappingEnabled", "FALSE")) = True Then
                    AdvEmuConfig.JoyMappingEnabled = True
                End If

                If IsON(iniadv.ReadString("JOYMAPPING", "WaitForKey", "FALSE")) = True Then
                    AdvEmuConfig.WaitForKey = True
                End If

                AdvEmuConfig.GamePadExitCont.Button1 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button1", "False"))
                AdvEmuConfig.GamePadExitCont.Button2 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button2", "False"))
                AdvEmuConfig.GamePadExitCont.Button3 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button3", "False"))
                AdvEmuConfig.GamePadExitCont.Button4 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button4", "False"))
                AdvEmuConfig.GamePadExitCont.Button5 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button5", "False"))
                AdvEmuConfig.GamePadExitCont.Button6 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button6", "False"))
                AdvEmuConfig.GamePadExitCont.Button7 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button7", "False"))
                AdvEmuConfig.GamePadExitCont.Button8 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button8", "False"))
                AdvEmuConfig.GamePadExitCont.Button9 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button9", "False"))
                AdvEmuConfig.GamePadExitCont.Button10 = IsON(iniadv.ReadString("GAMEPADEXIT", "Button10", "False"))
                AdvEmuConfig.GamePadExitCont.Left = IsON(iniadv.ReadString("GAMEPADEXIT", "left", "False"))
                AdvEmuConfig.GamePadExitCont.Right = IsON(iniadv.ReadString("GAMEPADEXIT", "RIGht", "False"))
                AdvEmuConfig.GamePadExitCont.Up = IsON(iniadv.ReadString("GAMEPADEXIT", "UP", "False"))
                AdvEmuConfig.GamePadExitCont.Down = IsON(iniadv.ReadString("GAMEPADEXIT", "DOWN", "False"))

                ' MapGamePadExit is cleared when none of the ten buttons and none of the four
                ' directions is set. It therefore stays True only when at least one part of the
                ' exit combination is chosen.
                If AdvEmuConfig.MapGamePadExit = True And AdvEmuConfig.GamePadExitCont.Left = False And AdvEmuConfig.GamePadExitCont.Right = False And AdvEmuConfig.GamePadExitCont.Up = False And AdvEmuConfig.GamePadExitCont.Down = False And AdvEmuConfig.GamePadExitCont.Button1 = False And AdvEmuConfig.GamePadExitCont.Button2 = False And AdvEmuConfig.GamePadExitCont.Button3 = False And AdvEmuConfig.GamePadExitCont.Button4 = False And AdvEmuConfig.GamePadExitCont.Button5 = False And AdvEmuConfig.GamePadExitCont.Button6 = False And AdvEmuConfig.GamePadExitCont.Button7 = False And AdvEmuConfig.GamePadExitCont.Button8 = False And AdvEmuConfig.GamePadExitCont.Button9 = False And AdvEmuConfig.GamePadExitCont.Button10 = False Then
                    AdvEmuConfig.MapGamePadExit = False
                End If



                AdvEmuConfig.Process1 = iniadv.ReadString("GENERAL", "Process1", "")
                AdvEmuConfig.Process2 = iniadv.ReadString("GENERAL", "Process2", "")
                AdvEmuConfig.Process3 = iniadv.ReadString("GENERAL", "Process3", "")
                AdvEmuConfig.Process4 = iniadv.ReadString("GENERAL", "Process4", "")
                AdvEmuConfig.Sleep = iniadv.ReadInteger("GENERAL", "Sleep", 1)
                ' Sleep is kept within 1 to 2000. A value outside that range, e.g. 0 or 5000,
                ' becomes 1, the same as a missing key.
                If AdvEmuConfig.Sleep < 1 Or AdvEmuConfig.Sleep > 2000 Then AdvEmuConfig.Sleep = 1
                ' The mapped values are integers, and a missing key yields -1.
                AdvEmuConfig.MapGamePadCont.Button1 = iniadv.ReadInteger("JOYMAPPING", "Button1", -1)
                AdvEmuConfig.MapGamePadCont.Button2 = iniadv.ReadInteger("JOYMAPPING", "Button2", -1)
                AdvEmuConfig.MapGamePadCont.Button3 = iniadv.ReadInteger("JOYMAPPING", "Button3", -1)
                AdvEmuConfig.MapGamePadCont.Button4 = iniadv.ReadInteger("JOYMAPPING", "Button4", -1)
                AdvEmuConfig.MapGamePadCont.Button5 = iniadv.ReadInteger("JOYMAPPING", "Button5", -1)
                AdvEmuConfig.MapGamePadCont.Button6 = iniadv.ReadInteger("JOYMAPPING", "Button6", -1)
                AdvEmuConfig.MapGamePadCont.Button7 = iniadv.ReadInteger("JOYMAPPING", "Button7", -1)
                AdvEmuConfig.MapGamePadCont.Button8 = iniadv.ReadInteger("JOYMAPPING", "Button8", -1)
                AdvEmuConfig.MapGamePadCont.Button9 = iniadv.ReadInteger("JOYMAPPING", "Button9", -1)
                AdvEmuConfig.MapGamePadCont.Button10 = iniadv.ReadInteger("JOYMAPPING", "Button10", -1)
                AdvEmuConfig.MapGamePadCont.Left = iniadv.ReadInteger("JOYMAPPING", "LEFT", -1)
                AdvEmuConfig.MapGamePadCont.Down = iniadv.ReadInteger("JOYMAPPING", "DOWN", -1)
                AdvEmuConfig.MapGamePadCont.Right = iniadv.ReadInteger("JOYMAPPING", "RIGHT", -1)
                AdvEmuConfig.MapGamePadCont.Up = iniadv.ReadInteger("JOYMAPPING", "UP", -1)

                AdvEmuConfig.ExitKey = iniadv.ReadString("GENERAL", "KeysToSendOnExit", "")

                AdvEmuConfig.EmuWaitForKey = IsON(iniadv.ReadString("GENERAL", "EmuWaitForKeys", "False"))

            End If
        End If

    End Sub

    ''' <summary>
    ''' Each character becomes one byte through Asc, e.g. "AB" gives {65, 66}, and the array goes to
    ''' SendKeysNormal with Wait. An empty string gives ReDim keys(-1), which is an empty array, so
    ''' the loop is skipped.
    ''' </summary>
    Public Sub APISendKeys(ByVal keystosend As String, ByVal Wait As Boolean)
        Dim keys As Byte()
        ReDim keys(Len(keystosend) - 1)
        Dim i As Integer
        i = 0

        For i = 1 To Len(keystosend)
            keys(i - 1) = Asc(Mid$(keystosend, i, 1))
        Next i

        SendKeysNormal(keys, Wait)

    End Sub
    ''' <summary>
    ''' The source image is searched in this order: FilenameWoExt.png, then FilenameWoExt.bmp, then
    ''' the default theme's MEDIA folder with only the last path part. For example,
    ''' "...\MEDIA\button" becomes "Default - Default\MEDIA\button.png", then .bmp.
    ''' </summary>
    Private Function LoadSurface(ByVal FilenameWoExt As String, ByVal description As SurfaceDescription, ByVal Width As Integer, ByVal Height As Integer) As Surface
        Dim bmp As Bitmap = Nothing

        Dim CompQual As System.Drawing.Drawing2D.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
        Dim SmQual As System.Drawing.Drawing2D.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        Dim gr As Graphics

        If File.Exists(FilenameWoExt & ".png") Then
            bmp = BitmapFromFile(FilenameWoExt & ".png")
        ElseIf File.Exists(FilenameWoExt & ".bmp") Then
            bmp = BitmapFromFile(FilenameWoExt & ".bmp")
        ElseIf File.Exists(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".png") Then
            bmp = BitmapFromFile(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".png")
        Else
            ' This last fallback is loaded without an existence check.
            bmp = BitmapFromFile(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".bmp")
        End If


        ' The image is redrawn into a new bitmap of exactly Width by Height with high-quality
        ' compositing and smoothing. The surface therefore has the requested size whatever the
        ' file's size.
        Dim newbmp As New Bitmap(Width, Height)

        gr = Graphics.FromImage(newbmp)
        gr.CompositingQuality = CompQual
        gr.SmoothingMode = SmQual
        gr.DrawImage(bmp, 0, 0, Width, Height)
        ' The source bitmap and the Graphics are released here. Only newbmp is handed on to the
        ' Surface.
        bmp.Dispose()
        bmp = Nothing
        gr.Dispose()
        gr = Nothing

        Return New Surface(newbmp, description, draw)

    End Function

    ''' <summary>
    ''' This overload uses the same lookup order as the scaled one but keeps the image's own size.
    ''' Only PNG sources can be rotated; a BMP is loaded by its path and never rotated.
    ''' </summary>
    Private Function LoadSurface(ByVal FilenameWoExt As String, ByVal description As SurfaceDescription, Optional ByVal Rotate As Boolean = False, Optional ByVal flip As Boolean = True) As Surface
        If File.Exists(FilenameWoExt & ".png") Then
            Dim bmp As Bitmap = BitmapFromFile(FilenameWoExt & ".png")

            ' For the caller's own PNG, flip False turns the image 90 degrees clockwise. The
            ' default flip True turns it 270 degrees.
            If Rotate Then
                If flip = False Then
                    bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Else
                    bmp.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End If
            End If

            Return New Surface(bmp, description, draw)
        ElseIf File.Exists(FilenameWoExt & ".bmp") Then
            Return New Surface(FilenameWoExt & ".bmp", description, draw)
        ElseIf File.Exists(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".png") Then

            Dim bmp As Bitmap = BitmapFromFile(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".png")
            ' The default-theme PNG ignores flip and always turns 90 degrees when Rotate is set.
            If Rotate Then
                bmp.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            Return New Surface(bmp, description, draw)
        End If

        Return New Surface(Application.StartupPath & "\themes\Default - Default\MEDIA\" & Mid$(FilenameWoExt, InStrRev(FilenameWoExt, "\") + 1) & ".bmp", description, draw)
    End Function

    Private Sub LoadMostPlayed()

        ' EmuDaphFavs gets 121 slots and is filled from index 1. It receives each distinct
        ' emulator number in the order first seen.
        ReDim EmuDaphFavs(120)

        Dim i As Integer
        Dim index As Integer = 0
        ClearGameList()

        Dim sLine As String
        Dim sLine2() As String
        Dim game() As String

        Dim tempgamelist As Integer = 1
        Dim templist = 1

        Dim temp(20) As String
        Dim somenumber As Long = 0

        If System.IO.File.Exists(Application.StartupPath & "\DATA\gamelist.ini") Then
            Dim mfi As System.IO.FileInfo
            mfi = New FileInfo(Application.StartupPath & "\DATA\gamelist.ini")
            Dim mylen As Long = mfi.Length
            Dim sr As System.IO.StreamReader = System.IO.File.OpenText(Application.StartupPath & "\DATA\gamelist.ini")
            Try


            ' Reading stops once the counted characters reach the file length in bytes. Each line
            ' is counted as its length plus two for CR LF, e.g. a 10-character line adds 12.
            While (somenumber < mylen)

                sLine = sr.ReadLine()

                somenumber = somenumber + Len(sLine & vbCrLf)

                If InStr(sLine, "=") > 0 Then
                    sLine2 = Split(sLine, "=")
                    ' A key is kept when it ends in _MAME, or in EMU followed by 1 to 999 without
                    ' a leading zero, or in EMU1000. For example, "x_EMU12" matches, but
                    ' "x_EMU012" does not.
                    If (((Trim(sLine2(0)) Like "*_MAME") Or Trim(sLine2(0)) Like "*EMU[1-9]") Or Trim(sLine2(0)) Like "*EMU[1-9][0-9]") Or (Trim(sLine2(0)) Like "*EMU[1-9][0-9][0-9]" Or (Trim(sLine2(0)) Like "*EMU1000")) Then
                        sLine = Trim(sLine2(1))

                        If InStr(sLine, "|") > 0 Then

                            game = Split(sLine, "|")

                            ' At least seven fields are needed. Field 1 is the emulator number, 2
                            ' the name, 3 the info, 4 the rom, 5 the category and 6 the play
                            ' count.
                            If UBound(game) > 5 Then

                                ' The leading "0" lets an empty count read as 0. Only games played
                                ' more than three times are listed, e.g. "4" or "12".
                                If CInt("0" & game(6)) > 3 Then
                                    If Not ((Trim(sLine2(0)) Like "*_MAME")) Then

                                        ' An emulator entry is taken only when that emulator is
                                        ' enabled, or when its number is 1000 and UseDaphne is on.
                                        If Emulators(CInt(game(1))).Enabled = True OrElse (CInt(game(1)) = 1000 AndAlso UseDaphne = True) Then


                                            Dim starter As String = "dsfjdsoifjosijrewo"
                                            If CInt(game(1)) = 1000 Then
                                                starter = LangText.Laserstart
                                            Else
                                                starter = Emulators(CInt(game(1))).StartPageName
                                            End If

                                            gamelist(tempgamelist).Zinc = CInt(game(1))
                                            gamelist(tempgamelist).GameName = game(2)
                                            gamelist(tempgamelist).GameInfo = game(3)
                                            gamelist(tempgamelist).RomName = game(4)
                                            gamelist(tempgamelist).Recommended = "[EMU]"
                                            gamelist(tempgamelist).TimesPlayed = CInt(game(6))

                                            Dim gotit As Boolean = False


                                            If gamelist(tempgamelist).Zinc = 1000 Then


                                                If UBound(game) > 4 Then
                                                    gamelist(tempgamelist).Category = game(5)
                                                End If


                                                ' Entries for number 1000 are tagged "[DAPHNE]"
                                                ' instead of "[EMU]" and take their category from
                                                ' field 5.
                                                gamelist(tempgamelist).Recommended = "[DAPHNE]"

                                                ' The whole array is scanned, so 1000 is added to
                                                ' EmuDaphFavs at most once. The same holds for each
                                                ' other emulator number below.
                                                For i = 1 To UBound(EmuDaphFavs)

                                                    If EmuDaphFavs(i).Emunum = 1000 Then
                                                        gotit = True
                                                        Exit For
                                                    End If
                                                Next i

                                                If gotit = False Then
                                                    index = index + 1
                                                    EmuDaphFavs(index).EmuName = LangText.Laserstart
                                                    EmuDaphFavs(index).Emunum = 1000
                                                End If
                                            Else

                                                For i = 1 To UBound(EmuDaphFavs)
                                                    If EmuDaphFavs(i).Emunum = CInt(game(1)) Then
                                                        gotit = True
                                                        Exit For

                                                    End If
                                                Next i

                                                If gotit = False Then


                                                    index = index + 1
                                                    EmuDaphFavs(index).EmuName = Emulators(CInt(game(1))).StartPageName
                                                    EmuDaphFavs(index).Emunum = CInt(game(1))
                                                End If
                                            End If

                                            ' maxgames tracks the last filled slot, and
                                            ' tempgamelist tracks the next free one.
                                            maxgames = tempgamelist
                                            tempgamelist = tempgamelist + 1

                                        End If

                                    ElseIf Trim(sLine2(0)) Like "*_MAME" Then

                                        ' MAME rows get no emulator number or category here. The
                                        ' ranking step below replaces them with the full record
                                        ' from gamelistmemory.
                                        gamelist(tempgamelist).GameName = game(2)
                                        gamelist(tempgamelist).GameInfo = game(3)
                                        gamelist(tempgamelist).RomName = game(4)
                                        gamelist(tempgamelist).Recommended = "[MAME]"
                                        gamelist(tempgamelist).TimesPlayed = CInt(game(6))

                                        maxgames = tempgamelist
                                        tempgamelist = tempgamelist + 1

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End While

            Finally
                sr.Close()
            End Try

        End If

        ' When nothing qualified, the list becomes one placeholder row showing NoGamesFound with
        ' an empty rom name, and sorting and numbering are skipped.
        If gamelist(1).GameName = "" Then
            ClearGameList()
            gamelist(1).GameName = LangText.NoGamesFound

            gamelist(1).RomName = ""
            maxgames = 1
            GoTo exitit
        End If

        SortGameListByPlayed()

        Dim found As Boolean = False
        Dim mm As Integer = 1
        Dim templistnew(200) As MameGameList
        ' At most 199 rows are kept, because the loop stops once mm passes 199.
        For ii = 1 To UBound(gamelist)
            If mm > 199 Then Exit For
            If gamelist(ii).GameName <> "" Then


                If gamelist(ii).Recommended = "[MAME]" Then

                    found = False
                    ' A MAME row is replaced by the gamelistmemory record with the same rom name,
                    ' compared case-insensitively. The search stops at the first empty name. A
                    ' MAME row with no match is dropped and takes no rank.
                    For jj = 1 To UBound(gamelistmemory)
                        If gamelistmemory(jj).GameName = "" Then Exit For
                        If LCase(gamelistmemory(jj).RomName) = LCase(gamelist(ii).RomName) Then

                            templistnew(mm) = gamelistmemory(jj)
                            templistnew(mm).GameName = CStr(mm) & ". " & templistnew(mm).GameName

                            mm = mm + 1
                            Exit For
                        End If
                    Next
                Else

                    templistnew(mm) = gamelist(ii)
                    Log(templistnew(mm).GameName)
                    ' Kept rows are numbered in sorted order, e.g. the third kept row reads "3.
                    ' Name".
                    templistnew(mm).GameName = CStr(mm) & ". " & templistnew(mm).GameName
                    mm = mm + 1
                End If
            End If


        Next

        ' gamelist is rebuilt from the ranked copy, and maxgames ends at the number of rows
        ' copied.
        ClearGameList()
        For iii = 1 To mm - 1
            maxgames = iii
            gamelist(iii) = templistnew(iii)
        Next
exitit:
    End Sub

    Private Function ProcessRunning(ByVal pid As Integer) As Boolean


        ' GetProcessById throws when no process has this id, which is read as not running.
        ' Mono also returns a child of this process that has exited, so HasExited is asked too.
        Try
            Dim gg As Process = Process.GetProcessById(pid)
            ' Process is running.
            Return Not gg.HasExited
        Catch ex As Exception
            ' Process is not running.
            Return False
        End Try
    End Function

    Public Sub SetSizing()
        ' When rotated by +90, FontMultiply is capped at 1.
        If RotatedPlus90 AndAlso FontMultiply > 1 Then FontMultiply = 1
        FontSizeExtra = 0
        heightscreenextra = 0
        Dim anadd As Integer = 0

        If FontSizingExtra = 1 Then
        End If

        If FontSizingExtra = -1 Then

        End If

        If FontSizingExtra = 2 Then
        End If

        ' The steps add up: a width of 1024 gives 4, 1280 gives 9 and 1920 gives 17.
        If (widthScreen + anadd) > 1023 Then FontSizeExtra = FontSizeExtra + 4
        If (widthScreen + anadd) > 1279 Then FontSizeExtra = FontSizeExtra + 5
        If (widthScreen + anadd) > 1500 Then FontSizeExtra = FontSizeExtra + 8

        ' UseLargeFonts is only ever set here, never cleared, so a True value from an earlier call
        ' remains.
        If FontSizeExtra > 0 Then UseLargeFonts = True

        ' The base width offsets work out as follows: 1920 gives 40+45+80+112 = 277, 1024 gives
        ' 85, 800 gives 40, and 600 gives -39. At 600, the 640 rule first sets 11, and the 601
        ' rule then overrides it.
        plusw = 40
        If (widthScreen + anadd) <= 640 Then
            plusw = 11
        End If

        ' Arcade mode without large fonts starts from 0, but the width steps below still add on
        ' top, e.g. a width of 950 gives 45.
        If ((ArcadeMode = True) AndAlso (UseLargeFonts = False)) Then plusw = 0

        If (widthScreen + anadd) < 601 Then plusw = -39
        If (widthScreen + anadd) > 900 Then plusw = plusw + 45
        If (widthScreen + anadd) > 1100 Then plusw = plusw + 80
        If (widthScreen + anadd) > 1500 Then plusw = plusw + 112

        ' The offset is scaled by FontMultiply and then scaled again while it stays under 80. For
        ' example, a width of 640 with FontMultiply 2 goes 11, 22, 88, while a width of 800 goes
        ' 40 to 80 and stops. With FontMultiply 1, nothing changes.
        If plusw >= 0 Then
            plusw = plusw * FontMultiply
            If plusw < 80 Then
            End If
            If plusw < 80 Then
                plusw = plusw * FontMultiply
                plusw = plusw * FontMultiply
            End If
            If plusw < 80 And plusw > 11 Then
                plusw = plusw * FontMultiply
                plusw = plusw * FontMultiply
            End If
        Else
            ' A negative offset is never scaled. It only moves from -39 to -34 when FontMultiply
            ' exceeds 1.
            If FontMultiply > 1 Then
                plusw = plusw + 5
            End If
        End If

        ' A DeadZoneX above 7 widens the offset by about half of it, rounded, e.g. 21 adds 10.
        If DeadZoneX > 7 Then plusw = plusw + CInt(DeadZoneX / 2.1)
    End Sub

    Private Sub PlayAmbienceFile()
        Try

            ' The ambience plays only when EnableAmbiance is on and the configured file exists.
            ' AmbMP3 keeps the Bass stream handle.
            If IsON(iniReadString("GENERAL", "EnableAmbiance", "false")) Then
                If IO.File.Exists(iniReadString("GENERAL", "AmbianceFile", "c:\nothingness\nothingeee.mp3")) Then
                    AmbMP3 = Bass.BASS_StreamCreateFile(0, iniReadString("GENERAL", "AmbianceFile", "c:\nothingness\nothingeee.mp3"), 0, 0, Bass.StreamCreateFile.BASS_CREATEFILE_DEFAULT)
                    ' Passing 1 as the second argument starts the channel from its beginning.
                    Bass.BASS_ChannelPlay(AmbMP3, 1)
                End If
            End If


        Catch ex As Exception

            ' Any exception from the Bass calls clears the handle, so no ambience plays.
            AmbMP3 = Nothing
        End Try
    End Sub

    Private Sub SetDesktopWallpaper()
        ' The tiled black.bmp from the startup folder is written as the current user's wallpaper
        ' in the registry.
        reg.SetValue(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "Wallpaper", Application.StartupPath & "\black.bmp", False)
        reg.SetValue(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "TileWallpaper", "1", False)

        ' 0x14 is SPI_SETDESKWALLPAPER, and 0x1 or 0x2 asks Windows both to save the setting and
        ' to broadcast the change, so the desktop updates at once.
        Dim reti As Integer = SystemParametersInfo(&H14, 0, Application.StartupPath & "\black.bmp", &H1 Or &H2)
    End Sub

    Private Sub RestoreDesktopWallpaper()

        ' Each saved value is written back only when it is not empty. The wallpaper is applied
        ' again only when Wallpaper itself is not empty.
        If Wallpaper <> "" Then reg.SetValue(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "Wallpaper", Wallpaper, False)
        If TileWallpaper <> "" Then reg.SetValue(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "TileWallpaper", TileWallpaper, False)

        If Wallpaper <> "" Then
            Dim reti As Integer = SystemParametersInfo(&H14, 0, Wallpaper, &H1 Or &H2)
        End If
    End Sub





    Private Sub CreateLCDKEYS()
        ' The key is created under HKEY_LOCAL_MACHINE, which on Windows normally needs
        ' administrator rights.
        reg.CreateKey(CRegistry.RootKey.HKEY_LOCAL_MACHINE, "SOFTWARE\RalveRix")
    End Sub

    Private Sub SetLCDValues()
    End Sub

End Class
