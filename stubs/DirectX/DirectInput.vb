' Stand-in for Managed DirectX DirectInput: one keyboard reporting the keys held in the program's own
' windows (StandIn.HeldKeys) as DirectInput keys; no game controller is attached (only a test
' attaches one, through Manager.AttachController).
Namespace Microsoft.DirectX.DirectInput

    Public Enum DeviceClass
        Keyboard = 3
        GameControl = 4
    End Enum

    Public Enum EnumDevicesFlags
        AttachedOnly = 1
    End Enum

    Public Enum DeviceDataFormat
        Keyboard = 1
        Joystick = 3
    End Enum

    <Flags> Public Enum CooperativeLevelFlags
        NonExclusive = 2
        Foreground = 4
        Background = 8
    End Enum

    Public Enum ParameterHow
        ById = 2
    End Enum

    ''' <summary>DirectInput keys; the values are the DIK scan codes (custom key settings store them).</summary>
    Public Enum Key
        None = 0
        Escape = 1 : D1 = 2 : D2 = 3 : D3 = 4 : D4 = 5 : D5 = 6 : D6 = 7 : D7 = 8 : D8 = 9 : D9 = 10 : D0 = 11
        Minus = 12 : [Equals] = 13 : BackSpace = 14 : Tab = 15
        Q = 16 : W = 17 : E = 18 : R = 19 : T = 20 : Y = 21 : U = 22 : I = 23 : O = 24 : P = 25
        LeftBracket = 26 : RightBracket = 27 : [Return] = 28 : LeftControl = 29
        A = 30 : S = 31 : D = 32 : F = 33 : G = 34 : H = 35 : J = 36 : K = 37 : L = 38
        SemiColon = 39 : Apostrophe = 40 : Grave = 41 : LeftShift = 42 : BackSlash = 43
        Z = 44 : X = 45 : C = 46 : V = 47 : B = 48 : N = 49 : M = 50
        Comma = 51 : Period = 52 : Slash = 53 : RightShift = 54 : Multiply = 55 : LeftAlt = 56 : Space = 57 : Capital = 58
        F1 = 59 : F2 = 60 : F3 = 61 : F4 = 62 : F5 = 63 : F6 = 64 : F7 = 65 : F8 = 66 : F9 = 67 : F10 = 68
        Numlock = 69 : Scroll = 70 : NumPad7 = 71 : NumPad8 = 72 : NumPad9 = 73 : Subtract = 74
        NumPad4 = 75 : NumPad5 = 76 : NumPad6 = 77 : Add = 78 : NumPad1 = 79 : NumPad2 = 80 : NumPad3 = 81 : NumPad0 = 82
        [Decimal] = 83 : OEM102 = 86 : F11 = 87 : F12 = 88 : F13 = 100 : F14 = 101 : F15 = 102
        PrevTrack = 144 : NextTrack = 153 : RightControl = 157 : Mute = 160 : PlayPause = 162 : MediaStop = 164
        VolumeDown = 174 : VolumeUp = 176 : WebHome = 178 : Divide = 181 : SysRq = 183 : RightAlt = 184
        Pause = 197 : Home = 199 : UpArrow = 200 : PageUp = 201 : LeftArrow = 203 : RightArrow = 205 : [End] = 207
        DownArrow = 208 : PageDown = 209 : Insert = 210 : Delete = 211 : LeftWindows = 219 : RightWindows = 220 : Apps = 221
        Sleep = 223 : WebSearch = 229 : WebFavorites = 230 : WebRefresh = 231 : WebStop = 232 : WebForward = 233
        WebBack = 234 : Mail = 236 : MediaSelect = 237
    End Enum

    Public Class InputException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class NotAcquiredException
        Inherits InputException
        Public Sub New()
            MyBase.New("The device is not acquired.")
        End Sub
    End Class

    Public Class InputLostException
        Inherits InputException
        Public Sub New()
            MyBase.New("Access to the input device has been lost.")
        End Sub
    End Class

    Public Structure InputRange
        Public Min As Integer, Max As Integer
        Public Sub New(min As Integer, max As Integer)
            Me.Min = min : Me.Max = max
        End Sub
    End Structure

    Public Structure JoystickState
        Private ReadOnly held As Byte()
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer

        Friend Sub New(xAxis As Integer, yAxis As Integer, buttons As Byte())
            X = xAxis : Y = yAxis : held = buttons
        End Sub

        ''' <summary>128 button bytes; a held button has its high bit (&amp;H80) set.</summary>
        Public Function GetButtons() As Byte()
            Dim b(127) As Byte
            If held IsNot Nothing Then held.CopyTo(b, 0)
            Return b
        End Function
    End Structure

    Public Class DeviceInstance
        Public ReadOnly Property InstanceGuid As Guid
        Public ReadOnly Property InstanceName As String
        Friend Sub New(guid As Guid, name As String)
            InstanceGuid = guid : InstanceName = name
        End Sub
    End Class

    Public Class DeviceObjectInstance
        Public ReadOnly Property ObjectId As Integer
    End Class

    Public Class DeviceList
        Implements IEnumerable
        Private ReadOnly items As New List(Of DeviceInstance)
        Friend Sub New(ParamArray list As DeviceInstance())
            items.AddRange(list)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class DeviceObjectList
        Implements IEnumerable
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New DeviceObjectInstance() {}.GetEnumerator()
        End Function
    End Class

    Public Class DeviceProperties
        Public Sub SetRange(how As ParameterHow, objectId As Integer, range As InputRange)
        End Sub
    End Class

    Public Class Manager
        Friend Shared ReadOnly KeyboardGuid As New Guid("6F1D2B61-D5A0-11CF-BFC7-444553540000")
        Friend Shared ReadOnly ControllerGuid As New Guid("6F1D2B70-D5A0-11CF-BFC7-444553540000")
        Friend Shared ControllerState As JoystickState
        Private Shared controllerName As String

        ''' <summary>One keyboard; a game controller only while a test has attached one.</summary>
        Public Shared Function GetDevices(deviceClass As DeviceClass, flags As EnumDevicesFlags) As DeviceList
            If deviceClass = DeviceClass.Keyboard Then Return New DeviceList(New DeviceInstance(KeyboardGuid, "Keyboard"))
            If controllerName IsNot Nothing Then Return New DeviceList(New DeviceInstance(ControllerGuid, controllerName))
            Return New DeviceList()
        End Function

        ''' <summary>For tests only (no controller is attached to this machine): attaches a game
        ''' controller under this name, its stick at x, y (in the range -1000 to 1000 the program
        ''' sets) and the buttons of these indexes held. A name of Nothing detaches it.</summary>
        Public Shared Sub AttachController(name As String, x As Integer, y As Integer, ParamArray held As Integer())
            Dim buttons(127) As Byte
            For Each i In held
                buttons(i) = &H80
            Next
            ControllerState = New JoystickState(x, y, buttons)
            controllerName = name
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Private Shared ReadOnly vkToKey As New Dictionary(Of Integer, Key)
        Private acquired As Boolean
        Private window As Control
        Private ReadOnly instance As Guid

        Shared Sub New()
            For vk = 0 To 255
                Dim name As String = Nothing
                Select Case vk
                    Case &H30 To &H39 : name = "D" & ChrW(vk)
                    Case &H41 To &H5A : name = ChrW(vk)
                    Case &H60 To &H69 : name = "NumPad" & (vk - &H60)
                    Case &H70 To &H7E : name = "F" & (vk - &H6F)
                End Select
                If name IsNot Nothing Then vkToKey(vk) = CType([Enum].Parse(GetType(Key), name), Key)
            Next
            Dim pairs = New Integer() {
                &H8, Key.BackSpace, &H9, Key.Tab, &HD, Key.Return, &H10, Key.LeftShift, &H11, Key.LeftControl, &H12, Key.LeftAlt,
                &H13, Key.Pause, &H14, Key.Capital, &H1B, Key.Escape, &H20, Key.Space, &H21, Key.PageUp, &H22, Key.PageDown,
                &H23, Key.End, &H24, Key.Home, &H25, Key.LeftArrow, &H26, Key.UpArrow, &H27, Key.RightArrow, &H28, Key.DownArrow,
                &H2C, Key.SysRq, &H2D, Key.Insert, &H2E, Key.Delete, &H5B, Key.LeftWindows, &H5C, Key.RightWindows, &H5D, Key.Apps,
                &H5F, Key.Sleep, &H6A, Key.Multiply, &H6B, Key.Add, &H6D, Key.Subtract, &H6E, Key.Decimal, &H6F, Key.Divide,
                &H90, Key.Numlock, &H91, Key.Scroll, &HA0, Key.LeftShift, &HA1, Key.RightShift, &HA2, Key.LeftControl,
                &HA3, Key.RightControl, &HA4, Key.LeftAlt, &HA5, Key.RightAlt, &HA6, Key.WebBack, &HA7, Key.WebForward,
                &HA8, Key.WebRefresh, &HA9, Key.WebStop, &HAA, Key.WebSearch, &HAB, Key.WebFavorites, &HAC, Key.WebHome,
                &HAD, Key.Mute, &HAE, Key.VolumeDown, &HAF, Key.VolumeUp, &HB0, Key.NextTrack, &HB1, Key.PrevTrack,
                &HB2, Key.MediaStop, &HB3, Key.PlayPause, &HB4, Key.Mail, &HB5, Key.MediaSelect, &HBA, Key.SemiColon,
                &HBB, Key.Equals, &HBC, Key.Comma, &HBD, Key.Minus, &HBE, Key.Period, &HBF, Key.Slash, &HC0, Key.Grave,
                &HDB, Key.LeftBracket, &HDC, Key.BackSlash, &HDD, Key.RightBracket, &HDE, Key.Apostrophe, &HE2, Key.OEM102}
            For i = 0 To pairs.Length - 1 Step 2
                vkToKey(pairs(i)) = CType(pairs(i + 1), Key)
            Next
        End Sub

        Public Sub New(instanceGuid As Guid)
            instance = instanceGuid
            StandIn.HeldKeys.Watch()
        End Sub

        Public Sub SetDataFormat(format As DeviceDataFormat)
        End Sub

        Public Sub SetCooperativeLevel(control As Control, flags As CooperativeLevelFlags)
            window = control
        End Sub

        Public ReadOnly Property Objects As DeviceObjectList = New DeviceObjectList
        Public ReadOnly Property Properties As DeviceProperties = New DeviceProperties

        Public ReadOnly Property CurrentJoystickState As JoystickState
            Get
                Poll()
                Return If(instance = Manager.ControllerGuid, Manager.ControllerState, New JoystickState)
            End Get
        End Property

        Public Sub Acquire()
            acquired = True
        End Sub

        Public Sub Unacquire()
            acquired = False
        End Sub

        Public Sub Poll()
            If Not acquired Then Throw New NotAcquiredException
        End Sub

        ''' <summary>The keys held now, in the order they went down.</summary>
        Public Function GetPressedKeys() As Key()
            Poll()
            Dim keys As New List(Of Key)
            For Each vk In StandIn.HeldKeys.Held()
                Dim k As Key
                If vkToKey.TryGetValue(vk, k) AndAlso Not keys.Contains(k) Then keys.Add(k)
            Next
            Return keys.ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            acquired = False
        End Sub
    End Class
End Namespace
