' Holds the shared state of a form drawn through DirectDraw surfaces, with DirectSound buffers,
' media player objects, timers, ini readers and worker threads kept as fields for the rest of the
' class. Input arrives as three kinds of code, and LookupKey, LookupAppCommand and LookupRaw each
' turn one kind into a single MCEButton value, with Unknown for anything unmatched. Settings go
' through iniReadString and iniReadInteger, which let a theme file override the main ini while
' UsingTheme is set, so both readers must be loaded before the first read. The art download
' helpers pass the shared Art_ values to AlbumArt, and the intro sound helper plays IntroWav only
' when SoundOn is set.
Imports System.Threading
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports RalveRix.BassLib2
Imports RalveRix.ShellLink
Imports System.ComponentModel

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so methods elsewhere in the class can attach to these controls and
    ''' timers through Handles clauses; assigning a new object to one of these fields moves those
    ''' handlers to the new object.
    ''' </summary>
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TimerLCD As System.Windows.Forms.Timer
    Friend WithEvents AxWindowsMediaPlayer1 As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents TimerFade As System.Windows.Forms.Timer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TimerPlayList As System.Windows.Forms.Timer
    Friend WithEvents ScreenSaver As System.Windows.Forms.Timer

    Private components As System.ComponentModel.IContainer

#Region "Variables"

    ' Version Number
    Public Const versionnumber As String = "6.14"

    Public MousePos As POINTAPI
    Private Threadreg As Thread
    ''' <summary>
    ''' Rectangle is a structure, so each of these fields holds an all-zero rectangle from the start
    ''' rather than Nothing, and assigning one to another copies the value.
    ''' </summary>
    Private desrect22 As Rectangle
    Private srcrecttx As Rectangle
    Private desrecttx As Rectangle
    Private srcrect22 As Rectangle
    Private srcrect221 As Rectangle
    ''' <summary>
    ''' Both scale factors start at 0.0 until assigned; a Double division by either before then
    ''' yields infinity or NaN instead of throwing.
    ''' </summary>
    Private lscale As Double
    Private lscale2 As Double
    Private mouseposx3 As Integer
    Private mouseposy3 As Integer
    ''' <summary>
    ''' These start as Nothing and 0 until assigned.
    ''' </summary>
    Private gxIP As String
    Private gxPort As Integer
    ''' <summary>
    ''' The Thread object is built along with each form instance and bound to ThreadSendEnter, but
    ''' it is not started here; a Thread can be started only once, so a second Start on this same
    ''' field throws rather than running the method again.
    ''' </summary>
    Private ThreadSendEnt As New Thread(AddressOf ThreadSendEnter)
    Private BadInstall As Boolean

    'RAWINPUT STUFF
    Private Const WM_KEYDOWN As Integer = 256 '/* key down */

    ''' <summary>
    ''' In hexadecimal, 793 is &amp;H319, 256 is &amp;H100 and 255 is &amp;HFF.
    ''' </summary>
    Private Const WM_APPCOMMAND As Integer = 793 '/* appcommand */

    Private Const WM_INPUT As Integer = 255 '/* raw input data */

    ''' <summary>
    ''' 268435459 is &amp;H10000003, the command that asks GetRawInputData for the input data itself
    ''' rather than its header.
    ''' </summary>
    Private Const RID_INPUT As Integer = 268435459 'getting raw data from a message

    ''' <summary>
    ''' These three match the dwType field of a raw input header.
    ''' </summary>
    Private Const RIM_TYPEMOUSE As Integer = 0 '/* Mouse type */

    Private Const RIM_TYPEKEYBOARD As Integer = 1 '/* Keyboard type */

    Private Const RIM_TYPEHID As Integer = 2 '/* HID Type */

    Private MCEWindow As WINDOWPLACEMENT

    ''' <summary>
    ''' Both arrays are Nothing until sized with ReDim or assigned, so indexing them or reading
    ''' Length before then throws a NullReferenceException.
    ''' </summary>
    Private desarray() As Integer
    Private srcarray() As Integer

    Private description As Microsoft.DirectX.DirectDraw.SurfaceDescription

    Private ck As Microsoft.DirectX.DirectDraw.ColorKey

    Private _button As MCEButton


    Private _intChar As Integer

    Private notdrawn As Boolean

    Private connectcounter As Integer

    ''' <summary>
    ''' Both pointers start as IntPtr.Zero until assigned.
    ''' </summary>
    Private srcptr As IntPtr

    Private desptr As IntPtr

    ''' <summary>
    ''' Enum fields hold the numeric value 0 until assigned.
    ''' </summary>
    Private DrawWait As Microsoft.DirectX.DirectDraw.DrawFlags

    Private DrawFastWait As Microsoft.DirectX.DirectDraw.DrawFastFlags

    Private CreatedMediafont As Boolean

    Private ThreadExtender As Thread

    Private amoffset As Integer

    Private desrect As Rectangle

    Private ThreadLoadWMP As Thread

#End Region

    ''' <summary>
    ''' Each thread field is Nothing until a Thread is created for it, so any Join or IsAlive check
    ''' must test for Nothing first.
    ''' </summary>
    Private thread1 As Thread

    Private thread2 As Thread

    Private threadsnap As Thread

    Private threadopenvideo As Thread

    Private bmpback As Bitmap

    ''' <summary>
    ''' Dim at class level makes a private field, so these behave the same as the Private
    ''' declarations around them.
    ''' </summary>
    Dim ypos As Integer


    Private g2 As Graphics

    Dim g As Graphics

    Private CPFontBitmap As Bitmap

    Private srcrect As Rectangle

    Public HDC2 As IntPtr

    Public ROTDC As IntPtr

    Private threadpw As System.Threading.Thread

    Private srcrectw As Rectangle

    Dim largefontoffset As Integer


    Dim joy As joystick
    Dim keyboard As keyboard
    Private needRestore As Boolean

    Dim titleoffset As Integer

    ''' <summary>
    ''' These frame arrays are Nothing until allocated; the Public ones can be read and replaced by
    ''' any code holding the form.
    ''' </summary>
    Private menutextframe() As Rectangle
    Private menutextframe2() As Rectangle
    Public menutextframe3() As Rectangle
    Public standardtextframe() As Rectangle
    Public standardtextframe2() As Rectangle
    Public ICONframe() As Rectangle
    Public menutextframe4() As Rectangle
    Private menutextframe6() As Rectangle
    Private menutextframe7() As Rectangle

    Private ble As Microsoft.DirectX.DirectDraw.DrawEffects
    Private bleflip As Microsoft.DirectX.DirectDraw.DrawEffects

    Private desrectw As Rectangle

    Private VidStop As Boolean

    Dim hr As String
    Dim ampm As String

    ''' <summary>
    ''' Surface fields start as Nothing and must be created from a DirectDraw device before any blit
    ''' uses them.
    ''' </summary>
    Dim SurfaceWindow As Microsoft.DirectX.DirectDraw.Surface


    Private isrun2 As Boolean
    Private surfacesmalldialog As Microsoft.DirectX.DirectDraw.Surface
    Private BackBak As Microsoft.DirectX.DirectDraw.Surface
    Private BackBak2 As Microsoft.DirectX.DirectDraw.Surface

    Private SurfaceBackRotated As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceBackRotatedSrc As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceBackRotatedBack As Microsoft.DirectX.DirectDraw.Surface


    Private surfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private startsurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private savesurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private emusurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private videosurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private daphsurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private jukesurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private picsurfacebak As Microsoft.DirectX.DirectDraw.Surface

    Private surfacepleasewait As Microsoft.DirectX.DirectDraw.Surface
    Private surfacepleasewaitbar As Microsoft.DirectX.DirectDraw.Surface

    Private Radiosurfacebak As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceBlack As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceControls As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceControlsStop As Microsoft.DirectX.DirectDraw.Surface


    ''' <summary>
    ''' Nothing until sized; after ReDim every slot is a separate Surface reference that itself
    ''' starts as Nothing.
    ''' </summary>
    Dim surfacevideos() As Microsoft.DirectX.DirectDraw.Surface

    Dim str1 As String
    Dim str2 As String

    Private surfaceMCEfocus As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceMCEselect As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceBackfocus As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceBackselect As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceHelpfocus As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceHelpselect As Microsoft.DirectX.DirectDraw.Surface

    Private snapbitmap2 As Bitmap
    Dim img As Image

    Dim hdc As IntPtr

    Private surfaceVolGreen As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceVolGrey As Microsoft.DirectX.DirectDraw.Surface

    Dim capturescreen As ScreenCapture
    ''' <summary>
    ''' Unlike most fields here, this PictureBox is created along with each form instance rather
    ''' than assigned later.
    ''' </summary>
    Dim pic As New PictureBox
    Private SurfaceICONS As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS1 As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS2 As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS3 As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS4 As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS5 As Microsoft.DirectX.DirectDraw.Surface
    Private SurfaceICONS6 As Microsoft.DirectX.DirectDraw.Surface

    Private backbak3 As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetopleft As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetopmid As Microsoft.DirectX.DirectDraw.Surface
    Private surfacemenufont As Microsoft.DirectX.DirectDraw.Surface
    Private surfacegamefont As Microsoft.DirectX.DirectDraw.Surface
    Private surfacegamefontstandard As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceblackgamefont As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceblacksmallgamefont As Microsoft.DirectX.DirectDraw.Surface
    Private surfacegamefontfaded As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetitlefont As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetitlefont1 As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetitlefont2 As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetitlefont3 As Microsoft.DirectX.DirectDraw.Surface
    Private surfacetitlefont4 As Microsoft.DirectX.DirectDraw.Surface

    Private surfacedialog As Microsoft.DirectX.DirectDraw.Surface

    Private SelectWav As Microsoft.DirectX.DirectSound.SecondaryBuffer

    Private surfacecp As Microsoft.DirectX.DirectDraw.Surface

    Dim minusmenuarcademode As Integer

    Private surfaceintrologo As Microsoft.DirectX.DirectDraw.Surface

    Private tickLast As Integer

    ''' <summary>
    ''' back is the only Public surface field, so code outside the form can reach it as well.
    ''' </summary>
    Private draw As Microsoft.DirectX.DirectDraw.Device
    Private front As Microsoft.DirectX.DirectDraw.Surface
    Public back As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceunselected As Microsoft.DirectX.DirectDraw.Surface

    Private vol As VolControl.Class1
    Private surfaceexitnofocus As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceexitfocus As Microsoft.DirectX.DirectDraw.Surface

    Dim HideOSProcess As Process

    Private surfacehomenofocus As Microsoft.DirectX.DirectDraw.Surface
    Private surfacehomefocus As Microsoft.DirectX.DirectDraw.Surface

    Dim FCount As Integer

    Private surfaceexitselect As Microsoft.DirectX.DirectDraw.Surface

    Private surfacearrowup As Microsoft.DirectX.DirectDraw.Surface
    Private surfacearrowuppressed As Microsoft.DirectX.DirectDraw.Surface
    Private surfacearrowdown As Microsoft.DirectX.DirectDraw.Surface
    Private surfacearrowdownpressed As Microsoft.DirectX.DirectDraw.Surface

    Private surfaceVideo As Microsoft.DirectX.DirectDraw.Surface


    Private AlbumArt As ArtDownloader.Class1

    Private surfaceselected1 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected2 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected3 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected4 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected5 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected6 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected7 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected8 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected9 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected10 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected11 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected12 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected13 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected14 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected15 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected16 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected17 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected18 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected19 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected20 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected21 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected22 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected23 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected24 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected25 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected26 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected27 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected28 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected29 As Microsoft.DirectX.DirectDraw.Surface
    Private surfaceselected30 As Microsoft.DirectX.DirectDraw.Surface

    Private surfacesnap1 As Microsoft.DirectX.DirectDraw.Surface
    Private surfacesnap2 As Microsoft.DirectX.DirectDraw.Surface

    Private desrect6 As Rectangle
    Private srcrect6 As Rectangle


    Private MAMEPathChanged As Boolean
    Private ValidatedEMUS As Boolean

    ''' <summary>
    ''' wm is declared without WithEvents, so its events cannot be bound by Handles clauses, unlike
    ''' AxWindowsMediaPlayer1.
    ''' </summary>
    Dim wm As WMPLib.WindowsMediaPlayer

    Dim surfacegameexlogo As Microsoft.DirectX.DirectDraw.Surface

    ''' <summary>
    ''' iniReadString and iniReadInteger read ini on every call and themeini whenever UsingTheme is
    ''' set, so those two must be assigned first or the helpers throw a NullReferenceException.
    ''' </summary>
    Public ini As IniReader
    Public Gameini As IniReader
    Public GameStatsini As IniReader
    Public themeini As IniReader
    Public controlsini As IniReader

    ''' <summary>
    ''' A DirectSound SecondaryBuffer is built from a Device, so ApplicationDevice has to exist
    ''' before these buffers can be created.
    ''' </summary>
    Dim IntroWav As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim FocusWav As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim LaunchWav As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim ExitSaverWav As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Dim ApplicationDevice As Microsoft.DirectX.DirectSound.Device


    Private bs As Global.RalveRix.BassLib2.Bass

    Private mp3stream As Integer
    Private gamemp3stream As Integer

    Private ShellLnk As Global.RalveRix.ShellLink.ShellShortcut

    Private IsNewReg As String





    ''' <summary>
    ''' Because both are WithEvents, assigning a new Video or browser object unhooks handlers from
    ''' the old one and hooks them to the new one.
    ''' </summary>
    Private WithEvents ourVideo As Microsoft.DirectX.AudioVideoPlayback.Video

    Private WithEvents axWebBrowser1 As AxSHDocVw.AxWebBrowser

#Region " Button Lookup"

    ''' <summary>
    ''' Codes are Windows virtual key codes: 13 Enter, 27 Escape, 37 to 40 the arrows, 48 to 57 the
    ''' top-row digits.
    ''' </summary>
    Private Function LookupKey(ByVal intKeyCode As Integer) As MCEButton
        ' Each case is an exact match on one key code; for example an incoming 39 returns
        ' MoveRight, while 65, the A key, falls to Unknown.
        Select Case intKeyCode
            Case 13
                Return MCEButton.OK
            Case 27
                Return MCEButton.Clear
            Case 37
                Return MCEButton.MoveLeft
            Case 38
                Return MCEButton.MoveUp
            Case 39
                Return MCEButton.MoveRight
            Case 40
                Return MCEButton.MoveDown
            ' 48 to 57 map in order, so code 48 + n gives Number n; for example 53 is 48 + 5 and
            ' returns Number5.
            Case 48
                Return MCEButton.Number0
            Case 49
                Return MCEButton.Number1
            Case 50
                Return MCEButton.Number2
            Case 51
                Return MCEButton.Number3
            Case 52
                Return MCEButton.Number4
            Case 53
                Return MCEButton.Number5
            Case 54
                Return MCEButton.Number6
            Case 55
                Return MCEButton.Number7
            Case 56
                Return MCEButton.Number8
            Case 57
                Return MCEButton.Number9
            ' 58 is also read as Number0, so two codes give the same button.
            Case 58
                Return MCEButton.Number0
            ' Keys not listed, including the numeric keypad digits, return Unknown.
            Case Else
                Return MCEButton.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Each case is an exact match on the whole value, and every value is a multiple of 65536, so
    ''' the command sits in the upper 16 bits; any extra bit in either half yields Unknown.
    ''' </summary>
    Private Function LookupAppCommand(ByVal intAppCode As Integer) As MCEButton
        ' Example: an input of 786432 is 12 * 65536 and returns Replay, while 786433 differs only
        ' in the lower half and returns Unknown.
        Select Case intAppCode
            ' 65536 is 1 * 65536, 720896 is 11 * 65536 and 851968 is 13 * 65536.
            Case 65536
                Return MCEButton.Back
            Case 720896
                Return MCEButton.Skip
            Case 786432
                Return MCEButton.Replay
            Case 851968
                Return MCEButton.Stop
            ' From here the upper half also carries &H1000, e.g. 271450112 is &H102E * 65536, so
            ' the same command without that bit falls to Unknown.
            Case 271450112
                Return MCEButton.Play
            ' Each case from Play on is the one before plus 65536, so the upper half steps from
            ' &H102E up to &H1034 for ChannelDown; 271843328 - 271450112 = 393216 = 6 * 65536.
            Case 271515648
                Return MCEButton.Pause
            Case 271581184
                Return MCEButton.Record
            Case 271646720
                Return MCEButton.Forward
            Case 271712256
                Return MCEButton.Rewind
            Case 271777792
                Return MCEButton.ChannelUp
            Case 271843328
                Return MCEButton.ChannelDown
            Case Else
                Return MCEButton.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Only the second byte picks the button; the first byte is looked at for 36 alone.
    ''' </summary>
    Private Function LookupRaw(ByVal intRawByte1 As Byte, ByVal intRawByte2 As Byte) As MCEButton
        ' Example: bytes (3, 36) give DVDMenu, (2, 36) give Unknown, and (0, 226) give Mute
        ' because the first byte is ignored there.
        Select Case intRawByte2
            Case 9
                Return MCEButton.MoreInfo
            Case 36
                ' A 36 with any other first byte is Unknown, not DVDMenu.
                If intRawByte1 = 1 OrElse intRawByte1 = 3 Then
                    Return MCEButton.DVDMenu
                End If
                Return MCEButton.Unknown
            ' Two second-byte values, 32 and 37, both give LiveTV.
            Case 32, 37
                Return MCEButton.LiveTV
            ' 70 through 77 are consecutive and map in order from MyTV to DVDSubtitle; the next
            ' value, 78, falls to Unknown.
            Case 70
                Return MCEButton.MyTV
            Case 71
                Return MCEButton.MyMusic
            Case 72
                Return MCEButton.RecordedTV
            Case 73
                Return MCEButton.MyPictures
            Case 74
                Return MCEButton.MyVideos
            Case 75
                Return MCEButton.DVDAngle
            Case 76
                Return MCEButton.DVDAudio
            Case 77
                Return MCEButton.DVDSubtitle
            Case 128
                Return MCEButton.OEM1
            Case 129
                Return MCEButton.OEM2
            Case 141
                Return MCEButton.Guide
            Case 226
                Return MCEButton.Mute
            ' VolumeUp and VolumeDown sit one apart at 233 and 234, while values 227 to 232
            ' between Mute and them give Unknown.
            Case 233
                Return MCEButton.VolumeUp
            Case 234
                Return MCEButton.VolumeDown
            Case Else
                Return MCEButton.Unknown
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Uses the Art_ values as they stand at the call, so they must be set first, and AlbumArt must
    ''' already exist.
    ''' </summary>
    Public Sub DownloadAlbumName()
        ' There is no Try block here, so an exception from DownloadArt, or from AlbumArt still
        ' being Nothing, reaches the caller.
        AlbumArt.DownloadArt(Art_PATH, Art_FILE, Art_Album, Art_ArtistAlbum, Art_Artist)
    End Sub

    ''' <summary>
    ''' Same inputs and preconditions as DownloadAlbumName, but fetches DVD art.
    ''' </summary>
    Public Sub DownloadDVDName()
        ' As in DownloadAlbumName, no errors are caught here.
        AlbumArt.DownloadDVDArt(Art_PATH, Art_FILE, Art_Album, Art_ArtistAlbum, Art_Artist)
    End Sub

    ''' <summary>
    ''' With UsingTheme set, a non-empty theme entry wins over the main ini, and themeini must then
    ''' be loaded. The default is only returned when the theme entry is empty and the main ini lacks
    ''' the key.
    ''' </summary>
    Public Function iniReadString(ByVal Section As String, ByVal Value As String, ByVal defaultvalue As String) As String
        ' UsingTheme is read on each call, so switching it takes effect on the next read. Example:
        ' a theme entry Big and a main entry Small give Big; an empty theme entry gives Small;
        ' both missing give defaultvalue.
        If UsingTheme Then
            ' Compared without trimming, so a theme entry of only spaces counts as set and is
            ' returned as is, unlike iniReadInteger.
            If themeini.ReadString(Section, Value, "") <> "" Then
                ' The theme file is read twice; the first read only tests for presence.
                Return themeini.ReadString(Section, Value, defaultvalue)
            Else
                Return ini.ReadString(Section, Value, defaultvalue)
            End If
        Else
            Return ini.ReadString(Section, Value, defaultvalue)
        End If
    End Function

    ''' <summary>
    ''' Integer counterpart of iniReadString: presence in the theme is tested through the string
    ''' value, then the entry is read again as an integer. Example: a theme entry 5 and a main entry
    ''' 10 give 5, while a theme entry of three spaces gives 10.
    ''' </summary>
    Public Function iniReadInteger(ByVal Section As String, ByVal Value As String, ByVal defaultvalue As Integer) As Integer
        If UsingTheme Then
            ' Trimmed here, so a blank or whitespace-only theme entry falls back to the main ini.
            If Trim(themeini.ReadString(Section, Value, "")) <> "" Then
                ' Once the trimmed theme string is non-empty, this branch is taken whatever it
                ' contains, so a non-numeric theme entry is handled by themeini.ReadInteger alone
                ' and the main ini is not consulted.
                Return themeini.ReadInteger(Section, Value, defaultvalue)
            Else
                Return ini.ReadInteger(Section, Value, defaultvalue)
            End If
        Else
            Return ini.ReadInteger(Section, Value, defaultvalue)
        End If
    End Function

#Region "Playing Sounds"

    ''' <summary>
    ''' Errors are swallowed, so a missing IntroWav buffer or failed playback leaves the screen
    ''' silent rather than reaching the caller.
    ''' </summary>
    Sub PlayIntroSoundSub()
        ' Log runs inside the Try, so if logging throws, playback is skipped as well and the
        ' caller sees nothing.
        Try
            ' Logged before the SoundOn check, so the line appears even when sound is off.
            Call Log("Playing intro sound file")
            ' SoundOn is read at each call, so turning sound off takes effect on the next call
            ' without touching IntroWav.
            If SoundOn = True Then
                ' Priority 0 and no play flags, so the buffer plays once from its current position
                ' rather than looping.
                IntroWav.Play(0, 0)
            End If
        Catch
        End Try

    End Sub

#End Region
End Class
