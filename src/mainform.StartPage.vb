' Builds the front end's start page as a list of menu entries in the shared gamelist array. Each
' entry holds a localized label in GameName, an image name or key in RomName, and a "-|-TAG-|-"
' marker in GameInfo that tells the selection code which action the entry stands for. Menu picks
' the page: 0 is the top level with one gateway entry per group, 1 lists MAME system filters, 2
' emulators, 3 media, 4 applications and 5 the exit and power options. flatstartpage puts most
' groups onto one page instead. Each entry depends on global switches and on ini values read
' through iniReadString and IsON, entries are appended in a fixed order through the FilterCount
' counter, and maxgames is set to that count at the end.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectSound
Imports System.Management
Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills gamelist from index 1 upward for the requested Menu page and leaves maxgames equal to
    ''' the number of entries written. If nothing is enabled, that number can be zero. A new call
    ''' rebuilds the page, since the local counter starts at zero and the filters are reset.
    ''' </summary>
    Public Sub loadstartpage(Optional ByVal Menu As Integer = 0)


        Dim Filters() As String
        Dim FilterCount As Integer
        Dim FilterIndex As Integer
        Dim ShowJukebox As Boolean
        Dim ShowEmu As Boolean
        Dim ShowMedia As Boolean
        Dim ShowApps As Boolean
        Dim n As Integer

        ' GlobalStartMenu keeps the page number shown. The year, category and manufacturer filters
        ' are emptied so a start page never carries a game filter over from an earlier list.
        GlobalStartMenu = Menu
        YearFilter = ""
        CatFilter = ""
        ManuFilter = ""
        ClearGameList()

        'Main Menu
        If flatstartpage = False Then
            ' On the layered start page the MAME gateway opens menu 1. When NoMAMEOnStartPage is
            ' set, this entry is left out, the same STARTMAME entry is added to the emulator page
            ' (Menu 2) further down, and ShowEmu is forced on so that page stays reachable.
            If Menu = 0 Then
                If DisableMAME = False Then
                    If NoMAMEOnStartPage = False Then
                        ' Every entry follows the same pattern: FilterCount is raised first and
                        ' then used as the index. The first entry therefore lands in slot 1, and
                        ' FilterCount always equals the last written index.
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.StartMAME
                        gamelist(FilterCount).RomName = "MAME"
                        gamelist(FilterCount).GameInfo = "-|-STARTMAME-|-"
                    End If
                End If
            End If
        End If


        '============= Show Systems on Startpage =========================
        If flatstartpage = True Or Menu = 1 Then
            ' MAME filter entries are only listed when MAME is enabled; each one is just a tag in
            ' GameInfo for the selection code to act on.
            If DisableMAME = False Then
                If IsON(iniReadString("GENERAL", "ShowAllMAME", "True")) = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameallstart
                    gamelist(FilterCount).RomName = "MAMEAll"
                    gamelist(FilterCount).GameInfo = "-|-MAMEALL-|-"
                End If
                If ShowOriginal = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.MAMEOriginal
                    gamelist(FilterCount).RomName = "Original"
                    gamelist(FilterCount).GameInfo = "-|-ORIGINAL-|-"
                End If

                ' The adult entry needs ShowAdult on and NoAdult off; either switch alone hides
                ' it.
                If ShowAdult = True Then
                    If NoAdult = False Then
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.MAMEAdult
                        gamelist(FilterCount).RomName = "Adult"
                        gamelist(FilterCount).GameInfo = "-|-ADULT-|-"
                    End If
                End If

                If IsON(iniReadString("GENERAL", "ShowMulti", "True")) = True Then


                    ' The multi-player entry is shown only if player-count data appears loaded.
                    ' With more than four games, the first four are sampled and one non-empty
                    ' NPlayers is enough; with one to four, only game 1 is tested. Example: a
                    ' UBound of 3 checks just gamelistmemory(1), and a UBound of 0 adds nothing.
                    If UBound(gamelistmemory) > 4 Then

                        If (gamelistmemory(1).NPlayers <> "") Or (gamelistmemory(2).NPlayers <> "") Or (gamelistmemory(3).NPlayers <> "") Or (gamelistmemory(4).NPlayers <> "") Then
                            FilterCount = FilterCount + 1
                            gamelist(FilterCount).GameName = LangText.mamemultistart
                            gamelist(FilterCount).RomName = "MameMulti"
                            gamelist(FilterCount).GameInfo = "-|-MAMEMulti-|-"
                        End If
                    Else
                        If UBound(gamelistmemory) > 0 Then
                            If (gamelistmemory(1).NPlayers <> "") Then
                                FilterCount = FilterCount + 1
                                gamelist(FilterCount).GameName = LangText.mamemultistart
                                gamelist(FilterCount).RomName = "MameMulti"
                                gamelist(FilterCount).GameInfo = "-|-MAMEMulti-|-"
                            End If
                        End If
                    End If
                End If

                ' Play Last Game needs ShowLastGame, a remembered ROM, and either the game info
                ' page or service mode. The ROM must then still be found in the loaded list.
                If ShowLastGame = True And romname2 <> "" Then 'Don't show if not available
                    If ShowGameInfoPage = True Or ServiceMode = True Then  'Don't show if show games off
                        Dim GameIndex As Integer
                        Dim GameFound As Boolean
                        GameFound = False
                        ' Linear search for the last played ROM; an empty RomName marks the end of
                        ' the loaded list and stops the search. The stored name is lowercased
                        ' before comparing, while romname2 is compared as it is.
                        For GameIndex = 1 To UBound(gamelistmemory)
                            If gamelistmemory(GameIndex).RomName = "" Then Exit For
                            If LCase(gamelistmemory(GameIndex).RomName) = romname2 Then
                                GameFound = True
                                Exit For
                            End If
                        Next

                        ' GameIndex still points at the match because the loop was left with Exit
                        ' For, so CloneOf and Orientation come from the found game. RomName holds
                        ' the real ROM name here rather than a key.
                        If GameFound = True Then 'Don't show if game not availble
                            FilterCount = FilterCount + 1
                            gamelist(FilterCount).GameName = LangText.PlayLastGame
                            gamelist(FilterCount).RomName = romname2
                            gamelist(FilterCount).CloneOf = gamelistmemory(GameIndex).CloneOf
                            gamelist(FilterCount).Orientation = gamelistmemory(GameIndex).Orientation
                            gamelist(FilterCount).GameInfo = "-|-LASTGAME-|-"
                        End If
                    End If

                End If

                If ShowVector = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mamevectorstart
                    gamelist(FilterCount).RomName = "Vector"
                    gamelist(FilterCount).GameInfo = "-|-Vector-|-"
                End If

                If ShowHorizontal = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameHorizstart
                    gamelist(FilterCount).RomName = "HORIZONTAL"
                    gamelist(FilterCount).GameInfo = "-|-HORIZONTAL-|-"
                End If
                If ShowVertical = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameVertstart
                    gamelist(FilterCount).RomName = "VERTICAL"
                    gamelist(FilterCount).GameInfo = "-|-VERTICAL-|-"
                End If

                If ShowNeoGeo = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameneostart
                    gamelist(FilterCount).RomName = "NeoGeo"
                    gamelist(FilterCount).GameInfo = "-|-NeoGeo-|-"
                End If
                If ShowCPS = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mamecpsstart
                    gamelist(FilterCount).RomName = "CPS"
                    gamelist(FilterCount).GameInfo = "-|-CPS-|-"
                End If
                If ShowAtari = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameataristart
                    gamelist(FilterCount).RomName = "ATARI"
                    gamelist(FilterCount).GameInfo = "-|-ATARI-|-"
                End If


                If ShowLightgun = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mamegunstart
                    gamelist(FilterCount).RomName = "LIGHTGUN"
                    gamelist(FilterCount).GameInfo = "-|-GUN-|-"
                End If
                If ShowGolden = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mamegoldenstart
                    gamelist(FilterCount).RomName = "GOLDEN"
                    gamelist(FilterCount).GameInfo = "-|-GOLDEN-|-"
                End If
                ' Zinc is dropped when RotatePlus90 is on, and it also needs a path and an
                ' executable set. HideZinc can still hide it.
                If UseZinc = True And IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then
                    If ZincPath <> "" Then
                        If ZincEXE <> "" Then
                            If HideZinc = False Then
                                FilterCount = FilterCount + 1
                                gamelist(FilterCount).GameName = LangText.playstationstart
                                gamelist(FilterCount).RomName = "Zinc"
                                gamelist(FilterCount).GameInfo = "-|-Zinc-|-"
                            End If
                        End If
                    End If
                End If
                ' The Model 2 entry is skipped when ShowHorizVert is 2 or 3. Otherwise it needs
                ' ShowModel2, UseModel2, RotatePlus90 off and a path.
                If ShowHorizVert <> 2 And ShowHorizVert <> 3 Then
                    If ShowModel2 = True Then
                        If UseModel2 = True Then
                            If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then
                                If Model2Path <> "" Then
                                    FilterCount = FilterCount + 1
                                    gamelist(FilterCount).GameName = LangText.mamemodel2start
                                    gamelist(FilterCount).RomName = "SEGAMODEL2"
                                    gamelist(FilterCount).GameInfo = "-|-MODEL2-|-"
                                End If
                            End If
                        End If
                    End If
                End If
                ' The Update entry appears in service mode even if ShowUpdateOnStartPage is off,
                ' but never when MAME is disabled.
                If ShowUpdateOnStartPage = True Or ServiceMode = True Then
                    If DisableMAME = False Then
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.updatelist
                        gamelist(FilterCount).RomName = "Update"
                        gamelist(FilterCount).GameInfo = "-|-Update-|-"
                    End If
                End If

            End If
        End If

        'Most Played
        If Menu = 0 Then  'on all pages
            ' Most Played and Random are added only when Menu is 0, whether or not the page is
            ' flat. They need MAME or at least one configured emulator.
            If IsON(iniReadString("General", "ShowMostPlayed", "False")) = True Then
                If DisableMAME = False Or NumEmus <> 0 Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.MostPlayed
                    gamelist(FilterCount).RomName = "Most"
                    gamelist(FilterCount).GameInfo = "-|-Most-|-"
                End If
            End If
        End If
        'Random games
        If Menu = 0 Then
            If IsON(iniReadString("General", "ShowRandomGame", "False")) = True Then
                If DisableMAME = False Or NumEmus <> 0 Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.RandomGame
                    gamelist(FilterCount).RomName = "Random"
                    gamelist(FilterCount).GameInfo = "-|-Random-|-"
                End If
            End If
        End If

        ShowEmu = False

        ' ShowEmu is worked out on the flat page too, even though no EMUS gateway is added there,
        ' because the favorites test below uses it. On layered pages other than 0, it stays False.
        If flatstartpage = True Then

            If UseDaphne = True Then
                If DaphnePath <> "" Then
                    If DaphneExe <> "" Then
                        ShowEmu = True
                    End If
                End If
            End If
            If NumEmus > 0 Then
                ShowEmu = True
            End If

        Else

            If Menu = 0 Then
                If UseDaphne = True Then
                    If DaphnePath <> "" Then
                        If DaphneExe <> "" Then
                            ShowEmu = True
                        End If
                    End If
                End If

                ' With MAME moved off the top page, the emulator gateway must appear so the
                ' STARTMAME entry on menu 2 can be reached.
                If DisableMAME = False And NoMAMEOnStartPage = True Then
                    ShowEmu = True
                End If
                If NumEmus > 0 Then
                    ShowEmu = True
                End If

                If ShowEmu = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.StartEmu
                    gamelist(FilterCount).RomName = "EMUS"
                    gamelist(FilterCount).GameInfo = "-|-STARTEMU-|-"
                End If
            End If
        End If

        'Flatstartpage = True or Emu menu

        If flatstartpage = True Or Menu = 2 Then
            If Menu = 2 Then
                If DisableMAME = False Then
                    If NoMAMEOnStartPage = True Then
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.StartMAME
                        gamelist(FilterCount).RomName = "MAME"
                        gamelist(FilterCount).GameInfo = "-|-STARTMAME-|-"
                    End If
                End If
            End If
            ' Daphne needs both a path and an executable. On menu 2 it follows the moved MAME
            ' entry and comes before the numbered emulators.
            If UseDaphne = True Then 'daphne
                If DaphnePath <> "" Then
                    If DaphneExe <> "" Then
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.Laserstart
                        gamelist(FilterCount).RomName = "Daphne"
                        gamelist(FilterCount).GameInfo = "-|-Daphne-|-"
                    End If
                End If
            End If
            'emulators
            For n = 1 To 250
                ' Emulator slots 1 to 250 are scanned, so Emulators must be indexable up to 250.
                ' The slot number goes into Zinc so the selection code can find the emulator, and
                ' RomName carries the logo name, with gameextext as the fallback when none is set.
                If Emulators(n).Enabled = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).RomName = Emulators(n).StartPageLogo
                    If gamelist(FilterCount).RomName = "" Then gamelist(FilterCount).RomName = "gameextext"
                    gamelist(FilterCount).GameName = Emulators(n).StartPageName
                    gamelist(FilterCount).GameInfo = "-|-Emu-|-"
                    gamelist(FilterCount).Zinc = n
                End If
            Next
        End If


        'MAME favorites
        If flatstartpage = True Or Menu = 0 Then
            ' Favorites are offered on page 0 or the flat page whenever MAME or an emulator is in
            ' use. In service mode a Delete Favorites entry follows; it shares the MameFavor image
            ' and differs only by its DELETEFAV tag.
            If ShowEmu = True Or DisableMAME = False Then
                If EnableFavorites = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.mameafavstart
                    gamelist(FilterCount).RomName = "MameFavor"
                    gamelist(FilterCount).GameInfo = "-|-MAMEF-|-"
                    If ServiceMode = True Then 'Leave Delete Favs on in service mode.
                        FilterCount = FilterCount + 1
                        gamelist(FilterCount).GameName = LangText.DeleteFavs
                        gamelist(FilterCount).RomName = "MameFavor"
                        gamelist(FilterCount).GameInfo = "-|-DELETEFAV-|-"
                    End If
                End If
            End If
        End If

        ShowMedia = False

        If flatstartpage = False Then
            If Menu = 0 Then

                ' Media gateway test: the jukebox alone is enough, while karaoke, videos or the
                ' DVD disk count only when RotatePlus90 is off. Example: karaoke on, jukebox off
                ' and rotated gives False here, so the entry then depends on pictures or radio.
                If EnableJukeBox = True Or (((EnableKaraoke = True Or IsON(iniReadString("General", "ShowVideos", "False")) = True _
                Or IsON(iniReadString("dvd", "EnableDVDDisk", "False")) = True) _
                        And (IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False))) Then 'Don't show if not available
                    ShowMedia = True
                End If
                If PicturesEnabled = True Then
                    ShowMedia = True
                End If
                If IsON(iniReadString("Radio", "RadioEnabled", "false")) = True Then
                    ShowMedia = True '05/mar/2008
                End If
                If ShowMedia = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.StartMedia
                    gamelist(FilterCount).RomName = "Media"
                    gamelist(FilterCount).GameInfo = "-|-STARTMEDIA-|-"
                End If

                If IsON(iniReadString("DVD", "EnableDVD", "false")) = True Then 'don't show play DVD (something is missing about loading the window
                End If

            End If
        End If

        'Flatstartpage = True or Media menu

        If flatstartpage = True Or Menu = 3 Then
            ' The media page repeats the gateway conditions item by item. Karaoke, videos, DVD
            ' disk and DVD are skipped when rotated; jukebox, pictures and radio are not.
            If EnableJukeBox = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.JukeStart
                gamelist(FilterCount).RomName = "Jukebox"
                gamelist(FilterCount).GameInfo = "-|-Jukebox-|-"
            End If
            If EnableKaraoke = True Then
                If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then   'Don't show if turned 90 to front of machine
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.KaraokeStart
                    gamelist(FilterCount).RomName = "Karaoke"
                    gamelist(FilterCount).GameInfo = "-|-Karaoke-|-"
                End If
            End If
            'Videos
            If IsON(iniReadString("General", "ShowVideos", "False")) = True Then
                If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then   'Don't show if turned 90 to front of machine
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameInfo = "-|-VIDEO-|-"
                    gamelist(FilterCount).RomName = "Video"
                    gamelist(FilterCount).GameName = LangText.videostart
                End If
            End If

            'DVD's'
            If IsON(iniReadString("dvd", "EnableDVDDisk", "False")) Then
                If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then 'start play dvd on disk
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameInfo = "-|-DVDDISK-|-"
                    gamelist(FilterCount).RomName = "DVDDISK"
                    gamelist(FilterCount).GameName = LangText.DVDOnDiskStart
                End If
            End If
            'pictures desktop
            If PicturesEnabled = True Then '
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameInfo = "-|-Pictures-|-"
                gamelist(FilterCount).RomName = "Pictures"
                gamelist(FilterCount).GameName = LangText.Pictures
            End If

            'RADIO
            If IsON(iniReadString("Radio", "RadioEnabled", "false")) = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameInfo = "-|-Radio-|-"
                gamelist(FilterCount).RomName = "Radio"
                gamelist(FilterCount).GameName = LangText.Radio
            End If

            If IsON(iniReadString("DVD", "EnableDVD", "false")) = True Then
                If IsON(iniReadString("GENERAL", "RotatePlus90", "False")) = False Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameInfo = "-|-DVD-|-"
                    gamelist(FilterCount).RomName = "DVD"
                    gamelist(FilterCount).GameName = LangText.PlayDVD
                End If
            End If

        End If

        'Desktop

        ReDim Filters(200)
        FilterIndex = 1
        ' ShowApps starts False, and any one enabled source below turns it on. It only gates the
        ' APPS gateway on page 0.
        ShowApps = False
        If flatstartpage = False Then
            If Menu = 0 Then
                'screen saver
                If EnableStartScreenSaver = True Then
                    ShowApps = True
                End If
                'theme picker
                If EnableThemePicker = True Then
                    ShowApps = True
                End If
                'External APPS
                If IsON(iniReadString("ExternalApplications", "Enabled_99", "False")) = True Then
                    ShowApps = True
                End If

                ' Slots 1 to 250 are probed here, the same slots the Apps page below lists, and
                ' slot 99 needs just its Enabled flag.
                For n = 1 To 250
                    ' Str puts a leading space before a positive number, so it is removed to build
                    ' keys such as Enabled_7. An external application counts only when Enabled is
                    ' on and Name, Path and CMD are all non-empty.
                    If IsON(iniReadString("ExternalApplications", "Enabled_" & Replace(Str(n), " ", ""), "False")) = True Then
                        If iniReadString("ExternalApplications", "Name_" & Replace(Str(n), " ", ""), "") <> "" Then
                            If iniReadString("ExternalApplications", "Path_" & Replace(Str(n), " ", ""), "") <> "" Then
                                If iniReadString("ExternalApplications", "CMD_" & Replace(Str(n), " ", ""), "") <> "" Then
                                    ShowApps = True
                                End If
                            End If
                        End If
                    End If
                Next n

                'HTML Applications
                If UseHTMLApps = True Then
                    ' HTML applications work the same way: slots 1 to 90 are tested here, as
                    ' the Apps page lists slots 1 to 90.
                    For n = 1 To 90
                        If IsON(iniReadString("HTMLApplications", "Enabled_" & Replace(Str(n), " ", ""), "False")) = True Then
                            If iniReadString("HTMLApplications", "Name_" & Replace(Str(n), " ", ""), "") <> "" Then
                                ShowApps = True
                            End If
                        End If
                    Next n
                End If


                If ShowApps = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.Startapps
                    gamelist(FilterCount).RomName = "APPS"
                    gamelist(FilterCount).GameInfo = "-|-STARTAPPS-|-"
                End If

            End If

        End If

        'Desktop or Apps page
        If flatstartpage = True Or Menu = 4 Then


            'External APPS
            For n = 1 To 250
                ' This uses the same four-key test as the gateway above, so each slot that made
                ' the APPS entry appear is listed here. Several gamelist fields are reused for
                ' application data: Category holds the command, Year the path, Recommended the
                ' ShowDesktop value, Manufacturer the MapKeys value and Zinc the slot number.
                If IsON(iniReadString("ExternalApplications", "Enabled_" & Replace(Str(n), " ", ""), "False")) = True Then
                    If iniReadString("ExternalApplications", "Name_" & Replace(Str(n), " ", ""), "") <> "" Then
                        If iniReadString("ExternalApplications", "Path_" & Replace(Str(n), " ", ""), "") <> "" Then
                            If iniReadString("ExternalApplications", "CMD_" & Replace(Str(n), " ", ""), "") <> "" Then

                                FilterCount = FilterCount + 1
                                gamelist(FilterCount).RomName = iniReadString("ExternalApplications", "Snap_" & Replace(Str(n), " ", ""), "")
                                If gamelist(FilterCount).RomName = "" Then gamelist(FilterCount).RomName = "gameextext"
                                gamelist(FilterCount).GameName = iniReadString("ExternalApplications", "Name_" & Replace(Str(n), " ", ""), "")
                                gamelist(FilterCount).Category = iniReadString("ExternalApplications", "cmd_" & Replace(Str(n), " ", ""), "")
                                ' The path is lowercased before the [apppath] token is replaced,
                                ' so the token matches in any case; the startup path itself keeps
                                ' its case. Example: "[AppPath]\Tools\X.exe" becomes StartupPath &
                                ' "\tools\x.exe".
                                gamelist(FilterCount).Year = Replace(LCase(iniReadString("ExternalApplications", "Path_" & Replace(Str(n), " ", ""), "")), "[apppath]", Application.StartupPath)
                                gamelist(FilterCount).Recommended = iniReadString("ExternalApplications", "ShowDesktop_" & Replace(Str(n), " ", ""), "")
                                gamelist(FilterCount).GameInfo = "-|-App-|-"
                                gamelist(FilterCount).Manufacturer = iniReadString("ExternalApplications", "MapKeys_" & Replace(Str(n), " ", ""), "")
                                gamelist(FilterCount).Zinc = n
                            End If
                        End If
                    End If
                End If
            Next n

            'Extra External Programs
            If EnableThemePicker = True Then
                ' Theme picker and screen saver come after the external applications and before
                ' the HTML applications on this page. They take part in the gateway decision
                ' through the ShowApps tests above.
                FilterCount = FilterCount + 1
                gamelist(FilterCount).RomName = "themes"
                gamelist(FilterCount).GameName = LangText.ThemePickerStart
                gamelist(FilterCount).GameInfo = "-|-THEMEPICKER-|-"
            End If

            If EnableStartScreenSaver = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).RomName = "RalveRixText"
                gamelist(FilterCount).GameName = LangText.StartScreenSaver
                gamelist(FilterCount).GameInfo = "-|-SCREENIE-|-"
            End If

            If UseHTMLApps = True Then
                For n = 1 To 90
                    ' Listing an HTML application also writes its MouseEmu flag and URL into
                    ' HTMLApps(n), so those values are only refreshed when the Apps page or the
                    ' flat page is built. Zinc keeps the slot number n and Recommended the URL.
                    If IsON(iniReadString("HTMLApplications", "Enabled_" & Replace(Str(n), " ", ""), "False")) = True Then
                        If iniReadString("HTMLApplications", "Name_" & Replace(Str(n), " ", ""), "") <> "" Then
                            FilterCount = FilterCount + 1
                            gamelist(FilterCount).RomName = iniReadString("HTMLApplications", "Logo_" & Replace(Str(n), " ", ""), "")
                            If gamelist(FilterCount).RomName = "" Then gamelist(FilterCount).RomName = "gameextext"
                            gamelist(FilterCount).GameName = iniReadString("HTMLApplications", "Name_" & Replace(Str(n), " ", ""), "")
                            gamelist(FilterCount).Recommended = iniReadString("HTMLApplications", "URL_" & Replace(Str(n), " ", ""), "")
                            HTMLApps(n).MouseEmu = IsON(iniReadString("HTMLApplications", "MouseEmu_" & Replace(Str(n), " ", ""), "False"))
                            HTMLApps(n).URL = gamelist(FilterCount).Recommended
                            gamelist(FilterCount).GameInfo = "-|-HTML-|-"
                            gamelist(FilterCount).Zinc = n
                        End If
                    End If
                Next n

            End If

        End If

        'NEWS
        If Menu = 0 Or flatstartpage = True Then
            ' News is on by default, because a missing News/Enabled key reads as True.
            If IsON(iniReadString("News", "Enabled", "True")) = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.News
                gamelist(FilterCount).RomName = "NEWS"
                gamelist(FilterCount).GameInfo = "-|-NEWS-|-"
            End If
        End If

        'LOG OFF: STAND BY: SHUTDOWN : RESTART : EXIT

        If flatstartpage = False Then
            If Menu = 0 Then
                ' HideStandBy is part of this test, so a machine where only standby is allowed
                ' still gets the Control entry, and Menu 5 lists standby.
                If DisableExit = False Or HideRestart = False Or HideShutDown = False Or HideLogOff = False Or HideStandBy = False Or ServiceMode = True Then
                    FilterCount = FilterCount + 1
                    gamelist(FilterCount).GameName = LangText.StartControl
                    gamelist(FilterCount).RomName = "CONTROL"
                    gamelist(FilterCount).GameInfo = "-|-STARTCONTROL-|-"
                End If
            End If
        End If

        ' On the flat page a blank entry with RomName ||TEXT|| and no GameInfo tag goes before the
        ' exit and power items. It uses the same condition as the Control gateway.
        If flatstartpage = True Then
            If DisableExit = False Or HideRestart = False Or HideShutDown = False Or HideLogOff = False Or HideStandBy = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = " "
                gamelist(FilterCount).RomName = "||TEXT||"
            End If
        End If


        If flatstartpage = True Or Menu = 5 Then
            ' Each exit or power item has its own hide switch, and service mode shows all five
            ' regardless. Restart and Shut Down are told apart by their GameInfo tag.
            If DisableExit = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.ExitApp
                gamelist(FilterCount).RomName = "Exit"
                gamelist(FilterCount).GameInfo = "-|-Exit-|-"
            End If
            If HideLogOff = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.logoff
                gamelist(FilterCount).RomName = "LogOff"
                gamelist(FilterCount).GameInfo = "-|-LogOff-|-"
            End If
            If HideStandBy = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.standby
                gamelist(FilterCount).RomName = "Suspend"
                gamelist(FilterCount).GameInfo = "-|-Suspend-|-"
            End If
            If HideShutDown = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.shutdown
                gamelist(FilterCount).RomName = "ShutDown"
                gamelist(FilterCount).GameInfo = "-|-Shutdown-|-"
            End If
            If HideRestart = False Or ServiceMode = True Then
                FilterCount = FilterCount + 1
                gamelist(FilterCount).GameName = LangText.Restart
                gamelist(FilterCount).RomName = "Shutdown"
                gamelist(FilterCount).GameInfo = "-|-Restart-|-"
            End If
        End If

        ' maxgames equals the number of entries just written, counted from slot 1.
        maxgames = FilterCount
        HorizMenuSelected = 2 'Needs to be 2 not zero



    End Sub

End Class
