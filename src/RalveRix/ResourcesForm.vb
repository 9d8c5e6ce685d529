' Shows a cover form over the primary or second screen and either keeps it on top while the main
' program runs or performs an automatic update. Main sets flags in HideOSModule from the command
' line and then constructs the form. The constructor shows the form and pumps messages until the
' form is closed, so Main only reaches Application.Exit afterwards. Timer1 drives everything else:
' each tick re-pins the form to its screen, then runs the update, closes the form when the main
' program is gone, or adjusts TopMost.
Imports RalveRix.RalveRix
Namespace Global.RalveRix
Public Class ResourcesForm

#Region "Main"

    ''' <summary>
    ''' Switches are matched after LCase: sec, uic and close as substrings anywhere in an argument,
    ''' autoupdate and nothemes only as whole arguments. The second-screen flag is set only when
    ''' more than one screen exists, which the AllScreens(1) lookups rely on. The function returns
    ''' the Integer default 0.
    ''' </summary>
    Public Shared Function Main(ByVal CmdArgs() As String) As Integer
        'First, check to see if a second screen is being used.  If so, save it so this can be picked up when the app is loaded
        If CmdArgs.Length > 0 Then
            For counter As Integer = 0 To UBound(CmdArgs)
                If LCase(CmdArgs(counter)) Like "*sec*" Then
                    If UBound(Screen.AllScreens) > 0 Then
                        HideOSModule.issecond = True
                    End If
                End If
                If LCase(CmdArgs(counter)) Like "*uic*" Then
                    HideOSModule.isquick = True
                End If
                If LCase(CmdArgs(counter)) Like "*close*" Then
                    HideOSModule.dohclose = True
                End If
                If LCase(CmdArgs(counter)) = "autoupdate" Then
                    HideOSModule.autoupdate = True
                End If
                If LCase(CmdArgs(counter)) = "nothemes" Then
                    ' Appended verbatim to the installer's command line in the update sequence.
                    HideOSModule.Tasks = " /TASKS=""!themes"""
                End If
            Next
        End If
        ' Does not return until the form has been closed.
        Dim App As New ResourcesForm
        Application.Exit()
    End Function

#End Region

#Region "Events"

    Sub New()
        MyBase.New()
        InitializeComponent()
        ' As on Windows: no scaling by Mono's own measure of the font, and a form no wider than
        ' the largest window (Windows' Form keeps to MaxWindowTrackSize; Mono's doesn't).
        Me.AutoScale = False
        Me.Width = Math.Min(Me.Width, SystemInformation.MaxWindowTrackSize.Width)

        ' The form is placed at the chosen screen's top-left corner and only grown here, never
        ' shrunk, to cover that screen.
        If Not HideOSModule.issecond Then
            Me.Left = 0
            Me.Top = 0
            If Me.Width < Screen.PrimaryScreen.Bounds.Width Then Me.Width = Screen.PrimaryScreen.Bounds.Width
            If Me.Height < Screen.PrimaryScreen.Bounds.Height Then Me.Height = Screen.PrimaryScreen.Bounds.Height
        Else
            Me.Left = Screen.AllScreens(1).Bounds.Left
            Me.Top = Screen.AllScreens(1).Bounds.Top
            If Me.Width < Screen.AllScreens(1).Bounds.Width Then Me.Width = Screen.AllScreens(1).Bounds.Width
            If Me.Height < Screen.AllScreens(1).Bounds.Height Then Me.Height = Screen.AllScreens(1).Bounds.Height
        End If

        Me.Show()
        'now that it is showing, keeep it that way...
        While Me.Created
            Application.DoEvents()
            If Not HideOSModule.isquick Then
                HideOSModule.Sleeping(700)
            Else
                HideOSModule.Sleeping(700)
            End If
        End While

    End Sub

    Private Sub ResourcesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Windows.Forms.Cursor.Hide()
        ' Later assignments win, so autoupdate or close gives a 1 ms interval even when quick is
        ' also set; with none set the interval is left unchanged.
        If HideOSModule.isquick Then Timer1.Interval = 45
        If HideOSModule.dohclose Then Timer1.Interval = 1
        If HideOSModule.autoupdate Then Timer1.Interval = 1
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Re-applied on every tick so the form keeps covering its screen if something moves or
        ' shrinks it.
        If Not HideOSModule.issecond Then
            Me.Left = 0
            Me.Top = 0
            If Me.Width < Screen.PrimaryScreen.Bounds.Width Then Me.Width = Screen.PrimaryScreen.Bounds.Width
            If Me.Height < Screen.PrimaryScreen.Bounds.Height Then Me.Height = Screen.PrimaryScreen.Bounds.Height
        Else
            Me.Left = Screen.AllScreens(1).Bounds.Left
            Me.Top = Screen.AllScreens(1).Bounds.Top
            If Me.Width < Screen.AllScreens(1).Bounds.Width Then Me.Width = Screen.AllScreens(1).Bounds.Width
            If Me.Height < Screen.AllScreens(1).Bounds.Height Then Me.Height = Screen.AllScreens(1).Bounds.Height
        End If
        ' The whole update runs inside this one tick: show a status image, stop the listed
        ' processes, download the installer, run it and wait, start a relaunch batch file, then
        ' close this form. Any exception lands in the Catch below.
        If HideOSModule.autoupdate Then
            Try
                HideOSModule.HideTaskBar()
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "\MEDIA\AutoUpdate1.png")
                PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
                PictureBox1.Dock = DockStyle.Fill
                PictureBox1.Visible = True
                PictureBox1.Refresh()
                Me.TopMost = False
                HideOSModule.Sleeping(6000)
                Me.Refresh()
                ' we will shutdown RalveRix and RalveRixConfig in this timer tick, so next timer tick will be after shutdown and before startup
                'so, now shutdown any windows and processes
                Dim p As System.Diagnostics.Process
                Dim closed As Boolean = True
                ' Each matching process is first asked to close its main window. After the 4000
                ' pause, whatever still runs is killed. Per-process failures are ignored so that
                ' one process cannot stop the update.
                For Each p In System.Diagnostics.Process.GetProcessesByName("gameexconfig")
                    Try
                        closed = True
                        p.CloseMainWindow()
                    Catch ex As Exception
                    End Try
                Next
                For Each p In System.Diagnostics.Process.GetProcessesByName("ralverix")
                    Try
                        closed = True
                        p.CloseMainWindow()
                    Catch ex As Exception
                    End Try
                Next
                If closed Then HideOSModule.Sleeping(4000)
                For Each p In System.Diagnostics.Process.GetProcessesByName("gameexconfig")
                    Try
                        p.Kill()
                    Catch ex As Exception
                    End Try
                Next
                For Each p In System.Diagnostics.Process.GetProcessesByName("ralverix")
                    Try
                        p.Kill()
                    Catch ex As Exception
                    End Try
                Next
                'ok, seems to be down, lets get the new one
                Dim objRequest As System.Net.WebRequest = System.Net.WebRequest.Create("https://downloads.example/ralverix/downloadgameex.aspx")
                If TypeOf objRequest Is System.Net.HttpWebRequest Then
                    CType(objRequest, System.Net.HttpWebRequest).UserAgent = ("RalveRix")
                End If
                Dim objResponse As System.Net.WebResponse = objRequest.GetResponse
                Dim fileDate As Date
                Dim tempByteArray() As Byte = Nothing
                Try
                    If TypeOf objResponse Is System.Net.HttpWebResponse Then
                        fileDate = CType(objResponse, System.Net.HttpWebResponse).LastModified
                    End If
                    Dim stream As System.IO.Stream = objResponse.GetResponseStream()
                    Dim tempBinaryReader As New System.IO.BinaryReader(stream)
                    ' Reads until the stream ends or 20971520 bytes (20 MiB) are read, whichever
                    ' comes first, so a larger download is cut off at that size.
                    tempByteArray = tempBinaryReader.ReadBytes(20971520)
                Finally
                    objResponse.Close()
                End Try
                If Not System.IO.Directory.Exists(Application.StartupPath & "\DATA\AutoUpdate") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\DATA\AutoUpdate")
                End If
                ' An earlier download is deleted first. The write length UBound + 1 is the number
                ' of bytes actually read.
                If System.IO.File.Exists(Application.StartupPath & "\DATA\AutoUpdate\RalveRixSetup.exe") Then System.IO.File.Delete(Application.StartupPath & "\DATA\AutoUpdate\RalveRixSetup.exe")
                Dim fs As System.IO.Stream = System.IO.File.Create(Application.StartupPath & "\DATA\AutoUpdate\RalveRixSetup.exe")
                fs.Write(tempByteArray, 0, UBound(tempByteArray) + 1)
                fs.Flush()
                fs.Close()
                'Finally, we run the new InnoSetup
                HideOSModule.Sleeping(400)
                PictureBox1.Image = Image.FromFile(Application.StartupPath & "\MEDIA\AutoUpdate2.png")
                PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
                PictureBox1.Dock = DockStyle.Fill
                PictureBox1.Visible = True
                PictureBox1.Refresh()
                Me.TopMost = False
                Me.Refresh()
                ' Wait is True, so this tick blocks until the installer exits. The switches ask it
                ' to run without prompts, and Tasks adds a task switch only when nothemes was
                ' given.
                Shell("""" & Application.StartupPath & "\DATA\AutoUpdate\RalveRixSetup.exe" & """" & " /SUPPRESSMSGBOXES /VERYSILENT /NOCANCEL" & HideOSModule.Tasks, AppWinStyle.NormalFocus, True)
                ' The batch file switches to the startup drive using the path's first two
                ' characters (C: from C:\Apps), changes to the startup folder, runs sleep.exe
                ' twice and starts the main program with -quick.
                Dim BatchFile As System.IO.StreamWriter = System.IO.File.CreateText(Application.StartupPath & "\DATA\runit.bat")
                BatchFile.WriteLine("@ECHO OFF")
                BatchFile.WriteLine(Mid(Application.StartupPath, 1, 2))
                BatchFile.WriteLine("CD """ & Application.StartupPath & """")
                BatchFile.WriteLine("sleep.exe")
                BatchFile.WriteLine("sleep.exe")
                BatchFile.WriteLine("ralverix.exe -quick")
                BatchFile.Flush()
                BatchFile.Close()
                ' Started hidden and without waiting, so this form can close while the batch file
                ' delays the relaunch.
                Shell("""" & Application.StartupPath & "\DATA\runit.bat" & """", AppWinStyle.Hide)
                HideOSModule.ShowTaskBar()
                Try
                    Me.Focus()
                    Me.Enabled = True ' Mono ignores Close on a disabled form
                    Me.Close()
                Catch
                End Try
            Catch ex As Exception
                ' Stopping the timer first keeps a short interval from retrying the update on
                ' every tick while the message box is open.
                Timer1.Stop()
                HideOSModule.ShowTaskBar()
                MessageBox.Show(Me, "Auto update could not be completed: " & ex.Message, "RalveRix")
                Try
                    ' The main program is restarted only if no process with that name is running,
                    ' since the update may already have stopped it.
                    If UBound(System.Diagnostics.Process.GetProcessesByName("ralverix")) < 0 Then
                        Shell("""" & Application.StartupPath & "\ralverix.exe"" -quick", AppWinStyle.NormalFocus)
                    End If
                Catch
                End Try
                Try
                    Me.Focus()
                    Me.Enabled = True ' Mono ignores Close on a disabled form
                    Me.Close()
                Catch
                End Try
            End Try
        Else
            ' FindAll drops this process's own entry, so the form closes when no other process of
            ' that name exists or the close switch was given. With close set, that happens on the
            ' first 1 ms tick.
            If UBound(Array.FindAll(System.Diagnostics.Process.GetProcessesByName("RalveRix"), Function(p) p.Id <> System.Diagnostics.Process.GetCurrentProcess().Id)) < 0 OrElse HideOSModule.dohclose Then
                HideOSModule.ShowTaskBar()
                Me.Focus()
                Me.Enabled = True ' Mono ignores Close on a disabled form
                Me.Close()
            Else
                Dim OtherAppRunning As Boolean
                OtherAppRunning = False
                ' While either listed process runs, TopMost is dropped so that program's window
                ' can sit above this form. Once neither runs, TopMost is set again; both checks
                ' write TopMost only when it changes.
                If UBound(System.Diagnostics.Process.GetProcessesByName("daphne")) >= 0 OrElse UBound(System.Diagnostics.Process.GetProcessesByName("gameexconfig")) >= 0 Then
                    'I tried using windows API calls to disable the cursor and other clicks, but this method was hard to code while still allowing
                    ' a launched program (daphne) to get cursor movement from the mouse.  This takes the mouse out of the way until the program quits
                    OtherAppRunning = True
                    If Me.TopMost Then Me.TopMost = False
                End If
                If Not OtherAppRunning AndAlso Not (Me.TopMost) Then Me.TopMost = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The taskbar is restored whatever closes the form. Errors are swallowed so that nothing here
    ''' can stop the close.
    ''' </summary>
    Private Sub ResourcesForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            HideOSModule.ShowTaskBar()
            Me.Focus()
        Catch
        End Try
    End Sub
#End Region

End Class
End Namespace
