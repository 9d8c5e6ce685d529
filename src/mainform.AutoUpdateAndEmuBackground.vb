' Runs the self-update hand-off and loads the emulator background for the main form. AutoUpdate
' closes and then kills any running gxupdate and hideos processes. It then copies hideos.exe over
' gxupdate.exe and starts a hidden batch file that launches that copy. LoadEmuBak builds
' DirectDraw surfaces for the emulator screen, either from a background video or from a still
' image. It reads and replaces shared form state: curBak, surfacebak, emusurfacebak, the
' BackgroundVideos and surfacevideos slots, and the video player.
Imports System.drawing.Graphics
Imports System.drawing.Bitmap
Imports System.IO.Directory
Imports System.IO.Path
Imports System.IO.File
Imports System.math
Imports System.IO
Imports System.Xml.XmlDataDocument
Imports System.Security.Cryptography
Imports System.Collections.Hashtable
Imports System.Diagnostics.process
Imports System.threading
Imports System.array
Imports System.Convert
Imports System.Data.DataTable
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectSound
Imports System.Runtime.InteropServices
Imports System.Environment


Imports Microsoft.win32
Imports Microsoft.DirectX.DirectInput

Partial Public Class mainform
    Inherits System.Windows.Forms.Form



#Region " Declarations "


#End Region

    ''' <summary>
    ''' Always returns True once the hand-off is started; it does not wait for the updater, which
    ''' runs in a separate cmd process.
    ''' </summary>
    Function AutoUpdate() As Boolean

        Log("Performing Automic Update")
        LoadSettings()

        ' Settings read and written here come from DATA\AutoUpdate\Config.ini under the startup
        ' folder, not from the settings loaded just above.
        Dim RalveRixIniUpdate As IniReader = New IniReader(Application.StartupPath & "\DATA\AutoUpdate\Config.ini")

        'Close/Kill update.exe Proccess
        Dim procs() As Process = Process.GetProcessesByName("gxupdate")

        ' Processes are first asked to close their main window, with a 3-second pause after each
        ' one. The list is then queried again so only those still running are killed.
        For Each proc In procs

            ' Errors are ignored so a process that has already exited does not stop the loop.
            On Error Resume Next
            proc.CloseMainWindow()
            On Error GoTo 0
            Sleep(3000)

        Next

        ' Killing gxupdate must come before the copy further down, because a running gxupdate.exe
        ' would keep its file locked and the overwrite would fail.
        procs = Process.GetProcessesByName("gxupdate")

        For Each proc In procs

            On Error Resume Next
            proc.Kill()
            On Error GoTo 0
            Sleep(3000)

        Next

        ' The same close-then-kill sequence is repeated for hideos, the file used as the copy
        ' source.
        procs = Process.GetProcessesByName("hideos")

        For Each proc In procs

            On Error Resume Next
            proc.CloseMainWindow()
            On Error GoTo 0
            Sleep(3000)

        Next

        procs = Process.GetProcessesByName("hideos")

        For Each proc In procs

            On Error Resume Next
            proc.Kill()
            On Error GoTo 0
            Sleep(3000)

        Next

        'Copy update exe into RalveRix and run that
        System.IO.File.Copy("" & Application.StartupPath & "\hideos.exe", "" & Application.StartupPath & "\gxupdate.exe", True)

        ' The updater gets "autoupdate". It gets "autoupdate nothemes" when NoThemes is on, or
        ' when both default theme folders are missing.
        Dim Args As String = "autoupdate"

        If IsON(RalveRixIniUpdate.ReadString("SETTINGS", "NoThemes", "FALSE")) = True Or _
        (System.IO.Directory.Exists("" & Application.StartupPath & "\themes\Default - Galaxian") = False And _
        System.IO.Directory.Exists("" & Application.StartupPath & "\themes\Default - Dark Gloss") = False) _
        Then
            Args = Args & " " & "nothemes"
        End If


        Dim wfilel As System.IO.StreamWriter
        ' The batch file is rewritten on every call. The updater is started from this script
        ' rather than directly, so it runs from the startup folder.
        wfilel = File.CreateText("" & Application.StartupPath & "\DATA\runit.bat")
        wfilel.WriteLine("@ECHO OFF")
        ' This is the drive of the startup path, for example "D:" from "D:\Games\RalveRix". CD alone
        ' does not change the drive in cmd.
        wfilel.WriteLine("" & Mid(Application.StartupPath, 1, 2))
        wfilel.WriteLine("CD " & """" & Application.StartupPath & """")
        ' sleep.exe is run twice in a row, giving this program time to exit before gxupdate
        ' starts.
        wfilel.WriteLine("sleep.exe")
        wfilel.WriteLine("sleep.exe")
        wfilel.WriteLine("gxupdate.exe " & Args)
        wfilel.Flush()
        wfilel.Close()

        ' Shell returns immediately, and the cmd window is hidden.
        Shell("""" & Application.StartupPath & "\DATA\runit.bat" & """", AppWinStyle.Hide)


        ' DoingUpdate tells the rest of the form an update hand-off is under way.
        DoingUpdate = True

        ' Update is set to False so the next start does not trigger another update. The Version
        ' entry is overwritten in the same file.
        RalveRixIniUpdate.Write("SETTINGS", "Update", "False")
        RalveRixIniUpdate.Write("SETTINGS", "Version", "")

        Return True
    End Function

    ''' <summary>
    ''' Loads a background only when advanced graphics are on and the emulator background is not
    ''' already current. When HasCustomBak is False, nothing new is loaded, and surfacebak simply
    ''' takes whatever emusurfacebak already holds.
    ''' </summary>
    Private Sub LoadEmuBak()
        'EmuBacks
        If advancedGfx = True Then

            If Not curBak = BakSelected.emu Then
                If HasCustomBak = True Then
                    description.Clear()

                    Dim emubakslot As BakSelected = BakSelected.emu
                    ' With no per-emulator background, the theme's shared emubak video and image
                    ' are used.
                    If Emulators(CurEmulator).Background = "" Then
                        Dim tmp As String = ""
                        tmp = VideoExists(Application.StartupPath & themedir & "emubak")
                        If tmp <> "" Then
                            ' A playing video is stopped and the player reset first, because
                            ' OpenVideo below reuses the same player.
                            If Functions2.IsPlaying() Then
                                StopVideo()
                                UninitializeVideoPlayer()
                                InitializeVideoPlayer()
                            End If

                            ' The video is opened only to read its size. The player is reset again
                            ' after the surface is made, so nothing is left playing.
                            OpenVideo(tmp, hdc, False)

                            With BackgroundVideos(emubakslot)
                                .used = True
                                .filename = tmp
                                .width = GetVideoSize().width
                                .height = GetVideoSize().height
                            End With


                            description.Clear()
                            ' The video surface copies the back buffer's format but takes the
                            ' video's width and height.
                            description = back.SurfaceDescription
                            description.Width = BackgroundVideos(emubakslot).width
                            description.Height = BackgroundVideos(emubakslot).height

                            surfacevideos(emubakslot) = New Surface(description, draw)
                            StopVideo()
                            UninitializeVideoPlayer()
                            InitializeVideoPlayer()
                        Else
                            BackgroundVideos(emubakslot).used = False
                        End If

                        ' The description is cleared so the video sizes set above do not carry
                        ' over into the image surface.
                        description.Clear()
                        ' emubak.png is preferred. The code falls back to emubak.bmp without
                        ' checking it exists, so a theme with neither makes FromFile throw.
                        If System.IO.File.Exists(Application.StartupPath & themedir & "emubak.png") = True Then
                            img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak.png")

                        Else
                            img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak.bmp")
                        End If
                        ' The image is stretched to the full screen size; for example, a 640x480
                        ' image becomes 1024x768 on a 1024x768 screen.
                        Dim bit As Bitmap = New Bitmap(widthScreen, heightScreen)
                        g = Graphics.FromImage(bit)
                        g.DrawImage(img, 0, 0, widthScreen, heightScreen)
                        g.Dispose()
                        img.Dispose()

                        Try
                            ' The old surface is released before it is replaced, and any error
                            ' from Dispose is swallowed.
                            If Not emusurfacebak Is Nothing Then
                                emusurfacebak.Dispose()
                                emusurfacebak = Nothing
                            End If
                        Catch ex As Exception

                        End Try


                        emusurfacebak = New Surface(bit, description, draw)
                    Else
                        'Unload Previous EMUBAK if exists
                        Try
                            If Not emusurfacebak Is Nothing Then
                                emusurfacebak.Dispose()
                                emusurfacebak = Nothing
                            End If
                        Catch ex As Exception

                        End Try

                        'custom emu bak
                        Dim tmp As String = ""
                        ' Here the emulator's Background value names a file in the theme folder,
                        ' without an extension.
                        tmp = VideoExists(Application.StartupPath & themedir & Emulators(CurEmulator).Background)

                        emubakslot = BakSelected.emu

                        If tmp <> "" Then
                            If Functions2.IsPlaying() Then
                                StopVideo()
                                UninitializeVideoPlayer()
                                InitializeVideoPlayer()
                            End If

                            OpenVideo(tmp, hdc, False)

                            With BackgroundVideos(emubakslot)
                                .used = True
                                .filename = tmp
                                .width = GetVideoSize().width
                                .height = GetVideoSize().height
                            End With

                            description.Clear()
                            description = back.SurfaceDescription
                            description.Width = BackgroundVideos(emubakslot).width
                            description.Height = BackgroundVideos(emubakslot).height

                            surfacevideos(emubakslot) = New Surface(description, draw)
                            StopVideo()
                            UninitializeVideoPlayer()
                            InitializeVideoPlayer()

                            ' When the custom background is a video, the still surface still comes
                            ' from the shared emubak image.
                            description.Clear()
                            If System.IO.File.Exists(Application.StartupPath & themedir & "emubak.png") = True Then
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak.png")

                            Else
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak.bmp")
                            End If
                            Dim bit As Bitmap = New Bitmap(widthScreen, heightScreen)
                            g = Graphics.FromImage(bit)
                            g.DrawImage(img, 0, 0, widthScreen, heightScreen)

                            emusurfacebak = New Surface(bit, description, draw)
                        Else
                            BackgroundVideos(emubakslot).used = False


                            description.Clear()
                            ' Images are tried in this order: the emulator's own .png, then its
                            ' own .bmp, then emubak.png, and finally emubak.bmp.
                            If System.IO.File.Exists(Application.StartupPath & themedir & Emulators(CurEmulator).Background & "." & "png") = True Then
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & Emulators(CurEmulator).Background & "." & "png")
                            ElseIf System.IO.File.Exists(Application.StartupPath & themedir & Emulators(CurEmulator).Background & "." & "bmp") = True Then
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & Emulators(CurEmulator).Background & "." & "bmp")
                            ElseIf System.IO.File.Exists(Application.StartupPath & themedir & "emubak" & "." & "png") = True Then
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak" & "." & "png")
                            Else
                                img = System.Drawing.Image.FromFile(Application.StartupPath & themedir & "emubak" & "." & "bmp")
                            End If
                            Dim bit As Bitmap = New Bitmap(widthScreen, heightScreen)
                            g = Graphics.FromImage(bit)
                            g.DrawImage(img, 0, 0, widthScreen, heightScreen)

                            emusurfacebak = New Surface(bit, description, draw)
                        End If
                    End If


                End If

                ' Whichever surface was built becomes the one drawn as the current background.
                surfacebak = emusurfacebak
            End If
        End If


    End Sub

End Class
