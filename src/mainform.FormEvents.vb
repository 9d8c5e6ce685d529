' Derives the current game's control layout from a per-game controls INI file and keeps the
' windowed DirectDraw display in step with the form's size and focus. displayCPInit looks up the
' game's section, resets the input-type flags, direction labels and button labels in Module1, then
' fills them from that section. The Resize handler clamps the window to the primary screen,
' recomputes widthScreen and heightScreen, repositions the media player or web browser for some
' list types, and rebuilds the front and back surfaces. The focus handlers refresh the DirectInput
' keyboard and joystick while the form is windowed.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.Win32


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Private Sub displayCPInit()
        Dim altMapped As Boolean
        Dim romKey As String
        ' A clone is looked up under its parent's section, so a game whose CloneOf is "abc" reads
        ' every key from section "abc"; only a game with an empty CloneOf uses its own RomName.
        If Module1.tmpgamelist.CloneOf <> "" Then
            romKey = Module1.tmpgamelist.CloneOf
        Else
            romKey = Module1.tmpgamelist.RomName
        End If
        ' These flags and numplayers are reset first, so a previous game's values never carry
        ' over; a flag becomes True only if at least one of its keys below has a non-empty value.
        Module1.numplayers = 0
        Module1.UsesAnalog = False
        Module1.UsesDial = False
        Module1.UsesPedal = False
        Module1.UsesPaddle = False
        Module1.Usestrackball = False
        Dim hasPlayer2 As Boolean = False
        If controlsini.ReadString(romKey, "P2_AD_STICK_X", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON1", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON2", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON3", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON4", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON5", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_BUTTON6", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_JOYSTICK_DOWN", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_JOYSTICK_LEFT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_JOYSTICK_RIGHT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_JOYSTICK_UP", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_AD_STICK_Y", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_AD_STICK_X_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_AD_STICK_Y_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_DIAL", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_DIAL_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_DIAL_V", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_DIAL_V_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PADDLE", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PADDLE_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PADDLE_V", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PADDLE_V_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PEDAL", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_PEDAL_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_TRACKBALL_X", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_TRACKBALL_X_EXT", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_TRACKBALL_Y", "") <> "" Then hasPlayer2 = True
        If controlsini.ReadString(romKey, "P2_TRACKBALL_Y_EXT", "") <> "" Then hasPlayer2 = True
        ' The match ignores case, so an NPlayers of "2P Sim" becomes "2p sim", matches "*sim*" and
        ' sets numplayers to 2; any other value leaves it at 0.
        If LCase(Module1.tmpgamelist.NPlayers) Like "*sim*" Then Module1.numplayers = 2
        If controlsini.ReadString(romKey, "P1_AD_STICK_X", "") <> "" Then Module1.UsesAnalog = True
        If controlsini.ReadString(romKey, "P1_AD_STICK_Y", "") <> "" Then Module1.UsesAnalog = True
        If controlsini.ReadString(romKey, "P1_AD_STICK_X_EXT", "") <> "" Then Module1.UsesAnalog = True
        If controlsini.ReadString(romKey, "P1_AD_STICK_Y_EXT", "") <> "" Then Module1.UsesAnalog = True
        If controlsini.ReadString(romKey, "P1_DIAL", "") <> "" Then Module1.UsesDial = True
        If controlsini.ReadString(romKey, "P1_DIAL_EXT", "") <> "" Then Module1.UsesDial = True
        If controlsini.ReadString(romKey, "P1_DIAL_V", "") <> "" Then Module1.UsesDial = True
        If controlsini.ReadString(romKey, "P1_DIAL_V_EXT", "") <> "" Then Module1.UsesDial = True
        If controlsini.ReadString(romKey, "P1_PADDLE", "") <> "" Then Module1.UsesPaddle = True
        If controlsini.ReadString(romKey, "P1_PADDLE_EXT", "") <> "" Then Module1.UsesPaddle = True
        If controlsini.ReadString(romKey, "P1_PADDLE_V", "") <> "" Then Module1.UsesPaddle = True
        If controlsini.ReadString(romKey, "P1_PADDLE_V_EXT", "") <> "" Then Module1.UsesPaddle = True
        If controlsini.ReadString(romKey, "P1_PEDAL", "") <> "" Then Module1.UsesPedal = True
        If controlsini.ReadString(romKey, "P1_PEDAL_EXT", "") <> "" Then Module1.UsesPedal = True
        If controlsini.ReadString(romKey, "P1_TRACKBALL_X", "") <> "" Then Module1.Usestrackball = True
        If controlsini.ReadString(romKey, "P1_TRACKBALL_X_EXT", "") <> "" Then Module1.Usestrackball = True
        If controlsini.ReadString(romKey, "P1_TRACKBALL_Y", "") <> "" Then Module1.Usestrackball = True
        If controlsini.ReadString(romKey, "P1_TRACKBALL_Y_EXT", "") <> "" Then Module1.Usestrackball = True
        Module1.altleft = ""
        Module1.altright = ""
        Module1.altup = ""
        Module1.altdown = ""
        Module1.button1 = ""
        Module1.button2 = ""
        Module1.button3 = ""
        Module1.button4 = ""
        Module1.button5 = ""
        Module1.button6 = ""
        ' Missing keys come back as the "" default, so a direction with no mapping keeps an empty
        ' label.
        Module1.altleft = controlsini.ReadString(romKey, "P1_JOYSTICK_LEFT", "")
        Module1.altright = controlsini.ReadString(romKey, "P1_JOYSTICK_RIGHT", "")
        Module1.altup = controlsini.ReadString(romKey, "P1_JOYSTICK_UP", "")
        Module1.altdown = controlsini.ReadString(romKey, "P1_JOYSTICK_DOWN", "")
        altMapped = False
        ' Pedal is not part of this test, so a game whose only P1 analog input is a pedal never
        ' gets labels derived from axes.
        If Module1.Usestrackball OrElse Module1.UsesDial OrElse Module1.UsesPaddle OrElse Module1.UsesAnalog Then
            ' The fallback is used only when all four digital joystick directions are empty, so
            ' any mapped joystick direction keeps the labels read above.
            If controlsini.ReadString(romKey, "P1_JOYSTICK_LEFT", "") = "" AndAlso controlsini.ReadString(romKey, "P1_JOYSTICK_RIGHT", "") = "" AndAlso controlsini.ReadString(romKey, "P1_JOYSTICK_UP", "") = "" AndAlso controlsini.ReadString(romKey, "P1_JOYSTICK_DOWN", "") = "" Then
                ' The four axis values are joined with no separator. If only P1_DIAL is "Turn
                ' Left", altleft becomes "Turn Left"; if P1_DIAL and P1_PADDLE are both set, their
                ' texts run together in one label.
                Module1.altleft = controlsini.ReadString(romKey, "P1_AD_STICK_X", "") & controlsini.ReadString(romKey, "P1_DIAL", "") & controlsini.ReadString(romKey, "P1_PADDLE", "") & controlsini.ReadString(romKey, "P1_TRACKBALL_X", "")
                Module1.altright = controlsini.ReadString(romKey, "P1_AD_STICK_X_EXT", "") & controlsini.ReadString(romKey, "P1_DIAL_EXT", "") & controlsini.ReadString(romKey, "P1_PADDLE_EXT", "") & controlsini.ReadString(romKey, "P1_TRACKBALL_X_EXT", "")
                Module1.altup = controlsini.ReadString(romKey, "P1_AD_STICK_Y", "") & controlsini.ReadString(romKey, "P1_DIAL_V", "") & controlsini.ReadString(romKey, "P1_PADDLE_V", "") & controlsini.ReadString(romKey, "P1_TRACKBALL_Y", "")
                Module1.altdown = controlsini.ReadString(romKey, "P1_AD_STICK_Y_EXT", "") & controlsini.ReadString(romKey, "P1_DIAL_V_EXT", "") & controlsini.ReadString(romKey, "P1_PADDLE_V_EXT", "") & controlsini.ReadString(romKey, "P1_TRACKBALL_Y_EXT", "")
            End If
        End If
        ' The six button labels are read in the same way, and an absent key gives "".
        Module1.button1 = controlsini.ReadString(romKey, "P1_BUTTON1", "")
        Module1.button2 = controlsini.ReadString(romKey, "P1_BUTTON2", "")
        Module1.button3 = controlsini.ReadString(romKey, "P1_BUTTON3", "")
        Module1.button4 = controlsini.ReadString(romKey, "P1_BUTTON4", "")
        Module1.button5 = controlsini.ReadString(romKey, "P1_BUTTON5", "")
        Module1.button6 = controlsini.ReadString(romKey, "P1_BUTTON6", "")
    End Sub

    Private Sub mainform_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub mainform_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' When the windowed form is minimized, the handler returns at once, so the stored screen
        ' sizes and surfaces stay as they were.
        If Me.WindowState = FormWindowState.Minimized And Windowed = True Then
            Exit Sub
        End If
        If (Windowed = True) Then
            ' Everything below needs DirectDraw to have been created already, because the surfaces
            ' are rebuilt from draw.
            If (createddraw = True) Then
                ' For list type 400 the window is forced back to the stored screen size plus
                ' picdiffx and picdiffy (+3), so a user resize is undone and no surfaces are
                ' rebuilt. Setting Width or Height here can raise Resize again.
                If GameListType = 400 Then
                    WIdth = widthScreen + picdiffx
                    Height = heightScreen + picdiffy + 3
                Else
                    ' The window size is clamped to the primary screen first and then its
                    ' position. For example, on a 1920-wide screen with Left 1500 and Width 800,
                    ' the right edge is 2300, so Left becomes 1120. The 640x480 minimum is applied
                    ' after the position clamp.
                    If (WIdth > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) Then Me.WIdth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                    If (Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) Then Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                    If (Left < 0) Then Me.Left = 0
                    If (Top < 0) Then Me.Top = 0
                    If (Left + WIdth > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) Then Me.Left = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - Me.WIdth
                    If (Top + Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) Then Me.Top = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height
                    If WIdth < 640 Then Me.Width = 640
                    If Me.Height < 480 Then Height = 480
                    If Me.Left > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then Me.Left = 0
                    If Me.Top > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then Me.Top = 0

                    ' This reverses the sizing used for type 400: a window 800 wide with picdiffx
                    ' 16 gives widthScreen 784, and the height also drops the extra 3.
                    widthScreen = WIdth - picdiffx
                    heightScreen = Height - picdiffy - 3


                    ' SetSizing is called only after the new widthScreen and heightScreen have
                    ' been stored.
                    SetSizing()
                    ' For list type 600 the player fills the drawing area and PictureBox1 is a
                    ' 140-high strip along its bottom: heightScreen 600 puts the strip's top at
                    ' 460. With a dead zone, the strip moves down by the full DeadZoneY but the
                    ' player only by half.
                    If (GameListType = 600) Then
                        ' Any exception while positioning these controls is swallowed, so the
                        ' surface rebuild below still runs.
                        Try
                            AxWindowsMediaPlayer1.Left = 0
                            AxWindowsMediaPlayer1.Top = 0
                            AxWindowsMediaPlayer1.Width = widthScreen
                            AxWindowsMediaPlayer1.Height = heightScreen
                            PictureBox1.Top = heightScreen - 140
                            PictureBox1.Width = widthScreen
                            PictureBox1.Left = 0
                            PictureBox1.Height = 140
                            If (DeadZoneApplied = True) Then
                                PictureBox1.Left = CInt(DeadZoneX / 2)
                                PictureBox1.Top += DeadZoneY
                                AxWindowsMediaPlayer1.Left = CInt(DeadZoneX / 2)
                                AxWindowsMediaPlayer1.Top = CInt(DeadZoneY / 2)
                            End If

                        Catch
                        End Try
                    End If
                    ' For list type 30 the browser starts 5 pixels left of the area and is 5
                    ' wider. Its top is -5 in arcade mode, otherwise 30. Its height is
                    ' heightScreen minus top plus 5, so heightScreen 600 with top 30 gives 575.
                    ' With a dead zone, Left becomes -5 + DeadZoneX/2 + 5, which is DeadZoneX/2.
                    If (GameListType = 30) Then
                        If ArcadeMode = True Then axWebBrowser1.Top = -5 Else axWebBrowser1.Top = 30
                        axWebBrowser1.Left = -5
                        axWebBrowser1.WIdth = widthScreen + 5
                        axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                        If (DeadZoneApplied = True) Then
                            axWebBrowser1.Left += CInt(DeadZoneX / 2) + 5
                            axWebBrowser1.Top += CInt(DeadZoneY / 2)
                            axWebBrowser1.WIdth = widthScreen
                            axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                        End If
                    End If
                    ' widthScreen minus the distance between widthScreen and 256+plusw. With plusw
                    ' 0, widthScreen 800 gives 800-544 = 256, and widthScreen 200 gives 200-56 =
                    ' 144.
                    GameListTextX = Int(widthScreen - Math.Abs(256 + plusw - widthScreen) * 1)

                    oldselectedgame = -20

                    ' The shared description is cleared and marked as primary, so front is created
                    ' as the display's primary surface.
                    description.Clear()
                    description.SurfaceCaps.PrimarySurface = True
                    ' Any failure while the surfaces are rebuilt is swallowed. Fields that were
                    ' already set to Nothing then stay Nothing rather than pointing at disposed
                    ' surfaces.
                    Try
                        If Not front Is Nothing Then front.Dispose()
                        front = Nothing
                        If Not back Is Nothing Then back.Dispose()
                        back = Nothing


                        front = New Surface(description, draw)
                        ' The description is cleared again and given front's width and height, so
                        ' back is an ordinary off-screen surface the same size as the primary.
                        description.Clear()
                        description.Width = front.SurfaceDescription.Width
                        description.Height = front.SurfaceDescription.Height
                        back = New Surface(description, draw)
                        ' Back and the extra buffers get colour key ck as a source draw key for
                        ' keyed blits.
                        back.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                        ' The two extra buffers are recreated only when DoAlphaAni is on. Both end
                        ' up the size of front, since BackBak2 reuses the description and backbak3
                        ' copies back's size.
                        If DoAlphaAni = True Then
                            If Not BackBak2 Is Nothing Then BackBak2.Dispose()
                            BackBak2 = Nothing
                            If Not backbak3 Is Nothing Then backbak3.Dispose()
                            backbak3 = Nothing
                            BackBak2 = New Surface(description, draw)
                            BackBak2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                            description.Clear()
                            description.Width = back.SurfaceDescription.Width
                            description.Height = back.SurfaceDescription.Height

                            backbak3 = New Surface(description, draw)
                            backbak3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                        End If

                    Catch
                    End Try
                End If
            End If
        End If


    End Sub

    Private Sub mainform_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    End Sub

    ''' <summary>
    ''' There is no Handles clause, so nothing here attaches this method to an event.
    ''' </summary>
    Private Sub mainform_RightToLeftChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' In windowed mode, losing focus and gaining focus both refresh the input devices: the
    ''' keyboard only when KeyboardDirectInput is set and the joystick only when EnableJoystick is
    ''' set.
    ''' </summary>
    Private Sub mainform_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        If (Windowed = True) Then
            If (KeyboardDirectInput = True) Then keyboard.RefreshDevice()
            If EnableJoystick = True Then joy.RefreshDevice()
        End If
    End Sub

    Private Sub mainform_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        If (Windowed = True) Then

            If (KeyboardDirectInput = True) Then keyboard.RefreshDevice()
            If EnableJoystick = True Then joy.RefreshDevice()
        End If
    End Sub

End Class
