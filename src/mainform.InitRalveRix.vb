' Brings mainform to a runnable state, at first start or again with reinit True after a
' configuration change. It reads the registry, the main ini and the theme, language and
' custom-input ini files into the form's shared fields, then starts graphics, sound, input, helper
' threads and the first list. Order matters: AltConfig replaces ini before any setting is read,
' and screen size and fonts are settled before SetSizing, InitDirectDraw and the screen-sized
' bitmaps. Many steps run only when reinit is False. Hard configuration errors reach label L2 and
' return False; completed starts and several early exits return True.
#Region ".NET Imports"
Imports Microsoft.Win32.Registry
Imports Microsoft.Win32.RegistryKey
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Management
Imports System.Environment
Imports System.Security.AccessControl
Imports System.Resources

#End Region

#Region "API Imports & references"

Imports OrganicBit.Zip.ZipWriter
Imports OrganicBit.Zip
Imports SHDocVw
Imports RalveRix.BassLib
Imports RalveRix.BassLib2
Imports RalveRix.BassLib2.Bass
Imports System.Data.OleDb
Imports Microsoft.Win32

Imports RalveRix.PicZipDotNET


#End Region


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' reinit False means first start and True means reload of settings on the live form. A
    ''' non-empty ctheme opens the theme picker at the end. nohideos True stops hideos.exe from
    ''' being launched. Exit Function at the resolution check returns the Boolean default, False,
    ''' exactly as L2 does.
    ''' </summary>
    Public Function InitRalveRix(ByVal reinit As Boolean, ByVal ctheme As String, ByVal nohideos As Boolean) As Boolean


        ' itm first holds the "major.minor.build" OS version text and is later reused for the
        ' UseAdvanceMAME setting. t holds the OS name that is logged.
        Dim itm, t As String

        ' Default left-to-right order of the horizontal menu parts. A version 2 theme rebuilds
        ' HorizPosis(1) to HorizPosis(4) from its button positions further down.
        HorizPosis(1) = 1
        HorizPosis(2) = 2
        HorizPosis(3) = 3

        ' Set only on first start, so a reinit does not move the day that auto update compares
        ' against.
        If reinit = False Then
            autoupdatecurrentday = Now.Day
        End If

        ' The radio station is cleared on every run. It is filled again only by the
        ' LoadPlayListAtStartup branch near the end, and an empty station there lets the jukebox
        ' load instead.
        currentstation = ""
        currentstationurl = ""

        Dim rightnow As Integer = Now.Minute

        Dim dstart As DateTime = Now()
        ' Minutes since midnight. Started at 14:37, minutesrunning = 37 + 14 * 60 = 877.
        minutesrunning = rightnow + (dstart.Hour * 60)


        ' Reinit only: undo per-run state left by the previous start before the settings are read
        ' again.
        If reinit = True Then
            Log("RalveRix configuration updated, reinitialising")
            ' Every background video slot is marked free so the new theme can claim slots again.
            For ReusedInt = 0 To UBound(backgroundvideos)
                backgroundvideos(ReusedInt).used = False
            Next

            PictureBox1.Dock = DockStyle.Fill
            currentmenuitem = 1

            ' Stopped during the reload. It is enabled again near the end only when a
            ' MusicPlayListFile is still set.
            TimerPlayList.Enabled = False

            ValidatedEMUS = False

            ' The window geometry is written to the INTERNAL section of the current ini only while
            ' windowed. The ini still points at the file loaded at first start, because AltConfig
            ' is cleared after its first use.
            If Windowed = True Then
                'Save the window size
                ini.Write("INTERNAL", "windowx", Me.Left.ToString())
                ini.Write("INTERNAL", "windowy", Me.Top.ToString())
                ini.Write("INTERNAL", "windowwidth", Me.Width.ToString())
                ini.Write("INTERNAL", "windowheight", Me.Height.ToString())
            End If
            ' The Windowed flag is stored in every reinit and read back below from
            ' INTERNAL/WINDOWED, where AllowWindowResize and ArcadeMode can still force it off.
            ini.Write("INTERNAL", "Windowed", Str(Windowed))

            'reinitilaising all slick values
            LogoX = -148
            ' With these values a SkipIntro or quickstart later adds 114, leaving LogoX at -34 and
            ' LogoY at -36.
            countexceptions = 0
            LogoY = -150
            GameMenuScale = 0
            amoffset = 0

            SnapBrightness = 0

            ' quickstart True means a reinit skips the intro sound, gets the skip-intro logo
            ' values and always loads the start page.
            quickstart = True
            createddraw = False
            ' The song position is saved here. It is read back after the playlist is validated,
            ' before the second currentsong + 2 step near the end.
            ini.Write("INTERNAL", "PlayListPosition", Str(currentsong))
            IsV2Theme = False
            plusw = 0
        End If


        If reinit = False Then
            Log("RalveRix: Version 6.14: Starting Log")
            ' Built from the Environment OS version, for example major 5, minor 1, build 2600
            ' gives "5.1.2600".
            itm = System.Environment.OSVersion.Version.Major.ToString + "." + System.Environment.OSVersion.Version.Minor.ToString + "." + System.Environment.OSVersion.Version.Build.ToString
            t = ""
            ' .net framework reports some Windows versions incorrectly so we need to workaround.
            Select Case itm
                ' Exact strings are matched first. In the Case Else branch the InStr tests match
                ' substrings and are tried in the order written, so "4.1.2" must come before the
                ' shorter "4.1".
                Case "4.0.1381"
                    t = "Windows NT"
                Case "4.1.1998"
                    t = "Windows 98"
                Case "4.1.2222"
                    t = "Windows 98 SE"
                Case "4.90.3000"
                    t = "Windows ME"
                Case "5.0.2195"
                    t = "Windows 2000"
                Case "5.1.2600"
                    t = "Windows XP"
                Case Else
                    If InStr(itm, "4.1.2") > 0 Then
                        t = "Windows 98 SE"
                    ElseIf InStr(itm, "4.9") > 0 Then
                        t = "Windows ME"
                    ElseIf InStr(itm, "4.1") > 0 Then
                        t = "Windows 98"
                    Else
                        t = "Unknown"
                    End If
            End Select

            ' This runs after the Select and overrides it. For example "5.2.3790" matches no case,
            ' becomes "Unknown", and is then changed to "Windows .NET".
            If InStr(itm, "5.2") > 0 Then
                t = "Windows .NET"
            End If

            Log("Operating System Platform: " & System.Environment.OSVersion.Platform.ToString)
            Log("Operating System Name: " & t)
            Log("Operating System Version: " & System.Environment.OSVersion.Version.Major.ToString + "." + System.Environment.OSVersion.Version.Minor.ToString + "." + System.Environment.OSVersion.Version.Build.ToString)
            t = Nothing
        End If

        ' No On Error handler is active in this function yet, so Err.Raise(1) here leaves
        ' InitRalveRix with an error for the caller instead of reaching L2.
        If BadInstall = True Then
            Log("ERROR: An error occured while checking for previous instance of RalveRix")
            Log("This can be caused by a bad windows or .net framework install.")
            Log("RalveRix will likely function incorrectly as it cannot check for running processes")
            Log("RalveRix will now exit with errors")
            Err.Raise(1)
        End If

        If reinit = False Then

            Log("Checking for versions of .net Framework installed")

            ' These registry checks only write to the log and change no state.
            If reg.KeyExists(CRegistry.RootKey.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\.NETFramework\policy\v1.0") Then
                Log(".net Framework 1.0 Installed")
            End If
            If reg.KeyExists(CRegistry.RootKey.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\.NETFramework\policy\v1.1") Then
                Log(".net Framework 1.1 Installed")
            End If
            If reg.KeyExists(CRegistry.RootKey.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\.NETFramework\policy\v2.0") Then
                Log(".net Framework 2.0 Installed")
            End If

            Log("Checking Registration")

        End If
        ' Checking for registration, ugly pseudo registration scheme here

        Dim regkey As RegistryKey = Nothing
        ' Registration check. The User and Key values from HKLM\Software\RalveRix decide Nag,
        ' which later gates the wait screen, the bezel and auto update.
        Dim main_key As String = "Software\\RalveRix"
        Dim name As String = ""
        Dim reversedkey As String
        Dim nottrick As String
        Dim message As String
        Dim i As Integer
        Dim letter As String
        ' Opened for writing. OpenSubKey returns Nothing when the key is absent, and then the
        ' whole block below is skipped and Nag keeps whatever value it already had.
        regkey = Registry.LocalMachine.OpenSubKey(main_key, True)
        message = ""

        If regkey Is Nothing = False Then
            ' Resume Next lets a missing User or Key value fail quietly. The failure is detected
            ' afterwards through Err.Number.
            On Error Resume Next
            ' A missing User value makes ToString fail, so name stays "" and Err.Number becomes
            ' non-zero.
            name = regkey.GetValue("User").ToString
            ' The Key value is read only when the user name ends in "-". Other names leave message
            ' empty.
            If Strings.Right(name, 1) = "-" Then
                message = regkey.GetValue("Key").ToString
            End If
            regkey.Close()
            ' A non-empty name clears Nag. An error from the reads above sets it back to True in
            ' the next test.
            If name.Length Then
                Nag = False
            End If
            If Err.Number Then
                Nag = True
                ' Instant nag if user is missing or registry record changed/damaged/deleted.
            End If
            ' From here on, runtime errors jump to L2 and InitRalveRix returns False.
            On Error GoTo L2
        End If

        regkey = Nothing
        main_key = Nothing

        ' Decoding applies only to names ending in "-". For other names Nag stays as set above.
        If Nag = False Then
            Err.Clear()
            On Error Resume Next
            ' A "-" name with no Key value sets Nag. Err.Clear drops any error left from the
            ' reads.
            If message = "" And Strings.Right(name, 1) = "-" Then
                Nag = True
                Err.Clear() ' still an instant nag if user missing in data file but registry file was wrong.
            Else
                If Strings.Right(name, 1) = "-" Then
                    ' The first 90 characters of message are copied in reverse order into
                    ' reversedkey. Mid past the end of a shorter key yields "".
                    i = 90
                    Do
                        letter = Strings.Mid(message, i, 1)
                        reversedkey = reversedkey & letter
                        i = i - 1
                    Loop Until i < 1
                    i = 1
                    ' Each reversed character goes through arithmetic that depends on its
                    ' position, and the resulting 90 characters form nottrick.
                    Do
                        nottrick = nottrick & Chr(((Asc(Strings.Mid(reversedkey, i, 1)) / (((i + 10) / 48) + 4)) * 3.83)) ' convert obfuscated data into clean data
                        i = (i + 1)
                    Loop Until i > 90
                    ' Nag is set first and cleared only if the registered name occurs anywhere
                    ' inside the decoded text.
                    Nag = True
                    If InStr(nottrick, name) > 0 Then
                        Nag = False
                    End If
                End If
            End If
        End If
        ' The L2 handler is restored after the Resume Next section, whichever branch ran.
        On Error GoTo L2
        ' A registered name is checked against hostgxtm.dll in the system folder, which is read as
        ' plain text.
        If Nag = False Then
            Dim file As FileInfo
            file = New FileInfo(System.Environment.GetFolderPath(SpecialFolder.System) & "\hostgxtm.dll")

            If file.Exists Then
                Dim gxfile As System.IO.StreamReader
                gxfile = System.IO.File.OpenText(System.Environment.GetFolderPath(SpecialFolder.System) & "\hostgxtm.dll")

                ' The name must appear between semicolons. For name "abc-" the file must contain
                ' ";abc-;". The whole file is read into memory for the search.
                If InStr(gxfile.ReadToEnd, ";" & name & ";") > 0 Then
                    Nag = True
                End If

                gxfile.Close()

            End If

        End If

        ' OrigNag keeps the real result. The reinit override below changes only Nag, while OrigNag
        ' still disables the bezel and blocks auto update.
        OrigNag = Nag

        Dim Donation As Boolean = False

        If reinit = True Then
            ' On reinit Nag ends False in every case, and nagcount counts reinits up to 2.
            If nagcount < 2 Then
                nagcount = nagcount + 1
                Nag = False

            End If
            Nag = False
        End If

        If Nag = False Then

            ' Matching is on the trimmed, lowercased name. A listed name sets both Nag and
            ' OrigNag, so the reinit override above does not clear it.
            Select Case LCase(Trim(name))

                Case "653@4713", "3743@8156", "665@5627", "banned01@example.com", "banned02@example.com", _
                     "banned03@example.com", "banned04@example.com", "banned05@example.com", "banned06@example.com", _
                     "banned07@example.com", "banned08@example.com", "banned01@example.com", "banned09@example.com", _
                     "53455345345", "78321973zh345jhg333355", "1111111111", "11111111111", _
                     "banned10@example.com", "banned11@example.com", "banned12@example.com", "banned13@example.com", _
                     "banned14@example.com", "banned15@example.com", "banned16@example.com", "banned17@example.com", _
                     "banned18", "banned19@example.com", "banned02@example.com", "banned20@example.com", _
                     "banned21@example.com", "banned22@example.com", "banned23@example.com", "banned24@example.com", _
                     "banned25@example.com"
                    ' banned registration names
                    Nag = True
                    OrigNag = True

            End Select

        End If

        If Nag = False Then
            ' IsNewReg is set to "a" when the gxreg file is absent from the system folder.
            If System.IO.File.Exists(System.Environment.GetFolderPath(SpecialFolder.System) & "\gxreg") = False Then
                IsNewReg = "a"
            End If

            ' The CheckReg thread starts only on first start, with User holding the registry name.
            ' It is a background thread, so it does not keep the process alive.
            If reinit = False Then ' dont need to check when the ini is being reloaded.
                User = name
                Threadreg = New System.Threading.Thread(AddressOf CheckReg)
                Threadreg.IsBackground = True
                Threadreg.Priority = ThreadPriority.BelowNormal
                Threadreg.Start()
            End If
        End If

        If reinit = False Then
            Log("Running Randomize()")
            ' Seeds the Visual Basic random generator once, on first start only.
            Randomize()
        End If
        ' launch anything at startup
        If reinit = False Then

            If reinit = False Then
                Log("Checking for applications to Launch On Startup")
                ' LaunchOnStart runs minimized and InitRalveRix waits for it to exit.
                ' LaunchOnStartNoWait is started and left running.
                If iniReadString("General", "LaunchOnStart", "") <> "" Then
                    Log("Launching and waiting: " & iniReadString("General", "LaunchOnStart", ""))
                    Shell(iniReadString("General", "LaunchOnStart", ""), AppWinStyle.MinimizedFocus, True)
                End If
                If iniReadString("General", "LaunchOnStartNoWait", "") <> "" Then
                    Log("Launching and not waiting: " & iniReadString("General", "LaunchOnStartNoWait", ""))
                    Shell(iniReadString("General", "LaunchOnStartNoWait", ""), AppWinStyle.MinimizedFocus, False)
                End If
            End If

            Log("Initialising Video/MNG DLL's")
            ' Both video players are initialised only on first start, and a reinit reuses them.
            Functions2.InitializeVideoPlayer() ' init videos
            Functions.InitializeVideoPlayer() ' init mng player
            Log("Running Misc startup tasks")
            BLE.FillColor = 0
            'set brightness and sound volumes
            PublicBytes(0) = 100
            Log("Setting Menu types")
            SetMenuTypes()

        End If

        ' Loading ini file then get it ready for use

        Log("Opening Configuration File")
        ' The alternate file replaces ini before any setting is read, so every later read uses it.
        ' A missing file raises error 1, which the L2 handler turns into a False return.
        If AltConfig <> "" Then
            If System.IO.File.Exists(AltConfig) = True Then
                Log("Using Alternate Config: " & AltConfig)
                ini = New IniReader(AltConfig)
            Else
                Log("ERROR: Alternate Config File not found")
                Err.Raise(1)
            End If
        End If
        ' Cleared after use, so a reinit keeps reading whichever ini is current.
        AltConfig = Nothing

        Log("Getting Configuration Values")


        ' The default "Default - Default" is non-empty, so the theme branch is taken unless THEME
        ' is set to an empty value. When theme.ini does not exist, themeini and themedir keep
        ' their previous values.
        If ini.ReadString("GENERAL", "THEME", "Default - Default") <> "" Then

            If System.IO.File.Exists(Application.StartupPath & "\themes\" & ini.ReadString("GENERAL", "THEME", "") & "\theme.ini") Then

                UsingTheme = True
                ' While CreateVideos runs, the Default theme is used whatever THEME names.
                If CreateVideos = False Then
                    themeini = New IniReader(Application.StartupPath & "\themes\" & ini.ReadString("GENERAL", "THEME", "") & "\theme.ini")
                    Log("Using Theme: " & ini.ReadString("GENERAL", "THEME", ""))
                    Log("Checking for alternate Image Directory for Theme: " & ini.ReadString("GENERAL", "THEME", ""))
                    ' THEMEIMAGES lets a theme take images from another theme. With THEME "Blue"
                    ' and THEMEIMAGES "Red", themedir becomes "\themes\Red\MEDIA\" only if that
                    ' MEDIA folder exists, otherwise "\themes\Blue\MEDIA\".
                    If themeini.ReadString("GENERAL", "THEMEIMAGES", "") <> "" Then
                        If System.IO.Directory.Exists(Application.StartupPath & "\themes\" & themeini.ReadString("GENERAL", "THEMEIMAGES", "") & "\MEDIA") Then
                            Log("Using Images from theme: " & themeini.ReadString("GENERAL", "THEMEIMAGES", "") & "\MEDIA\")
                            themedir = "\themes\" & themeini.ReadString("GENERAL", "THEMEIMAGES", "") & "\MEDIA\"
                        Else
                            themedir = "\themes\" & ini.ReadString("GENERAL", "THEME", "") & "\MEDIA\"
                        End If
                    Else
                        themedir = "\themes\" & ini.ReadString("GENERAL", "THEME", "") & "\MEDIA\"
                    End If
                Else
                    themeini = New IniReader(Application.StartupPath & "\themes\Default - Default\theme.ini")
                    themedir = "\themes\Default - Default\MEDIA\"
                End If
            End If
        End If


        ' Get General settings
        ShowWindowControls = IsON(iniReadString("GENERAL", "AllowWindowResize", "FALSE"))
        EnableStartScreenSaver = IsON(iniReadString("GENERAL", "EnableStartScreenSaver", "True"))

        ' Windowed comes from the INTERNAL value saved on reinit, but only when AllowWindowResize
        ' is on. ArcadeMode and a screen height under 400 can still force it off further down.
        Windowed = IsON(iniReadString("INTERNAL", "WINDOWED", "FALSE"))
        If ShowWindowControls = False Then
            Windowed = False
        End If
        ' Only "yes", "on" and "true" in any letter case turn arcade mode on. Arcade mode also
        ' removes window controls and windowed mode.
        Select Case LCase(iniReadString("GENERAL", "ArcadeMode", ""))
            Case Is = "yes"
                ArcadeMode = True
                ShowWindowControls = False
                Windowed = False
                Log("Arcade Mode is on")
            Case Is = "on"
                ArcadeMode = True
                ShowWindowControls = False
                Windowed = False
                Log("Arcade Mode is on")
            Case Is = "true"
                ArcadeMode = True
                ShowWindowControls = False
                Windowed = False
                Log("Arcade Mode is on")
            Case Else
                ArcadeMode = False
        End Select

        If IsON(iniReadString("GENERAL", "DisplayOnSecondary", "False")) Then
            DisplayOnSecondary = True
            Log("RalveRix will display on Secondary Device")
        Else
            DisplayOnSecondary = False
        End If

        ' An AutoUpdate value of exactly "1" selects the asking variant. DoAutoUpdateAsk is only
        ' set here, never reset.
        DoAutoUpdate = IsON(ini.ReadString("General", "AutoUpdate", "False"))

        If ini.ReadString("General", "AutoUpdate", "") = "1" Then
            DoAutoUpdateAsk = True
            DoAutoUpdate = True
        End If

        ' Automatic update without asking runs only on first start, for an unflagged registration,
        ' with AutoUpdate on and the DATA\AutoUpdate folder present.
        If DoAutoUpdateAsk = False Then
            If reinit = False And OrigNag = False Then
                If IsON(ini.ReadString("General", "AutoUpdate", "False")) = True Then
                    If System.IO.Directory.Exists(Application.StartupPath & "\DATA\AutoUpdate") = True Then
                        Dim aIni As New IniReader(Application.StartupPath & "\DATA\AutoUpdate\Config.ini")
                        ' When Config.ini has Update on and its VERSION equals versionnumber,
                        ' AutoUpdate runs and InitRalveRix returns True at once, skipping the rest
                        ' of startup. A different VERSION does nothing here.
                        If IsON(aIni.ReadString("SETTINGS", "Update", "FALSE")) = True Then
                            If aIni.ReadString("SETTINGS", "VERSION", "") <> versionnumber Then
                            Else
                                AutoUpdate()
                                Return True
                            End If
                        Else
                            ' With Update off, the stored Update and Version values are rewritten
                            ' to False and empty.
                            aIni.Write("SETTINGS", "Update", "False")
                            aIni.Write("SETTINGS", "Version", "")
                        End If
                    End If
                End If
            End If
        End If

        ' hideos.exe starts only for full-screen runs when nohideos is False. On the secondary
        ' display it gets the extra argument "second". The process id is kept in HideOSProcessID.
        If Windowed = False Then
            If nohideos = False Then
                If DisplayOnSecondary = False Then
                    Log("Launching HideOS.exe")
                    HideOSProcessID = (Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34), , False))
                Else
                    Log("Launching HideOS.exe on secondary display")
                    HideOSProcessID = (Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34) & "  second", , False))
                End If
            End If
        End If

        ' The taskbar is hidden only for full screen on the primary display.
        If DisplayOnSecondary = False Then
            If Windowed = False Then
                Log("Hiding Taskbar")
                vol.TaskBar(False)
            End If
        End If

        MediaCenterMode = iniReadInteger("GENERAL", "MediaCenterMode", 0)

        Log("Is Media Center running?")
        ' Only modes 1 and 2 look for ehshell processes here, and this check only logs.
        If (MediaCenterMode = 1) Or (MediaCenterMode = 2) Then
            If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                Log("Media Center is running")
                Dim MP As Process
                MP = Process.GetProcessesByName("ehshell")(0)
            End If
        End If
        Log("Check Media Center Exit/Start Mode")

        Select Case MediaCenterMode
            ' Mode 1 on first start: each ehshell window's placement is stored in MCEWindow, then
            ' a copy with showCmd 6, the Windows minimize command, is applied.
            Case 1

                'Find Explorer Window
                'get placement
                Log("Media Center Mode 1")
                If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                    If reinit = False Then


                        Application.DoEvents()
                        Application.DoEvents()

                        Log("Minimizing Media Center")
                        Dim ret As Integer
                        Dim WinPositionMCE As WINDOWPLACEMENT
                        For Each P As Process In Process.GetProcessesByName("ehshell")

                            ' MCEWindow keeps the window's placement before it is minimized.
                            ret = GetWindowPlacement(P.MainWindowHandle, MCEWindow)

                            ret = GetWindowPlacement(P.MainWindowHandle, WinPositionMCE)
                            WinPositionMCE.showCmd = &H6 ' minimize
                            ret = SetWindowPlacement(P.MainWindowHandle, WinPositionMCE)

                        Next

                        ' The Sleep calls alternate with DoEvents so the form keeps handling
                        ' messages while the minimized windows settle. Together they add several
                        ' seconds to startup.
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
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
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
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
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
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
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Sleep(200)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)
                        Application.DoEvents()
                        Sleep(100)


                    End If
                End If
            ' Mode 2 asks each ehshell process to close its main window and waits about 4.95
            ' seconds per process, while setting MediaCenterClosed.
            Case 2
                Log("Media Center Mode 2")
                If UBound(Process.GetProcessesByName("ehshell")) >= 0 Then
                    For Each P As Process In Process.GetProcessesByName("ehshell")
                        Log("Closing Media Center")
                        P.CloseMainWindow()
                        MediaCenterClosed = True
                        Sleep(4600)
                        Application.DoEvents()
                        Sleep(350)

                    Next

                End If
            ' Any other value is stored as 0, which later makes CheckEhShell False.
            Case Else
                Log("Media Center Mode 0")
                MediaCenterMode = 0
        End Select


        flatstartpage = IsON(iniReadString("GENERAL", "FlatStartPage", "False"))
        NoMAMEOnStartPage = IsON(iniReadString("GENERAL", "NoMAMEOnStartPage", "False"))
        Karaoke1click = IsON(iniReadString("KARAOKE", "MODE", "FALSE"))
        ShowButtons = IsON(iniReadString("GENERAL", "showbuttons", "true"))
        ShowDateTime = IsON(iniReadString("GENERAL", "showdatetime", "true"))
        EnableKaraoke = IsON(iniReadString("Karaoke", "Enabled", "True"))


        Dim languageini As IniReader
        If iniReadString("GENERAL", "Language", "") <> "" Then
            Log("Text/Language: " & iniReadString("GENERAL", "Language", ""))
            ' The language file is config\LANGUAGES\<Language>.ini under the startup folder.
            languageini = New IniReader(Application.StartupPath & "\config\LANGUAGES\" & iniReadString("GENERAL", "Language", "") & ".ini")
        Else
            Log("Text/Language: Custom")
            ' With no Language set, the TEXT section of the main ini itself supplies the strings.
            languageini = New IniReader(ini.Filename)
        End If

        TimeFormat = IsON(iniReadString("GENERAL", "TimeFormat", "True"))

        Log("Applying Language/Text")

        ' Each string falls back to the built-in English text when its key is missing. Key names
        ' do not always match field names, for example ExitApp reads "Exit" and KaraokeStart reads
        ' "karaoketart", so translation files must use the keys exactly as written here.
        LangText.DVDOnDiskStart = languageini.ReadString("TEXT", "DVDOnDiskStart", "DVD's on Hard Disk")
        LangText.DVDOnDiskList = languageini.ReadString("TEXT", "DVDOnDiskList", "DVD's")

        LangText.KaraokAllSongs = languageini.ReadString("TEXT", "KaraokAllSongs", "All Songs")
        LangText.KaraokaMode1Click = languageini.ReadString("TEXT", "KaraokaMode1Click", "Instant Play (Change)")
        LangText.KaraokaModeQueue = languageini.ReadString("TEXT", "KaraokaModeQueue", "Queue Songs (Change)")
        LangText.KaraokePlaylist = languageini.ReadString("TEXT", "KaraokePlaylist", "View/Edit Playlist")
        LangText.KaraokeStartMenu = languageini.ReadString("TEXT", "KaraokeStartMenu", "Start Karaoke")

        LangText.ViewPlaylist = languageini.ReadString("TEXT", "viewplaylist", "View Playlist")

        LangText.RipCD = languageini.ReadString("TEXT", "ripcd", "RipCd")
        LangText.ripthiscd = languageini.ReadString("TEXT", "ripthiscd", "Rip This CD Now")
        LangText.cantrip = languageini.ReadString("TEXT", "cantrip", "- No CD, Invalid CD, or no CDDB data -")

        LangText.About1 = languageini.ReadString("TEXT", "About1", "Windows Emulator Front End and HTPC")
        LangText.About2 = languageini.ReadString("TEXT", "About2", "Written By: ")
        LangText.About3 = languageini.ReadString("TEXT", "About3", "For Latest Version, please visit:")

        LangText.byalbum = languageini.ReadString("TEXT", "byalbum", "By Album")
        LangText.byartist = languageini.ReadString("TEXT", "byartist", "By Artist")
        LangText.bycat = languageini.ReadString("TEXT", "bycat", "By Category")
        LangText.bygenre = languageini.ReadString("TEXT", "bygenre", "By Genre")
        LangText.bymanu = languageini.ReadString("TEXT", "bymanu", "By Manufacturer")
        LangText.byname = languageini.ReadString("TEXT", "byname", "By Name")
        LangText.bysys = languageini.ReadString("TEXT", "bysys", "By System")
        LangText.bytitle = languageini.ReadString("TEXT", "bytitle", "By Title")
        LangText.byyear = languageini.ReadString("TEXT", "byyear", "By Year")

        LangText.selectplaylist = languageini.ReadString("TEXT", "selectplaylist", "Select Playlist")

        LangText.createsnaps = languageini.ReadString("TEXT", "createsnaps", "Create Snaps")

        ' The placeholders [EMULATOR] and [MINUTES] are kept in the text for code elsewhere to
        ' fill in.
        LangText.CreateSnaps1 = languageini.ReadString("TEXT", "CreateSnaps1", "You are about to create snap shots for every game in the [EMULATOR] Games List.")
        LangText.CreateSnaps2 = languageini.ReadString("TEXT", "CreateSnaps2", "You should be aware this is a lengthy process, and your emulator config must be good and able to launch games in the list full screen.")
        LangText.CreateSnaps3 = languageini.ReadString("TEXT", "CreateSnaps3", "With your current settings it is estimated that it will take at least:")
        LangText.CreateSnaps4 = languageini.ReadString("TEXT", "CreateSnaps4", "[MINUTES] Minutes to complete this process if you use a 20 second pause between snaps.")
        LangText.CreateSnaps5 = languageini.ReadString("TEXT", "CreateSnaps5", "You should also be warned that the SNAP shots will be saved in the SNAP Path defined for this emulator, possibly overwriting existing files.")
        LangText.CreateSnaps6 = languageini.ReadString("TEXT", "CreateSnaps6", "This process is not recommended on Windows 98, orelse Windows ME.")
        LangText.CreateSnaps7 = languageini.ReadString("TEXT", "CreateSnaps7", "To exit this process once run HOLD down ESCAPE.")
        LangText.CreateSnaps8 = languageini.ReadString("TEXT", "CreateSnaps8", "Do you want to proceed?")

        LangText.ExitApp = languageini.ReadString("TEXT", "Exit", "Exit RalveRix")
        LangText.HTMLPleaseWait = languageini.ReadString("TEXT", "HTMLPleaseWait", "Please Wait.")
        LangText.IsUpdatingList = languageini.ReadString("TEXT", "IsUpdatingList", "RalveRix is updating the MAME game list:")

        LangText.jukelist = languageini.ReadString("TEXT", "jukelist", "JukeBox")
        LangText.JukeStart = languageini.ReadString("TEXT", "jukestart", "JukeBox")

        LangText.startkaraoke = languageini.ReadString("TEXT", "startkaraoke", "Start Karaoke Player")

        LangText.Karaokelist = languageini.ReadString("TEXT", "karaokelist", "Karaoke")
        LangText.KaraokeStart = languageini.ReadString("TEXT", "karaoketart", "Karaoke")

        LangText.LaaunchingGame = languageini.ReadString("TEXT", "LaaunchingGame", "Launching Game:")
        LangText.laserlist = languageini.ReadString("TEXT", "laserlist", "Laserdisc")
        LangText.Laserstart = languageini.ReadString("TEXT", "laserstart", "Laserdisc Games")

        LangText.logoff = languageini.ReadString("TEXT", "logoff", "Log Off")

        ' The favorites fields read the keys "favlist" and "favstart" rather than names starting
        ' with "mame".
        LangText.mameafavlist = languageini.ReadString("TEXT", "favlist", "Favorites")
        LangText.mameafavstart = languageini.ReadString("TEXT", "favstart", "Favorites")

        LangText.mameVertlist = languageini.ReadString("TEXT", "mamevertlist", "Vertical")
        LangText.mameVertstart = languageini.ReadString("TEXT", "mamevertstart", "MAME Vertical Games")

        LangText.mameHorizlist = languageini.ReadString("TEXT", "mameHorizlist", "Horizontal")
        LangText.mameHorizstart = languageini.ReadString("TEXT", "mameHorizstart", "MAME Horizontal Games")

        LangText.AutoUpdate1 = languageini.ReadString("TEXT", "AutoUpdate1", "New RalveRix Version.")
        LangText.AutoUpdate2 = languageini.ReadString("TEXT", "AutoUpdate2", "Update?")

        LangText.mamealllist = languageini.ReadString("TEXT", "mamealllist", "MAME Games")
        LangText.mameallstart = languageini.ReadString("TEXT", "mameallstart", "All MAME Games")

        LangText.mamecpslist = languageini.ReadString("TEXT", "mamecpslist", "CPS Games")
        LangText.mamecpsstart = languageini.ReadString("TEXT", "mamecpsstart", "CPS Games")

        LangText.mameatarilist = languageini.ReadString("TEXT", "mameatarilist", "Atari Games")
        LangText.mameataristart = languageini.ReadString("TEXT", "mameataristart", "Atari Games")

        LangText.mamegunlist = languageini.ReadString("TEXT", "mamegunlist", "Lightgun")
        LangText.mamegunstart = languageini.ReadString("TEXT", "mamegunstart", "Lightgun Games")

        LangText.mamemodel2list = languageini.ReadString("TEXT", "mamemodel2list", "Model 2")
        LangText.mamemodel2start = languageini.ReadString("TEXT", "mamemodel2start", "Sega Model 2 Games")

        LangText.mamegoldenlist = languageini.ReadString("TEXT", "mamegoldenlist", "Golden")
        LangText.mamegoldenstart = languageini.ReadString("TEXT", "mamegoldenstart", "Golden ERA of Arcade")

        LangText.mameneolist = languageini.ReadString("TEXT", "mameneolist", "Neo-Geo")
        LangText.mameneostart = languageini.ReadString("TEXT", "mameNEostart", "Neo-Geo Games")

        LangText.mamemultilist = languageini.ReadString("TEXT", "mamemultilist", "MAME Multiplay")
        LangText.mamemultistart = languageini.ReadString("TEXT", "mamemultistart", "MAME Multiplayer Games")

        LangText.mamevectorlist = languageini.ReadString("TEXT", "mamevectorlist", "MAME Vector")
        LangText.mamevectorstart = languageini.ReadString("TEXT", "mamevectorstart", "MAME Vector Games")

        LangText.Of = languageini.ReadString("TEXT", "Of", "of")

        LangText.playstationlist = languageini.ReadString("TEXT", "playstationlist", "Playstation")
        LangText.playstationstart = languageini.ReadString("TEXT", "playstationstart", "Playstation")

        LangText.shutdown = languageini.ReadString("TEXT", "shutdown", "Turn Off System")
        LangText.Restart = languageini.ReadString("TEXT", "restart", "Restart System")
        LangText.standby = languageini.ReadString("TEXT", "standby", "Stand By System")

        LangText.Start = languageini.ReadString("TEXT", "Start", "Start..")

        LangText.updatelist = languageini.ReadString("TEXT", "updatelist", "Update List")
        LangText.UpdatingList = languageini.ReadString("TEXT", "UpdatingList", "Updating Game List:")
        LangText.UpdatingPleaseWait = languageini.ReadString("TEXT", "UpdatingPleaseWait", "Please Wait......")

        LangText.videoslist = languageini.ReadString("TEXT", "videoslist", "Videos")
        LangText.videostart = languageini.ReadString("TEXT", "videostart", "Videos")

        ' Reads the same key as the line above, so videostart keeps the same value.
        LangText.videostart = languageini.ReadString("TEXT", "videostart", "Videos")

        LangText.PlayThisGame = languageini.ReadString("TEXT", "PlayThisGame", "Play This Game")
        LangText.Recommended = languageini.ReadString("TEXT", "Recommended", "Recommended Games:")

        LangText.Title = languageini.ReadString("TEXT", "Title", "Title")

        LangText.Flyer = languageini.ReadString("TEXT", "Flyer", "Flyers")
        LangText.Cabinet = languageini.ReadString("TEXT", "Cabinet", "Cabinet")
        LangText.Panel = languageini.ReadString("TEXT", "Panel", "Panel")
        LangText.Box = languageini.ReadString("TEXT", "Box", "Box")
        LangText.Cartridge = languageini.ReadString("TEXT", "Cartridge", "Cartridge")
        LangText.Marquee = languageini.ReadString("TEXT", "Marquee", "Marquee")

        LangText.FavoritesAdd = languageini.ReadString("TEXT", "FavoritesAdd", "Add To Favorites")
        LangText.FavoritesRemove = languageini.ReadString("TEXT", "FavoritesRemove", "Remove From Favorites")
        LangText.NoGamesFound = languageini.ReadString("TEXT", "NoGamesFound", "- No Games Found -")
        LangText.NoMusicFound = languageini.ReadString("TEXT", "NoMusicFound", "- No Music Found -")
        LangText.NoVideosFound = languageini.ReadString("TEXT", "NoVideosFound", "- No Videos Found -")
        LangText.NoArtistsFound = languageini.ReadString("TEXT", "NoArtistsFound", "- No Artists Found -")
        LangText.NoAlbumsFound = languageini.ReadString("TEXT", "NoAlbumsFound", "- No Albums Found -")
        LangText.NoGenresFound = languageini.ReadString("TEXT", "NoGenresFound", "- No Genres Found -")
        LangText.CannotCreateSnaps1 = languageini.ReadString("TEXT", "CannotCreateSnaps1", "Cannot Create Snaps")
        LangText.CannotCreateSnaps2 = languageini.ReadString("TEXT", "CannotCreateSnaps2", "Emulator '[EMULATOR]' Does not have a valid Snap path, so Snaps cannot be created. Setup a valid snap path in the configuration and try again.")
        LangText.ViewControls = languageini.ReadString("TEXT", "ViewControls", "View Controls")
        LangText.allmusic = languageini.ReadString("TEXT", "allmusic", "All Music")
        LangText.ClearCurrentPlaylist = languageini.ReadString("TEXT", "ClearCurrentPlaylist", "Clear Current Playlist")
        LangText.ShufflePlaylist = languageini.ReadString("TEXT", "ShufflePlaylist", "Shuffle Current Playlist")
        LangText.PlayLastGame = languageini.ReadString("TEXT", "PlayLastGame", "Last MAME Game")

        LangText.ViewSlideShow = languageini.ReadString("TEXT", "ViewSlideShow", "View Slideshow")
        LangText.Pictures = languageini.ReadString("TEXT", "Pictures", "Pictures")

        LangText.Radio = languageini.ReadString("TEXT", "Radio", "Radio")

        LangText.NoPicturesFound = languageini.ReadString("TEXT", "NoPicturesFound", "- NO PICTURES FOUND -")
        LangText.NoStationsFound = languageini.ReadString("TEXT", "NoStationsFound", "- NO STATIONS FOUND -")
        LangText.PlayDVD = languageini.ReadString("TEXT", "PlayDVD", "Play DVD")
        LangText.Playing = languageini.ReadString("TEXT", "Playing", "Playing:")
        LangText.Demo = languageini.ReadString("TEXT", "Demo", "Demo:")

        LangText.MAMEOriginal = languageini.ReadString("TEXT", "MAMEOriginal", "MAME Original Games")
        LangText.MAMEOriginalList = languageini.ReadString("TEXT", "MAMEOriginallist", "Originals")
        LangText.MAMEAdult = languageini.ReadString("TEXT", "MAMEAdult", "MAME Adult Games")
        LangText.MAMEAdultList = languageini.ReadString("TEXT", "MAMEAdultlist", "Adult")
        LangText.QueueAll = languageini.ReadString("TEXT", "QueueAll", "Queue All")
        LangText.RandomGame = languageini.ReadString("TEXT", "RandomGame", "Play Random Game")
        LangText.StartControl = languageini.ReadString("TEXT", "StartControl", "Exit/Shutdown")
        LangText.StartEmu = languageini.ReadString("TEXT", "StartEmu", "Emulated Games")
        LangText.StartMAME = languageini.ReadString("TEXT", "StartMAME", "MAME")
        LangText.StartMedia = languageini.ReadString("TEXT", "StartMedia", "Multimedia")
        LangText.Startapps = languageini.ReadString("TEXT", "StartApps", "More Games & Programs")
        LangText.ListControl = languageini.ReadString("TEXT", "ListControl", "Exit")
        LangText.ListEmu = languageini.ReadString("TEXT", "ListEmu", "Games")
        LangText.ListMAME = languageini.ReadString("TEXT", "ListMAME", "MAME")
        LangText.ListMedia = languageini.ReadString("TEXT", "ListMedia", "Media")
        LangText.Listapps = languageini.ReadString("TEXT", "ListApps", "Games & Apps")

        LangText.TimesPlayed = languageini.ReadString("TEXT", "TimesPlayed", "Times Played")
        LangText.LastPlayed = languageini.ReadString("TEXT", "LastPlayed", "Last Played")
        LangText.DeleteFavs = languageini.ReadString("TEXT", "DeleteFavs", "Delete Favorites")
        LangText.Chapter = languageini.ReadString("TEXT", "Chapter", "Chapter")
        LangText.Aspect = languageini.ReadString("TEXT", "Aspect", "Aspect")
        LangText.Aspect0 = languageini.ReadString("TEXT", "Aspect0", "Original Aspect - Not Zoomed")
        LangText.Aspect4 = languageini.ReadString("TEXT", "Aspect4", "Widescreen on 4:3 - Stretched")
        LangText.Aspect3a = languageini.ReadString("TEXT", "Aspect3a", "Widescreen to 4:3 - Zoomed")
        LangText.Aspect3b = languageini.ReadString("TEXT", "Aspect3b", "Letterbox to Widescreen - Zoomed")
        LangText.Aspect1a = languageini.ReadString("TEXT", "Aspect1a", "Widescreen to 4:3 - Shrunk")
        LangText.Aspect1b = languageini.ReadString("TEXT", "Aspect1b", "4:3 to Widescreen - Stretched")
        LangText.Aspect2 = languageini.ReadString("TEXT", "Aspect2", "Original Aspect - Zoomed")
        LangText.Paused = languageini.ReadString("TEXT", "Paused", "Paused")
        LangText.PlayVideo = languageini.ReadString("TEXT", "PlayVideo", "Play Video")
        LangText.ResumeVideo = languageini.ReadString("TEXT", "ResumeVideo", "Resume Video")
        LangText.RestartVideo = languageini.ReadString("TEXT", "RestartVideo", "Restart Video")
        LangText.VideoQueue = languageini.ReadString("TEXT", "VideoQueue", "Play All")
        LangText.News = languageini.ReadString("TEXT", "News", "News")
        LangText.More = languageini.ReadString("TEXT", "More", "More..")
        LangText.NoNewsFound = languageini.ReadString("TEXT", "NoNewsFound", "- NO NEWS FOUND -")
        LangText.Visualize = languageini.ReadString("TEXT", "Visualize", "Visualize")

        LangText.MostPlayed = languageini.ReadString("TEXT", "MostPlayed", "Most Played")
        LangText.MostPlayedList = languageini.ReadString("TEXT", "MostPlayedList", "Most Played")

        LangText.VariousArtists = languageini.ReadString("TEXT", "VariousArtists", "Various Artists")

        LangText.ConfirmDialog1 = languageini.ReadString("TEXT", "ConfirmDialog1", "Select to confirm")
        LangText.ConfirmDialog2 = languageini.ReadString("TEXT", "ConfirmDialog2", "Back to cancel")

        LangText.RemoveGame = languageini.ReadString("TEXT", "RemoveGame", "Remove Game?")

        LangText.LocalDisk = languageini.ReadString("TEXT", "LocalDisk", "Local Disk")
        LangText.SystemDisk = languageini.ReadString("TEXT", "SystemDisk", "System Disk")
        LangText.CDDVD = languageini.ReadString("TEXT", "CDDVD", "CD/DVD Drive")
        LangText.NetworkDrive = languageini.ReadString("TEXT", "NetworkDrive", "Network Drive")
        LangText.RamDisk = languageini.ReadString("TEXT", "RamDisk", "Ram Disk")
        LangText.FloppyDisk = languageini.ReadString("TEXT", "FloppyDisk", "Floppy Disk")
        LangText.RemovableDisk = languageini.ReadString("TEXT", "RemovableDisk", "Removable Disk")
        LangText.UpdateGameList = languageini.ReadString("TEXT", "UpdateGameList", "Update List?")
        LangText.QueueAllRandom = languageini.ReadString("TEXT", "QueueAllRandom", "Play Randomly")

        LangText.ThemePickerList = languageini.ReadString("TEXT", "ThemePickerList", "Theme Picker")
        LangText.ThemePickerStart = languageini.ReadString("TEXT", "ThemePickerStart", "Themes")

        LangText.StartScreenSaver = languageini.ReadString("TEXT", "StartScreenSaver", "StartScreenSaver")

        ' Default key code 76 when ingamevk is not set.
        InGameVK = ini.ReadInteger("GENERAL", "ingamevk", 76)
        ' Each thread info gets LangText only after every text field is filled, so this loop must
        ' stay after the language block.
        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
            GameExtenderThreadinfos(ReusedInt).language = LangText
        Next

        ' Spaces are removed, and a value longer than 2 characters is wrapped in semicolons. For
        ' example "galaga; pacman" becomes ";galaga;pacman;". A value of 2 characters or fewer is
        ' left as it is.
        ExcludedMAMERoms = Replace(ini.ReadString("GENERAL", "ExcludedMAMEROMs", ""), " ", "")

        If Len(ExcludedMAMERoms) > 2 Then
            If Strings.Left(ExcludedMAMERoms, 1) <> ";" Then
                ExcludedMAMERoms = ";" & ExcludedMAMERoms
            End If

            If Strings.Right(ExcludedMAMERoms, 1) <> ";" Then
                ExcludedMAMERoms = ExcludedMAMERoms & ";"
            End If
        End If

        ' anibak can still be switched off below when DisplayBackgroundImage is "snap".
        anibak.Enabled = IsON(iniReadString("GENERAL", "anibak", "False"))
        EnableCustomKeybInput = IsON(iniReadString("GENERAL", "EnableCustomInput", "False"))

        EnableCustomJoyInput = IsON(iniReadString("GENERAL", "EnableCustomJoyInput", "False"))
        EnableThemePicker = IsON(iniReadString("GENERAL", "EnableThemePicker", "True"))


        Dim custominputini As IniReader
        ' custominput.ini is opened even when both custom input options are off.
        custominputini = New IniReader(Application.StartupPath & "\config\custominput.ini")

        If EnableCustomKeybInput = True Then

            ' Custom keyboard codes force KeyboardDirectInput on. The Or test further down then
            ' sets dinput, so the keyboard DirectInput device is created on first start.
            KeyboardDirectInput = True
            Log("Custom Keyboard Input enabled: Getting custom codes")

            ' Each code defaults to 0 when the key is missing from the KEYBOARD section.
            CustomKeyboardInput._Back = custominputini.ReadInteger("KEYBOARD", "Back", 0)
            CustomKeyboardInput._Next = custominputini.ReadInteger("KEYBOARD", "NextTrack", 0)
            CustomKeyboardInput._Previous = custominputini.ReadInteger("KEYBOARD", "PrevTrack", 0)
            CustomKeyboardInput._Select = custominputini.ReadInteger("KEYBOARD", "Select", 0)
            CustomKeyboardInput._Shift1 = custominputini.ReadInteger("KEYBOARD", "Shift1_Paging", 0)
            CustomKeyboardInput._Shift2 = custominputini.ReadInteger("KEYBOARD", "Shift2_Volume", 0)
            CustomKeyboardInput._Home = custominputini.ReadInteger("KEYBOARD", "Home", 0)
            CustomKeyboardInput._Right = custominputini.ReadInteger("KEYBOARD", "Right", 0)
            CustomKeyboardInput._Down = custominputini.ReadInteger("KEYBOARD", "Down", 0)
            CustomKeyboardInput._Left = custominputini.ReadInteger("KEYBOARD", "Left", 0)
            CustomKeyboardInput._Up = custominputini.ReadInteger("KEYBOARD", "Up", 0)

        End If

        If EnableCustomJoyInput = True Then
            Log("Custom Game Device Input enabled: Getting custom codes")

            ' Only six joystick actions are read. The direction and Home codes are keyboard only.
            CustomJoyInput._Back = custominputini.ReadInteger("JOYSTICK", "Back", 0)
            CustomJoyInput._Next = custominputini.ReadInteger("JOYSTICK", "NextTrack", 0)
            CustomJoyInput._Previous = custominputini.ReadInteger("JOYSTICK", "PrevTrack", 0)
            CustomJoyInput._Select = custominputini.ReadInteger("JOYSTICK", "Select", 0)
            CustomJoyInput._Shift1 = custominputini.ReadInteger("JOYSTICK", "Shift1_Paging", 0)
            CustomJoyInput._Shift2 = custominputini.ReadInteger("JOYSTICK", "Shift2_Volume", 0)

        End If

        JoyDevice = iniReadString("General", "JoystickDevice", "")


        If reinit = False Then

            ' create list of directinput codes
            Log("Creating Scancodes.txt (List of DirectInput scan codes)")
            Dim myFile As StreamWriter
            Dim scancodenum As Integer
            Dim k As Microsoft.DirectX.DirectInput.Key
            ' On first start only, config\scancodes.txt is rewritten with every code from 0 to 255
            ' that has a DirectInput Key name.
            myFile = File.CreateText(Application.StartupPath & "\config\scancodes.txt")
            ' Codes 0 to 255 are tried as DirectInput Key values. A code with no Key name
            ' comes back from ToString as its number and is skipped by the IsNumeric test.
            For scancodenum = 0 To 255
                k = scancodenum
                If IsNumeric(k.ToString()) = False Then
                    ' The code is padded to 5 characters before the name, so code 30 is written as
                    ' "30   " followed by the key name.
                    myFile.WriteLine(Strings.Left(scancodenum.ToString & "      ", 5) & k.ToString())
                End If
            Next
            myFile.Flush()
            myFile.Close()
            myFile = Nothing
            k = Nothing
            scancodenum = Nothing
        End If

        advancedGfx = IsON(iniReadString("GENERAL", "AdvancedGFX", "true"))
        ' DontBlitWait switches both DirectDraw flag sets to DoNotWait. Otherwise DrawWait and
        ' DrawFastWait keep their existing values.
        If IsON(ini.ReadString("GENERAL", "DontBlitWait", "FALSE")) Then
            Log("Warning: DirectDraw blitting set to NOT wait")

            DrawWait = Microsoft.DirectX.DirectDraw.DrawFlags.DoNotWait
            DrawFastWait = Microsoft.DirectX.DirectDraw.DrawFastFlags.DoNotWait
        End If

        ' SnapDelay defaults to 1.
        SnapDelay = CInt(iniReadInteger("General", "SnapDelay", 1))
        Log("Snap Delay set to: " & SnapDelay.ToString)

        Log("Get other settings")

        DisableEscape = IsON(iniReadString("GENERAL", "DisableEscape", "FALSE"))
        HideToolbar = iniReadInteger("GENERAL", "HideToolBar", 0)
        EnableAlphaPage = IsON(iniReadString("GENERAL", "EnableAlphaPage", "false"))
        CreateImageOnThread = IsON(iniReadString("GENERAL", "CreateImageOnThread", "true"))
        DisableMAME = IsON(iniReadString("GENERAL", "DisableMAME", "false"))

        ' A standalone DVD run disables MAME whatever the ini says.
        If StandAloneDVD = True Then ' no mame games on standalone dvd menu.
            DisableMAME = True
        End If

        ShowLastGame = IsON(iniReadString("GENERAL", "ShowLastGame", "True")) ' play last mame game

        ' Turning the mouse off also sets HideToolbar to 2, replacing the HideToolBar value read
        ' above.
        If IsON(iniReadString("GENERAL", "DisableMouse", "false")) Then
            DisableMouse = True
            HideToolbar = 2 ' automatically hide taskbar with no mouse
            Log("Mouse Input is disabled")
        Else
            DisableMouse = False
        End If

        ' UseWeb is only ever set True in this method. HTML apps or News being enabled turns it
        ' on, and it is not cleared here when both are off.
        If IsON(iniReadString("HTMLApplications", "UseHTMLApps", "false")) Then
            UseHTMLApps = True
            UseWeb = True
        Else
            UseHTMLApps = False
        End If

        If IsON(iniReadString("News", "Enabled", "True")) Then
            UseWeb = True ' only enable instnet if necessary
        End If

        ShowVector = IsON(iniReadString("GENERAL", "ShowVector", "True"))
        AlphaBlendVideos = IsON(iniReadString("GENERAL", "AlphaBlendVideos", "False"))
        EnableBezel = IsON(iniReadString("GENERAL", "EnableBezel", "True"))

        ' A flagged registration loses the bezel. UsingArcadeVGA below also clears EnableBezel.
        If OrigNag = True Then
            EnableBezel = False
        End If

        ShowNeoGeo = IsON(iniReadString("GENERAL", "ShowNEOGEO", "True"))
        ShowOriginal = IsON(iniReadString("GENERAL", "ShowOriginal", "False"))
        ShowAdult = IsON(iniReadString("GENERAL", "ShowAdult", "False"))

        ShowCPS = IsON(iniReadString("GENERAL", "Showcps", "True"))
        ShowAtari = IsON(iniReadString("GENERAL", "ShowAtari", "True"))
        ShowLightgun = IsON(iniReadString("GENERAL", "ShowLightgun", "True"))
        ShowGolden = IsON(iniReadString("GENERAL", "Showgolden", "True"))
        ShowHorizontal = IsON(iniReadString("GENERAL", "Showhorizontal", "True"))
        ShowVertical = IsON(iniReadString("GENERAL", "Showvertical", "True"))
        ' Each of the values 1, 2 and 3 clears both ShowVertical and ShowHorizontal. 0 or any
        ' other value keeps the two settings read above.
        ShowHorizVert = iniReadInteger("GENERAL", "ShowHorizVert", 0)
        If ShowHorizVert = 1 Then
            ShowVertical = False
            ShowHorizontal = False
        End If
        If ShowHorizVert = 2 Then
            ShowHorizontal = False
            ShowVertical = False
        End If
        If ShowHorizVert = 3 Then
            ShowHorizontal = False
            ShowVertical = False
        End If
        HideDesktop = IsON(ini.ReadString("GENERAL", "HIDEDESKTOP", "TRUE"))

        ' On the secondary display the desktop is never hidden, so no wallpaper backup is taken
        ' below.
        If DisplayOnSecondary = True Then
            HideDesktop = False
        End If

        ' backing up current desktop wallpaper, if hiding desktop.
        If reinit = False Then
            If HideDesktop = True Then
                Log("Desktop set to Hide ICONS and set Background to Black")
                Log("Backing up Registry Wallpaper Settings")
                TileWallpaper = reg.GetValueString(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "TileWallPaper", "")
                Wallpaper = reg.GetValueString(CRegistry.RootKey.HKEY_CURRENT_USER, "Control Panel\desktop\", "WallPaper", "")

            End If
        End If

        HideZinc = IsON(iniReadString("GENERAL", "HideZinc", "False"))
        SnapBestMatch = IsON(iniReadString("GENERAL", "UseSnapBestMatch", "True"))
        If SnapBestMatch = True Then
            Log("Set: Find emulator artwork on best match basis")
        End If

        EnableMediaControls = IsON(iniReadString("GENERAL", "EnableMediaControls", "True"))
        DownloadArt = IsON(iniReadString("GENERAL", "DownloadArt", "True"))
        ' dinput collects every reason to create the keyboard DirectInput device. It is acted on
        ' near the end, on first start only.
        Dim dinput As Boolean = False

        If IsON(iniReadString("GENERAL", "EnableSlikStik", "False")) Then
            EnableSlikStik = True
            Log("SlikStik support enabled")
            dinput = True
        Else
            EnableSlikStik = False
        End If

        ' KeyboardDirectInput may already be True from custom keyboard input, and then it stays on
        ' even when the ini key is off.
        If IsON(iniReadString("GENERAL", "KeyboardDirectInput", "False")) Or _
        KeyboardDirectInput = True Then
            Log("Using DirectInput for keyboard input")
            dinput = True
        Else
            KeyboardDirectInput = False
        End If

        AVIAudio = IsON(iniReadString("GENERAL", "aviaudio", "False"))
        showlistnumbers = IsON(iniReadString("GENERAL", "ShowListNumbers", "False"))

        PicturesEnabled = IsON(iniReadString("PICTURES", "PicturesEnabled", "False"))
        ' Slides default to 7.
        SlideDuration = iniReadInteger("Pictures", "SlideDuration", 7)
        PicturesAlphaBlend = IsON(iniReadString("PICTURES", "UseAlphaBlend", "False"))
        PicturePath = iniReadString("PICTURES", "StartPath", "")
        ' The picture browser starts at the configured StartPath.
        CurPicturePath = PicturePath

        DisplayTitleText = IsON(iniReadString("GENERAL", "DisplayTitleText", "True"))

        FontSizingExtra = iniReadInteger("GENERAL", "FONTSIZE", 0)
        ' Any positive FONTSIZE turns on large fonts. The resolution steps below can also turn
        ' them on.
        If FontSizingExtra > 0 Then
            UseLargeFonts = True
        End If

        DialogTextWhite = IsON(iniReadString("GENERAL", "DialogTextWhite", "False"))
        DisplayTitle = IsON(iniReadString("GENERAL", "DisplayTitle", "True"))

        NoClones = IsON(iniReadString("GENERAL", "NoClones", "False"))
        ' Only the exact text "1" also sets bestclone, in addition to NoClones.
        If iniReadString("GENERAL", "NoClones", "False") = "1" Then
            NoClones = True
            bestclone = True
        End If

        NoAdult = IsON(iniReadString("GENERAL", "NoAdult", "False"))
        NoMahjong = IsON(iniReadString("GENERAL", "NoMahjong", "False"))

        ' Set Defaults for the form
        If reinit = False Then
            Log("Start work for Form")
            ' ResumeLayout(False) runs on first start without forcing an immediate layout pass.
            Me.ResumeLayout(False)
            Log("Getting Original Screen Size")
        End If
        GetScreenSize()

        ' The icon and the loading image come from the resources of ResourcesForm, under the names
        ' "$this.Icon" and "PictureBox1.Image".
        Dim myResources As New ResourceManager(GetType(ResourcesForm))
        Log("Loading ICON")
        Me.Icon = CType(myResources.GetObject("$this.Icon"), System.Drawing.Icon)

        AntiAliasFonts = IsON(iniReadString("GENERAL", "AntiAliasFonts", ""))
        OutlineFonts = IsON(iniReadString("GENERAL", "OutlineFonts", ""))

        If reinit = False Then
            ' The designer controls are built only on first start, and a reinit reuses them.
            Log("Initializing Component")
            InitializeComponent() 'initialise all graphics
        End If

        ' On reinit the playing stream is stopped and released, and currentsong moves on by 2.
        ' When a playlist is set, the saved PlayListPosition overwrites this value later and the
        ' second step near the end adds 2 again.
        If reinit = True Then
            currentsong = currentsong + 2 ' should go to next song after reinitialisation.
            BASS_ChannelStop(mp3stream)
            mp3stream = Nothing
            min = True
        End If

        If reinit = False Then


            Log("Initialising Bass Audio Library")
            ' BASS is initialised once on first start: device 1, 44100 Hz output, no flags,
            ' attached to this form's window handle.
            BASS_Init(1, 44100, 0, Me.Handle.ToInt32, 0)

        End If
        Log("Loading default loading screen")
        PictureBox1.Image = CType(myResources.GetObject("PictureBox1.Image"), System.Drawing.Image)


        ' The configured resolution. DontSwitchRes can replace it below with the original screen
        ' size.
        widthScreen = Int(iniReadString("GENERAL", "XRESOLUTION", "")) ' set higher resolutions here if required
        heightScreen = Int(iniReadString("GENERAL", "YRESOLUTION", ""))

        ' A main ini VERSION of 2 marks a version 2 theme layout. Missing rectangles default to
        ' "0,0,0,0".
        If iniReadInteger("GENERAL", "VERSION", 0) = 2 Then ' if version 2, then get positions of buttons listed in ini
            Log("Version 2 Theme being used. Loading.")
            Log("Loading Button Data")
            ThemePositions.ArrowDown = GetRectFromString(iniReadString("Buttons", "ArrowDown", "0,0,0,0"))
            ThemePositions.ArrowDownPressed = GetRectFromString(iniReadString("Buttons", "ArrowDownPressed", "0,0,0,0"))
            ThemePositions.ArrowUp = GetRectFromString(iniReadString("Buttons", "Arrowup", "0,0,0,0"))
            ThemePositions.ArrowUpPressed = GetRectFromString(iniReadString("Buttons", "ArrowupPressed", "0,0,0,0"))
            ThemePositions.ExitFocus = GetRectFromString(iniReadString("Buttons", "ExitFocus", "0,0,0,0"))
            ThemePositions.ExitNoFocus = GetRectFromString(iniReadString("Buttons", "ExitNoFocus", "0,0,0,0"))
            ThemePositions.ExitSelect = GetRectFromString(iniReadString("Buttons", "ExitSelect", "0,0,0,0"))
            ThemePositions.HomeFocus = GetRectFromString(iniReadString("Buttons", "HomeFocus", "0,0,0,0"))
            ThemePositions.HomeNoFocus = GetRectFromString(iniReadString("Buttons", "HomeNoFocus", "0,0,0,0"))

            Log("Loading Font Data")
            ThemePositions.TitleFontSize = iniReadInteger("GENERAL", "TITLEFONTSIZE", 46)

            Log("Loading Layout Data")
            ThemePositions.Title = GetRectFromString(iniReadString("Layout", "Title", "0,0,0,0"))
            ThemePositions.DateText = GetRectFromString(iniReadString("Layout", "Date", "0,0,0,0"))
            ThemePositions.TimeText = GetRectFromString(iniReadString("Layout", "Time", "0,0,0,0"))
            ThemePositions.List = GetRectFromString(iniReadString("Layout", "List", "0,0,0,0"))
            ThemePositions.SelectLine1 = GetRectFromString(iniReadString("Layout", "SelectLine1", "0,0,0,0"))
            ThemePositions.SelectLine2 = GetRectFromString(iniReadString("Layout", "SelectLine2", "0,0,0,0"))
            ThemePositions.Menu = GetRectFromString(iniReadString("Layout", "menu", "0,0,0,0"))
            ThemePositions.Image = GetRectFromString(iniReadString("Layout", "image", "0,0,0,0"))
            ThemePositions.ListNum = GetRectFromString(iniReadString("Layout", "listnum", "0,0,0,0"))

            Log("Loading Taskbar Data")
            ThemePositions.MCEButtonOver = GetRectFromString(iniReadString("TaskBar", "MCEButtonOver", "0,0,0,0"))
            ThemePositions.MCEButtonDown = GetRectFromString(iniReadString("TaskBar", "MCEButtonDown", "0,0,0,0"))
            ThemePositions.BackButtonOver = GetRectFromString(iniReadString("TaskBar", "BackButtonOver", "0,0,0,0"))
            ThemePositions.BackButtonDown = GetRectFromString(iniReadString("TaskBar", "BackButtonDown", "0,0,0,0"))
            ThemePositions.HelpButtonOver = GetRectFromString(iniReadString("TaskBar", "HelpButtonOver", "0,0,0,0"))
            ThemePositions.HelpButtonDown = GetRectFromString(iniReadString("TaskBar", "HelpButtonDown", "0,0,0,0"))
            ThemePositions.MediaControl = GetRectFromString(iniReadString("TaskBar", "MediaControl", "0,0,0,0"))
            ThemePositions.MediaControlStop = GetRectFromString(iniReadString("TaskBar", "MediaControlStop", "0,0,0,0"))
            ThemePositions.TopBarLeft = GetRectFromString(iniReadString("TaskBar", "TopBarLeft", "0,0,0,0"))
            ThemePositions.TopBarMiddle = GetRectFromString(iniReadString("TaskBar", "TopBarMiddle", "0,0,0,0"))
            ThemePositions.Window = GetRectFromString(iniReadString("TaskBar", "TopBarMiddle", "0,0,0,0"))

            Dim HorizPositionEdits(3) As String

            ' Each X is zero-padded to 5 characters so that the string sort orders numerically,
            ' and "|n" records which part it was. With Menu 40, List 300, HomeFocus 10 and
            ' ExitFocus 600, the sorted order gives HorizPosis(1..4) = 3, 1, 2, 4.
            HorizPositionEdits(0) = Strings.Right("000000000" & ThemePositions.Menu.X.ToString, 5) + "|1"
            HorizPositionEdits(1) = Strings.Right("000000000" & ThemePositions.List.X.ToString, 5) + "|2"
            HorizPositionEdits(2) = Strings.Right("000000000" & ThemePositions.HomeFocus.X.ToString, 5) + "|3"
            HorizPositionEdits(3) = Strings.Right("000000000" & ThemePositions.ExitFocus.X.ToString, 5) + "|4"

            Array.Sort(HorizPositionEdits)

            For ReusedInt = 0 To 3
                Dim temparray() As String = Microsoft.VisualBasic.Split(HorizPositionEdits(ReusedInt), "|")
                HorizPosis(ReusedInt + 1) = temparray(1)
            Next

            IsV2Theme = True

        Else
            IsV2Theme = False
        End If


        ' Any non-zero TransitionType turns on alpha animations, and TransitionType itself is then
        ' stored as 0.
        TransitionType = iniReadInteger("GENERAL", "TransitionType", 0)
        If TransitionType = 0 Then
            Log("Using 2D Animations")
            DoAlphaAni = False
        Else
            Log("Using 3D Alpha Blended Animations. This could be slow")
            DoAlphaAni = True
            TransitionType = 0
        End If


        ' The ini value is doubled. Deadzonex 10 gives 20, while 30 gives 60, which is over 50, so
        ' both axes are reset to 0.
        DeadZoneX = iniReadInteger("GENERAL", "Deadzonex", 0) * 2
        DeadZoneY = iniReadInteger("GENERAL", "Deadzoney", 0) * 2

        If DeadZoneX > 0 Or DeadZoneY > 0 Then
            Log("Using Deadzone")
        End If

        If DeadZoneX < 0 Or DeadZoneY < 0 Or DeadZoneX > 50 Or DeadZoneY > 50 Then
            Log("Error: Invalid Deadzone. Deadzone disabled")
            DeadZoneX = 0 ' out of bounds, so diable deadzone.
            DeadZoneY = 0
        End If

        dontswitchres = IsON(iniReadString("GENERAL", "DontSwitchRes", "False"))

        ' A version 2 theme whose resolution differs from the original screen forces a mode
        ' switch, overriding DontSwitchRes.
        If IsV2Theme = True And (origwidthscreen <> widthScreen Or origheightscreen <> heightScreen) Then
            dontswitchres = False
        End If


        ' With DontSwitchRes the original screen size is kept, so the FONTSIZE branch below
        ' depends on that size.
        If dontswitchres = True Then
            widthScreen = origwidthscreen
            heightScreen = origheightscreen
        End If

        ' For screens taller than 300, FONTSIZE values -3, -2, 2, 3, 4 and 5 pick a multiplier and
        ' anything else gives 1. FONTSIZE 5 gives 1.58, but at 1280 or more wide it is capped to
        ' 1.28.
        If heightScreen > 300 Then
            If FontSizingExtra = 2 Then
                FontMultiply = 1.2
            Else
                If FontSizingExtra = -2 Then
                    FontMultiply = 0.9
                Else
                    If FontSizingExtra = 3 Then
                        FontMultiply = 1.32
                    Else
                        If FontSizingExtra = 4 Then
                            FontMultiply = 1.4
                        Else
                            If FontSizingExtra = 5 Then
                                FontMultiply = 1.58
                            Else
                                If FontSizingExtra = -3 Then
                                    FontMultiply = 0.82
                                Else
                                    FontMultiply = 1
                                End If
                            End If
                        End If
                    End If
                End If

            End If
            If widthScreen > 1279 And FontMultiply > 1.28 Then
                FontMultiply = 1.28
            End If
        Else
            ' Screens 300 high or less use smaller steps. FONTSIZE 5 gives 1.33 here and no cap
            ' applies.
            If FontSizingExtra = 2 Then
                FontMultiply = 1.04
            Else
                If FontSizingExtra = -2 Then
                    FontMultiply = 0.975
                Else
                    If FontSizingExtra = 3 Then
                        FontMultiply = 1.11
                    Else
                        If FontSizingExtra = 4 Then
                            FontMultiply = 1.22
                        Else
                            If FontSizingExtra = 5 Then
                                FontMultiply = 1.33
                            Else
                                If FontSizingExtra = -3 Then
                                    FontMultiply = 0.95
                                Else
                                    FontMultiply = 1
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        End If


        ' Screens under 400 high force arcade mode, overriding both the ini and the saved windowed
        ' state.
        If heightScreen < 400 Then
            ArcadeMode = True
            ShowWindowControls = False
            Windowed = False
        End If

        GameFont = iniReadString("GENERAL", "Font", "Arial")
        Log("Using General Font: " & GameFont)
        TitleFont = iniReadString("GENERAL", "TitleFont", "Arial")
        Log("Using Title Font: " & TitleFont)

        ' The steps add up. A 1600-wide screen adds 4 + 5 + 8 = 17 to FontSizeExtra.
        If widthScreen > 1023 Then
            FontSizeExtra = FontSizeExtra + 4
        End If
        ' Do our own higher resolution fonts
        If widthScreen > 1279 Then
            FontSizeExtra = FontSizeExtra + 5
        End If
        If widthScreen > 1500 Then
            FontSizeExtra = FontSizeExtra + 8
        End If
        If FontSizeExtra > 0 Then
            UseLargeFonts = True
        End If

        If ArcadeMode Then
            AntiAliasFonts = False
        End If

        ' 16-bit colour turns antialiasing off, as arcade mode does.
        If IsON(iniReadString("GENERAL", "Use16BitColour", "False")) Then
            Use16BitColour = True
            AntiAliasFonts = False ' antialising not possible when in 16 bit mode.
        Else
            Use16BitColour = False
        End If

        ' SetSizing runs only after resolution, fonts and colour depth are settled.
        SetSizing()

        ' This equals 256 + plusw whenever that sum is at most widthScreen. Above that, the
        ' result mirrors back: widthScreen minus the excess.
        GameListTextX = Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * 1)

        If Windowed = False Then
            ' Full screen needs at least 632 x 264. Exit Function returns False here, after hideos
            ' and the taskbar change have already happened.
            If widthScreen < 632 OrElse heightScreen < 264 Then
                Log("Resolution is not equal orelse greater than 632 x 264. Exiting")

                Exit Function
            End If
        End If

        DisplayBakSnap = False
        ' "yes", "on" and "true" show the background image. "snap" shows the snap as background
        ' instead and stops anibak.
        Select Case LCase(iniReadString("GENERAL", "DisplayBackgroundImage", ""))
            Case Is = "yes"
                DisplayBackgroundImage = True
            Case Is = "on"
                DisplayBackgroundImage = True
            Case Is = "true"
                DisplayBackgroundImage = True
            Case Else
                DisplayBackgroundImage = False
                If LCase(iniReadString("GENERAL", "DisplayBackgroundImage", "")) = "snap" Then
                    DisplayBakSnap = True
                    anibak.Enabled = False
                End If
        End Select

        If reinit = False Then
            ' start thread for extender.

            If IsON(ini.ReadString("RalveRixTender", "ENABLED", "FALSE")) Then
                gxenabled = True
                Log("Starting GameExtender on: " & ini.ReadString("RalveRixTender", "IPADDRESS", "127.0.0.1") & ":" & ini.ReadString("RalveRixTender", "port", "8383"))
                On Error Resume Next
                If System.IO.File.Exists(Application.StartupPath & "\LOG\Extenderlog.txt") = True Then
                    System.IO.File.Delete(Application.StartupPath & "\LOG\Extenderlog.txt")
                End If
                ' This removes the L2 handler. After this point, until the next On Error GoTo L2,
                ' runtime errors leave InitRalveRix instead of returning False, though explicit
                ' GoTo L2 still works.
                On Error GoTo 0
                LogExtender("Starting GameExtender on: " & ini.ReadString("RalveRixTender", "IPADDRESS", "127.0.0.1") & ":" & ini.ReadString("RalveRixTender", "port", "8383"))
                gxIP = ini.ReadString("RalveRixTender", "IPADDRESS", "127.0.0.1")
                gxPort = ini.ReadInteger("RalveRixTender", "port", 8383)
                ThreadExtender = New System.Threading.Thread(AddressOf GameExtender)
                ThreadExtender.IsBackground = True
                ThreadExtender.Priority = ThreadPriority.BelowNormal
                ThreadExtender.Start()
            End If
        End If


        NoWaitVsync = IsON(iniReadString("GENERAL", "NoWaitVSync", "False"))
        SleepWait = iniReadInteger("General", "Sleep", 0)

        Log("Initialising DirectDraw")

        ' Video creation always runs windowed, so Windowed is forced before DirectDraw is created.
        If CreateVideos = True Then
            Windowed = True
        End If
        InitDirectDraw(False, False, reinit, False, False)

        Dim count As Integer


        ' Unregistered wait screen. It runs on first start only, because a reinit forces Nag
        ' False.
        If Nag = True Then
            ' Each GetAsyncKeyState call clears the key's "pressed since last call" state, so
            ' these passes keep earlier key presses from counting as choices below.
            For count = 1 To WM_INPUT
                ReusedInt = GetAsyncKeyState(count)
            Next
            For count = 1 To WM_INPUT
                ReusedInt = GetAsyncKeyState(count)
            Next
            For count = 1 To WM_INPUT
                ReusedInt = GetAsyncKeyState(count)
            Next
            Application.DoEvents()


            ' 110 passes of 200 ms give about 22 seconds in which key 1 or key 2 can be pressed.
            For count = 1 To 110
                Sleep(200)
                If Donation = True Then
                    Sleep(400)
                End If
                If GetAsyncKeyState(Keys.D1) Then

                    ' Key 1 opens a donation web page, closes the form, restores the desktop if it
                    ' was hidden full screen, and returns True.
                    Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_xclick&business=donate%40shop%2eexample&no_shipping=0&no_note=1&tax=0&currency_code=USD&charset=UTF%2d8&charset=UTF%2d8")
                    If Me.Created Then Me.Close()
                    If Windowed = False Then
                        If HideDesktop = True Then
                            ShowDesktopICONS()
                            RestoreDesktopWallpaper()
                        End If
                    End If
                    Return True
                End If

                If GetAsyncKeyState(Keys.D2) Then
                    ' Key 2 opens an information page and then leaves the same way as key 1.
                    Process.Start("http://www.shop.example/ralverix/tips.htm#benefits") ' nag people to buy/register if they do not register, and activate the advert screen

                    If Me.Created Then Me.Close()
                    If Windowed = False Then
                        If HideDesktop = True Then
                            ShowDesktopICONS()
                            RestoreDesktopWallpaper()
                        End If
                    End If
                    Return True
                End If
                Application.DoEvents()

                ' If the form was closed while waiting, startup stops here with True.
                If Me.Created = False Then
                    Return True
                End If

            Next

            count = Nothing

            Application.DoEvents()

        End If

        ' JukeBoxMode 0 enables the jukebox with the media player and calls EnableWM, 1 enables it
        ' without the media player, and other values turn it off. Standalone DVD turns it off in
        ' every case.
        If StandAloneDVD = False Then
            If iniReadInteger("GENERAL", "JukeBoxMode", 0) = 0 Then
                EnableJukeBox = True
                NoWMP = False
                EnableWM()
            Else
                If iniReadInteger("GENERAL", "JukeBoxMode", 0) = 1 Then
                    EnableJukeBox = True
                    NoWMP = True
                Else
                    EnableJukeBox = False
                    NoWMP = False
                End If
            End If
        Else
            EnableJukeBox = False
            NoWMP = False
        End If

        If IsON(iniReadString("GENERAL", "LoadPlayListThread", "False")) = True Then
            LoadPlayListThread = True
        Else
            LoadPlayListThread = False
        End If

        If IsON(iniReadString("GENERAL", "ShufflePlayLists", "False")) = True Then
            ShufflePlayLists = True
        Else
            ShufflePlayLists = False
        End If

        If DisableMAME = False Then
            mamepath = iniReadString("GENERAL", "MAMEPATH", "")
        End If

        If reinit = False Then
            ' On first start the list type of each background slot from 1 to 7 is marked as not
            ' loaded.
            backs(1).GameListType = -1
            backs(2).GameListType = -1
            backs(3).GameListType = -1
            backs(4).GameListType = -1
            backs(5).GameListType = -1
            backs(6).GameListType = -1
            backs(7).GameListType = -1
        End If

        If DisableMAME = False Then

            ' A single trailing separator is removed and "/" becomes "\", so "C:/MAME/" becomes
            ' "C:\MAME".
            If Strings.Right(mamepath, 1) = "/" OrElse Strings.Right(mamepath, 1) = "\" Then
                mamepath = Microsoft.VisualBasic.Left(mamepath, Len(mamepath) - 1)
            End If

            mamepath = Replace(mamepath, "/", "\")
            Log("MAME Path is: " & mamepath)
            ' A bad MAME or AdvanceMAME path only disables MAME, and startup goes on. Bad Daphne,
            ' Model 2, ZiNc, MAME executable, ROM path or custom emulator settings below jump to
            ' L2 instead and end startup with False. On a host whose paths begin with "/", a
            ' rooted path (now "\...") is taken too.
            If Not (UCase(mamepath) Like "?[:][\]*") AndAlso Not (UCase(mamepath) Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso mamepath Like "[\]*") Then
                Log("Invalid Mame Path: MAME Disabled")
                DisableMAME = True
            End If

            ' The existence test runs even after a pattern failure. Either failure only disables
            ' MAME, so both messages may be logged.
            Dim directoryinfo As DirectoryInfo
            directoryinfo = New DirectoryInfo(mamepath)
            If directoryinfo.Exists = False Then
                Log("Cannot Find MAME Path: MAME Disabled")
                DisableMAME = True
            End If

            ' itm now holds the lowercased UseAdvanceMAME value. Only "true", "on" and "yes"
            ' enable it.
            itm = LCase(iniReadString("GENERAL", "UseAdvanceMAME", ""))
            Select Case itm
                Case Is = "true"
                    UseAdvanceMAME = True
                Case Is = "on"
                    UseAdvanceMAME = True
                Case Is = "yes"
                    UseAdvanceMAME = True
                Case Else
                    UseAdvanceMAME = False
            End Select

            If UseAdvanceMAME Then

                AdvanceMAMEPath = iniReadString("GENERAL", "AdvanceMAMEPATH", "")

                ' AdvanceMAMEPath is normalised in the same way as mamepath. Every failed check
                ' here only sets DisableMAME, and the later checks still run and log.
                If Strings.Right(AdvanceMAMEPath, 1) = "/" OrElse Strings.Right(AdvanceMAMEPath, 1) = "\" Then
                    AdvanceMAMEPath = Microsoft.VisualBasic.Left(AdvanceMAMEPath, Len(AdvanceMAMEPath) - 1)
                End If

                AdvanceMAMEPath = Replace(AdvanceMAMEPath, "/", "\")

                Log("AdvanceMAME Path is: " & AdvanceMAMEPath)

                If Not (UCase(AdvanceMAMEPath) Like "?[:][\]*") AndAlso Not (UCase(AdvanceMAMEPath) Like "[\][\]%[\]%") Then
                    Log("Invalid AdvanceMame Path: MAME Disabled")
                    DisableMAME = True
                End If

                Dim AdvanceMAMEdirectoryinfo As DirectoryInfo
                AdvanceMAMEdirectoryinfo = New DirectoryInfo(AdvanceMAMEPath)

                If AdvanceMAMEdirectoryinfo.Exists = False Then
                    Log("Cannot Find AdvanceMame Path: MAME Disabled")
                    DisableMAME = True
                End If

                AdvanceMAMEEXE = iniReadString("GENERAL", "AdvanceMAMEEXE", "")
                Log("AdvanceMAME EXE file is: " & AdvanceMAMEEXE)

                If Not (AdvanceMAMEEXE Like "*[.]exe") Then
                    Log("Invalid AdvanceMAME Executable: MAME Disabled")
                    DisableMAME = True
                End If

                Dim AdvanceMAMEfileinfo As FileInfo
                AdvanceMAMEfileinfo = New FileInfo(AdvanceMAMEPath & "\" & AdvanceMAMEEXE)
                If AdvanceMAMEfileinfo.Exists = False Then
                    Log("Cannot Find AdvanceMAME executable: MAME Disabled")
                    DisableMAME = True
                End If

                AdvanceMAMEOptions = iniReadString("GENERAL", "AdvanceMAMEOptions", "")
                Log("Use AdvanceMAME on. " & AdvanceMAMEEXE & " will launch games")

            End If
        End If

        ' Unlike MAME, a bad Daphne setting ends startup: each failed check jumps to L2 and
        ' InitRalveRix returns False.
        UseDaphne = IsON(iniReadString("daphne", "Usedaphne", ""))

        If UseDaphne = True Then
            DaphnePath = iniReadString("daphne", "daphnePATH", "")

            If Strings.Right(DaphnePath, 1) = "/" OrElse Strings.Right(DaphnePath, 1) = "\" Then
                DaphnePath = Microsoft.VisualBasic.Left(DaphnePath, Len(DaphnePath) - 1)
            End If

            DaphnePath = Replace(DaphnePath, "/", "\")

            Log("daphne Path is: " & DaphnePath)

            If Not (UCase(DaphnePath) Like "?[:][\]*") AndAlso Not (UCase(DaphnePath) Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphnePath Like "[\]*") Then
                Log("Invalid daphne Path")
                GoTo L2
            End If

            Dim directoryinfo As DirectoryInfo
            directoryinfo = New DirectoryInfo(DaphnePath)
            If directoryinfo.Exists = False Then
                Log("Cannot Find daphne Path")
                GoTo L2
            End If

            DaphneExe = iniReadString("daphne", "daphneEXE", "")
            Log("daphne EXE file is: " & DaphneExe)

            If Not (DaphneExe Like "*[.]exe") Then
                Log("Invalid daphne Executable")
                GoTo L2
            End If

            Dim fileinfo As FileInfo
            fileinfo = New FileInfo(DaphnePath & "\" & DaphneExe)
            If fileinfo.Exists = False Then
                Log("Cannot Find daphne executable")
                GoTo L2
            End If

            DaphneOptions = iniReadString("daphne", "daphneOptions", "")
            Log("Use daphne on. " & DaphneExe & " will launch games")

            ' Artwork folders are optional. "D:\daphne\snap" is kept if it exists, while a
            ' relative "snap" or a missing folder is cleared to "".
            daphnesnap = iniReadString("Daphne", "daphnesnap", "")
            If daphnesnap <> "" Then
                ' Artwork folders must begin with a drive letter and ":\" (or, on a host whose
                ' paths begin with "/", be rooted) and must exist. Otherwise they are cleared
                ' without error.
                If daphnesnap Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso daphnesnap Like "/*") Then
                    If System.IO.Directory.Exists(daphnesnap) Then
                    Else
                        daphnesnap = ""
                    End If
                Else
                    daphnesnap = ""
                End If
            End If


            DaphneFlyer = iniReadString("Daphne", "daphneflyer", "")
            If DaphneFlyer <> "" Then
                If DaphneFlyer Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphneFlyer Like "/*") Then
                    If System.IO.Directory.Exists(DaphneFlyer) Then
                    Else
                        DaphneFlyer = ""
                    End If
                Else
                    DaphneFlyer = ""
                End If
            End If

            DaphneCabinet = iniReadString("Daphne", "daphnecabinet", "")
            If DaphneCabinet <> "" Then
                If DaphneCabinet Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphneCabinet Like "/*") Then
                    If System.IO.Directory.Exists(DaphneCabinet) Then
                    Else
                        DaphneCabinet = ""
                    End If
                Else
                    DaphneCabinet = ""
                End If
            End If


            DaphneTitle = iniReadString("Daphne", "daphnetitle", "")
            If DaphneTitle <> "" Then
                If DaphneTitle Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphneTitle Like "/*") Then
                    If System.IO.Directory.Exists(DaphneTitle) Then
                    Else
                        DaphneTitle = ""
                    End If
                Else
                    DaphneTitle = ""
                End If
            End If


            DaphneMarquee = iniReadString("Daphne", "daphnemarquee", "")
            If DaphneMarquee <> "" Then
                If DaphneMarquee Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphneMarquee Like "/*") Then
                    If System.IO.Directory.Exists(DaphneMarquee) Then
                    Else
                        DaphneMarquee = ""
                    End If
                Else
                    DaphneMarquee = ""
                End If
            End If


            DaphnePanel = iniReadString("Daphne", "daphnepanel", "")
            If DaphnePanel <> "" Then
                If DaphnePanel Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso DaphnePanel Like "/*") Then
                    If System.IO.Directory.Exists(DaphnePanel) Then
                    Else
                        DaphnePanel = ""
                    End If
                Else
                    DaphnePanel = ""
                End If
            End If

        End If

        ' This block is skipped when mamepath or AdvanceMAME failed above, so the Model 2, ZiNc,
        ' executable and ROM checks run only for a usable MAME path.
        If DisableMAME = False Then
            UseModel2 = IsON(iniReadString("GENERAL", "UseModel2", "False"))

            If UseModel2 = True Then

                Model2Path = iniReadString("GENERAL", "model2PATH", "")

                If Strings.Right(Model2Path, 1) = "/" OrElse Strings.Right(Model2Path, 1) = "\" Then
                    Model2Path = Microsoft.VisualBasic.Left(Model2Path, Len(Model2Path) - 1)
                End If

                Model2Path = Replace(Model2Path, "/", "\")

                Log("Model 2 Path Path is: " & Model2Path)

                If Not (UCase(Model2Path) Like "?[:][\]*") AndAlso Not (UCase(Model2Path) Like "[\][\]%[\]%") Then
                    Log("Invalid Model 2 Path")
                    GoTo L2
                End If

                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(Model2Path)
                If directoryinfo.Exists = False Then
                    Log("Cannot Find Model 2 Path")
                    GoTo L2
                End If

                Log("Model 2 EXE file is: emulator.exe")

                Dim fileinfo As FileInfo
                ' Model 2 always uses emulator.exe inside Model2Path, and its absence ends startup
                ' through L2.
                fileinfo = New FileInfo(Model2Path & "\emulator.exe")
                If fileinfo.Exists = False Then
                    Log("Cannot Find Model 2 executable")
                    GoTo L2
                End If

                Log("Use Model 2 on. " & Model2Exe & " will launch Sega Model 2 games")

                Showmodel2 = False
                ' showModel2 is read only once Model 2 passes its checks. Otherwise Showmodel2
                ' keeps its earlier value.
                Showmodel2 = IsON(iniReadString("GENERAL", "showModel2", "False"))

            End If

            UseZinc = IsON(iniReadString("GENERAL", "Usezinc", "False"))

            If UseZinc = True Then

                ZincPath = iniReadString("GENERAL", "ZiNcPATH", "")

                If Strings.Right(ZincPath, 1) = "/" OrElse Strings.Right(ZincPath, 1) = "\" Then
                    ZincPath = Microsoft.VisualBasic.Left(ZincPath, Len(ZincPath) - 1)
                End If

                ZincPath = Replace(ZincPath, "/", "\")

                Log("ZiNc Path is: " & ZincPath)

                If Not (UCase(ZincPath) Like "?[:][\]*") AndAlso Not (UCase(ZincPath) Like "[\][\]%[\]%") Then
                    Log("Invalid ZiNc Path")
                    GoTo L2
                End If

                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(ZincPath)
                If directoryinfo.Exists = False Then
                    Log("Cannot Find ZiNc Path")
                    GoTo L2
                End If

                ZincEXE = iniReadString("GENERAL", "ZiNcEXE", "")
                Log("ZiNc EXE file is: " & ZincEXE)

                If Not (ZincEXE Like "*[.]exe") Then
                    Log("Invalid ZiNc Executable")
                    GoTo L2
                End If

                Dim fileinfo As FileInfo
                fileinfo = New FileInfo(ZincPath & "\" & ZincEXE)
                If fileinfo.Exists = False Then
                    Log("Cannot Find ZiNc executable")
                    GoTo L2
                End If

                ZincOptions = iniReadString("GENERAL", "ZiNcOptions", "")
                Log("Use ZiNc on. " & ZincEXE & " will launch PSX games")

            End If

            ' MAMEEXE must be a bare file name ending in ".exe": "mame.exe" passes, while
            ' "C:\mame\mame.exe" fails the separator test. The file must also exist inside
            ' mamepath.
            mameexe = iniReadString("GENERAL", "MAMEEXE", "")
            Log("MAME EXE file is: " & mameexe)

            If Not (mameexe Like "*[.]exe") Then
                Log("Invalid MAME Executable")
                GoTo L2
            End If

            If mameexe Like "*\*" OrElse mameexe Like "*/*" Then
                Log("MAMEExe setting contains a path, and should only contain the MAME executable file name")
                GoTo L2
            End If

            Dim MAMEfileinfo As FileInfo
            MAMEfileinfo = New FileInfo(mamepath & "\" & mameexe)
            If MAMEfileinfo.Exists = False Then
                Log("Cannot Find Mame.exe")
                GoTo L2
            End If

            rompath = iniReadString("GENERAL", "ROMPATH", "")
            ' Separators are converted before the patterns are tested, so "D:/roms" is checked as
            ' "D:\roms".
            rompath = Replace(rompath, "/", "\")
            ' ROM paths accept "X:\folder", "X:\" and "X:", and on a host whose paths begin with
            ' "/" a rooted path (now "\folder"). They are tested before the trailing separator is
            ' removed, so "D:\" passes and is then shortened to "D:".
            If Not (rompath Like "?[:][\]*") AndAlso Not (rompath Like "?[:][\]") AndAlso Not (rompath Like "?[:]") AndAlso Not (rompath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso rompath Like "[\]*") Then
                Log("Invalid ROM Path: " & rompath)
                GoTo L2
            End If

            If Strings.Right(rompath, 1) = "/" OrElse Strings.Right(rompath, 1) = "\" Then
                rompath = Microsoft.VisualBasic.Left(rompath, Len(rompath) - 1)
            End If


            ' Several paths are separated by ";", for example "D:\roms; E:\more\". Each one is
            ' trimmed, checked against the patterns, stripped of a trailing separator and must
            ' exist, or startup fails through L2.
            If InStr(rompath, ";") > 0 Then ' multiple rom paths
                RomPaths = Microsoft.VisualBasic.Split(rompath, ";")
                ' This loop uses a ReusedInt declared inside the block.
                Dim ReusedInt As Int32
                For ReusedInt = 0 To UBound(RomPaths)

                    RomPaths(ReusedInt) = Trim(RomPaths(ReusedInt))
                    If Not (RomPaths(ReusedInt) Like "?[:][\]*") AndAlso Not (RomPaths(ReusedInt) Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso RomPaths(ReusedInt) Like "[\]*") Then
                        Log("One orelse more ROM paths is Invalid")
                        GoTo L2
                    End If

                    If Strings.Right(RomPaths(ReusedInt), 1) = "/" OrElse Strings.Right(RomPaths(ReusedInt), 1) = "\" Then
                        RomPaths(ReusedInt) = Microsoft.VisualBasic.Left(RomPaths(ReusedInt), Len(RomPaths(ReusedInt)) - 1)
                    End If

                    RomPaths(ReusedInt) = Replace(RomPaths(ReusedInt), "/", "\")

                    If System.IO.Directory.Exists(RomPaths(ReusedInt)) = False Then
                        Log("Cannot find the ROM path: " & RomPaths(ReusedInt))
                        GoTo L2
                    End If

                Next

                Log("ROM Paths are: " & rompath)

            Else ' single rom path

                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(rompath)

                If directoryinfo.Exists = False Then
                    Log("Cannot Find ROM Path")
                    GoTo L2
                End If

                Log("ROM Path is: " & rompath)
            End If

            ' A path that is not absolute is made relative to the startup folder.
            ' "\DATA\catver.ini" and ".\DATA\catver.ini" both become StartupPath &
            ' "\DATA\catver.ini". An empty or missing file only clears catverpath.
            catverpath = iniReadString("GENERAL", "CATVERLOCATION", "")
            If Not (UCase(catverpath) Like "?[:][\]*") AndAlso Not (UCase(catverpath) Like "[\][\]%[\]%") Then
                If catverpath <> "" Then
                    If Microsoft.VisualBasic.Left(catverpath, 1) = "\" Then catverpath = Microsoft.VisualBasic.Mid(catverpath, 2)
                    If Microsoft.VisualBasic.Left(catverpath, 2) = ".\" Then catverpath = Microsoft.VisualBasic.Mid(catverpath, 3)
                    Dim temp As String = catverpath
                    catverpath = Application.StartupPath & "\" & temp
                Else
                    Log("Catver.ini Not Found")
                    catverpath = ""
                End If
            End If

            If catverpath <> "" Then
                Dim file As FileInfo
                file = New FileInfo(catverpath)
                If file.Exists = False Then
                    Log("Catver.ini Not Found")
                    catverpath = ""
                Else
                    Log("Catver.ini is located at: " & catverpath)
                End If
                file = Nothing
            End If

            ' cpenabled can only turn CPEnabled on here. It is turned off below when controls.ini
            ' cannot be found.
            If IsON(iniReadString("GENERAL", "cpenabled", "true")) Then
                CPEnabled = True
            End If

            If CPEnabled = True Then

                CPPath = iniReadString("GENERAL", "cppath", "")
                If Not (UCase(CPPath) Like "?[:][\]*") AndAlso Not (UCase(CPPath) Like "[\][\]%[\]%") Then
                    If CPPath <> "" Then
                        If Microsoft.VisualBasic.Left(CPPath, 1) = "\" Then CPPath = Microsoft.VisualBasic.Mid(CPPath, 2)
                        If Microsoft.VisualBasic.Left(CPPath, 2) = ".\" Then CPPath = Microsoft.VisualBasic.Mid(CPPath, 3)
                        Dim temp As String = CPPath
                        CPPath = Application.StartupPath & "\" & temp
                    Else
                        CPEnabled = False
                        Log("controls.ini Not Found")
                        CPPath = ""
                    End If
                End If

                If CPPath <> "" Then
                    Dim file As FileInfo
                    file = New FileInfo(CPPath)
                    If file.Exists = False Then
                        CPEnabled = False
                        Log("controls.ini Not Found")
                        CPPath = ""
                    Else
                        Log("controls.ini is located at: " & CPPath)
                        ' controlsini is opened only for a file that exists.
                        controlsini = New IniReader(CPPath)
                    End If
                End If

            End If

            ' HistoryLocation, nplayerslocation and InfoLocation use the same rule as catverpath,
            ' with defaults under DATA. A missing file clears the path without failing startup.
            HistoryLocation = iniReadString("GENERAL", "HistoryLocation", "\DATA\history.dat")

            If Not (UCase(HistoryLocation) Like "?[:][\]*") AndAlso Not (UCase(HistoryLocation) Like "[\][\]%[\]%") Then

                If HistoryLocation <> "" Then
                    If Microsoft.VisualBasic.Left(HistoryLocation, 1) = "\" Then HistoryLocation = Microsoft.VisualBasic.Mid(HistoryLocation, 2)
                    If Microsoft.VisualBasic.Left(HistoryLocation, 2) = ".\" Then HistoryLocation = Microsoft.VisualBasic.Mid(HistoryLocation, 3)
                    Dim temp As String = HistoryLocation
                    HistoryLocation = Application.StartupPath & "\" & temp
                Else
                    Log("History.dat Not Found")
                    HistoryLocation = ""
                End If
            End If

            If HistoryLocation <> "" Then
                Dim file As FileInfo
                file = New FileInfo(HistoryLocation)
                If file.Exists = False Then
                    Log("History.Dat Not Found")
                    HistoryLocation = ""
                Else
                    Log("History.dat is located at: " & HistoryLocation)
                End If
                file = Nothing
            End If

            nplayerslocation = iniReadString("GENERAL", "nplayersLocation", "\DATA\nplayers.ini")

            If Not (UCase(nplayerslocation) Like "?[:][\]*") AndAlso Not (UCase(nplayerslocation) Like "[\][\]%[\]%") Then

                If nplayerslocation <> "" Then
                    If Microsoft.VisualBasic.Left(nplayerslocation, 1) = "\" Then nplayerslocation = Microsoft.VisualBasic.Mid(nplayerslocation, 2)
                    If Microsoft.VisualBasic.Left(nplayerslocation, 2) = ".\" Then nplayerslocation = Microsoft.VisualBasic.Mid(nplayerslocation, 3)
                    Dim temp As String = nplayerslocation
                    nplayerslocation = Application.StartupPath & "\" & temp
                Else
                    Log("nplayers.ini Not Found")
                    nplayerslocation = ""
                End If
            End If

            If nplayerslocation <> "" Then
                Dim file As FileInfo
                file = New FileInfo(nplayerslocation)
                If file.Exists = False Then
                    Log("nplayers.ini Not Found")
                    nplayerslocation = ""
                Else
                    Log("nplayers.ini is located at: " & nplayerslocation)
                End If
                file = Nothing
            End If

            InfoLocation = iniReadString("GENERAL", "infoLocation", "\DATA\mameinfo.dat")

            If Not (UCase(InfoLocation) Like "?[:][\]*") AndAlso Not (UCase(InfoLocation) Like "[\][\]%[\]%") Then

                If InfoLocation <> "" Then
                    If Microsoft.VisualBasic.Left(InfoLocation, 1) = "\" Then InfoLocation = Microsoft.VisualBasic.Mid(InfoLocation, 2)
                    If Microsoft.VisualBasic.Left(InfoLocation, 2) = ".\" Then InfoLocation = Microsoft.VisualBasic.Mid(InfoLocation, 3)
                    Dim temp As String = InfoLocation
                    InfoLocation = Application.StartupPath & "\" & temp
                Else
                    Log("MAMEinfo.dat Not Found")
                    InfoLocation = ""
                End If
            End If

            If InfoLocation <> "" Then
                Dim file As FileInfo
                file = New FileInfo(InfoLocation)
                If file.Exists = False Then
                    Log("MAMEinfo.Dat Not Found")
                    InfoLocation = ""
                Else
                    Log("MAMEinfo.dat is located at: " & InfoLocation)
                End If
                file = Nothing
            End If
        End If

        If DisableMAME = False Then
            ' snappath is only read here. Its trailing separator is removed and it is validated
            ' further down, together with the other art paths.
            snappath = iniReadString("GENERAL", "snappath", "")

        End If

        If DisableMAME = False Then
            AVISnapPath = iniReadString("GENERAL", "avisnappath", "")


            flyerpath = iniReadString("GENERAL", "flyerpath", "")
            cabinetpath = iniReadString("GENERAL", "cabinetpath", "")
            TitlePath = iniReadString("GENERAL", "titlepath", "")
            PanelPath = iniReadString("GENERAL", "panelpath", "")
            ICONPath = iniReadString("GENERAL", "iconpath", "")
            marqueepath = iniReadString("GENERAL", "marqueepath", "")
        End If


        Application.DoEvents()

        Dim introsound As Boolean
        introsound = IsON(iniReadString("GENERAL", "PlayIntroSound", ""))

        If reinit = True Then
            introsound = False
        End If

        ' The intro sound plays only on a cold, non-quick first start. A reinit sets quickstart,
        ' so both tests turn it off.
        If quickstart = True Then
            introsound = False
        End If

        ShowGameInfoPage = IsON(iniReadString("GENERAL", "ShowGameInfoPage", "True"))
        ' OrigShowGameInfoPage keeps the configured value.
        OrigShowGameInfoPage = ShowGameInfoPage

        VerifyRoms = IsON(iniReadString("GENERAL", "VerifyRoms", ""))
        EnableRipCD = IsON(iniReadString("GENERAL", "EnableRipCD", "TRUE"))

        ' i restarts at 0 so that the first parsed control lands in ControlTypes(1).
        i = 0
        Dim a As Integer
        'Now get controls template
        If reinit = False Then
            Log("Loading Controls.ini map file")
            Dim myFile As System.IO.StreamReader

            ' Only lines containing both "," and "|" are used. "12,Joystick,P1_JOY|abc" gives
            ' ControlNumber "012", ControlName "Joystick", ControlsINIMatch "P1_JOY" and
            ' ControlsINICode "abc".
            myFile = File.OpenText(Application.StartupPath & "\DATA\controlmap.csv")

            Dim temp() As String = Split(myFile.ReadToEnd(), vbCrLf)


            For a = 0 To UBound(temp)

                If InStr(LCase(temp(a)), ",") > 0 Then
                    If InStr(LCase(temp(a)), "|") > 0 Then

                        i = i + 1
                        Dim temp2() As String = Split(temp(a), ",")

                        ControlTypes(i).ControlNumber = ("0" & temp2(0).ToString)
                        ControlTypes(i).ControlName = LTrim(RTrim(temp2(1)))

                        Dim temp3() As String = Split(temp2(2), "|")
                        ControlTypes(i).ControlsINIMatch = LTrim(RTrim(temp3(0)))

                        ControlTypes(i).ControlsINICode = LTrim(RTrim(temp3(1)))

                    End If

                End If

            Next

            ' The array is cut to the last filled index, so UBound(ControlTypes) equals the number
            ' of parsed lines.
            ReDim Preserve ControlTypes(i)

            myFile.Close()

            myFile = Nothing

            a = Nothing
            i = Nothing
        End If


        Log("Loading Custom Emulators")


        ' Custom emulators use sections Emulator_1 to Emulator_300. Str(7) gives " 7", so removing
        ' the space yields "Emulator_7".
        For a = 1 To 300
            ' Only enabled sections are checked. Any missing or bad StartPageName, TitleText,
            ' RomPath, WorkingPath or Command ends startup through L2 and names the section in the
            ' log.
            If IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Enabled", "False")) = True Then
                Log("Loading Emulator " & Replace(Str(a), " ", "") & ": " & iniReadString("Emulator_" & Replace(Str(a), " ", ""), "StartPageName", ""))
                If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "StartPageName", "") <> "" Then


                    If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "TitleText", "") <> "" Then


                        If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomPath", "") <> "" Then


                            If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "WorkingPath", "") <> "" Then

                                ' RomPath and WorkingPath must start with a drive letter and
                                ' colon, or with "/" on a host whose paths begin so. After "/"
                                ' becomes "\" and "\\" becomes "\", they must name existing folders.
                                If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomPath", "") Like "?:*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomPath", "") Like "/*") Then
                                    If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "WorkingPath", "") Like "?:*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso iniReadString("Emulator_" & Replace(Str(a), " ", ""), "WorkingPath", "") Like "/*") Then

                                        ' The folder checks convert "/" to "\" and collapse "\\"
                                        ' before asking whether the folder exists.
                                        If System.IO.Directory.Exists(Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "WorkingPath", ""), "/", "\"), "\\", "\")) Then
                                            If System.IO.Directory.Exists(Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "ROMPath", ""), "/", "\"), "\\", "\")) Then


                                                If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Command", "") <> "" Then

                                                    ' NumEmus counts every emulator that passes all
                                                    ' checks.
                                                    NumEmus = NumEmus + 1

                                                    If iniReadString("Emulator_" & Replace(Str(a), " ", ""), "OLDatZip", "") <> "" Then
                                                        'load OfflineList DatFiles
                                                        Log("Loading OfflineList Dat File for emulator: " & Replace(Str(a), " ", ""))
                                                        If System.IO.File.Exists(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "OLDatZip", "")) = True Then


                                                            Emulators(a).OLDATZIP = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "OLDatZip", "")
                                                            Dim zipfile As New ZipReader(Emulators(a).OLDATZIP)
                                                            ' The XML entry is named after the zip file.
                                                            ' "C:\dats\nes.zip" is lowercased, cut after the
                                                            ' last "\", and the entry "nes.xml" is looked up.
                                                            zipfile.Seek(Replace(Mid(LCase(Emulators(a).OLDATZIP), InStrRev(LCase(Emulators(a).OLDATZIP), "\") + 1), ".zip", ".xml"))
                                                            Dim Zindex As Byte()
                                                            ' The buffer holds 10,000,000 bytes, but at most
                                                            ' 3,999,999 are read, so only that much of the entry
                                                            ' is written out.
                                                            Zindex = New Byte(9999999) {}
                                                            Dim Zentry As Integer = zipfile.Read(Zindex, 0, 3999999)
                                                            ' The entry is written to ol.xml in the user app
                                                            ' data folder, which is overwritten for each
                                                            ' emulator, and then read back as lowercase text
                                                            ' into OLDATTEXT.
                                                            Dim Zstream As New System.IO.FileStream(Application.UserAppDataPath & "\ol.xml", FileMode.Create)
                                                            Zstream.Write(Zindex, 0, Zentry)
                                                            Zstream.Close()
                                                            Dim olxml As StreamReader
                                                            olxml = New StreamReader(Application.UserAppDataPath & "\ol.xml")
                                                            Emulators(a).OLDATTEXT = LCase(olxml.ReadToEnd)
                                                            olxml.Close()
                                                            Zindex = Nothing
                                                            Zstream = Nothing
                                                            olxml = Nothing
                                                            zipfile.Close()

                                                        Else
                                                            Log("Cannot Find Offline List Dat File")
                                                            Emulators(a).OLDATZIP = ""
                                                        End If
                                                    End If

                                                    ' ExcludedFiles is wrapped in semicolons by the same
                                                    ' rule as ExcludedMAMERoms, but its spaces are kept.
                                                    Emulators(a).ExcludedRoms = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "ExcludedFiles", "")
                                                    If Len(Emulators(a).ExcludedRoms) > 2 Then
                                                        If Strings.Left(Emulators(a).ExcludedRoms, 1) <> ";" Then
                                                            Emulators(a).ExcludedRoms = ";" & Emulators(a).ExcludedRoms
                                                        End If
                                                        If Strings.Right(Emulators(a).ExcludedRoms, 1) <> ";" Then
                                                            Emulators(a).ExcludedRoms = Emulators(a).ExcludedRoms & ";"
                                                        End If
                                                    End If

                                                    Emulators(a).Background = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "CustomBackground", "")
                                                    Emulators(a).StartPageLogo = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "StartPageLogo", "")
                                                    Emulators(a).StartPageName = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "StartPageName", "")
                                                    Emulators(a).AlsoLaunch = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "AlsoLaunch", "")


                                                    Emulators(a).DatabaseNAME = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Database", "")
                                                    Emulators(a).TreatAsApp = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "PCGAME", ""))
                                                    Emulators(a).dset = Nothing
                                                    Emulators(a).Capitals = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Capitals", ""))

                                                    Emulators(a).Command = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Command", "")

                                                    Emulators(a).Debug = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Debug", ""))
                                                    Emulators(a).Enabled = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "Enabled", ""))
                                                    Emulators(a).PlayMusic = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "PlayMusic", ""))
                                                    Emulators(a).MapKeys = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "MapKeys", ""))
                                                    Emulators(a).RemoveBrackets = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RemoveBrackets", ""))
                                                    Emulators(a).ReplaceDash = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "ReplaceDash", ""))
                                                    Emulators(a).ReplaceUnder = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "ReplaceUnder", ""))

                                                    ' RomFilter defaults to "*.*" and WaitBeforeKeys
                                                    ' defaults to 1.
                                                    Emulators(a).RomFilter = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomFilter", "*.*")
                                                    Emulators(a).RomPath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomPath", ""), "/", "\"), "\\", "")
                                                    Emulators(a).RomsInFolders = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "RomsInFolders", ""))
                                                    Emulators(a).SendKeys = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "SendKeys", "")

                                                    Emulators(a).LaunchBefore = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "LaunchBefore", "")
                                                    Emulators(a).LaunchAfter = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "LaunchAfter", "")
                                                    Emulators(a).ShowDesktop = IsON(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "ShowDesktop", ""))

                                                    Emulators(a).SnapPath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "SnapPath", ""), "/", "\"), "\\", "")
                                                    Emulators(a).TitlePath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "TitlePath", ""), "/", "\"), "\\", "")
                                                    Emulators(a).BoxPath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "BoxPath", ""), "/", "\"), "\\", "")
                                                    Emulators(a).CartPath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "CartPath", ""), "/", "\"), "\\", "")
                                                    Emulators(a).MapFile = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "MapFile", ""), "/", "\"), "\\", "")

                                                    Emulators(a).TitleText = iniReadString("Emulator_" & Replace(Str(a), " ", ""), "TitleText", "")
                                                    Emulators(a).WaitBeforeKeys = iniReadInteger("Emulator_" & Replace(Str(a), " ", ""), "WaitBeforeKeys", 1)
                                                    Emulators(a).WorkingPath = Replace(Replace(iniReadString("Emulator_" & Replace(Str(a), " ", ""), "WorkingPath", ""), "/", "\"), "\\", "")

                                                    ' One trailing backslash is removed from each stored
                                                    ' path, so "D:\nes\" becomes "D:\nes".
                                                    If Strings.Right(Emulators(a).RomPath, 1) = "\" Then
                                                        Emulators(a).RomPath = Mid(Emulators(a).RomPath, 1, Len(Emulators(a).RomPath) - 1)
                                                    End If

                                                    If Strings.Right(Emulators(a).WorkingPath, 1) = "\" Then
                                                        Emulators(a).WorkingPath = Mid(Emulators(a).WorkingPath, 1, Len(Emulators(a).WorkingPath) - 1)
                                                    End If

                                                    If Strings.Right(Emulators(a).SnapPath, 1) = "\" Then
                                                        Emulators(a).SnapPath = Mid(Emulators(a).SnapPath, 1, Len(Emulators(a).SnapPath) - 1)
                                                    End If

                                                    If Strings.Right(Emulators(a).TitlePath, 1) = "\" Then
                                                        Emulators(a).TitlePath = Mid(Emulators(a).TitlePath, 1, Len(Emulators(a).TitlePath) - 1)
                                                    End If

                                                    If Strings.Right(Emulators(a).BoxPath, 1) = "\" Then
                                                        Emulators(a).BoxPath = Mid(Emulators(a).BoxPath, 1, Len(Emulators(a).BoxPath) - 1)
                                                    End If

                                                    If Strings.Right(Emulators(a).CartPath, 1) = "\" Then
                                                        Emulators(a).CartPath = Mid(Emulators(a).CartPath, 1, Len(Emulators(a).CartPath) - 1)
                                                    End If
                                                    ' A ".map" extension is dropped in any letter case.
                                                    ' "keys.MAP" becomes "keys", while a name of 4
                                                    ' characters or fewer is kept.
                                                    If Len(Emulators(a).MapFile) > 4 Then
                                                        If LCase(Strings.Right(Emulators(a).MapFile, 4)) = ".map" Then
                                                            Emulators(a).MapFile = (Mid(Emulators(a).MapFile, 1, Len(Emulators(a).MapFile) - 4))
                                                        End If
                                                    End If

                                                Else
                                                    Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": Command= Not Set")
                                                    GoTo L2
                                                End If

                                            Else
                                                Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": ROMPath Does Not Exist")
                                                GoTo L2
                                            End If

                                        Else
                                            Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": WorkingPath Does Not Exist")
                                            GoTo L2
                                        End If
                                    Else
                                        Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": WorkingPath= Invalid")
                                        GoTo L2
                                    End If
                                Else
                                    Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": RomPath is  Invalid")
                                    GoTo L2
                                End If


                            Else
                                Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": WorkingPath= Not Set")
                                GoTo L2
                            End If

                        Else
                            Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": RomPath= Not Set")
                            GoTo L2
                        End If

                    Else
                        Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": TitleText= Not Set")
                        GoTo L2
                    End If

                Else
                    Log("Error: " & "Emulator_" & Replace(Str(a), " ", "") & ": StartPageName= Not Set")
                    GoTo L2
                End If

            End If

        Next

        If DisableMAME = False Then
            gamesfilter = iniReadString("GENERAL", "GamesFilter", "")
            If gamesfilter.ToString <> "" Then Log("Filtering Games containing: " & gamesfilter)

            ' TitleText defaults to "MAME Games".
            titletext = iniReadString("GENERAL", "TitleText", "MAME Games")
            ' Only snappath loses a trailing separator here. The other art paths are tested as
            ' read.
            If Strings.Right(snappath, 1) = "/" OrElse Strings.Right(snappath, 1) = "\" Then
                snappath = Microsoft.VisualBasic.Left(snappath, Len(snappath) - 1)
            End If
            snappath = Replace(snappath, "/", "\")

            ' The snap, AVI snap, flyer, cabinet, title, panel and marquee folders must begin with
            ' a drive letter and ":\" (or, on a host whose paths begin with "/", be rooted), must
            ' not end in ".zip", and must exist. A failure only clears that path.
            If Not (snappath Like "?[:][\]*") AndAlso Not (snappath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso snappath Like "[\/]*") Then
                Log("Snap Path: Not Found")
                snappath = ""
            ElseIf LCase(Strings.Right(snappath, 4)) = ".zip" Then
                Log("Snap path: Not Found")
                snappath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(snappath)
                If directoryinfo.Exists = False Then
                    Log("Snap path: Not Found")
                    snappath = ""
                Else
                    Log("Snap Path is: " & snappath)
                End If
            End If

            ' The separators of AVISnapPath are converted before its test. flyerpath and the paths
            ' after it are tested as read.
            AVISnapPath = Replace(AVISnapPath, "/", "\")
            If Not (AVISnapPath Like "?[:][\]*") AndAlso Not (AVISnapPath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso AVISnapPath Like "[\/]*") Then
                Log("AVI Snap Path: Not Found")
                AVISnapPath = ""
            ElseIf LCase(Strings.Right(AVISnapPath, 4)) = ".zip" Then
                Log("AVI Snap Path: Not Found")
                AVISnapPath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(AVISnapPath)
                If directoryinfo.Exists = False Then
                    Log("AVI Snap Path: Not Found")
                    AVISnapPath = ""
                Else
                    Log("AVI Snap Path is: " & AVISnapPath)
                End If
            End If

            If Not (flyerpath Like "?[:][\]*") AndAlso Not (flyerpath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso flyerpath Like "[\/]*") Then
                Log("Flyer Path: Not Found")
                flyerpath = ""
            ElseIf LCase(Strings.Right(flyerpath, 4)) = ".zip" Then
                Log("Flyer Path: Not Found")
                flyerpath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(flyerpath)
                If directoryinfo.Exists = False Then
                    Log("Flyer Path: Not Found")
                    flyerpath = ""
                Else
                    Log("Flyer Path is: " & flyerpath)
                End If

            End If

            ''''''

            If Not (cabinetpath Like "?[:][\]*") AndAlso Not (cabinetpath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso cabinetpath Like "[\/]*") Then
                Log("Cabinet Path: Not Found")
                cabinetpath = ""
            ElseIf LCase(Strings.Right(cabinetpath, 4)) = ".zip" Then
                Log("Cabinet Path: Not Found")
                cabinetpath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(cabinetpath)
                If directoryinfo.Exists = False Then
                    Log("Cabinet Path: Not Found")
                    cabinetpath = ""
                Else
                    Log("Cabinet Path is: " & cabinetpath)
                End If
            End If

            ''''''

            If Not (TitlePath Like "?[:][\]*") AndAlso Not (TitlePath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso TitlePath Like "[\/]*") Then
                Log("Title Path: Not Found")
                TitlePath = ""
            ElseIf LCase(Strings.Right(TitlePath, 4)) = ".zip" Then
                Log("Title Path: Not Found")
                TitlePath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(TitlePath)
                If directoryinfo.Exists = False Then
                    Log("Title Path: Not Found")
                    TitlePath = ""
                Else
                    Log("Title Path is: " & TitlePath)
                End If
            End If

            ''''''

            If Not (PanelPath Like "?[:][\]*") AndAlso Not (PanelPath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso PanelPath Like "[\/]*") Then
                Log("Panel Path: Not Found")
                PanelPath = ""
            ElseIf LCase(Strings.Right(PanelPath, 4)) = ".zip" Then
                Log("Panel Path: Not Found")
                PanelPath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(PanelPath)
                If directoryinfo.Exists = False Then
                    Log("Panel Path: Not Found")
                    PanelPath = ""
                Else
                    Log("Panel Path is: " & PanelPath)
                End If
            End If

            ''''''

            Log("Panel Path is: " & PanelPath)

            ' The icon path has no ".zip" test. It only needs to pass the pattern and exist.
            If Not (ICONPath Like "?[:][\]*") AndAlso Not (ICONPath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso ICONPath Like "[\/]*") Then
                Log("Icon Path: Not Found")
                ICONPath = ""

            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(ICONPath)
                If directoryinfo.Exists = False Then
                    Log("Icon Path: Not Found")
                    ICONPath = ""

                Else
                    Log("Icon Path is: " & ICONPath)
                End If
            End If

            ''''''

            If Not (marqueepath Like "?[:][\]*") AndAlso Not (marqueepath Like "[\][\]%[\]%") AndAlso Not (IO.Path.DirectorySeparatorChar = "/"c AndAlso marqueepath Like "[\/]*") Then
                Log("Marquee Path: Not Found")
                marqueepath = ""

            ElseIf LCase(Strings.Right(marqueepath, 4)) = ".zip" Then
                Log("Marquee Path: Not Found")
                marqueepath = ""
            Else
                Dim directoryinfo As DirectoryInfo
                directoryinfo = New DirectoryInfo(marqueepath)
                If directoryinfo.Exists = False Then
                    Log("Marquee Path: Not Found")
                    marqueepath = ""

                Else
                    Log("Marquee Path is: " & marqueepath)
                End If
            End If

            ' OnlyWorking and OnlyRoms are read only while MAME is enabled.
            OnlyWorking = IsON(iniReadString("GENERAL", "OnlyWorking", ""))
            OnlyRoms = IsON(iniReadString("GENERAL", "OnlyROMS", ""))
        End If

        ' launch progran start

        Select Case LCase(iniReadString("GENERAL", "StartWait", ""))
            Case Is = "yes"
                StartWait = True
                ' StartWaitCMD ends with a space so it can be put directly in front of a command.
                StartWaitCMD = "START /WAIT "
            Case Is = "on"
                StartWait = True
                StartWaitCMD = "START /WAIT "
            Case Is = "true"
                StartWait = True
                StartWaitCMD = "START /WAIT "
            Case Else
                StartWait = False
                StartWaitCMD = ""
        End Select

        NoGameInfo = IsON(iniReadString("GENERAL", "NoGameInfo", ""))

        ' GameFilter is kept only when it contains ";", and the GameFilterOn switch below can
        ' still clear it.
        If InStr(LCase(iniReadString("GENERAL", "GameFilter", "")), ";") > 0 Then
            GameFilter = iniReadString("GENERAL", "GameFilter", "")
        Else
            GameFilter = ""
        End If

        If InStr(LCase(iniReadString("GENERAL", "DoNotFilterROMS", "")), ";") > 0 Then
            ' "Pacman; Galaga" becomes the entries "pacman" and "galaga". Without a ";" the array
            ' is reset to a single empty entry.
            DoNotFilterROMS = Microsoft.VisualBasic.Split(iniReadString("GENERAL", "DoNotFilterROMS", ""), ";")
            Dim x As Int32
            For x = 0 To UBound(DoNotFilterROMS)
                DoNotFilterROMS(x) = Trim(LCase(DoNotFilterROMS(x)))
            Next
            x = Nothing
        Else
            ReDim DoNotFilterROMS(0)
        End If

        ' The empty "yes", "on" and "true" cases keep GameFilter, and any other value clears it.
        Select Case LCase(iniReadString("GENERAL", "GameFilterOn", ""))
            Case Is = "yes"
            Case Is = "on"
            Case Is = "true"
            Case Else
                GameFilter = ""
        End Select

        ' vga
        If DisableMAME = False Then
            ' if doing interlace line doubling are disabled

            Select Case LCase(iniReadString("GENERAL", "UsingArcadeVGA", ""))
                Case Is = "yes"
                    UsingArcadeVGA = True
                    Log("Using Ultimarc AradeVGA")
                    EnableBezel = False ' only allow one or the other
                Case Is = "on"
                    UsingArcadeVGA = True
                    Log("Using Ultimarc AradeVGA")
                    EnableBezel = False ' only allow one or the other
                Case Is = "true"
                    UsingArcadeVGA = True
                    Log("Using Ultimarc AradeVGA")
                    EnableBezel = False ' only allow one or the other
                Case Else
                    UsingArcadeVGA = False
            End Select

            If UsingArcadeVGA = True Then
                TryToStretchto256 = IsON(iniReadString("GENERAL", "TryToStretchto256", ""))
                UseSharp = IsON(iniReadString("GENERAL", "UseSharp", "True"))


                VectorResX = iniReadInteger("GENERAL", "VectorResX", 0)
                VectorResY = iniReadInteger("GENERAL", "VectorResY", 0)

                ' AlwaysStretch lists resolutions such as "320x240; 256x224". After spaces are
                ' removed, this fills stretchres(0) with 320,240 and stretchres(1) with 256,224.
                ' Entries without an "x" are skipped.
                If InStr(UCase(iniReadString("GENERAL", "AlwaysStretch", "")), "X") > 0 Then
                    Dim temp() As String
                    Dim temp3() As String
                    If InStr(iniReadString("GENERAL", "AlwaysStretch", ""), ";") > 0 Then
                        temp = Microsoft.VisualBasic.Split(Replace(iniReadString("GENERAL", "AlwaysStretch", ""), " ", ""), ";")
                    Else
                        ReDim temp(0)
                        temp(0) = Replace(iniReadString("GENERAL", "AlwaysStretch", ""), " ", "")
                    End If
                    i = 0

                    For a = 0 To UBound(temp)
                        If InStr(LCase(temp(a)), "x") > 0 Then
                            temp3 = Microsoft.VisualBasic.Split(LCase(temp(a)), "x")
                            stretchres(i).x = temp3(0)
                            stretchres(i).y = temp3(1)
                            i = i + 1
                        End If
                    Next
                    temp3 = Nothing
                    temp = Nothing
                End If

                ' any res lower than this (in mame, screen freezes outside a mode x
                StretchResToX = iniReadInteger("GENERAL", "StretchResToX", 640)
                ' If Res is less than 640x288, stretch to this.
                StretchResToy = iniReadInteger("GENERAL", "StretchResToy", 288)

            End If

        End If

        ' end of vga
        MameOptions = iniReadString("GENERAL", "MameOptions", "")

        Log("MAME CMD options: " & MameOptions)

        Log("Attempting to load game list")
        ' The game list is loaded before the saved positions below are read, so they can be
        ' checked against it.
        LoadGameListMemory("", "", "")

        ' Saved list positions are used only when numeric and above 0. Otherwise the current
        ' values stay.
        If IsNumeric(iniReadString("INTERNAL", "GameListTop", "")) Then
            If Val(iniReadString("INTERNAL", "GameListTop", "1")) > 0 Then
                gamelisttop = iniReadString("INTERNAL", "GameListTop", "")
            End If
        End If
        If IsNumeric(iniReadString("INTERNAL", "SelectedGame", "")) Then
            If Val(iniReadString("INTERNAL", "SelectedGame", "1")) > 0 Then
                selectedgame = iniReadString("INTERNAL", "SelectedGame", "")
            End If
        End If
        If IsNumeric(iniReadString("INTERNAL", "GameListType", "")) Then
            If Val(iniReadString("INTERNAL", "GameListType", "0")) > 0 Then
                GameListType = iniReadString("INTERNAL", "GameListType", "0")
            End If
        End If
        If IsNumeric(iniReadString("INTERNAL", "Emulator", "")) Then
            If Val(iniReadString("INTERNAL", "Emulator", "0")) > 0 Then
                CurEmulator = iniReadString("INTERNAL", "Emulator", "0")
            End If
        End If

        SpecialFilter = iniReadString("INTERNAL", "SpecialFilter", "")
        OldSpecialFilter = SpecialFilter
        CatFilter = iniReadString("INTERNAL", "CatFilter", "")
        ManuFilter = iniReadString("INTERNAL", "ManuFilter", "")
        YearFilter = iniReadString("INTERNAL", "YearFilter", "")

        AttractModeAudio = iniReadInteger("General", "AttractModeAudio", 2)
        MAMEAudioMode = iniReadInteger("General", "MAMEAudioMode", 1)

        yearlisttop = iniReadInteger("INTERNAL", "YearListTop", 1)
        manulisttop = iniReadInteger("INTERNAL", "ManuListTop", 1)
        catlisttop = iniReadInteger("INTERNAL", "catListTop", 1)

        yearselectedgame = iniReadInteger("INTERNAL", "Yearselectedgame", 1)
        manuselectedgame = iniReadInteger("INTERNAL", "Manuselectedgame", 1)
        catselectedgame = iniReadInteger("INTERNAL", "catselectedgame", 1)
        nameselectedgame = iniReadInteger("INTERNAL", "NameSelectedGame", 1)


        ROMName = iniReadString("INTERNAL", "ROMName", "")

        romname2 = iniReadString("INTERNAL", "ROMName2", "")

        namelisttop = iniReadInteger("INTERNAL", "NameListTop", 1)

        ' An empty first entry means no games were loaded, so the list resets to type 0 at
        ' position 1 and displaybak is set.
        If gamelist(1).RomName = "" Then
            GameListType = 0
            selectedgame = 1
            gamelisttop = 1
            displaybak = True
        Else
            HorizMenuSelected = 2
        End If

        AllowImperfect = IsON(iniReadString("GENERAL", "AllowImperfect", "True"))

        EnableStartPAge = IsON(iniReadString("GENERAL", "EnableStartPage", "True"))
        HideUpdateList = IsON(iniReadString("GENERAL", "HideUpdateList", "False"))
        If DisableMAME = True Then
            HideUpdateList = True
        End If

        DisableExit = IsON(iniReadString("GENERAL", "DisableExit", "False"))
        HideStandBy = IsON(iniReadString("GENERAL", " HideStandBy", "False"))

        ' CheckEhShell ends True only for MediaCenterMode 2, because every other mode was stored
        ' as 1 or 0 above.
        If IsON(iniReadString("GENERAL", "MediaCenterOpenCheck", "True")) Then
            CheckEhShell = True
            If MediaCenterMode = 1 Or MediaCenterMode = 0 Then
                CheckEhShell = False

            End If
        Else
            CheckEhShell = False
        End If

        DisableRemoveGame = IsON(iniReadString("GENERAL", "DisableRemoveGame", "False"))
        HideShutDown = IsON(iniReadString("GENERAL", "HideShutDown", "False"))
        HideRestart = IsON(iniReadString("GENERAL", "HideRestart", "False"))
        HideLogOff = IsON(iniReadString("GENERAL", "HideLogoff", "False"))


        HideCreateSnaps = IsON(iniReadString("GENERAL", "HideCreateSnaps", "False"))
        EnableFavorites = IsON(iniReadString("GENERAL", "EnableFavorites", "True"))

        ' The menu offset of 8 applies only in arcade mode without large fonts.
        If ArcadeMode = True AndAlso UseLargeFonts = False Then
            minusmenuarcademode = 8
        Else
            minusmenuarcademode = 0
        End If

        ' The back buffer and its Graphics object are created here, after widthScreen and
        ' heightScreen are final.
        bmpback = New Bitmap(widthScreen, heightScreen)
        g2 = Graphics.FromImage(bmpback)

        showstartpagefirst = IsON(iniReadString("GENERAL", "ShowStartPageFirst", "True"))

        ' With the start page on, the Update List entry moves to the start page and is hidden from
        ' the list.
        If HideUpdateList = False AndAlso EnableStartPAge = True AndAlso DisableMAME = False Then
            ShowUpdateOnStartPage = True
            HideUpdateList = True
        End If

        ' Without MAME, the start page is always enabled and shown first.
        If DisableMAME = True Then
            EnableStartPAge = True
            showstartpagefirst = True
        End If

        If DisableMAME = False Then
            ' The help output is rebuilt only when MAMEEXE or MAMEPATH differs, ignoring case,
            ' from the values stored in INTERNAL. The new values are stored before running it.
            If LCase(ini.ReadString("INTERNAL", "MAMEEXE")) = LCase(mameexe) And LCase(ini.ReadString("INTERNAL", "MAMEpath")) = LCase(mamepath) Then

            Else
                'mame has been changed since last run, so regenerate list
                ini.Write("INTERNAL", "MAMEEXE", mameexe)
                ini.Write("INTERNAL", "MAMEPATH", mamepath)
                Dim cmdparam As String

                ' cmd.exe is used when it exists in the system folder, and command.com otherwise.
                If System.IO.File.Exists(GetSystemPath() & "\cmd.exe") = True Then
                    cmdparam = "cmd.exe"
                Else
                    cmdparam = "command.com"
                End If

                Log("Running: " & mameexe & " -help")
                On Error Resume Next
                Err.Clear()
                Dim rm As StreamWriter

                ' For mamepath "C:\MAME" and mame.exe, runit.bat contains "@ECHO OFF", "C:", CD
                ' "C:\MAME" and then mame.exe -help redirected to "C:\MAME\help.txt".
                rm = File.CreateText(Application.StartupPath & "\DATA\runit.bat")
                rm.WriteLine("@ECHO OFF")
                Dim curdrv As String
                If Strings.Left(mamepath, 2) Like "?[:]*" Then
                    rm.WriteLine(Strings.Left(mamepath, 2))
                    curdrv = Strings.Left(mamepath, 2)
                End If
                rm.WriteLine("CD " & Chr(34) & mamepath & Chr(34))
                rm.WriteLine(mameexe & " -help" & " > " & Chr(34) & mamepath & "\help.txt" & Chr(34))
                rm.Flush()
                rm.Close()
                rm = Nothing
                ' execcommand is only written to the log. The batch file is what actually runs.
                Dim execcommand As String = curdrv & " " & mamepath & "\" & mameexe & " -help" & " > " & mamepath & "\help.txt"
                Dim cmd As String = Chr(34) & Application.StartupPath & "\DATA\runit.bat" & Chr(34)

                Log("Running: " & execcommand)
                ' The batch file runs hidden, and InitRalveRix waits for it to finish.
                Shell(cmdparam & " /c " & cmd, AppWinStyle.Hide, True)
                cmd = Nothing
                execcommand = Nothing
                cmdparam = Nothing
                curdrv = Nothing
                If System.IO.File.Exists(mamepath & "\help.txt") Then
                    Dim myFile As System.IO.StreamReader
                    Dim mamehelp As String
                    myFile = File.OpenText(mamepath & "\help.txt")
                    mamehelp = myFile.ReadToEnd()
                    myFile.Close()
                    myFile = Nothing
                    ' The help text is copied to the log line by line, between --BEGIN-- and
                    ' --END--.
                    If InStr(mamehelp, vbCrLf) > 0 Then

                        Dim mamehelpstring() As String = Split(mamehelp, vbCrLf)
                        Log("")
                        Log("Now Outputing " & mameexe & " - Help")
                        Log("")
                        Log("")
                        Log("--BEGIN--")

                        For a = 0 To UBound(mamehelpstring)
                            Log(mamehelpstring(a))
                        Next
                        mamehelpstring = Nothing

                        Log("--END--")
                        Log("")
                        Log("")


                    End If
                Else
                    ' Under Resume Next, this raise only sets Err.Number, which the test below
                    ' logs.
                    Err.Raise(5)
                End If

            End If

            If Err.Number Then
                Log("ERROR while doing: " & mameexe & " - help")
            End If
            ' From here on, only explicit GoTo L2 statements reach L2, except inside the
            ' CreateVideos passes, which set the handler again.
            On Error GoTo 0
            Err.Clear()
        End If


        ' Video creation mode: after confirmation it records gameplay for the games, then closes
        ' the form and returns True without finishing the normal startup.
        If CreateVideos = True And Me.Created = True Then
            Application.DoEvents()
            Dim v1msgbox As MsgBoxResult
            v1msgbox = MsgBox("You are about to create videos for every MAME Parent ROM game you have. " & _
            "Before you continue you should be aware that this process can take upto 2 days to run for an entire MAME set, and upto 20GB hard disk space is required. " & _
            "You should also be aware that this only works with MAME .99 U7 above. MNG files will be saved to: " & vbCrLf & AVISnapPath _
            & vbCrLf & vbCrLf & "You should not touch your PC while this process is running. However to exit once running hold down the escape key." _
            & vbCrLf & vbCrLf & "Are you sure you want to continue?", MsgBoxStyle.OkCancel, "Create Videos for every MAME game")

            If v1msgbox = MsgBoxResult.Ok Then
                If DisableMAME = True Or AVISnapPath = "" Then
                    MsgBox("Unable to createVideos, check MAME paths, and AVI Snap Paths", MsgBoxStyle.Exclamation, "Unable to Create Videos")
                Else

                    If gamelistmemory(1).GameName = "" Then
                        MsgBox("Unable to createVideos, no games list", MsgBoxStyle.Exclamation, "Unable to Create Videos")
                    Else
                        ScreenSaver.Enabled = False
                        ClearGameList()

                        LoadGamelist("", "", "", True)

                        ' First pass: parent games only, skipping any game that already has a .mng
                        ' or .avi in AVISnapPath or a .mng in mamepath. The pass stops at the
                        ' first empty entry.
                        For a = 1 To UBound(gamelist)
                            selectedgame = a
                            If gamelist(a).RomName = "" Then
                                Exit For
                            End If

                            If System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng") = False And System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".avi") = False And System.IO.File.Exists(mamepath & "\" & gamelist(selectedgame).RomName & ".mng") = False Then


                                If gamelist(selectedgame).CloneOf = "" Then


                                    LaunchSelectedMAMEGame()
                                    On Error Resume Next
                                    ' The recording is moved from mamepath to AVISnapPath. Copy
                                    ' and delete errors are ignored.
                                    System.IO.File.Copy(mamepath & "\" & gamelist(selectedgame).RomName & ".mng", _
                                        AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng")
                                    System.IO.File.Delete(mamepath & "\" & gamelist(selectedgame).RomName & ".mng")
                                    ' The handler is set to L2 again, so a failing launch ends
                                    ' InitRalveRix with False.
                                    On Error GoTo L2

                                    ' Holding Escape after a game ends the pass.
                                    If GetAsyncKeyState(Keys.Escape) Then
                                        Exit For
                                    End If
                                End If

                            End If
                        Next

                        Dim setClone As Boolean
                        setClone = False

                        ' Second pass: games still without a video are recorded if they are
                        ' parents, or clones whose parent also has no video.
                        For a = 1 To UBound(gamelist)
                            selectedgame = a

                            If gamelist(a).RomName = "" Then
                                Exit For
                            End If


                            setClone = False


                            If System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng") = False And System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".avi") = False And System.IO.File.Exists(mamepath & "\" & gamelist(selectedgame).RomName & ".mng") = False Then


                                If gamelist(selectedgame).CloneOf <> "" Then

                                    If System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".mng") = False And System.IO.File.Exists(AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".avi") = False And System.IO.File.Exists(mamepath & "\" & gamelist(selectedgame).CloneOf & ".mng") = False Then

                                        setClone = True

                                    End If
                                Else
                                    setClone = True
                                End If

                                If setClone = True Then
                                    LaunchSelectedMAMEGame()
                                    On Error Resume Next
                                    System.IO.File.Copy(mamepath & "\" & gamelist(selectedgame).RomName & ".mng", _
                                        AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng")
                                    System.IO.File.Delete(mamepath & "\" & gamelist(selectedgame).RomName & ".mng")
                                    On Error GoTo L2

                                    If GetAsyncKeyState(Keys.Escape) Then
                                        Exit For
                                    End If

                                End If

                            End If

                        Next


                    End If

                End If


            End If

            If Me.Created Then Me.Close()

            Return True

        End If

        Dim skiphe As Boolean = False

        ' "yes", "on" and "true" skip the intro. The logo jumps to its final place: after a reinit
        ' reset, LogoX -148 becomes -34.
        Select Case LCase(iniReadString("GENERAL", "SkipIntro", ""))
            Case Is = "yes"
                gamestage = 5
                hsc = 0
                showlogowait = 5000
                LogoX = LogoX + 114
                LogoY = LogoY + 114
                LogoTrans = 5
                skiphe = True

            Case Is = "on"
                gamestage = 5
                hsc = 0
                showlogowait = 5000
                LogoX = LogoX + 114
                LogoY = LogoY + 114
                LogoTrans = 5
                skiphe = True

            Case Is = "true"
                gamestage = 5
                hsc = 0
                showlogowait = 5000
                LogoX = LogoX + 114
                LogoY = LogoY + 114
                LogoTrans = 5
                skiphe = True

        End Select

        Log("Loading last used Game List")

        If EnableStartPAge = False Then
            SpecialFilter = ""
        End If

        ' And binds tighter than OrElse, so the test is (start page enabled And shown first)
        ' OrElse reinit. A reinit therefore always returns to the start page.
        If EnableStartPAge = True And showstartpagefirst = True OrElse reinit = True Then
            SpecialFilter = ""
            GameListType = 8
            GameListTypeOld = 8
            ' The start page is built here only for skipped intros, quickstart or reinit. In every
            ' case the start background is selected.
            If skiphe = True OrElse quickstart = True OrElse reinit = True Then
                Log("Loading Start Page")
                loadstartpage(0)
                GameListTypedone = True
                If advancedGfx = True Then
                    surfacebak = startsurfacebak
                End If
                curBak = BakSelected.Start
            End If
            curBak = BakSelected.Start
            If advancedGfx = True Then
                surfacebak = startsurfacebak
            End If
        Else
            ' Restores the list type saved in INTERNAL by calling the matching loader and choosing
            ' its background.
            Select Case GameListType

                Case 1 'cat
                    LoadcatList()
                    curBak = BakSelected.bak

                Case 2 'gamelist
                    LoadGamelist("", "", CatFilter, False)
                    curBak = BakSelected.bak

                Case 3 'manu
                    LoadManuList()
                    curBak = BakSelected.bak

                Case 4 'gamelist
                    LoadGamelist("", ManuFilter, "", False)
                    curBak = BakSelected.bak

                Case 5 'year
                    LoadYearList()
                    curBak = BakSelected.bak

                Case 6
                    LoadGamelist(YearFilter, "", "", False)
                    curBak = BakSelected.bak

                Case 7
                    LoadGameInfo(ROMName, False)
                    curBak = BakSelected.bak

                Case 9
                    LoadDaphne()
                    curBak = BakSelected.daphne

                Case 10 ' jukebox
                    LoadJukeBoxInit("", "", "")
                    curBak = BakSelected.juke

                Case 11
                    LoadJukeBoxByType(0)
                    curBak = BakSelected.juke

                Case 12
                    LoadJukeBoxByType(1)
                    curBak = BakSelected.juke

                Case 13
                    LoadJukeBoxByType(2)
                    curBak = BakSelected.juke

                Case 14 'cat
                    LoadJukeBoxInit("", "", CatFilter)
                    curBak = BakSelected.bak

                Case 15
                    LoadJukeBoxInit("", ManuFilter, "")
                    curBak = BakSelected.bak

                Case 16
                    LoadJukeBoxInit(YearFilter, "", "")
                    curBak = BakSelected.juke

                Case 20
                    LoadEmu(CurEmulator, "", "", "")
                    curBak = BakSelected.emu

                Case 8

                    ' Saved type 8 with the start page disabled falls back to the plain game list
                    ' at position 1.
                    If EnableStartPAge = True Then
                        SpecialFilter = ""
                        loadstartpage(0)

                        If advancedGfx = True Then
                            surfacebak = startsurfacebak
                        End If
                        curBak = BakSelected.Start
                    Else
                        ' start page disabled, so show last loaded list
                        SpecialFilter = ""
                        GameListType = 0
                        LoadGamelist("", "", "", False)
                        gamelisttop = 1
                        selectedgame = 1
                        curBak = BakSelected.bak

                    End If

                Case Else
                    GameListType = 0
                    LoadGamelist("", "", "", False)
                    curBak = BakSelected.bak

            End Select


            ' If the restored list turns out empty, the plain game list is loaded instead.
            If gamelist(1).RomName = "" Then
                LoadGamelist("", "", "", False)
                GameListType = 0
                curBak = BakSelected.bak
            End If


            ' Still no games: a single placeholder entry with the NoGamesFound text is shown.
            If gamelist(1).GameName = "" Then
                gamelist(1).GameName = LangText.NoGamesFound
                gamelist(1).RomName = ""
                maxgames = 1
                selectedgame = 1
                gamelisttop = 1
            End If
        End If

        ' Saved positions outside the list or below 1 reset to 1, for each list kind separately.
        If UBound(gamelist) < selectedgame OrElse UBound(gamelist) < gamelisttop Then
            gamelisttop = 1
            selectedgame = 1
        End If


        If selectedgame < 1 Or gamelisttop < 1 Then
            gamelisttop = 1
            selectedgame = 1
        End If

        If yearselectedgame < 1 Or yearlisttop < 1 Then
            yearlisttop = 1
            yearselectedgame = 1
        End If

        If manuselectedgame < 1 Or manulisttop < 1 Then
            manulisttop = 1
            manuselectedgame = 1
        End If

        If catselectedgame < 1 Or catlisttop < 1 Then
            catlisttop = 1
            catselectedgame = 1
        End If

        If nameselectedgame < 1 Or namelisttop < 1 Then
            namelisttop = 1
            nameselectedgame = 1
        End If

        ' The current emulator and list type become the "old" values, so a later change can be
        ' detected.
        EmulatorOld = CurEmulator
        GameListTypeOld = GameListType

        ' end reinit code
        If EnableStartPAge = True And showstartpagefirst = True And skiphe = False And quickstart = False Then

        Else
            oldoldgamelist = GameListType
        End If

        currentmenuitemrect.X = 0

        ' quickstart gives the same logo state as SkipIntro, unless SkipIntro already applied it.
        If quickstart = True And skiphe = False Then
            gamestage = 5
            hsc = 0
            showlogowait = 5000
            LogoX = LogoX + 114
            LogoY = LogoY + 114
            LogoTrans = 5
        End If


        If IsNumeric(iniReadString("GENERAL", "MusicVolume", "")) Then
            MusicVolume = Val(iniReadString("GENERAL", "MusicVolume", ""))
            ' Only a MusicVolume from 0 to 100 continues. Then fade is set to 1 and the global
            ' stream volume starts at 0.
            If MusicVolume < 0 Or MusicVolume > 100 Then
            Else


                fade = 1
                Log("Setting Music Volume")
                BASS_SetConfig(BassConfigOptions.BASS_CONFIG_GVOL_STREAM, 0)
            End If
        End If

        If IsNumeric(iniReadString("General", "SnapBrightness", "")) Then
            ' A value from 0 to 255 is used, and anything else, or a non-numeric value, gives 100.
            If Val(Int((iniReadString("General", "SnapBrightness", "")))) >= 0 And Val(Int((iniReadString("General", "SnapBrightness", "")))) <= 255 Then
                SnapBrightness = iniReadString("General", "SnapBrightness", "")
            Else
                SnapBrightness = 100
            End If
        Else
            SnapBrightness = 100
        End If


        MusicPlayListFile = iniReadString("GENERAL", "MusicPlayList", "")
        MusicPlayListFile2 = MusicPlayListFile
        If MusicPlayListFile <> "" Then ' bgmusic is on
            ' The background playlist applies when the jukebox is off, or when it runs without the
            ' media player. It is loaded here only when NoWMP is False.
            If EnableJukeBox = False OrElse (NoWMP = True And EnableJukeBox = True) Then
                ' A relative name is resolved against the startup folder, like catverpath. A path
                ' starting with "/" counts as absolute.
                If Not (UCase(MusicPlayListFile) Like "?[:][\]*") AndAlso Not (UCase(MusicPlayListFile) Like "[\][\]%[\]%") AndAlso Not (MusicPlayListFile Like "/*") Then
                    If Microsoft.VisualBasic.Left(MusicPlayListFile, 1) = "\" Then MusicPlayListFile = Microsoft.VisualBasic.Mid(MusicPlayListFile, 2)
                    If Microsoft.VisualBasic.Left(MusicPlayListFile, 2) = ".\" Then MusicPlayListFile = Microsoft.VisualBasic.Mid(MusicPlayListFile, 3)
                    Dim temp As String = MusicPlayListFile
                    MusicPlayListFile = Application.StartupPath & "\" & temp
                End If
                Dim file As FileInfo
                file = New FileInfo(MusicPlayListFile)

                ' The playlist may be a file or a folder. If neither exists, it is cleared and
                ' TimerPlayList stays off.
                If file.Exists = False AndAlso Not System.IO.Directory.Exists(MusicPlayListFile) Then
                    MusicPlayListFile = ""
                    Log("Cannot Load Play List. Check Path and filename")
                Else
                    If NoWMP = False Then
                        Log("Loading Music Play List")

                        If System.IO.Directory.Exists(MusicPlayListFile) Then
                            Log("Loading Playlist Directory")
                            LoadPlayListDir()
                        Else
                            Log("Loading Playlist File")
                            LoadPlayList()
                        End If
                    End If
                End If
                file = Nothing
            End If
        End If

        ' The saved radio station plays only with the radio enabled and both INTERNAL values
        ' present. Otherwise the jukebox may load instead.
        If IsON(iniReadString("General", "LoadPlayListAtStartup", "false")) Then
            If IsON(iniReadString("Radio", "RadioEnabled", "false")) Then
                If iniReadString("Internal", "CurrentStationURL", "") <> "" Then
                    If iniReadString("Internal", "CurrentStation", "") <> "" Then
                        currentstation = iniReadString("Internal", "CurrentStation", "")
                        currentstationurl = iniReadString("Internal", "CurrentStationURL", "")


                        Log("Playing Station: " & currentstationurl)
                        If reinit = False Then
                            StartPleaseWaitAni()
                        End If
                        PlayStation(currentstationurl, False)

                    End If
                End If
            End If


            If EnableJukeBox = True Then
                ' The thread load is used only when no station was started. The thread runs above
                ' normal priority in the background.
                If LoadPlayListThread = True AndAlso currentstation = "" Then
                    Log("Loading music on thread")
                    ThreadLoadWMP = New System.Threading.Thread(AddressOf ThreadLoadWMPPlaylist)
                    ThreadLoadWMP.Priority = ThreadPriority.AboveNormal

                    ThreadLoadWMP.IsBackground = True

                    ThreadLoadWMP.Start()
                    Application.DoEvents()
                    Application.DoEvents()
                Else
                    Log("Loading music")

                    If reinit = False And currentstation = "" Then
                        StartPleaseWaitAni()
                    End If

                    LoadWMPPlayList(True, False, False)

                    ' A named jukebox playlist other than the all-music text is loaded after the
                    ' full library.
                    If iniReadString("GENERAL", "JukeboxPlayList", "") <> "" AndAlso LCase(iniReadString("GENERAL", "JukeboxPlayList", "")) <> LCase(LangText.allmusic) Then
                        LoadWMPPlayList(False, False, False)
                    End If

                End If
            End If

        Else
            ' Without LoadPlayListAtStartup, the jukebox starts with no playlist and is marked as
            ' not loaded.
            If EnableJukeBox = True Then
                MusicPlayListFile = ""
                JukeBoxLoaded = False
            End If
            LoadPlayListThread = False ' loading of playlist at index page or page 9 should not be needed
        End If


        If MusicPlayListFile <> "" Then
            If IsNumeric(iniReadString("INTERNAL", "PlayListPosition", "")) Then
                ' On reinit this restores the position saved at the start. With the second step
                ' below, the playing song ends 2 past that saved position.
                currentsong = Val(iniReadString("INTERNAL", "PlayListPosition", ""))
            End If
        End If

        ' The mouse position is recorded now, so later movement can be measured from here.
        OldMousePosx = System.Windows.Forms.Cursor.Position.X
        OldMousePosY = System.Windows.Forms.Cursor.Position.Y
        SoundOn = IsON(iniReadString("General", "EnableSound", "True"))
        If SoundOn = True Then
            Log("Creating DirectSound Device")
        Else
            Log("Sound Disabled")
        End If

        If reinit = False Then
            ' DirectSound is created only on first start, and SoundOn only changes the log message
            ' here.
            InitDsound()
        End If


        If ICONPath <> "" Then
            Log("Creating ICONS")
            ' Icons are created only when ICONPath survived the checks above.
            CreateICONS(False, False)
        End If

        If reinit = False Then
            If IsON(iniReadString("GENERAL", "EnableJoystick", "FALSE")) Then
                Log("Initialising DirectInput for Gamepad support")
                ' A failed DirectInput start leaves the joystick off.
                If joy.InitDirectInput() = False Then
                    EnableJoystick = False
                Else
                    EnableJoystick = True
                End If

            Else
                EnableJoystick = False
                Log("Gamepad/Joystick disabled")
            End If
            ' The keyboard device is created for SlikStik or keyboard DirectInput, on first start
            ' only.
            If dinput = True Then
                Log("Initialising DirectInput for Keyboard support")
                keyboard.InitDirectInput()
                KeyboardDirectInput = True
            End If
        End If

        If quickstart = False Then
            ' When StartupVideo is unset, the literal default path is tested. A matching file
            ' plays on a non-reinit run without CreateVideos.
            If System.IO.File.Exists(iniReadString("GENERAL", "StartupVideo", "c:\startupcideo\d.avi")) Then
                If CreateVideos = False AndAlso reinit = False Then
                    Log("Playing Startup Video")
                    StartupVideo(False)
                End If
            Else
                Dim found As Boolean = False
                ' A StartupVideo without a ":" is looked up under the startup folder, and if found
                ' it plays with StartupVideo(True).
                If iniReadString("GENERAL", "StartupVideo", "") <> "" Then
                    If Mid(iniReadString("GENERAL", "StartupVideo", ""), 2, 1) <> ":" Then
                        If InStr(iniReadString("GENERAL", "StartupVideo", ""), ":") <= 0 Then
                            If System.IO.File.Exists(Replace(Application.StartupPath & "\" & iniReadString("GENERAL", "StartupVideo", ""), "\\", "\")) Then
                                found = True
                                StartupVideo(True)
                            End If
                        End If
                    End If
                End If

                If found = False Then
                    ' StartupVideo may also name an existing folder.
                    If System.IO.Directory.Exists(iniReadString("GENERAL", "StartupVideo", "c:\startupcideo\d.avi")) Then
                        If CreateVideos = False AndAlso reinit = False Then
                            Log("Playing Startup Video")
                            StartupVideo(False)
                        End If
                    End If

                End If

            End If
        End If

        ' The setting is multiplied by 60, so the default 4 gives 240. A value of 0 or less turns
        ' the ScreenSaver timer off.
        AttractModetimer = iniReadInteger("General", "AttractModeTimer", 4) * 60

        If AttractModetimer > 0 Then
            ScreenSaver.Enabled = True
        Else
            ScreenSaver.Enabled = False
        End If

        If reinit = True Then
            ' On reinit the old ambient channel is stopped before PlayAmbienceFile starts again.
            If AmbMP3 <> 0 Then
                BASS_ChannelStop(AmbMP3)
            End If


        End If

        ' Play Ambient Noise
        PlayAmbienceFile()
        If CreateVideos = False Then
            If introsound = True AndAlso SoundOn = True Then
                PlayIntroSoundSub()
            End If

        End If

        If MusicPlayListFile <> "" Then
            ' The playlist timer runs only when a playlist path survived validation.
            TimerPlayList.Enabled = True
        End If

        TimerFade.Enabled = True

        ' A second screen-sized bitmap, created after the final resolution is known.
        snapbitmap2 = New Bitmap(widthScreen, heightScreen)


        LogMainLoop = True


        'start blitting.

        Log("Initializing MCE Remote")
        InitRemote()


        Dim prm As Process

        ' Each ehshell process refreshes its cached process information.
        For Each prm In Process.GetProcessesByName("ehshell")

            prm.Refresh()

        Next

        ' A theme name passed in opens the theme picker directly, with the menu animations marked
        ' as done.
        If ctheme <> "" Then
            GameListType = 550
            SpecialFilter = "THEMES"
            oldselectedgame = -20
            GameMenuScale = 1
            LeftMenuScale = 1
            DoneMenuAniLeft = True
            DoneMenuAniRight = True
            GameListTypedone = True
            LoadThemePicker()
        End If


        If reinit = True Then

            ' Second step on reinit. Without a playlist, currentsong gains 4 in total over both
            ' steps, and with a playlist it gains 2 over the restored position.
            currentsong = currentsong + 2 ' should go to next song after reinitialisation.
            BASS_ChannelStop(mp3stream)
            mp3stream = Nothing
            min = True
        End If


        ' Stops the please-wait animation that may have been started for the radio or the jukebox
        ' load.
        StopPleaseWaitAni()

        Return True

' Target of every configuration failure and of runtime errors while the L2 handler is active.
L2:
        Return False
    End Function

End Class
