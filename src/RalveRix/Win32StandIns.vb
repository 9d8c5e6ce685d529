' Stand-in for the user32.dll functions whose declarations name the program's own structures
' (WINDOWPLACEMENT of Module1, RAWINPUTDEVICE): they act on this program's own windows only.
' The rest of the Windows DLL stand-ins are in stubs/Win32 (namespace StandIn.Win32).
Public Module Win32StandIns
    ''' <summary>Nonzero for an own window; the structure is passed by value, so nothing comes back.</summary>
    Public Function GetWindowPlacement(ByVal hwnd As IntPtr, ByVal lpwndpl As WINDOWPLACEMENT) As Integer
        Return If(hwnd <> IntPtr.Zero AndAlso Control.FromHandle(hwnd) IsNot Nothing, 1, 0)
    End Function

    ''' <summary>Applies showCmd to an own window (as ShowWindow); others are left alone.</summary>
    Public Function SetWindowPlacement(ByVal hwnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Integer
        If hwnd = IntPtr.Zero OrElse Control.FromHandle(hwnd) Is Nothing Then Return 0
        StandIn.Win32.User32.ShowWindow(hwnd, lpwndpl.showCmd)
        Return 1
    End Function

    Public Function SetWindowPlacement(ByVal hwnd As Integer, ByRef lpwndpl As WINDOWPLACEMENT) As Integer
        Return SetWindowPlacement(New IntPtr(hwnd), lpwndpl)
    End Function

    ''' <summary>No raw-input devices here: registering succeeds and no input ever arrives.</summary>
    Public Function RegisterRawInputDevices(ByVal RIDs() As RAWINPUTDEVICE, ByVal uiNumDevices As Integer, ByVal cbSize As Integer) As Boolean
        Return True
    End Function
End Module
