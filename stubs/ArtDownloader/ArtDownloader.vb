' Stand-in for ArtDownloader (album and DVD cover downloads from web servers that can't be reached here): finds nothing, writes nothing.
Namespace ArtDownloader

    Public Class Class1
        Public Sub DownloadArt(path As String, file As String, album As String, artistAlbum As String, artist As String)
        End Sub

        Public Sub DownloadDVDArt(path As String, file As String, album As String, artistAlbum As String, artist As String)
        End Sub
    End Class

End Namespace
