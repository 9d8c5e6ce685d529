' Builds the karaoke track list from the configured karaoke folder and can reload the playlist
' from a file. LoadKaroake compares a fresh scan of *.cdg and *.kar files with the listing saved
' in KaraokeFiles.dat. When they match, it rebuilds MPL, currenttracks and playlist from the
' KaraokeData.dat cache; otherwise it fills them from the scan and rewrites both cache files. The
' three arrays are filled in step from index 1, optionally shuffled, and written to Playlist.txt,
' and then MusicPlayListFile is set. LoadPlayList reads the file named by MusicPlayListFile back
' into playlist, again from index 1.
#Region " Imports "

Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic
Imports System.data.SqlClient
Imports System.IO
Imports System.Management
Imports ICSharpCode.SharpZipLib.Zip


#End Region

''' <summary>
''' Summary description for mainform.
''' </summary>
Partial Public Class mainform
  Inherits System.Windows.Forms.Form

  Public Sub LoadKaroake(Optional ByVal startup As Boolean = False, Optional ByVal JustPLs As Boolean = False, Optional ByVal restore As Boolean = False)
		Dim x As Integer
		Dim dloop As Integer
		ReDim MPL(1)
		ReDim currenttracks(1)
		ReDim playlist(1)
    ' The arrays are reset before this check, so an early exit still leaves each of them with an
    ' empty slot at index 1.
    If OrigNag = True Then Exit Sub

    JukeStatus = 0
    JukeBoxLoaded = False
    KaraokeLoaded = True
    currentsong = 1

    Try
      ' A missing folder, or any exception while checking it, exits with KaraokeLoaded already
      ' True and JukeBoxLoaded already False.
      If Not IO.Directory.Exists(iniReadString("KARAOKE", "PATH", "C:\NOTHINGNESS")) Then
        Exit Sub
      End If
    Catch
			Exit Sub
		End Try

    Dim rt As Integer
    Dim loop2 As Integer
    Dim s As System.IO.StreamReader
    Dim SW2 As System.IO.StreamWriter
    Dim Temp_MPL() As MediaPlayList

    rt = 1
    x = 1
    Dim Line As String
    Dim loop1 As Integer = 1
		Dim nonmusicsong As String
    Dim TrackList As String = ""
    Dim tmp As String = ""
    Dim lng As Long
    Dim findpos As Integer
    Dim SW As System.IO.StreamWriter

    findpos = -1


    ' TrackList is only built when the saved listing exists; otherwise it stays "" and the cache
    ' test below fails.
    If IO.File.Exists(Application.StartupPath & "\DATA\KaraokeFiles.dat") Then
      s = IO.File.OpenText(Application.StartupPath & "\DATA\KaraokeFiles.dat")
      tmp = s.ReadToEnd()
      s.Close()
      ' The path is normalised first: doubled backslashes are collapsed and forward slashes become
      ' backslashes.
      For Each FileInf As FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(iniReadString("KARAOKE", "PATH", "C:\NOTHINGNESS"), "\\", "\"), "/", "\"), "", "*.cdg;*.kar", True)
        If Not TypeOf FileInf Is DirectoryInfo Then
          TrackList &= vbCrLf & FileInf.FullName
        End If
      Next
    End If


    lng = 0
    If IO.File.Exists(Application.StartupPath & "\DATA\KaraokeData.dat") Then
      Dim sfi As New FileInfo(Application.StartupPath & "\DATA\KaraokeData.dat")
      lng = sfi.Length
    End If


    ' Every listing entry is prefixed with vbCrLf, so the cache is used only if the same files are
    ' found in the same scan order and the data file is longer than 10 bytes.
    If lng > 10 And tmp <> "" And tmp = TrackList And IO.File.Exists(Application.StartupPath & "\DATA\KaraokeData.dat") Then
      Log("Loading Karaoke Cache")
      s = IO.File.OpenText(Application.StartupPath & "\DATA\KaraokeData.dat")
      tmp = s.ReadToEnd()
      s.Close()
      ReDim Preserve MPL(1)
      ReDim Preserve currenttracks(1)
      ReDim Preserve playlist(1)
      If InStr(tmp, vbCrLf) > 0 Then
        Dim strArray() As String
        Dim strarray2() As String
        strArray = Split(tmp, vbCrLf)
        ' Each record holds the path followed by Track, Title, Artist, Album, Genre, Duration and
        ' SourceURL, separated by "-||-". Lines without the separator, such as the empty first
        ' line, are skipped.
        For findpos = 0 To UBound(strArray)
          If InStr(strArray(findpos), "-||-") > 0 Then
            strarray2 = Split(strArray(findpos), "-||-")
            playlist(rt) = strarray2(0)
            MPL(rt).Track = strarray2(1)
            MPL(rt).Title = strarray2(2)
            MPL(rt).Artist = strarray2(3)
            MPL(rt).Album = strarray2(4)
            MPL(rt).Genre = strarray2(5)
            MPL(rt).Duration = strarray2(6)
            MPL(rt).SourceURL = strarray2(7)
            currenttracks(rt).Track = strarray2(1)
            currenttracks(rt).Title = strarray2(2)
            currenttracks(rt).Artist = strarray2(3)
            currenttracks(rt).Album = strarray2(4)
            currenttracks(rt).Genre = strarray2(5)
            currenttracks(rt).Duration = strarray2(6)
            currenttracks(rt).SourceURL = strarray2(7)
            rt += 1
            ' Growth is in large steps: at rt = 2 with an upper bound of 1, all three arrays grow
            ' to 2602.
            If rt > UBound(currenttracks) Then
              ReDim Preserve MPL(rt + 2600)
              ReDim Preserve currenttracks(rt + 2600)
              ReDim Preserve playlist(rt + 2600)
            End If
          End If
        Next
        ' Trimming to rt - 1 makes the upper bound the last filled record, so the unused spare
        ' slots are dropped.
        ReDim Preserve MPL(rt - 1)
        ReDim Preserve currenttracks(rt - 1)
        ReDim Preserve playlist(rt - 1)
      End If
    Else
      Log("No Karaoke Cache, scanning files")
      tmp = ""
      TrackList = ""
      ReDim Preserve MPL(1)
      ReDim Preserve currenttracks(1)
      ReDim Preserve playlist(1)
      For Each FileInf As FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(iniReadString("KARAOKE", "PATH", "C:\NOTHINGNESS"), "\\", "\"), "/", "\"), "", "*.cdg;*.kar", True)
        If Not TypeOf FileInf Is DirectoryInfo Then
          Dim mp3located As Boolean = False
          TrackList &= vbCrLf & FileInf.FullName
          Try
            playlist(rt) = FileInf.FullName
            ' Duration is a fixed "2:00" for every scanned file, because no file is opened to read
            ' its length.
            MPL(rt).Duration = "2:00"
            MPL(rt).SourceURL = FileInf.FullName
            ' The title is the file name without its extension, for example "Song One.cdg" becomes
            ' "Song One". A name with no dot gives Mid a length of -1, which throws and goes to
            ' the Catch below.
            MPL(rt).Title = Mid(FileInf.Name, 1, InStrRev(FileInf.Name, ".") - 1)
            currenttracks(rt).Track = MPL(rt).Track
            currenttracks(rt).Title = MPL(rt).Title
            currenttracks(rt).Artist = MPL(rt).Artist
            currenttracks(rt).Album = MPL(rt).Album
            currenttracks(rt).Genre = MPL(rt).Genre
            currenttracks(rt).Duration = "2:00"
            currenttracks(rt).SourceURL = FileInf.FullName
            ' These lines build the same "-||-" record format that the cache branch splits, one
            ' record per vbCrLf-prefixed line.
            tmp &= vbCrLf
            tmp &= playlist(rt)
            tmp &= "-||-" & MPL(rt).Track
            tmp &= "-||-" & MPL(rt).Title
            tmp &= "-||-" & MPL(rt).Artist
            tmp &= "-||-" & MPL(rt).Album
            tmp &= "-||-" & MPL(rt).Genre
            tmp &= "-||-" & MPL(rt).Duration
            tmp &= "-||-" & MPL(rt).SourceURL
            rt += 1
            If rt > UBound(currenttracks) Then
              ReDim Preserve MPL(rt + 2600)
              ReDim Preserve currenttracks(rt + 2600)
              ReDim Preserve playlist(rt + 2600)
            End If
          Catch ex As Exception
            ' On failure the slot is blanked and rt is not advanced, so the next file overwrites
            ' the same slot.
            Try
              MPL(rt).Track = ""
              MPL(rt).Title = ""
              MPL(rt).Artist = ""
              MPL(rt).Album = ""
              MPL(rt).Genre = ""
              MPL(rt).Duration = ""
              MPL(rt).SourceURL = ""
              currenttracks(rt).Track = ""
              currenttracks(rt).Title = ""
              currenttracks(rt).Artist = ""
              currenttracks(rt).Album = ""
              currenttracks(rt).Genre = ""
              currenttracks(rt).Duration = ""
              currenttracks(rt).SourceURL = ""
              playlist(rt) = ""
            Catch ex2 As Exception
            End Try
          End Try
        End If
      Next
      ' Both cache files are rewritten together, so an unchanged folder takes the cache branch on
      ' the next call.
      SW2 = IO.File.CreateText(Application.StartupPath & "\DATA\KaraokeData.dat")
      SW2.Write(tmp)
      SW2.Flush()
      SW2.Close()
      SW2 = IO.File.CreateText(Application.StartupPath & "\DATA\KaraokeFiles.dat")
      SW2.Write(TrackList)
      SW2.Flush()
      SW2.Close()
    End If
    ' With no tracks, rt is still 1 and the arrays end with an upper bound of 0. The checks
    ' further down test UBound before reading playlist(1).
    ReDim Preserve MPL(rt - 1)
    ReDim Preserve currenttracks(rt - 1)
    ReDim Preserve playlist(rt - 1)
    Try

		Catch ex As Exception
		End Try

    Try
		Catch ex As Exception
		End Try

    Try
		Catch ex As Exception
		End Try

    Dim temp_currenttracks() As MediaPlayList
    ReDim Temp_MPL(0)
    ReDim temp_currenttracks(0)

		' Each index is swapped with a random index from 1 to UBound. With UBound = 10, Rnd * 9
		' rounds to 0 through 9, so loop2 is 1 through 10. Randomize reseeds on roughly 15 percent
		' of calls.
		If ShufflePlayLists = True Then
			If Rnd() * 100 > 85 Then Randomize()
			For dloop = 1 To UBound(playlist)
				loop2 = 1 + CInt(Rnd() * (UBound(playlist) - 1))
				If loop2 > 0 AndAlso loop2 <= UBound(playlist) Then
					' Empty entries are never swapped, and currenttracks moves with playlist so
					' that the two arrays stay index-aligned.
					If playlist(loop2) = "" Then Continue For
					If playlist(dloop) = "" Then Continue For
					nonmusicsong = playlist(dloop)
          temp_currenttracks(0) = currenttracks(dloop)
          currenttracks(dloop) = currenttracks(loop2)
          currenttracks(loop2) = temp_currenttracks(0)
          playlist(dloop) = playlist(loop2)
          playlist(loop2) = nonmusicsong
				End If
			Next
		End If


		' Playlist.txt gets one non-empty entry per line, each followed by a space.
		SW = System.IO.File.CreateText(Application.StartupPath & "\DATA\Playlist.txt")
		For x = 1 To UBound(playlist)
			Line = "" & playlist(x) & ""
      If Line <> "" Then SW.WriteLine(Line & " ")
    Next
    SW.Flush()
    SW.Close()

    If UBound(playlist) >= 1 AndAlso playlist(1) <> "" Then

    End If


    currentsong = 0
    ' MusicPlayListFile is cleared when no track was found. Otherwise it is set to "WM", and the
    ' playlist timer starts only when the call is not made at startup.
    If UBound(playlist) < 1 OrElse playlist(1) = "" Then
      MusicPlayListFile = ""

    Else

      MusicPlayListFile = "WM"
      EnableJukeBox = True
      If startup = False Then TimerPlayList.Enabled = True


    End If
  End Sub

  ''' <summary>
  ''' The file is read twice: once to count its characters, then line by line. y adds each line's
  ''' length, plus 1 for a blank line or end of file. Once ReadLine returns Nothing, y rises by 1
  ''' per pass, so the loop ends when y reaches the length plus 3. Example: "a" CRLF "b" CRLF has
  ''' length 6, and the loop stops at y = 9.
  ''' </summary>
  Public Sub LoadPlayList()
    Dim tempz As Integer = 1

    ReDim Preserve playlist(tempz)
    ' Any error, including a missing file, jumps straight to quitnow with whatever lines were
    ' loaded so far.
    On Error GoTo quitnow
    Dim SW As System.IO.StreamReader
    SW = IO.File.OpenText(MusicPlayListFile)
    Dim filelen As Integer = Len(SW.ReadToEnd)
    SW.Close()
    SW = IO.File.OpenText(MusicPlayListFile)
    Dim y As Integer
    Dim Line As String = "a"

    y = 0
    While filelen > y - 3
      Line = SW.ReadLine()
      y += Len(Line)
      If Line = "" Then y += 1
      If Line <> "" Then
        playlist(tempz) = Line
        tempz += 1
        ReDim Preserve playlist(tempz)
      End If
    End While
quitnow:
    ' An unset playlist(1) equals "" in this comparison, so an empty or unreadable file clears
    ' MusicPlayListFile.
    If playlist(1) = "" Then MusicPlayListFile = ""

    currentsong = 0

    If SW IsNot Nothing Then SW.Close()


  End Sub


End Class
