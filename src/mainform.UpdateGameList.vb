' Rebuilds the in-memory game list by running the configured emulator through a generated batch
' file and parsing the text it writes. First the -listxml output is captured into listinfo.dat,
' and only the lines holding needed fields are kept in ListInfoArray. Optional steps then run
' ZincEXE --list-games into ZincArr and a ROM verification into VerifyArray and VerifyArray2.
' Finally the game list is cleared and ListInfoArray is walked: each game line starts a gamelist
' entry, and the lines after it fill that entry's fields. Every external step rewrites
' DATA\runit.bat before running it, and progress is reported through DrawUpdateGameListInfo and
' Log.
Imports System.IO

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Code "


    ''' <summary>
    ''' Control flow relies on GoTo labels: start2 skips all parsing, stopit ends reading early,
    ''' start joins after the Zinc step, verifysets reruns verification with the other command form,
    ''' and ReDim1 restarts the per-game scan at each new game line.
    ''' </summary>
    Public Sub updategamelist()
        Dim mycommand As String
        Dim commandprocess As String
        Dim commandpath As String
        Dim count As Integer
        Dim myline As Integer
        Dim mystring As String
        Dim mycount As Integer
        Dim tempstring As String
        Dim tmpstring As String
        Dim TextReader As StreamReader
        Dim loadcount As Integer
        Dim processcount As Integer
        Dim comlineset As Integer
        Dim comlinepos As Integer
        Dim mypos As Integer
        Dim myverifyline As String
        Dim verifyreaders As StreamReader
        Dim ListInfoFilesize As Long
        Dim verifyinfo As String
        Dim zincreaders As StreamReader
        Dim zincinfo As String
        Dim previousline As String
        Dim ListInfoSize As Long
        Dim gamecount As Integer
        Dim myverifyline3 As String

        ' Picks the command interpreter that runs the batch file: cmd.exe when it exists in the
        ' folder returned by GetSystemPath, otherwise command.com.
        If System.IO.File.Exists(GetSystemPath() & "\cmd.exe") = True Then
            commandprocess = "cmd.exe"
        Else
            commandprocess = "command.com"
        End If

        Dim temp As StreamWriter
        ' File.CreateText replaces any earlier content, so this listxml script is later
        ' overwritten by the Zinc and verify scripts that reuse the same runit.bat.
        temp = File.CreateText(Application.StartupPath() & "\DATA\runit.bat")
        temp.WriteLine("@ECHO OFF")

        ' Like "?[:]*" matches a path whose second character is a colon, such as C:\Games; the
        ' batch switches to that drive first, because CD alone does not change the current drive.
        If mamepath Like "?[:]*" Then
            temp.WriteLine(Strings.Left(mamepath, 2))
            commandpath = Strings.Left(mamepath, 2)
        End If
        temp.WriteLine("CD " & Chr(34) & mamepath & Chr(34))
        ' The output goes to listinfo.dat inside mamepath, which is the file opened and read back
        ' below.
        temp.WriteLine(mameexe & " -listxml > " & Chr(34) & mamepath & "\listinfo.dat" & Chr(34))
        temp.Flush()
        temp.Close()

        ' tmpstring only feeds the log line; the command actually run is the batch file quoted in
        ' mycommand.
        tmpstring = commandpath & " " & mamepath & "\" & mameexe & " -listxml > " & mamepath & "\listinfo.dat"
        mycommand = Chr(34) & Application.StartupPath() & "\DATA\runit.bat" & Chr(34)
        Log("Running: " & tmpstring)
        DrawUpdateGameListInfo("Creating Listinfo.dat (2%)")
        ' Shell with Wait set to True blocks until the interpreter exits, so the batch has
        ' finished writing before the file is opened.
        Shell(commandprocess & " /c " & mycommand, AppWinStyle.Hide, True)

        comlineset = 1
        loadcount = 1
        Application.DoEvents()
        Log("Opening Listinfo.dat")
        ' comlinepos starts at 1, so stored lines fill ListInfoArray from index 1 and index 0
        ' stays unused.
        comlinepos = 1
        DrawUpdateGameListInfo("Opening Listinfo.dat (20%)")
        ' When the file is missing, control jumps to start2, which also skips the Zinc and verify
        ' steps and the whole parse.
        If System.IO.File.Exists(mamepath & "\listinfo.dat") = True Then
            'open file

ReDimda:

            ' Each attempt waits one second, so opening is retried up to 480 times, about eight
            ' minutes. A failed open jumps back to ReDimda, and loadcount keeps counting across
            ' those jumps because it is not reset there.
            Do
                If loadcount > 480 Then
                    Log("Could Not Open listinfo.dat")
                    GoTo start2
                End If
                loadcount += 1
                System.Threading.Thread.Sleep(1000)
                Application.DoEvents()
                Try
                    TextReader = File.OpenText(mamepath & "\listinfo.dat")
                Catch
                    Application.DoEvents()
                    GoTo ReDimda
                End Try
                Exit Do
            Loop

            Application.DoEvents()
            Sleep(500)

            Application.DoEvents()
            ' The file length taken here is the target that the read loop measures its running
            ' size against.
            Dim listfile As New FileInfo(mamepath & "\listinfo.dat")
            ListInfoSize = listfile.Length

            Log("Reading ListInfo.dat")
            DrawUpdateGameListInfo("Reading Listinfo.dat (25%)")

            ' previousline starts non-empty so that one empty first line does not trigger the
            ' two-blank-lines stop.
            previousline = "sdsdds"
            Dim PercentCounts As Integer
            Dim myStringCheck As String
            Dim percent As Integer
            percent = 1
            ' Reading ends once the running character count reaches the file length minus 200, or
            ' earlier through stopit. For example, a 1,000,000-byte file stops after about 999,800
            ' counted characters.
            Do
                myStringCheck = TextReader.ReadLine

                ' Two consecutive empty lines end reading. ReadLine returns Nothing at end of
                ' stream, which VB compares equal to an empty string, so two reads past the end
                ' also stop here.
                If previousline = "" And myStringCheck = "" Then
                    GoTo stopit
                End If
                If processcount > 20000 Then
                    GoTo stopit
                End If

                ' Each line adds its length plus two for the line break, building the running size
                ' used by the loop condition.
                ListInfoFilesize = ListInfoFilesize + Len(myStringCheck & vbNewLine)
                ' Only lines the later parse uses are kept: game starts, description, year,
                ' manufacturer, driver status, video and input lines, plus dipvalue lines
                ' mentioning cocktail and chip lines mentioning psx cpu.
                If (InStr(UCase(myStringCheck), "GAME NAME=") > 0 Or InStr(UCase(myStringCheck), "DESCRIPTION>") > 0 Or InStr(UCase(myStringCheck), "YEAR>") > 0 Or InStr(LCase(myStringCheck), "manufacturer>") > 0 Or InStr(LCase(myStringCheck), "river status=") > 0 Or InStr(LCase(myStringCheck), "<video ") > 0 Or InStr(LCase(myStringCheck), "<input ") > 0 Or (InStr(LCase(myStringCheck), "<dipvalue name") > 0 And InStr(LCase(myStringCheck), "cocktail") > 0) Or (InStr(LCase(myStringCheck), "<chip ") > 0 And InStr(LCase(myStringCheck), "psx cpu") > 0)) Then

                    ' InStr greater than 1 requires text, such as indentation, before <GAME NAME=.
                    ' Only such game lines advance the progress counter.
                    If InStr(UCase(myStringCheck), "<GAME NAME=") > 1 Then
                        PercentCounts = PercentCounts + 1

                        ' The percentage rises by one every 241 game lines and is capped at 24.
                        ' Starting from 1, the first update shows 27% and the highest shows 49%.
                        If PercentCounts > 240 Then
                            PercentCounts = 0
                            percent = percent + 1
                            If percent > 24 Then percent = 24
                            DrawUpdateGameListInfo("Reading Listinfo.dat (" & Trim(Str(25 + percent)) & "%)")

                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End If

                    ' After each store the array is re-dimensioned to comlinepos, so its upper
                    ' bound equals the next free slot, which stays empty.
                    ListInfoArray(comlinepos) = myStringCheck
                    comlinepos = comlinepos + 1

                    ReDim Preserve ListInfoArray(comlinepos)
                End If

                previousline = myStringCheck
            Loop Until ListInfoFilesize >= (ListInfoSize - 200)
            TextReader.Close()
        Else
            Log("ERROR: Listinfo.dat not created")
            GoTo start2
        End If
' stopit is reached from the early exits inside the read loop, which leave TextReader open, and by
' falling through after a normal read.
stopit:

        Log("Reading ListInfo.dat - DONE")
        System.Windows.Forms.Application.DoEvents()


        ' The Zinc step runs ZincEXE from ZincPath but writes zinclist.dat into mamepath. Each
        ' failure below turns UseZinc off instead of ending the update.
        If UseZinc = True Then
            Log("Getting Zinc Game list (50%)")


            DrawUpdateGameListInfo("Getting Zinc Game list")
            Dim temp3 As StreamWriter
            temp3 = File.CreateText(Application.StartupPath() & "\DATA\runit.bat")
            temp3.WriteLine("@ECHO OFF")

            If ZincPath Like "?[:]*" Then
                temp3.WriteLine(Strings.Left(ZincPath, 2))
                commandpath = Strings.Left(ZincPath, 2)
            End If
            temp3.WriteLine("CD " & Chr(34) & ZincPath & Chr(34))
            temp3.WriteLine(ZincEXE & " --list-games > " & Chr(34) & mamepath & "\zinclist.dat" & Chr(34))
            temp3.Flush()
            temp3.Close()
            tmpstring = commandpath & " " & ZincPath & "\" & ZincEXE & " --list-games > " & mamepath & "\zinclist.dat" & Chr(34)
            mycommand = Chr(34) & Application.StartupPath() & "\DATA\runit.bat" & Chr(34)
            Log("Running: " & tmpstring)
            Shell(commandprocess & " /c " & mycommand, AppWinStyle.Hide, True)
            System.Windows.Forms.Application.DoEvents()
            ' After the batch ends, one more second passes before the output file is checked.
            Sleep(1000)

            Dim zinclistextra As New FileInfo(mamepath & "\zinclist.dat")

            Dim myloopnum As Integer
            myloopnum = 1
            If zinclistextra.Exists = True Then
                Try
                    Try
                        ' The first line read is discarded, and zincinfo is set to a non-empty
                        ' marker so that the Do Until loop below runs at least once.
                        zincreaders = File.OpenText(mamepath & "\zinclist.dat")
                        zincinfo = zincreaders.ReadLine
                        zincinfo = "start"
                    Catch
                        Log("Error: Could not open zinclist.dat")
                        Log("Turning off Zinc support")
                        UseZinc = False
                        GoTo start
                    End Try
                    ' Each line should start with a number and a space and hold a name in square
                    ' brackets. The name is cut at the first comma when ", " is present. Example:
                    ' "123 [abc, x]" gives RomNumber "123" and RomName "abc".
                    Do Until zincinfo = ""
                        zincinfo = Trim(zincreaders.ReadLine)
                        ' A blank or whitespace-only line ends parsing through stopreading. A line
                        ' with no space gives Mid a negative length, which raises an exception and
                        ' lands in the outer Catch.
                        If Replace(zincinfo, " ", "") = "" Then GoTo stopreading
                        ZincArr(myloopnum).RomNumber = Mid(zincinfo, 1, InStr(zincinfo, " ") - 1)

                        If InStr(zincinfo, ", ") > 1 Then
                            ZincArr(myloopnum).RomName = Mid(zincinfo, InStr(zincinfo, "[") + 1, InStr(zincinfo, ",") - 1 - InStr(zincinfo, "["))
                        Else
                            ZincArr(myloopnum).RomName = Mid(zincinfo, InStr(zincinfo, "[") + 1, InStr(zincinfo, "]") - 1 - InStr(zincinfo, "["))
                        End If

                        myloopnum = myloopnum + 1
                    Loop
                Catch
                    Log("Error while processing Zinc Game List")
                    Log("Turning off Zinc support")
                    UseZinc = False
                End Try
stopreading:
            Else
                Log("ERROR: Zinclist.dat not created")
                Log("Turning off Zinc support")
                UseZinc = False
            End If
        End If
' start is reached after the Zinc step, or directly when zinclist.dat could not be opened; the
' reader is closed only if it was created.
start:
        If zincreaders IsNot Nothing Then zincreaders.Close()

        ' setsfilfile chooses between the two verify command forms. It starts False and is set
        ' True when the first form yields nothing usable, and control then re-enters at
        ' verifysets.
        Dim setsfilfile As Boolean
        setsfilfile = False
verifysets:
        If VerifyRoms Then
            Dim temp2 As StreamWriter
            temp2 = File.CreateText(Application.StartupPath() & "\DATA\runit.bat")
            temp2.WriteLine("@ECHO OFF")
            If mamepath Like "?[:]*" Then
                temp2.WriteLine(Strings.Left(mamepath, 2))
                commandpath = Strings.Left(mamepath, 2)
            End If
            temp2.WriteLine("CD " & Chr(34) & mamepath & Chr(34))

            If setsfilfile = False Then
                ' The first form passes "*" to -verifyroms and the second omits it; both write
                ' their report to verify.dat in mamepath.
                temp2.WriteLine(mameexe & " -verifyroms * -rompath " & Chr(34) & rompath & Chr(34) & " > " & Chr(34) & mamepath & "\verify.dat" & Chr(34))
            Else
                temp2.WriteLine(mameexe & " -verifyroms -rompath " & Chr(34) & rompath & Chr(34) & " > " & Chr(34) & mamepath & "\verify.dat" & Chr(34))
            End If
            temp2.Flush()
            temp2.Close()

            tmpstring = commandpath & " " & mamepath & "\" & mameexe & " -verifysets -rompath " & Chr(34) & rompath & Chr(34) & " > " & mamepath & "\verify.dat"
            mycommand = Chr(34) & Application.StartupPath() & "\DATA\runit.bat" & Chr(34)

            Log("Running: " & tmpstring)
            DrawUpdateGameListInfo("Creating Verify.dat (55%)")
            Shell(commandprocess & " /c " & mycommand, AppWinStyle.Hide, True)
        End If

        Application.DoEvents()

        myline = 1

        If VerifyRoms = True Then
            ' This uses the same retry scheme as listinfo.dat: up to 480 one-second attempts,
            ' restarting at ReDimdv on each failed open or read. The whole report is read at once
            ' into VerifyInfo.
            loadcount = 1

            Log("Opening Verify.dat")
            DrawUpdateGameListInfo("Opening Verify.dat (58%)")

            Dim verfile As New FileInfo(mamepath & "\verify.dat")
            If verfile.Exists = True Then
ReDimdv:

                Do
                    If loadcount > 480 Then
                        Log("ERROR: Could Not Open verify.dat")
                        GoTo verifydone
                    End If
                    loadcount = loadcount + 1
                    System.Threading.Thread.Sleep(1000)
                    Application.DoEvents()
                    Try
                        verifyreaders = File.OpenText(mamepath & "\verify.dat")

                        DrawUpdateGameListInfo("Reading Verify.dat (60%)")
                        VerifyInfo = verifyreaders.ReadToEnd
                    Catch
                        Application.DoEvents()
                        GoTo ReDimdv
                    End Try
                    Exit Do
                Loop
            Else
                Log("ERROR: Verify.dat not created")
            End If
            If verifyreaders IsNot Nothing Then verifyreaders.Close()

            Dim Count2 As Integer

            Count2 = 0
            myline = 1
            DrawUpdateGameListInfo("Processing Verify.dat (65%)")

            Log("Processing Verify.dat")

            ' This holds bad sets from index 1 and grows when more than 11000 are found.
            ReDim Preserve VerifyArray(11000)
            ReDim Preserve VerifyArray2(11000)

            ' myline is a character position into VerifyInfo, not a line number. Text shorter than
            ' three characters is not parsed at all.
            Do While Len(VerifyInfo) >= 3 AndAlso myline <= Len(VerifyInfo)
                Try
                    ' Takes the text from myline up to and including the next line break within
                    ' 130 characters, with tabs removed. If no break falls inside that window,
                    ' InStr gives 0 and the line is empty.
                    myverifyline = Replace(Mid$(VerifyInfo, myline, InStr(1, Mid$(VerifyInfo, myline, 130), vbNewLine, CompareMethod.Text)), vbTab, "")

                    ' A line containing "romsets found" ends the scan. On other romset lines the
                    ' set name is the second word. Example: for "romset abc is bad", myline moves
                    ' just past the first space and tempstring runs to the next space, giving
                    ' "abc".
                    If LCase(myverifyline) Like "*romsets found*" Then
                        Exit Do
                    ElseIf LCase(myverifyline) Like "*romset*" Then
                        myline = myline + InStr(1, Mid$(VerifyInfo, myline, 250), " ")
                        tempstring = Mid$(VerifyInfo, myline, InStr(myline, VerifyInfo, " ") - myline)
                        ' Only sets reported as bad are recorded, counting from index 1. A "best
                        ' avail" note also writes "best" at the same index in VerifyArray2.
                        If UCase(myverifyline) Like "*IS BAD*" Then

                            Count2 = Count2 + 1
                            ' Both arrays grow together, one slot at a time, once more than 11000
                            ' bad sets have been found, which keeps their indexes aligned.
                            If Count2 > UBound(VerifyArray) Then
                                ReDim Preserve VerifyArray(Count2)
                                ReDim Preserve VerifyArray2(Count2)
                            End If
                            VerifyArray(Count2) = tempstring

                            If UCase(myverifyline) Like "*BEST AVAIL*" Then
                                VerifyArray2(Count2) = "best"
                            End If
                        End If
                    End If

                    ' InStr gives the 1-based offset of the line break, and the extra 1 skips the
                    ' second character of the CR LF pair, so myline lands at the next line's
                    ' start. With no break found, myline moves forward by one.
                    myline = myline + InStr(1, Mid$(VerifyInfo, myline, 400), vbNewLine) + 1
                Catch
                    ' On the first pass, any exception in the scan switches to the second command
                    ' form and reruns from verifysets. On the second pass, VerifyRoms is turned
                    ' off.
                    If setsfilfile = False Then
                        Log("ERROR: Could Not process verify.dat. Check your MAME version supports -verifysets. Are you using MAME Plus? (mamep/mame32p.exe)")
                        Log("Trying MAME Plus version of Verify Sets")
                        setsfilfile = True
                        GoTo verifysets
                    Else
                        Log("ERROR: Could Not process verify.dat MAME Plus version either")
                        VerifyRoms = False
                        If VerifyArray(1) = "" Then
                            VerifyRoms = False
                        End If
                    End If

                    Exit Do
                End Try
            Loop
verifydone:

            ' An empty first slot means no bad set was recorded. On the first pass this also
            ' retries with the second form; otherwise VerifyRoms ends False, including for a
            ' report that lists no bad sets.
            If VerifyArray(1) = "" Then
                If setsfilfile = False Then
                    Log("ERROR: Could Not process verify.dat. Check your MAME version supports -verifysets. Are you using MAME Plus? (mamep/mame32p.exe)")
                    Log("Trying MAME Plus version of Verify Sets")
                    setsfilfile = True
                    GoTo verifysets
                End If

            End If
            If VerifyArray(1) = "" Then VerifyRoms = False
        End If

        ' gamelist is refilled from index 1 through gamecount once ClearGameList has run.
        Call ClearGameList()

        comlineset = 1
        myline = 1
        count = 0
        gamecount = 0

        Log("Processing ListInfo.dat")
        DrawUpdateGameListInfo("Processing ListInfo.dat (85%)")

' When the inner scan meets the next game line it jumps here with comlineset still on that line,
' so the outer loop starts the new game from it.
ReDim1:

        Do

            mystring = Replace(ListInfoArray(comlineset), vbTab, "")

            myline = 1

            count = count + 1

            ' Each game line starts a new entry at gamecount plus one. Driver source names in the
            ' line preset Zinc: 1000 for neogeo.c, and 2000 for cps1.c, cps2.c and cps3.c.
            If UCase(mystring) Like "*GAME NAME=*" Then
                mycount = mycount + 1
                gamecount = gamecount + 1

                If InStr(LCase(mystring), "neogeo.c") > 0 Then

                    gamelist(gamecount).Zinc = 1000
                End If

                If InStr(LCase(mystring), "cps1.c") > 0 Then
                    gamelist(gamecount).Zinc = 2000
                End If

                If InStr(LCase(mystring), "cps2.c") > 0 Then
                    gamelist(gamecount).Zinc = 2000
                End If

                If InStr(LCase(mystring), "cps3.c") > 0 Then

                    gamelist(gamecount).Zinc = 2000

                End If

                myline = 1

                ' The rom name is the first attribute's value. myline moves past "=" and the
                ' opening quote, and the value runs to the next quote. Example: '<game name="abc"'
                ' gives abc, and then spaces, quotes and tabs are stripped.
                myline = myline + InStr(1, Mid$(ListInfoArray(comlineset), myline), "=") + 1
                mystring = Replace(Mid$(ListInfoArray(comlineset), myline, InStr(1, Mid$(ListInfoArray(comlineset), myline), Chr(34)) - 1), vbTab, "")

                gamelist(gamecount).RomName = Replace(RTrim(LTrim(Trim(Replace(mystring, Chr(34), "")))), " ", "")
                gamelist(gamecount).RomName = Replace(gamelist(gamecount).RomName, vbTab, "")
                mystring = Replace(ListInfoArray(comlineset), vbTab, "")

                If InStr(LCase(mystring), "cloneof") > 0 Then


                    myverifyline3 = mystring
                    mypos = 1

                    ' mypos lands one character past 'cloneof="', which is where the value begins.
                    ' The search runs on a lowercase copy, but the value is cut from the original,
                    ' so its case is kept.
                    mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "cloneof=") + 1 + Len("cloneof")

                    mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")
                    gamelist(gamecount).CloneOf = mystring
                End If

                ' Every 304 games, the status line shows the running game count.
                If mycount > 303 Then
                    mycount = 0
                    DrawUpdateGameListInfo("Processing ListInfo.dat  (Game: " & Trim(Str(gamecount)) & ")")

                End If
            Else
                ' Lines before the next game line are skipped one at a time, and reaching the last
                ' index ends the whole parse.
                comlineset = comlineset + 1

                If comlineset = UBound(ListInfoArray) Then
                    Exit Do
                End If

                Continue Do
            End If

            ' Each pass of the inner loop advances to the next stored line and tests it against
            ' every field pattern in turn. A game line found at any check jumps back to ReDim1.
            Do
                comlineset = comlineset + 1


                myline = 1
                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If
                If UCase(mystring) Like "*<DESCRIPTION>*" Then

                    ' Tags and quotes are removed from the description text. The entity &#179;
                    ' becomes 3, &amp; becomes &, and &lt; and &gt; are dropped.
                    gamelist(gamecount).GameName = Trim(Replace(Replace(mystring, "<description>", ""), "</description>", ""))
                    gamelist(gamecount).GameName = Replace(gamelist(gamecount).GameName, Chr(34), "")
                    gamelist(gamecount).GameName = Replace(gamelist(gamecount).GameName, "&#179;", "3")
                    gamelist(gamecount).GameName = Replace(gamelist(gamecount).GameName, "&amp;", "&")
                    gamelist(gamecount).GameName = Replace(gamelist(gamecount).GameName, "&lt;", "")
                    gamelist(gamecount).GameName = Replace(gamelist(gamecount).GameName, "&gt;", "")
                    mystring = gamelist(gamecount).GameName

                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If
                If UCase(mystring) Like "*<YEAR>*" Then
                    'move on to year info
                    gamelist(gamecount).Year = Trim(Replace(Replace(mystring, "<year>", ""), "</year>", ""))
                    gamelist(gamecount).Year = Replace(gamelist(gamecount).Year, Chr(34), "")
                ElseIf comlineset = UBound(ListInfoArray) Then
                    Exit Do
                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If
                If LCase(mystring) Like "*<manufacturer>*" Then
                    'move on to Manufacture info
                    gamelist(gamecount).Manufacturer = Trim(Replace(Replace(mystring, "<manufacturer>", ""), "</manufacturer>", ""))
                    gamelist(gamecount).Manufacturer = Replace(gamelist(gamecount).Manufacturer, Chr(34), "")
                    gamelist(gamecount).Manufacturer = Replace(Replace(gamelist(gamecount).Manufacturer, "&lt;", ""), "&gt;", "")
                    gamelist(gamecount).Manufacturer = Replace(gamelist(gamecount).Manufacturer, "&amp;", "&")
                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If

                If LCase(mystring) Like "*<chip *" Then
                    'CPU vs Zinc decision here

                    myverifyline3 = mystring
                    mypos = 1

                    ' mypos lands just after 'name="'. Only chip lines mentioning psx cpu were
                    ' kept while reading, so this branch sets Zinc to -1. Once -1, the value is
                    ' not touched again for that game.
                    mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "name=") + 1 + Len("name")
                    mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")



                    If gamelist(gamecount).Zinc <> -1 Then
                        If UCase(myverifyline3) Like "*PSX CPU*" Or UCase(mystring) Like "*PSX CPU*" Or UCase(mystring) Like "PSX CPU*" Or UCase(mystring) = "PSX CPU" Then
                            gamelist(gamecount).Zinc = -1
                        Else
                            If gamelist(gamecount).Zinc < 1000 Then gamelist(gamecount).Zinc = 0
                        End If
                    End If
                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If

                If LCase(mystring) Like "*<video *" Then

                    myverifyline3 = mystring
                    mypos = 1

                    ' Orientation is V when the orientation value contains "ertica" or the line
                    ' contains "vertical", otherwise H. The width and height values use the same
                    ' after-the-quote offset and are converted with CInt.
                    mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "orientation=") + 1 + Len("orientation")
                    mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")

                    If LCase(mystring) Like "*ertica*" Or LCase(myverifyline3) Like "*vertical*" Then
                        gamelist(gamecount).Orientation = "V"
                    Else
                        gamelist(gamecount).Orientation = "H"
                    End If

                    If InStr(myverifyline3, "width") > 0 Then
                        mypos = 1
                        mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "width=") + 1 + Len("width")
                        mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")

                        gamelist(gamecount).XRes = CInt(mystring)
                    End If

                    If InStr(myverifyline3, "height") > 0 Then
                        mypos = 1
                        mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "height=") + 1 + Len("height")
                        mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")

                        gamelist(gamecount).YRes = CInt(mystring)
                    End If

                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If

                If LCase(mystring) Like "*<input *" Then

                    myverifyline3 = mystring
                    mypos = 1

                    ' The control attribute value of the input line is stored as is, with tabs
                    ' removed.
                    mypos = mypos + InStr(1, Mid$(LCase(myverifyline3), mypos), "control=") + 1 + Len("control")
                    mystring = Replace(Mid$(myverifyline3, mypos, InStr(1, Mid$(myverifyline3, mypos), Chr(34)) - 1), vbTab, "")

                    gamelist(gamecount).Control = mystring
                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If

                ' A dipvalue line that mentions cocktail sets Cocktail to True; nothing in this
                ' method sets it back to False.
                If LCase(mystring) Like "*<dipvalue *" Then


                    myverifyline3 = Replace(mystring, Chr(34), "")

                    If InStr(LCase(myverifyline3), "cocktail") > 0 Then
                        gamelist(gamecount).Cocktail = True
                    End If
                End If

                mystring = Replace(ListInfoArray(comlineset), vbTab, "")
                If UCase(mystring) Like "*GAME NAME=*" Then
                    GoTo ReDim1
                End If

                If LCase(mystring) Like "*driver status=*" Then
                    myverifyline3 = Replace(mystring, Chr(34), "")

                    ' FullyWorking needs one of two exact attribute sequences once quotes are
                    ' removed. Working comes from the first attribute value: good always counts,
                    ' imperfect counts when AllowImperfect is set, and anything else counts only
                    ' when OnlyWorking is off.
                    If InStr(LCase(myverifyline3), "status=good color=good sound=good") > 0 Or InStr(LCase(myverifyline3), "status=good emulation=good color=good sound=good graphic=good") > 0 Then

                        gamelist(gamecount).FullyWorking = True
                    Else
                        gamelist(gamecount).FullyWorking = False
                    End If

                    myline = 1

                    myline = myline + InStr(1, ListInfoArray(comlineset), "=") + 1
                    mystring = Replace(Mid$(ListInfoArray(comlineset), myline, InStr(1, Mid$(ListInfoArray(comlineset), myline), Chr(34)) - 1), vbTab, "")


                    If LCase(mystring) = "good" Then

                        gamelist(gamecount).Working = True

                    ElseIf AllowImperfect = True And LCase(mystring) = "imperfect" Then

                        gamelist(gamecount).Working = True
                    ElseIf OnlyWorking Then
                        gamelist(gamecount).Working = False
                    Else
                        gamelist(gamecount).Working = True

                    End If
                End If

            Loop Until comlineset = UBound(ListInfoArray)

            ' The outer Do only repeats through Continue Do or the jump to ReDim1; once the inner
            ' loop reaches the last stored line, this leaves the parse.
            Exit Do
        Loop

        System.Windows.Forms.Application.DoEvents()
        ' This closes the listinfo reader, which is still open when reading ended through stopit.
        TextReader.Close()

' start2 is the exit taken when listinfo.dat is missing or cannot be opened, so the completion
' message is logged on both that path and the normal path.
start2:

        Log("Listinfo.dat Processing Complete")

    End Sub

#End Region

End Class
