Imports RalveRix.RalveRix
Imports System.Runtime.InteropServices

Namespace Global.RalveRix
Public Class Functions2


    ''' <summary>
    ''' Bodies stay empty because DllImport routes each call to PlayVideoBak.dll. SetLastError lets
    ''' Marshal.GetLastWin32Error read the native error afterwards.
    ''' </summary>
    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function InitializeVideoPlayer() As Integer

    End Function
    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function OpenVideo(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef fileName As String, ByVal hdc As IntPtr, ByVal sound As System.Boolean) As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function UninitializeVideoPlayer() As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function DrawNewFrame(ByVal hdc As IntPtr, ByVal widthScreen As Integer, ByVal heightScreen As Integer, ByVal alpha As System.Byte) As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function StartVideo() As Integer

    End Function


    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function StopVideo() As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function IsPlaying() As Integer

    End Function


    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function VideoComplete() As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function PauseVideo() As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function PlayVideo() As Integer

    End Function

    <DllImport("PlayVideoBak.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
Public Shared Function GetVideoSize() As RECT

    End Function

    ''' <summary>
    ''' Field order and the Integer types must match the native struct exactly, because GetVideoSize
    ''' returns it by value and VB structures lay out fields sequentially.
    ''' </summary>
    Public Structure RECT
        Dim x As Integer
        Dim y As Integer
        Dim width As Integer
        Dim height As Integer
    End Structure
End Class
End Namespace
