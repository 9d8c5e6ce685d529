' Saves the main form's state to the INI settings and, when flagged, rewrites the in-memory game
' list to a pipe-delimited text file. SaveSettings first writes window geometry (only while
' windowed), then filters, list scroll positions, per-list selected games, ROM names and station
' values, then clears SpecialFilter. If NeedToSaveList is set and slot 1 of gamelistmemory holds a
' ROM name, records are written one per line until an empty ROM name or the last slot both arrays
' share, followed by an FFFF end line.
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports System.math

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Save Settings "

    Public Sub SaveSettings()

        Dim writeme As Integer

        Log("Saving Settings")

        ' Geometry is only recorded while windowed; otherwise the previously stored values stay
        ' untouched.
        If Windowed = True Then
            ini.Write("INTERNAL", "windowx", Me.Left)
            ini.Write("INTERNAL", "windowy", Me.Top)
            ini.Write("INTERNAL", "windowwidth", Me.Width)
            ini.Write("INTERNAL", "windowheight", Me.Height)
        End If

        ' Str prefixes non-negative numbers with a space (Str(3) gives " 3"), so whatever reads
        ' these keys back must tolerate it.
        ini.Write("INTERNAL", "Windowed", Str(Windowed))
        ini.Write("INTERNAL", "SelectedGame", Str(selectedgame))
        ini.write("INTERNAL", "GameListTop", Str(GameListTop))
        ini.Write("INTERNAL", "CatFilter", CatFilter)
        ini.Write("INTERNAL", "ManuFilter", ManuFilter)
        ini.Write("INTERNAL", "YearFilter", YearFilter)
        ini.Write("INTERNAL", "GameListType", Str(GameListType))
        ini.Write("INTERNAL", "Emulator", Str(CurEmulator))
        ini.Write("Internal", "YearListTop", Str(yearlisttop))
        ini.Write("Internal", "CatListTop", Str(catlisttop))
        ini.Write("Internal", "NameListTop", Str(namelisttop))
        ini.Write("Internal", "ManuListTop", Str(manulisttop))
        ini.Write("Internal", "YearSelectedGame", Str(yearselectedgame))
        ini.Write("Internal", "CatSelectedGame", Str(catselectedgame))
        ini.Write("Internal", "ManuSelectedGame", Str(manuselectedgame))
        ini.Write("Internal", "NameSelectedGame", Str(nameselectedgame))
        ini.write("Internal", "ROMName", ROMName)
        ini.write("Internal", "ROMName2", ROMName2)
        ini.Write("Internal", "SpecialFilter", SpecialFilter)
        ini.Write("Internal", "CurrentStation", CurrentStation)
        ini.Write("Internal", "CurrentStationURL", CurrentStationURL)

        Dim i As Integer
        i = 1
        ' Cleared only after its value has been written above, so the stored filter survives while
        ' the in-memory one resets.
        SpecialFilter = ""

        ' Lets the form process pending messages before the possibly long list write.
        System.Windows.Forms.Application.DoEvents()
        writeme = 1

        'Write game list to file, if necessary

        If NeedToSaveList = True Then
            ' The flag is cleared before writing, so a failed write is not attempted again by the
            ' next save unless something sets it again.
            NeedToSaveList = False
            ' Slot 0 is never written; if slot 1 is empty the existing file is left as it is.
            If gamelistmemory(1).RomName <> "" Then
                Log("Writing Game List to disk")

                ' CreateText replaces any existing gamelist.txt.
                Dim sw As System.IO.StreamWriter = _
                System.IO.File.CreateText(Application.StartupPath & "\DATA\gamelist.txt")
                ' Bounds every index below, e.g. upper bounds 500 and 480 give lastslot 480.
                Dim lastslot As Integer = Math.Min(UBound(gamelist, 1), UBound(gamelistmemory, 1))
                Try


                ' Each pass writes up to three records. With lastslot 7 and every slot filled,
                ' passes start at 1, 4 and 7; the last pass writes slot 7 and its guards skip 8
                ' and 9.
                Do While writeme <= lastslot AndAlso gamelistmemory(writeme).RomName <> ""
                    With gamelistmemory(writeme)

                        ' Eighteen fields in fixed order. Trim strips Str's leading space from
                        ' XRes and Yres, but Working, FullyWorking and Favorite keep it.
                        sw.WriteLine( _
                        .RomName & "|" & _
                        .GameName & "|" & _
                        .Manufacturer & "|" & _
                        .Year & "|" & _
                        Str(.Working) & "|" & _
                        .Category & "|" & _
                        Str(.FullyWorking) & "|" & _
                        .Orientation & "|" & _
                        Trim(Str(.XRes)) & "|" & _
                        Trim(Str(.Yres)) & "|" & _
                        Trim(.CloneOf) & "|" & _
                        Trim(.GameInfo) & "|" & _
                        Trim(.Recommended) & "|" & _
                        Trim(.NPlayers) & "|" & _
                        (.Zinc) & "|" & _
                        Str(.Favorite) & "|" & _
                        (.Cocktail) & "|" & _
                        (.Control))
                    End With

                    ' The bound is tested before indexing, so a slot past lastslot is never read.
                    If writeme + 1 <= lastslot AndAlso gamelistmemory(writeme + 1).RomName <> "" Then
                    With gamelistmemory(writeme + 1)
                        sw.WriteLine( _
                        .RomName & "|" & _
                        .GameName & "|" & _
                        .Manufacturer & "|" & _
                        .Year & "|" & _
                        Str(.Working) & "|" & _
                        .Category & "|" & _
                        Str(.FullyWorking) & "|" & _
                        .Orientation & "|" & _
                         Trim(Str(.XRes)) & "|" & _
                        Trim(Str(.Yres)) & "|" & _
                        Trim(.CloneOf) & "|" & _
                        Trim(.GameInfo) & "|" & _
                        Trim(.Recommended) & "|" & _
                        Trim(.NPlayers) & "|" & _
                        (.Zinc) & "|" & _
                        Str(.Favorite) & "|" & _
                        (.Cocktail) & "|" & _
                        (.Control))
                    End With
                    End If

                    If writeme + 2 <= lastslot AndAlso gamelistmemory(writeme + 2).RomName <> "" Then
                    With gamelistmemory(writeme + 2)
                        sw.WriteLine( _
                        .RomName & "|" & _
                        .GameName & "|" & _
                        .Manufacturer & "|" & _
                        .Year & "|" & _
                        Str(.Working) & "|" & _
                        .Category & "|" & _
                        Str(.FullyWorking) & "|" & _
                        .Orientation & "|" & _
                         Trim(Str(.XRes)) & "|" & _
                        Trim(Str(.Yres)) & "|" & _
                        Trim(.CloneOf) & "|" & _
                        Trim(.GameInfo) & "|" & _
                        Trim(.Recommended) & "|" & _
                        Trim(.NPlayers) & "|" & _
                        (.Zinc) & "|" & _
                        Str(.Favorite) & "|" & _
                        (.Cocktail) & "|" & _
                        (.Control))
                    End With
                    End If

                    ' Matches the three records handled per pass.
                    writeme = writeme + 3
                Loop


                System.Windows.Forms.Application.DoEvents()
                'Write end header
                sw.WriteLine("FFFF")
                ' Pushes buffered lines out before the stream is closed.
                sw.Flush()
                Finally
                ' Runs even if a write throws, so the file handle is released.
                sw.Close()
                End Try

                ' Alternates message pumping with two 100 ms pauses after the file is closed.
                System.Windows.Forms.Application.DoEvents()
                Sleep(100)
                System.Windows.Forms.Application.DoEvents()
                Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            End If
        End If

        ' Final message pump, reached whether or not the list was written.
        System.Windows.Forms.Application.DoEvents()

    End Sub

#End Region


End Class
