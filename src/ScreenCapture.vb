''' <summary>
''' Screen captures into a Bitmap, through Graphics.CopyFromScreen.
''' </summary>
Public Class ScreenCapture

    Private Shared Function Grab(ByVal area As Rectangle) As Bitmap
        If area.Width <= 0 OrElse area.Height <= 0 Then area = Screen.PrimaryScreen.Bounds
        Dim bmp As New Bitmap(area.Width, area.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(area.Location, Point.Empty, area.Size)
        End Using
        Return bmp
    End Function

    Public Shared Function GrabScreen() As Bitmap
        Return Grab(Screen.PrimaryScreen.Bounds)
    End Function

    ''' <summary>
    ''' The window's screen bounds when it is one of the program's own windows; otherwise the whole
    ''' screen.
    ''' </summary>
    Public Shared Function GrabWindow(ByVal hWnd As Integer) As Bitmap
        Dim c As Control = Control.FromHandle(New IntPtr(hWnd))
        If c Is Nothing Then Return GrabScreen()
        Return Grab(If(c.Parent Is Nothing, c.Bounds, c.Parent.RectangleToScreen(c.Bounds)))
    End Function

    Public Shared Function GrabActiveWindow() As Bitmap
        Dim f As Form = Form.ActiveForm
        If f Is Nothing Then Return GrabScreen()
        Return Grab(f.Bounds)
    End Function
End Class
