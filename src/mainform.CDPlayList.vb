' Builds the jukebox list from an audio CD. Drives 0, 1 and 2 are probed with BASS for a disc ID,
' and the ID is used to query FreeDB, falling back across several mirrors. The matched entry is
' then read and PlayList and gamelist get one row per track. The sub works through shared form
' state: RippedAlbum, drivenum, PlayList, gamelist and maxgames. If no drive returns an ID, it
' exits without touching gamelist. A failure after that point replaces the list with a single "no
' music found" row.
Imports System.ComponentModel
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Freedb
Imports RalveRix.BassLib2

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Public Sub loadcDPlayList()
        RippedAlbum = ""
        On Error GoTo error_renamed
        Dim interror As Integer
        JukeStatus = 0
        Dim tmpcounter As Integer = 1
        Dim trackcount As Integer = 1
        ReDim CurrentTracks(tmpcounter)

        Dim drivenumber As Integer
        Dim playlistnumber As Integer
        ReDim PlayList(tmpcounter)
        ReDim currentplaylist(tmpcounter)
        drivenum = -1 'reset

        ' Probing needs Resume Next so that a drive that errors is skipped instead of jumping to
        ' the error handler.
        On Error Resume Next
        Dim FreeDBQuery As FreedbHelper
        Dim QueryResults As QueryResultCollection = Nothing
        Dim resultCode As String
        Dim url As String
        Dim firstResult As QueryResult

        ' Under Resume Next a failed call only sets Err, so both checks are needed. The first of
        ' drives 0, 1 and 2 that passes wins, and Err.Clear stops one probe's error from failing
        ' the next.
        If Bass.BASS_CD_GetID(0, 2).ToString <> "" Then
            If Err.Number = 0 Then
                drivenum = 0
                GoTo gotCDdrivenumber_renamed
            End If
        End If
        Err.Clear()
        If Bass.BASS_CD_GetID(1, 2).ToString <> "" Then
            If Err.Number = 0 Then
                drivenum = 1
                GoTo gotCDdrivenumber_renamed
            End If
        End If
        Err.Clear()
        If Bass.BASS_CD_GetID(2, 2).ToString <> "" Then
            If Err.Number = 0 Then
                drivenum = 2
                GoTo gotCDdrivenumber_renamed
            End If
        End If
        Err.Clear()
        ' No drive gave an ID, so drivenum stays at -1.
        Exit Sub

gotCDdrivenumber_renamed:

        On Error GoTo error_renamed

        ' Spaces in the disc ID become plus signs for the query, so "a b" becomes "a+b".
        url = Replace(Bass.BASS_CD_GetID(drivenum, 2), " ", "+")
        QueryResults = New QueryResultCollection()

        FreeDBQuery = New FreedbHelper()
        FreeDBQuery.UserName = "test"
        FreeDBQuery.Hostname = "abc.company"
        FreeDBQuery.ClientName = "RalveRix"
        FreeDBQuery.Version = "1.0"
        FreeDBQuery.SetDefaultSiteAddress("freedb.freedb.org")
        On Error Resume Next
        Err.Clear()
        ' Each mirror is tried only if the previous query raised an error. If the fourth mirror
        ' also fails, control goes to the error handler.
        resultCode = FreeDBQuery.Query(url, firstResult, QueryResults)
        If Err.Number Then
            Err.Clear()
            FreeDBQuery.SetDefaultSiteAddress("uk.freedb.org")
            resultCode = FreeDBQuery.Query(url, firstResult, QueryResults)
        End If
        If Err.Number Then
            Err.Clear()
            FreeDBQuery.SetDefaultSiteAddress("us.freedb.org")
            resultCode = FreeDBQuery.Query(url, firstResult, QueryResults)
        End If
        If Err.Number Then
            Err.Clear()
            FreeDBQuery.SetDefaultSiteAddress("ca.freedb.org")
            resultCode = FreeDBQuery.Query(url, firstResult, QueryResults)
        End If
        If Err.Number Then
            GoTo error_renamed
        End If
        On Error GoTo error_renamed

        ' Under the CDDB protocol, 200 is a single exact match and 210/211 mean several matches.
        ' Any other code exits and keeps the current list.
        If resultCode <> "210" And resultCode <> "211" And resultCode <> "200" Then
            Exit Sub
        End If
        Dim myentry As CDEntry
        Dim track As Track
        If resultCode = "210" Or resultCode = "211" Then
            Dim result As QueryResult
            Dim entry As CDEntry = Nothing
            ' With several matches, this leaves firstResult on the first one returned.
            For Each result In QueryResults
                firstResult = result
                Exit For
            Next result
        End If
        ' For code 200, firstResult is the match returned by Query itself.
        FreeDBQuery.Read(firstResult, myentry)

        RippedAlbum = firstResult.Title

        playlistnumber = 1
        ClearGameList()
        For Each track In myentry.Tracks
            Dim mysearchfound As Boolean = False
            ReDim Preserve PlayList(tmpcounter)
            ' File names are zero-based, so track 1 becomes "0.cd". The display number is padded
            ' to two characters, giving " 1 Title" but "12 Title".
            PlayList(tmpcounter) = Trim((tmpcounter - 1)) & ".cd"
            gamelist(playlistnumber).GameName = Strings.Right(" " & CStr(tmpcounter), 2) & " " & track.Title
            gamelist(playlistnumber).RomName = Trim((tmpcounter - 1)) & ".cd"
            ' Artist, album and category are stored in the Category, Year and Manufacturer fields.
            gamelist(playlistnumber).Category = firstResult.Artist
            gamelist(playlistnumber).Year = firstResult.Title
            gamelist(playlistnumber).Manufacturer = firstResult.Category
            gamelist(playlistnumber).GameInfo = "juke"
            ' gamelist is 1-based, and maxgames holds the last filled index.
            maxgames = playlistnumber
            playlistnumber = playlistnumber + 1
            tmpcounter = tmpcounter + 1
        Next track
        ' If no track filled row 1, a placeholder is shown instead of an empty list.
        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoMusicFound
            gamelist(1).RomName = ""
            maxgames = 1
        End If

        Exit Sub
error_renamed:
        ClearGameList()
        gamelist(1).GameName = LangText.NoMusicFound
        gamelist(1).RomName = ""
        maxgames = 1

    End Sub
End Class
