' Stand-in for gdi32.dll's GetDeviceCaps: the screen's colour depth and size.
Namespace StandIn.Win32
    Public Module Gdi32
        ''' <summary>BITSPIXEL (12), HORZRES (8), VERTRES (10) of the primary screen; others 0.</summary>
        Public Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
            Select Case nIndex
                Case 12 : Return Screen.PrimaryScreen.BitsPerPixel
                Case 8 : Return Screen.PrimaryScreen.Bounds.Width
                Case 10 : Return Screen.PrimaryScreen.Bounds.Height
            End Select
            Return 0
        End Function
    End Module
End Namespace
