Partial Public Class mainform
    ''' <summary>
    ''' Made by Main: creates the settings files and device objects the pieces use, starts a fresh
    ''' log, initialises RalveRix, then runs the frame loop while the form exists. A second copy of
    ''' the program does not start.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Windows sizes the form as its designer has it; Mono would scale it at load by its own
        ' measure of the font against AutoScaleBaseSize, past the screen's edges.
        AutoScale = False
        DeleteLogFile()
        If PrevInstance() Then Exit Sub
        ini = New IniReader(Application.StartupPath & "\RalveRix.ini")
        Gameini = New IniReader(Application.StartupPath & "\DATA\gamelist.ini")
        GameStatsini = New IniReader(Application.StartupPath & "\DATA\gamestats.ini")
        vol = New VolControl.Class1
        joy = New joystick
        keyboard = New keyboard
        AlbumArt = New ArtDownloader.Class1
        ' The character frames are indexed by character code, the icon frames by game (seven sheets
        ' of 1,000), the background videos by BakSelected section.
        ReDim menutextframe(255), menutextframe2(255), menutextframe3(255), menutextframe4(255), menutextframe6(255), menutextframe7(255)
        ReDim standardtextframe(255), standardtextframe2(255)
        ReDim ICONframe(7000)
        ReDim surfacevideos(BakSelected.radio)
        If Not InitRalveRix(False, "", False) Then
            ExitWithErrors()
            Exit Sub
        End If
        While Me.Created
            ProcessNextFrame()
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Loads a picture file into a Bitmap through the file system, so paths written with
    ''' backslashes load on every platform; the file is not kept open.
    ''' </summary>
    Private Shared Function BitmapFromFile(ByVal path As String) As Bitmap
        Return New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(path)))
    End Function
End Class
