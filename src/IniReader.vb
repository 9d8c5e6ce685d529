Imports System.IO
Imports System.Text

''' <summary>
''' Windows-style ini file: sections and keys match without regard to case, the value is the text
''' after the first "=", trimmed. The file is read again on every call, since other code rewrites it.
''' </summary>
Public Class IniReader
    Private ReadOnly _file As String

    Public Sub New(ByVal file As String)
        _file = file
    End Sub

    Public ReadOnly Property Filename() As String
        Get
            Return _file
        End Get
    End Property

    Private Function ReadLines() As List(Of String)
        Try
            If File.Exists(_file) Then Return New List(Of String)(File.ReadAllLines(_file, Encoding.Default))
        Catch
        End Try
        Return New List(Of String)
    End Function

    Private Shared Function SectionName(ByVal line As String) As String
        Dim t As String = line.Trim()
        If t.StartsWith("[") AndAlso t.IndexOf("]"c) > 0 Then Return t.Substring(1, t.IndexOf("]"c) - 1).Trim()
        Return Nothing
    End Function

    Private Shared Function KeyName(ByVal line As String) As String
        Dim t As String = line.Trim()
        If t.StartsWith(";") OrElse t.IndexOf("="c) < 0 Then Return Nothing
        Return t.Substring(0, t.IndexOf("="c)).Trim()
    End Function

    ' Finds the section's header line and the line of the key in it (-1 when absent), and the
    ' last non-blank line of the section.
    Private Shared Sub Find(ByVal lines As List(Of String), ByVal section As String, ByVal key As String, ByRef head As Integer, ByRef keyLine As Integer, ByRef lastLine As Integer)
        head = -1 : keyLine = -1 : lastLine = -1
        For i As Integer = 0 To lines.Count - 1
            Dim s As String = SectionName(lines(i))
            If s IsNot Nothing Then
                If head >= 0 Then Exit For
                If String.Equals(s, section, StringComparison.OrdinalIgnoreCase) Then head = i : lastLine = i
            ElseIf head >= 0 Then
                If lines(i).Trim() <> "" Then lastLine = i
                If keyLine < 0 AndAlso String.Equals(KeyName(lines(i)), key, StringComparison.OrdinalIgnoreCase) Then keyLine = i
            End If
        Next
    End Sub

    Public Function ReadString(ByVal section As String, ByVal key As String, Optional ByVal defVal As String = "") As String
        If String.IsNullOrEmpty(section) OrElse String.IsNullOrEmpty(key) Then Return defVal
        Dim lines As List(Of String) = ReadLines()
        Dim head, keyLine, lastLine As Integer
        Find(lines, section.Trim(), key.Trim(), head, keyLine, lastLine)
        If keyLine < 0 Then Return defVal
        Dim l As String = lines(keyLine)
        Return l.Substring(l.IndexOf("="c) + 1).Trim()
    End Function

    Public Function ReadInteger(ByVal section As String, ByVal key As String, ByVal defVal As Integer) As Integer
        Dim v As Integer
        If Integer.TryParse(ReadString(section, key, ""), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v) Then Return v
        Return defVal
    End Function

    Public Sub Write(ByVal section As String, ByVal key As String, ByVal value As String)
        If String.IsNullOrEmpty(section) OrElse String.IsNullOrEmpty(key) Then Exit Sub
        Try
            Dim lines As List(Of String) = ReadLines()
            Dim head, keyLine, lastLine As Integer
            Find(lines, section.Trim(), key.Trim(), head, keyLine, lastLine)
            Dim entry As String = key.Trim() & "=" & value
            If keyLine >= 0 Then
                lines(keyLine) = entry
            ElseIf head >= 0 Then
                lines.Insert(lastLine + 1, entry)
            Else
                lines.Add("[" & section.Trim() & "]")
                lines.Add(entry)
            End If
            File.WriteAllText(_file, String.Join(vbCrLf, lines.ToArray()) & vbCrLf, Encoding.Default)
        Catch
            ' Like WritePrivateProfileString, a failed write (e.g. a missing folder) is not an error.
        End Try
    End Sub
End Class
