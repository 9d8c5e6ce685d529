' Reorders the shared gamelist array of MameGameList records, either by player-count text or by
' play count, and rebuilds the year, manufacturer and category lookup arrays from it. It also
' moves the horizontal menu selection when LEFT or RIGHT is pressed. Each sort turns every named
' record into one delimited string whose first field is the sort key, sorts those strings, clears
' gamelist, and then parses the strings back in from index 1. The three list builders stop at the
' first record with an empty GameName, so they depend on that contiguous layout. VerMenuSelection
' reads form-wide flags such as ArcadeMode, ShowButtons, DisableExit, ServiceMode and
' EnableStartPAge to decide which of positions 1 to 4 can be reached.
Imports System
Imports System.Io
Imports System.threading
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Data.Oledb
Imports System.Math
Imports System.Drawing
Imports System.ComponentModel
Imports System.Timers
Partial Public Class mainform
Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sorts ascending on the NPlayers text. Because the whole joined string is compared, ties fall
    ''' to Category, then CloneOf, and then the later fields in join order.
    ''' </summary>
    Sub sortgamelistByNplayers()

        Dim temparray(UBound(gamelist) + 3) As MameGameList

        Dim a, b, c, d, n As Integer
        Dim tempstr1 As String
        Dim sourcearray(), sourcearray2() As String

        n = 1
        a = 1
        b = 1
        c = 1
        d = 1


        ReDim sourcearray(0 To UBound(gamelist))

        For c = 1 To UBound(gamelist)
            If gamelist(c).GameName <> "" Then
                ' The join order fixes the split indexes used below: 0 is NPlayers, 7 is GameName
                ' and 19 is TimesPlayed. Booleans are written as their ToString text, which CBool
                ' reads back. The space added after GameName is removed again by Trim when the
                ' string is parsed.
                sourcearray(d) = gamelist(c).NPlayers & "|--|||--|" & gamelist(c).Category & "|--|||--|" & gamelist(c).CloneOf & "|--|||--|" & gamelist(c).Favorite & "|--|||--|" & gamelist(c).FullyWorking.ToString & "|--|||--|" & gamelist(c).GameInfo & "|--|||--|" & gamelist(c).Manufacturer & "|--|||--|" & gamelist(c).GameName & " |--|||--|" & gamelist(c).Orientation & "|--|||--|" & gamelist(c).Recommended & "|--|||--|" & gamelist(c).RomName & "|--|||--|" & gamelist(c).Working.ToString & "|--|||--|" & gamelist(c).XRes.ToString & "|--|||--|" & gamelist(c).Year & "|--|||--|" & gamelist(c).GameInfo2 & "|--|||--|" & gamelist(c).Yres.ToString & "|--|||--|" & gamelist(c).Zinc.ToString & "|--|||--|" & gamelist(c).Control & "|--|||--|" & gamelist(c).Cocktail.ToString & "|--|||--|" & Trim(CStr(gamelist(c).TimesPlayed))
                d = d + 1
            End If
        Next

        ' Keeps indices 0 to d. Slots 0 and d are never filled and stay Nothing, which Array.Sort
        ' places first and the <> "" test below skips, because Nothing equals "" in a VB string
        ' comparison.
        ReDim Preserve sourcearray(d)
        Array.Sort(sourcearray)

        ' ReDim without Preserve resets every record to its defaults but keeps the size, so slots
        ' after the last rebuilt record have an empty GameName.
        ReDim gamelist(0 To UBound(gamelist))

        d = 1
        For c = 1 To UBound(sourcearray)

            If sourcearray(c) <> "" Then

                sourcearray2 = Strings.Split(sourcearray(c), "|--|||--|")

                gamelist(d).GameName = Trim(sourcearray2(7))
                gamelist(d).Category = sourcearray2(1)
                gamelist(d).CloneOf = sourcearray2(2)
                gamelist(d).Favorite = CBool(sourcearray2(3))
                gamelist(d).FullyWorking = CBool(sourcearray2(4))
                gamelist(d).GameInfo = sourcearray2(5)
                gamelist(d).Manufacturer = sourcearray2(6)
                gamelist(d).NPlayers = sourcearray2(0)
                gamelist(d).Orientation = sourcearray2(8)
                gamelist(d).Recommended = sourcearray2(9)
                gamelist(d).RomName = sourcearray2(10)
                gamelist(d).Working = CBool(sourcearray2(11))
                gamelist(d).XRes = CInt(sourcearray2(12))
                gamelist(d).Year = sourcearray2(13)
                gamelist(d).GameInfo2 = sourcearray2(14)
                gamelist(d).Yres = CInt(sourcearray2(15))
                gamelist(d).Zinc = CInt(sourcearray2(16))
                gamelist(d).Control = sourcearray2(17)
                gamelist(d).Cocktail = CBool(sourcearray2(18))
                gamelist(d).TimesPlayed = CInt(Trim(sourcearray2(19)))

                d = d + 1

            End If
        Next


    End Sub

    ''' <summary>
    ''' Sorts gamelist by TimesPlayed, highest first.
    ''' </summary>
    Private Sub SortGameListByPlayed()
        Dim temparray(UBound(gamelist) + 3) As MameGameList

        Dim a, b, c, d, n As Integer
        Dim tempstr1 As String
        Dim sourcearray(), sourcearray2(), sourcearray3() As String

        n = 1
        a = 1
        b = 1
        c = 1
        d = 1


        ReDim sourcearray(0 To UBound(gamelist))

        For c = 1 To UBound(gamelist)
            If gamelist(c).GameName <> "" Then
                ' Zero-padding makes string order match numeric order for counts of up to seven
                ' digits. For example, 42 becomes "0000000000" & "42", and Right 7 gives
                ' "0000042". GameName comes second, so records with equal counts are then ordered
                ' by name.
                sourcearray(d) = Strings.Right("0000000000" & Trim(CStr(gamelist(c).TimesPlayed)), 7) & "|--|||--|" & gamelist(c).GameName & " |--|||--|" & gamelist(c).Category & "|--|||--|" & gamelist(c).CloneOf & "|--|||--|" & gamelist(c).Favorite & "|--|||--|" & gamelist(c).FullyWorking.ToString & "|--|||--|" & gamelist(c).GameInfo & "|--|||--|" & gamelist(c).Manufacturer & "|--|||--|" & gamelist(c).NPlayers & "|--|||--|" & gamelist(c).Orientation & "|--|||--|" & gamelist(c).Recommended & "|--|||--|" & gamelist(c).RomName & "|--|||--|" & gamelist(c).Working.ToString & "|--|||--|" & gamelist(c).XRes.ToString & "|--|||--|" & gamelist(c).Year & "|--|||--|" & gamelist(c).GameInfo2 & "|--|||--|" & gamelist(c).Yres.ToString & "|--|||--|" & gamelist(c).Zinc.ToString & "|--|||--|" & gamelist(c).Control & "|--|||--|" & gamelist(c).Cocktail.ToString
                d = d + 1
            End If
        Next

        ' Keeps indices 0 to d-1. The unfilled slot 0 is Nothing and sorts first.
        ReDim Preserve sourcearray(0 To d - 1)
        Array.Sort(sourcearray)
        ReDim sourcearray2(UBound(sourcearray))
        ' Copies indices 1..U into sourcearray2 in reverse order (c=1 lands at U, c=U lands at 1),
        ' which makes the order descending and leaves slot 0 empty. For example, counts 5, 12 and
        ' 0 sort to "0000000", "0000005", "0000012" and come out as 12, 5, 0. Names of records
        ' with equal counts also end up reversed.
        For c = 1 To UBound(sourcearray)
            sourcearray2(UBound(sourcearray2) + 1 - c) = sourcearray(c)
        Next

        ReDim gamelist(0 To UBound(gamelist))

        d = 1
        ' UBound(sourcearray) equals UBound(sourcearray2), so this bound covers every reversed
        ' entry.
        For c = 1 To UBound(sourcearray)

            If sourcearray2(c) <> "" Then

                sourcearray3 = Strings.Split(sourcearray2(c), "|--|||--|")

                gamelist(d).TimesPlayed = CInt(Trim(sourcearray3(0)))
                gamelist(d).GameName = Trim(sourcearray3(1))
                gamelist(d).Category = sourcearray3(2)
                gamelist(d).CloneOf = sourcearray3(3)
                gamelist(d).Favorite = CBool(sourcearray3(4))
                gamelist(d).FullyWorking = CBool(sourcearray3(5))
                gamelist(d).GameInfo = sourcearray3(6)
                gamelist(d).Manufacturer = sourcearray3(7)
                gamelist(d).NPlayers = sourcearray3(8)
                gamelist(d).Orientation = sourcearray3(9)
                gamelist(d).Recommended = sourcearray3(10)
                gamelist(d).RomName = sourcearray3(11)
                gamelist(d).Working = CBool(sourcearray3(12))
                gamelist(d).XRes = CInt(sourcearray3(13))
                gamelist(d).Year = sourcearray3(14)
                gamelist(d).GameInfo2 = sourcearray3(15)
                gamelist(d).Yres = CInt(sourcearray3(16))
                gamelist(d).Zinc = CInt(sourcearray3(17))
                gamelist(d).Control = sourcearray3(18)
                gamelist(d).Cocktail = CBool(sourcearray3(19))

                d = d + 1

            End If
        Next

    End Sub

    ''' <summary>
    ''' Collects each distinct non-empty Year into YearList from index 1 upward, then sorts the
    ''' array.
    ''' </summary>
    Sub updateyearlist()
        Dim found As Boolean
        Dim x, y As Integer
        x = 1

        ' Preserve keeps the earlier contents. The scan below checks indices 1 to 200, and new
        ' entries are written from index 1.
        ReDim Preserve YearList(200)

        For y = 1 To UBound(gamelist)
            ' Relies on filled records being contiguous from index 1, which is how both sorts
            ' leave gamelist.
            If gamelist(y).GameName = "" Then
                Exit For
            End If
            found = False
            For z As Integer = 1 To 200
                ' An empty year counts as found, so blank years are never added.
                If gamelist(y).Year = YearList(z) Or gamelist(y).Year = "" Then
                    found = True
                End If
            Next
            If Not found Then
                YearList(x) = gamelist(y).Year
                x = x + 1
            End If
        Next

        ' New entries occupy 1 to x-1. Array.Sort sorts from index 0, so unset Nothing slots move
        ' ahead of the values.
        ReDim Preserve YearList(x + 3)
        Array.Sort(YearList)
    End Sub

    ''' <summary>
    ''' Works the same way as updateyearlist, but for Manufacturer into ManuList, with room up to
    ''' index 1500.
    ''' </summary>
    Sub updateManlist()
        Dim found As Boolean
        Dim x, y As Integer
        x = 1

        ReDim Preserve ManuList(1500)

        For y = 1 To UBound(gamelist)
            If gamelist(y).GameName = "" Then
                Exit For
            End If
            found = False
            For z As Integer = 1 To 1500
                If gamelist(y).Manufacturer = ManuList(z) Or gamelist(y).Manufacturer = "" Then
                    found = True
                End If
            Next
            If Not found Then
                ManuList(x) = gamelist(y).Manufacturer
                x = x + 1
            End If
        Next

        ReDim Preserve ManuList(x + 3)
        Array.Sort(ManuList)
    End Sub

    ''' <summary>
    ''' Works the same way as updateyearlist, but for Category into catlist, with room up to index
    ''' 1500.
    ''' </summary>
    Sub updateCatlist()
        Dim found As Boolean
        Dim x, y As Integer
        x = 1

        ReDim Preserve catlist(1500)

        For y = 1 To UBound(gamelist)
            If gamelist(y).GameName = "" Then
                Exit For
            End If
            found = False
            For z As Integer = 1 To 1500
                If gamelist(y).Category = catlist(z) Or gamelist(y).Category = "" Then
                    found = True
                End If
            Next
            If Not found Then
                catlist(x) = gamelist(y).Category
                x = x + 1
            End If
        Next

        ReDim Preserve catlist(x + 3)
        Array.Sort(catlist)
    End Sub
#Region "Menu_Input/Movements"
    ''' <summary>
    ''' Moves between horizontal positions 1 to 4. It returns without change when no key is pending,
    ''' when hsc is nonzero, when the position is outside 1..4, or when gamestage is 15.
    ''' </summary>
    Sub VerMenuSelection()
        If KeyPressStatus = "" Then
            Exit Sub
        End If
        If hsc <> 0 Then
            Exit Sub
        End If
        If HorizMenuSelected <= 0 Then
            Exit Sub
        End If
        If HorizMenuSelected >= 5 Then
            Exit Sub
        End If
        If gamestage = 15 Then Exit Sub
        If KeyPressStatus = "LEFT" Then
            ' LEFT resets currentmenuitem for list types 20, 120 and 40, while RIGHT resets it
            ' only for 20 and 40.
            If GameListType = 20 Or GameListType = 120 Or GameListType = 40 Then currentmenuitem = 1
            ' The loop repeats while it lands on position 1 and the current list type disallows
            ' that position. Position 1 is disallowed when NoMenus or NoMenus2 is set, or when
            ' type 20 hides create-snaps outside service mode.
            Do
                If HorizMenuSelected = 1 Then
                    ' From position 1, LEFT wraps to 4 when the title or buttons are visible and
                    ' exit is allowed. Continue Do jumps to the Until test, which 4 always passes.
                    If Not ArcadeMode Or DisplayTitle Then
                        If ShowButtons Then
                            If Not DisableExit Or ServiceMode Then
                                HorizMenuSelected = 4
                                Continue Do
                            End If
                        End If
                    End If
                    ' When 4 is unavailable, the wrap goes to 2, or to 3 when the start page is
                    ' enabled and the buttons are shown.
                    If (ArcadeMode And Not DisplayTitle) Or Not ShowButtons Then
                        HorizMenuSelected = 2
                    ElseIf EnableStartPAge Then
                        HorizMenuSelected = 3
                    Else
                        HorizMenuSelected = 2
                    End If
                Else
                    ' With the start page disabled, moving left from 4 skips 3 and lands on 2.
                    HorizMenuSelected = HorizMenuSelected - 1
                    If HorizMenuSelected = 3 Then
                        If Not EnableStartPAge Then HorizMenuSelected = HorizMenuSelected - 1
                    End If
                End If

            Loop Until HorizMenuSelected <> 1 OrElse (Not GameListTypes(GameListType).NoMenus AndAlso (Not GameListTypes(GameListType).NoMenus2 AndAlso (Not GameListType = 20 OrElse (Not HideCreateSnaps OrElse ServiceMode))))
            PlayFocusWAV()
            ' Keyboard navigation hides the cursor if mouse movement had shown it.
            If LastMouseShow = 1 Then
                Cursor.Hide()
                LastMouseShow = 0
            End If
        End If

        If KeyPressStatus = "RIGHT" Then
            If (GameListType = 20 Or GameListType = 40) Then currentmenuitem = 1
            ' Wraps from 4 back to 1.
            If HorizMenuSelected = 4 Then
                HorizMenuSelected = 1
                GoTo adone
            End If
            ' In arcade mode without a title, or when buttons are hidden, 2 is the last position,
            ' so RIGHT wraps to 1.
            If (ArcadeMode OrElse Not ShowButtons) AndAlso HorizMenuSelected = 2 AndAlso (Not DisplayTitle OrElse Not ShowButtons) Then
                HorizMenuSelected = 1
                GoTo adone
            End If
            ' With exit disabled outside service mode, 3 is the last position.
            If (Not ArcadeMode OrElse DisplayTitle) AndAlso HorizMenuSelected = 3 AndAlso DisableExit AndAlso Not ServiceMode Then
                HorizMenuSelected = 1
                GoTo adone
            End If
            ' For example, with the start page disabled and exit disabled outside service mode,
            ' moving right from 2 goes to 3, skips to 4, then falls to 1.
            HorizMenuSelected = HorizMenuSelected + 1
            If HorizMenuSelected = 3 Then
                If Not EnableStartPAge Then
                    HorizMenuSelected = HorizMenuSelected + 1
                    If DisableExit AndAlso Not ServiceMode Then HorizMenuSelected = 1
                End If
            End If
adone:
            PlayFocusWAV()
            If LastMouseShow = 1 Then
                Cursor.Hide()
                LastMouseShow = 0
            End If
            ' Applies the same rule as the LEFT loop: if position 1 is disallowed for this list
            ' type, the selection goes to 2 instead.
            If HorizMenuSelected = 1 Then
                If GameListTypes(GameListType).NoMenus OrElse GameListTypes(GameListType).NoMenus2 OrElse (GameListType = 20 AndAlso (HideCreateSnaps AndAlso Not ServiceMode)) Then
                    HorizMenuSelected = 2
                End If
            End If
            ' Without buttons, only positions 1 and 2 can be reached.
            If HorizMenuSelected > 2 AndAlso Not ShowButtons Then HorizMenuSelected = 2
        End If
    End Sub


#End Region
End Class
