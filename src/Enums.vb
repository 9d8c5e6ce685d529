Imports System.Runtime.InteropServices

''' <summary>
''' Media Center remote buttons. Keys carry their virtual-key code (LookupKey), app commands
''' 1000 + their APPCOMMAND_ number (LookupAppCommand), raw HID buttons 2000 + their usage code
''' (LookupRaw), so that no two buttons share a value.
''' </summary>
Public Enum MCEButton
    Unknown = 0
    OK = 13
    Clear = 27
    MoveLeft = 37
    MoveUp = 38
    MoveRight = 39
    MoveDown = 40
    Number0 = 48
    Number1 = 49
    Number2 = 50
    Number3 = 51
    Number4 = 52
    Number5 = 53
    Number6 = 54
    Number7 = 55
    Number8 = 56
    Number9 = 57
    Back = 1001          ' APPCOMMAND_BROWSER_BACK
    Skip = 1011          ' APPCOMMAND_MEDIA_NEXTTRACK
    Replay = 1012        ' APPCOMMAND_MEDIA_PREVIOUSTRACK
    [Stop] = 1013        ' APPCOMMAND_MEDIA_STOP
    Play = 1046          ' APPCOMMAND_MEDIA_PLAY
    Pause = 1047
    Record = 1048
    Forward = 1049       ' APPCOMMAND_MEDIA_FAST_FORWARD
    Rewind = 1050
    ChannelUp = 1051
    ChannelDown = 1052
    MoreInfo = 2009
    MCE = 2013           ' the green start button
    DVDMenu = 2036
    LiveTV = 2037
    MyTV = 2070
    MyMusic = 2071
    RecordedTV = 2072
    MyPictures = 2073
    MyVideos = 2074
    DVDAngle = 2075
    DVDAudio = 2076
    DVDSubtitle = 2077
    OEM1 = 2128
    OEM2 = 2129
    Guide = 2141
    Mute = 2226
    VolumeUp = 2233
    VolumeDown = 2234
End Enum

''' <summary>Windows virtual-key codes.</summary>
Public Enum VirtualKeyCode
    Back = 8
    ControlKey = 17
    Alt = 18
    Escape = 27
    D1 = 49
    D9 = 57
    BrowserBack = 166
End Enum

''' <summary>dwType of a raw input header.</summary>
Public Enum RawInputType
    RIM_TYPEHID = 2
End Enum

''' <summary>GameListType numbers (the list types of DisplayFrame's Select block).</summary>
Public Enum eGameListType
    Video = 400      ' a video playing full screen
    News = 30        ' the web page that news items open
End Enum

''' <summary>GameListType numbers (the list types of DisplayFrame's Select block).</summary>
Public Enum ListType
    StartMenuType = 8
    tvfavorites = 7  ' game information page: LoadGameInfo + drawsnaps behave as for a game
    Video = 40
    DVD = 410
End Enum

''' <summary>GameListType of the extender's thread info; list types where one exists.</summary>
Public Enum RalveRixGameListMode
    GameListMode_Music = 10
    GameListMode_Trailer = 40
    GameListMode_VideoImages = 120
    GameListMode_Gxclock = 901
    GameListMode_gxcalendar = 902
End Enum

''' <summary>DialogBox.DialogInstruction values.</summary>
Public Enum Diags
    Command = 4      ' "game list needs updating": confirming runs the list update commands
End Enum

<StructLayout(LayoutKind.Sequential)>
Public Structure RAWINPUTDEVICE
    Public usUsagePage As Short
    Public usUsage As Short
    Public dwFlags As Integer
    Public hwndTarget As IntPtr
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure RAWINPUTHEADER
    Public dwType As Integer
    Public dwSize As Integer
    Public hDevice As IntPtr
    Public wParam As IntPtr
End Structure

''' <summary>
''' The fixed part of RAWHID. Its bRawData bytes follow the structure: WndProc reads them at
''' buffer + Marshal.SizeOf(RAWINPUT), so they are not a field here.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure RAWHID
    Public dwSizeHid As Integer
    Public dwCount As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure RAWINPUT
    Public header As RAWINPUTHEADER
    Public hid As RAWHID
End Structure
