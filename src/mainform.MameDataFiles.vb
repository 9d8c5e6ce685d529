' Loads four per-game text data files (a category list, a player-count list, a history database
' and an info database) and copies their entries into the shared gamelist array, matched on each
' game's ROM name. Each update method first parses its file into a local two-column string array,
' with the key in column 1 and the value in column 2, and leaves row 0 unused. It then walks
' gamelist from index 1 and stops at the first entry whose GameName is blank. Progress goes
' through DrawUpdateGameListInfo, and errors are written with Log instead of being raised.
' Multi-line text is stored with "[-LF-]" between lines, and the methods share only gamelist and
' the path fields.
Imports System.IO
Imports System.IO.Ports
Imports System.ComponentModel
Imports AxSHDocVw
Imports MSVidCtlLib
Imports AxMSVidCtlLib
Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Reads the whole category file, keeps each qualifying "key = value" line as a lowercased key
    ''' and trimmed value, then sets Category on games whose trimmed, lowercased RomName equals a
    ''' key. Any exception, including a missing file, ends the method after a log entry, and
    ''' categories already assigned stay in place.
    ''' </summary>
    Public Sub updatecatver()
        Dim cc As Integer
        Dim catverfound As Integer
        Try
            Dim fs, catverinfo, catver_info As String
            Dim myfile As StreamReader

            myfile = File.OpenText(catverpath)
            catverinfo = myfile.ReadToEnd()
            myfile.Close()
            Dim templen, ctr, holdpos As Integer
            Dim catverarray(,), catverline As String
            Dim counter As Integer
            Dim g As Integer
            Dim tempstr() As String
            Dim count As Integer
            ' templen is taken before the appended line break, so the loop stops on the file
            ' text's own length. The tab replacement keeps the length unchanged, and the appended
            ' break gives the last line a terminator to find.
            templen = Len(catverinfo)
            holdpos = 1
            ' Rows 1 to 15000 can hold entries, but the loop below reads at most 10000 lines, so
            ' later rows stay empty.
            ReDim catverarray(15000, 2)
            catverinfo = Replace(catverinfo, vbTab, " ") & vbNewLine

            count = 1

            For counter = 1 To 10000
                ' Each line is cut out by finding the next line break within a 400-character
                ' window that starts at holdpos.
                catverline = Replace(Mid(catverinfo, holdpos, InStr(1, Mid(catverinfo, holdpos, 400), vbNewLine, CompareMethod.Text) - 1), vbTab, "")
                ' A kept line needs a non-empty key before "=". The InStr(...) <= 1 test accepts
                ' lines with no "." or with "." first, so a line with a dot further in is skipped.
                ' Split keeps only the text between the first and second "=" as the value.
                If InStr(catverline, "=") > 1 Then
                    If InStr(catverline, ".") <= 1 Then
                        tempstr = Split(catverline, "=")
                        catverarray(count, 1) = Trim(LCase(tempstr(0)))
                        catverarray(count, 2) = Trim(tempstr(1))
                        count = count + 1


                        cc = cc + 1
                        ' Progress is redrawn once every 211 stored entries.
                        If cc > 210 Then
                            cc = 0
                            DrawUpdateGameListInfo("Reading Catver.ini (" & Trim(Str(count)) & ")")
                        End If
                    End If
                End If
                ' Example: holdpos is 1 and the line "ab" is followed by CR LF at positions 3 and
                ' 4. InStr returns 3, so holdpos becomes 1 + 3 + 1 = 5, the first character of the
                ' next line. This stepping relies on two-character CRLF line ends.
                holdpos = holdpos + InStr(1, Mid(catverinfo, holdpos, 400), vbNewLine) + 1
                ' Parsing ends once holdpos passes the end of the text.
                If holdpos > templen Then Exit For
            Next counter
            cc = 0
            For counter = 1 To UBound(gamelist)


                ' There is no Exit For on a match, so when a key appears more than once, the last
                ' matching row's value is the one left in Category.
                For g = 1 To 10000
                    If LCase(catverarray(g, 1)) = Trim(LCase(gamelist(counter).RomName)) Then
                        gamelist(counter).Category = catverarray(g, 2)


                        cc = cc + 1
                        If cc > 190 Then
                            cc = 0
                            DrawUpdateGameListInfo("Adding Catver.ini info to gamelist (" & Trim(Str(counter)) & ")")
                        End If
                    End If
                    ' The first empty key marks the end of the filled rows.
                    If LCase(catverarray(g, 1)) = "" Then Exit For
                Next g
                ' This test runs after the scan, so the entry with the blank GameName is itself
                ' processed before the loop stops.
                If gamelist(counter).GameName = "" Then Exit For
            Next counter

            catverfound = catverfound + 1
        Catch
            Log("EXCEPTION OCCURED")

        End Try
    End Sub
    ''' <summary>
    ''' Applies the same parse-then-match steps as updatecatver to the file at nplayerslocation and
    ''' fills NPlayers. The 400-character line window, the CRLF stepping, the dot filter and the
    ''' last-match-wins rule all carry over.
    ''' </summary>
    Public Sub updatenplayers()
        Dim cc As Integer
        Dim nplayersfound As Integer
        Try
            Dim fs, nplayersinfo, nplayer_info As String
            Dim myfile As StreamReader

            myfile = File.OpenText(nplayerslocation)
            nplayersinfo = myfile.ReadToEnd()
            myfile.Close()
            Dim templen, ctr, holdpos As Integer
            Dim nplayersarray(,), nplayersline As String
            Dim counter As Integer
            Dim g As Integer
            Dim tempstr() As String
            Dim count As Integer
            templen = Len(nplayersinfo)
            holdpos = 1
            ReDim nplayersarray(15000, 2)
            nplayersinfo = Replace(nplayersinfo, vbTab, " ") & vbNewLine
            count = 1

            For counter = 1 To 10000
                nplayersline = Replace(Mid(nplayersinfo, holdpos, InStr(1, Mid(nplayersinfo, holdpos, 400), vbNewLine, CompareMethod.Text) - 1), vbTab, "")
                If InStr(nplayersline, "=") > 1 Then
                    If InStr(nplayersline, ".") <= 1 Then
                        tempstr = Split(nplayersline, "=")
                        nplayersarray(count, 1) = Trim(LCase(tempstr(0)))
                        nplayersarray(count, 2) = Trim(tempstr(1))
                        count = count + 1
                        cc = cc + 1
                        If cc > 210 Then
                            cc = 0

                            DrawUpdateGameListInfo("Reading nplayers.ini (" & Trim(Str(count)) & ")")
                        End If
                    End If
                End If
                holdpos = holdpos + InStr(1, Mid(nplayersinfo, holdpos, 400), vbNewLine) + 1
                If holdpos > templen Then Exit For
            Next counter
            cc = 0
            For counter = 1 To UBound(gamelist)


                For g = 1 To 10000
                    If LCase(nplayersarray(g, 1)) = Trim(LCase(gamelist(counter).RomName)) Then
                        gamelist(counter).NPlayers = nplayersarray(g, 2)

                        cc = cc + 1
                        If cc > 190 Then
                            cc = 0
                            DrawUpdateGameListInfo("Adding nplayers.ini info to gamelist (" & Trim(Str(counter)) & ")")
                        End If
                    End If
                    If LCase(nplayersarray(g, 1)) = "" Then Exit For
                Next g
                If gamelist(counter).GameName = "" Then Exit For
            Next counter

            nplayersfound = nplayersfound + 1
        Catch
            Log("EXCEPTION OCCURED")

        End Try
    End Sub
    ''' <summary>
    ''' Reads the history file line by line into records keyed by the text after "$info=" and
    ''' gathers each record's body lines. Each game then gets the body of the first record whose
    ''' comma-separated key list contains its RomName.
    ''' </summary>
    Public Sub updatehistory()
        Dim bcc As Integer
        Dim historyfound As Integer
        Try
            Dim fs, historyinfo, history_info As String
            Dim myfile As StreamReader
            myfile = File.OpenText(HistoryLocation)
            Dim templen, ctr As Integer
            Dim HistoryArray(,) As String
            Dim counter As Integer
            Dim c As Integer
            Dim g As Integer
            Dim Gotinmatch As Boolean
            Dim tempstr(), templist() As String
            Dim counter2, Startpos As Integer
            counter2 = 0
            Dim gotit, finishedinfo As Boolean
            Dim inctr As Integer
            Dim count As Integer
            Dim fi As New IO.FileInfo(HistoryLocation)
            ' bytesread adds each line's character count plus two for its break. Reading stops
            ' once that total passes Length - 30, so the end of the file is found by this count,
            ' not by ReadLine returning Nothing.
            Dim Length As Long = fi.Length
            Dim bytesread As Integer = 1
            ReDim HistoryArray(15000, 2)
            Dim zzz As Integer
            Try
                ' The Do loops below leave only through Exit For, GoTo or an exception, so this
                ' For body runs once. The count bound does not end parsing.
                For count = 1 To 9000
                    history_info = myfile.ReadLine()
                    bytesread = bytesread + Len(history_info & vbNewLine)
startinfo:
                    Do While True
                        ' Lines before the first "$info=" and lines after "$end" or a section
                        ' heading are read and ignored until the next "$info=" line.
                        If InStr(LCase(history_info), "$info=") > 0 Then
gotinfo:
                            bcc = bcc + 1
                            If bcc > 210 Then
                                bcc = 0
                                DrawUpdateGameListInfo("Reading history.dat (" & Trim(Str(counter2)) & ")")
                            End If
                            ' counter2 is raised before use, so the first record lands in row 1.
                            ' The key is the text after the first "=", for example "a,b" from
                            ' "$info=a,b", stored whole and split on commas during matching. A
                            ' record past row 15000 raises an exception that the inner Catch
                            ' absorbs.
                            counter2 = counter2 + 1
                            tempstr = Split(history_info, "=")
                            HistoryArray(counter2, 1) = Trim(tempstr(1))
                            Do While True
                                history_info = myfile.ReadLine()
                                bytesread = bytesread + Len(history_info & vbNewLine)
                                If bytesread > Length - 30 Then Exit For
                                ' A new "$info=" line starts the next record directly, without
                                ' going back through the outer loop.
                                If InStr(LCase(history_info), "$info=") > 0 Then GoTo gotinfo
                                ' "$end" or any of these headings ends the body text. Jumping to
                                ' startinfo re-tests the same line, which lacks "$info=", so the
                                ' skipping branch reads on from there.
                                If InStr(LCase(history_info), "$end") > 0 OrElse InStr(UCase(history_info), "- TECHNICAL -") > 0 OrElse InStr(UCase(history_info), "- TRIVIA -") > 0 OrElse InStr(UCase(history_info), "- SERIES -") > 0 OrElse InStr(UCase(history_info), "- STAFF -") > 0 OrElse InStr(UCase(history_info), "- PORTS -") > 0 OrElse InStr(UCase(history_info), "- TIPS AND TRICKS -") > 0 OrElse InStr(UCase(history_info), "- UPDATES -") > 0 Then GoTo startinfo
                                ' Lines containing "$bio", "game id", "controlled with" or "(c)"
                                ' are left out. Each kept line is trimmed and followed by the
                                ' "[-LF-]" separator.
                                If InStr(LCase(history_info), "$bio") <= 0 Then
                                    If InStr(LCase(history_info), "game id") <= 0 Then
                                        If InStr(LCase(history_info), "controlled with") <= 0 Then
                                            If InStr(LCase(history_info), "(c)") <= 0 Then
                                                HistoryArray(counter2, 2) = HistoryArray(counter2, 2) & Trim(Replace(history_info, vbNewLine, "")) & "[-LF-]"
                                            End If
                                        End If
                                    End If
                                End If
                            Loop
                        Else
                            history_info = myfile.ReadLine()
                            bytesread = bytesread + Len(history_info & vbNewLine)
                            If bytesread > Length - 30 Then Exit For
                        End If
                    Loop
                Next count
            Catch
                ' A read error closes the reader and falls through, so the records parsed so far
                ' are still matched below.
                Try
                    myfile.Close()
                Catch
                End Try
            End Try

            myfile.Close()
            bcc = 0
            ' Progress here counts games, not matches, and is redrawn every 191 games.
            For counter = 1 To UBound(gamelist)
                ' The scan covers all 15000 rows unless a match or the first empty key ends it
                ' earlier.
                For g = 1 To UBound(HistoryArray, 1)
                    Gotinmatch = False
                    templist = Split(LCase(HistoryArray(g, 1)), ",")
                    ' The whole key list is checked, so a name anywhere in the list, such as "b"
                    ' in "a,b", counts as a match.
                    For c = 0 To UBound(templist)
                        If Trim(LCase(gamelist(counter).RomName)) = LCase(Trim(templist(c))) Then
                            Gotinmatch = True
                        End If
                    Next c
                    ' The first matching record wins here, unlike the last-match rule in
                    ' updatecatver.
                    If Gotinmatch = True Then
                        gamelist(counter).GameInfo = HistoryArray(g, 2)

                        Exit For
                    End If
                    If LCase(HistoryArray(g, 1)) = "" Then
                        Exit For
                    End If
                Next g
                bcc = bcc + 1
                If bcc > 190 Then
                    bcc = 0
                    DrawUpdateGameListInfo("Adding history.dat to gamelist (" & Trim(Str(counter)) & ")")
                End If
                If gamelist(counter).GameName = "" Then Exit For
            Next counter

            historyfound = historyfound + 1
        Catch
            Log("EXCEPTION OCCURED ADDING HISTORY.DAT")
        End Try
    End Sub
    ''' <summary>
    ''' Parses the info file into records keyed by the "$info=" value and keeps only the lines in
    ''' each record's "recommended games" part. It then fills each game's Recommended with the
    ''' gamelist indexes of games whose GameName appears in a matching record. Unlike the other
    ''' methods, a failure to open the file ends the method before gamelist is touched.
    ''' </summary>
    Public Sub updateMAMEInfo()
        Dim mamefound As Integer
        Dim bcc As Integer
        Dim templist_MAMEInfo() As String
        Dim Length As Long = 0
        If File.Exists(InfoLocation) Then Length = New IO.FileInfo(InfoLocation).Length
        Dim bytesread As Integer = 1
        Dim infocounter As Integer
        Dim MameinfoArray(15000, 2) As String
        Dim MameinfoLine As String
        Dim gotinmatch As Boolean
        Dim myfile As StreamReader
        Dim counter, inctr, counter3 As Integer
        Dim inctr2 As Integer
        Dim last As Integer
        Dim c As Integer
        Dim tempstr() As String
        Dim zzz As Integer
        Dim templen, ctr, holdpos As Integer
        Dim count As Integer
        inctr = 0
        Try
            myfile = File.OpenText(InfoLocation)
            Try
                ' The For only advances when a record's search for "recommended games" gives up,
                ' because the Exit Do statements below then leave both Do loops. So 9000 bounds
                ' those give-ups, not the number of records.
                For count = 1 To 9000
                    MameinfoLine = myfile.ReadLine()
startinfo:
                    Do While True
                        If InStr(LCase(MameinfoLine), "$info=") > 0 Then
gotinfo:
                            bcc = bcc + 1
                            If bcc > 90 Then
                                bcc = 0
                                DrawUpdateGameListInfo("Reading MAMEinfo.dat (" & Trim(Str(inctr)) & ")")
                            End If
                            inctr2 = 0
                            ' The first two records take rows 1 and 2. After that, a row whose
                            ' text is blank, once markers, spaces and breaks are removed, is
                            ' cleared and overwritten by the next record. So only the row-1 record
                            ' is kept without having gathered text.
                            If inctr = 0 Or inctr = 1 Then
                                inctr = inctr + 1
                            Else
                                If Replace(Replace(Replace(MameinfoArray(inctr, 2), "[-LF-]", ""), " ", ""), vbNewLine, "") = "" Then MameinfoArray(inctr, 2) = ""
                                If (MameinfoArray(inctr, 2) & "") = "" Then
                                Else
                                    inctr = inctr + 1
                                End If
                            End If

                            templist_MAMEInfo = Split(MameinfoLine, "=")
                            ' The key is the trimmed text after the first "=" and is later
                            ' compared whole. Unlike updatehistory, a comma list is not split
                            ' here.
                            MameinfoArray(inctr, 1) = Trim(templist_MAMEInfo(1))
                            Do While True
                                ' This test looks at the current line before reading the next one,
                                ' so it also applies to the "$info=" line itself.
                                If InStr(LCase(MameinfoLine), "recommended games") > 0 Then GoTo recommendedgames
                                inctr2 = inctr2 + 1
                                MameinfoLine = myfile.ReadLine()
                                bytesread = bytesread + Len(MameinfoLine & vbNewLine)
                                If bytesread > Length - 30 Then Exit For
                                If InStr(LCase(MameinfoLine), "$info=") > 0 Then GoTo gotinfo
                                ' A record whose heading has not appeared after more than 2000
                                ' lines is abandoned, and the outer For reads on.
                                If inctr2 > 2000 Then
                                    inctr2 = 0
                                    Exit Do
                                End If
                            Loop
                            Exit Do
recommendedgames:
                            Do While True
                                MameinfoLine = myfile.ReadLine()
                                bytesread = bytesread + Len(MameinfoLine & vbNewLine)
                                If bytesread > Length - 30 Then Exit For
                                If InStr(LCase(MameinfoLine), "$info=") > 0 Then GoTo gotinfo
                                ' "$end" closes the section. The jump re-tests the "$end" line,
                                ' and the skipping branch then moves ahead to the next "$info=".
                                If InStr(LCase(MameinfoLine), "$end") > 0 Then GoTo startinfo
                                ' Heading, "category:" and "romset:" lines are skipped, and so are
                                ' lines shorter than four characters.
                                If InStr(LCase(MameinfoLine), "recommended games") <= 0 Then
                                    If InStr(LCase(MameinfoLine), "category:") <= 0 Then
                                        If InStr(LCase(MameinfoLine), "romset:") <= 0 Then
                                            If Len(MameinfoLine) >= 4 Then


                                                ' Example: "Pac-Man (1980)" becomes "Pac-Man". The
                                                ' Replace calls only remove a ")" that came before
                                                ' the first "(".
                                                If InStr(MameinfoLine, "(") > 0 Then
                                                    MameinfoLine = Mid(MameinfoLine, 1, InStr(MameinfoLine, "(") - 1)

                                                    MameinfoLine = Replace(MameinfoLine, "(", "")
                                                    MameinfoLine = Replace(MameinfoLine, ")", "")
                                                    MameinfoLine = Trim(MameinfoLine)
                                                End If


                                                MameinfoArray(inctr, 2) = MameinfoArray(inctr, 2) & Trim(Replace(MameinfoLine, vbNewLine, "")) & "[-LF-]"
                                                ' A line made only of a bracketed part, such as
                                                ' "(1984)", shrinks to "" and appends a bare marker.
                                                ' This Replace folds the doubled marker into one.
                                                MameinfoArray(inctr, 2) = Replace(MameinfoArray(inctr, 2), "[-LF-][-LF-]", "[-LF-]")
                                            End If
                                        End If
                                    End If
                                End If
                            Loop
                        Else
                            MameinfoLine = myfile.ReadLine()
                            bytesread = bytesread + Len(MameinfoLine & vbNewLine)
                            If bytesread > Length - 30 Then Exit For
                        End If
                    Loop
                Next count
            Catch
                Try
                    myfile.Close()
                Catch
                End Try

            End Try

            myfile.Close()

        Catch
            ' Read errors are caught inside, so this runs only when opening or the final Close
            ' fails. Exit Sub then skips matching.
            Log("EXCEPTION OCCURED ADDING MAMEINFO.DAT")
            Exit Sub
        End Try
        bcc = 0
        ' The match scan may run a few rows past the last record. Empty rows are skipped, and the
        ' empty-key test ends the scan anyway.
        last = inctr + 3
        ' inctr now serves as the game index.
        For inctr = 1 To UBound(gamelist)
            If Trim(gamelist(inctr).GameName) = "" Then Exit For
            ' Recommended is rebuilt from empty for every game on each call.
            gamelist(inctr).Recommended = ""
            For counter = 1 To last
                gotinmatch = False
                If Trim(MameinfoArray(counter, 2)) = "" Then
                Else
                    ' A game matches on its own RomName or on its CloneOf. With no Exit For, a
                    ' clone collects from both its parent's record and its own.
                    If Trim(LCase(gamelist(inctr).RomName)) = LCase(Trim(MameinfoArray(counter, 1))) Or Trim(LCase(gamelist(inctr).CloneOf)) = LCase(Trim(MameinfoArray(counter, 1))) Then gotinmatch = True
                End If
                If gotinmatch = True Then
                    templist_MAMEInfo = Split(MameinfoArray(counter, 2), "[-LF-]")
                    For counter3 = 1 To UBound(gamelist)
                        If Trim(gamelist(counter3).GameName) = "" Then Exit For
                        For c = 0 To UBound(templist_MAMEInfo)
                            If Trim(templist_MAMEInfo(c)) <> "" Then
                                ' This is a substring test, so a short GameName also counts as
                                ' found in any line that merely contains it.
                                If InStr(Trim(LCase(templist_MAMEInfo(c))), Trim(LCase(gamelist(counter3).GameName))) > 0 Then
                                    If gamelist(inctr).Recommended <> "" Then
                                        ' Duplicate check example: Recommended is
                                        ' "12[-LF-]7[-LF-]". Adding 7 finds "[-LF-]7[-LF-]" and is
                                        ' skipped. Adding 12 finds "12[-LF-]" at position 1 and is
                                        ' skipped. Adding 2 finds "2[-LF-]" only at position 2, so
                                        ' "2[-LF-]" is appended.
                                        If InStr(gamelist(inctr).Recommended, "[-LF-]" + Trim(Str(counter3)) + "[-LF-]") <= 0 Then
                                            If InStr(gamelist(inctr).Recommended, Trim(Str(counter3)) + "[-LF-]") <> 1 Then
                                                gamelist(inctr).Recommended = gamelist(inctr).Recommended & Trim(Str(counter3)) & "[-LF-]"
                                            End If
                                        End If
                                    Else
                                        ' The first index starts the list, for example "7[-LF-]".
                                        gamelist(inctr).Recommended = gamelist(inctr).Recommended & Trim(Str(counter3)) & "[-LF-]"
                                    End If

                                End If
                            End If
                        Next c
                    Next counter3
                End If
                If Trim(MameinfoArray(counter, 1)) = "" Then Exit For
            Next counter
            bcc = bcc + 1
            ' Progress is redrawn every 38 games.
            If bcc > 37 Then
                bcc = 0
                DrawUpdateGameListInfo("Adding MAMEinfo.dat to gamelist (" & Trim(Str(inctr)) & ")")
            End If
            If gamelist(inctr).GameName = "" Then Exit For
        Next inctr
        mamefound = mamefound + 1

    End Sub


End Class
