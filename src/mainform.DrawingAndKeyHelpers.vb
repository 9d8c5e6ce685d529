Imports System.Runtime.InteropServices

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Text and shapes drawn on g are anti-aliased only while AntiAliasFonts is on. Callers turn
    ''' it off when the sheet's background is a colour key, since blended edge pixels would miss
    ''' the key.
    ''' </summary>
    Public Sub SetAntiAlias(ByVal g As Graphics)
        If AntiAliasFonts Then
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Else
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            g.SmoothingMode = Drawing2D.SmoothingMode.None
        End If
    End Sub

    ''' <summary>
    ''' Turns a locked 32-bit surface a quarter turn clockwise: width and height are the source's,
    ''' the destination is height pixels wide and width high. Source pixel (x, y) goes to
    ''' destination index x * height + (height - 1 - y), as CreateRotateArrays maps it.
    ''' </summary>
    Public Shared Function SurfaceRotate(ByVal srcBits As IntPtr, ByVal destBits As IntPtr, ByVal width As Integer, ByVal height As Integer) As Integer
        Dim src(width * height - 1) As Integer
        Dim dest(width * height - 1) As Integer
        Marshal.Copy(srcBits, src, 0, src.Length)
        For y As Integer = 0 To height - 1
            Dim row As Integer = y * width
            Dim col As Integer = height - 1 - y
            For x As Integer = 0 To width - 1
                dest(x * height + col) = src(row + x)
            Next
        Next
        Marshal.Copy(dest, 0, destBits, dest.Length)
        Return 0
    End Function

    ''' <summary>The same quarter turn for a 16-bit surface.</summary>
    Public Shared Function SurfaceRotateSix(ByVal srcBits As IntPtr, ByVal destBits As IntPtr, ByVal width As Integer, ByVal height As Integer) As Integer
        Dim src(width * height - 1) As Short
        Dim dest(width * height - 1) As Short
        Marshal.Copy(srcBits, src, 0, src.Length)
        For y As Integer = 0 To height - 1
            Dim row As Integer = y * width
            Dim col As Integer = height - 1 - y
            For x As Integer = 0 To width - 1
                dest(x * height + col) = src(row + x)
            Next
        Next
        Marshal.Copy(dest, 0, destBits, dest.Length)
        Return 0
    End Function

    ''' <summary>
    ''' Reads the auto-update switches of the main settings again (as InitRalveRix does), right
    ''' before AutoUpdate starts the updater.
    ''' </summary>
    Public Sub LoadSettings()
        DoAutoUpdate = IsON(ini.ReadString("General", "AutoUpdate", "False"))
        If ini.ReadString("General", "AutoUpdate", "") = "1" Then
            DoAutoUpdateAsk = True
            DoAutoUpdate = True
        End If
    End Sub

    ' The key timeline of video creation (LaunchSelectedMAMEGame) does its own waiting between
    ' these calls, so each one just sends the keys.
    Public Function SendKeysVideo(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Return Functions.SendKeys(keys, wait)
    End Function

    Public Function SendKeysStart(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Return Functions.SendKeys(keys, wait)
    End Function

    Public Function SendKeysStart2(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Return Functions.SendKeys(keys, wait)
    End Function

    Public Function SendKeysStart3(ByVal keys As Byte(), ByVal wait As Boolean) As Integer
        Return Functions.SendKeys(keys, wait)
    End Function
End Class
