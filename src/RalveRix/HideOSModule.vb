Namespace Global.RalveRix
    ''' <summary>
    ''' State and helpers of hideos.exe (ResourcesForm): the words of its command line, a pause that
    ''' keeps the form's messages flowing, and the Windows task bar hidden and shown again.
    ''' </summary>
    Public Module HideOSModule
        Public issecond As Boolean
        Public isquick As Boolean
        Public dohclose As Boolean
        Public autoupdate As Boolean
        Public Tasks As String = ""

        Public Sub Sleeping(ByVal milliseconds As Integer)
            Dim wakeAt As Date = Now.AddMilliseconds(milliseconds)
            Do While Now < wakeAt
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Loop
        End Sub

        Private Sub ShowTray(ByVal cmd As Integer)
            Dim hwnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "Shell_TrayWnd", vbNullString)
            If hwnd <> IntPtr.Zero Then ShowWindow(hwnd, cmd)
        End Sub

        Public Sub HideTaskBar()
            ShowTray(0)
        End Sub

        Public Sub ShowTaskBar()
            ShowTray(5)
        End Sub
    End Module
End Namespace
