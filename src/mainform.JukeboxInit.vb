' Builds the jukebox list from the music library array mpl, optionally keeping only tracks whose
' artist, album and genre match the given filters, compared without regard to case. Special album
' filter values hand off to the CD or playlist loaders, and their starred forms restore the saved
' selection from tmpgamelist before a normal rebuild. Each kept track fills the next gamelist slot
' with a display name, source path, folder and tags. A "queue all" entry is then appended, the
' list is sorted, and maxgames is trimmed past blank trailing names.
Imports System
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.XML


Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Sub LoadJukeBoxInit(Optional ByVal yr As String = "", Optional ByVal manu As String = "", Optional ByVal cat As String = "")
        Dim gbad As Boolean
        Dim CacheKar As Boolean = IsON(iniReadString("KARAOKE", "MODE", "FALSE"))
        Dim GamePresentation As Int16
        ' GameListType values 110 through 117 select presentation 1; the same range later tags
        ' each entry for karaoke playback.
        If GameListType = 110 OrElse GameListType = 111 OrElse GameListType = 112 OrElse GameListType = 113 OrElse GameListType = 114 OrElse GameListType = 115 OrElse GameListType = 116 OrElse GameListType = 117 Then
            GamePresentation = 1
        Else
            GamePresentation = 0
        End If
        ' With presentation 1 and OrigNag set, the list is reduced to one placeholder entry and
        ' nothing else loads.
        If GamePresentation And OrigNag Then
            ClearGameList()
            gamelist(1).GameName = "Registered Version Only"
            maxgames = 1
            Exit Sub
        End If
        DownloadAlbumStatus = 1
        YearFilter = yr
        CatFilter = cat
        ManuFilter = manu


        ' The CD marker loads the CD list and saves the current selection in tmpgamelist; the
        ' starred form restores that entry and falls through to a rebuild under the unstarred
        ' filter.
        If YearFilter = "-|-CD-|- ()" Then
            loadcDPlayList()
            tmpgamelist = gamelist(selectedgame)
            Exit Sub
        ElseIf YearFilter = "-|-CD-|- ()*" Then
            gamelist(selectedgame) = tmpgamelist
            YearFilter = "-|-CD-|- ()"
        ElseIf YearFilter = "-|-PLAYLIST-|- ()" Then
            loadcurrentplaylist()
            Exit Sub
        ElseIf YearFilter = "-|-PLAYLIST-|- ()*" Then
            gamelist(selectedgame) = tmpgamelist
            YearFilter = "-|-PLAYLIST-|- ()"
        ElseIf YearFilter = "-|-CD-|- ()**" Then
        End If
        Dim SearchFilterList As Boolean = False
        ' With no filter, gbad stays True and every track is listed.
        If YearFilter <> "" OrElse CatFilter <> "" OrElse ManuFilter <> "" Then SearchFilterList = True
        Dim b As Int32 = 1
        ClearGameList()
        gbad = True : Dim i As Int32 = 1
        For i = 1 To UBound(mpl)
            If SearchFilterList Then
                gbad = True
                If CatFilter <> "" Then
                    If LCase(mpl(i).Artist) <> LCase(CatFilter) Then gbad = False
                End If
                If YearFilter <> "" Then
                    ' The album filter carries a trailing " (…)" suffix, which is cut before
                    ' comparing: "Blue (12)" has its last "(" at 6, so Mid takes 4 characters,
                    ' "Blue".
                    If LCase(mpl(i).Album) <> LCase(Mid(YearFilter, 1, InStrRev(YearFilter, "(") - 2)) Then gbad = False
                End If
                If ManuFilter <> "" Then
                    If LCase(mpl(i).Genre) <> LCase(ManuFilter) Then gbad = False
                End If
            End If
            If gbad Then
                Dim txt As String
                If mpl(i).Title = "" Then
                    Try
                        ' For "C:\m\song.mp3" the last "\" is at 5 and the last "." at 10, so
                        ' Mid(s, 6, 5) gives "song." and the next line drops the dot. With no dot
                        ' the length goes negative, Mid throws, and the full path is shown.
                        txt = Mid(mpl(i).SourceURL, InStrRev(mpl(i).SourceURL, "\") + 1, InStrRev(mpl(i).SourceURL, ".") - 1 - InStrRev(mpl(i).SourceURL, "\") + 1)
                        If Microsoft.VisualBasic.Right(txt, 1) = "." Then txt = Microsoft.VisualBasic.Left(txt, Len(txt) - 1)
                        gamelist(b).GameName = txt
                    Catch
                        gamelist(b).GameName = mpl(i).SourceURL
                    End Try
                Else
                    If YearFilter = "" Then
                        gamelist(b).GameName = mpl(i).Title
                    ElseIf mpl(i).track <> "" And LCase(Microsoft.VisualBasic.Right(mpl(i).SourceURL, 3)) <> ".cd" Then
                        gamelist(b).GameName = Microsoft.VisualBasic.Right(" " & mpl(i).track, 2) & " " & mpl(i).Title
                    Else
                        gamelist(b).GameName = mpl(i).Title
                    End If
                End If
                If GameListType = 110 OrElse GameListType = 111 OrElse GameListType = 112 OrElse GameListType = 113 OrElse GameListType = 114 OrElse GameListType = 115 OrElse GameListType = 116 OrElse GameListType = 117 Then
                    If CacheKar Then
                        gamelist(b).NPlayers = "1CLICK"
                    Else
                        gamelist(b).NPlayers = "KAR"
                    End If
                    ' XRes keeps the mpl index so the entry can be traced back to its source
                    ' track.
                    gamelist(b).XRes = i
                End If
                gamelist(b).RomName = mpl(i).SourceURL
                gamelist(b).Category = mpl(i).Artist
                gamelist(b).Year = mpl(i).Album
                gamelist(b).Manufacturer = mpl(i).Genre
                gamelist(b).GameInfo = "juke"
                ' GameInfo2 holds the containing folder, falling back to "C:\" when no backslash
                ' follows the first character.
                If InStrRev(mpl(i).SourceURL, "\") > 1 Then
                    gamelist(b).GameInfo2 = Mid(mpl(i).SourceURL, 1, InStrRev(mpl(i).SourceURL, "\") - 1)
                Else
                    gamelist(b).GameInfo2 = "C:\"
                End If
                maxgames = b : b += 1
                ' Growing by 1000 whenever fewer than 100 spare slots remain keeps gamelist(b)
                ' valid for the queue-all entry.
                If UBound(gamelist) < b + 100 Then ReDim Preserve gamelist(UBound(gamelist) + 1000)
            End If
        Next
        If JukeBoxRan = False Then
        End If
        ' The queue-all entry, marked by RomName "ENTIRELIST", is added only when at least one
        ' track was listed.
        If gamelist(1).RomName <> "" Then
            gamelist(b).GameName = "- [" & LangText.QueueAll & "] -"
            gamelist(b).RomName = "ENTIRELIST"
            gamelist(b).Category = ""
            gamelist(b).Year = ""
            gamelist(b).Manufacturer = ""
            gamelist(b).GameInfo = "juke"
            maxgames = b
        End If
        sorgamelist()
        ' Sorting can leave blank names at the end; up to two are dropped from the count.
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If Trim(gamelist(maxgames).GameName) = "" Then maxgames -= 1
        If gamelist(1).GameName = "" Then gamelist(1).GameName = LangText.NoMusicFound : gamelist(1).RomName = "" : maxgames = 1
    End Sub

End Class
