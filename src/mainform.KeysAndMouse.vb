Imports System.IO
Imports Microsoft.DirectX.DirectDraw
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports RalveRix.BassLib2
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound
Imports System.Management
Imports AxWMPLib

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Private Sub SpriteAnimate_KeyUp(ByVal sender As Object, _
                          ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        CountNoScreenshots = 0
        ResetKey = True


        If e.KeyCode = Keys.Escape Then
        End If


    End Sub

    Private Function VideoExists(ByVal FilePathWoExt As String) As String

        If File.Exists(FilePathWoExt & ".mpg") Then
            Return FilePathWoExt & ".mpg"
        ElseIf File.Exists(FilePathWoExt & ".avi") Then
            Return FilePathWoExt & ".avi"
        ElseIf File.Exists(FilePathWoExt & ".mpeg") Then
            Return FilePathWoExt & ".mpeg"
        End If

    End Function

    Private Sub SpriteAnimate_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim AllFound As Boolean
        Dim splitsize As String
        Dim found As Boolean
        Dim i As Integer

        If e.KeyCode = Keys.Enter Then
            If e.Alt Then
                If ShowWindowControls Then
                    If GameListType <> 400 OrElse DVDAtMenu <> 1 Then

                        If Not IsV2Theme Then
                            If Windowed Then
                                WriteWindowPos()
                                Windowed = False
                                If GameListType <> 400 Then
                                    If DisplayOnSecondary = False Then
                                        HideOSProcessID = Shell("""" & Application.StartupPath & "\hideos.exe""", AppWinStyle.NormalNoFocus)
                                    Else
                                        HideOSProcessID = Shell("""" & Application.StartupPath & "\hideos.exe""" & "  second", AppWinStyle.NormalNoFocus)
                                    End If
                                    Sleep(1600)
                                    Application.DoEvents()
                                End If
                                widthScreen = Int(IniReadString("GENERAL", "XRESOLUTION", ""))
                                heightScreen = Int(IniReadString("GENERAL", "YRESOLUTION", ""))
                                If Not Windowed Then
                                    If dontswitchres Then
                                        widthScreen = origwidthscreen
                                        heightScreen = origheightscreen
                                    End If
                                End If
                            Else
                                Windowed = True
                            End If
                            SetSizing()

                            front.Dispose()
                            front = Nothing

                            back.Dispose()
                            back = Nothing

                            draw.Dispose()
                            draw = Nothing

                            If Not Windowed Then
                                If GameListType = 400 Then
                                    Application.DoEvents()
                                    InitDirectDraw(True, False, False, False, False)
                                    Left = 0
                                    Top = 0
                                    Width = widthScreen
                                    Height = heightScreen
                                    Refresh()
                                    Application.DoEvents()
                                    Application.DoEvents()
                                Else
                                    InitDirectDraw(False, False, False, False, False)
                                    Refresh()
                                    Application.DoEvents()
                                End If
                            Else
                                InitDirectDraw(False, False, False, False, False)
                                Refresh()
                                Application.DoEvents()
                            End If

                            If GameListType = 600 Then
                                Try
                                    AxWindowsMediaPlayer1.Left = 0
                                    AxWindowsMediaPlayer1.Top = 0
                                    AxWindowsMediaPlayer1.Width = widthScreen
                                    AxWindowsMediaPlayer1.Height = heightScreen


                                    PictureBox1.Top = heightScreen - 140
                                    PictureBox1.Width = widthScreen
                                    PictureBox1.Left = 0
                                    PictureBox1.Height = 140
                                    If DeadZoneApplied Then
                                        PictureBox1.Left = DeadZoneX / 2
                                        PictureBox1.Top += DeadZoneY
                                        AxWindowsMediaPlayer1.Left = DeadZoneX / 2
                                        AxWindowsMediaPlayer1.Top = DeadZoneY / 2
                                    End If
                                Catch
                                End Try
                            End If


                            If GameListType = 30 Then

                                If ArcadeMode = True Then
                                    axWebBrowser1.Top = -5
                                Else
                                    axWebBrowser1.Top = 30
                                End If
                                axWebBrowser1.Left = -5
                                axWebBrowser1.Width = widthScreen + 5
                                axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                                If DeadZoneApplied Then
                                    axWebBrowser1.Left += CInt(DeadZoneX / 2) + 5
                                    axWebBrowser1.Top += CInt(DeadZoneY / 2)
                                    axWebBrowser1.Width = widthScreen
                                    axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
                                End If
                            End If
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If


        VidStopped = True
        KeyPressTimerCount = 0

        If DoClose Then Exit Sub
        If KeyboardDirectInput Then Exit Sub

        Dim VideoFile As String = ""

        If e.KeyCode = Keys.Escape Then
            If Not DoClose Then
                If Not DisableExit OrElse ServiceMode Then ' anything above menu stage, 
                    If gamestage = 5 OrElse GameListType = 400 Then
                        If Not DisableEscape Then
                            If Not RunningGame Then
                                DoClose = True
                                DoneMenuAniRight = False
                                DoneMenuAniLeft = True
                                PlaySelectWAV()
                                VidStop = True
                                If GameListType = 400 Then
                                    DoneMenuAniRight = True
                                    DoneMenuAniLeft = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If e.KeyCode = Keys.S OrElse e.KeyCode = 176 Then
            If GameListType = 400 Then
                VideoFile = "RIGHT"
            Else
                If CurrentStation = "" Then
                    Bass.BASS_ChannelStop(mp3stream)
                End If
            End If
        End If

        If e.KeyCode = Keys.Delete And DisableRemoveGame = False Then
            VideoFile = "DELETE"
        End If

        If e.KeyCode = Keys.A OrElse e.KeyCode = 177 Then
            If GameListType = 400 Then
                VideoFile = "LEFT"
            Else
                min = True
                If CurrentStation = "" Then
                    Bass.BASS_ChannelStop(mp3stream)
                End If
            End If
        End If

        If (e.KeyCode = Keys.Space AndAlso e.Control = True) OrElse (e.Alt AndAlso e.Control) OrElse e.KeyCode = Keys.Home Then
            VideoFile = "HOME"
        End If

        If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.NumPad8 Then
            VideoFile = "UP"
        End If

        If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.NumPad2 Then
            VideoFile = "DOWN"
        End If

        If e.KeyCode = Keys.PageUp OrElse (e.KeyCode = Keys.Up AndAlso e.Control = True) OrElse (e.KeyCode = Keys.NumPad8 AndAlso e.Control = True) Then
            VideoFile = "PAGEUP"
        End If

        If e.KeyCode = Keys.PageDown OrElse (e.KeyCode = Keys.Down AndAlso e.Control = True) OrElse (e.KeyCode = Keys.NumPad2 AndAlso e.Control = True) Then
            VideoFile = "PAGEDOWN"
        End If

        If (e.KeyCode = 38 AndAlso e.Alt = True) OrElse (e.KeyCode = Keys.NumPad8 AndAlso e.Alt) Then
            VideoFile = "VOLUP"
        End If

        If e.KeyCode = 175 Then
            VideoFile = "VOLUPAUT"
        End If

        If (e.KeyCode = Keys.Down AndAlso e.Alt = True) OrElse (e.KeyCode = Keys.NumPad2 AndAlso e.Alt) Then
            VideoFile = "VOLDOWN"
        End If

        If e.KeyCode = 174 Then
            VideoFile = "VOLDOWNAUT"
        End If

        If e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Space Then
            VideoFile = "BACK"
        End If

        If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.NumPad4 Then
            VideoFile = "LEFT"
        End If

        If e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.NumPad6 Then
            VideoFile = "RIGHT"
        End If

        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.D1 Then
            VideoFile = "ENTER"
        End If

        If e.KeyCode = Keys.D1 AndAlso e.Alt = True Then
            VideoFile = "RECORD"
        End If

        If EnableAlphaPage Then

            If (e.KeyCode = Keys.Left AndAlso e.Control = True) OrElse e.KeyCode = Keys.NumPad4 AndAlso e.Control = True Then
                VideoFile = "ALPHAPAGEUP"
            End If

            If (e.KeyCode = Keys.Right AndAlso e.Control = True) OrElse e.KeyCode = Keys.NumPad6 AndAlso e.Control = True Then
                VideoFile = "ALPHAPAGEDOWN"
            End If


        End If

        If GameListType = 45 OrElse GameListType = 400 Then

            If e.KeyCode = 179 Then VideoFile = "1"

            If e.KeyCode = 176 Then VideoFile = "RIGHT"
            If e.KeyCode = 177 Then VideoFile = "LEFT"

        Else

            If e.KeyCode = 179 OrElse e.KeyCode = 178 Then


                If GameListType <> 400 Then

                    'play/pause button
                    If Bass.BASS_ChannelIsActive(mp3stream) <> Bass.PlayingMode.Stopped AndAlso fade <> 0 AndAlso fade <> 6 Then
                        If fade <> 0 Then fade = 0
                        soundplaying = False
                    Else
                        soundplaying = True
                        If fade <> 1 Then fade = 1
                    End If
                Else
                    VideoFile = "1"
                End If

            End If
        End If

        If e.KeyCode = Keys.Tab AndAlso (Windowed = False And (widthScreen * heightScreen <= 589824)) Then
            VideoFile = "FLIP"
        End If

        If VideoFile = "" AndAlso (e.Control = True) Then
            VideoFile = "1"
        End If

        If VideoFile = "" AndAlso gamestage <> 10 AndAlso GameListType <> 30 AndAlso GameListType <> 45 AndAlso GameListType <> 8 AndAlso GameListType <> 7 AndAlso GameListType <> 60 AndAlso gamelist(1).RomName <> "" Then

            If e.KeyCode >= Asc("A") AndAlso e.KeyCode <= Asc("Z") Then

                found = False
                For i = 1 To UBound(gamelist)
                    If gamelist(i).GameName <> "" Then
                        If Asc(LCase(Mid(gamelist(i).GameName, 1, 1))) = (97) + e.KeyCode - 65 Then
                            gamelisttop = i
                            selectedgame = i
                            Exit For
                        End If
                    End If
                Next i

            End If

            If e.KeyCode >= Asc("2") And e.KeyCode <= Asc("9") Then

                Select Case e.KeyCode
                    Case Keys.D2
                        splitsize = "a"
                    Case Keys.D3
                        splitsize = "d"
                    Case Keys.D4
                        splitsize = "g"
                    Case Keys.D5
                        splitsize = "j"
                    Case Keys.D6
                        splitsize = "m"
                    Case Keys.D7
                        splitsize = "p"
                    Case Keys.D8
                        splitsize = "t"
                    Case Keys.D9
                        splitsize = "w"

                End Select


                AllFound = False
                For i = 1 To UBound(gamelist)
                    If gamelist(i).GameName <> "" Then
                        If Asc(LCase(Mid(gamelist(i).GameName, 1, 1))) = Asc(splitsize) Then
                            gamelisttop = i
                            selectedgame = i
                            Exit For
                        End If
                    End If
                Next i

            End If
        End If

        If (e.KeyCode = Keys.D1 AndAlso e.Alt = True) OrElse e.KeyCode = Keys.Enter AndAlso e.Alt = True Then
            VideoFile = "MENU"
        End If

        If e.KeyCode = Keys.D1 AndAlso e.Control = True AndAlso e.Alt Then
            VideoFile = "INFO"
        End If


        e.Handled = True
        If VideoFile = "" Then Exit Sub

        KeyPressStatusActual = VideoFile
        KeyWait = 0
        KeyPressStatusDone = False
        ResetKey = False

    End Sub


    Private Sub RalveRixMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown, PictureBox1.MouseDown

        Dim x As Point = New Point(e.X, e.Y)
        Dim Video As String
        Video = Nothing
        If ArcadeMode Then Exit Sub

        If e.Button = Windows.Forms.MouseButtons.Middle Then

            KeyPressStatusActual = "ENTER"
            ResetKey = True
            Exit Sub

        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then

            If DialogBox.Enabled = True Then

                MouseIsDown = True
                LastMouseIsDown = True
            Else
                LastMouseIsDown = False
                MouseIsDown = True

            End If

        Else
            KeyPressStatusActual = "BACK"
            ResetKey = True
        End If

        KeyPressTimerCount = 0
        CursorShowTimerCount = 0
        If LastMouseShow = 0 Then
            Cursor.Show()
            LastMouseShow = 1
        End If
    End Sub

    Private Sub RalveRixMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp, PictureBox1.MouseUp


        MouseIsDown = False

    End Sub

    Private Function LoadSoundFile(ByVal name As String, ByRef ApplicationBuffer As Microsoft.DirectX.DirectSound.SecondaryBuffer) As Boolean
        Try
            ApplicationBuffer = New Microsoft.DirectX.DirectSound.SecondaryBuffer(name, ApplicationDevice)
        Catch ex As Microsoft.DirectX.DirectSound.SoundException
            Return False
        End Try

        Return True
    End Function

    Private Sub ShowSelectedItem(ByVal xt As Integer, ByVal yt As Integer, ByVal widtht As Integer, ByVal heightt As Integer, ByVal textt As String)

        Dim targetrect As Rectangle
        Dim sourcerect As Rectangle

        SelectedFrame = SelectedFrame + 1

        sourcerect.X = 0
        sourcerect.Y = 0
        sourcerect.Width = 10
        sourcerect.Height = 10

        SelectedFrame = 2

        Select Case SelectedFrame

            Case 1

                back.Draw(targetrect, surfaceselected1, sourcerect, DrawWait)

            Case 2

            Case 3

            Case 4

            Case 5

            Case 7

            Case 8

            Case 9

            Case 10

            Case 11

            Case 12

            Case 13

            Case 14

            Case 15

            Case 16

            Case 17

            Case 18

            Case 19

            Case 20

            Case 21

            Case 22

            Case 24

            Case 27

            Case 28

            Case 29

            Case 30

        End Select


    End Sub

End Class
