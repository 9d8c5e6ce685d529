' Picks the picture or video to show for the selected list entry, prepares it, and draws it onto
' the back buffer. It first sizes the snap area. It then chooses a search folder from the entry's
' GameInfo, NPlayers, Recommended and list type, and probes files, best-match names, clone names
' or a zip archive until snapfilename is set. With Always set, the result is only stored in every
' GameExtenderThreadinfos entry and the previous snapfilename is put back. Otherwise
' CreateSnapThread prepares the image, either on threadsnap or inline, and the drawing at the end
' runs on a call where threadsnap is not alive. State carried between calls includes snapfilename,
' SnapIsAVI, isMNG, oldselectedgame, threadsnap, CountNoScreenshots and the two snap surfaces
' chosen by surfacesnapnumber.
Imports System.IO
Imports System.Threading

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' playvideofile uses the entry's RomName as the video path and waits for any running creation
    ''' thread. Always only resolves a path and publishes it, without drawing. dCreatealways keeps
    ''' the resolved path in snapfilename after an Always call and returns before drawing.
    ''' </summary>
    Public Sub drawsnaps(Optional ByVal playvideofile As Boolean = False, Optional ByVal Always As Boolean = False, Optional ByVal dCreatealways As Boolean = False)
        ' The flag goes into a field so other members can read the mode of the latest call.
        PlayVideoFileGlobal = playvideofile

        ' While redrawing is suppressed, a normal call continues only when the current snap is an
        ' MNG and LeftMenuScale is at least 1. With Always set, this gate does not apply.
        If Dontredraw = True And Always = False Then
            If isMNG = False Then
                Exit Sub
            End If
            If LeftMenuScale < 1.0# Then
                Exit Sub
            End If
        End If

        ' No snap is drawn at all for list types 30, 50, 221, 223, 225, 1, 3 and 5. These checks
        ' come before any state is changed, so those lists leave snapfilename and oldselectedgame
        ' as they were.
        If GameListType = 30 Then

            Exit Sub
        End If

        If GameListType = 50 Then
            Exit Sub
        End If

        If GameListType = 221 Then

            Exit Sub
        End If

        If GameListType = 223 Then Exit Sub

        If GameListType = 225 Then Exit Sub

        If GameListType = 1 Then Exit Sub

        If GameListType = 3 Then Exit Sub


        If GameListType = 5 Then Exit Sub
        ' p is the destination rectangle on the back buffer. picrect is the source area on the
        ' snap surface and is copied to Module1.picrect at the end.
        Dim p As New Rectangle
        Dim picrect As New Rectangle
        ' pl is a pixel limit for the snap size. It is tuned below for screen height and theme,
        ' then trimmed so the snap fits on screen.
        Dim pl As Double
        ' Holds snapfilename during an Always call so it can be restored afterwards and the
        ' visible snap is not replaced by the background lookup.
        Dim bakvidsnapname As String
        ' Becomes True only when no creation thread is running. It gates the whole file search and
        ' the call to CreateSnapThread.
        Dim threadcreatesnap As Boolean
        If Always = False Then
            ' Base limit is 226 plus 92 percent of plusw. For example, plusw 100 gives 226 +
            ' CInt(92) = 318.
            pl = 226 + CInt(plusw * (1 - 0.08))
            Dim extrawidescreenspacesnap As Integer
            ' Extra space grows with the combined screen height. For example, 900 gives 160 + 55 =
            ' 215, and 1100 gives 160 + 55 + 60 = 275. Heights of 480 or less with no extra height
            ' get 160.
            If heightScreen > 480 Or heightscreenextra > 0 Then
                extrawidescreenspacesnap = 160
                If heightScreen + heightscreenextra > 800 Then
                    extrawidescreenspacesnap = extrawidescreenspacesnap + 55
                End If
                If heightScreen + heightscreenextra > 1000 Then
                    extrawidescreenspacesnap = extrawidescreenspacesnap + 60
                End If

            Else
                extrawidescreenspacesnap = 160

            End If
            ' Arcade mode replaces the value: 20, plus 84 when a title is shown, plus 1.2 times
            ' FontSizeExtra with large fonts. For example, FontSizeExtra 10 gives 20 + 84 + 12 =
            ' 116.
            If ArcadeMode = True Then
                extrawidescreenspacesnap = 20
                If DisplayTitle = True Then
                    extrawidescreenspacesnap = extrawidescreenspacesnap + 84
                End If
                If UseLargeFonts = True Then
                    extrawidescreenspacesnap = extrawidescreenspacesnap + CInt(FontSizeExtra * 1.2)
                End If

            End If
            ' A left menu that is scaled away from 1 suppresses normal snaps. Playing a video is
            ' still allowed through.
            If LeftMenuScale <> 1.0# And playvideofile = False Then
                Exit Sub
            End If

        End If
        Try

            Dim tempsnapselect As String

            Dim vidname As String
            Dim vidnote As String
            Dim verse_var As String
            Dim verse_var2 As Integer
            Dim videonumber As Integer
            If Always = False Then

                ' Later checks override earlier ones. A 540-pixel screen loses 589 - 540 = 49
                ' pixels. Screens of 480 or less use 215 + plusw, then 200 below 289 and 190 below
                ' 265.
                If heightScreen > 480 Then
                    If heightScreen < 600 Then
                        pl = pl - (589 - heightScreen)
                    End If


                End If
                If heightScreen < 481 Then
                    pl = 200 + plusw + 15
                End If
                If heightScreen < 289 Then
                    pl = 200
                End If
                If heightScreen < 265 Then
                    pl = 190
                End If
                If ArcadeMode = False Then
                    p.Y = startsnapy
                Else
                    p.Y = startsnapy
                End If
                Dim bordw As Integer
                ' V2 themes take the limit from the smaller side of the theme's image box,
                ' replacing all the height-based values above.
                If IsV2Theme = True Then
                    If ThemePositions.Image.Width > ThemePositions.Image.Height Then
                        pl = ThemePositions.Image.Height
                    Else
                        pl = ThemePositions.Image.Width
                    End If
                Else
                    ' bordw is nonzero only for a non-V2 theme rotated by plus 90. With a vertical
                    ' game and a video snap, pl gains 25 unless GameInfo names one of the five
                    ' artwork kinds.
                    If IsV2Theme = False And RotatedPlus90 = True Then
                        bordw = 1
                    Else
                        bordw = 0
                    End If
                    If bordw <> 0 And gamelist(selectedgame).Orientation = "V" And SnapIsAVI = True Then
                        Dim tmp As String
                        tmp = LCase(gamelist(selectedgame).GameInfo)
                        If tmp <> "marquee" Then
                            If tmp <> "panel" Then
                                If tmp <> "title" Then
                                    If tmp <> "flyer" Then
                                        If tmp <> "cabinet" Then
                                            pl = pl + 25
                                        End If

                                    End If


                                End If

                            End If
                        End If
                    End If
                End If
                ' On screens taller than 290, the limit is trimmed so the snap ends 10 pixels
                ' above the bottom. For example, heightScreen 600, p.Y 300 and pl 318 give 625 >
                ' 600, so pl becomes 318 - 18 - 10 = 290.
                If DisplayBakSnap = False Then
                    If GameListType <> 8 Then
                        If GameListType <> 800 Then
                            If heightScreen > 290 Then
                                If pl + p.Y + 7 > heightScreen Then
                                    pl = pl - (pl + p.Y - heightScreen) - 10
                                End If

                            End If


                        End If

                    End If
                End If
                ' On screens of 290 or less, the height is pl divided by the screen aspect
                ' relative to 4:3. For example, 400x240 gives a factor of 1.25, so pl 200 becomes
                ' 160 tall. With p.Y 100 that gives 266 > 240, so pl = 200 - 20 - 6 = 174.
                If DisplayBakSnap = False Then
                    If GameListType <> 8 Then
                        If GameListType <> 800 Then
                            If heightScreen <= 290 Then
                                If CInt(pl / (CDbl(widthScreen) / CDbl(heightScreen) / 1.333333333)) + p.Y + 6 > heightScreen Then

                                    pl = pl - (CInt(pl / (CDbl(widthScreen) / CDbl(heightScreen) / 1.333333333)) + p.Y - heightScreen) - 6
                                End If


                            End If
                        End If


                    End If
                End If
                Dim snapscreateonthreadbool As Boolean
                snapscreateonthreadbool = False
                ' Outside video playback, no new search is made while the selection is unchanged,
                ' while the game menu is still scaling, or until the left menu animation has
                ' finished. The scale threshold is 0.988 minus SnapDelayGreater. List type 8 waits
                ' only while scale plus SnapDelayGreater is at or below 0.64.
                If playvideofile = False Then
                    If selectedgame = oldselectedgame Then
                        GoTo doregularsnap
                    End If
                    If GameMenuScale <= 0.988 - SnapDelayGreater Then
                        If GameListType <> 8 Or GameMenuScale + SnapDelayGreater <= 0.64 Then
                            GoTo doregularsnap
                        End If
                    End If
                    If Not DoneMenuAniLeft = True Then
                        GoTo doregularsnap
                    End If
                End If


                ' A normal call leaves this loop after one check. With playvideofile set, it polls
                ' every 10 ms and pumps messages until the previous creation thread has ended.
                ' Each pass clears snapfilename.
                threadcreatesnap = False
                Do
                    If threadsnap Is Nothing Then
                        threadcreatesnap = True
                        snapscreateonthreadbool = True
                    Else
                        If threadsnap.IsAlive = False Then

                            threadcreatesnap = True
                        End If
                    End If

                    snapfilename = ""
                    If threadcreatesnap = True Or playvideofile = False Then
                        Exit Do
                    End If
                    Sleep(10)
                    Application.DoEvents()

                Loop

                ' This point is reached with the flag False only on a normal call while threadsnap
                ' is alive. The call then returns with snapfilename already cleared.
                If threadcreatesnap = False Then
                    Exit Sub
                End If

                ' Recording the selection here makes later calls for the same entry take the
                ' doregularsnap path instead of searching again.
                oldselectedgame = selectedgame

                ' The media flags are reset and the per-game audio stream is stopped and freed
                ' before the new search. Any exception from freeing the stream is ignored.
                SnapIsAVI = False
                isMNG = False
                If BassLib2.Bass.BASS_ChannelIsActive(gamemp3stream) <> BassLib2.Bass.PlayingMode.Stopped Then
                    BassLib2.Bass.BASS_ChannelStop(gamemp3stream)
                End If
                Try

                    BassLib2.Bass.BASS_StreamFree(gamemp3stream)
                Catch ex As Exception

                End Try

                ' For these list types, the LCD shows tmpgamelist's name when the selected RomName
                ' equals its RomName or its CloneOf. Otherwise it shows the selected entry's own
                ' GameName.
                If GameListType = 7 Or GameListType = 60 Or GameListType = 1001 Or GameListType = 1003 Or GameListType = 1002 Then
                    If gamelist(selectedgame).RomName = tmpgamelist.RomName Then
                        LCDText.Item = tmpgamelist.GameName
                        GoTo nextlcd
                    End If
                    If gamelist(selectedgame).RomName = tmpgamelist.CloneOf Then
                        LCDText.Item = tmpgamelist.GameName
                        GoTo nextlcd
                    End If
                End If
                LCDText.Item = gamelist(selectedgame).GameName
nextlcd:
            Else
                ' An Always call for the same entry does nothing. Otherwise the current path is
                ' saved and cleared so the search starts from an empty snapfilename.
                If selectedgame = oldselectedgame Then
                    Exit Sub
                End If
                bakvidsnapname = snapfilename
                snapfilename = ""
                bakbaksnapname = ""
            End If

            Try

                ' Entries with a blank name, or a RomName starting with "|", skip the search with
                ' snapfilename empty. The "||typejke||" entry is the only exception.
                If Replace(gamelist(selectedgame).GameName, " ", "") = "" Or gamelist(selectedgame).RomName Like "|*" Then
                    If Not gamelist(selectedgame).RomName = "||typejke||" Then
                        GoTo nextphase
                    End If
                End If

                Dim tmp As String
                ' The folder comes from GameInfo in lower case. "fav", "juke" and "dvd" get no
                ' folder. For "||typejke||", tempsnapselect stays unassigned, which VB string
                ' comparison treats as equal to "", so the folder search below is skipped.
                tmp = LCase(gamelist(selectedgame).GameInfo)
                Select Case tmp
                    Case "cabinet"
                        tempsnapselect = cabinetpath
                    Case "title"
                        tempsnapselect = TitlePath
                    Case "panel"
                        tempsnapselect = PanelPath
                    Case "marquee"
                        tempsnapselect = marqueepath
                    Case "flyer"
                        tempsnapselect = flyerpath
                    Case "fav"
                        tempsnapselect = ""
                    Case "juke"
                        tempsnapselect = ""

                    Case "dvd"
                        tempsnapselect = ""

                    Case Else
                        If gamelist(selectedgame).RomName = "||typejke||" Then
                        Else
                            tempsnapselect = snappath
                        End If
                End Select


                ' Entries whose GameInfo starts with "-|-", except "-|-LASTGAME-|-", look in the
                ' current theme's LOGOS folder. That path is also the one the logo branch below
                ' compares against for its retry.
                If LCase(gamelist(selectedgame).GameInfo) Like "-|-*" Then
                    If Not gamelist(selectedgame).GameInfo = "-|-LASTGAME-|-" Then
                        tempsnapselect = Application.StartupPath & themedir & "\LOGOS"
                    End If
                End If

                ' For this list RomName is itself the image path. It is used below only for
                ' pictures, not for folders (named "[\] ...").
                If GameListType = 120 Then
                    tempsnapselect = gamelist(selectedgame).RomName
                End If

                ' An "[EMU]" entry makes its Zinc value the current emulator index before the
                ' emulator folders are read.
                If gamelist(selectedgame).Recommended = "[EMU]" Then
                    CurEmulator = gamelist(selectedgame).Zinc
                End If
                ' For emulator list types or "[EMU]" entries, the folder comes from
                ' Emulators(CurEmulator), chosen by NPlayers. An empty or unrecognised value uses
                ' SnapPath, and "TITLE", "BOX" and "CART" pick their own paths.
                If GameListType = 20 Or GameListType = 226 Or GameListType = 224 Or GameListType = 222 Or GameListType = 220 Or GameListType = 1003 Or GameListType = 1001 Then

                    GoTo doemu
                End If
                If gamelist(selectedgame).Recommended = "[EMU]" Then
                    GoTo doemu
                End If
                GoTo emuok
doemu:
                If gamelist(selectedgame).NPlayers = "" Then
                    tempsnapselect = Emulators(CurEmulator).SnapPath
                    GoTo videmuz
                End If
                If gamelist(selectedgame).NPlayers = "TITLE" Then
                    tempsnapselect = Emulators(CurEmulator).TitlePath
                    GoTo videmuz
                End If

                If gamelist(selectedgame).NPlayers = "BOX" Then
                    tempsnapselect = Emulators(CurEmulator).BoxPath
                    GoTo videmuz
                End If

                If gamelist(selectedgame).NPlayers = "CART" Then
                    tempsnapselect = Emulators(CurEmulator).CartPath
                    GoTo videmuz
                End If

                tempsnapselect = Emulators(CurEmulator).SnapPath
videmuz:
                vidnote = ""
                verse_var = ""
                verse_var2 = 0


                ' Numbered-image lookup. It runs only when the emulator has OLDATZIP set, NPlayers
                ' is empty and a folder was chosen. Any failure in this block lands in the outer
                ' Catch and skips on to nextphase.
                If Not Emulators(CurEmulator).OLDATZIP = "" Then
                    If gamelist(selectedgame).NPlayers = "" Then


                        If Not tempsnapselect = "" Then

                            ' The test is on GameName, but the slicing is on RomName. For example,
                            ' RomName "Game, The (USA)" becomes "The Game (USA)", and the cut
                            ' before "(" then leaves "The Game".
                            If LCase(gamelist(selectedgame).GameName) Like "*, the*" Then
                                Dim tmp1 As String
                                Dim tmp2 As String
                                tmp1 = Mid(gamelist(selectedgame).RomName, InStr(LCase(gamelist(selectedgame).RomName), ", the") + 5)
                                tmp2 = Mid(gamelist(selectedgame).RomName, 1, InStr(LCase(gamelist(selectedgame).RomName), ", the") - 1)
                                vidnote = "The " & tmp2 & "" & tmp1
                            Else
                                vidnote = gamelist(selectedgame).RomName
                            End If
                            If InStr(vidnote, "(") > 0 Then
                                vidnote = Mid(vidnote, 1, InStr(vidnote, "(") - 2)
                            End If
                            vidname = vidnote
                            'get game number
                            Dim startnotegame As Integer
                            ' The lower-cased name is looked up in OLDATTEXT. The start moves back
                            ' 70 characters, clamped to 1, and the number between the next
                            ' <imagenumber> and </imagenumber> tags is read.
                            startnotegame = InStr(Emulators(CurEmulator).OLDATTEXT, LCase(vidname))

                            If startnotegame > 0 Then
                                startnotegame = startnotegame - 70
                                If startnotegame < 1 Then
                                    startnotegame = 1
                                End If
                                videonumber = CInt(Mid(Emulators(CurEmulator).OLDATTEXT, InStr(startnotegame, Emulators(CurEmulator).OLDATTEXT, "<imagenumber>") + Len("<imagenumber>"), InStr(startnotegame, Emulators(CurEmulator).OLDATTEXT, "</imagenumber>") - (InStr(startnotegame, Emulators(CurEmulator).OLDATTEXT, "<imagenumber>") + Len("<imagenumber>"))))
                                ' Images sit in folders of 500. For example, number 1234 gives
                                ' Int(1233 / 500) = 2 and the folder "1001-1500", so the file is
                                ' SnapPath\1001-1500\1234b.png.
                                If videonumber <= 500 Then
                                    verse_var = "1-500"
                                Else
                                    verse_var2 = Int((videonumber - 1) / 500)
                                    verse_var = Trim(CStr(verse_var2 * 500 + 1)) & "-" & Trim(CStr(verse_var2 * 500 + 500))
                                End If
                                If File.Exists(Emulators(CurEmulator).SnapPath & "\" & verse_var & "\" & videonumber.ToString & "b.png") Then
                                    ' Clearing the folder stops the generic folder search from
                                    ' replacing the numbered image.
                                    tempsnapselect = ""
                                    snapfilename = Emulators(CurEmulator).SnapPath & "\" & verse_var & "\" & videonumber.ToString & "b.png"

                                End If


                            End If
                        End If


                    End If


                End If

emuok:
                ' In video mode, RomName is the file itself and is treated as a video, whatever
                ' was found above.
                If playvideofile = True Then
                    snapfilename = gamelist(selectedgame).RomName
                    SnapIsAVI = True
                End If


                ' List types 9 and 1002, and "[DAPHNE]" entries, take their folder from the Daphne
                ' paths, chosen by the upper-case NPlayers value. Anything else uses daphnesnap,
                ' which replaces any folder picked earlier.
                If GameListType = 9 Or GameListType = 1002 Then
                    GoTo dapdap
                End If
                If gamelist(selectedgame).Recommended = "[DAPHNE]" Then
                    GoTo dapdap
                End If
                GoTo daphnook
dapdap:

                If gamelist(selectedgame).NPlayers = "TITLE" Then
                    tempsnapselect = DaphneTitle
                    GoTo daphnook
                End If
                If gamelist(selectedgame).NPlayers = "CABINET" Then
                    tempsnapselect = DaphneCabinet
                    GoTo daphnook
                End If
                If gamelist(selectedgame).NPlayers = "FLYER" Then
                    tempsnapselect = DaphneFlyer
                    GoTo daphnook
                End If
                If gamelist(selectedgame).NPlayers = "MARQUEE" Then
                    tempsnapselect = DaphneMarquee
                    GoTo daphnook
                End If
                If gamelist(selectedgame).NPlayers = "PANEL" Then
                    tempsnapselect = DaphnePanel
                    GoTo daphnook
                End If
                tempsnapselect = daphnesnap
daphnook:


                ' On a normal call, when the chosen folder is the plain snap folder and
                ' AVISnapPath is set, a video in AVISnapPath wins. The order is RomName .avi,
                ' RomName .mng, then the clone's .avi and .mng. isMNG is set only for .mng files.
                If Always = False Then
                    If Not AVISnapPath = "" Then
                        If tempsnapselect = snappath Then
                            If playvideofile = False Then
                                If File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".avi") Then
                                    snapfilename = AVISnapPath & "\" & gamelist(selectedgame).RomName & ".avi"

                                    SnapIsAVI = True
                                ElseIf File.Exists(AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng") Then
                                    snapfilename = AVISnapPath & "\" & gamelist(selectedgame).RomName & ".mng"

                                    SnapIsAVI = True
                                    isMNG = True
                                ElseIf Not gamelist(selectedgame).CloneOf = "" Then
                                    If File.Exists(AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".avi") Then
                                        snapfilename = AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".avi"

                                        SnapIsAVI = True
                                    ElseIf File.Exists(AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".mng") Then
                                        snapfilename = AVISnapPath & "\" & gamelist(selectedgame).CloneOf & ".mng"

                                        SnapIsAVI = True
                                        isMNG = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' A video found so far ends the search on a normal call. Always calls go on and
                ' may replace it with a still image.
                If SnapIsAVI Then
                    If Always = False Then
                        GoTo snapinsert
                    End If
                End If
                ' For list types 40 and 399, the picture in MEDIA\VIDEOS has the RomName's file
                ' name with its extension replaced. The Mid length keeps the dot, so
                ' "C:\v\clip.avi" yields "clip." plus "png". The .jpg is used when the .png is
                ' missing or GameInfo is "BOX", and the result is empty if neither exists.
                If GameListType = 40 Or GameListType = 399 Then
                    snapfilename = Application.StartupPath & "\MEDIA\VIDEOS\" & Mid(gamelist(selectedgame).RomName, InStrRev(gamelist(selectedgame).RomName, "\") + 1, InStrRev(gamelist(selectedgame).RomName, ".") - 1 - InStrRev(gamelist(selectedgame).RomName, "\") + 1) & "png"
                    Try

                        If Not File.Exists(snapfilename) = True Or gamelist(selectedgame).GameInfo = "BOX" Then
                            snapfilename = ""
                            snapfilename = Application.StartupPath & "\MEDIA\VIDEOS\" & Mid(gamelist(selectedgame).RomName, InStrRev(gamelist(selectedgame).RomName, "\") + 1, InStrRev(gamelist(selectedgame).RomName, ".") - 1 - InStrRev(gamelist(selectedgame).RomName, "\") + 1) & "jpg"
                            If Not File.Exists(snapfilename) = True Then
                                snapfilename = ""
                            End If
                        End If

                    Catch ex As Exception
                        snapfilename = ""
                    End Try

                End If
                ' Cover art is looked for in the GameInfo2 folder as folder.jpg, folder.png,
                ' album.jpg, album.png, folder.jpeg and then album.jpeg. Only if none exists is
                ' MEDIA\ALBUMS checked for the Category_Year name passed through strip.
                If GameListType = 10 Or GameListType = 11 Or GameListType = 12 Or GameListType = 14 Or GameListType = 15 Or GameListType = 17 Or GameListType = 16 Or GameListType = 17 Or GameListType = 18 Then
                    Dim tempfound As Boolean
                    tempfound = False

                    If File.Exists(gamelist(selectedgame).GameInfo2 & "\folder.jpg") Then
                        snapfilename = gamelist(selectedgame).GameInfo2 & "\folder.jpg"
                        tempfound = True
                    ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "\folder.png") Then
                        snapfilename = gamelist(selectedgame).GameInfo2 & "\folder.png"
                        tempfound = True
                    ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "\album.jpg") Then

                        snapfilename = gamelist(selectedgame).GameInfo2 & "\album.jpg"

                        tempfound = True
                    ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "\album.png") Then

                        snapfilename = gamelist(selectedgame).GameInfo2 & "\album.png"
                        tempfound = True
                    ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "\folder.jpeg") Then

                        snapfilename = gamelist(selectedgame).GameInfo2 & "\folder.jpeg"

                        tempfound = True
                    ElseIf File.Exists(gamelist(selectedgame).GameInfo2 & "\album.jpeg") Then

                        snapfilename = gamelist(selectedgame).GameInfo2 & "\album.jpeg"

                        tempfound = True
                    End If

                    If tempfound = False Then

                        If File.Exists(Application.StartupPath & "\MEDIA\ALBUMS\" & strip(gamelist(selectedgame).Category & "_" & gamelist(selectedgame).Year & ".jpg")) Then

                            snapfilename = Application.StartupPath & "\MEDIA\ALBUMS\" & strip(gamelist(selectedgame).Category & "_" & gamelist(selectedgame).Year & ".jpg")
                        End If
                    End If
                End If
                ' List type 410 looks for a .jpg named after GameName in MEDIA\DVD. It keeps any
                ' earlier result when that file is missing.
                If GameListType = 410 Then


                    If File.Exists(Application.StartupPath & "\MEDIA\DVD\" & gamelist(selectedgame).GameName & ".jpg") Then
                        snapfilename = Application.StartupPath & "\MEDIA\DVD\" & gamelist(selectedgame).GameName & ".jpg"

                    End If
                End If

                If GameListType = 120 Then
                    If Not InStr(gamelist(selectedgame).GameName, "[\]") > 0 Then
                        snapfilename = tempsnapselect
                    End If
                End If
                ' List type 550 treats GameInfo as a path without extension, trying .png then
                ' .jpg. The folder is cleared so the generic search cannot override the result.
                If GameListType = 550 Then
                    tempsnapselect = ""
                    If Not gamelist(selectedgame).GameInfo = "" Then
                        If File.Exists(gamelist(selectedgame).GameInfo & ".png") = True Then
                            snapfilename = gamelist(selectedgame).GameInfo & ".png"
                        ElseIf File.Exists(gamelist(selectedgame).GameInfo & ".jpg") = True Then
                            snapfilename = gamelist(selectedgame).GameInfo & ".jpg"
                        Else
                            snapfilename = ""
                        End If
                    Else
                        snapfilename = ""
                    End If
                End If
                ' The generic search runs only when a folder is known and nothing has been chosen
                ' yet. The expression evaluates as Not ((tempsnapselect = "") = True).
                If Not tempsnapselect = "" = True And snapfilename = "" Then


                    ' A folder path is searched file by file. A path ending in ".zip" is read as
                    ' an archive in the Else branch.
                    If Not LCase(Microsoft.VisualBasic.Right(tempsnapselect, 4)) = ".zip" Then
bactosnaps:
                        ' For logos, a .png or .jpg is found first. A video (.avi, .mpg, .mpeg or
                        ' .mng) then overrides it on normal calls, because those checks come later
                        ' and reassign snapfilename.
                        If LCase(gamelist(selectedgame).GameInfo) Like "-|-*" Then
                            If File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".png") = True Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".png"
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".jpg") = True Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".jpg"
                            End If

                            If File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".avi") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".avi"

                                SnapIsAVI = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpg") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpg"

                                SnapIsAVI = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpeg") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpeg"

                                SnapIsAVI = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mng") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mng"

                                SnapIsAVI = True
                                isMNG = True
                            End If
                            ' When no logo exists in a non-default theme, the search retries once
                            ' in the default theme's LOGOS folder. On the second pass the folder
                            ' no longer equals the theme path, so the jump cannot repeat.
                            If snapfilename = "" Then
                                If Not LCase(themedir) = "\themes\default - default\media" Then


                                    If tempsnapselect = Application.StartupPath & themedir & "\LOGOS" Then

                                        tempsnapselect = Application.StartupPath & "\themes\Default - Default\MEDIA\LOGOS"

                                        If snapfilename = "" Then
                                            GoTo bactosnaps
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' For regular entries, videos come before stills: .avi, .mpg, .mng,
                            ' then .png, .jpg. Videos are skipped in Always mode. With
                            ' SnapBestMatch set, FindGoodSetFileMatch is asked in the same order
                            ' (avi, mpg, png, jpg), and a result counts only if that file exists.
                            If File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".avi") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".avi"

                                SnapIsAVI = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpg") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mpg"

                                SnapIsAVI = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mng") = True And Always = False Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".mng"

                                SnapIsAVI = True
                                isMNG = True
                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".png") = True Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".png"

                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).RomName & ".jpg") = True Then
                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).RomName & ".jpg"
                            Else
                                If SnapBestMatch = True Then
                                    Dim tmpbestmatchsnap As String

                                    tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).RomName, "avi")
                                    If File.Exists(tmpbestmatchsnap) = True And Always = False Then
                                        snapfilename = tmpbestmatchsnap

                                        SnapIsAVI = True
                                    Else
                                        tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).RomName, "mpg")
                                        If File.Exists(tmpbestmatchsnap) = True And Always = False Then
                                            snapfilename = tmpbestmatchsnap

                                            SnapIsAVI = True
                                        Else
                                            tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).RomName, "png")
                                            If File.Exists(tmpbestmatchsnap) = True Then

                                                snapfilename = tmpbestmatchsnap
                                            Else
                                                tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).RomName, "jpg")
                                                If File.Exists(tmpbestmatchsnap) = True Then

                                                    snapfilename = tmpbestmatchsnap
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                        End If

                        ' A file found by exact or best-match name skips the clone and GameInfo
                        ' fallbacks.
                        If Not snapfilename = "" Then
                            GoTo nextphase
                        End If
                        If snapfilename = "" Then


                            ' Except for list types 20, 1001 and 1003, a clone's .png or .jpg in
                            ' the same folder is the next fallback. Clone videos are not tried
                            ' here.
                            If Not GameListType = 20 Then
                                If Not GameListType = 1001 Then
                                    If Not GameListType = 1003 Then

                                        If Not gamelist(selectedgame).CloneOf = "" Then

                                            If File.Exists(tempsnapselect & "\" & gamelist(selectedgame).CloneOf & ".png") = True Then

                                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).CloneOf & ".png"

                                            ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).CloneOf & ".jpg") = True Then

                                                snapfilename = tempsnapselect & "\" & gamelist(selectedgame).CloneOf & ".jpg"

                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' For emulator lists and "[EMU]" entries, GameInfo is tried as the file
                        ' name. It uses the same order and best-match chain as RomName above.
                        If snapfilename = "" Then
                            If GameListType = 20 Or GameListType = 222 Or GameListType = 224 Or GameListType = 226 Or GameListType = 220 Or GameListType = 1003 Or GameListType = 1001 Or gamelist(selectedgame).Recommended = "[EMU]" Then
                                If Not gamelist(selectedgame).GameInfo = "" Then
                                    If File.Exists(tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".avi") = True And Always = False Then
                                        snapfilename = tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".avi"

                                        SnapIsAVI = True
                                    ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".mpg") = True And Always = False Then
                                        snapfilename = tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".mpg"

                                        SnapIsAVI = True
                                    ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".mng") = True And Always = False Then
                                        snapfilename = tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".mng"

                                        SnapIsAVI = True
                                        isMNG = True
                                    ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".png") = True Then

                                        snapfilename = tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".png"

                                    ElseIf File.Exists(tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".jpg") = True Then

                                        snapfilename = tempsnapselect & "\" & gamelist(selectedgame).GameInfo & ".jpg"
                                    Else
                                        If SnapBestMatch = True Then
                                            Dim tmpbestmatchsnap As String
                                            tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).GameInfo, "avi")
                                            If File.Exists(tmpbestmatchsnap) = True And Always = False Then
                                                snapfilename = tmpbestmatchsnap

                                                SnapIsAVI = True
                                            Else
                                                tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).GameInfo, "mpg")
                                                If File.Exists(tmpbestmatchsnap) = True And Always = False Then
                                                    snapfilename = tmpbestmatchsnap

                                                    SnapIsAVI = True
                                                Else
                                                    tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).GameInfo, "png")
                                                    If File.Exists(tmpbestmatchsnap) = True Then

                                                        snapfilename = tmpbestmatchsnap
                                                    Else
                                                        tmpbestmatchsnap = FindGoodSetFileMatch(tempsnapselect, gamelist(selectedgame).GameInfo, "jpg")
                                                        If File.Exists(tmpbestmatchsnap) = True Then

                                                            snapfilename = tmpbestmatchsnap
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Else

                        Dim foundzippedblank As Boolean

                        Try

                            foundzippedblank = False
                            ' Each Seek that finds no entry throws, which moves to the next
                            ' candidate: RomName .png, RomName .jpg, then the clone's .png and
                            ' .jpg. snapfilename is set only after a Seek succeeds, and it points
                            ' at a fixed temporary file in DATA.
                            Dim readzip As New OrganicBit.Zip.ZipReader(tempsnapselect)
                            Try

                                readzip.Seek(gamelist(selectedgame).RomName & ".png")

                                snapfilename = (Application.StartupPath & "\DATA\" & "tmp.png")

                                foundzippedblank = True
                            Catch nopng As Exception

                                Try

                                    readzip.Seek(gamelist(selectedgame).RomName & ".jpg")
                                    foundzippedblank = True
                                    snapfilename = (Application.StartupPath & "\DATA\" & "tmp.jpg")
                                Catch nojpg As Exception
                                    If Not gamelist(selectedgame).CloneOf = "" Then
                                        Try
                                            readzip.Seek(gamelist(selectedgame).CloneOf & ".png")

                                            snapfilename = (Application.StartupPath & "\DATA\" & "tmp.png")

                                            foundzippedblank = True
                                        Catch noclonepng As Exception

                                            Try

                                                readzip.Seek(gamelist(selectedgame).CloneOf & ".jpg")
                                                foundzippedblank = True
                                                snapfilename = (Application.StartupPath & "\DATA\" & "tmp.jpg")
                                            Catch noclonejpg As Exception

                                            End Try


                                        End Try

                                    End If


                                End Try


                            End Try


                            Try
                                If foundzippedblank = True Then
                                    Dim buffer() As Byte
                                    ' An upper bound of 999999 gives 1,000,000 bytes, so each Read
                                    ' of 999999 bytes at offset 0 fits in the buffer.
                                    ReDim buffer(999999)

                                    Dim read As Integer

                                    ' Read calls of up to 999999 bytes are repeated until one
                                    ' returns nothing, and each count returned is written.
                                    Dim fs As New IO.FileStream(snapfilename, IO.FileMode.Create)
                                    read = readzip.Read(buffer, 0, 999999)
                                    Do While read > 0
                                        fs.Write(buffer, 0, read)
                                        read = readzip.Read(buffer, 0, 999999)
                                    Loop
                                    fs.Close()
                                End If
                            Catch ex As Exception
                                ' A failed extraction clears the path, so the entry is treated as
                                ' having no snap.
                                snapfilename = ""
                            End Try
                            ' If the archive cannot be opened, the outer Catch leaves snapfilename
                            ' as it was, normally empty.
                            readzip.Close()
                        Catch ex As Exception
                        End Try

                    End If

                End If

' A video found on a normal call jumps here. Any exception in the search also ends here, keeping
' whatever snapfilename held at that moment.
snapinsert:
            Catch ex As Exception

            End Try
nextphase:
            ' An Always call stores the result in every GameExtenderThreadinfos entry and in
            ' bakbaksnapname. Unless dCreatealways is set, it then restores the path saved at the
            ' start, so the on-screen snap is left alone.
            If Always = True Then

                For ReusedInt = 0 To UBound(GameExtenderThreadinfos)
                    GameExtenderThreadinfos(ReusedInt).imageselected = snapfilename
                Next

                bakbaksnapname = snapfilename
                If dCreatealways = False Then
                    snapfilename = bakvidsnapname
                End If
                Exit Sub
            Else
                ' When nothing was found, a playing video is stopped and the player is
                ' reinitialised so no stale frame remains. displaybak is then set and the call
                ' returns. Exceptions from the player are ignored.
                If snapfilename = "" Then
                    Try
                        If IsPlaying() <> 0 Then

                            StopVideo()
                            UninitializeVideoPlayer()
                            InitializeVideoPlayer()


                        End If
                    Catch ex As Exception

                    End Try

                    displaybak = True
                    Exit Sub

                End If
            End If

            ' After a search, the image is prepared on a new thread only for normal, non-video,
            ' non-dCreatealways calls with CreateImageOnThread set. Otherwise CreateSnapThread
            ' runs inline and blocks this call. Drawing waits for a later call, made once
            ' threadsnap is no longer alive.
            If threadcreatesnap = True Then


                If CreateImageOnThread = True Then
                    If playvideofile = False Then
                        If dCreatealways = False Then
                            Dim ts As System.Threading.ThreadStart = New ThreadStart(AddressOf CreateSnapThread)
                            threadsnap = New Thread(ts)
                            threadsnap.Start()
                            GoTo skipnormallas
                        End If
                    End If
                End If


                CreateSnapThread()
            End If

skipnormallas:

            GoTo skipzipeed

' Reached while the selection is unchanged or the menu is still animating. Calls made after a new
' selection, before it has been searched, raise CountNoScreenshots, which stops at 51.
doregularsnap:

            If Not selectedgame = oldselectedgame Then
                CountNoScreenshots = CountNoScreenshots + 1
            End If
            If CountNoScreenshots > 50 Then
                CountNoScreenshots = 51
            End If
skipzipeed:
            If Always = True Then


                Exit Sub
            End If

            ' dCreatealways calls only resolve and create. They return before any layout or
            ' drawing.
            If dCreatealways = True Then
                Exit Sub
            End If
            If Not snapfilename = "" Then


                ' While the creation thread is still alive the surfaces may be incomplete, so this
                ' call returns and a later call does the drawing.
                If threadsnap Is Nothing Then
                Else


                    If threadsnap.IsAlive = True Then
                        Exit Sub

                    End If


                End If

                ' The destination width and the source rectangle come from insx and ins, truncated
                ' by Int.
                p.Width = Int(insx)

                picrect.X = 0
                picrect.Y = 0
                picrect.Width = Int(insx)
                picrect.Height = Int(ins)
                ' On list type 8, still images shrink with the menu scale. For example, insx 320
                ' at scale 0.75 gives 240 for both the source width and the destination width.
                If GameListType = 8 Then

                    If DisplayBakSnap = False Then
                        If SnapIsAVI = False Then
                            picrect.Width = Int(picrect.Width * (GameMenuScale))
                            p.Width = Int(p.Width * (GameMenuScale))
                            picrect.Height = Int(picrect.Height * (GameMenuScale))
                        End If
                    End If
                End If


                ' On V2 themes, MenuCenter is set to the horizontal middle of the theme's image
                ' box, whatever the value of pl.
                If IsV2Theme = True Then
                    If ThemePositions.Image.Width > pl Then

                        MenuCenter = ThemePositions.Image.X + CInt((ThemePositions.Image.Width) / 2)

                    Else


                        MenuCenter = ThemePositions.Image.X + CInt((ThemePositions.Image.Width) / 2)

                    End If


                End If


                ' The snap is centred on MenuCenter. For example, MenuCenter 400 and width 240
                ' give p.X = 280.
                p.X = MenuCenter - (p.Width / 2)
                p.Height = Int(ins)
                If ArcadeMode = False Then
                    p.Y = startsnapy
                Else
                    p.Y = startsnapy
                End If


                ' A background snap fills the whole screen and uses a full-screen source area.
                If DisplayBakSnap = True Then

                    p.X = 0
                    p.Y = 0
                    p.Width = widthScreen
                    p.Height = heightScreen
                    picrect.Width = widthScreen
                    picrect.Height = heightScreen
                End If

                ' Returning here skips the final copy to Module1.picrect, so that copy keeps the
                ' rectangle from an earlier call.
                If Dontredraw = True Then
                    Exit Sub
                End If


                ' Drawing needs positive sizes and a non-negative origin. The menu scale must be
                ' above 0.989 minus SnapDelayGreater; for list type 8, scale plus SnapDelayGreater
                ' must be above 0.65. Otherwise the call goes straight to snapdone.
                If p.Width > 1 Then
                    If p.X >= 0 Then
                        If p.Y >= 0 Then
                            If p.Height > 1 Then
                                If GameMenuScale > 0.989 - SnapDelayGreater Then
                                    GoTo baknormal1
                                End If
                                If GameListType = 8 Then
                                    If GameMenuScale + SnapDelayGreater > 0.65 Then
                                        GoTo baknormal1

                                    End If
                                End If
                                GoTo snapdone
baknormal1:
                                ' The snap is drawn only after the left menu animation and only if
                                ' its full height ins fits above the bottom of the screen. A drawn
                                ' snap resets CountNoScreenshots.
                                If DoneMenuAniLeft = True Then
                                    If Not snapfilename = "" Then


                                        If p.Y + Int(ins) < heightScreen Then
                                            CountNoScreenshots = 0

                                            ' The code draws from surfacesnap2 when
                                            ' surfacesnapnumber is 1 and from surfacesnap1
                                            ' otherwise. The two branches below differ only in
                                            ' which surface they use.
                                            If surfacesnapnumber = 1 Then
                                                If SnapIsAVI = True Then
                                                    ' Once a video has finished and the menu scale is
                                                    ' above 0.6, it is restarted. Non-MNG files only
                                                    ' restart playback. An MNG is reopened on the back
                                                    ' buffer's device context, released right away, with
                                                    ' its companion .mp3 (same path, ".mng" replaced)
                                                    ' loaded stopped and then played from the start
                                                    ' after StartVideo.
                                                    If GameMenuScale > 0.6 Then
                                                        If VideoComplete() <> 0 Then
                                                            If isMNG = False Then
                                                                StartVideo()
                                                            Else
                                                                StopVideo()

                                                                hdc = back.GetDc()
                                                                OpenVideo(snapfilename, hdc, AVIAudio)
                                                                back.ReleaseDc(hdc)
                                                                If BassLib2.Bass.BASS_ChannelIsActive(gamemp3stream) <> BassLib2.Bass.PlayingMode.Stopped Then

                                                                    BassLib2.Bass.BASS_ChannelStop(gamemp3stream)
                                                                    Try

                                                                        BassLib2.Bass.BASS_StreamFree(gamemp3stream)
                                                                    Catch ex As Exception

                                                                    End Try

                                                                End If

                                                                If AVIAudio = True Then
                                                                    Try

                                                                        gamemp3stream = BassLib2.Bass.BASS_StreamCreateFile(False, Replace(snapfilename, ".mng", ".mp3"), 0, 0, BassLib2.Bass.StreamCreateFile.BASS_CREATEFILE_DEFAULT)

                                                                        BassLib2.Bass.BASS_ChannelStop(gamemp3stream)

                                                                    Catch ex As Exception

                                                                    End Try

                                                                End If
                                                                StartVideo()
                                                                If isMNG = True Then
                                                                    If AVIAudio = True Then
                                                                        Try

                                                                            BassLib2.Bass.BASS_ChannelPlay(gamemp3stream, True)

                                                                        Catch ex As Exception

                                                                        End Try
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        ' With a nonzero alpha, the surface is cleared to
                                                        ' colour 0 before the current video frame is painted
                                                        ' into it through its device context.
                                                        If alpha > 0 Then
                                                            surfacesnap2.ColorFill(0)
                                                        End If


                                                        hdc = surfacesnap2.GetDc


                                                        DrawNewFrame(hdc, surfacesnap2.SurfaceDescription.Width, surfacesnap2.SurfaceDescription.Height, alpha)
                                                        surfacesnap2.ReleaseDc(hdc)
                                                    End If
                                                End If


                                                ' On list type 8, a still image, other than the
                                                ' play-last-game entry, is stretched from the full
                                                ' insx by ins source into the scaled rectangle, with
                                                ' colour keying. The normal copy is then skipped.
                                                If GameListType = 8 Then
                                                    If DisplayBakSnap = False Then
                                                        If SnapIsAVI = False Then
                                                            If Not gamelist(selectedgame).GameName = LangText.PlayLastGame Then
                                                                back.Draw(New Rectangle(p.X, p.Y, picrect.Width, picrect.Height), surfacesnap2, New Rectangle(0, 0, Int(insx), Int(ins)), DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)
                                                                GoTo snapadded
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' Video frames are stretched from the whole surface
                                                ' into the destination. Still images are copied
                                                ' unscaled from picrect at p's corner.
                                                If SnapIsAVI = True Then
                                                    back.Draw(New Rectangle(p.X, p.Y, picrect.Width, picrect.Height), surfacesnap2, New Rectangle(0, 0, surfacesnap2.SurfaceDescription.Width, surfacesnap2.SurfaceDescription.Height), DrawWait)
                                                Else
                                                    back.DrawFast(p.X, p.Y, surfacesnap2, picrect, DrawFastWait)
                                                End If
                                            Else


                                                ' Same restart and frame rendering as above, but
                                                ' into surfacesnap1. Here the audio stream is
                                                ' stopped and freed without first checking whether
                                                ' it is active.
                                                If SnapIsAVI = True Then
                                                    If GameMenuScale > 0.6 Then
                                                        If VideoComplete() <> 0 Then
                                                            If isMNG = False Then
                                                                StartVideo()
                                                            Else
                                                                StopVideo()
                                                                hdc = back.GetDc()
                                                                OpenVideo(snapfilename, hdc, AVIAudio)
                                                                back.ReleaseDc(hdc)
                                                                BassLib2.Bass.BASS_ChannelStop(gamemp3stream)
                                                                Try

                                                                    BassLib2.Bass.BASS_StreamFree(gamemp3stream)
                                                                Catch ex As Exception

                                                                End Try
                                                                If AVIAudio = True Then
                                                                    Try

                                                                        gamemp3stream = BassLib2.Bass.BASS_StreamCreateFile(False, Replace(snapfilename, ".mng", ".mp3"), 0, 0, BassLib2.Bass.StreamCreateFile.BASS_CREATEFILE_DEFAULT)

                                                                        BassLib2.Bass.BASS_ChannelStop(gamemp3stream)

                                                                    Catch ex As Exception

                                                                    End Try

                                                                End If
                                                                StartVideo()
                                                                If isMNG = True Then
                                                                    If AVIAudio = True Then
                                                                        Try

                                                                            BassLib2.Bass.BASS_ChannelPlay(gamemp3stream, True)

                                                                        Catch ex As Exception

                                                                        End Try
                                                                    End If
                                                                End If
                                                            End If
                                                        End If


                                                        If alpha > 0 Then
                                                            surfacesnap1.ColorFill(0)
                                                        End If


                                                        hdc = surfacesnap1.GetDc

                                                        DrawNewFrame(hdc, surfacesnap1.SurfaceDescription.Width, surfacesnap1.SurfaceDescription.Height, alpha)
                                                        surfacesnap1.ReleaseDc(hdc)
                                                    End If

                                                End If


                                                If GameListType = 8 Then
                                                    If DisplayBakSnap = False Then
                                                        If SnapIsAVI = False Then
                                                            If Not gamelist(selectedgame).GameName = LangText.PlayLastGame Then
                                                                ' Same scaled, colour-keyed draw for list type 8
                                                                ' still images, taken from surfacesnap1.
                                                                back.Draw(New Rectangle(p.X, p.Y, picrect.Width, picrect.Height), surfacesnap1, New Rectangle(0, 0, Int(insx), Int(ins)), DrawWait Or Microsoft.DirectX.DirectDraw.DrawFlags.KeySource)
                                                                GoTo snapadded
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                ' Same copy rules as the surfacesnap2 branch: video
                                                ' is stretched from the whole surface, stills are
                                                ' copied unscaled from picrect.
                                                If SnapIsAVI = True Then
                                                    back.Draw(New Rectangle(p.X, p.Y, picrect.Width, picrect.Height), surfacesnap1, New Rectangle(0, 0, surfacesnap1.SurfaceDescription.Width, surfacesnap1.SurfaceDescription.Height), DrawWait)
                                                Else
                                                    back.DrawFast(p.X, p.Y, surfacesnap1, picrect, DrawFastWait)
                                                End If
                                            End If
snapadded:
                                        End If
                                    End If
                                End If

                            End If

                        End If
                    End If

                End If
            End If
snapdone:
            ' The source rectangle is published for use elsewhere. This happens both after drawing
            ' and when the guards above skip drawing, but not on the early returns.
            Module1.picrect = picrect
        Catch ex As Exception

        End Try
    End Sub

End Class
