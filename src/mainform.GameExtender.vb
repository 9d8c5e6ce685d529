Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Imports System.Windows.Forms
Imports System.Windows.Forms.Timer
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Management
Imports System.IO
Imports System.Data
Imports System.Net.Sockets
Imports RalveRix

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Private Sub GameExtender()

        'Listens for incoming HTTP connections for remote access
        'on the IP address/port combination entered by the user.
        'Each incoming connection is then handed off to handleconnection.
        'GameExtenderExitThread (global Boolean) is true when we are waiting to exit.

        Dim INITIALSTAGE As Boolean = True
        Dim HANDLINGCONNECTION As Boolean = False
        Try
            LogExtender("Parsing IP Address of: " & gxIP)
            Dim objIPAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(gxIP)
            Dim objIPEndPoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(objIPAddress, gxPort)
            LogExtender("Mapping IP Address to port: " & gxPort.ToString)

            LogExtender("Creating Socket")
            Dim objSocket As System.Net.Sockets.Socket = New System.Net.Sockets.Socket( _
            System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, _
            System.Net.Sockets.ProtocolType.Tcp)

            LogExtender("Binding Socket")
            objSocket.Bind(objIPEndPoint)
            LogExtender("Listening......")
            objSocket.Listen(20)
            LogExtender("Listening...... Initialization success......")
            INITIALSTAGE = False
            Dim TimeIn As Date = Now
            If TimeIn.Year < 2006 Then
                GameExtenderExitThread = True
            End If
            Dim CurrentTime As Date = Now
            Dim logged As Boolean = False

            Do
                CurrentTime = Now
                If CurrentTime < TimeIn Then GameExtenderExitThread = True
                If DateAdd(DateInterval.Second, 30, TimeIn) < CurrentTime And Nag = True Then GameExtenderExitThread = True
                If GameExtenderExitThread = True Then
                    LogExtender("Exiting")
                    gxenabled = False
                    Exit Do
                End If
                Dim s As System.Net.Sockets.Socket = objSocket.Accept()
                If logged = False Then LogExtender("Accepted First connection")
                HANDLINGCONNECTION = True
                If logged = False Then LogExtender("Handling First connection")
                handleconnection(s)
                HANDLINGCONNECTION = False
                If logged = False Then
                    LogExtender("First Connection handling Success")
                    LogExtender("Waiting for more connections")
                    LogExtender("No more logging...")
                    logged = True
                End If
            Loop
        Catch ex As Exception
            If INITIALSTAGE = True Then
                LogExtender("GameExtender encountered an error while initialising on IP: " & gxIP & " and/or Port: " & gxPort.ToString)
                LogExtender("Please verify you specified a valid IP address and port, and that the port is not being used by another application")
                LogExtender(ex.Message)
                LogExtenderSplit(ex.StackTrace)
            Else
                If HANDLINGCONNECTION = True Then
                    LogExtender("Error while handling connection")
                    LogExtender(ex.Message)
                    LogExtenderSplit(ex.StackTrace)
                Else
                    LogExtender("Exiting")
                End If
            End If
            gxenabled = False
        End Try
    End Sub

    Private Sub handleconnection(ByVal ss As Socket)

        'Handles an incoming connection.
        'The HTTP request is parsed to extract the command requested.
        'The generated graphics are sent for the "getimage" request, otherwise
        'the normal html page is sent to the connection

        Dim cmd, VERS As String
        Dim nPos, nNext As Integer
        nPos = 0
        Dim request As String = ""
        Dim bBuffer(256 * 4) As Byte
        Dim toSend As Integer
        toSend = ss.Receive(bBuffer, bBuffer.Length, 0)
        request = System.Text.Encoding.ASCII.GetString(bBuffer)
        nPos = request.IndexOf("HTTP", 1)
        VERS = request.Substring(nPos, 8)
        cmd = Mid(LCase(request), 1, 3)
        If cmd = "get" Then
            nNext = 760
            Dim nNexty As Integer = 530
            Dim nck As Integer = 0
            Dim sendxy As String
            nck = InStr(LCase(request), "gxre")
            If nck > 0 Then
                nck = nck + 4
                Dim nck2 As Integer = InStr(LCase(request), "endre")
                If nck2 > nck Then
                    sendxy = Mid(request, nck, nck2 - nck)
                    Dim sizeParts As String() = Split(sendxy, "|")
                    Dim reqWidth, reqHeight As Double
                    If sizeParts.Length >= 2 AndAlso Double.TryParse(sizeParts(0), reqWidth) AndAlso Double.TryParse(sizeParts(1), reqHeight) _
                      AndAlso reqWidth >= 1 AndAlso reqHeight >= 1 Then
                        nNext = CInt(Math.Min(reqWidth, CDbl(SystemInformation.VirtualScreen.Width)))
                        nNexty = CInt(Math.Min(reqHeight, CDbl(SystemInformation.VirtualScreen.Height)))
                    End If
                End If
            End If

            If InStr(LCase(request), "getimage") <= 0 Then
                Dim fStream As FileStream
                Dim sFileName As String
                sFileName = Application.StartupPath & "\DATA\GX.htm"
                fStream = New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read)

                Dim _BinaryReader As New BinaryReader(fStream)
                Dim bytes As Byte() = New Byte(CInt(fStream.Length)) {}
                bytes = _BinaryReader.ReadBytes(CInt(fStream.Length))
                Dim iTotBytes As Integer = CInt(fStream.Length)
                _BinaryReader.Close()
                fStream.Close()
                Try
                    SendHeader(ss, VERS, "text/html", iTotBytes, " 200 OK")
                    SendToBrowser(ss, bytes)
                    ss.Close()
                Catch
                    Try
                        ss.Close()
                    Catch ex As Exception
                    End Try
                End Try
            Else
                connectcounter = connectcounter + 1
                If connectcounter > 6 Then connectcounter = 1

                Dim threadnumber As Integer = CInt(CInt(Microsoft.VisualBasic.Right("0000" & Trim(Environment.TickCount), 3)) / 4)
                Dim options As GameExtenderThreadInfo = GameExtenderThreadinfos(threadnumber)
                If options.DoExit = True Then GameExtenderExitThread = True

                Dim imagefolder As String = ""

                Dim i As Integer
                For i = connectcounter To 6
                    Select Case i
                        Case 1
                            If options.otherimage1 <> "" Then
                                imagefolder = options.otherimage1
                                Exit For
                            End If
                        Case 2
                            If options.otherimage2 <> "" Then
                                imagefolder = options.otherimage2
                                Exit For
                            End If
                        Case 3
                            If options.otherimage3 <> "" Then
                                imagefolder = options.otherimage3
                                Exit For
                            End If
                        Case 4
                            If options.otherimage4 <> "" Then
                                imagefolder = options.otherimage4
                                Exit For
                            End If
                        Case 5
                            If options.otherimage5 <> "" Then
                                imagefolder = options.otherimage5
                                Exit For
                            End If
                        Case 6
                            If options.otherimage6 <> "" Then
                                imagefolder = options.otherimage6
                                Exit For
                            End If
                    End Select
                Next
                If imagefolder = "" Then
                    For i = 1 To connectcounter
                        Select Case i
                            Case 1
                                If options.otherimage1 <> "" Then
                                    imagefolder = options.otherimage1
                                    Exit For
                                End If
                            Case 2
                                If options.otherimage2 <> "" Then
                                    imagefolder = options.otherimage2
                                    Exit For
                                End If
                            Case 3
                                If options.otherimage3 <> "" Then
                                    imagefolder = options.otherimage3
                                    Exit For
                                End If
                            Case 4
                                If options.otherimage4 <> "" Then
                                    imagefolder = options.otherimage4
                                    Exit For
                                End If
                            Case 5
                                If options.otherimage5 <> "" Then
                                    imagefolder = options.otherimage5
                                    Exit For
                                End If
                            Case 6
                                If options.otherimage6 <> "" Then
                                    imagefolder = options.otherimage6
                                    Exit For
                                End If
                        End Select
                    Next
                End If
                If imagefolder <> "" Then connectcounter = i

                'Check that the selected image is a png or jpg
                If Microsoft.VisualBasic.Right(LCase(options.imageselected), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.imageselected), 4) = ".jpg" = False Then options.imageselected = ""

                'Check that our other images are png or jpg
                If Microsoft.VisualBasic.Right(LCase(options.otherimage1), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage1), 4) = ".jpg" = False Then options.otherimage1 = ""
                If Microsoft.VisualBasic.Right(LCase(options.otherimage2), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage2), 4) = ".jpg" = False Then options.otherimage2 = ""
                If Microsoft.VisualBasic.Right(LCase(options.otherimage3), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage3), 4) = ".jpg" = False Then options.otherimage3 = ""
                If Microsoft.VisualBasic.Right(LCase(options.otherimage4), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage4), 4) = ".jpg" = False Then options.otherimage4 = ""
                If Microsoft.VisualBasic.Right(LCase(options.otherimage5), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage5), 4) = ".jpg" = False Then options.otherimage5 = ""
                If Microsoft.VisualBasic.Right(LCase(options.otherimage6), 4) = ".png" = False And Microsoft.VisualBasic.Right(LCase(options.otherimage6), 4) = ".jpg" = False Then options.otherimage6 = ""

                Dim LoadedFile As Boolean = False
                If imagefolder <> "" = True And connectcounter = 6 Then
                    If File.Exists(imagefolder) = True Then
                        If options.GameListType = RalveRixGameListMode.GameListMode_Trailer _
                        Or options.GameListType = RalveRixGameListMode.GameListMode_Music _
                        Or options.lcdtext.PageStatus = options.language.Demo _
                        Or options.GameListType = RalveRixGameListMode.GameListMode_VideoImages _
                        Or options.GameListType = RalveRixGameListMode.GameListMode_Gxclock Or options.GameListType = RalveRixGameListMode.GameListMode_gxcalendar Then
                            LoadedFile = True

                        End If
                    End If
                End If

                Dim img As New System.Drawing.Bitmap(nNext, nNexty)
                Dim g As Graphics = Graphics.FromImage(img)
                g.Clear(Color.Black)
                If LoadedFile = True Then
                    Try
                        pic.Image = BitmapFromFile(imagefolder)
                    Catch ex As Exception
                        LoadedFile = False
                    End Try
                End If
                Dim scale As Double

                If LoadedFile = True Then
                    If nNexty / pic.Image.Height < nNext / pic.Image.Width Then
                        scale = nNexty / pic.Image.Height
                    Else
                        scale = nNext / pic.Image.Width
                    End If
                    g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
                    g.DrawImage(pic.Image, CInt(((nNext) - pic.Image.Width * scale) / 2), CInt(((nNexty) - pic.Image.Height * scale) / 2), CInt(pic.Image.Width * scale), CInt(pic.Image.Height * scale))
                Else

                    pic.Image = ScreenCapture.GrabScreen()

                    If ((nNexty / 2)) / pic.Image.Height < (nNext / 2) / pic.Image.Width Then
                        scale = (nNexty / 2) / pic.Image.Height
                    Else
                        scale = (nNext / 2) / pic.Image.Width
                    End If
                    g.DrawImage(pic.Image, CInt((((nNext / 2)) - pic.Image.Width * scale) / 2), CInt((((nNexty / 2)) - pic.Image.Height * scale) / 2), CInt(pic.Image.Width * scale), CInt(pic.Image.Height * scale))

                    If options.imageselected <> "" Then
                        pic.Image = BitmapFromFile(options.imageselected)
                    Else
                        pic.Image = BitmapFromFile(Application.StartupPath & themedir & "RalveRixLogo.png")
                    End If

                    If ((nNexty / 2)) / pic.Image.Height < (nNext / 2) / pic.Image.Width Then
                        scale = (nNexty / 2) / pic.Image.Height
                    Else
                        scale = (nNext / 2) / pic.Image.Width
                    End If
                    scale = scale * 0.95
                    g.DrawImage(pic.Image, CInt(((nNext / 2)) + CInt(((nNext / 2) - pic.Image.Width * scale) / 2)), CInt((((nNexty / 2)) - pic.Image.Height * scale) / 2), CInt(pic.Image.Width * scale), CInt(pic.Image.Height * scale))
                    Dim loadedtext As Boolean = False

                    If options.GameListType = RalveRixGameListMode.GameListMode_Trailer Or options.GameListType = RalveRixGameListMode.GameListMode_Music Or options.lcdtext.PageStatus = options.language.Demo _
                      Or options.GameListType = RalveRixGameListMode.GameListMode_VideoImages Or options.GameListType = RalveRixGameListMode.GameListMode_Gxclock Or options.GameListType = RalveRixGameListMode.GameListMode_gxcalendar Then
                        If imagefolder <> "" Then
                            Try
                                pic.Image = BitmapFromFile(imagefolder)
                            Catch
                                loadedtext = False
                            End Try
                            loadedtext = True
                        Else
                            If options.imageselected <> "" And LCase(options.imageselected) <> LCase(Application.StartupPath & themedir & "RalveRixLogo.png") Then
                                pic.Image = BitmapFromFile(Application.StartupPath & themedir & "RalveRixLogo.png")
                                loadedtext = True
                            End If
                        End If
                    Else
                        If options.imageselected <> "" And LCase(options.imageselected) <> LCase(Application.StartupPath & themedir & "RalveRixLogo.png") Then
                            pic.Image = BitmapFromFile(Application.StartupPath & themedir & "RalveRixLogo.png")
                            loadedtext = True
                        End If
                    End If
                    If loadedtext = True Then
                        If ((nNexty / 2)) / pic.Image.Height < (nNext / 2) / pic.Image.Width Then
                            scale = (nNexty / 2) / pic.Image.Height
                        Else
                            scale = (nNext / 2) / pic.Image.Width
                        End If
                        scale = scale * 0.95
                        g.DrawImage(pic.Image, CInt(((nNext / 2) - pic.Image.Width * scale) / 2), CInt(nNexty / 2) + CInt(((nNexty / 2) - pic.Image.Height * scale) / 2), CInt(pic.Image.Width * scale), CInt(pic.Image.Height * scale))

                    End If

                    'Draw Text
                    Dim myBrush00 As New SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255, 255))
                    Dim myBrush33 As New SolidBrush(System.Drawing.Color.FromArgb(255, 0, 0, 0))
                    If Use16BitColour = True Then
                        myBrush33 = New SolidBrush(System.Drawing.Color.FromArgb(11, 11, 11))
                    End If
                    Dim myHaloBrush As New SolidBrush(System.Drawing.Color.FromArgb(115, 115, 255))
                    myHaloBrush = New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 0))
                    Dim fontstring As String = titletext
                    Dim gamefontfam As New FontFamily(GameFont)
                    Dim myFont10 As New Font(gamefontfam, 18, FontStyle.Bold, GraphicsUnit.Pixel)
                    g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                    g.DrawString(options.lcdtext.PageStatus, myFont10, myBrush00, CInt(((nNext) / 2) + 8), CInt(((nNexty) / 2) + 8 + 40))
                    g.DrawString(options.lcdtext.Item, myFont10, myBrush00, CInt(((nNext) / 2) + 8), CInt(((nNexty) / 2) + 8) + 30 + 40)
                    g.DrawString(options.lcdtext.SongMovie, myFont10, myBrush00, CInt(((nNext) / 2) + 8), CInt(((nNexty) / 2) + 8) + 30 + 30 + 40)


                End If
                Using gxFile As FileStream = File.Create(Application.StartupPath & "\DATA\GX.png")
                    img.Save(gxFile, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                Dim fStream As FileStream
                Dim sFileName As String
                sFileName = Application.StartupPath & "\DATA\GX.png"
                fStream = New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim _BinaryReader As New BinaryReader(fStream)
                Dim bytes As Byte() = New Byte(CInt(fStream.Length)) {}
                bytes = _BinaryReader.ReadBytes(CInt(fStream.Length))
                Dim iTotBytes As Integer = CInt(fStream.Length)

                _BinaryReader.Close()
                fStream.Close()

                Try
                    If InStr(LCase(request), "justi") <= 0 Then
                        SendHeader(ss, VERS, "image/png", iTotBytes, " 200 OK")
                    End If
                    SendToBrowser(ss, bytes)
                    ss.Close()
                Catch
                    Try
                        ss.Close()
                    Catch ex As Exception
                    End Try
                End Try


            End If
        Else
            ss.Close()
        End If

    End Sub

    Private Sub SendHeader(ByVal ss As Socket, ByVal sHttpVersion As String, ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String)

        'sends the HTTP headers for the connection

        Dim sBuffer As String = ""
        ' if Mime type is not provided set default to text/html
        If sMIMEHeader.Length = 0 Then
            sMIMEHeader = "text/html"  ' Default Mime Type is text/html
        End If

        sBuffer = sBuffer & sHttpVersion & sStatusCode & vbCrLf
        sBuffer = sBuffer & "Server: RalveRix" & vbCrLf
        sBuffer = sBuffer & "Content-Type: " & sMIMEHeader & vbCrLf
        sBuffer = sBuffer & "Accept-Ranges: bytes" & vbCrLf
        sBuffer = sBuffer & "Content-Length: " & iTotBytes & vbCrLf & vbCrLf

        Dim bSendData As Byte() = System.Text.Encoding.ASCII.GetBytes(sBuffer)
        SendToBrowser(ss, bSendData)

    End Sub

    Private Sub SendToBrowser(ByVal mysocket As Socket, ByVal sData As String)
        SendToBrowser(mysocket, System.Text.Encoding.ASCII.GetBytes(sData))
    End Sub

    Private Sub SendToBrowser(ByVal mysocket As Socket, ByVal bSendData As Byte())
        Dim numBytes As Integer = 0
        If mysocket.Connected Then
            numBytes = mysocket.Send(bSendData, bSendData.Length, 0)
        End If
    End Sub

    Private Sub GetScreenSize()
        ''''' Initialise the screen variables stored in origwidthscreen and origheightscreen

        If DisplayOnSecondary = False Then

            ' --------------------------------------------------------
            '      Initialising VIDEO Card and screen resolution
            ' --------------------------------------------------------
            origwidthscreen = Screen.PrimaryScreen.Bounds.Width
            origheightscreen = Screen.PrimaryScreen.Bounds.Height
        Else
            ' --------------------------------------------------------
            '      Initialising VIDEO Card and screen resolution
            ' --------------------------------------------------------
            On Error Resume Next
            origwidthscreen = Screen.AllScreens(1).Bounds.Width
            origheightscreen = Screen.AllScreens(1).Bounds.Height
            If Err.Number <> 0 Then
                origwidthscreen = Screen.PrimaryScreen.Bounds.Width
                origheightscreen = Screen.PrimaryScreen.Bounds.Height
            End If
            Err.Clear()
            On Error GoTo 0
        End If
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub

    Private Sub PlaySelectWAV()
        ''''' play a sound immediately.
        If SoundOn Then
            SelectWav.SetCurrentPosition(1)
            SelectWav.Play(0, DirectSound.BufferPlayFlags.Default)
        End If
    End Sub

    Private Sub PlayLaunchWAV()
        ''''' play a sound immediately.
        If SoundOn Then
            LaunchWav.SetCurrentPosition(1)
            LaunchWav.Play(0, DirectSound.BufferPlayFlags.Default)
        End If
    End Sub

    Private Sub PlayExitSaverWAV()
        ''''' play a sound immediately.
        If SoundOn Then
            ExitSaverWav.SetCurrentPosition(1)
            ExitSaverWav.Play(0, DirectSound.BufferPlayFlags.Default)
        End If
    End Sub

    Private Sub PlayFocusWAV()
        ''''' play a sound immediately.
        If SoundOn Then
            FocusWav.SetCurrentPosition(1)
            FocusWav.Play(0, DirectSound.BufferPlayFlags.Default)
        End If
    End Sub

    Public Sub LoadThemePicker()

        Dim currentTheme As String = ini.ReadString("GENERAL", "THEME", "Default - Default")
        Dim gamecount As Integer
        ClearGameList()
        Dim themeindex As Integer = 0
        gamecount = 0
        For Each fsi As FileSystemInfo In GetAllFileSystemInfos(Application.StartupPath & "\themes", "*.*", "theme.ini", True)
            If TypeOf fsi Is DirectoryInfo Then
                ' The folder names are compared in Windows form, whatever separator the host uses.
                Dim fullname As String = Replace(fsi.FullName, "/", "\")
                If InStr(LCase(fullname), "themes\") > 0 Then
                    Dim themepath As String = Mid(fullname, InStrRev(LCase(fullname), "themes\") + 7)
                    If Not themepath Like "*\*" And File.Exists(fsi.FullName & "\theme.ini") Then
                        gamecount += 1
                        themeindex = themeindex + 1
                        gamelist(themeindex).RomName = fsi.Name
                        gamelist(themeindex).GameName = fsi.Name
                        If LCase(gamelist(themeindex).GameName) = LCase(currentTheme) Then
                            gamelist(themeindex).GameName = "[*] " & gamelist(themeindex).GameName
                        End If
                        gamelist(themeindex).GameInfo = fsi.FullName & "\snap"
                        maxgames = themeindex
                    End If
                End If
            End If
        Next
    End Sub


End Class
