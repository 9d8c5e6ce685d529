Imports System.IO
Imports System.Text

Namespace Global.RalveRix.ShellLink

    ''' <summary>
    ''' Reads the target, working folder and arguments of a Windows shortcut (.lnk) from the file's
    ''' own layout: a 0x4C-byte header with the link flags, an optional item-id list, the LinkInfo
    ''' block (local base path and common path suffix) and the counted strings.
    ''' </summary>
    Public Class ShellShortcut
        Implements IDisposable

        Private _path As String = ""
        Private _workingDirectory As String = ""
        Private _arguments As String = ""

        Public Sub New(ByVal linkPath As String)
            Dim b As Byte() = File.ReadAllBytes(linkPath)
            If b.Length < &H4C OrElse BitConverter.ToInt32(b, 0) <> &H4C Then Exit Sub
            Dim flags As Integer = BitConverter.ToInt32(b, &H14)
            Dim pos As Integer = &H4C
            If (flags And &H1) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos)
            If (flags And &H2) <> 0 AndAlso (flags And &H100) = 0 Then
                Dim infoSize As Integer = BitConverter.ToInt32(b, pos)
                Dim headSize As Integer = BitConverter.ToInt32(b, pos + 4)
                Dim infoFlags As Integer = BitConverter.ToInt32(b, pos + 8)
                If (infoFlags And 1) <> 0 Then
                    If headSize >= &H24 Then
                        _path = ZString(b, pos + BitConverter.ToInt32(b, pos + &H1C), True) & ZString(b, pos + BitConverter.ToInt32(b, pos + &H20), True)
                    Else
                        _path = ZString(b, pos + BitConverter.ToInt32(b, pos + &H10), False) & ZString(b, pos + BitConverter.ToInt32(b, pos + &H18), False)
                    End If
                End If
                pos += infoSize
            End If
            Dim unicode As Boolean = (flags And &H80) <> 0
            Dim relative As String = ""
            ' NAME_STRING, RELATIVE_PATH, WORKING_DIR, COMMAND_LINE_ARGUMENTS, ICON_LOCATION.
            For i As Integer = 0 To 4
                If (flags And (&H4 << i)) = 0 Then Continue For
                Dim count As Integer = BitConverter.ToUInt16(b, pos)
                Dim len As Integer = If(unicode, count * 2, count)
                Dim s As String = If(unicode, Encoding.Unicode, Encoding.Default).GetString(b, pos + 2, len)
                pos += 2 + len
                If i = 1 Then relative = s
                If i = 2 Then _workingDirectory = s
                If i = 3 Then _arguments = s
            Next
            If _path = "" AndAlso relative <> "" Then _path = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(linkPath), relative))
        End Sub

        ' A NUL-terminated string at offset p (one- or two-byte characters).
        Private Shared Function ZString(ByVal b As Byte(), ByVal p As Integer, ByVal wide As Boolean) As String
            Dim e As Integer = p
            If wide Then
                While e + 1 < b.Length AndAlso (b(e) <> 0 OrElse b(e + 1) <> 0) : e += 2 : End While
                Return Encoding.Unicode.GetString(b, p, e - p)
            End If
            While e < b.Length AndAlso b(e) <> 0 : e += 1 : End While
            Return Encoding.Default.GetString(b, p, e - p)
        End Function

        Public ReadOnly Property Path() As String
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property WorkingDirectory() As String
            Get
                Return _workingDirectory
            End Get
        End Property

        Public ReadOnly Property Arguments() As String
            Get
                Return _arguments
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
