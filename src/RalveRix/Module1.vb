' Keeps the shared state of a game and media front end together with helper routines that act on
' it. Public fields hold settings, paths, list positions, input and animation state, and
' fixed-size arrays such as gamelist, Emulators and GameListTypes, which code anywhere in the
' project reads and writes directly. The helpers append timestamped lines to log files, search
' folders recursively, turn a music folder into PlayList and a playlist file, strip punctuation
' from names, guess matching file names and fill the GameListTypes flag table. Every flag in that
' table stays False until SetMenuTypes sets it, so it must run before the flags are read.
Imports RalveRix.RalveRix
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO
Imports System
Imports System.Net.Sockets
Imports System.Diagnostics
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound
Imports System.Windows.Forms
Namespace Global.RalveRix
''' <summary>
''' As a VB Module, every member is shared and reachable without qualification anywhere in the
''' namespace, so one copy of each field serves the whole program; the module takes no locks, so
''' code on any thread sees and changes the same values.
''' </summary>
Public Module Module1

    ''' <summary>
    ''' Fields declared without an initializer start at their type default: False for Boolean, 0 for
    ''' numbers, Nothing for String and array fields, and an all-default value for Structure fields
    ''' such as DialogBox or anibak.
    ''' </summary>
    Public Karaoke1click As Boolean
    Public ChanOutPutPos As Rectangle
    Public ShowDateTime As Boolean
    Public ShowButtons As Boolean
    Public FontColour As Integer
    Public OutlineColour As Integer
    Public startsnapy As Integer
    Public FontMultiply As Double
    ''' <summary>
    ''' Flags and action codes for the Win32 SystemParametersInfo call: the SPIF values are bit
    ''' flags that can be combined (1 Or 2 = 3 writes the setting to the user profile and broadcasts
    ''' the change), while each SPI value picks one setting to get or set: the screen saver timeout,
    ''' whether the screen saver is active, or the desktop wallpaper.
    ''' </summary>
    Public Const SPIF_SENDWININICHANGE As Integer = 2
    Public Const SPIF_UPDATEINIFILE As Integer = 1
    Public Const SPI_GETSCREENSAVETIMEOUT As Integer = 14
    Public Const SPI_SETSCREENSAVETIMEOUT As Integer = 15
    Public Const SPI_GETSCREENSAVEACTIVE As Integer = 16
    Public Const SPI_SETSCREENSAVEACTIVE As Integer = 17
    Public Const SPI_SETDESKWALLPAPER As Integer = 20
    Public SnapBestMatch As Boolean
    Public Wallpaper As String
    Public TileWallpaper As String
    Public ambpos As Long
    Public ExcludedMAMERoms As String
    Public DialogBox As DialogStructure
    Public CreateVideos As Boolean
    Public TransitionType As Integer
    Public JoyDevice As String
    ''' <summary>
    ''' Animated background state; SetMenuTypes seeds its directions and step sizes.
    ''' </summary>
    Public anibak As AnimateBak
    Public CustomKeyboardInput As CustomInput
    Public CustomJoyInput As CustomInput
    Public generalcount As Integer
    Public MediaCenterMode As Integer
    Public newscachehour As Integer
    Public User As String
    Public IsV2Theme As Boolean
    Public ThemePositions As ThemePosition
    Public ThreadRotatedPlus90 As Boolean
    Public SpeakOutRect As Rectangle
    Public VideoMediaType As String
    Public SnapDelayGreater As Double
    Public flatstartpage As Boolean
    Public PlayVideoFileGlobal As Boolean
    Public picrect As Rectangle
    Public SlideDuration As Integer
    ''' <summary>
    ''' Dynamic array left as Nothing until some code assigns or ReDims it, so UBound or For Each on
    ''' it before then throws; RomPaths behaves the same way.
    ''' </summary>
    Public DoNotFilterROMS() As String
    Public TitleFont As String
    Public countfps As Integer
    Public romname2 As String
    Public LCDText As LCD
    Public JukeStatus As Integer
    Public prevgamemenuscale As Double
    Public prevprevgamemenuscale As Double
    Public MAMEKeys As StructMAMEKEYS
    Public pictdiffy As Integer
    Public picdiffx As Integer
    Public CPEnabled As Boolean
    Public CPPath As String
    Public curBak As BakSelected
    Public PicturesAlphaBlend As Boolean
    Public PicturesEnabled As Boolean
    Public PicturePath As String
    Public CurPicturePath As String
    Public UseHTMLApps As Boolean
    Public AltConfig As String
    Public alpha As Byte
    Public OldVideoAspect As Integer
    Public CurHTML As Integer
    Public HideCreateSnaps As Boolean
    Public SongFile As String
    Public CreateImageOnThread As Boolean
    Public ICONPath As String
    Public Art_FILE As String
    Public Art_PATH As String
    Public Art_Album As String
    Public Art_ArtistAlbum As String
    Public Art_Artist As String
    Public MouseEmu As Boolean
    Public skipsnaps As Boolean
    Public SnapPause As Integer
    Public EmulatorOld As Integer
    Public CurEmulator As Integer
    Public Songchange As Integer
    Public EnableJukeBox As Boolean
    Public ZincEXE As String
    Public ZincPath As String
    Public ZincOptions As String
    Public UseZinc As Boolean
    Public ROMName As String
    Public AllowImperfect As Boolean
    Public NoWaitVsync As Boolean
    Public SleepWait As Integer
    Public HistoryLocation As String
    Public InfoLocation As String
    Public ShowGameInfoPage As Boolean
    Public OrigShowGameInfoPage As Boolean
    Public marqueepath As String
    Public StartWait As Boolean
    Public MenuCenter As Integer
    Public MenuRectX As Integer
    Public MenuRectY As Integer
    Public MenuRectWidth As Integer
    Public MenuRectHeight As Integer
    Public OldSpecialFilter As String
    Public AVISnapPath As String
    Public LangText As LanguageText
    Public dsnapoldgame As Integer
    Public daphnesnap As String
    Public DaphneFlyer As String
    Public DaphneCabinet As String
    Public DaphneTitle As String
    Public DaphneMarquee As String
    Public DaphnePanel As String
    Public UseDaphne As Boolean
    Public DaphneOptions As String
    Public DaphneExe As String
    Public DaphnePath As String
    Public EnableFavorites As Boolean
    Public HideShutDown As Boolean
    Public HideRestart As Boolean
    Public HideUpdateList As Boolean
    Public DisableExit As Boolean
    Public VideoAspect As Integer
    Public AlphaBlendVideos As Boolean
    ''' <summary>
    ''' Bit flags for the Win32 mouse_event call; each is a distinct power of two, so a press and a
    ''' release can be combined, for example LEFTDOWN Or LEFTUP = 6 sends a full left click, and
    ''' ABSOLUTE marks the coordinates as absolute rather than relative.
    ''' </summary>
    Public Const MOUSEEVENTF_MOVE As Integer = 1
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Public Const MOUSEEVENTF_LEFTUP As Integer = 4
    Public Const MOUSEEVENTF_RIGHTDOWN As Integer = 8
    Public Const MOUSEEVENTF_RIGHTUP As Integer = 16
    Public Const MOUSEEVENTF_MIDDLEDOWN As Integer = 32
    Public Const MOUSEEVENTF_MIDDLEUP As Integer = 64
    Public Const MOUSEEVENTF_WHEEL As Integer = 2048
    Public Const MOUSEEVENTF_ABSOLUTE As Integer = 32768
    Public GameRectY As Integer
    Public GameRectWidth As Integer
    Public VerifyRoms As Boolean
    Public MusicVolume As Integer
    Public DisplayBakSnap As Boolean
    Public joyprevused As Boolean
    Public keyprevused As Boolean
    Public remoteprevused As Boolean
    Public snapfilename As String
    Public origwidthscreen As Integer
    Public origheightscreen As Integer
    Public insx As Integer
    Public ins As Integer
    Public Use16BitColour As Boolean
    Public EnableStartScreenSaver As Boolean
    Public oldselectedgame As Integer
    Public OutlineFonts As Boolean
    Public gameselected As Boolean
    Public MameOptions As String
    Public RomPaths() As String
    Public AVIAudio As Boolean
    Public mamepath As String
    Public mameexe As String
    Public rompath As String
    Public catverpath As String
    Public nplayerslocation As String
    Public EnableStartPAge As Boolean
    Public NoAdult As Boolean
    Public NoClones As Boolean
    Public snappath As String
    Public flyerpath As String
    Public cabinetpath As String
    Public DisplayTitle As Boolean
    Public UseLargeFonts As Boolean
    Public resx As Integer
    Public resy As Integer
    Public gamesfilter As String
    Public titletext As String
    Public BotGlistY As Integer
    Public hsc As Double
    Public oldoldgamelist As Integer
    Public MyDC As IntPtr
    Public MyDraw As Graphics
    Public CursorShowTimerCount As Integer
    Public maxgames As Integer
    Public OldMousePosx As Integer
    Public OldMousePosY As Integer
    Public MousePosX As Integer
    Public MousePosy As Integer
    Public srcrect4 As Rectangle
    Public desrect4 As Rectangle
    Public GameFont As String
    Public currentmenuitemrect As Rectangle
    Public showstartpagefirst As Boolean
    Public oldalbum As String
    Public SpecialFilter As String
    Public DownloadArt As Boolean
    Public ShowCPS As Boolean
    Public ShowAtari As Boolean
    Public ShowLightgun As Boolean
    Public ShowGolden As Boolean
    Public plusw As Integer
    Public tmpgamelist As MameGameList
    Public OnlyWorking As Boolean
    Public HideStandBy As Boolean
    Public OnlyRoms As Boolean
    Public GameFilter As String
    Public TitlePath As String
    Public PanelPath As String
    Public gameovermouseold As Integer
    Public oldupdownover As Integer
    Public timeformouse As Boolean
    Public AntiAliasFonts As Boolean
    Public HideOSProcessID As Integer
    Public DisplayBackgroundImage As Boolean
    Public KeyPressStatusActual As String
    Public DisplayOnSecondary As Boolean
    Public UseAdvanceMAME As Boolean
    Public AdvanceMAMEEXE As String
    Public AdvanceMAMEPath As String
    Public CurFavorite As Integer
    Public NoGameInfo As Boolean
    Public MusicPlayListFile As String
    Public MusicPlayListFile2 As String
    Public currentsong As Integer
    Public SnapBrightness As Integer
    Public curvol As Integer
    Public CountNoScreenshots As Integer
    Public CatFilter As String
    Public ManuFilter As String
    Public YearFilter As String
    ''' <summary>
    ''' SetWindowPos flags; being Private, they are only visible inside this module.
    ''' </summary>
    Private Const SWP_HIDEWINDOW As Integer = 128
    Private Const SWP_SHOWWINDOW As Integer = 64
    Public Const SW_MINIMIZE As Integer = 6
    Public AdvEmuConfig As AdvancedEMUConfigs
    Public tickDifference As Integer
    Public PrevKeyJoy As GamePadControlExit
    ''' <summary>
    ''' Flag for the Win32 keybd_event call: without it the call reports a key press, with it a key
    ''' release, so a full key stroke takes two calls.
    ''' </summary>
    Public Const KEYEVENTF_KEYUP As Integer = 2
    ''' <summary>
    ''' Win32 virtual-key codes; the letter and digit keys use their ASCII upper-case values, for
    ''' example VK_A = 65, VK_V = 86 and VK_1 = 49.
    ''' </summary>
    Private Const VK_TAB As Integer = 9
    Private Const VK_RETURN As Integer = 13
    Public Const VK_LEFT As Integer = 37
    Public Const VK_RIGHT As Integer = 39
    Public Const VK_UP As Integer = 38
    Public Const VK_DOWN As Integer = 40
    Public Const VK_P As Integer = 112
    Private Const VK_V As Integer = 86
    Public DoRedrawCount As Integer
    Public DoRedrawMax As Integer
    Public OldCurrentMenuItem As Integer
    Public Const VK_BROWSER_BACK As Integer = 166
    Public Const VK_ESCAPE As Integer = 27
    Public Const VK_BACK As Integer = 8
    Public Const VK_CONTROL As Integer = 17
    Public Const VK_MENU As Integer = 18
    Public Const VK_9 As Integer = 57
    Public Const VK_1 As Integer = 49
    Public Const VK_H As Integer = 72
    Public Const VK_L As Integer = 76
    Public InGameVK As Integer
    ''' <summary>
    ''' VK_PLAY matches the Win32 play key code (0xFA = 250); VK_LBUTTON and VK_RBUTTON are the
    ''' codes that key-state calls use for the mouse buttons.
    ''' </summary>
    Public Const VK_PLAY As Integer = 250
    Public Const VK_LBUTTON As Integer = 1
    Public Const VK_RBUTTON As Integer = 2
    Public Const VK_A As Integer = 65
    Public Const VK_S As Integer = 83
    ''' <summary>
    ''' Virtual-key codes of the dedicated media keys.
    ''' </summary>
    Public Const VK_MEDIA_NEXT_TRACK As Integer = 176
    Public Const VK_MEDIA_PREV_TRACK As Integer = 177
    Public Const VK_MEDIA_STOP As Integer = 178
    Public Const VK_MEDIA_PLAY_PAUSE As Integer = 179
    ''' <summary>
    ''' A WM_APPCOMMAND message carries its command in the high word of lParam, so an APPCOMMAND
    ''' value below is shifted left 16 bits when sent, for example 14 becomes 917504; posting to
    ''' HWND_BROADCAST (0xFFFF) delivers it to every top-level window.
    ''' </summary>
    Public Const WM_APPCOMMAND As Integer = 793
    Public Const HWND_BROADCAST As Integer = 65535
    Public Const APPCOMMAND_MEDIA_NEXTTRACK As Integer = 11
    Public Const APPCOMMAND_MEDIA_PREVIOUSTRACK As Integer = 12
    Public Const APPCOMMAND_MEDIA_STOP As Integer = 13
    Public Const APPCOMMAND_MEDIA_PLAY_PAUSE As Integer = 14
    Public Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Sized to MAX_PATH through VBFixedString; the attribute only affects marshaling and VB file
    ''' I/O, so plain assignment neither pads nor cuts the string.
    ''' </summary>
    <VBFixedString(260)> Public strFolder As String
    Public AutoUpdateCurrentDay As Integer
    Public numplayers As Integer
    Public altleft As String
    Public altright As String
    Public altup As String
    Public altdown As String
    Public button1 As String
    Public button2 As String
    Public button3 As String
    Public button4 As String
    Public button5 As String
    Public button6 As String
    Public minutesrunning As Integer
    Public gamelisttype69 As Integer
    Public UsingArcadeVGA As Boolean
    Public StretchResToX As Integer
    Public StretchResToy As Integer
    Public TryToStretchto256 As Boolean
    Public UseSharp As Boolean
    Public VectorResX As Integer
    Public VectorResY As Integer
    Public GameListTextX As Integer
    Public isoverbut As Integer
    Public oldisoverbut As Integer
    Public isoverleftbut As Integer
    Public oldisoverleftbut As Integer
    Public MouseIsDown As Boolean
    Public playedselect As Boolean
    Public KeyPressStatus As String
    Public playedselect2 As Boolean
    Public timeforpress As Integer
    Public OrigNag As Boolean
    Public BakBakSnapName As String
    Public EnableKaraoke As Boolean
    ''' <summary>
    ''' Cursor position in the POINTAPI layout.
    ''' </summary>
    Public MousePos As POINTAPI


    ''' <summary>
    ''' From here on fields carry initializers, which run in declaration order when the module is
    ''' first used; a screen of 800 by 600 is assumed until other code sets the real size.
    ''' </summary>
    Public heightScreen As Integer = 600
    Public widthScreen As Integer = 800
    Public DoingUpdate As Boolean = False
    Public OldGameListTypeDone As Boolean = False
    Public DoAlphaAni As Boolean = True
    Public KaraokeLoaded As Boolean = False
    ''' <summary>
    ''' VB array bounds are inclusive, so (4) gives five slots indexed 0 to 4; the same holds for
    ''' every fixed array below.
    ''' </summary>
    Public HorizPosis(4) As Integer
    Public RotatedPlus90 As Boolean = False
    Public RotatedFlip As Boolean = False
    Public NoMAMEOnStartPage As Boolean = False
    Public UseModel2 As Boolean = False
    Public ShowModel2 As Boolean = False
    Public Model2Path As String = ""
    Public Model2Exe As String = "m2launcher.exe"

    ''' <summary>
    ''' One registry helper instance, created with the module and shared by every caller.
    ''' </summary>
    Public reg As New CRegistry()
    Public HideDesktop As Boolean = True
    Public doneonce As Boolean = False
    Public LastMouseIsDown As Boolean = False
    Public heightscreenextra As Integer = 0
    Public FontSizingExtra As Integer = 0
    Public AmbMP3 As Integer = 0
    ''' <summary>
    ''' Declared with a single slot (index 0); holding more takes a ReDim.
    ''' </summary>
    Public PublicBytes(0) As Byte
    Public DisableRemoveGame As Boolean = False
    Public NoWMP As Boolean = True
    Public Nag As Boolean = True
    Public HideZinc As Boolean = False
    Public advancedGfx As Boolean = False
    Public NoBuffering As Boolean = False
    Public EnableCustomKeybInput As Boolean = True
    Public EnableCustomJoyInput As Boolean = True
    Public DisableEscape As Boolean = False
    Public dosuspend As Integer = 0
    Public ReusedInt As Integer = 0
    Public XMLFeedStrings(100) As String
    Public EmuDaphFavs(120) As EmuDaphFav
    Public ControlTypes(300) As ControlType
    Public StandAloneDVD As Boolean = False
    Public TimeFormat As Boolean = True
    Public newsfeedscached As Boolean = False
    Public dontswitchres As Boolean = False
    Public CheckedforUpdate As Boolean = False
    Public UseWeb As Boolean = False
    Public DoAutoUpdate As Boolean = False
    Public DoAutoUpdateAsk As Boolean = False
    Public AutoUpdateDialogShown As Boolean = False
    Public ExitWithError As Boolean = False
    Public DisplayTitleText As Boolean = True
    Public hidselected As Integer = 0
    Public CheckEhShell As Boolean = True
    ''' <summary>
    ''' Flag table indexed directly by list-type number, 1101 entries (0 to 1100); SetMenuTypes
    ''' fills the fixed flags, and any type number above 1100 throws IndexOutOfRangeException.
    ''' </summary>
    Public GameListTypes(1100) As GameListTypesInfo
    Public needtoreloadplaylists As Boolean = False
    Public DVDAtMenu As Integer = 0
    Public ReachedEnd As Boolean = False
    Public VideoMediaPlaying As Boolean = True
    Public VideoNeedRefresh As Boolean = False
    Public SnapDelay As Integer = 1
    Public JukeBoxLoaded As Boolean = True
    Public ServiceMode As Boolean = False
    Public servicepass(5) As String
    Public curservicepass As Integer = 0
    Public CurrentStation As String = ""
    Public CurrentStationURL As String = ""

    ''' <summary>
    ''' Element type of ControlTypes, which has 301 slots (0 to 300).
    ''' </summary>
    Public Structure ControlType
        Dim ControlNumber As Integer
        Dim ControlName As String
        Dim ControlsINIMatch As String
        Dim ControlsINICode As String
    End Structure


    '######################
    Public Structure GameExtenderThreadInfo
        Dim GameListType As Integer
        Dim CurEmulator As Integer
        Dim GameInfoSelected As MameGameList
        Dim GameInfoTemp As MameGameList
        Dim language As LanguageText
        Dim lcdtext As LCD
        Dim imageselected As String
        Dim otherimage1 As String
        Dim otherimage2 As String
        Dim otherimage3 As String
        Dim otherimage4 As String
        Dim otherimage5 As String
        Dim otherimage6 As String
        Dim StatusLaunched As Boolean
        Dim DoExit As Boolean
    End Structure

    ''' <summary>
    ''' Holds a position plus a size (x, y, width, height), unlike the Win32 RECT layout of four
    ''' edges, which Rectx follows; the two are not interchangeable when passed to the API.
    ''' </summary>
    Public Structure RECT
        Dim x As Integer
        Dim y As Integer
        Dim width As Integer
        Dim height As Integer
    End Structure


    ''' <summary>
    ''' One saved browsing position: list type, selection and top row for the name, category,
    ''' manufacturer and year lists, the active filters, the ROM name and the emulator. The backs
    ''' array holds 21 of them, and countbacks starts at 1.
    ''' </summary>
    Public Structure BackCMD
        Dim GameListType As Integer
        Dim NameSelectedGame As Integer
        Dim NameListTop As Integer
        Dim SelectedGame As Integer
        Dim ListTop As Integer
        Dim CatSelectedGame As Integer
        Dim CatListTop As Integer
        Dim ManuSelectedGame As Integer
        Dim ManuListTop As Integer
        Dim YearSelectedGame As Integer
        Dim YearListTop As Integer
        Dim YearFilter As String
        Dim ManuFilter As String
        Dim CatFilter As String
        Dim RomName As String
        Dim GameInfo As String
        Dim GameInfoTop As String
        Dim SpecialFilter As String
        Dim Emulator As Integer
    End Structure

    ''' <summary>
    ''' Text fields for a character display, all strings; LCDText holds the current values and each
    ''' GameExtenderThreadInfo carries its own copy.
    ''' </summary>
    Public Structure LCD
        Dim PageStatus As String
        Dim Item As String
        Dim SongMovie As String
        Dim fps As String
        Dim CPU As String
        Dim Artist As String
        Dim Album As String
        Dim Controls As String
    End Structure

    ''' <summary>
    ''' Element of EmuDaphFavs (121 slots), pairing an emulator number with its name.
    ''' </summary>
    Public Structure EmuDaphFav
        Dim Emunum As Integer
        Dim EmuName As String
    End Structure

    Public DVDInitialised As Boolean = False
    Public EnableJoystick As Boolean = False
    Public GlobalStartMenu As Integer = 0
    Public NumEmus As Integer = 0
    ''' <summary>
    ''' Starts with one slot, so it has to be ReDimmed before it can hold a real list.
    ''' </summary>
    Public DVDCacheList(0) As MameGameList
    Public NeedToSaveList As Boolean = False
    Public EnableAlphaPage As Boolean = False
    Public BackgroundVideos(8) As BackVideos
    Public CMDUpdate As Boolean = False
    Public ShowOriginal As Boolean = False
    Public ShowAdult As Boolean = False
    Public NoMahjong As Boolean = False
    Public bestclone As Boolean = False
    Public LoadPlayListThread As Boolean = False
    Public TickFPS As Integer = 0
    Public DisableMouse As Boolean = False
    Public ShowLastGame As Boolean = False
    Public ShufflePlayLists As Boolean = False
    Public ShowWindowControls As Boolean = True
    Public createddraw As Boolean = False
    Public soundplaying As Boolean = True
    Public EnableMediaControls As Boolean = True
    Public dodrawback As Boolean = False
    ''' <summary>
    ''' 2001 playlist name slots.
    ''' </summary>
    Public WMPPlaylists(2000) As String
    Public picdiffy As Integer = 0
    Public Windowed As Boolean = True
    Public RestoreListPositions As Boolean = False
    Public quickstart As Boolean = False
    Public UsingTheme As Boolean = False
    ''' <summary>
    ''' Starts at notselected (1000), which differs from every page value 0 to 7 in BakSelected, so
    ''' a first comparison with a real page never matches.
    ''' </summary>
    Public oldBak As BakSelected = BakSelected.notselected
    Public showlistnumbers As Boolean = True
    Public HideToolbar As Integer = 0
    ''' <summary>
    ''' Relative theme media path; it begins and ends with a backslash so it can be appended
    ''' straight after a base folder and have a file name appended after it.
    ''' </summary>
    Public themedir As String = "\themes\Default - Default\MEDIA\"
    Public DisableMAME As Boolean = False
    Public HideLogOff As Boolean = False
    Public currentplaylist(1) As MediaPlayList
    Public LastMouseWheel As Boolean = False
    Public CurrentTracks(1) As MediaPlayList
    Public JukeBoxRan As Boolean = False
    Public isMNG As Boolean = False
    ''' <summary>
    ''' One ArrayList instance created with the module and shared by all callers.
    ''' </summary>
    Public SplitGameText2 As New ArrayList()
    Public FontSizeExtra As Integer = 0
    Public AttractModeAudio As Integer = 2
    Public MAMEAudioMode As Integer = 2
    Public StartWaitCMD As String = ""
    Public min As Boolean = False
    Public RunningGame As Boolean = False
    Public SnapIsAVI As Boolean = False
    Public favarr(4000) As String
    Public DialogTextWhite As Boolean = False
    Public SoundOn As Boolean = True
    Public ShowUpdateOnStartPage As Boolean = False
    Public VidStopped As Boolean = False
    Public VerifyArray(10) As String
    Public VerifyArray2(10) As String
    Public CountTimer As Integer = 0
    ''' <summary>
    ''' Emulators and HTMLApps each have 1001 slots, indexed by number.
    ''' </summary>
    Public Emulators(1000) As Emulator
    Public HTMLApps(1000) As HTMLApp
    Public refreshbrowsercount As Integer = 0
    Public GameRectX As Integer = 0
    Public DoBackMouse As Boolean = False
    Public DoClose As Boolean = False
    Public dc16BitColour As Boolean = False
    Public ArcadeMode As Boolean = False
    Public LogMainLoop As Boolean = True
    Public flashcounter As Double = 1
    Public CountExceptions As Integer = 0
    Public CountFrames As Integer = 0
    Public trans As Double = 0
    Public gamestage As Integer = 2
    Public LogoTrans As Double = 0
    Public LogoFontSize As Double = 20
    ''' <summary>
    ''' The logo starts at negative coordinates, left of and above the origin.
    ''' </summary>
    Public LogoX As Double = -148
    Public xcpwanit As Integer = 0
    Public OKSnapVert As Boolean = False
    Public ShowHorizontal As Boolean = False
    Public ShowVertical As Boolean = False
    Public ShowHorizVert As Integer = 0
    ''' <summary>
    ''' List tops and selections start at 1, in line with the 1-based loops in this module such as
    ''' ClearGameListHidden and LoadPlayListDir, which leave slot 0 alone.
    ''' </summary>
    Public gamelisttop As Integer = 1
    Public catlisttop As Integer = 1
    Public manulisttop As Integer = 1
    Public yearlisttop As Integer = 1
    Public AttractModetimer As Integer = 0
    Public oldtitletext As String = ""
    Public dsetani As Boolean = False
    Public nameselectedgame As Integer = 1
    Public namelisttop As Integer = 1
    Public KeyPressTimerCount As Integer = 0
    Public LogoY As Double = -150
    Public PageSize As Integer = 1
    Public IntroLogoAni As Double = 0.01
    Public showlogowait As Double = 0
    Public EnableSlikStik As Boolean = False
    Public KeyboardDirectInput As Boolean = False
    Public fade As Integer = 0
    Public SelectedFrame As Double = 2
    Public LeftMenuScale As Double = 0
    Public LeftMenuScale2 As Double = 0.56
    Public LeftMenuScale3 As Double = 0
    Public drawnbackground As Boolean = False
    Public GameMenuScale As Double = 0
    Public selectedgame As Integer = 1
    Public yearselectedgame As Integer = 1
    Public manuselectedgame As Integer = 1
    Public catselectedgame As Integer = 1
    Public EnableBezel As Boolean = True
    Public BezelImage As String = "mame.png"
    Public BezelMask As String = "mask.png"
    Public LastMouseShow As Integer = 1
    Public rectmenuitem(7) As Rectangle
    Public currentmenuitem As Integer = 1
    Public DownloadAlbumStatus As Integer = 0
    Public ZincArr(300) As ZincArray
    Public mpl(1) As MediaPlayList
    Public GameListYOffset As Double = 0
    Public gamelistscale As Double = 1
    Public globalamoffset As Integer = 21
    ''' <summary>
    ''' ManuList and CatList have 2001 slots each, YearList 1001.
    ''' </summary>
    Public ManuList(2000) As String
    Public YearList(1000) As String
    Public CatList(2000) As String
    Public HorizMenuSelected As Integer = 1
    Public surfacesnapnumber As Integer = 2
    Public KeyWait As Integer = 0
    Public KeyDelay As Integer = 15
    Public ResetKey As Boolean = False
    Public KeyPressStatusDone As Boolean = False
    Public ShowVector As Boolean = False
    Public ShowNeoGeo As Boolean = False
    Public AdvanceMAMEOptions As String = ""
    Public MediaCenterClosed As Boolean = False
    Public PlayList(0) As String
    Public StopPwTh As Boolean = False
    Public VolWaitMax As Integer = 201
    ''' <summary>
    ''' Takes VolWaitMax's value of 201 because VolWaitMax is declared first; initializers run top
    ''' to bottom, so with the two lines swapped VolWaitShow would start at 0.
    ''' </summary>
    Public VolWaitShow As Integer = VolWaitMax
    Public fadevol As Integer = 0
    Public gxenabled As Boolean = False
    Public nagcount As Integer = 0
    Public Stateislaunched As Boolean = False
    Public BackAfter As Boolean = False
    Public Dontredraw As Boolean = False
    Public configopen As Boolean = False
    Public GameExtenderExitThread As Boolean = False
    Public GameExtenderThreadinfos(250) As GameExtenderThreadInfo
    Public EnableThemePicker As Boolean = False
    Public EnableRipCD As Boolean = False
    Public OKTOPLAY As Boolean = True
    Public KaraNextPrev As Integer = 0
    Public UsesAnalog As Boolean = False
    Public UsesPedal As Boolean = False
    Public UsesDial As Boolean = False
    Public UsesPaddle As Boolean = False
    Public Usestrackball As Boolean = False
    Public stretchres(1) As Resolutions
    Public HasCustomBak As Boolean = False
    Public InitDDFlag As Boolean = False
    Public DeadZoneX As Integer = 30
    Public DeadZoneY As Integer = 30
    Public DeadZoneApplied As Boolean = False
    Public flag1 As Boolean = False
    ''' <summary>
    ''' Main game list with 45001 slots (0 to 45000); the fixed bound caps how many entries a list
    ''' can hold, and ClearGameList keeps this size when it resets it.
    ''' </summary>
    Public gamelist(45000) As MameGameList
    ''' <summary>
    ''' gamelistmemory and gamelisthidden each have 8001 slots; ClearGameListHidden resets the
    ''' hidden one from index 1 upward.
    ''' </summary>
    Public gamelistmemory(8000) As MameGameList
    Public gamelisthidden(8000) As MameGameList
    Public DoBack As Boolean = False
    Public BackPos As Integer = 1
    Public ListInfoArray(10) As String
    Public backs(20) As BackCMD
    Public countbacks As Integer = 1
    Public GameListType As Integer = 0
    Public GameListTypeOld As Integer = 0
    Public DoneAlphaBlendAni As Boolean = False
    Public GameListTypedone As Boolean = False
    Public DoneMenuAniLeft As Boolean = True
    Public DoneMenuAniRight As Boolean = True
    Public displaybak As Boolean = False
    Public leftmenuselected As Boolean = False
    Public leftmenuselectedscale As Double = 0.1
    Public drivenum As Integer = -1
    Public RippedAlbum As String = ""

    ''' <summary>
    ''' Asks the Win32 GetWindowsDirectory call to write into a 260-character buffer and returns the
    ''' text up to the first null character, or an empty string when the call reports 0 for failure.
    ''' The result depends on the buffer holding a null terminator after the path.
    ''' </summary>
    Public Function GetWinPath() As String
        Dim result As Long
        Dim buffer As String = Space(260)
        result = GetWindowsDirectory(buffer, 260)
        If result <> 0 Then
            Return Left(buffer, InStr(buffer, vbNullChar) - 1)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Appends one timestamped line to LOG\log.txt under the startup folder, opening and closing
    ''' the file on every call so each line is on disk once the call returns. The LOG folder has to
    ''' exist already; creating the file there otherwise throws, and nothing here catches it.
    ''' </summary>
    Public Sub Log(ByVal logMessage As String)
        ' The path is built from Application.StartupPath rather than the current directory, so it
        ' stays fixed when the working folder changes.
        Dim logInfo As New FileInfo(Application.StartupPath & "\LOG\log.txt")
        Dim writer As StreamWriter
        If logInfo.Exists Then
            writer = File.AppendText(Application.StartupPath & "\LOG\log.txt")
        Else
            writer = File.CreateText(Application.StartupPath & "\LOG\log.txt")
        End If
        With writer
            ' Line layout: zero-padded hours, minutes and seconds, then tenths of a second, two
            ' spaces, the short date in the current culture, a colon and the message. Trace for
            ' 9:05:07 and 842 ms: Right("0" & "9", 2) = "09"; (842 + 0.001) / 100 = 8.42, Int
            ' gives 8, Str gives " 8" with a sign space and Trim leaves "8", so the line starts
            ' "09:05:07.8". For hour 14, "014" is cut back to "14".
            .WriteLine(Right("0" & DateTime.Now.Hour.ToString(), 2) & ":" & Right("0" & DateTime.Now.Minute.ToString(), 2) & ":" & Right("0" & DateTime.Now.Second.ToString(), 2) & "." & Trim(Str(Int((DateTime.Now.Millisecond + 0.001) / 100))) & "  " & DateTime.Now.ToShortDateString() & ":  " & logMessage)
        End With
        ' Flush then Close release the file, so the next call or another program can open it
        ' again.
        writer.Flush()
        writer.Close()
    End Sub

    ''' <summary>
    ''' Same line format as Log, written to LOG\Extenderlog.txt instead, under the same rules: one
    ''' open and close per line, and the LOG folder must already exist.
    ''' </summary>
    Public Sub LogExtender(ByVal logMessage As String)
        Dim logInfo As New FileInfo(Application.StartupPath & "\LOG\Extenderlog.txt")
        Dim writer As StreamWriter
        If logInfo.Exists Then
            writer = File.AppendText(Application.StartupPath & "\LOG\Extenderlog.txt")
        Else
            writer = File.CreateText(Application.StartupPath & "\LOG\Extenderlog.txt")
        End If
        With writer
            .WriteLine(Right("0" & DateTime.Now.Hour.ToString(), 2) & ":" & Right("0" & DateTime.Now.Minute.ToString(), 2) & ":" & Right("0" & DateTime.Now.Second.ToString(), 2) & "." & Trim(Str(Int((DateTime.Now.Millisecond + 0.001) / 100))) & "  " & DateTime.Now.ToShortDateString() & ":  " & logMessage)
        End With
        writer.Flush()
        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes a multi-line message as separate entries so every line gets its own timestamp; only
    ''' CRLF splits, so text joined with a bare LF stays one entry. Trace: "a" &amp; vbCrLf &amp;
    ''' "b" gives two entries, and a message ending in CRLF gives a last, empty entry that carries
    ''' only the timestamp.
    ''' </summary>
    Public Sub LogExtenderSplit(ByVal logMessage As String)
        If InStr(logMessage, vbCrLf) > 0 Then
            Dim i As Integer
            Dim lines() As String = Split(logMessage, vbCrLf)
            For i = 0 To UBound(lines)
                LogExtender(lines(i))
            Next
        Else
            LogExtender(logMessage)
        End If
    End Sub

    ''' <summary>
    ''' The Log counterpart of LogExtenderSplit, splitting on CRLF the same way.
    ''' </summary>
    Public Sub LogSplit(ByVal logMessage As String)
        If InStr(logMessage, vbCrLf) > 0 Then
            Dim i As Integer
            Dim lines() As String = Split(logMessage, vbCrLf)
            For i = 0 To UBound(lines)
                Log(lines(i))
            Next
        Else
            Log(logMessage)
        End If
    End Sub

    ''' <summary>
    ''' Removes the main log so the next Log call starts a new file; any failure, such as the file
    ''' being held open elsewhere, is swallowed and the old log stays.
    ''' </summary>
    Public Sub DeleteLogFile()
        Try
            Dim logInfo As New FileInfo(Application.StartupPath & "\LOG\log.txt")
            If logInfo.Exists Then
                logInfo.Delete()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload taking a path string; it wraps the path in a DirectoryInfo and passes
    ''' the other arguments on unchanged, with incdirs defaulting to True. A missing folder shows up
    ''' as an exception from the listing calls in the other overload.
    ''' </summary>
    Public Function GetAllFileSystemInfos(ByVal path As String, ByVal dirPattern As String, ByVal filePattern As String, Optional ByVal incdirs As Boolean = True) As FileSystemInfo()
        Return GetAllFileSystemInfos(New DirectoryInfo(path), dirPattern, filePattern, incdirs)
    End Function

    ''' <summary>
    ''' Recursive search that returns FileSystemInfo entries. These are files in this folder
    ''' matching any of the ";"-separated filePattern entries, plus subfolders matching dirPattern,
    ''' plus, when incdirs is True, the results of the same search in every subfolder but a
    ''' system volume folder. A Nothing
    ''' pattern turns off that kind of match, while an empty one means "*.*". The function returns
    ''' Nothing when dirPattern itself contains "ystem volume", so callers must handle a Nothing
    ''' result. Access errors from GetFiles or GetDirectories are not caught here and reach the
    ''' caller.
    ''' </summary>
    Public Function GetAllFileSystemInfos(ByVal dirInfo As DirectoryInfo, ByVal dirPattern As String, ByVal filePattern As String, Optional ByVal incdirs As Boolean = True) As FileSystemInfo()
        Dim results As ArrayList
        ' The name checks run on lower-cased text, so a folder named System Volume Information
        ' matches in any letter case.
        If Not LCase(dirPattern) Like "*ystem volume*" Then
            ' Such a folder is not entered from its parent (below); a search begun inside one
            ' lists its own files and matched subfolders but goes no deeper.
            If LCase(dirInfo.FullName) Like "*ystem volume*" Then
                incdirs = False
            End If
            ' Both flags are taken before the empty-string substitution below, so Nothing (skip
            ' this kind of match) and "" (match everything) stay distinct.
            Dim hasDirPattern As Boolean = Not dirPattern Is Nothing
            Dim hasFilePattern As Boolean = Not filePattern Is Nothing
            If hasDirPattern AndAlso dirPattern.Length = 0 Then
                dirPattern = "*.*"
            End If
            If hasFilePattern AndAlso filePattern.Length = 0 Then
                filePattern = "*.*"
            End If
            results = New ArrayList()
            Dim matchedDirs As New ArrayList()
            If hasFilePattern Then
                ' Each ";"-separated pattern is searched on its own and the results are
                ' concatenated, so a file that fits two patterns, for example with "*.mp3;*.*",
                ' appears twice.
                For Each pattern As String In filePattern.Split(";"c)
                    results.AddRange(dirInfo.GetFiles(pattern))
                Next
            End If
            If hasDirPattern Then
                ' GetDirectories(dirPattern) only looks at this level; the full names are kept so
                ' the loop below can tell which subfolders matched.
                For Each matchedDir As DirectoryInfo In dirInfo.GetDirectories(dirPattern)
                    matchedDirs.Add(matchedDir.FullName)
                Next
            End If
            ' Every subfolder is walked whatever dirPattern says, so files deep inside
            ' non-matching folders are still found; a matching folder is added before its own
            ' contents.
            For Each subDir As DirectoryInfo In dirInfo.GetDirectories()
                ' Contains compares the strings one by one, so the check grows linearly with the
                ' number of matched folders.
                If matchedDirs.Contains(subDir.FullName) Then
                    results.Add(subDir)
                End If
                If incdirs AndAlso Not LCase(subDir.Name) Like "*ystem volume*" Then
                    ' With incdirs False no recursion happens at all; with True, every level below
                    ' is searched with True as well. The recursive result is never Nothing, since
                    ' dirPattern is the same at every level and was already checked against the
                    ' system volume name.
                    results.AddRange(GetAllFileSystemInfos(subDir, dirPattern, filePattern, True))
                End If
            Next
            ' ToArray with the element type yields a typed FileSystemInfo array holding both
            ' FileInfo and DirectoryInfo entries, which callers tell apart with TypeOf.
            Return CType(results.ToArray(GetType(FileSystemInfo)), FileSystemInfo())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds PlayList from every music file found below the folder named by MusicPlayListFile,
    ''' writes the list to DATA\Playlist.txt and resets currentsong to 0. PlayList is 1-based and
    ''' ends with one empty slot: with two files, slots 1 and 2 hold paths and slot 3 is empty. When
    ''' no file is found, MusicPlayListFile is cleared.
    ''' </summary>
    Public Sub LoadPlayListDir()
        Dim i As Integer
        Dim count As Integer = 1
        ' Starts with slots 0 and 1; slot 0 is never used, and slot 1 stays empty when nothing is
        ' found, which the check at the end relies on.
        ReDim Preserve PlayList(count)
        ' Any error from here on, such as a missing music folder or DATA folder, jumps to the
        ' final check; entries added before the error stay in PlayList, and the playlist file is
        ' then not written or left incomplete.
        On Error GoTo L0
        Dim line As String
        Dim writer As StreamWriter
        ' Forward slashes become backslashes and doubled backslashes are halved, for example
        ' "C:\\Music/Rock" becomes "C:\Music\Rock". The empty folder pattern makes the search list
        ' subfolders too, which the type test below drops.
        For Each item As FileSystemInfo In GetAllFileSystemInfos(Replace(Replace(MusicPlayListFile, "\\", "\"), "/", "\"), "", "*.mp1;*.mp2;*.mp3;*.ogg;*.wma;*.wav;*.flac", True)
            If Not TypeOf item Is DirectoryInfo Then
                PlayList(count) = item.FullName
                count += 1
                ' The array grows by one slot after each file, so the slot at count is always the
                ' empty tail.
                ReDim Preserve PlayList(count)
            End If
        Next
        ' CreateText replaces any earlier playlist file.
        writer = File.CreateText(Application.StartupPath & "\DATA\Playlist.txt")
        For i = 1 To UBound(PlayList)
            ' Concatenating with "" turns a Nothing slot into an empty string, so the empty tail
            ' slot is skipped instead of written.
            line = "" & PlayList(i) & ""
            If line <> "" Then
                ' Each path is written followed by a single space.
                writer.WriteLine(line & " ")
            End If
        Next
        writer.Flush()
        writer.Close()
L0:
        If PlayList(1) = "" Then
            MusicPlayListFile = ""
        End If
        currentsong = 0
    End Sub

    ''' <summary>
    ''' Formats a count of seconds as hh:mm:ss. Trace for 3725: minutes = Int(3725 / 60) = 62,
    ''' seconds = 3725 - 3720 = 5, hours = Int(62 / 60) = 1, minutes = 62 - 60 = 2, giving
    ''' "01:02:05". Each part keeps only its last two digits, so 360000 (100 hours) gives
    ''' "00:00:00".
    ''' </summary>
    Public Function ConvertTime(ByVal TheTime As Long) As String
        Dim hours, minutes As Single
        Dim result As String
        If TheTime >= 60 Then
            Dim seconds As Single = TheTime
            minutes = seconds / 60
            minutes = Int(minutes)
            seconds -= minutes * 60
            hours = minutes / 60
            hours = Int(hours)
            minutes -= hours * 60
            result = Right("0" & Trim(CStr(hours)), 2) & ":" & Right("0" & Trim(CStr(minutes)), 2) & ":" & Right("0" & Trim(CStr(seconds)), 2)
            ConvertTime = result
        End If
        ' Values below 60 skip the division, so 7 gives "00:00:07"; the two conditions together
        ' cover every value, so a result is always assigned.
        If TheTime < 60 Then
            result = "00:00:" & Right("0" & Trim(CStr(TheTime)), 2)
            ConvertTime = result
        End If
    End Function

    ''' <summary>
    ''' Strips a fixed set of punctuation characters and keeps everything else, including letters,
    ''' digits, spaces and parentheses, so "Pac-Man (US) v1.0" becomes "PacMan (US) v10". Only
    ''' single characters are removed, so the order of the Replace calls does not change the
    ''' outcome.
    ''' </summary>
    Public Function ReplaceInvalidChars2(ByVal ReplaceString As String) As String
        Dim result As String = Replace(ReplaceString, ".", "")
        result = Replace(result, "/", "")
        result = Replace(result, "\", "")
        result = Replace(result, "[", "")
        result = Replace(result, "]", "")
        result = Replace(result, "!", "")
        result = Replace(result, "@", "")
        result = Replace(result, "?", "")
        result = Replace(result, "|", "")
        result = Replace(result, "'", "")
        result = Replace(result, "*", "")
        result = Replace(result, ">", "")
        result = Replace(result, "<", "")
        result = Replace(result, "`", "")
        result = Replace(result, "¬", "")
        result = Replace(result, """", "")
        result = Replace(result, "£", "")
        result = Replace(result, "$", "")
        result = Replace(result, "%", "")
        result = Replace(result, "^", "")
        result = Replace(result, "&", "")
        result = Replace(result, "_", "")
        result = Replace(result, "-", "")
        result = Replace(result, "+", "")
        result = Replace(result, "=", "")
        result = Replace(result, "}", "")
        result = Replace(result, "{", "")
        result = Replace(result, "#", "")
        result = Replace(result, "~", "")
        result = Replace(result, ";", "")
        result = Replace(result, ":", "")
        result = Replace(result, ",", "")
        result = Replace(result, "|", "")
        Return result
    End Function

    ''' <summary>
    ''' Does what ReplaceInvalidChars2 does and also removes spaces and both parentheses, so
    ''' "Pac-Man (US) v1.0" becomes "PacManUSv10"; characters outside the list, such as accented
    ''' letters or tabs, pass through unchanged.
    ''' </summary>
    Public Function ReplaceInvalidChars(ByVal ReplaceString As String) As String
        Dim result As String = Replace(ReplaceString, ".", "")
        result = Replace(result, "/", "")
        result = Replace(result, "\", "")
        result = Replace(result, " ", "")
        result = Replace(result, "[", "")
        result = Replace(result, "]", "")
        result = Replace(result, "(", "")
        result = Replace(result, ")", "")
        result = Replace(result, "!", "")
        result = Replace(result, "@", "")
        result = Replace(result, "?", "")
        result = Replace(result, "|", "")
        result = Replace(result, "'", "")
        result = Replace(result, "*", "")
        result = Replace(result, ">", "")
        result = Replace(result, "<", "")
        result = Replace(result, "`", "")
        result = Replace(result, "¬", "")
        result = Replace(result, """", "")
        result = Replace(result, "£", "")
        result = Replace(result, "$", "")
        result = Replace(result, "%", "")
        result = Replace(result, "^", "")
        result = Replace(result, "&", "")
        result = Replace(result, "_", "")
        result = Replace(result, "-", "")
        result = Replace(result, "+", "")
        result = Replace(result, "=", "")
        result = Replace(result, "}", "")
        result = Replace(result, "{", "")
        result = Replace(result, "#", "")
        result = Replace(result, "~", "")
        result = Replace(result, ";", "")
        result = Replace(result, ":", "")
        result = Replace(result, ",", "")
        result = Replace(result, "|", "")
        Return result
    End Function

    ''' <summary>
    ''' Seeds the background animation and sets the fixed flags of GameListTypes. It only ever sets
    ''' flags to True and never clears one, so running it again leaves the flags as they were and
    ''' only the random steps change; flags it does not name, including every NumItems and
    ''' DontDrawMenu, keep whatever value they already had.
    ''' </summary>
    Public Sub SetMenuTypes()
        ' Both directions start at -1. Rnd with a positive argument just returns the next number
        ' in [0, 1), so each step is 0.02 plus up to 0.2, in [0.02, 0.22); unless Randomize has
        ' been called, the same values repeat on every run.
        anibak.Xdir = -1
        anibak.Ydir = -1
        anibak.Xinc = 0.02 + Rnd(0.5F) / 5
        anibak.Yinc = 0.02 + Rnd(0.5F) / 5
        ' isemudb goes to entries 220 to 229 and 1003.
        GameListTypes(1003).isemudb = True
        GameListTypes(220).isemudb = True
        GameListTypes(221).isemudb = True
        GameListTypes(222).isemudb = True
        GameListTypes(223).isemudb = True
        GameListTypes(224).isemudb = True
        GameListTypes(225).isemudb = True
        GameListTypes(226).isemudb = True
        GameListTypes(227).isemudb = True
        GameListTypes(228).isemudb = True
        GameListTypes(229).isemudb = True
        ' NoMenus entries; several of them also get NoMenus2 right after, and 600 and 700 get
        ' NoMenus2 a little later.
        GameListTypes(30).NoMenus = True
        GameListTypes(50).NoMenus = True
        GameListTypes(135).NoMenus = True
        GameListTypes(399).NoMenus = True
        GameListTypes(401).NoMenus = True
        GameListTypes(341).NoMenus = True
        GameListTypes(402).NoMenus = True
        GameListTypes(403).NoMenus = True
        GameListTypes(404).NoMenus = True
        GameListTypes(404).NoMenus2 = True
        GameListTypes(405).NoMenus = True
        GameListTypes(405).NoMenus2 = True
        GameListTypes(406).NoMenus = True
        GameListTypes(406).NoMenus2 = True
        GameListTypes(407).NoMenus = True
        GameListTypes(407).NoMenus2 = True
        GameListTypes(410).NoMenus = True
        GameListTypes(410).NoMenus2 = True
        GameListTypes(500).NoMenus = True
        GameListTypes(501).NoMenus = True
        GameListTypes(600).NoMenus = True
        GameListTypes(700).NoMenus = True
        GameListTypes(800).NoMenus = True
        GameListTypes(800).NoMenus2 = True
        GameListTypes(550).NoMenus = True
        GameListTypes(550).NoMenus2 = True
        GameListTypes(551).NoMenus = True
        GameListTypes(551).NoMenus2 = True
        ' These four entries get NoMenus2 without NoMenus.
        GameListTypes(8).NoMenus2 = True
        GameListTypes(9).NoMenus2 = True
        GameListTypes(25).NoMenus2 = True
        GameListTypes(45).NoMenus2 = True
        GameListTypes(600).NoMenus2 = True
        GameListTypes(700).NoMenus2 = True
        ' IsJuke covers 10 to 18 except 13, 110 to 118, and 300, which also gets NoMenus.
        GameListTypes(10).IsJuke = True
        GameListTypes(11).IsJuke = True
        GameListTypes(12).IsJuke = True
        GameListTypes(14).IsJuke = True
        GameListTypes(15).IsJuke = True
        GameListTypes(16).IsJuke = True
        GameListTypes(17).IsJuke = True
        GameListTypes(18).IsJuke = True
        GameListTypes(110).IsJuke = True
        GameListTypes(111).IsJuke = True
        GameListTypes(112).IsJuke = True
        GameListTypes(113).IsJuke = True
        GameListTypes(114).IsJuke = True
        GameListTypes(115).IsJuke = True
        GameListTypes(116).IsJuke = True
        GameListTypes(117).IsJuke = True
        GameListTypes(118).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).IsJuke = True
        GameListTypes(300).NoMenus = True
        ' More NoMenus entries: 400, 81 to 86, 130, 1001 and 1002.
        GameListTypes(400).NoMenus = True
        GameListTypes(81).NoMenus = True
        GameListTypes(82).NoMenus = True
        GameListTypes(83).NoMenus = True
        GameListTypes(84).NoMenus = True
        GameListTypes(85).NoMenus = True
        GameListTypes(86).NoMenus = True
        GameListTypes(130).NoMenus = True
        GameListTypes(1001).NoMenus = True
        GameListTypes(1002).NoMenus = True
        ' IncAni entries; each of them also has NoMenus set in this routine.
        GameListTypes(130).IncAni = True
        GameListTypes(399).IncAni = True
        GameListTypes(500).IncAni = True
        GameListTypes(501).IncAni = True
        GameListTypes(550).IncAni = True
        GameListTypes(1001).IncAni = True
        GameListTypes(1002).IncAni = True
        GameListTypes(800).IncAni = True
        ' NotByNameMenu covers 120, 125, 70, 10 to 17 and 110 to 117; 13 gets it without IsJuke,
        ' while 18 and 118 have IsJuke without it.
        GameListTypes(120).NotByNameMenu = True
        GameListTypes(125).NotByNameMenu = True
        GameListTypes(70).NotByNameMenu = True
        GameListTypes(10).NotByNameMenu = True
        GameListTypes(11).NotByNameMenu = True
        GameListTypes(12).NotByNameMenu = True
        GameListTypes(13).NotByNameMenu = True
        GameListTypes(14).NotByNameMenu = True
        GameListTypes(15).NotByNameMenu = True
        GameListTypes(16).NotByNameMenu = True
        GameListTypes(17).NotByNameMenu = True
        GameListTypes(110).NotByNameMenu = True
        GameListTypes(111).NotByNameMenu = True
        GameListTypes(112).NotByNameMenu = True
        GameListTypes(113).NotByNameMenu = True
        GameListTypes(114).NotByNameMenu = True
        GameListTypes(115).NotByNameMenu = True
        GameListTypes(116).NotByNameMenu = True
        GameListTypes(117).NotByNameMenu = True
        GameListTypes(10).NotByNameMenu = True
        GameListTypes(10).NotByNameMenu = True
        GameListTypes(16).NotByNameMenu = True
    End Sub

    ''' <summary>
    ''' Same pattern as GetWinPath, using the Win32 GetSystemDirectory call; it returns an empty
    ''' string when the call reports 0.
    ''' </summary>
    Public Function GetSystemPath() As String
        Dim result As Long
        Dim buffer As String = Space(260)
        result = GetSystemDirectory(buffer, 260)
        If result <> 0 Then
            GetSystemPath = Left(buffer, InStr(buffer, vbNullChar) - 1)
        Else
            GetSystemPath = ""
        End If
    End Function

    ''' <summary>
    ''' Replaces gamelist with a new array of the same bound (UBound is read before the ReDim runs),
    ''' every entry at its default. Without Preserve nothing is copied, and any variable still
    ''' holding the old array keeps the old entries.
    ''' </summary>
    Public Sub ClearGameList()
        ReDim gamelist(UBound(gamelist))
    End Sub

    ''' <summary>
    ''' Finds the top-level window of class Progman (Nothing for both handles limits the search to
    ''' top-level windows) and calls ShowWindow with 5, the Win32 show command; when no window is
    ''' found the handle is zero and nothing is shown. Errors are swallowed.
    ''' </summary>
    Public Sub ShowDesktopICONS()
        Try
            Dim hwnd As IntPtr = FindWindowEx(Nothing, Nothing, "Progman", vbNullString)
            ShowWindow(hwnd, 5)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of ShowDesktopICONS: the same lookup, then ShowWindow with command 0, which
    ''' hides the window.
    ''' </summary>
    Public Sub HideDesktopICONS()
        Try
            Dim hwnd As IntPtr = FindWindowEx(Nothing, Nothing, "Progman", vbNullString)
            ShowWindow(hwnd, 0)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first path Directory.GetFiles lists for the wildcard, or an empty string when
    ''' none matches. The listing order comes from the file system, so with several matches the one
    ''' returned is not picked by name. A missing folder throws, and nothing is caught here.
    ''' </summary>
    Public Function FindFileMatch(ByVal Dir As String, ByVal filewild As String) As String
        Dim files() As String = Directory.GetFiles(Dir, filewild)
        ' UBound of an empty array is -1, so this holds only when at least one file matched.
        If UBound(files) >= 0 Then
            Return files(0)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Guesses a file for a name in two stages and returns an empty string when both fail. Stage
    ''' one, when "(" appears after the first character, looks for the text before it followed by
    ''' anything: for "Sonic (USA)" and "zip" the base is "Sonic " with its trailing space, so the
    ''' pattern is "Sonic *.zip". Stage two takes CInt(6 * 0.59) = 4 characters from the second one,
    ''' "onic", and searches "*onic*.zip".
    ''' </summary>
    Public Function FindGoodSetFileMatch2(ByVal Dir As String, ByVal Filename As String, ByVal ext As String) As String
        Dim bracketPos As Integer = InStr(Filename, "(")
        ' InStr is 1-based and gives 0 when "(" is absent, so a name starting with "(" gives 1 and
        ' skips the bracket stage.
        If bracketPos > 1 Then
            Dim found As String
            Dim baseName As String = Mid(Filename, 1, InStr(Filename, "(") - 1)
            found = FindFileMatch(Dir, baseName & "*." & ext)
            If found <> "" Then
                Return found
            End If
            ' The bracket part is dropped for stage two, so the partial search runs on "Sonic "
            ' rather than the full name.
            Filename = baseName
        End If
        ' Names of 4 characters or fewer, after any trimming, skip the partial search and return
        ' an empty string.
        If Len(Filename) > 4 Then
            ' The slice starts at the second character and spans about 59% of the length, rounded
            ' by CInt, so neither the first character nor the tail of the name has to match.
            Dim namePart As String = Mid(Filename, 2, CInt(Len(Filename) * 0.59))
            Dim partFound As String = FindFileMatch(Dir, "*" & namePart & "*." & ext)
            If partFound <> "" Then
                Return partFound
            End If
            Return ""
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same two-stage search as FindGoodSetFileMatch2, but when nothing is found it returns a path
    ''' built from the folder, the name and the extension, without checking that it exists. After
    ''' the bracket stage the name is the shortened one, so "Sonic (USA)" with "zip" and no match
    ''' gives Dir &amp; "\Sonic .zip".
    ''' </summary>
    Public Function FindGoodSetFileMatch(ByVal Dir As String, ByVal Filename As String, ByVal ext As String) As String
        Dim bracketPos As Integer = InStr(Filename, "(")
        Dim found, baseName As String
        If bracketPos > 1 Then
            baseName = Mid(Filename, 1, InStr(Filename, "(") - 1)
            found = FindFileMatch(Dir, baseName & "*." & ext)
            If found <> "" Then
                Return found
            End If
            Filename = baseName
        End If
        Dim namePart, partFound As String
        If Len(Filename) > 4 Then
            namePart = Mid(Filename, 2, CInt(Len(Filename) * 0.59))
            partFound = FindFileMatch(Dir, "*" & namePart & "*." & ext)
            If partFound <> "" Then
                Return partFound
            End If
            Return Dir & "\" & Filename & "." & ext
        End If
        Return Dir & "\" & Filename & "." & ext
    End Function

    ''' <summary>
    ''' Resets gamelisthidden from index 1 upward and leaves slot 0 as it was. Assigning Nothing
    ''' resets every field of the structure to its default, and the two names are then set to empty
    ''' strings so code that calls string members on them gets no null reference.
    ''' </summary>
    Public Sub ClearGameListHidden()
        Dim i As Integer
        For i = 1 To UBound(gamelisthidden)
            gamelisthidden(i) = Nothing
            gamelisthidden(i).RomName = ""
            gamelisthidden(i).GameName = ""
        Next
    End Sub

    ''' <summary>
    ''' Per-emulator key handling settings; GamePadExitCont holds a Boolean per direction and button
    ''' and MapGamePadCont an Integer under the same names, so the two are read field by field in
    ''' parallel.
    ''' </summary>
    Public Structure AdvancedEMUConfigs
        Dim Enabled As Boolean
        Dim MapEscape As Boolean
        Dim MapBack As Boolean
        Dim MapGamePadExit As Boolean
        Dim GamePadExitCont As GamePadControlExit
        Dim MapGamePadCont As GamePadControlVKS
        Dim JoyMappingEnabled As Boolean
        Dim Process1 As String
        Dim Process2 As String
        Dim Process3 As String
        Dim Process4 As String
        Dim ExitKey As String
        Dim WaitForKey As Boolean
        Dim Sleep As Integer
        Dim EmuWaitForKey As Boolean
    End Structure

    ''' <summary>
    ''' Movement state for the animated background: Xdir and Ydir carry the sign of each step and
    ''' Xinc and Yinc its size, as seeded by SetMenuTypes.
    ''' </summary>
    Public Structure AnimateBak
        Dim Enabled As Boolean
        Dim Xinc As Double
        Dim Yinc As Double
        Dim XPos As Double
        Dim YPos As Double
        Dim Xdir As Integer
        Dim Ydir As Integer
        Dim MaxX As Integer
        Dim MaxY As Integer
    End Structure

    ''' <summary>
    ''' Element of BackgroundVideos (9 slots).
    ''' </summary>
    Public Structure BackVideos
        Dim used As Boolean
        Dim emu As Integer
        Dim filename As String
        Dim width As Integer
        Dim height As Integer
    End Structure

    ''' <summary>
    ''' Page kinds 0 to 7, plus two values far outside that range that mark no selection.
    ''' </summary>
    Public Enum BakSelected As Integer
        bak = 0
        Start = 1
        emu = 2
        juke = 3
        video = 4
        daphne = 5
        pictures = 6
        radio = 7
        notselected = 1000
        notselectedCur = 1001
    End Enum

    ''' <summary>
    ''' Eleven integer slots, one per navigation action; CustomKeyboardInput and CustomJoyInput each
    ''' hold one set.
    ''' </summary>
    Public Structure CustomInput
        Dim _Home As Integer
        Dim _Select As Integer
        Dim _Back As Integer
        Dim _Shift1 As Integer
        Dim _Shift2 As Integer
        Dim _Up As Integer
        Dim _Down As Integer
        Dim _Left As Integer
        Dim _Right As Integer
        Dim _Next As Integer
        Dim _Previous As Integer
    End Structure

    Public Structure DialogStructure
        Dim Enabled As Boolean
        Dim DialogInstruction As Integer
        Dim text1 As String
        Dim text2 As String
    End Structure

    ''' <summary>
    ''' Settings of one configured emulator, stored in Emulators (1001 slots). The array fields
    ''' Categories, Developers, Years and dset start as Nothing; copying an Emulator copies only the
    ''' array references, so both copies then share and change the same arrays.
    ''' </summary>
    Public Structure Emulator
        Dim Categories() As String
        Dim Developers() As String
        Dim Years() As String
        Dim Enabled As Boolean
        Dim PlayMusic As Boolean
        Dim StartPageName As String
        Dim TitleText As String
        Dim StartPageLogo As String
        Dim RomPath As String
        Dim RomFilter As String
        Dim RomsInFolders As Boolean
        Dim SnapPath As String
        Dim WorkingPath As String
        Dim MapKeys As Boolean
        Dim WaitBeforeKeys As Integer
        Dim SendKeys As String
        Dim ReplaceDash As Boolean
        Dim ReplaceUnder As Boolean
        Dim Capitals As Boolean
        Dim databaseloaded As Boolean
        Dim RemoveBrackets As Boolean
        Dim AlsoLaunch As String
        Dim ShowDesktop As Boolean
        Dim Debug As Boolean
        Dim MapFile As String
        Dim Command As String
        Dim OLDATZIP As String
        Dim OLDATTEXT As String
        Dim LaunchBefore As String
        Dim LaunchAfter As String
        Dim BoxPath As String
        Dim CartPath As String
        Dim TitlePath As String
        Dim ExcludedRoms As String
        Dim Background As String
        Dim Loaded As Boolean
        Dim TreatAsApp As Boolean
        Dim DatabaseNAME As String
        Dim dset() As EmulatorDBase
    End Structure

    ''' <summary>
    ''' One database record in dset; every field is a string, Year and NumPlayers included.
    ''' </summary>
    Public Structure EmulatorDBase
        Dim GoodName As String
        Dim Name As String
        Dim Year As String
        Dim Category As String
        Dim NumPlayers As String
        Dim Description As String
        Dim Developer As String
    End Structure

    ''' <summary>
    ''' Flags for one list type, indexed by type number in GameListTypes; all start False,
    ''' SetMenuTypes sets the fixed ones, and it never touches NumItems or DontDrawMenu.
    ''' </summary>
    Public Structure GameListTypesInfo
        Dim isemudb As Boolean
        Dim NoMenus As Boolean
        Dim NoMenus2 As Boolean
        Dim IncAni As Boolean
        Dim NumItems As Integer
        Dim NotByNameMenu As Boolean
        Dim DontDrawMenu As Boolean
        Dim IsJuke As Boolean
    End Structure

    Public Structure GamePadControlExit
        Dim Left As Boolean
        Dim Down As Boolean
        Dim Right As Boolean
        Dim Up As Boolean
        Dim Button1 As Boolean
        Dim Button2 As Boolean
        Dim Button3 As Boolean
        Dim Button4 As Boolean
        Dim Button5 As Boolean
        Dim Button6 As Boolean
        Dim Button7 As Boolean
        Dim Button8 As Boolean
        Dim Button9 As Boolean
        Dim Button10 As Boolean
    End Structure

    Public Structure GamePadControlVKS
        Dim Left As Integer
        Dim Down As Integer
        Dim Right As Integer
        Dim Up As Integer
        Dim Button1 As Integer
        Dim Button2 As Integer
        Dim Button3 As Integer
        Dim Button4 As Integer
        Dim Button5 As Integer
        Dim Button6 As Integer
        Dim Button7 As Integer
        Dim Button8 As Integer
        Dim Button9 As Integer
        Dim Button10 As Integer
    End Structure

    Public Structure HTMLApp
        Dim URL As String
        Dim MouseEmu As Boolean
    End Structure

    ''' <summary>
    ''' Localized interface text, one string per label; the field named Of needs brackets because Of
    ''' is a VB keyword.
    ''' </summary>
    Public Structure LanguageText
        Dim DVDOnDiskStart As String
        Dim DVDOnDiskList As String
        Dim startkaraoke As String
        Dim RipPlayCD As String
        Dim ripthiscd As String
        Dim cantrip As String
        Dim ViewPlaylist As String
        Dim NoCDB As String
        Dim NoCDFound As String
        Dim ShuffleCD As String
        Dim RipCD As String
        Dim ThemePickerList As String
        Dim ThemePickerStart As String
        Dim StartScreenSaver As String
        Dim [Of] As String
        Dim About1 As String
        Dim About2 As String
        Dim About3 As String
        Dim About4 As String
        Dim Start As String
        Dim mameallstart As String
        Dim mamealllist As String
        Dim mameafavstart As String
        Dim mameafavlist As String
        Dim mamevectorstart As String
        Dim mamevectorlist As String
        Dim mamecpsstart As String
        Dim mamecpslist As String
        Dim mameataristart As String
        Dim mameatarilist As String
        Dim mamegunstart As String
        Dim mamegunlist As String
        Dim mamemodel2start As String
        Dim mamemodel2list As String
        Dim mamegoldenstart As String
        Dim mamegoldenlist As String
        Dim mameneostart As String
        Dim mameneolist As String
        Dim mamemultistart As String
        Dim mamemultilist As String
        Dim mameHorizstart As String
        Dim mameHorizlist As String
        Dim mameVertstart As String
        Dim mameVertlist As String
        Dim AutoUpdate1 As String
        Dim AutoUpdate2 As String
        Dim playstationlist As String
        Dim playstationstart As String
        Dim videostart As String
        Dim videoslist As String
        Dim JukeStart As String
        Dim jukelist As String
        Dim KaraokeStart As String
        Dim Karaokelist As String
        Dim Laserstart As String
        Dim laserlist As String
        Dim updatelist As String
        Dim ExitApp As String
        Dim logoff As String
        Dim standby As String
        Dim shutdown As String
        Dim Restart As String
        Dim createsnaps As String
        Dim bysys As String
        Dim byname As String
        Dim bycat As String
        Dim bymanu As String
        Dim byyear As String
        Dim bytitle As String
        Dim byalbum As String
        Dim bygenre As String
        Dim byartist As String
        Dim selectplaylist As String
        Dim CreateSnaps1 As String
        Dim CreateSnaps2 As String
        Dim CreateSnaps3 As String
        Dim CreateSnaps4 As String
        Dim CreateSnaps5 As String
        Dim CreateSnaps6 As String
        Dim CreateSnaps7 As String
        Dim CreateSnaps8 As String
        Dim LaaunchingGame As String
        Dim UpdatingList As String
        Dim IsUpdatingList As String
        Dim UpdatingPleaseWait As String
        Dim HTMLPleaseWait As String
        Dim PlayThisGame As String
        Dim Recommended As String
        Dim Title As String
        Dim Flyer As String
        Dim Cabinet As String
        Dim Panel As String
        Dim Marquee As String
        Dim FavoritesAdd As String
        Dim FavoritesRemove As String
        Dim NoGamesFound As String
        Dim NoVideosFound As String
        Dim NoMusicFound As String
        Dim NoArtistsFound As String
        Dim NoGenresFound As String
        Dim NoAlbumsFound As String
        Dim NoPicturesFound As String
        Dim NoStationsFound As String
        Dim CannotCreateSnaps1 As String
        Dim CannotCreateSnaps2 As String
        Dim ViewControls As String
        Dim allmusic As String
        Dim ClearCurrentPlaylist As String
        Dim ShufflePlaylist As String
        Dim PlayLastGame As String
        Dim ViewSlideShow As String
        Dim Pictures As String
        Dim Radio As String
        Dim PlayDVD As String
        Dim Playing As String
        Dim Demo As String
        Dim MAMEOriginal As String
        Dim MAMEOriginalList As String
        Dim MAMEAdult As String
        Dim MAMEAdultList As String
        Dim QueueAll As String
        Dim RandomGame As String
        Dim StartMAME As String
        Dim StartEmu As String
        Dim StartControl As String
        Dim Startapps As String
        Dim StartMedia As String
        Dim ListMAME As String
        Dim ListEmu As String
        Dim ListControl As String
        Dim Listapps As String
        Dim ListMedia As String
        Dim TimesPlayed As String
        Dim LastPlayed As String
        Dim DeleteFavs As String
        Dim Box As String
        Dim Cartridge As String
        Dim Chapter As String
        Dim Aspect As String
        Dim Aspect0 As String
        Dim Aspect1a As String
        Dim Aspect1b As String
        Dim Aspect2 As String
        Dim Aspect3a As String
        Dim Aspect3b As String
        Dim Aspect4 As String
        Dim Paused As String
        Dim PlayVideo As String
        Dim ResumeVideo As String
        Dim RestartVideo As String
        Dim VideoQueue As String
        Dim News As String
        Dim More As String
        Dim NoNewsFound As String
        Dim Visualize As String
        Dim MostPlayed As String
        Dim MostPlayedList As String
        Dim VariousArtists As String
        Dim ConfirmDialog1 As String
        Dim ConfirmDialog2 As String
        Dim RemoveGame As String
        Dim LocalDisk As String
        Dim SystemDisk As String
        Dim CDDVD As String
        Dim NetworkDrive As String
        Dim RamDisk As String
        Dim FloppyDisk As String
        Dim RemovableDisk As String
        Dim UpdateGameList As String
        Dim UpdgradeAvailable1 As String
        Dim UpdgradeAvailable2 As String
        Dim QueueAllRandom As String
        Dim DeleteMost As String
        Dim KaraokAllSongs As String
        Dim KaraokaMode1Click As String
        Dim KaraokaModeQueue As String
        Dim KaraokePlaylist As String
        Dim KaraokeStartMenu As String
    End Structure

    ''' <summary>
    ''' One game entry as held in gamelist, gamelistmemory, gamelisthidden and DVDCacheList. All
    ''' fields are strings or value types, so assigning an entry copies it fully and later edits to
    ''' the copy leave the source unchanged; Working, Favorite and the counters default to False and
    ''' 0.
    ''' </summary>
    Public Structure MameGameList
        Dim RomName As String
        Dim GameName As String
        Dim Year As String
        Dim Manufacturer As String
        Dim Category As String
        Dim Working As Boolean
        Dim FullyWorking As Boolean
        Dim Orientation As String
        Dim XRes As Integer
        Dim Yres As Integer
        Dim CloneOf As String
        Dim GameInfo As String
        Dim GameInfo2 As String
        Dim Recommended As String
        Dim NPlayers As String
        Dim Zinc As Integer
        Dim Favorite As Boolean
        Dim MemoryNumber As Integer
        Dim TimesPlayed As Integer
        Dim Cocktail As Boolean
        Dim Control As String
    End Structure

    ''' <summary>
    ''' One track of a media playlist; every field, Duration and track included, is a string.
    ''' </summary>
    Public Structure MediaPlayList
        Dim Title As String
        Dim Artist As String
        Dim Album As String
        Dim Genre As String
        Dim Duration As String
        Dim SourceURL As String
        Dim track As String
    End Structure

    ''' <summary>
    ''' Same layout as the Win32 POINT: two 32-bit integers.
    ''' </summary>
    Public Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' Same layout as the Win32 RECT, four 32-bit edges, as WINDOWPLACEMENT needs.
    ''' </summary>
    Public Structure Rectx
        Dim left As Integer
        Dim top As Integer
        Dim right As Integer
        Dim bottom As Integer
    End Structure

    Public Structure Resolutions
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' Holds input names as constants; a Const inside a Structure is shared, so it is read through
    ''' the type, for example StructMAMEKEYS.P1_BUTTON1, without any instance.
    ''' </summary>
    Public Structure StructMAMEKEYS
        Dim a As Boolean
        Public Const P1_JOYSTICK_UP As String = "P1_JOYSTICK_UP"
        Public Const P1_JOYSTICK_DOWN As String = "P1_JOYSTICK_DOWN"
        Public Const P1_JOYSTICK_LEFT As String = "P1_JOYSTICK_LEFT"
        Public Const P1_JOYSTICK_RIGHT As String = "P1_JOYSTICK_RIGHT"
        Public Const P1_BUTTON1 As String = "P1_BUTTON1"
        Public Const P1_BUTTON2 As String = "P1_BUTTON2"
        Public Const P1_BUTTON3 As String = "P1_BUTTON3"
        Public Const P1_BUTTON4 As String = "P1_BUTTON4"
        Public Const P1_BUTTON5 As String = "P1_BUTTON5"
        Public Const P1_BUTTON6 As String = "P1_BUTTON6"
        Public Const P1_BUTTON7 As String = "P1_BUTTON7"
        Public Const P1_BUTTON8 As String = "P1_BUTTON8"
        Public Const P1_BUTTON9 As String = "P1_BUTTON9"
        Public Const P1_BUTTON10 As String = "P1_BUTTON10"
        Public Const P1_JOYSTICKRIGHT_UP As String = "P1_JOYSTICKRIGHT_UP"
        Public Const P1_JOYSTICKRIGHT_DOWN As String = "P1_JOYSTICKRIGHT_DOWN"
        Public Const P1_JOYSTICKRIGHT_LEFT As String = "P1_JOYSTICKRIGHT_LEFT"
        ''' <summary>
        ''' This value carries a trailing space and a tab, as does P2_JOYSTICKRIGHT_RIGHT, so exact
        ''' comparisons against it only match text that includes both.
        ''' </summary>
        Public Const P1_JOYSTICKRIGHT_RIGHT As String = "P1_JOYSTICKRIGHT_RIGHT " & vbTab
        Public Const P1_JOYSTICKLEFT_UP As String = "P1_JOYSTICKLEFT_UP"
        Public Const P1_JOYSTICKLEFT_DOWN As String = "P1_JOYSTICKLEFT_DOWN"
        Public Const P1_JOYSTICKLEFT_LEFT As String = "P1_JOYSTICKLEFT_LEFT"
        Public Const P1_JOYSTICKLEFT_RIGHT As String = "P1_JOYSTICKLEFT_RIGHT"
        Public Const P2_JOYSTICK_UP As String = "P2_JOYSTICK_UP"
        Public Const P2_JOYSTICK_DOWN As String = "P2_JOYSTICK_DOWN"
        Public Const P2_JOYSTICK_LEFT As String = "P2_JOYSTICK_LEFT"
        Public Const P2_JOYSTICK_RIGHT As String = "P2_JOYSTICK_RIGHT"
        Public Const P2_BUTTON1 As String = "P2_BUTTON1"
        Public Const P2_BUTTON2 As String = "P2_BUTTON2"
        Public Const P2_BUTTON3 As String = "P2_BUTTON3"
        Public Const P2_BUTTON4 As String = "P2_BUTTON4"
        Public Const P2_BUTTON5 As String = "P2_BUTTON5"
        Public Const P2_BUTTON6 As String = "P2_BUTTON6"
        Public Const P2_BUTTON7 As String = "P2_BUTTON7"
        Public Const P2_BUTTON8 As String = "P2_BUTTON8"
        Public Const P2_BUTTON9 As String = "P2_BUTTON9"
        Public Const P2_BUTTON10 As String = "P2_BUTTON10"
        Public Const P2_JOYSTICKRIGHT_UP As String = "P2_JOYSTICKRIGHT_UP"
        Public Const P2_JOYSTICKRIGHT_DOWN As String = "P2_JOYSTICKRIGHT_DOWN"
        Public Const P2_JOYSTICKRIGHT_LEFT As String = "P2_JOYSTICKRIGHT_LEFT"
        Public Const P2_JOYSTICKRIGHT_RIGHT As String = "P2_JOYSTICKRIGHT_RIGHT " & vbTab
        Public Const P2_JOYSTICKLEFT_UP As String = "P2_JOYSTICKLEFT_UP"
        Public Const P2_JOYSTICKLEFT_DOWN As String = "P2_JOYSTICKLEFT_DOWN"
        Public Const P2_JOYSTICKLEFT_LEFT As String = "P2_JOYSTICKLEFT_LEFT"
        Public Const P2_JOYSTICKLEFT_RIGHT As String = "P2_JOYSTICKLEFT_RIGHT"
        Public Const P3_JOYSTICK_UP As String = "P3_JOYSTICK_UP"
        Public Const P3_JOYSTICK_DOWN As String = "P3_JOYSTICK_DOWN"
        Public Const P3_JOYSTICK_LEFT As String = "P3_JOYSTICK_LEFT"
        Public Const P3_JOYSTICK_RIGHT As String = "P3_JOYSTICK_RIGHT"
        Public Const P3_BUTTON1 As String = "P3_BUTTON1"
        Public Const P3_BUTTON2 As String = "P3_BUTTON2"
        Public Const P3_BUTTON3 As String = "P3_BUTTON3"
        Public Const P3_BUTTON4 As String = "P3_BUTTON4"
        Public Const P4_JOYSTICK_UP As String = "P4_JOYSTICK_UP"
        Public Const P4_JOYSTICK_DOWN As String = "P4_JOYSTICK_DOWN"
        Public Const P4_JOYSTICK_LEFT As String = "P4_JOYSTICK_LEFT"
        Public Const P4_JOYSTICK_RIGHT As String = "P4_JOYSTICK_RIGHT"
        Public Const P4_BUTTON1 As String = "P4_BUTTON1"
        Public Const P4_BUTTON2 As String = "P4_BUTTON2"
        Public Const P4_BUTTON3 As String = "P4_BUTTON3"
        Public Const P4_BUTTON4 As String = "P4_BUTTON4"
        Public Const P1_PEDAL As String = "P1_PEDAL"
        Public Const P1_PEDAL_EXT As String = "P1_PEDAL_EXT"
        Public Const P2_PEDAL As String = "P2_PEDAL"
        Public Const P2_PEDAL_EXT As String = "P2_PEDAL_EXT"
        Public Const P3_PEDAL As String = "P3_PEDAL"
        Public Const P3_PEDAL_EXT As String = "P3_PEDAL_EXT"
        Public Const P4_PEDAL As String = "P4_PEDAL"
        Public Const P4_PEDAL_EXT As String = "P4_PEDAL_EXT"
        Public Const P1_PADDLE As String = "P1_PADDLE"
        Public Const P1_PADDLE_EXT As String = "P1_PADDLE_EXT"
        Public Const P2_PADDLE As String = "P2_PADDLE"
        Public Const P2_PADDLE_EXT As String = "P2_PADDLE_EXT"
        Public Const P3_PADDLE As String = "P3_PADDLE"
        Public Const P3_PADDLE_EXT As String = "P3_PADDLE_EXT"
        Public Const P4_PADDLE As String = "P4_PADDLE"
        Public Const P4_PADDLE_EXT As String = "P4_PADDLE_EXT"
        Public Const P1_PADDLE_V As String = "P1_PADDLE_V"
        Public Const P1_PADDLE_V_EXT As String = "P1_PADDLE_V_EXT"
        Public Const P2_PADDLE_V As String = "P2_PADDLE_V"
        Public Const P2_PADDLE_V_EXT As String = "P2_PADDLE_V_EXT"
        Public Const P3_PADDLE_V As String = "P3_PADDLE_V"
        Public Const P3_PADDLE_V_EXT As String = "P3_PADDLE_V_EXT"
        Public Const P4_PADDLE_V As String = "P4_PADDLE_V"
        Public Const P4_PADDLE_V_EXT As String = "P4_PADDLE_V_EXT"
        Public Const P1_DIAL As String = "P1_DIAL"
        Public Const P1_DIAL_EXT As String = "P1_DIAL_EXT"
        Public Const P2_DIAL As String = "P2_DIAL"
        Public Const P2_DIAL_EXT As String = "P2_DIAL_EXT"
        Public Const P3_DIAL As String = "P3_DIAL"
        Public Const P3_DIAL_EXT As String = "P3_DIAL_EXT"
        Public Const P4_DIAL As String = "P4_DIAL"
        Public Const P4_DIAL_EXT As String = "P4_DIAL_EXT"
        Public Const P1_DIAL_V As String = "P1_DIAL_V"
        Public Const P1_DIAL_V_EXT As String = "P1_DIAL_V_EXT"
        Public Const P2_DIAL_V As String = "P2_DIAL_V"
        Public Const P2_DIAL_V_EXT As String = "P2_DIAL_V_EXT"
        Public Const P3_DIAL_V As String = "P3_DIAL_V"
        Public Const P3_DIAL_V_EXT As String = "P3_DIAL_V_EXT"
        Public Const P4_DIAL_V As String = "P4_DIAL_V"
        Public Const P4_DIAL_V_EXT As String = "P4_DIAL_V_EXT"
        Public Const P1_TRACKBALL_X As String = "P1_TRACKBALL_X"
        Public Const P1_TRACKBALL_X_EXT As String = "P1_TRACKBALL_X_EXT"
        Public Const P2_TRACKBALL_X As String = "P2_TRACKBALL_X"
        Public Const P2_TRACKBALL_X_EXT As String = "P2_TRACKBALL_X_EXT"
        Public Const P3_TRACKBALL_X As String = "P3_TRACKBALL_X"
        Public Const P3_TRACKBALL_X_EXT As String = "P3_TRACKBALL_X_EXT"
        Public Const P4_TRACKBALL_X As String = "P4_TRACKBALL_X"
        Public Const P4_TRACKBALL_X_EXT As String = "P4_TRACKBALL_X_EXT"
        Public Const P1_TRACKBALL_Y As String = "P1_TRACKBALL_Y"
        Public Const P1_TRACKBALL_Y_EXT As String = "P1_TRACKBALL_Y_EXT"
        Public Const P2_TRACKBALL_Y As String = "P2_TRACKBALL_Y"
        Public Const P2_TRACKBALL_Y_EXT As String = "P2_TRACKBALL_Y_EXT"
        Public Const P3_TRACKBALL_Y As String = "P3_TRACKBALL_Y"
        Public Const P3_TRACKBALL_Y_EXT As String = "P3_TRACKBALL_Y_EXT"
        Public Const P4_TRACKBALL_Y As String = "P4_TRACKBALL_Y"
        Public Const P4_TRACKBALL_Y_EXT As String = "P4_TRACKBALL_Y_EXT"
        Public Const P1_AD_STICK_X As String = "P1_AD_STICK_X"
        Public Const P1_AD_STICK_X_EXT As String = "P1_AD_STICK_X_EXT"
        Public Const P2_AD_STICK_X As String = "P2_AD_STICK_X"
        Public Const P2_AD_STICK_X_EXT As String = "P2_AD_STICK_X_EXT"
        Public Const P3_AD_STICK_X As String = "P3_AD_STICK_X"
        Public Const P3_AD_STICK_X_EXT As String = "P3_AD_STICK_X_EXT"
        Public Const P4_AD_STICK_X As String = "P4_AD_STICK_X"
        Public Const P4_AD_STICK_X_EXT As String = "P4_AD_STICK_X_EXT"
        Public Const P1_AD_STICK_Y As String = "P1_AD_STICK_Y"
        Public Const P1_AD_STICK_Y_EXT As String = "P1_AD_STICK_Y_EXT"
        Public Const P2_AD_STICK_Y As String = "P2_AD_STICK_Y"
        Public Const P2_AD_STICK_Y_EXT As String = "P2_AD_STICK_Y_EXT"
        Public Const P3_AD_STICK_Y As String = "P3_AD_STICK_Y"
        Public Const P3_AD_STICK_Y_EXT As String = "P3_AD_STICK_Y_EXT"
        Public Const P4_AD_STICK_Y As String = "P4_AD_STICK_Y"
        Public Const P4_AD_STICK_Y_EXT As String = "P4_AD_STICK_Y_EXT"
        Public Const P1Controls As String = "P1Controls"
    End Structure

    ''' <summary>
    ''' Positions and sizes of theme elements as Rectangles, plus the title font size.
    ''' </summary>
    Public Structure ThemePosition
        Dim MCEButtonOver As Rectangle
        Dim MCEButtonDown As Rectangle
        Dim BackButtonOver As Rectangle
        Dim BackButtonDown As Rectangle
        Dim HelpButtonOver As Rectangle
        Dim HelpButtonDown As Rectangle
        Dim MediaControl As Rectangle
        Dim MediaControlStop As Rectangle
        Dim TopBarLeft As Rectangle
        Dim TopBarMiddle As Rectangle
        Dim Window As Rectangle
        Dim ArrowDown As Rectangle
        Dim ArrowDownPressed As Rectangle
        Dim ArrowUp As Rectangle
        Dim ArrowUpPressed As Rectangle
        Dim HomeNoFocus As Rectangle
        Dim HomeFocus As Rectangle
        Dim ExitNoFocus As Rectangle
        Dim ExitFocus As Rectangle
        Dim ExitSelect As Rectangle
        Dim Title As Rectangle
        Dim DateText As Rectangle
        Dim TimeText As Rectangle
        Dim List As Rectangle
        Dim SelectLine1 As Rectangle
        Dim SelectLine2 As Rectangle
        Dim Image As Rectangle
        Dim Menu As Rectangle
        Dim ListNum As Rectangle
        Dim TitleFontSize As Integer
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 WINDOWPLACEMENT layout in 44 bytes: three Integers (12), two POINTAPI (16)
    ''' and one Rectx (16); Win32 expects Length to be set to that size before the structure is
    ''' passed to it.
    ''' </summary>
    Public Structure WINDOWPLACEMENT
        Dim Length As Integer
        Dim flags As Integer
        Dim showCmd As Integer
        Dim ptMinPosition As POINTAPI
        Dim ptMaxPosition As POINTAPI
        Dim rcNormalPosition As Rectx
    End Structure

    ''' <summary>
    ''' Element of ZincArr (301 slots), pairing a ROM name with a number.
    ''' </summary>
    Public Structure ZincArray
        Dim RomName As String
        Dim RomNumber As Integer
    End Structure

End Module
End Namespace
