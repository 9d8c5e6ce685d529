Imports Microsoft.Win32
Imports System.IO
Imports System.Management
Imports System.Timers
Imports System.Enum
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports RalveRix.BassLib2.Bass


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Sub Visualize()
        If UBound(PlayList) < currentsong Then
            Exit Sub
        End If

        Try
            If System.IO.File.Exists(PlayList(currentsong)) = False Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        ScreenSaver.Enabled = False

        TimerPlayList.Enabled = False

        Dim resumetrack As Long
        resumetrack = 0

        CreateWMP()

        If BASS_ChannelIsActive(mp3stream) <> PlayingMode.Stopped Then
            resumetrack = CLng(BASS_ChannelGetPosition(mp3stream) / 100)
        End If
        BASS_ChannelPause(mp3stream)
        BASS_StreamFree(mp3stream)
        mp3stream = 0



        Dim flag As Boolean = True
        AxWindowsMediaPlayer1.Visible = True
        AxWindowsMediaPlayer1.Enabled = False

        Application.DoEvents()
        Refresh()
        Application.DoEvents()

        PictureBox1.Dock = DockStyle.None
        PictureBox1.Top = heightScreen - 140
        PictureBox1.Width = widthScreen
        PictureBox1.Left = 0
        PictureBox1.Height = 140

        If DeadZoneApplied = True Then
            PictureBox1.Left = CInt(DeadZoneX / 2)
            PictureBox1.Top = PictureBox1.Top + DeadZoneY
        End If

        PictureBox1.Visible = True
        Dim bit As New Bitmap(widthScreen, 140)
        Dim g As Graphics = System.Drawing.Graphics.FromImage(bit)
        Dim myBrushWhite As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255, 255))
        Dim myBrushBlack As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, 0, 0, 0))
        If Use16BitColour = True Then
            myBrushBlack = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(11, 11, 11))
        End If

        Dim titletext As String = Module1.titletext

        Dim myFontFamily As New System.Drawing.FontFamily(GameFont)

        Dim DisplayFont As Font
        If ArcadeMode = False OrElse (ArcadeMode = True AndAlso UseLargeFonts = True) Then
            DisplayFont = New Font(myFontFamily, 14, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            DisplayFont = New Font(myFontFamily, 12, FontStyle.Bold, GraphicsUnit.Pixel)
        End If

        If FontSizeExtra > 0 Then
            DisplayFont = New Font(myFontFamily, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        If FontSizeExtra > 5 Then
            DisplayFont = New Font(myFontFamily, 22, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        If FontSizeExtra > 14 Then
            DisplayFont = New Font(myFontFamily, 28, FontStyle.Bold, GraphicsUnit.Pixel)
        End If

        Dim orig1text As String = "MMMMMM"
        Dim bnd1 As New SizeF(800, 400)
        Dim string_format1 As New StringFormat()
        string_format1.FormatFlags = StringFormatFlags.DirectionRightToLeft
        Dim measured1 As New SizeF()

        Dim myPen As SolidBrush
        myPen = New SolidBrush(Color.FromArgb(115, 115, 255))

        myPen = New SolidBrush(Color.FromArgb(0, 0, 0))

        SetAntiAlias(g)

        Do
            If ThreadSendEnt.IsAlive Then
                Try
                    ThreadSendEnt.Abort()
                Catch

                End Try
                Sleep(250)
            End If
            Try
                ThreadSendEnt = New Thread(AddressOf ThreadSendEnter)
                If Me.Focused = True Then ThreadSendEnt.Start()
            Catch

            End Try

            LCDText.Item = LangText.Visualize
            LCDText.SongMovie = CurrentTracks(currentsong).Title
            g.FillRectangle(myPen, 0, 0, PictureBox1.Width, PictureBox1.Height)

            If DeadZoneApplied = False Then
                g.DrawString("""" & CurrentTracks(currentsong).Title & """", DisplayFont, myBrushWhite, 25, 15)
                g.DrawString(CurrentTracks(currentsong).Artist, DisplayFont, myBrushWhite, 25, 55)
                g.DrawString(CurrentTracks(currentsong).Album, DisplayFont, myBrushWhite, 25, 95)
            Else
                g.DrawString("""" & CurrentTracks(currentsong).Title & """", DisplayFont, myBrushWhite, 25 + CInt(DeadZoneX / 2), 15)
                g.DrawString(CurrentTracks(currentsong).Artist, DisplayFont, myBrushWhite, 25 + CInt(DeadZoneX / 2), 55)
                g.DrawString(CurrentTracks(currentsong).Album, DisplayFont, myBrushWhite, 25 + CInt(DeadZoneX / 2), 95)
            End If

            PictureBox1.Image = bit

            PictureBox1.Visible = True
            If Windowed = False Then
                draw.FlipToGdiSurface()
            End If

            If Windowed = False Then
                Application.DoEvents()
                Refresh()
                draw.FlipToGdiSurface()
                Application.DoEvents()
            End If

            AxWindowsMediaPlayer1.URL = PlayList(currentsong)

            If resumetrack > 0 Then
                AxWindowsMediaPlayer1.Ctlcontrols.currentPosition = resumetrack / 1000
                resumetrack = 0
            End If

            AxWindowsMediaPlayer1.Ctlcontrols.play()

            Application.DoEvents()
            Dim mystartTime As Date = Now

            While True
                Try
                    Select Case AxWindowsMediaPlayer1.playState
                        Case WMPLib.WMPPlayState.wmppsStopped
                            currentsong += 1
                            If currentsong > UBound(PlayList) Then
                                currentsong = 2
                            End If
                            GoTo back
                        Case WMPLib.WMPPlayState.wmppsMediaEnded
                        Case WMPLib.WMPPlayState.wmppsWaiting, WMPLib.WMPPlayState.wmppsReady
                            currentsong += 1
                            If currentsong > UBound(PlayList) Then
                                currentsong = 2
                            End If
                            GoTo back
                        Case WMPLib.WMPPlayState.wmppsPaused
                        Case WMPLib.WMPPlayState.wmppsBuffering
                        Case WMPLib.WMPPlayState.wmppsScanForward
                        Case WMPLib.WMPPlayState.wmppsScanReverse
                        Case WMPLib.WMPPlayState.wmppsTransitioning
                        Case Else

                    End Select

                    Select Case Now()
                        Case Is > DateAdd(DateInterval.Second, 8, mystartTime)

                            If PictureBox1.Visible = True Then
                                PictureBox1.Visible = False
                                If Windowed = True Then
                                    Refresh()
                                End If
                            End If
                    End Select

                    VolumeChange(True)

                    If Windowed = False Then Refresh()
                    If Windowed = False Then draw.FlipToGdiSurface()
                    Try
                        draw.WaitForVerticalBlank(Microsoft.DirectX.DirectDraw.WaitVbFlags.BlockEnd)
                    Catch
                    End Try
                    If EnableJoystick = True Then
                        CheckJoystick()
                    End If

                    If KeyboardDirectInput = True Then
                        keyboard.ProcessInput()
                    End If

                    If KeyPressStatus <> "" Then
                        Select Case KeyPressStatus

                            Case "RIGHT", "SKIP"
                                currentsong += 1
                                If currentsong > UBound(PlayList) Then
                                    currentsong = 2
                                End If
                                GoTo back

                            Case "LEFT", "REPLAY"
                                currentsong -= 1
                                If currentsong <= 1 Then
                                    currentsong = UBound(PlayList)
                                End If
                                GoTo back

                            Case "1", "PLAY", "PAUSE", "STOP"
                                If flag = True Then
                                    flag = False
                                    AxWindowsMediaPlayer1.Ctlcontrols.pause()
                                Else
                                    flag = True
                                    AxWindowsMediaPlayer1.Ctlcontrols.play()
                                End If
                            Case "FORWARD"
                                flag = False
                                AxWindowsMediaPlayer1.Ctlcontrols.fastForward()
                            Case "REWIND"
                                flag = False
                                AxWindowsMediaPlayer1.Ctlcontrols.fastReverse()
                        End Select
                        If KeyPressStatus <> "BACK" And KeyPressStatusActual <> "BACK" And KeyPressStatus Like "*VOL*" = False Then
                            KeyPressStatus = ""
                            KeyPressStatusActual = ""
                            Sleep(400)
                        End If
                    End If
                Catch
                    KeyPressStatusActual = "BACK"
                End Try

                If CheckEhShell = True Then
                    If UBound(System.Diagnostics.Process.GetProcessesByName("ehshell")) >= 0 Then
                        KeyPressStatusActual = "BACK"
                    End If
                End If

                If created = False Or KeyPressStatus = "BACK" Or KeyPressStatusActual = "BACK" Or GetAsyncKeyState(Keys.RButton) <> CShort(0) Then
                    If created = False Then Exit Sub
                    PictureBox1.Visible = False
                    If Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", "", , , CompareMethod.Binary), 3) = "wma" Then
                        mp3stream = BASS_WMA_StreamCreateFile(BassBool.BassFalse, PlayList(currentsong), 0, 0, WMACreateFile.BASS_CREATEFILE_DEFAULT)
                    Else
                        If Strings.Right(Replace(Trim(LCase(PlayList(currentsong))), " ", "", , , CompareMethod.Binary), 3) = "m4a" Then
                            mp3stream = BASS_MP4_StreamCreateFile(PlayList(currentsong), 0)
                        Else
                            mp3stream = BASS_StreamCreateFile(BassBool.BassFalse, PlayList(currentsong), 0, 0, StreamCreateFile.BASS_CREATEFILE_DEFAULT)
                        End If
                    End If

                    ini.Write("INTERNAL", "PlayListPosition", Str(currentsong))
                    BASS_ChannelPlay(mp3stream, 0)
                    BASS_ChannelSetPosition(mp3stream, AxWindowsMediaPlayer1.Ctlcontrols.currentPosition * CLng(100000))
                    Application.DoEvents()
                    Sleep(100)

                    KeyPressStatus = ""
                    KeyPressStatusActual = ""

                    AxWindowsMediaPlayer1.Dispose()
                    AxWindowsMediaPlayer1 = Nothing
                    If AttractModetimer > 0 Then
                        ScreenSaver.Enabled = True
                    Else
                        ScreenSaver.Enabled = False
                    End If

                    TimerPlayList.Enabled = True
                    PictureBox1.Image = Nothing
                    g.Dispose()
                    bit.Dispose()
                    myBrushWhite.Dispose()
                    myBrushBlack.Dispose()
                    myPen.Dispose()
                    DisplayFont.Dispose()
                    myFontFamily.Dispose()
                    string_format1.Dispose()
                    Sleep(900)
                    Exit Sub
                End If
                Application.DoEvents()

                Sleep(9)
                ProcessDDRawWindowChanges()
            End While
back:
        Loop

    End Sub

    Sub WriteWindowPos()
        ini.Write("INTERNAL", "windowx", CStr(Me.Left))
        ini.Write("INTERNAL", "windowy", CStr(Me.Top))
        ini.Write("INTERNAL", "windowwidth", CStr(Me.Width))
        ini.Write("INTERNAL", "windowheight", CStr(Me.Height))
    End Sub

    Sub SetWindowPos()
        Me.Left = ini.ReadInteger("INTERNAL", "Windowx", 0)
        Me.Top = ini.ReadInteger("INTERNAL", "Windowy", 0)
        Me.Width = ini.ReadInteger("INTERNAL", "WindowWidth", 640)
        Me.Height = ini.ReadInteger("INTERNAL", "WindowHeight", 480)
    End Sub

    Private Sub ThreadSendEnter()
        Sleep(7800)
        If GameListType = 600 Then
            SendKeys.SendWait("{ENTER}")
        End If
    End Sub

    Sub ProcessDDRawWindowChanges()
        If Me.WindowState = FormWindowState.Minimized Then
            Sleep(100)
        End If

        If Windowed = False And front Is Nothing Then
            If Windowed = False Then
                Try
                    HideOSProcess = Process.GetProcessById(HideOSProcessID)
                    HideOSProcess.Kill()
                Catch
                End Try
            End If
            Sleep(1000)
            Exit Sub
        Else
            If Not draw.TestCooperativeLevel Then
                needRestore = True
                If Windowed = False Then
                    Try
                        HideOSProcess = Process.GetProcessById(HideOSProcessID)
                        HideOSProcess.Kill()
                    Catch
                    End Try
                    Try
                        vol.TaskBar(True)
                    Catch

                    End Try
                End If

                Sleep(1000)
                Exit Sub
            End If
        End If

        If needRestore = True Then
            needRestore = False
            If Windowed = False Then
                Try
                    If DisplayOnSecondary = False Then
                        HideOSProcessID = Shell("""" + Application.StartupPath + "\hideos.exe""", AppWinStyle.NormalNoFocus, False)
                    Else
                        HideOSProcessID = Shell("""" + Application.StartupPath + "\hideos.exe""" + "  second", AppWinStyle.NormalNoFocus, False)
                    End If
                Catch
                End Try
                Sleep(1600)
            End If
            Application.DoEvents()
            oldselectedgame = -20

            If Windowed = False Then
                ReInitDDraw(False, False, False)
            Else
                RestoreSurfaces(False, False)
            End If
        End If
    End Sub


    Sub CheckReg()
        Try


            Dim httpReq As System.Net.WebRequest
            Dim httpResp As System.Net.WebResponse
            Dim hdr As DateTime
            httpReq = System.Net.WebRequest.Create("http://www.registration.example/ralverix/checkreg.asp?user=" + User + "&reg=" + (IsNewReg) + "&rand=" & Now.Millisecond.ToString & CStr(CInt(Rnd() * 9000)))
            If TypeOf (httpReq) Is System.Net.HttpWebRequest Then
                DirectCast(httpReq, System.Net.HttpWebRequest).UserAgent = "RalveRix"
            End If

            httpResp = httpReq.GetResponse()
            If TypeOf (httpResp) Is System.Net.HttpWebResponse Then
                hdr = CType(httpResp, System.Net.HttpWebResponse).LastModified
            End If
            Dim Stream As Stream = httpResp.GetResponseStream
            Dim StreamReader As StreamReader = New StreamReader(Stream, System.Text.Encoding.ASCII)
            Dim source As String = StreamReader.ReadToEnd

            httpResp.Close()


            Dim sr As StreamWriter
            If Not File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\gxreg") Then
                sr = File.CreateText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\gxreg")
                sr.WriteLine("T")
                sr.Flush()
                sr.Close()
            End If

            If InStr(source, "USERNOTFOUND") > 0 Then

                If Not ThreadExtender Is Nothing Then

                    Dim i As Integer
                    For i = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(i).DoExit = True
                    Next

                    Try
                        ThreadExtender.Abort()
                    Catch

                    End Try

                    Try
                        OrigNag = True
                    Catch ex As Exception
                    End Try
                End If


                Dim tifile As New FileInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\hostgxtm.dll")

                Dim strm As StreamWriter
                If tifile.Exists Then
                    strm = File.AppendText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\hostgxtm.dll")
                Else
                    strm = File.CreateText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\hostgxtm.dll")
                End If
                strm.WriteLine(";" & User & ";")
                strm.Flush()
                strm.Close()

                Dim location As String = ("Software\\RalveRix")
                Dim regkey As RegistryKey
                regkey = Registry.LocalMachine.OpenSubKey(location, True)
                Dim done As Integer = 0
                If Not regkey Is Nothing Then
                    regkey.SetValue("User", "")
                    regkey.Close()
                End If
                If File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\gxreg") Then
                    File.Delete(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) + "\gxreg")
                End If
                If Directory.Exists(Application.StartupPath + "\DATA\AutoUpdate") Then
                    'Delete Old Update File (If Any)
                    Try
                        If File.Exists(Application.StartupPath & "\DATA\AutoUpdate\GameExsetup.exe") Then
                            File.Delete(Application.StartupPath & "\DATA\AutoUpdate\GameExsetup.exe")
                        End If
                        If File.Exists(Application.StartupPath & "\DATA\AutoUpdate\config.ini") Then
                            File.Delete(Application.StartupPath & "\DATA\AutoUpdate\config.ini")
                        End If
                        Directory.Delete(Application.StartupPath & "\DATA\AutoUpdate")
                    Catch ex As Exception

                    End Try
                    'End Old Update File (If Any)
                End If
                Exit Sub
            Else
                Dim AutoUpdate As New IniReader(Application.StartupPath + "\DATA\AutoUpdate\Config.ini")

                If source <> "" Then

                    If InStr(source, "|-|") > 0 Then

                        If Not Directory.Exists(Application.StartupPath + "\DATA\AutoUpdate") Then
                            Directory.CreateDirectory(Application.StartupPath + "\DATA\AutoUpdate")
                        End If
                        Dim massive() As String
                        Dim DLD() As String
                        Dim ReleaseD() As String
                        massive = Split(source, "|-|")
                        DLD = Split(massive(2), "-")
                        ReleaseD = Split(massive(1), "-")

                        Dim DLDt As Date = DateSerial(CInt(DLD(2)), CInt(DLD(0)), CInt((DLD(1))))
                        Dim RelDt As Date = DateSerial(CInt(ReleaseD(2)), CInt(ReleaseD(0)), CInt((ReleaseD(1))))
                        If CDbl(massive(0)) > CDbl(versionnumber) Then
                            If DateDiff(DateInterval.Day, RelDt, DLDt) > 3 Then
                                AutoUpdate.Write("SETTINGS", "Update", "True")
                                If CDbl(massive(3)) <= CDbl(versionnumber) Then
                                    AutoUpdate.Write("SETTINGS", "NoThemes", "True")
                                Else
                                    AutoUpdate.Write("SETTINGS", "NoThemes", "False")
                                End If

                                AutoUpdate.Write("SETTINGS", "Version", versionnumber)
                            Else
                                AutoUpdate.Write("SETTINGS", "Update", "False")
                            End If
                        Else
                            AutoUpdate.Write("SETTINGS", "Update", "False")
                        End If
                    Else
                        AutoUpdate.Write("SETTINGS", "Update", "False")
                    End If
                Else
                    AutoUpdate.Write("SETTINGS", "Update", "False")
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
    Sub randomgame()
        Dim count, itr, count2 As Integer
        Dim itr2(100, 3) As Integer

        LoadGamelist("", "", "", False)
        count = maxgames
        Dim max As Integer
        If maxgames > 1 Then max = maxgames
        count2 = 0
        For itr = 1 To UBound(Emulators)
            If Emulators(itr).Enabled = True Then
                LoadEmu(itr, "", "", "")
                If maxgames > 1 Then
                    count2 += 1
                    itr2(count2, 0) = maxgames
                    itr2(count2, 1) = itr
                    itr2(count2, 2) = max + 1
                    max += maxgames
                    itr2(count2, 3) = max
                End If
            End If
        Next

        Dim ran As Integer
        ran = CInt(Rnd() * max)

        If ran < 1 Then ran = 1
        If ran <= count Then
            LoadGamelist("", "", "", False)
            selectedgame = ran
            LeftMenuScale = -1
            LoadGameInfo(gamelist(selectedgame).RomName, False)
            selectedgame = 1
            Try
                LaunchSelectedMAMEGame()
            Catch

            End Try
            If ShowGameInfoPage = True Then
                GameListType = 7
                SpecialFilter = ""
                OldSpecialFilter = SpecialFilter
            End If
        Else
            Dim flag As Boolean = False
            For itr = 1 To UBound(itr2)
                If ran >= itr2(itr, 2) And ran <= itr2(itr, 3) Then
                    LeftMenuScale = -1
                    CurEmulator = itr2(itr, 1)
                    LoadEmu(itr2(itr, 1), "", "", "")
                    selectedgame = ran - itr2(itr, 2) + 1
                    LoadGameInfoEMU(gamelist(selectedgame).GameInfo, False)
                    selectedgame = 1
                    LaunchEmu()

                    If ShowGameInfoPage = True Then
                        GameListType = 1001
                        SpecialFilter = "EMU"
                        OldSpecialFilter = SpecialFilter
                    End If
                    Exit For
                End If
            Next
        End If



    End Sub
End Class
