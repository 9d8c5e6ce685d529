' Builds the entries of the shared gamelist array for three kinds of screens: a Daphne game's
' play, artwork, favourite and statistics menu, a video file's play and resume menu, and the rows
' of an RSS news feed. It also rebuilds the DirectDraw surfaces and lays out the news browser
' control. Each loader first calls ClearGameList, fills gamelist from index 1 upward, and sets
' maxgames to the last index it wrote. Rows whose RomName is "||TEXT||" only display text.
' tmpgamelist keeps a copy of the current item's data for the other code that reads it.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.text
Imports Microsoft.Win32
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX
Imports System.ComponentModel
Imports System.Threading.Thread

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With noc False, builds a full menu for one Daphne game and sets CurEmulator to 1000. With
    ''' noc True, leaves gamelist and CurEmulator alone and only fills tmpgamelist for this game, so
    ''' the GameExtender image paths can be set; tmpgamelist is restored at the end. Example with
    ''' noc False and only title and flyer art found: 1 play, 2 title, 3 flyer, 4 favourite, 5
    ''' blank, 6 times played, 7 last played, so maxgames is 7.
    ''' </summary>
    Sub LoadGameInfoDaphne(ByVal GameNumberstr As String, Optional ByVal noc As Boolean = False)
        Dim tmprs As String
        Dim X As Integer
        If noc = False Then
            Call ClearGameList()
            CurEmulator = 1000
        End If
        X = 1
        tmprs = rompath
        Dim atmpgamelist As MameGameList
        If noc = False Then
            ' Spaces are removed from the game number before it is used in every ini key, so
            ' "dragon lair" and "dragonlair" read the same keys.
            gamelist(X).RomName = iniReadString("daphne", "RomName_" & Replace(GameNumberstr, " ", ""), "")
            gamelist(X).GameName = iniReadString("daphne", "GameName_" & Replace(GameNumberstr, " ", ""), "")
            gamelist(X).Category = iniReadString("daphne", "GameOptions_" & Replace(GameNumberstr, " ", ""), "")
            gamelist(X).GameInfo = Replace(GameNumberstr, " ", "")
            gamelist(X).Recommended = "[DAPHNE]"
            gamelist(X).Manufacturer = LangText.laserlist
            ' The copy is taken before GameName is replaced by the play caption below, so the
            ' artwork entries copied from tmpgamelist keep the ini game name.
            tmpgamelist = gamelist(X)
        Else
            ' The caller's tmpgamelist is saved here and put back on the last line, so a noc True
            ' call never changes it for the caller.
            atmpgamelist = tmpgamelist
            tmpgamelist.RomName = iniReadString("daphne", "RomName_" & Replace(GameNumberstr, " ", ""), "")
            tmpgamelist.GameName = iniReadString("daphne", "GameName_" & Replace(GameNumberstr, " ", ""), "")
            tmpgamelist.Category = iniReadString("daphne", "GameOptions_" & Replace(GameNumberstr, " ", ""), "")
            tmpgamelist.GameInfo = Replace(GameNumberstr, " ", "")
            tmpgamelist.Recommended = "[DAPHNE]"
            tmpgamelist.Manufacturer = LangText.laserlist
        End If
        If noc = False Then gamelist(X).GameName = LangText.PlayThisGame

        ' All six image slots in every GameExtender thread info are cleared first, so art left
        ' over from the previous game is not shown when this game has no art of that kind.
        If gxenabled Then
            For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                GameExtenderThreadinfos(ReusedInt).otherimage1 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage2 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage3 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage4 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage5 = ""
                GameExtenderThreadinfos(ReusedInt).otherimage6 = ""
            Next
        End If

        If DaphneTitle <> "" Then
            ' An artwork entry is added when either a .png or a .jpg named after RomName exists.
            ' When both exist, the .png is used for the image path.
            If File.Exists(DaphneTitle & "\" & tmpgamelist.RomName & ".png") = True OrElse File.Exists(DaphneTitle & "\" & tmpgamelist.RomName & ".jpg") = True Then
                If noc = False Then
                    X = X + 1
                    ' Each artwork row starts as a copy of the game's data. It is then labelled
                    ' and tagged in NPlayers (TITLE, CABINET, FLYER, MARQUEE, PANEL), so the
                    ' selection code can tell the rows apart.
                    gamelist(X) = tmpgamelist
                    gamelist(X).GameName = LangText.Title
                    gamelist(X).NPlayers = "TITLE"
                End If
                ' The title image path is written only when gxenabled is True. The cabinet, flyer,
                ' marquee and panel paths below are written without that check.
                If gxenabled Then
                    If File.Exists(DaphneTitle & "\" & tmpgamelist.RomName & ".png") Then
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage1 = DaphneTitle & "\" & tmpgamelist.RomName & ".png"
                        Next
                    Else
                        For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                            GameExtenderThreadinfos(ReusedInt).otherimage1 = DaphneTitle & "\" & tmpgamelist.RomName & ".jpg"
                        Next
                    End If
                End If
            End If
        End If

        If DaphneCabinet <> "" Then
            If File.Exists(DaphneCabinet & "\" & tmpgamelist.RomName & ".png") = True OrElse File.Exists(DaphneCabinet & "\" & tmpgamelist.RomName & ".jpg") = True Then
                If noc = False Then
                    X = X + 1
                    gamelist(X) = tmpgamelist
                    gamelist(X).GameName = LangText.Cabinet
                    gamelist(X).NPlayers = "CABINET"
                    ' The cabinet, flyer, marquee and panel rows all carry GameInfo "cabinet". The
                    ' title row keeps the cleaned game number as its GameInfo.
                    gamelist(X).GameInfo = "cabinet"
                End If
                If File.Exists(DaphneCabinet & "\" & tmpgamelist.RomName & ".png") Then
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage2 = DaphneCabinet & "\" & tmpgamelist.RomName & ".png"
                    Next
                Else
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage2 = DaphneCabinet & "\" & tmpgamelist.RomName & ".jpg"
                    Next
                End If
            End If
        End If

        If DaphneFlyer <> "" Then
            If File.Exists(DaphneFlyer & "\" & tmpgamelist.RomName & ".png") = True OrElse File.Exists(DaphneFlyer & "\" & tmpgamelist.RomName & ".jpg") = True Then
                If noc = False Then
                    X = X + 1
                    gamelist(X) = tmpgamelist
                    gamelist(X).GameName = LangText.Flyer
                    gamelist(X).NPlayers = "FLYER"
                    gamelist(X).GameInfo = "cabinet"
                End If
                If File.Exists(DaphneFlyer & "\" & tmpgamelist.RomName & ".png") Then
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage3 = DaphneFlyer & "\" & tmpgamelist.RomName & ".png"
                    Next
                Else
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage3 = DaphneFlyer & "\" & tmpgamelist.RomName & ".jpg"
                    Next
                End If
            End If
        End If

        If DaphneMarquee <> "" Then
            If File.Exists(DaphneMarquee & "\" & tmpgamelist.RomName & ".png") = True OrElse File.Exists(DaphneMarquee & "\" & tmpgamelist.RomName & ".jpg") = True Then
                If noc = False Then
                    X = X + 1
                    gamelist(X) = tmpgamelist
                    gamelist(X).GameName = LangText.Marquee
                    gamelist(X).NPlayers = "MARQUEE"
                    gamelist(X).GameInfo = "cabinet"
                End If
                If File.Exists(DaphneMarquee & "\" & tmpgamelist.RomName & ".png") Then
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage4 = DaphneMarquee & "\" & tmpgamelist.RomName & ".png"
                    Next
                Else
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage4 = DaphneMarquee & "\" & tmpgamelist.RomName & ".jpg"
                    Next
                End If
            End If
        End If

        If DaphnePanel <> "" Then
            If File.Exists(DaphnePanel & "\" & tmpgamelist.RomName & ".png") = True OrElse File.Exists(DaphnePanel & "\" & tmpgamelist.RomName & ".jpg") = True Then
                If noc = False Then
                    X = X + 1
                    gamelist(X) = tmpgamelist
                    gamelist(X).GameName = LangText.Panel
                    gamelist(X).NPlayers = "PANEL"
                    gamelist(X).GameInfo = "cabinet"
                End If
                If File.Exists(DaphnePanel & "\" & tmpgamelist.RomName & ".png") Then
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage5 = DaphnePanel & "\" & tmpgamelist.RomName & ".png"
                    Next
                Else
                    For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                        GameExtenderThreadinfos(ReusedInt).otherimage5 = DaphnePanel & "\" & tmpgamelist.RomName & ".jpg"
                    Next
                End If
            End If
        End If

        If noc = False Then
            ' Here maxgames covers only the play and artwork rows. It is set again below once the
            ' favourite and statistics rows are added.
            maxgames = X
            Dim isemufavorite As Boolean
            Dim hasemuvalue As Boolean
            Dim emuvalue As String
            Dim empvalues() As String
            Dim tmpkey As String
            ' The stats key is the cleaned RomName plus "EMU" plus CurEmulator. CurEmulator was
            ' set to 1000 at the top of this path, so for a rom named "abc" the key is
            ' "abcEMU1000".
            tmpkey = ReplaceInvalidChars(tmpgamelist.RomName)

            isemufavorite = False
            hasemuvalue = False
            ' The stored value has the form "flag|...". Only a value that contains "|" and whose
            ' first part converts to True marks the game as a favourite. An empty value or one
            ' without "|" does not.
            emuvalue = Gameini.ReadString("GAMES", tmpkey & "EMU" & Trim(CStr(CurEmulator)), "")
            If emuvalue = "" Then
                isemufavorite = False
            Else
                If emuvalue Like "*|*" = False Then
                    isemufavorite = False

                Else
                    hasemuvalue = True
                    empvalues = Split(emuvalue, "|")
                    If CBool(empvalues(0)) = False Then
                        isemufavorite = False
                    Else
                        isemufavorite = True
                    End If
                End If
            End If

            ' The favourite row toggles: it offers "remove" when the game is already a favourite
            ' and "add" otherwise. RomName and GameInfo "Fav" identify the row when it is
            ' selected.
            X = X + 1
            If isemufavorite = True Then
                gamelist(X).GameName = LangText.FavoritesRemove
            Else
                gamelist(X).GameName = LangText.FavoritesAdd
            End If
            gamelist(X).RomName = "Fav"
            gamelist(X).GameInfo = "Fav"

            X = X + 1
            gamelist(X).GameName = " "
            gamelist(X).RomName = "||TEXT||"
            X = X + 1
            Dim timesplayed As Integer
            Dim timesplayedstr As String
            Dim lastplayed As String
            Dim lastplayeddate As System.DateTime

            ' The statistics are read from GameStatsini, using the same emulator key as a section
            ' name.
            timesplayed = GameStatsini.ReadInteger(tmpkey & "EMU" & Trim(CStr(CurEmulator)), "timesplayed", 0)
            lastplayed = GameStatsini.ReadString(tmpkey & "EMU" & Trim(CStr(CurEmulator)), "lastplayed", "")
            ' A stored value that IsDate accepts is shown exactly as stored. A value that is
            ' missing or is not a date is shown as "N/A".
            If lastplayed <> "" Then
                If IsDate(lastplayed) Then
                    lastplayeddate = lastplayeddate
                Else
                    lastplayed = "N/A"
                End If
            Else
                lastplayed = "N/A"
            End If

            ' A count of zero covers both "never played" and "no entry", and both are shown as
            ' "N/A".
            If timesplayed > 0 Then
                timesplayedstr = Trim(CStr(timesplayed))
            Else
                timesplayedstr = "N/A"
            End If

            gamelist(X).GameName = LangText.TimesPlayed & ": " & timesplayedstr
            gamelist(X).RomName = "||TEXT||"

            X = X + 1
            gamelist(X).GameName = LangText.LastPlayed & ": " & lastplayed
            gamelist(X).RomName = "||TEXT||"

            maxgames = X

        End If

        If noc = True Then tmpgamelist = atmpgamelist

    End Sub

    ''' <summary>
    ''' Tears down and recreates the DirectDraw surfaces after a change to the screen size or mode,
    ''' then puts the form and the news browser back in place. NoDispose and DontLoadSurfaces are
    ''' passed straight through to InitDirectDraw.
    ''' </summary>
    Private Sub ReInitDDraw(ByVal NoDispose As Boolean, Optional ByVal DontLoadSurfaces As Boolean = False, Optional ByVal SetSizingX As Boolean = False)
        ' Windowed mode always reloads the size from the GENERAL section of the ini. It also drops
        ' any dead-zone flag, so the block below does not add the dead zone on top of the new
        ' size.
        If Windowed = True Then
            widthScreen = CInt(Int(iniReadString("GENERAL", "XRESOLUTION", "")))
            heightScreen = CInt(Int(iniReadString("GENERAL", "YRESOLUTION", "")))
            DeadZoneApplied = False
        End If

        ' Adds back a dead-zone margin that was taken off earlier and clears the flag, so
        ' SetSizing starts from the full screen size. For example, 760x580 with a 40x20 dead zone
        ' becomes 800x600.
        If DeadZoneApplied = True Then
            DeadZoneApplied = False
            widthScreen = widthScreen + DeadZoneX
            heightScreen = heightScreen + DeadZoneY

        End If
        SetSizing()
        ' Errors are swallowed because one or more of the surfaces may already be Nothing or
        ' disposed. Without the Try, a first or repeated call would throw before the surfaces are
        ' rebuilt.
        Try
            front.Dispose()
            front = Nothing
            back.Dispose()
            back = Nothing
            draw.Dispose()
            draw = Nothing
        Catch
        End Try

        ' Full-screen video gets the exclusive InitDirectDraw call, with True as the first
        ' argument. The form is then pinned to 0,0 at its original size, and DoEvents is called so
        ' the form can repaint before it continues. Every other case gets the windowed call.
        If Windowed = False AndAlso GameListType = eGameListType.Video Then
            Application.DoEvents()

            InitDirectDraw(True, NoDispose, False, False, False)
            Me.Left = 0
            Me.Top = 0
            Me.Width = origwidthscreen
            Me.Height = origheightscreen
            Me.Refresh()
            Application.DoEvents()
            Application.DoEvents()
        Else
            InitDirectDraw(False, NoDispose, False, DontLoadSurfaces, True)
            Me.Refresh()
            Application.DoEvents()
        End If

        ' The browser is placed 5 pixels beyond the left, right and bottom edges to hide its
        ' border. It leaves a 30-pixel strip at the top unless in ArcadeMode. Example: 800x600,
        ' not arcade, gives Left -5, Top 30, Width 805, Height 575.
        If GameListType = eGameListType.News Then
            If ArcadeMode Then
                axWebBrowser1.Top = -5
            Else
                axWebBrowser1.Top = 30
            End If
            axWebBrowser1.Left = -5

            axWebBrowser1.Width = widthScreen + 5
            axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5

            ' DeadZoneApplied was cleared above, so this block runs only if SetSizing or
            ' InitDirectDraw has set it again. In that case the browser is centred in the dead
            ' zone. Example with 40x20: Left -5+20+5 = 20, Top 30+10 = 40, Width = widthScreen.
            If DeadZoneApplied Then
                axWebBrowser1.Left += (CInt(DeadZoneX / 2)) + 5
                axWebBrowser1.Top += CInt(DeadZoneY / 2)

                axWebBrowser1.Width = widthScreen
                axWebBrowser1.Height = heightScreen - axWebBrowser1.Top + 5
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the menu for one video file or DVD folder: the play choices, an optional box-art row,
    ''' then the play statistics. Example of a resumable video that has box art: 1 resume, 2
    ''' restart, 3 box, 4 blank, 5 times played, 6 last played, so maxgames is 6.
    ''' </summary>
    Public Sub loadvideoinfo(ByVal VideoFile As String, Optional ByVal IsDVDDisk As Boolean = False)
        Dim romnamekey As String
        Dim movienam As String
        Call ClearGameList()
        Dim favouritescount As Integer
        Dim isvideofavorite As Boolean
        Dim hasvideovalue As Boolean
        Dim videovalue As String
        Dim vidvalues() As String
        ' The cleaned full path is the key for both the VIDEO favourite value and the statistics
        ' section.
        romnamekey = ReplaceInvalidChars(VideoFile)
        Dim lastseconds As Integer
        Dim canloadlastpos As Boolean

        ' A path with a dot that is not being shown under the DVDDISK filter is treated as a file.
        If InStr(VideoFile, ".") > 0 AndAlso SpecialFilter <> "DVDDISK" Then
            ' The name is the file name without its extension. For example,
            ' "C:\Movies\Alien.avi" gives "Alien".
            gamelist(1).GameName = IO.Path.GetFileNameWithoutExtension(VideoFile)

            movienam = IO.Path.GetFileNameWithoutExtension(VideoFile)
        Else
            ' A folder or disk is named by its last folder. For a VIDEO_TS folder, the parent
            ' folder is used instead: "D:\Movies\Alien\VIDEO_TS" gives "Alien". XRes 100 is set
            ' only on these folder or disk entries.
            Dim vidsfolders() As String
            vidsfolders = Split(VideoFile, "\")
            If LCase(vidsfolders(UBound(vidsfolders))) = "video_ts" Then
                gamelist(1).GameName = vidsfolders(UBound(vidsfolders) - 1)
                movienam = vidsfolders(UBound(vidsfolders) - 1)
            Else

                gamelist(1).GameName = Mid(VideoFile, InStrRev(VideoFile, "\") + 1)
                movienam = Mid(VideoFile, InStrRev(VideoFile, "\") + 1)
            End If
            gamelist(1).XRes = 100
        End If

        gamelist(1).RomName = VideoFile
        ' tmpgamelist is copied while entry 1 still holds the movie name. The rows written below
        ' then overwrite GameName in that same slot.
        tmpgamelist = gamelist(1)

        isvideofavorite = False
        hasvideovalue = False
        favouritescount = 0
        canloadlastpos = False
        ' The value has the form "flag|seconds". The "0" prefix turns an empty seconds part into 0
        ' instead of a conversion error. For example, "True|125" gives 125 seconds.
        videovalue = Gameini.ReadString("VIDEO", romnamekey & "VIDEO", "")
        If videovalue = "" Then
            isvideofavorite = False
        Else
            If videovalue Like "*|*" = False Then
                isvideofavorite = False

            Else
                hasvideovalue = True
                vidvalues = Split(videovalue, "|")
                If CBool(vidvalues(0)) = False Then
                    isvideofavorite = False
                Else
                    isvideofavorite = True
                End If
                ' A resume point is offered only past 10 seconds. "True|125" gives a Resume row at
                ' 125 and a Restart row at 0, while "False|8" gives a single Play row. Zinc
                ' carries the start second for each row.
                If CInt("0" & vidvalues(1)) > 10 Then
                    canloadlastpos = True
                    lastseconds = CInt("0" & vidvalues(1))
                End If
            End If
        End If

        If isvideofavorite = False Then
        End If

        If canloadlastpos Then
            favouritescount = favouritescount + 1
            gamelist(favouritescount).GameName = LangText.ResumeVideo
            gamelist(favouritescount).RomName = VideoFile
            gamelist(favouritescount).Zinc = lastseconds
            favouritescount = favouritescount + 1
            gamelist(favouritescount).GameName = LangText.RestartVideo
            gamelist(favouritescount).RomName = VideoFile
            gamelist(favouritescount).Zinc = 0
        Else
            favouritescount = favouritescount + 1
            gamelist(favouritescount).GameName = LangText.PlayVideo
            gamelist(favouritescount).RomName = VideoFile
            gamelist(favouritescount).Zinc = 0


        End If

        ' Box art is looked up under the application folder as MEDIA\VIDEOS\BOXART_ followed by
        ' the movie name and .jpg. Only the .jpg extension is checked.
        If File.Exists(Application.StartupPath & "\MEDIA\VIDEOS\BOXART_" & movienam & ".jpg") Then
            favouritescount = favouritescount + 1
            gamelist(favouritescount).GameName = LangText.Box
            gamelist(favouritescount).RomName = Application.StartupPath & "\MEDIA\VIDEOS\BOXART_" & movienam & ".jpg"
            gamelist(favouritescount).GameInfo = "BOX"
        End If

        favouritescount = favouritescount + 1
        gamelist(favouritescount).GameName = " "
        gamelist(favouritescount).RomName = "||TEXT||"

        ' The slot left by this increment is filled by the times-played row below. The blank row
        ' just above separates the statistics from the choices.
        favouritescount = favouritescount + 1

        Dim timesplayed As Integer
        Dim timesplayedstr As String
        Dim lastplayed As String
        Dim lastplayeddate As System.DateTime

        timesplayed = GameStatsini.ReadInteger(romnamekey & "VIDEO", "timesplayed", 0)
        lastplayed = GameStatsini.ReadString(romnamekey & "VIDEO", "lastplayed", "")
        If lastplayed <> "" Then
            If IsDate(lastplayed) Then
                lastplayeddate = lastplayeddate
            Else
                lastplayed = "N/A"
            End If
        Else
            lastplayed = "N/A"
        End If

        If timesplayed > 0 Then
            timesplayedstr = Trim(CStr(timesplayed))
        Else
            timesplayedstr = "N/A"
        End If

        gamelist(favouritescount).GameName = LangText.TimesPlayed & ": " & timesplayedstr
        gamelist(favouritescount).RomName = "||TEXT||"

        favouritescount = favouritescount + 1
        gamelist(favouritescount).GameName = LangText.LastPlayed & ": " & lastplayed
        gamelist(favouritescount).RomName = "||TEXT||"

        maxgames = favouritescount

    End Sub

    ''' <summary>
    ''' Turns the RSS document held in XMLString into list rows. For each item it writes the title
    ''' lines, which link to the item, then the description lines as text, then a "[More]" row with
    ''' the same link. A blank row separates one item from the next. Every row carries XMLString in
    ''' GameInfo and the channel title in Category.
    ''' </summary>
    Public Sub LoadNewsFeed(ByVal XMLString As String)
        Dim newgames As Integer
        Dim ds As DataSet
        Call ClearGameList()
        newgames = 1

        Dim idx As Integer
        Dim RSS As RSSReader
        Dim oth As New Object
        RSS = New RSSReader
        Dim substr As String
        Dim strarr2() As String

        ' The reader's "items" and "channel" tables are read only after Load succeeds. If it
        ' fails, no rows are written, and only the "no news" row at the end appears.
        If RSS.Load(XMLString, True) Then
            ds = New DataSet()
            ds = RSS.GetDataSet
            For idx = 0 To ds.Tables("items").Rows.Count - 1
                ' A blank separator row goes before every item except the first.
                If idx > 0 Then
                    gamelist(newgames).GameName = " "
                    gamelist(newgames).RomName = "||TEXT||"
                    gamelist(newgames).GameInfo = XMLString


                    newgames = newgames + 1
                End If

                ' SplitGameText wraps the text to the list width and leaves the pieces in
                ' SplitGameText2, which the loop below reads. Because of this, it must be called
                ' before each loop over SplitGameText2.
                SplitGameText(GameListTextX, 10, StripHTML(ds.Tables("items").Rows(idx).Item("title").ToString & " ", "<a href>", "<P></P><BR></TD><BR />"))

                For Each oth In SplitGameText2
                    gamelist(newgames).GameName = oth.ToString & " "
                    gamelist(newgames).RomName = ds.Tables("items").Rows(idx).Item("link").ToString
                    gamelist(newgames).Category = ds.Tables("channel").Rows(0).Item("title").ToString
                    gamelist(newgames).Recommended = StripHTML(ds.Tables("items").Rows(idx).Item("title").ToString & " ", "<a href>", "<P></P><BR></TD><BR />")
                    gamelist(newgames).GameInfo = XMLString

                    newgames = newgames + 1
                Next

                ' Raw CR/LF pairs are removed before StripHTML runs. This means the lines split
                ' out afterwards follow the breaks in StripHTML's result, not the feed's own line
                ' breaks.
                substr = StripHTML(Replace(ds.Tables("items").Rows(idx).Item("description").ToString, vbCrLf, "") & " " & vbCrLf, "<a href>", "</P><BR></TD><BR /></LI>")

                strarr2 = Split(substr, vbCrLf)

                For ReusedInt = 0 To UBound(strarr2)

                    ' Lines that hold nothing but spaces, CR or LF are skipped, so they add no
                    ' rows.
                    If Trim(Replace(Replace(Replace(strarr2(ReusedInt), " ", ""), vbLf, ""), vbCr, "")) <> "" Then

                        SplitGameText(GameListTextX, 10, strarr2(ReusedInt))
                        For Each oth In SplitGameText2

                            ' If the previous row is blank, the index steps back so this line
                            ' overwrites it. This collapses blank rows between a title and its
                            ' description.
                            If Replace(gamelist(newgames - 1).GameName, " ", "") = "" Then
                                newgames = newgames - 1
                            End If
                            gamelist(newgames).GameName = Trim(oth.ToString & " ")
                            gamelist(newgames).RomName = "||TEXT||"
                            gamelist(newgames).Category = ds.Tables("channel").Rows(0).Item("title").ToString
                            gamelist(newgames).Recommended = StripHTML(ds.Tables("items").Rows(idx).Item("title").ToString & " ", "<a href>", "</P><BR></TD>")
                            gamelist(newgames).GameInfo = XMLString

                            newgames = newgames + 1

                        Next
                    End If
                Next

                ' The same check stops a blank row from sitting right before "[More]". maxgames is
                ' updated after every item, so it always ends on the last "[More]" row.
                If Replace(gamelist(newgames - 1).GameName, " ", "") = "" Then
                    newgames = newgames - 1
                End If
                gamelist(newgames).RomName = ds.Tables("items").Rows(idx).Item("link").ToString
                gamelist(newgames).GameInfo = XMLString
                gamelist(newgames).GameName = "[" & LangText.More & "]"
                gamelist(newgames).Category = ds.Tables("channel").Rows(0).Item("title").ToString
                gamelist(newgames).Recommended = StripHTML(ds.Tables("items").Rows(idx).Item("title").ToString & " ", "<a href>", "</P><BR></TD>")
                maxgames = newgames

                newgames = newgames + 1

            Next
        End If

        ' Entry 1 still has no RomName when the feed loaded no items or failed to load. In that
        ' case a single "no news found" row is shown instead.
        If gamelist(1).RomName = "" Then
            gamelist(1).RomName = ""
            gamelist(1).GameName = LangText.NoNewsFound
            maxgames = 1
        End If

    End Sub


End Class
