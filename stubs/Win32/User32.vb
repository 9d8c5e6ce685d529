' Stand-in for the user32.dll functions the program declared (key state, windows, mouse and
' keyboard input, icons, system parameters, raw input): they act on this program's own windows
' only, and do nothing to other processes.
Imports System.Reflection

Namespace StandIn.Win32
    Public Module User32
        Private Const KEYEVENTF_KEYUP As Integer = 2
        Private ReadOnly icons As New Dictionary(Of IntPtr, Icon)

        ''' <summary>Values given to SystemParametersInfo, by action.</summary>
        Public ReadOnly SystemParameters As New Dictionary(Of Long, String)

        ''' <summary>High bit (negative) while the key is held in this program's windows; low bit
        ''' when it went down since the last call for it.</summary>
        Public Function GetAsyncKeyState(ByVal vKey As Long) As Integer
            Dim vk As Integer = CInt(vKey And &HFF)
            Dim r As Integer = If(HeldKeys.IsDown(vk), -32768, 0)
            If HeldKeys.TakePressed(vk) Then r = r Or 1
            Return r
        End Function

        Public Function GetKeyState(ByVal nVirtKey As Long) As Integer
            Return If(HeldKeys.IsDown(CInt(nVirtKey And &HFF)), -32768, 0)
        End Function

        ''' <summary>Presses or releases (dwFlags 2) a key in this program: the key state follows, and
        ''' the active form gets KeyDown/KeyUp from its message loop.</summary>
        Public Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Long, ByVal dwExtraInfo As Long)
            Dim up As Boolean = (dwFlags And KEYEVENTF_KEYUP) <> 0
            If up Then HeldKeys.Release(bVk) Else HeldKeys.Press(bVk)
            Dim f As Form = Form.ActiveForm
            If f Is Nothing Then
                For Each o As Form In Application.OpenForms
                    If o.Visible Then f = o
                Next
            End If
            If f Is Nothing OrElse Not f.IsHandleCreated Then Return
            Dim m As MethodInfo = GetType(Control).GetMethod(If(up, "OnKeyUp", "OnKeyDown"), BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim e As New KeyEventArgs(CType(bVk, Keys))
            Try
                f.BeginInvoke(New Action(Sub() m.Invoke(f, New Object() {e})))
            Catch ex As InvalidOperationException ' the form is closing: Windows drops the key too
            End Try
        End Sub

        ''' <summary>Moves the cursor (flag 1; &amp;H8000 absolute on a 0-65535 scale) and records the
        ''' buttons as held keys (2/4 left, 8/16 right).</summary>
        Public Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
            If (dwFlags And 1) <> 0 Then
                If (dwFlags And &H8000) <> 0 Then
                    Dim b As Rectangle = Screen.PrimaryScreen.Bounds
                    Cursor.Position = New Point(b.X + CInt(CLng(dx) * b.Width \ 65536), b.Y + CInt(CLng(dy) * b.Height \ 65536))
                Else
                    Dim p As Point = Cursor.Position
                    Cursor.Position = New Point(p.X + dx, p.Y + dy)
                End If
            End If
            If (dwFlags And 2) <> 0 Then HeldKeys.Press(Keys.LButton)
            If (dwFlags And 4) <> 0 Then HeldKeys.Release(Keys.LButton)
            If (dwFlags And 8) <> 0 Then HeldKeys.Press(Keys.RButton)
            If (dwFlags And 16) <> 0 Then HeldKeys.Release(Keys.RButton)
        End Sub

        Private Function Own(ByVal hwnd As IntPtr) As Control
            If hwnd = IntPtr.Zero Then Return Nothing
            Return Control.FromHandle(hwnd)
        End Function

        Private Sub OnUi(ByVal c As Control, ByVal a As Action)
            If c.InvokeRequired Then c.Invoke(a) Else a()
        End Sub

        ''' <summary>0 hides, 2/6/7 minimise, 3 maximises, 1/9 restore, others show; own windows only.</summary>
        Public Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Integer
            Dim c As Control = Own(hwnd)
            If c Is Nothing Then Return 0
            Dim was As Boolean = c.Visible
            OnUi(c, Sub()
                        Dim f As Form = TryCast(c, Form)
                        Select Case nCmdShow
                            Case 0 : c.Visible = False
                            Case 2, 6, 7 : If f IsNot Nothing Then f.WindowState = FormWindowState.Minimized
                            Case 3 : c.Visible = True : If f IsNot Nothing Then f.WindowState = FormWindowState.Maximized
                            Case 1, 9 : c.Visible = True : If f IsNot Nothing Then f.WindowState = FormWindowState.Normal
                            Case Else : c.Visible = True
                        End Select
                    End Sub)
            Return If(was, 1, 0)
        End Function

        ''' <summary>Minimises an own window (as Windows' CloseWindow does).</summary>
        Public Function CloseWindow(ByVal hwnd As IntPtr) As Boolean
            Dim f As Form = TryCast(Own(hwnd), Form)
            If f Is Nothing Then Return False
            OnUi(f, Sub() f.WindowState = FormWindowState.Minimized)
            Return True
        End Function

        Public Function SetForegroundWindow(ByVal hwnd As IntPtr) As Long
            Dim f As Form = TryCast(Own(hwnd), Form)
            If f Is Nothing Then Return 0
            OnUi(f, Sub() f.Activate())
            Return 1
        End Function

        Public Function BringWindowToTop(ByVal hwnd As IntPtr) As Long
            Dim c As Control = Own(hwnd)
            If c Is Nothing Then Return 0
            OnUi(c, Sub() c.BringToFront())
            Return 1
        End Function

        ''' <summary>Finds an open form of this program by caption (lpsz2); anything else is 0.</summary>
        Public Function FindWindowEx(ByVal hWnd1 As IntPtr, ByVal hWnd2 As IntPtr, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
            If String.IsNullOrEmpty(lpsz2) Then Return IntPtr.Zero
            For Each f As Form In Application.OpenForms
                If f.Text = lpsz2 Then Return f.Handle
            Next
            Return IntPtr.Zero
        End Function

        ''' <summary>Keeps the value; changes nothing on this machine.</summary>
        Public Function SystemParametersInfo(ByVal uAction As Long, ByVal uParam As Integer, ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer
            SyncLock SystemParameters
                SystemParameters(uAction) = lpvParam
            End SyncLock
            Return 1
        End Function

        ''' <summary>Loads the icon file named (0 when it can't); the handle lives until DestroyIcon.</summary>
        Public Function LoadImage(ByVal Hinstance As Integer, ByVal name As String, ByVal type As Integer, ByVal width As Integer, ByVal height As Integer, ByVal load As Integer) As IntPtr
            Try
                Dim ico As New Icon(New MemoryStream(File.ReadAllBytes(name)))
                SyncLock icons
                    icons(ico.Handle) = ico
                End SyncLock
                Return ico.Handle
            Catch
                Return IntPtr.Zero
            End Try
        End Function

        Public Function DestroyIcon(ByVal Hinstance As IntPtr) As Boolean
            Dim ico As Icon = Nothing
            SyncLock icons
                If Not icons.TryGetValue(Hinstance, ico) Then Return False
                icons.Remove(Hinstance)
            End SyncLock
            ico.Dispose()
            Return True
        End Function

        ''' <summary>Raw input blocks (RAWINPUT with its report) by handle. No raw-input device is
        ''' here, so none arrives; only a test puts one in.</summary>
        Public ReadOnly RawInputBlocks As New Dictionary(Of IntPtr, Byte())

        ''' <summary>Without a buffer, the block's size (0 for an unknown handle); with one, the block
        ''' copied and its size, or -1 when there is none or the buffer is smaller.</summary>
        Public Function GetRawInputData(ByVal hRawInput As IntPtr, ByVal uiCommand As Integer, ByVal pData As IntPtr, ByRef byRefpcbSize As Integer, ByVal cbSizeHeader As Integer) As Integer
            Dim block As Byte() = Nothing
            If Not RawInputBlocks.TryGetValue(hRawInput, block) Then block = New Byte() {}
            If pData = IntPtr.Zero Then byRefpcbSize = block.Length : Return 0
            If block.Length = 0 OrElse byRefpcbSize < block.Length Then Return -1
            Runtime.InteropServices.Marshal.Copy(block, 0, pData, block.Length)
            Return block.Length
        End Function
    End Module
End Namespace
