' Builds the shared gamelist array for a media browser, and draws the control-panel overlay. The
' two loaders work the same way. Called with no folder, they list each configured root from the
' ini file, label drive roots by drive type and volume name, and sort by the NPlayers key. Called
' with a folder, they list its subfolders and matching media files and sort with sorgamelist. Both
' fill entries from index 1 upward, keep maxgames at the last filled index, and fall back to a
' single placeholder entry when nothing was added.
Imports System.IO
Imports System.Text
Imports System.Management
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectDraw
Imports System.Drawing.Drawing2D

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Callers pass a folder to open it, or nothing to get the configured roots. Every call starts
    ''' from a cleared list, so entries from the previous view never survive.
    ''' </summary>
    Public Sub LoadVideosPathNew(Optional ByVal path As String = "")
        ClearGameList()

        ' A path with no backslash (nor slash, the separator on other systems) is treated as empty,
        ' which lists the configured root folders instead of one folder's contents.
        If path Like "*[\/]*" = False Then path = ""

        DownloadAlbumStatus = 1
        Dim a As Integer
        Dim count As Integer = 1
        Dim videopaths As String()
        ' The VideoPath setting may hold several folders separated by semicolons, and defaults to
        ' c:\ when absent. A single value becomes a one-element array, so the loop below treats
        ' both cases alike.
        If InStr(inireadstring("General", "VideoPath", "c:\"), ";") > 0 Then
            videopaths = Split(inireadstring("General", "VideoPath", "c:\"), ";")
        Else
            ReDim videopaths(0)
            videopaths(0) = inireadstring("General", "VideoPath", "c:\")
        End If
        If path = "" Then
            For a = 0 To UBound(videopaths)
                videopaths(a) = Trim(videopaths(a))
                ' Each root has its own Try, so a malformed or unreadable entry is skipped without
                ' stopping the rest. Folders that don't exist are skipped too and use up no index.
                Try
                    If (Directory.Exists(videopaths(a))) Then
                        Dim tmpdir As New DirectoryInfo(videopaths(a))
                        ' RomName keeps the full path, which is the value a later call with a path
                        ' argument can receive when this entry is opened.
                        gamelist(count).RomName = tmpdir.FullName
                        gamelist(count).GameInfo = "videos"
                        gamelist(count).Recommended = "1000"
                        ' Only drive roots get a descriptive label. DirectoryInfo.Name of a root
                        ' such as D:\ is "D:\", which matches the second test.
                        If (Microsoft.VisualBasic.Right(tmpdir.Name, 1) = ":" Or Microsoft.VisualBasic.Right(tmpdir.Name, 2) = ":\") Then
                            Dim str As String
                            Dim str1 As String
                            Dim networkdrive As Boolean = False
                            str = Space(200)
                            str1 = Space(200)
                            Dim a3 As UInteger
                            Dim i As Integer
                            Dim i2 As Integer
                            ' The numeric drive kind from GetDriveType chooses the Select Case
                            ' branch below. GetVolumeInformation writes into the 200-space buffer
                            ' str, whose trimmed text becomes the display name for plain disks.
                            i = GetDriveType(tmpdir.Name)
                            i2 = GetVolumeInformation(tmpdir.Name, str, 200, a3, 0, 0, str1, 200)
                            Dim tmpstr As String
                            tmpstr = ""
                            Select Case i
                                Case 3
                                    ' The drive whose letter matches the root of the system
                                    ' directory gets the system label, whatever its volume name.
                                    If LCase(Microsoft.VisualBasic.Left(tmpdir.Name, 1)) = LCase(Microsoft.VisualBasic.Left(Directory.GetDirectoryRoot(System.Environment.SystemDirectory), 1)) Then
                                        tmpstr = "System"
                                    Else
                                        ' A volume name that is blank, or shorter than three
                                        ' characters once spaces are removed, is replaced by a
                                        ' generic label. For example, a label "X" gives "Local
                                        ' Disk", while "DATA" is kept.
                                        If Replace(Trim(str), " ", "") = "" Or Len(Replace(Trim(str), " ", "")) < 3 Then
                                            tmpstr = "Local Disk"
                                        Else
                                            tmpstr = Trim(str)
                                        End If
                                    End If
                                Case 5
                                    tmpstr = "CD/DVD"
                                Case 6
                                    tmpstr = "RAM Disc"
                                Case 4
                                    Try
                                        ' WMI is asked for the logical disk by its two-character
                                        ' id, for example "Z:". Its ProviderName is cut after the
                                        ' last backslash, so "\\server\media" becomes "media". Any
                                        ' failure in the query or the property falls back to the
                                        ' network-drive label.
                                        Dim searcher As ManagementObject = New ManagementObject("win32_logicaldisk.deviceid=""" + UCase(Mid(tmpdir.Name, 1, 2)) + """")
                                        Dim inStr1 As New System.Text.StringBuilder
                                        Dim results As ManagementBaseObject
                                        searcher.Get()
                                        Dim searchEnumerator As System.Collections.IEnumerator
                                        searchEnumerator = searcher.Properties.GetEnumerator
                                        tmpstr = Mid(searcher.Properties("providername").Value.ToString, InStrRev(searcher.Properties("providername").Value.ToString, "\") + 1)
                                    Catch
                                        networkdrive = True
                                        tmpstr = "Network Drive"
                                    End Try
                                Case 2
                                    ' Of the drives in this branch, only A: gets the floppy label;
                                    ' every other letter is shown as removable.
                                    If Microsoft.VisualBasic.Left(LCase(tmpdir.Name), 2) = "a:" Then
                                        tmpstr = "3.5 Floppy"
                                    Else
                                        tmpstr = "Removable Disc"
                                    End If
                                Case Else
                                    If Replace(Trim(str), " ", "") = "" Or Len(Replace(Trim(str), " ", "")) < 3 Then
                                        tmpstr = "Local Disk"
                                    Else
                                        tmpstr = Trim(str)
                                    End If
                            End Select
                            If i = 4 And networkdrive = False And 0 Then
                                gamelist(count).NPlayers = UCase("[\]ZZ" & tmpstr)
                                gamelist(count).GameName = UCase("[\] " & tmpstr)
                            Else
                                ' The sort key is "[\][" plus the lowercased drive name, and the
                                ' display name joins the label and the drive. For example, a fixed
                                ' D:\ named DATA shows as "[\] DATA (D:\)" with key "[\][d:\".
                                gamelist(count).NPlayers = LCase("[\][" & tmpdir.Name)
                                gamelist(count).GameName = UCase("[\] " & tmpstr & " (" & tmpdir.Name & ")")
                            End If
                        Else
                            ' Plain folders get a key starting "[\]ZZ" instead of "[\][", so drive
                            ' roots and folders form separate groups when sorted by NPlayers. The
                            ' display name is only the folder's last segment.
                            gamelist(count).NPlayers = UCase("[\]ZZ" & tmpdir.Name)
                            gamelist(count).GameName = UCase("[\] " & tmpdir.Name)
                        End If
                        ' count advances only after an entry is filled, so gamelist stays
                        ' contiguous from 1 to maxgames even when roots are skipped.
                        maxgames = count
                        count += 1
                    End If
                Catch


                End Try
            Next a


            ' Root entries are ordered by their NPlayers keys, not by display name.
            sortgamelistByNplayers()
        Else
            Try
                Dim filelist As IEnumerable(Of FileSystemInfo) = _
                GetAllFileSystemInfos(path, "*.*", "*.avi;*.mpg;*.mpeg;*.mpe;*.asf;*.wmv;*.dvr-ms;*.mov;*.ogm", False)




                ' The enumeration yields folders as well as files matching the video extensions.
                ' Folders get the "[\] " prefix and the same Recommended value as roots, while
                ' files are named without their extension.
                For Each file As FileSystemInfo In filelist
                    If TypeOf file Is DirectoryInfo Then
                        Dim tmpdir As New DirectoryInfo(videopaths(a))
                        gamelist(count).RomName = file.FullName
                        gamelist(count).GameInfo = "videos"
                        gamelist(count).GameName = UCase("[\] " & file.Name)
                        gamelist(count).Recommended = "1000"
                        ' Year holds the uppercased last segment of the opened path, for example
                        ' "ACTION" for D:\Movies\Action. A path ending in a backslash gives an
                        ' empty string.
                        gamelist(count).Year = UCase(Mid(path, InStrRev(path, "\") + 1))
                        maxgames = count
                        count += 1
                    Else
                        gamelist(count).RomName = file.FullName
                        gamelist(count).GameInfo = "videos"
                        ' The display name is everything before the last dot, so "clip.final.avi"
                        ' becomes "clip.final".
                        gamelist(count).GameName = Mid(file.Name, 1, InStrRev(file.Name, ".") - 1)
                        gamelist(count).Year = UCase(Mid(path, InStrRev(path, "\") + 1))
                        maxgames = count
                        count += 1
                    End If
                Next
            Catch
            End Try
            ' The Catch above is empty, so entries added before any listing failure are kept and
            ' still sorted.
            sorgamelist()
        End If
        ' If index 1 still has an empty name, nothing was added. It becomes a placeholder with the
        ' localized message and an empty RomName, and the selection and scroll position are reset
        ' to that single entry.
        If gamelist(1).GameName = "" Then
            gamelist(1).GameName = LangText.NoVideosFound
            gamelist(1).RomName = ""
            maxgames = 1
            selectedgame = 1
            gamelisttop = 1
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the video loader for picture folders. It reads the Pictures/Paths setting, uses
    ''' localized drive labels and image extensions, and wraps the whole listing in a Try whose
    ''' Catch shows the same no-pictures placeholder.
    ''' </summary>
    Public Sub LoadPicsPathNew(Optional ByVal path As String = "")
        ClearGameList()
        Try

            ' As in the video loader, an argument without any slash or backslash lists the
            ' configured roots.
            If path Like "*[\/]*" = False Then path = ""


            Dim a As Integer
            Dim count As Integer = 1
            Dim picturepaths As String()
            If InStr(inireadstring("Pictures", "Paths", "c:\"), ";") > 0 Then
                picturepaths = Split(inireadstring("Pictures", "Paths", "c:\"), ";")
            Else
                ReDim picturepaths(0)
                picturepaths(0) = inireadstring("Pictures", "Paths", "c:\")
            End If
            ' With no path, every existing configured picture root becomes one entry, under the
            ' same drive-labelling rules as for videos.
            If path = "" Then
                For a = 0 To UBound(picturepaths)
                    picturepaths(a) = Trim(picturepaths(a))
                    Try
                        If (Directory.Exists(picturepaths(a))) Then
                            Dim tmpdir As New DirectoryInfo(picturepaths(a))
                            gamelist(count).RomName = tmpdir.FullName
                            gamelist(count).GameInfo = "pictures"

                            gamelist(count).Recommended = "1000"
                            If (Microsoft.VisualBasic.Right(tmpdir.Name, 1) = ":" Or Microsoft.VisualBasic.Right(tmpdir.Name, 2) = ":\") Then
                                Dim str As String
                                Dim str1 As String
                                Dim networkdrive As Boolean = False
                                str = Space(200)
                                str1 = Space(200)
                                Dim a3 As UInteger
                                Dim i As Integer
                                Dim i2 As Integer
                                i = GetDriveType(tmpdir.Name)
                                i2 = GetVolumeInformation(tmpdir.Name, str, 200, a3, 0, 0, str1, 200)
                                Dim tmpstr As String
                                tmpstr = ""
                                Select Case i
                                    Case 3
                                        If LCase(Microsoft.VisualBasic.Left(tmpdir.Name, 1)) = LCase(Microsoft.VisualBasic.Left(Directory.GetDirectoryRoot(System.Environment.SystemDirectory), 1)) Then
                                            ' Labels here come from LangText, so drive entries
                                            ' follow the interface language, unlike the fixed
                                            ' English labels in the video loader.
                                            tmpstr = LangText.SystemDisk
                                        Else
                                            If Replace(Trim(str), " ", "") = "" Or Len(Replace(Trim(str), " ", "")) < 3 Then
                                                tmpstr = LangText.LocalDisk
                                            Else
                                                tmpstr = Trim(str)
                                            End If
                                        End If
                                    Case 5
                                        tmpstr = LangText.CDDVD
                                    Case 6
                                        tmpstr = LangText.RamDisk
                                    Case 4
                                        Try
                                            Dim searcher As ManagementObject = New ManagementObject("win32_logicaldisk.deviceid=""" + UCase(Mid(tmpdir.Name, 1, 2)) + """")
                                            Dim inStr1 As New System.Text.StringBuilder
                                            Dim results As ManagementBaseObject
                                            searcher.Get()
                                            Dim searchEnumerator As System.Collections.IEnumerator
                                            searchEnumerator = searcher.Properties.GetEnumerator
                                            tmpstr = Mid(searcher.Properties("providername").Value.ToString, InStrRev(searcher.Properties("providername").Value.ToString, "\") + 1)
                                        Catch
                                            networkdrive = True
                                            tmpstr = LangText.NetworkDrive
                                        End Try
                                    Case 2
                                        If Microsoft.VisualBasic.Left(LCase(tmpdir.Name), 2) = "a:" Then
                                            tmpstr = LangText.FloppyDisk
                                        Else
                                            tmpstr = LangText.RemovableDisk
                                        End If
                                    Case Else
                                        If Replace(Trim(str), " ", "") = "" Or Len(Replace(Trim(str), " ", "")) < 3 Then
                                            tmpstr = LangText.LocalDisk
                                        Else
                                            tmpstr = Trim(str)
                                        End If
                                End Select
                                If i = 4 And networkdrive = False And 0 Then
                                    gamelist(count).NPlayers = UCase("[\]ZZ" & tmpstr)
                                    gamelist(count).GameName = UCase("[\] " & tmpstr)
                                Else
                                    gamelist(count).NPlayers = LCase("[\][" & tmpdir.Name)
                                    gamelist(count).GameName = UCase("[\] " & tmpstr & " (" & tmpdir.Name & ")")
                                End If
                            Else
                                gamelist(count).NPlayers = UCase("[\]ZZ" & tmpdir.Name)
                                gamelist(count).GameName = UCase("[\] " & tmpdir.Name)
                            End If
                            maxgames = count
                            count += 1
                        End If
                    Catch

                    End Try
                Next a

                ' As with videos, roots are ordered by their NPlayers keys, which keeps drives and
                ' plain folders in separate groups.
                sortgamelistByNplayers()
            Else
                Try
                    Dim filelist As IEnumerable(Of FileSystemInfo) = _
                    GetAllFileSystemInfos(path, "*.*", "*.png;*.gif;*.jpg;*.jpeg;*.bmp", False)

                    For Each file As FileSystemInfo In filelist
                        If TypeOf file Is DirectoryInfo Then
                            Dim tmpdir As New DirectoryInfo(picturepaths(a))
                            gamelist(count).RomName = file.FullName
                            gamelist(count).GameInfo = "pictures"
                            gamelist(count).GameName = UCase("[\] " & file.Name)
                            gamelist(count).Recommended = "1000"
                            gamelist(count).Year = UCase(Mid(path, InStrRev(path, "\") + 1))
                            maxgames = count
                            count += 1
                        Else
                            gamelist(count).RomName = file.FullName
                            gamelist(count).GameInfo = "pictures"
                            gamelist(count).GameName = Mid(file.Name, 1, InStrRev(file.Name, ".") - 1)
                            gamelist(count).Year = UCase(Mid(path, InStrRev(path, "\") + 1))
                            maxgames = count
                            count += 1
                        End If
                    Next

                Catch
                End Try

                ' Entries gathered before any failure in the listing above are still sorted,
                ' because that Catch is empty.
                sorgamelist()
            End If
            If gamelist(1).GameName = "" Then
                gamelist(1).GameName = LangText.NoPicturesFound
                gamelist(1).RomName = ""
                maxgames = 1
                selectedgame = 1
                gamelisttop = 1
            End If
        Catch
            ' Any failure outside the inner Try blocks, such as while reading the setting, lands
            ' here. maxgames is set to 1, so entries already written beyond index 1 are no longer
            ' counted.
            gamelist(1).GameName = LangText.NoPicturesFound
            gamelist(1).RomName = ""
            maxgames = 1
            selectedgame = 1
            gamelisttop = 1
        End Try
    End Sub

    ''' <summary>
    ''' Hands the shared snapfilename, hdc and AVIAudio fields to OpenVideo, so snapfilename must be
    ''' set before this is called.
    ''' </summary>
    Public Sub openvid()
        OpenVideo(snapfilename, hdc, AVIAudio)
    End Sub



    ''' <summary>
    ''' With no bitmap, draws the panel to the back surface from surfacecp. With a bitmap, clears it
    ''' to black and draws the theme's controlpanel.png into it. Passing always as True skips the
    ''' two early-exit checks.
    ''' </summary>
    Private Sub displayCP(Optional ByVal always As Boolean = False, Optional ByRef bmapcp As Bitmap = Nothing)
        ' Without always, nothing is drawn while Dontredraw is set or while DoneMenuAniRight is
        ' False.
        If always = False Then If Dontredraw Then Exit Sub
        If always = False Then If DoneMenuAniRight = False Then Exit Sub


        Dim drawbitmap As Boolean = False
        Dim g As Graphics = Nothing

        Dim rect As Rectangle

        ' widthScreen and heightScreen are shared fields. They are swapped for the bitmap's size
        ' so the layout below fits the bitmap, and restored at the end so other drawing keeps the
        ' screen size.
        Dim oldwidth As Integer = widthScreen
        Dim oldheight As Integer = heightScreen
        If Not bmapcp Is Nothing Then
            drawbitmap = True
            g = Graphics.FromImage(bmapcp)
            g.Clear(Color.Black)
            widthScreen = bmapcp.Width
            heightScreen = bmapcp.Height
        End If



        ' tmpshift1 is the panel's top offset in pixels. It starts at 160, adds 60 when
        ' heightScreen plus heightscreenextra exceeds 800, and adds another 60 above 1000. For
        ' example, a 1024-high screen with no extra gives 280; screens 480 high or less use 160.
        Dim tmpshift1 As Integer
        If heightScreen > 480 Then
            tmpshift1 = 160
            If heightScreen + heightscreenextra > 800 Then
                tmpshift1 = tmpshift1 + 60
            End If
            If heightScreen + heightscreenextra > 1000 Then
                tmpshift1 = tmpshift1 + 60
            End If

        Else
            tmpshift1 = 160
        End If
        ' Arcade mode replaces that offset with 20, plus 48 and twice FontSizeExtra when the title
        ' is shown. With FontSizeExtra 4 that is 76.
        If ArcadeMode Then
            tmpshift1 = 20
            If DisplayTitle Then tmpshift1 = tmpshift1 + 48
            If DisplayTitle Then tmpshift1 = tmpshift1 + FontSizeExtra * 2
        End If

        ' The panel keeps a margin of a ninth of the width on each side and 15 pixels at the
        ' bottom. For an 800x600 screen with offset 160, this gives X 89, width 622 and height
        ' 425.
        rect = New Rectangle(widthScreen / 9, tmpshift1, widthScreen - CInt(widthScreen / 9) * 2, heightScreen - tmpshift1 - 15)

        ' With RotatedPlus90, the panel moves down 30 more pixels, and its height is computed from
        ' heightScreen divided by 1.37 instead of the full height.
        If RotatedPlus90 Then
            tmpshift1 = tmpshift1 + 30

            rect = New Rectangle(widthScreen / 9, tmpshift1, widthScreen - CInt(widthScreen / 9) * 2, heightScreen / 1.37 - tmpshift1 - 15)
        End If

        If drawbitmap = False Then
            back.Draw(rect, surfacecp, DrawWait Or DrawFlags.KeySource)
        Else
            ' The image is disposed right after drawing, which releases the file that
            ' Image.FromFile keeps open.
            Dim objImage As Image = Image.FromFile(Application.StartupPath & themedir & "controlpanel.png")
            g.DrawImage(objImage, rect)
            objImage.Dispose()
        End If
        Dim xratio As Double = ((widthScreen - CInt(widthScreen / 9) * 2) / surfacecp.SurfaceDescription.Width)
        Dim yratio As Double = ((heightScreen - tmpshift1 - 15) / surfacecp.SurfaceDescription.Height)
        ' The label positions below are in the 806 by 600 design space of the panel art, and these
        ' ratios map them into rect. In the 800x600 example, xratio2 is about 622/806, roughly
        ' 0.77.
        Dim xratio2 As Double = ((widthScreen - (widthScreen / 9) * 2) / 806)
        Dim yratio2 As Double = ((heightScreen - tmpshift1 - 15) / 600)
        If RotatedPlus90 Then
            yratio2 = ((heightScreen / 1.37) - tmpshift1 - 15) / 600
        End If
        Dim kx As Integer
        Dim ky As Integer
        kx = 0
        ' The device notes start at design height 316 plus one text frame. Each shown note moves
        ' the next one down by a frame height plus 7, so only the notes that apply are stacked,
        ' with no gaps.
        ky = 316 + standardtextframe(30).Height

        If RotatedPlus90 Then tmpshift1 = tmpshift1 + 30
        If UsesAnalog Then
            DrawGameTextStandard(30 * xratio2 + rect.X, ky * yratio2 + rect.Y, "Game used an analog stick.", g)
            ky = ky + standardtextframe(30).Height + 7
        End If
        If UsesDial Then
            DrawGameTextStandard(30 * xratio2 + rect.X, ky * yratio2 + rect.Y, "Game used a dial or wheel.", g)
            ky = ky + standardtextframe(30).Height + 7
        End If
        If UsesPaddle Then
            DrawGameTextStandard(30 * xratio2 + rect.X, ky * yratio2 + rect.Y, "Game used a paddle or wheel.", g)
            ky = ky + standardtextframe(30).Height + 7
        End If
        If UsesPedal Then
            DrawGameTextStandard(30 * xratio2 + rect.X, ky * yratio2 + rect.Y, "Game used an accelerator pedal.", g)
            ky = ky + standardtextframe(30).Height + 7
        End If
        If Usestrackball Then
            DrawGameTextStandard(30 * xratio2 + rect.X, ky * yratio2 + rect.Y, "Game used a trackball.", g)
            ky = ky + standardtextframe(30).Height + 7
        End If

        ' The game name sits at design point (30, 285), just above where the device notes begin.
        DrawGameTextStandard(rect.X + 30 * xratio2 + 0, rect.Y + 285 * yratio2, tmpgamelist.GameName, g)
        ky = 0
        kx = 0


        ' Player one's stick labels surround a stick at the left, followed by buttons 1 to 3 as
        ' the upper row. Each point is a design coordinate scaled by the ratios and offset by
        ' rect. For example, button1 at design x 152 lands near 89 + 152 × 0.77 ≈ 206 on the
        ' 800-wide screen.
        DrawGameTextStandard(rect.X + xratio2 * (kx + 6), rect.Y + yratio2 * (ky + 128 - 21), altleft, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 144 - 23), rect.Y + yratio2 * (ky + 128), altright, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 70), rect.Y + yratio2 * (ky + 52 + 21), altup, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 70), rect.Y + yratio2 * (ky + 187), altdown, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 160 - 8), rect.Y + yratio2 * (ky + 52), button1, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 219 - 8), rect.Y + yratio2 * (ky + 31), button2, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 279 - 8), rect.Y + yratio2 * (ky + 52 + 21), button3, g)

        ' The second button row is the first moved down 160 design units. In this row the third
        ' button sits 43 units above the first, whereas in row one it sat 21 below.
        ky = ky + 160
        DrawGameTextStandard(rect.X + xratio2 * (kx + 160 - 8), rect.Y + yratio2 * (ky + 52), button4, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 219 - 8), rect.Y + yratio2 * (ky + 31), button5, g)
        DrawGameTextStandard(rect.X + xratio2 * (kx + 279 - 8), rect.Y + yratio2 * (ky + 52 - 21 - 22), button6, g)


        ky = 0
        ' The player-two block reuses the same offsets shifted 438 design units right. It is drawn
        ' only when numplayers is above 1, and it shows the same label fields as player one.
        kx = kx + 438
        If numplayers > 1 Then

            DrawGameTextStandard(rect.X + xratio2 * (kx + 6), rect.Y + yratio2 * (ky + 128 - 21), altleft, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 144 - 23), rect.Y + yratio2 * (ky + 128), altright, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 70), rect.Y + yratio2 * (ky + 52 + 21), altup, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 70), rect.Y + yratio2 * (ky + 187), altdown, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 160 - 8), rect.Y + yratio2 * (ky + 52), button1, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 219 - 8), rect.Y + yratio2 * (ky + 31), button2, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 279 - 8), rect.Y + yratio2 * (ky + 52 + 21), button3, g)

            ky = ky + 160
            DrawGameTextStandard(rect.X + xratio2 * (kx + 160 - 8), rect.Y + yratio2 * (ky + 52), button4, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 219 - 8), rect.Y + yratio2 * (ky + 31), button5, g)
            DrawGameTextStandard(rect.X + xratio2 * (kx + 279 - 8), rect.Y + yratio2 * (ky + 52 - 21 - 22), button6, g)
            ky = 0
            kx = kx + 438
        End If
        ' g exists only when a bitmap was passed. In the surface case, DrawGameTextStandard
        ' received Nothing for every call above.
        If Not g Is Nothing Then g.Dispose()
        ' Restoring the saved size is needed because the bitmap case overwrote the shared screen
        ' dimensions.
        widthScreen = oldwidth
        heightScreen = oldheight
    End Sub

End Class
