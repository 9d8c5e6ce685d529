' Launches the selected list entry as an external program and brings the front end back
' afterwards. It also keeps the windowed form on the primary screen, turns mouse-wheel turns into
' key states, and fills the shared gamelist array with video files or DVD folders. LaunchApp is
' called repeatedly until the menu-shrink value LeftMenuScale runs out. It then writes and runs a
' batch file and polls the process list until the interpreter ends or exit input is seen, and
' finally restores audio, timers and drawing. LoadVideos and LoadDVD both fill gamelist from index
' 1, set maxgames to the last filled index and sort the list; LoadDVD keeps its result in
' DVDCacheList so later calls skip the scan.
#Region "Imports"

Imports VB = Microsoft.VisualBasic
Imports VolControl
Imports System.Math
Imports System.Threading
Imports System
Imports System.Drawing
Imports System.IO
Imports System.ComponentModel
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Management
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.ErrObject
Imports Microsoft.DirectX.DirectInput
Imports MSVidCtlLib
Imports Microsoft.DirectX.AudioVideoPlayback
Imports RalveRix.BassLib2
Imports RalveRix.BassLib2.Bass
#End Region

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Dimensions "


#End Region

#Region " Main Form functions "

    ''' <summary>
    ''' Works on gamelist(selectedgame): Year is the folder the batch file changes into and Category
    ''' is the command it runs. Everything runs on the UI thread, pumping messages with
    ''' Application.DoEvents between sleeps, so the form keeps processing messages but this method
    ''' does not return until the wait below ends.
    ''' </summary>
    Public Sub LaunchApp()
        Dim retCode As Integer
        Dim ProgramToRun As String, ProgramToRun2 As String

        Dim ret5 As Integer
        Dim startyear As String
        Dim NewProcessName As String
        Dim proc As System.Diagnostics.Process
        Dim vcpath As String

        LCDText.PageStatus = LangText.Playing
        LCDText.SongMovie = ""
        LCDText.Item = gamelist(selectedgame).GameName

        fade = 0

        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        ' Before launching, each call only shrinks the menu. A call with the scale at 1 plays the
        ' launch sound and sets 0.89, and every call while the scale is above -1 subtracts 0.06
        ' and returns. From 1 that is 32 returning calls (0.83, 0.77, ... about -1.03), so the
        ' program starts on about the 33rd call; the caller must keep calling until then.
        If LeftMenuScale = 1 Then
            PlayLaunchWAV()
            LeftMenuScale = 0.89
        End If

        If LeftMenuScale > -1 Then
            LeftMenuScale = LeftMenuScale - 0.06
            Exit Sub
        End If

        Try
            drawsnaps(False, True, False)
        Catch
        End Try

        If gamelist(selectedgame).Zinc = 99 Then
            SaveSettings()

        End If

        ' The ambience position is kept because BASS is freed below; it is divided by 1000 here
        ' and multiplied back when the ambience is replayed after the game. A value of 0 means no
        ' ambience was playing or paused, and none is restarted.
        ambpos = 0

        If BASS_ChannelIsActive(AmbMP3) = Bass.PlayingMode.Playing Or BASS_ChannelIsActive(AmbMP3) = Bass.PlayingMode.Paused Then
            ambpos = BASS_ChannelGetPosition(AmbMP3) / 1000
        End If

        RunningGame = True

        fade = 0
        Application.DoEvents()
        gameselected = False

        ' A playing video player is stopped, torn down and rebuilt, so no playback is left running
        ' while the program runs.
        Try
            If Functions.IsPlaying() Then
                Functions.StopVideo()
                Functions.UninitializeVideoPlayer()
                Functions.InitializeVideoPlayer()
            End If
        Catch
        End Try

        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If

        ' Uses cmd.exe when it exists in the system folder and command.com otherwise; the same
        ' name is watched in the process list below.
        If System.IO.File.Exists(GetSystemPath() & "\cmd.exe") Then
            vcpath = "cmd.exe"
        Else
            vcpath = "command.com"
        End If

        Dim FileWriter As StreamWriter = File.CreateText(Application.StartupPath & "\DATA\runitgame.bat")
        FileWriter.WriteLine(VB.Left(gamelist(selectedgame).Year, 2))
        startyear = VB.Left(gamelist(selectedgame).Year, 2)

        FileWriter.WriteLine("CD " & Chr(34) & gamelist(selectedgame).Year & Chr(34))
        FileWriter.WriteLine(gamelist(selectedgame).Category)
        If IsON(gamelist(selectedgame).Recommended) AndAlso DisplayOnSecondary = True Then
        End If

        If VB.LCase(gamelist(selectedgame).Category) = "gameexconfig.exe" Then configopen = True

        FileWriter.Flush()
        FileWriter.Close()

        ' ProgramToRun only feeds the log line. The interpreter actually runs the batch file
        ' through ProgramToRun2, which is quoted so a start-up path with spaces works.
        ProgramToRun = vcpath & " /c " & startyear & " " & gamelist(selectedgame).Category
        ProgramToRun2 = Chr(34) & Application.StartupPath & "\DATA\runitgame.bat" & Chr(34)

        Log("Running: " & ProgramToRun)

        ScreenSaver.Enabled = False
        KeyPressTimerCount = 0
        Application.DoEvents()
        Thread.Sleep(50)

        Thread.Sleep(50)
        Dim waitingtick As Integer
        Dim vc As VolControl.Class1
        waitingtick = 0
        vc = New VolControl.Class1()

        Application.DoEvents()
        Sleep(50)

        Application.DoEvents()

        Dim oldwindowstate As System.Windows.Forms.FormWindowState

        ' The window state is saved before the form is minimized and hidden so it can be restored
        ' after the game; in windowed mode the position is written out too.
        oldwindowstate = Me.WindowState
        If Windowed Then
            WriteWindowPos()
        End If

        Me.WindowState = FormWindowState.Minimized
        Application.DoEvents()

        Me.Visible = False
        Application.DoEvents()
        Application.DoEvents()

        KeyPressStatus = ""
        KeyPressStatusActual = ""

        ' Timers and all BASS playback are stopped and BASS is freed while the program runs;
        ' BASS_Init after the wait brings audio back.
        TimerPlayList.Enabled = False
        Timer1.Enabled = False
        Timer4.Enabled = False

        BASS_ChannelStop(AmbMP3)
        BASS_ChannelStop(mp3stream)
        BASS_Free()


        AmbMP3 = 0

        ' Shell returns the process id of the command interpreter running the batch file. The wait
        ' below watches that interpreter's name, not the game's: vcpath's, since under Mono a new
        ' process bears its starter's name until its program runs.
        retCode = Microsoft.VisualBasic.Shell(vcpath & " /c " & ProgramToRun2, AppWinStyle.Hide, False)
        NewProcessName = IO.Path.GetFileNameWithoutExtension(vcpath)

        'The following lines add support for scripting a startup sequence.
        If iniReadString("ExternalApplications", "sendkeys_" & Replace(Str(gamelist(selectedgame).Zinc), " ", ""), "") <> "" Then
            Application.DoEvents()
            Try
                Sleep(iniReadInteger("ExternalApplications", "WaitBeforeKeys_" & gamelist(selectedgame).Zinc, 1000))
                Application.DoEvents()

                APISendKeys(iniReadString("ExternalApplications", "sendkeys_" & Replace(Str(gamelist(selectedgame).Zinc), " ", ""), ""), True)
                Application.DoEvents()
                Sleep(100)
                Application.DoEvents()

            Catch

            End Try

        End If

        Sleep(1000)
        If IsON(gamelist(selectedgame).Recommended) Then

        End If

        If IsON(gamelist(selectedgame).Recommended) Then

        End If

        ' A hideos process started after the previous launch (see outloop) is killed here; errors,
        ' such as the process having already ended, are ignored.
        If IsON(gamelist(selectedgame).Recommended) Then

            Try
                HideOSProcess = Process.GetProcessById(HideOSProcessID)
                HideOSProcess.Kill()

            Catch

            End Try
        End If

        ' ret5 is the interpreter count minus one (UBound), so -1 means none is running; any later
        ' change in that number ends the wait.
        ret5 = UBound(Process.GetProcessesByName(NewProcessName))
        KeyPressStatusActual = ""
        KeyPressStatus = ""

' Polling loop: after two 460 sleeps it leaves when the interpreter count changed or none is left.
' When Manufacturer is off and CheckEhShell is false, it keeps waiting without looking at exit
' input.
dawait:
        Sleep(460)
        Application.DoEvents()
        Sleep(460)
        Application.DoEvents()

        If UBound(Process.GetProcessesByName(NewProcessName)) <> ret5 Then GoTo outloop
        If UBound(Process.GetProcessesByName(NewProcessName)) < 0 Then GoTo outloop
        If IsON(gamelist(selectedgame).Manufacturer) = False Then
            If CheckEhShell = False Then GoTo dawait
        End If

        ' Exit test. With Manufacturer on, the game is ended by BrowserBack, Escape, joystick
        ' exit, a pending BACK, or 2 held together with 4, or with 6 when EnableSlikStik is on.
        ' AndAlso binds tighter than OrElse, so the SlikStik flag only gates the 6 key.
        ' Separately, with CheckEhShell on, any running ehshell process ends the game. The mask on
        ' GetKeyState tests its high bits, which are set while the key is down.
        If ((GetAsyncKeyState(System.Windows.Forms.Keys.BrowserBack) <> 0 OrElse ((GetKeyState(System.Windows.Forms.Keys.D2) And &HF0000000) <> 0 AndAlso ((GetKeyState(System.Windows.Forms.Keys.D4) And &HF0000000) <> 0 OrElse (GetKeyState(System.Windows.Forms.Keys.D6) And &HF0000000) <> 0 AndAlso EnableSlikStik)) OrElse GetAsyncKeyState(System.Windows.Forms.Keys.Escape) <> 0 OrElse CheckJoystickExit() OrElse KeyPressStatusActual = "BACK") AndAlso IsON(gamelist(selectedgame).Manufacturer)) OrElse (CheckEhShell AndAlso UBound(Process.GetProcessesByName("ehshell")) >= 0) Then

            Try
            ' First pass: each matching process is asked to close its main window, given a series
            ' of sleeps, then killed; errors from a process already gone are ignored.
            For Each proc In Process.GetProcesses
                ' The process name is the text of Category between its last "\" and its last ".",
                ' or to its end when no "." follows the last "\".
                ' For example, "C:\Games\foo.exe" gives "foo".
                If UCase(proc.ProcessName) = UCase(CategoryProcessName(gamelist(selectedgame).Category)) Then
                    proc.CloseMainWindow()
                    Application.DoEvents()
                    Sleep(400)
                    Application.DoEvents()
                    Sleep(400)
                    Application.DoEvents()
                    Sleep(500)
                    Try
                        proc.Kill()
                        Sleep(500)
                        Application.DoEvents()
                        Sleep(400)
                    Catch ex As Exception
                    End Try
                    Sleep(200)

                End If
            Next
            Catch
            End Try
            Sleep(400)
            Application.DoEvents()

            ' Second pass repeats the close and kill with separate Try blocks, so a failed close
            ' or kill still lets Close and Dispose run on the handle.
            Try
                For Each proc In Process.GetProcesses

                    If UCase(proc.ProcessName) = UCase(CategoryProcessName(gamelist(selectedgame).Category)) Then


                        Try
                            proc.CloseMainWindow()
                            Application.DoEvents()
                            Sleep(300)
                            Application.DoEvents()
                            Sleep(300)
                            Application.DoEvents()
                            Sleep(500)
                        Catch

                        End Try


                        Try
                            proc.Kill()
                            Sleep(400)
                            Application.DoEvents()
                            Sleep(400)
                        Catch ex As Exception
                        End Try

                        Try
                            proc.Close()
                            Sleep(400)
                            Application.DoEvents()
                            Sleep(400)
                        Catch
                        End Try

                        Try
                            proc.Dispose()
                            Sleep(500)
                            Application.DoEvents()
                            Sleep(500)
                        Catch
                        End Try

                        Sleep(400)
                        Application.DoEvents()
                        Sleep(400)

                    End If
                Next


            Catch
            End Try
            ' After the kill passes, the wait ends without checking the interpreter count again.
            GoTo outloop

        End If
        GoTo dawait


' Recovery: BASS is initialised on this form's window, ambience resumes at the saved position,
' sound effects reload, fade is armed when sound was playing, and a radio station resumes when
' both its name and URL are set.
outloop:

        Sleep(100)
        Application.DoEvents()

        BASS_Init(1, 44100, 0, Me.Handle.ToInt32(), 0)

        If ambpos > 0 Then
            PlayAmbienceFile()
            BASS_ChannelSetPosition(AmbMP3, ambpos * 1000)
        End If

        If SoundOn Then
            LoadSoundFiles()
        End If

        If soundplaying Then fade = 1
        If CurrentStation <> "" AndAlso CurrentStationURL <> "" Then PlayStation(CurrentStationURL, False)

        ' In full-screen mode with Recommended on, hideos.exe is started, with "second" as its
        ' argument when showing on the secondary display. Its id is kept so the next launch can
        ' kill it, and the 1600 sleep gives it time to start before the form returns.
        If IsON(gamelist(selectedgame).Recommended) AndAlso Windowed = False Then
            If DisplayOnSecondary = False Then
                HideOSProcessID = Microsoft.VisualBasic.Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34), AppWinStyle.NormalNoFocus, False)
            Else
                HideOSProcessID = Microsoft.VisualBasic.Shell(Chr(34) & Application.StartupPath & "\hideos.exe" & Chr(34) & "  second", AppWinStyle.NormalNoFocus, False)

            End If

            Sleep(1600)

            Application.DoEvents()

        End If

        Application.DoEvents()
        Sleep(100)

        Application.DoEvents()

        ' The saved state is restored and the form is made visible before ReInitDDraw rebuilds the
        ' drawing setup.
        Me.WindowState = oldwindowstate
        Me.Visible = True
        Application.DoEvents()
        If Windowed Then
            SetWindowPos()
        End If

        Application.DoEvents()

        Try

        Catch

        End Try
        Application.DoEvents()

        Thread.Sleep(100)

        Me.Visible = True
        Application.DoEvents()


        Application.DoEvents()
        Thread.Sleep(100)
        ReInitDDraw(True, False, False)
        Application.DoEvents()

        Thread.Sleep(100)
        Application.DoEvents()
        Thread.Sleep(100)
        OldMousePosx = System.Windows.Forms.Cursor.Position.X
        OldMousePosY = System.Windows.Forms.Cursor.Position.Y

        ' The screensaver is re-enabled only when AttractModetimer is positive.
        If AttractModetimer > 0 Then ScreenSaver.Enabled = True

        Timer1.Enabled = True
        Timer4.Enabled = True
        ' LeftMenuScale 0.05 starts the menu small again. The value -20 in oldselectedgame matches
        ' no list index, so the next comparison with selectedgame sees a change.
        CursorShowTimerCount = 58
        LeftMenuScale = 0.05
        oldselectedgame = -20
        TimerPlayList.Enabled = True

        drawsnaps(False, False, False)
        RunningGame = False

        ' Joystick and DirectInput keyboard devices are refreshed only when those inputs are
        ' enabled.
        If EnableJoystick Then joy.RefreshDevice()
        TimerPlayList.Enabled = True

        If KeyboardDirectInput Then keyboard.RefreshDevice()

    End Sub

    ''' <summary>
    ''' Mid is 1-based and InStrRev returns 0 when nothing is found, so without any "\" the name
    ''' starts at character 1: "game.exe" gives "game". "C:\My.Dir\run" gives "run" because its last
    ''' "." lies before its last "\".
    ''' </summary>
    Private Function CategoryProcessName(ByVal cmd As String) As String
        Dim s As Integer = InStrRev(cmd, "\")
        Dim d As Integer = InStrRev(cmd, ".")
        If d <= s Then Return Mid(cmd, s + 1)
        Return Mid(cmd, s + 1, d - 1 - s)
    End Function

#End Region

#Region " MouseWheel Logic "

    ''' <summary>
    ''' A negative delta queues MOUSEDOWN and a positive one MOUSEUP, with the key timers and flags
    ''' reset as for a fresh key press; a delta of 0 changes nothing. ResetKey is cleared and then
    ''' set, so it ends True.
    ''' </summary>
    Private Sub GameMediaExMain_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel, PictureBox1.MouseWheel
        'this trick may not work on certain systems. Causes superfast browser in Win98SE at least.
        If e.Delta <= -1 Then
            KeyWait = 0
            KeyPressStatusDone = False
            ResetKey = False
            KeyPressTimerCount = 0
            KeyPressStatusActual = "MOUSEDOWN"
            ResetKey = True
        End If


        If e.Delta >= 1 Then
            KeyWait = 0
            KeyPressStatusDone = False
            ResetKey = False
            KeyPressTimerCount = 0
            KeyPressStatusActual = "MOUSEUP"
            ResetKey = True
        End If

    End Sub

#End Region

#Region " Window Position "

    ''' <summary>
    ''' A minimized windowed form is skipped. Otherwise, once drawing exists, the windowed form is
    ''' clamped to the primary screen's size, then its left and top to 0, then its right and bottom
    ''' edges to the screen edges.
    ''' </summary>
    Private Sub GameMediaExMain_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Move
        If Me.WindowState = FormWindowState.Minimized And Windowed Then
            Exit Sub
        End If

        If Windowed AndAlso createddraw Then
            If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                Me.Width = Screen.PrimaryScreen.Bounds.Width
            End If
            If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                Me.Height = Screen.PrimaryScreen.Bounds.Height
            End If
            If Me.Left < 0 Then
                Me.Left = 0
            End If
            If Me.Top < 0 Then
                Me.Top = 0
            End If
            If Me.Left + Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                Me.Left = Screen.PrimaryScreen.Bounds.Width - Me.Width
            End If
            If Me.Top + Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                Me.Top = Screen.PrimaryScreen.Bounds.Height - Me.Height
            End If
            If Me.Left > Screen.PrimaryScreen.Bounds.Width Then
                Me.Left = 0
            End If
            If Me.Top > Screen.PrimaryScreen.Bounds.Height Then
                Me.Top = 0
            End If

            ' The drawing size is the form size minus the border differences, with 3 more taken
            ' off the height. GameListTextX is widthScreen minus the distance between widthScreen
            ' and 256 + plusw: at width 800 with plusw 0 it is 800 - 544 = 256; at width 200 it is
            ' 200 - 56 = 144.
            widthScreen = Me.Width - picdiffx
            heightScreen = Me.Height - picdiffy - 3
            SetSizing()
            GameListTextX = Int(widthScreen - Abs(256 + plusw - widthScreen) * 1)
            oldselectedgame = -20
        End If
    End Sub

#End Region

#Region " Video Scan "

    ''' <summary>
    ''' Fills gamelist from index 1 across every path in General/VideoPath (semicolon-separated,
    ''' default "c:\"). The index keeps counting across paths, so maxgames ends as the total before
    ''' sorting.
    ''' </summary>
    Sub LoadVideos()
        Dim xx As Integer
        ClearGameList()

        Dim i1 As Integer = 1
        Dim avi As FileSystemInfo
        Dim VideoPath() As String

        If InStr(iniReadString("General", "VideoPath", "c:\"), ";") > 0 Then
            VideoPath = Split(iniReadString("General", "VideoPath", "c:\"), ";")
        Else
            ReDim VideoPath(0)
            VideoPath(0) = iniReadString("General", "VideoPath", "c:\")
        End If

        xx = 0

        ' Each path is trimmed and scanned in its own Try, so an error ends only that path's scan,
        ' keeps the entries already added and moves on to the next path; missing folders are
        ' skipped.
        For i As Integer = xx To UBound(VideoPath)
            VideoPath(i) = Trim(VideoPath(i))


            Try
                If Directory.Exists(VideoPath(i)) Then
                    For Each avi In GetAllFileSystemInfos(VideoPath(i), "*.*", "*.avi;*.mpg;*.mpeg;*.mpe;*.asf;*.wmv", True)
                        If Not TypeOf avi Is IO.DirectoryInfo Then
                            gamelist(i1).RomName = avi.FullName
                            gamelist(i1).GameInfo = "videos"
                            ' GameName is the file name up to its last ".", e.g. "Clip.v2.avi"
                            ' gives "Clip.v2".
                            gamelist(i1).GameName = VB.Mid(avi.Name, 1, InStrRev(avi.Name, ".") - 1)
                            maxgames = i1
                            i1 = i1 + 1
                        End If
                    Next
                End If
            Catch

            End Try
        Next
        sorgamelist()

        ' An empty name at index 1 after sorting is taken to mean nothing was found, and a single
        ' placeholder entry is shown and selected.
        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoVideosFound
            gamelist(1).RomName = ""
            maxgames = 1
            selectedgame = 1
            gamelisttop = 1
        End If

    End Sub

    ''' <summary>
    ''' The scan runs only when DVDCacheList holds no entries; a filled cache is copied back into
    ''' gamelist from index 1 and used instead.
    ''' </summary>
    Sub LoadDVD()
        DownloadAlbumStatus = 1
        ClearGameList()

        ' With OrigNag set, the list holds only a notice, and neither the scan nor the cache is
        ' used.
        If OrigNag Then
            gamelist(1).GameName = "Registered Version Only"
            maxgames = 1
            Exit Sub
        End If

        Dim xx As Integer
        Dim dirs As FileSystemInfo
        Dim droms(), DVDPath() As String
        Dim i As Integer
        Dim f As String
        Dim i1 As Integer = 1
        Dim mygames As String


        If UBound(DVDCacheList) > 0 Then
            For i1 = 1 To UBound(DVDCacheList)
                gamelist(i1) = DVDCacheList(i1)
            Next
            maxgames = UBound(DVDCacheList)
            Exit Sub
        End If

        If InStr(iniReadString("DVD", "DVDPath", "c:\"), ";") > 0 Then
            DVDPath = Split(iniReadString("DVD", "DVDPath", "c:\"), ";")
        Else
            ReDim DVDPath(0)
            DVDPath(0) = iniReadString("DVD", "DVDPATH", "c:\")
        End If

        mygames = ""
        xx = 0

        For i = xx To UBound(DVDPath)
            DVDPath(i) = VB.Trim(DVDPath(i))


            Try
                If Directory.Exists(DVDPath(i)) Then

                    ' Only directories count, and only those that directly hold .ifo or .vob
                    ' files. AUDIO_TS folders are skipped. A VIDEO_TS folder is named after its
                    ' parent: "D:\Movies\Alien\VIDEO_TS" gives "Alien", and "E:\VIDEO_TS" gives
                    ' "E:".
                    For Each dirs In GetAllFileSystemInfos(DVDPath(i), "*.*", "*.vob;*.ifo", True)
                        If TypeOf dirs Is IO.DirectoryInfo Then
                            If UBound(Directory.GetFiles(dirs.FullName, "*.ifo")) >= 0 OrElse UBound(Directory.GetFiles(dirs.FullName, "*.vob")) >= 0 Then
                                droms = Split(dirs.FullName, "\")

                                If LCase(droms(UBound(droms))) <> "audio_ts" Then
                                    If LCase(droms(UBound(droms))) = "video_ts" Then
                                        f = droms(UBound(droms) - 1)
                                    Else
                                        f = dirs.Name
                                    End If
                                    ' mygames keeps each name wrapped in ";" so a name is added
                                    ' only once, even when several folders give it, such as a
                                    ' movie folder holding vob files and its own VIDEO_TS.
                                    If InStr(mygames, ";" & f & ";") <= 0 Then
                                        gamelist(i1).GameName = f
                                        gamelist(i1).RomName = dirs.FullName
                                        gamelist(i1).GameInfo = "dvd"
                                        ' XRes is set to 300 on every DVD entry.
                                        gamelist(i1).XRes = 300
                                        maxgames = i1
                                        i1 = i1 + 1
                                    End If
                                End If
                                mygames = mygames & ";" & f & ";"

                            End If
                        End If
                    Next
                End If
            Catch

            End Try
        Next

        sorgamelist()


        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoVideosFound
            gamelist(1).RomName = ""
            maxgames = 1
            selectedgame = 1
            gamelisttop = 1

        Else
            ' The cache is sized to maxgames with index 0 unused, matching gamelist's 1-based
            ' entries. It is filled only when something was found, so an empty result is scanned
            ' again on the next call.
            ReDim DVDCacheList(maxgames)
            For i1 = 1 To maxgames
                DVDCacheList(i1) = gamelist(i1)
            Next
        End If


    End Sub

#End Region

End Class
