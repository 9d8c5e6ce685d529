''' <summary>
''' How ExitWindows ends the session; the first three are Windows' EWX_ values.
''' </summary>
Public Enum RestartOptions
    LogOff = 0
    ShutDown = 1
    Reboot = 2
    Suspend = 100
End Enum

''' <summary>
''' Power requests (log off, shut down, restart, suspend). They never act on this machine: the
''' request is only recorded (LastRequest and a line in LOG\log.txt), and the call returns at once.
''' </summary>
Public Class WindowsController
    ''' <summary>The last request, e.g. "Reboot" or "ShutDown, force"; Nothing before any.</summary>
    Public Shared LastRequest As String

    Public Shared Sub ExitWindows(ByVal how As RestartOptions, ByVal force As Boolean)
        LastRequest = how.ToString() & If(force, ", force", "")
        Log("Power request (not carried out here): " & LastRequest)
    End Sub
End Class
