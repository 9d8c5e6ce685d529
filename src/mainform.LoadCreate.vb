' Builds the game list as an on-screen menu for automatic snapshot creation. After loading the
' current emulator, LoadCreate shows one of two things: an explanation of why snaps cannot be
' made, or instructions followed by selectable option rows. Text is assembled with "[-LF-]"
' markers, split into lines, wrapped through SplitGameText and written into gamelist from index 1.
' A RomName of "||TEXT||" marks display-only rows. Option rows carry RomName "YES", a delay in
' Zinc and a flag in working, and maxgames ends at the last row written, so the list length
' matches the menu.
Imports System.io

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Public Sub LoadCreate()
        ' The current emulator is loaded before its Emulators entry (snap folder, title) is read
        ' below.
        LoadEmu(CurEmulator, "", "", "")
        Dim Count As Integer
        Dim descx As String
        ' Rows are written starting at index 1, so index 0 of gamelist is not filled by this
        ' method.
        Dim count2 As Integer = 1
        Dim count3 As Integer = maxgames
        ' The snap folder must be non-empty, start with a drive letter and colon (or, on a host
        ' whose paths begin with "/", be rooted), and already exist. A UNC path such as
        ' \\server\share fails the Like test.
        If Emulators(CurEmulator).SnapPath = "" OrElse _
          Not (Emulators(CurEmulator).SnapPath Like "?:*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso Emulators(CurEmulator).SnapPath Like "[\]*")) OrElse _
            Not (Directory.Exists(Emulators(CurEmulator).SnapPath)) Then
            ' The error text is a heading, then a blank line, then the second message with
            ' "[EMULATOR]" replaced by the emulator's title.
            descx = LangText.CannotCreateSnaps1 & ":"
            descx = descx & "[-LF-][-LF-]"
            descx = descx & Replace(LangText.CannotCreateSnaps2, "[EMULATOR]", Emulators(CurEmulator).TitleText)
            ClearGameList()
            ' Splitting on the marker turns "[-LF-][-LF-]" into an empty element between the two
            ' texts, which becomes a blank row separating paragraphs.
            Dim Game() As String = Split(descx, "[-LF-]")
            For Count = 0 To UBound(Game, 1)
                ' Each line gets a trailing space and is wrapped, and every piece then found in
                ' SplitGameText2 becomes its own display-only row.
                SplitGameText(GameListTextX, 10, Game(Count) & " ")
                For Each Game2 As Object In SplitGameText2
                    gamelist(count2).GameName = Game2.ToString() & " "
                    gamelist(count2).RomName = "||TEXT||"
                    ' Because indexing starts at 1, maxgames follows the last row written and so
                    ' equals the number of rows once the loops finish.
                    maxgames = count2
                    count2 += 1
                Next
            Next
        Else
            descx = LangText.CreateSnaps & ":"
            descx = descx & "[-LF-][-LF-]"
            descx = descx & Replace(LangText.CreateSnaps1, "[EMULATOR]", Emulators(CurEmulator).TitleText)
            descx = descx & "[-LF-][-LF-]"
            descx = descx & LangText.CreateSnaps2
            descx = descx & "[-LF-][-LF-]"
            descx = descx & LangText.CreateSnaps3
            descx = descx & "[-LF-]"
            ' The estimate allows 24 seconds per game, converted to minutes plus one. With
            ' maxgames 300, 300*24/60+1 = 121. With 7, 2.8+1 = 3.8, and CInt rounds that to 4.
            ' maxgames still holds its value from before ClearGameList at this point.
            descx = descx & Replace(LangText.CreateSnaps4, "[MINUTES]", CStr(CInt((maxgames * 24 / 60) + 1)))
            descx = descx & "[-LF-]"
            descx = descx & LangText.CreateSnaps5
            descx = descx & "[-LF-][-LF-]"
            descx = descx & LangText.CreateSnaps6
            descx = descx & "[-LF-][-LF-]"
            descx = descx & LangText.CreateSnaps7
            descx = descx & "[-LF-][-LF-]"
            descx = descx & LangText.CreateSnaps8
            ' Unlike the error branch, the instruction rows leave maxgames alone; it is set only
            ' after the option rows are in place.
            ClearGameList()
            Dim Game() As String = Split(descx, "[-LF-]")
            For Count = 0 To UBound(Game, 1)
                SplitGameText(GameListTextX, 10, Game(Count) & " ")
                For Each Game2 As Object In SplitGameText2
                    gamelist(count2).GameName = Game2.ToString() & " "
                    gamelist(count2).RomName = "||TEXT||"
                    count2 += 1
                Next
            Next
            ' A blank text row separates the instructions from the choices.
            gamelist(count2).GameName = "  "
            gamelist(count2).RomName = "||TEXT||"
            count2 += 1
            ' Zinc holds the wait between snaps in milliseconds, so 10000 is 10 seconds. working
            ' is False on these plain rows and True on the "skip existing/resume" rows further
            ' down.
            gamelist(count2).GameName = "Yes (10 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 10000
            gamelist(count2).working = False
            count2 += 1
            gamelist(count2).GameName = "Yes (20 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 20000
            gamelist(count2).working = False
            count2 += 1
            gamelist(count2).GameName = "Yes (30 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 30000
            gamelist(count2).working = False
            count2 += 1
            gamelist(count2).GameName = "Yes (40 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 40000
            gamelist(count2).working = False
            count2 += 1
            gamelist(count2).GameName = "Yes (50 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 50000
            gamelist(count2).working = False
            count2 += 1
            gamelist(count2).GameName = "Yes (60 Seconds between snaps)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 60000
            gamelist(count2).working = False
            count2 += 1
            ' Zinc 99 marks the escape-key mode rather than a timed wait.
            gamelist(count2).GameName = "Yes (Escape to create snap)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 99
            gamelist(count2).working = False
            count2 += 1
            ' The same six delays and the escape mode repeat here, now with working True for the
            ' skip-existing/resume variants.
            gamelist(count2).GameName = "Yes (10 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 10000
            gamelist(count2).working = True
            count2 += 1
            gamelist(count2).GameName = "Yes (20 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 20000
            gamelist(count2).working = True
            count2 += 1
            gamelist(count2).GameName = "Yes (30 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 30000
            gamelist(count2).working = True
            count2 += 1
            gamelist(count2).GameName = "Yes (40 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 40000
            gamelist(count2).working = True
            count2 += 1
            gamelist(count2).GameName = "Yes (50 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 50000
            gamelist(count2).working = True
            count2 += 1
            gamelist(count2).GameName = "Yes (60 - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 60000
            gamelist(count2).working = True
            ' maxgames is set here and again after the final row, so it ends at the index of the
            ' last option.
            maxgames = count2
            count2 += 1
            gamelist(count2).GameName = "Yes (Escape - skip existing/resume)"
            gamelist(count2).RomName = "YES"
            gamelist(count2).Zinc = 99
            gamelist(count2).working = True
            maxgames = count2
            count2 += 1
        End If

    End Sub

End Class
