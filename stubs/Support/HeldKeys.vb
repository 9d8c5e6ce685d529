' Stand-in support: the keys held in this program's own windows, as Windows' key-state and
' DirectInput's keyboard would report them. Shared by the key-state and DirectInput stand-ins.
Namespace StandIn
    Public Class HeldKeys
        Implements IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_SYSKEYUP As Integer = &H105
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONUP As Integer = &H202
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_RBUTTONUP As Integer = &H205

        Private Shared ReadOnly down As New List(Of Integer)
        Private Shared ReadOnly pressedSince As New List(Of Integer)
        Private Shared started As Boolean

        ''' <summary>Starts watching the program's messages (once).</summary>
        Public Shared Sub Watch()
            SyncLock down
                If started Then Return
                started = True
            End SyncLock
            Application.AddMessageFilter(New HeldKeys)
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Select Case m.Msg
                Case WM_KEYDOWN, WM_SYSKEYDOWN : Press(m.WParam.ToInt32 And &HFF)
                Case WM_KEYUP, WM_SYSKEYUP : Release(m.WParam.ToInt32 And &HFF)
                Case WM_LBUTTONDOWN : Press(Keys.LButton)
                Case WM_LBUTTONUP : Release(Keys.LButton)
                Case WM_RBUTTONDOWN : Press(Keys.RButton)
                Case WM_RBUTTONUP : Release(Keys.RButton)
            End Select
            Return False
        End Function

        ''' <summary>Records a key going down (virtual-key code); the generic Shift/Control/Menu
        ''' codes follow their left-hand keys.</summary>
        Public Shared Sub Press(vk As Integer)
            SyncLock down
                If Not down.Contains(vk) Then down.Add(vk)
                If Not pressedSince.Contains(vk) Then pressedSince.Add(vk)
            End SyncLock
        End Sub

        Public Shared Sub Release(vk As Integer)
            SyncLock down
                down.Remove(vk)
            End SyncLock
        End Sub

        Public Shared Function IsDown(vk As Integer) As Boolean
            Watch()
            SyncLock down
                Select Case vk
                    Case Keys.ShiftKey : Return down.Contains(Keys.ShiftKey) OrElse down.Contains(Keys.LShiftKey) OrElse down.Contains(Keys.RShiftKey)
                    Case Keys.ControlKey : Return down.Contains(Keys.ControlKey) OrElse down.Contains(Keys.LControlKey) OrElse down.Contains(Keys.RControlKey)
                    Case Keys.Menu : Return down.Contains(Keys.Menu) OrElse down.Contains(Keys.LMenu) OrElse down.Contains(Keys.RMenu)
                    Case Keys.LShiftKey : Return down.Contains(vk) OrElse down.Contains(Keys.ShiftKey)
                    Case Keys.LControlKey : Return down.Contains(vk) OrElse down.Contains(Keys.ControlKey)
                    Case Keys.LMenu : Return down.Contains(vk) OrElse down.Contains(Keys.Menu)
                End Select
                Return down.Contains(vk)
            End SyncLock
        End Function

        ''' <summary>True once if the key went down since the last call for it (GetAsyncKeyState's low bit).</summary>
        Public Shared Function TakePressed(vk As Integer) As Boolean
            Watch()
            SyncLock down
                Return pressedSince.Remove(vk)
            End SyncLock
        End Function

        ''' <summary>The virtual-key codes held now, in the order they went down.</summary>
        Public Shared Function Held() As Integer()
            Watch()
            SyncLock down
                Return down.ToArray()
            End SyncLock
        End Function
    End Class
End Namespace
