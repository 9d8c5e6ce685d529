' Fades the BASS global stream volume in or out on a timer, and runs the current emulator on the
' selected game to capture a screenshot as its snap. Fade_Tick is a small state machine driven by
' the shared fields fade and fadevol: state 0 lowers the volume and then pauses the music and
' ambient streams, states 1 and 4 restart them and raise the volume, and states 3 and 6 are
' resting states. LaunchCreateSnap writes a batch file from the emulator's command template, hides
' the form and starts the batch through the command shell. It then waits, saves the screen as a
' PNG in the emulator's snap path, and closes every process whose name matches the executable
' taken from the command.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports RalveRix.HelperClasses
Imports System.Management
Imports System.Threading.Thread
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports Microsoft.DirectX
Imports System.Drawing.Rectangle
Imports System.Drawing.Image
Imports System.Runtime.InteropServices
Imports DX = Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports RalveRix.VideoPlaybackWindow
Imports RalveRix.BassLib2.Bass

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region "MP3 Player Code"

    ''' <summary>
    ''' Runs on each TimerFade tick. A fade of 0 fades out and a fade of 1 fades in, and fadevol
    ''' carries the current level between ticks. Ticks in state 6 or state 3 change nothing.
    ''' </summary>
    Private Sub Fade_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerFade.Tick

        If fade = 6 Then Exit Sub

        ' Each tick moves the volume by one twelve-and-a-half-th of the target, so a full fade
        ' takes about 13 ticks whatever MusicVolume is. For a MusicVolume of 10000 the step is
        ' 800. Volumes below 12.5 would give a step of 0, so the step is held at 1 or more.
        Dim FadeMult As Integer = Int(MusicVolume / 12.5)
        If FadeMult < 1 Then FadeMult = 1

        If fade = 0 Then
            ' Fading out from 10000 in steps of 800 reaches 400 after 12 ticks and -400 on the
            ' 13th, which triggers the pause below. This means fadevol can end below zero.
            If fadevol > 0 Then
                fadevol = fadevol - FadeMult
                BASS_SetConfig(BassConfigOptions.BASS_CONFIG_GVOL_STREAM, fadevol)
            End If
            ' Reaching zero or less moves to resting state 6, so later ticks exit at once. The
            ' streams are paused rather than stopped, so a later fade-in resumes them from the
            ' same position.
            If fadevol <= 0 And fade <> 6 Then
                fade = 6
                BASS_ChannelPause(mp3stream)
                If AmbMP3 <> 0 Then BASS_ChannelPause(AmbMP3)
            End If
        End If
        If fade = 1 Or fade = 4 Then
            ' Playback starts only once fadevol is non-negative. After a fade-out that ended at
            ' -400, the first fade-in tick only raises the level to 400; the next tick starts the
            ' streams and sets state 4, which keeps this block from starting them again. The music
            ' stream plays only when OKTOPLAY is True, while the ambient stream plays whenever its
            ' handle is nonzero.
            If fadevol >= 0 And fade <> 4 Then
                fade = 4
                If OKTOPLAY = True Then BASS_ChannelPlay(mp3stream, False)
                If AmbMP3 <> 0 Then BASS_ChannelPlay(AmbMP3, False)
            End If
            If fadevol < MusicVolume Then
                fadevol = fadevol + FadeMult
                BASS_SetConfig(BassConfigOptions.BASS_CONFIG_GVOL_STREAM, fadevol)
            End If
            ' The last step can overshoot: 9600 plus 800 gives 10400 against a target of 10000.
            ' The configured volume is therefore set to exactly MusicVolume, and state 3 ends the
            ' fade-in.
            If fadevol >= MusicVolume And fade <> 3 Then
                fade = 3
                BASS_SetConfig(BassConfigOptions.BASS_CONFIG_GVOL_STREAM, MusicVolume)
            End If
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Launches the selected game on the current emulator, captures the screen to a PNG named after
    ''' the ROM in the emulator's snap path, and then shuts the emulator down.
    ''' </summary>
    Public Sub LaunchCreateSnap()
        ' An active video preview is stopped and its player is rebuilt, and oldBak is reset to
        ' notselected.
        If Functions2.IsPlaying() = 1 Then
            Functions2.StopVideo()
            Functions2.UninitializeVideoPlayer()
            Functions2.InitializeVideoPlayer()
            oldBak = BakSelected.notselected
        End If

        LCDText.PageStatus = "Creating Snaps:"
        LCDText.SongMovie = ""
        LCDText.Item = ""

        Dim npid As Integer
        Dim xsysfile As String
        Dim xcmdstart As String
        Dim xsystemp As String
        Dim ysystem As Integer
        Dim ysysemp As System.Diagnostics.Process
        Dim ysupower As Integer
        Dim yprocactivename As String
        Dim appline, gamar As String
        Dim yroms As Integer


        ysystem = CurEmulator
        ' The batch file is run by cmd.exe when it exists in the system path, and by command.com
        ' otherwise.
        If System.IO.File.Exists(GetSystemPath() & "\cmd.exe") = True Then
            xsysfile = "cmd.exe"
        Else
            xsysfile = "command.com"
        End If
        Dim appfile As System.IO.StreamWriter
        ' The batch file is rewritten on every launch. Its first line is the first two characters
        ' of the working path, such as "D:" from "D:\Emus\Mame", because CD alone does not change
        ' the current drive.
        appfile = File.CreateText(Application.StartupPath & "\DATA\runitgame.bat")
        Dim drive As String
        appfile.WriteLine(Strings.Left(Emulators(ysystem).WorkingPath, 2))
        drive = Strings.Left(Emulators(ysystem).WorkingPath, 2)
        appfile.WriteLine("CD """ & Emulators(ysystem).WorkingPath & """")
        ' The command template is lowercased before substitution, so placeholders match in any
        ' case, while the substituted ROM names and paths keep their own case. For example,
        ' "MAME.EXE [ROM]" with RomName "pacman" writes "mame.exe pacman".
        gamar = Trim(LCase(Emulators(ysystem).Command))
        gamar = Replace(gamar, "[romfile]", gamelist(selectedgame).GameInfo)
        gamar = Replace(gamar, "[rom]", gamelist(selectedgame).RomName)
        gamar = Replace(gamar, "[workingpath]", Emulators(ysystem).WorkingPath)
        gamar = Replace(gamar, "[snappath]", Emulators(ysystem).SnapPath)
        gamar = Replace(gamar, "[rompath]", Emulators(ysystem).RomPath)
        appfile.WriteLine(gamar)
        appfile.Flush()
        appfile.Close()

        ' xcmdstart is only written to the log; the launch below runs the batch file instead.
        xcmdstart = xsysfile & " /c " & drive & " " & gamar
        xsystemp = """" & Application.StartupPath & "\DATA\runitgame.bat" & """"
        Log("Running: " & xcmdstart)
        Application.DoEvents()
        Thread.Sleep(50)
        Thread.Sleep(50)
        ysupower = 0
        Dim ymute As New VolControl.Class1
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Sleep(50)
        Application.DoEvents()
        Application.DoEvents()
        ' The form is hidden before launch and is made visible again only on the early return
        ' after the process lookup fails.
        Me.Visible = False
        Application.DoEvents()
        Application.DoEvents()
        KeyPressStatus = ""

        Try
            ' Shell returns the process ID of the hidden command shell, not of the emulator that
            ' the shell starts. Any launch exception is swallowed, and npid then stays 0.
            npid = Shell(xsysfile & " /c " & xsystemp, AppWinStyle.Hide)
        Catch
        End Try
        If Emulators(ysystem).AlsoLaunch <> "" Then
            Log("Also Launching: """ & Replace(LCase(Emulators(ysystem).AlsoLaunch), "[apppath]", Application.StartupPath) & """")
            Try
                ' The AlsoLaunch command is lowercased, [apppath] is replaced by the startup
                ' folder, and the result is quoted and started with a normal focused window
                ' alongside the emulator.
                Shell("""" & Trim(Replace(LCase(Emulators(ysystem).AlsoLaunch), "[apppath]", Application.StartupPath)) & """", 1)
            Catch
            End Try
        End If
        If Emulators(ysystem).SendKeys <> "" Then
            Application.DoEvents()
            Try
                ' WaitBeforeKeys is a delay in milliseconds given to the emulator before the
                ' configured key sequence is sent.
                Sleep(Emulators(ysystem).WaitBeforeKeys)
                Application.DoEvents()
                APISendKeys(Emulators(ysystem).SendKeys, True)
                Application.DoEvents()
                Sleep(100)
                Application.DoEvents()
            Catch
            End Try
        End If
        Sleep(1000)
        Application.DoEvents()
        Sleep(500)
        Application.DoEvents()
        ' After about 1.5 seconds the shell process is looked up by npid. If it has already exited
        ' or never started, the lookup throws, the form is shown again and no snap is taken.
        Try
            yprocactivename = Process.GetProcessById(npid).ProcessName
        Catch
            Me.Visible = True
            Exit Sub
        End Try

        ' yroms holds the count, minus one, of processes that share the shell's name. The capture
        ' below runs only if that count is unchanged and at least one such process is still
        ' running.
        yroms = UBound(Process.GetProcessesByName(yprocactivename))

        ' This derives the process name to close from the command. For example, "..\mame.exe
        ' pacman" becomes "mame" once everything up to the last slash is dropped. Process names
        ' carry no ".exe", so the cut before ".exe" lets them match. Up to
        ' nine leading spaces and eight leading dots are removed.
        If InStr(gamar, ".exe") > 0 Then
            ' gamar is already lowercase, so ".exe" is found whatever case the template used.
            appline = Mid(gamar, 1, InStr(gamar, ".exe") - 1)
            appline = Mid(appline, InStrRev(appline, "\") + 1)
            appline = Mid(appline, InStrRev(appline, "/") + 1)
            appline = Replace(appline, "/", "")
            appline = Replace(appline, "\", "")
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
        ElseIf InStr(Trim(gamar), " ") > 0 Then
            appline = Mid(Trim(gamar), 1, InStr(Trim(gamar), " ") - 1)
            appline = Replace(appline, "/", "")
            appline = Replace(appline, "\", "")
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = " " Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
            If Mid(appline, 1, 1) = "." Then appline = Mid(appline, 2)
        End If

        KeyPressStatusActual = ""
        KeyPressStatus = ""
        If UBound(Process.GetProcessesByName(yprocactivename)) = yroms Then
            If UBound(Process.GetProcessesByName(yprocactivename)) >= 0 Then
                ' A SnapPause of 99 means waiting for a key instead of a delay. The capture
                ' happens when Escape or BrowserBack is seen down.
                If SnapPause <> 99 Then
                    ' SnapPause is a delay in milliseconds between the process checks above and
                    ' the capture.
                    Sleep(SnapPause)
                    SaveScreen(Emulators(ysystem).SnapPath & "\" & gamelist(selectedgame).RomName & ".png", Drawing.Imaging.ImageFormat.Png)
                Else
                    Do
                        Sleep(5)
                    Loop Until GetAsyncKeyState(Keys.BrowserBack) <> 0 Or GetAsyncKeyState(Keys.Escape) <> 0
                    SaveScreen(Emulators(ysystem).SnapPath & "\" & gamelist(selectedgame).RomName & ".png", Drawing.Imaging.ImageFormat.Png)
                End If
                Application.DoEvents()
                Sleep(100)
                Application.DoEvents()
                Try
                ' Each process whose name equals appline, ignoring case, is asked to close its
                ' main window and given about 1.3 seconds. It is then killed, closed and disposed,
                ' each step in its own Try so that one failure does not skip the rest. An
                ' exception outside those blocks, such as one from CloseMainWindow, ends this
                ' whole scan through the outer Try.
                For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses
                    ysysemp = p
                    If UCase(ysysemp.ProcessName) = UCase(appline) Then
                        ysysemp.CloseMainWindow()
                        Application.DoEvents()
                        Sleep(400)
                        Application.DoEvents()
                        Sleep(400)
                        Application.DoEvents()
                        Sleep(500)
                        Try
                            ysysemp.Kill()
                            Sleep(500)
                            Application.DoEvents()
                            Sleep(400)
                        Catch yexits As Exception
                        End Try
                        Try
                            ysysemp.Close()
                            Sleep(500)
                            Application.DoEvents()
                            Sleep(400)
                        Catch exception1 As Exception
                        End Try
                        Try
                            ysysemp.Dispose()
                            Sleep(400)
                            Application.DoEvents()
                            Sleep(400)
                        Catch yexit As Exception
                        End Try
                        Sleep(300)
                        Application.DoEvents()
                        Sleep(300)
                    End If
                Next p
                Catch
                End Try
                Sleep(400)
                Application.DoEvents()
                Try
                    ' A second scan repeats the sequence for any matching process still listed
                    ' after the first. Here CloseMainWindow is guarded as well, so a failure there
                    ' moves on to Kill instead of ending the scan.
                    For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses
                        ysysemp = p
                        If UCase(ysysemp.ProcessName) = UCase(appline) Then
                            Try
                                ysysemp.CloseMainWindow()
                                Application.DoEvents()
                                Sleep(300)
                                Application.DoEvents()
                                Sleep(300)
                                Application.DoEvents()
                                Sleep(500)
                            Catch yexit As Exception

                            End Try
                            Try
                                ysysemp.Kill()
                                Sleep(400)
                                Application.DoEvents()
                                Sleep(400)
                            Catch yexits As Exception

                            End Try
                            Try
                                ysysemp.Close()
                                Sleep(400)
                                Application.DoEvents()
                                Sleep(400)
                            Catch exception1 As Exception

                            End Try
                            Try
                                ysysemp.Dispose()
                                Sleep(500)
                                Application.DoEvents()
                                Sleep(500)
                            Catch yexit As Exception

                            End Try
                            Sleep(400)
                            Application.DoEvents()
                            Sleep(400)
                        End If
                    Next p
                Catch
                End Try
            End If
        End If
    End Sub
End Class
