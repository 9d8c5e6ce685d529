''' <summary>
''' showlog.exe: RalveRix.exe starts it when it ends with errors; it shows the log, LOG\log.txt
''' in its own folder, at its last line.
''' </summary>
Module ShowLog
    Sub Main()
        ' The folder comes from the path it was started by, which RalveRix writes with a backslash
        ' before the name.
        Dim folder As String = Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\", "/"))
        Dim box As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}
        box.Text = File.ReadAllText(Path.Combine(folder, "LOG", "log.txt"))
        Dim form As New Form With {.Text = "RalveRix log", .StartPosition = FormStartPosition.Manual, .Bounds = Screen.PrimaryScreen.WorkingArea}
        form.Controls.Add(box)
        ' Once shown, the log is scrolled to its end, where the error is.
        AddHandler form.Shown, Sub()
                                   box.Select(box.TextLength, 0)
                                   box.ScrollToCaret()
                               End Sub
        Application.Run(form)
    End Sub
End Module
