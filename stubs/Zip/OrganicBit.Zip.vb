' Stand-in for OrganicBit.Zip (ZipReader/ZipWriter/ZipEntry): a working zip reader and writer over System.IO.Compression.
Imports System.IO.Compression

Namespace OrganicBit.Zip

    Public Class ZipEntry
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ZipReader
        Private ReadOnly fileName As String
        Private current As Stream

        ' Opens the archive once so a missing or broken file throws here, as the callers expect.
        Public Sub New(fileName As String)
            Me.fileName = fileName
            Using z = Open()
            End Using
        End Sub

        Private Function Open() As ZipArchive
            Return New ZipArchive(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), ZipArchiveMode.Read)
        End Function

        ' Positions on the named entry (case-insensitive); throws when the zip has no such entry.
        Public Sub Seek(entryName As String)
            Dim wanted = entryName.Replace("\", "/")
            Using z = Open()
                For Each e In z.Entries
                    If String.Equals(e.FullName.Replace("\", "/"), wanted, StringComparison.OrdinalIgnoreCase) Then
                        Dim m As New MemoryStream()
                        Using s = e.Open()
                            s.CopyTo(m)
                        End Using
                        m.Position = 0
                        current = m
                        Return
                    End If
                Next
            End Using
            Throw New FileNotFoundException("No entry " & entryName & " in " & fileName)
        End Sub

        Public Function Read(buffer As Byte(), index As Integer, count As Integer) As Integer
            If current Is Nothing Then Throw New InvalidOperationException("No entry selected")
            Return current.Read(buffer, index, Math.Min(count, buffer.Length - index))
        End Function

        Public Sub Close()
            current = Nothing
        End Sub
    End Class

    Public Class ZipWriter
        Private ReadOnly zip As ZipArchive
        Private current As Stream

        Public Sub New(fileName As String)
            zip = New ZipArchive(New FileStream(fileName, FileMode.Create), ZipArchiveMode.Create)
        End Sub

        Public Sub AddEntry(entry As ZipEntry)
            If current IsNot Nothing Then current.Dispose()
            current = zip.CreateEntry(entry.Name).Open()
        End Sub

        Public Sub Write(buffer As Byte(), index As Integer, count As Integer)
            current.Write(buffer, index, count)
        End Sub

        Public Sub Close()
            If current IsNot Nothing Then current.Dispose()
            current = Nothing
            zip.Dispose()
        End Sub
    End Class

End Namespace
