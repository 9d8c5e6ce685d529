' Finds attached DirectInput game controllers, prepares them for reading, and copies a
' controller's current state into the shared state field. InitDirectInput takes the configured
' device by case-insensitive name, or failing that every attached controller, into
' applicationDevices. It then sets each device's data format, cooperative level and axis ranges,
' and reads it once through GetData. GetData overwrites the shared state on each call, so the
' device read last decides its value. RefreshDevice releases all devices and runs InitDirectInput
' again.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectInput
Public Class joystick
    Public Shared state As JoystickState
    Public Shared PrevUsed As Boolean
    Public applicationDevices() As Microsoft.DirectX.DirectInput.Device = Nothing
    Public Shared numPOVs As Integer
    Function InitDirectInput() As Boolean

        Try
            ' One empty slot means applicationDevices(0) stays Nothing until a device is created,
            ' which the check below relies on.
            ReDim applicationDevices(0)

            If LogMainLoop = True Then If Not JoyDevice = "" Then Log("Looking for Device: " + JoyDevice)


            'Choose the configured device, otherwise every attached gaming device
            Dim UsedOne As Integer
            Dim Found As Boolean = False
            If Not JoyDevice = "" Then
                For Each instance As DeviceInstance In Manager.GetDevices(DeviceClass.GameControl, EnumDevicesFlags.AttachedOnly)
                    If LCase(JoyDevice) = LCase(instance.InstanceName) Then
                        applicationDevices(0) = New Microsoft.DirectX.DirectInput.Device(instance.InstanceGuid)
                        Found = True
                        ' Both paths stop at the first matching name; only the logging differs.
                        If Not LogMainLoop Then Exit For
                        Log("Device Created")
                        Exit For
                    End If
                Next instance
                If LogMainLoop = True Then If Not Found = True Then Log(JoyDevice + " Not attached. Trying First Device")
            End If
            ' Starting at -1 makes the first increment give index 0, so three attached controllers
            ' fill slots 0, 1 and 2.
            UsedOne = -1
            If Found = False Then
                For Each instance As DeviceInstance In Manager.GetDevices(DeviceClass.GameControl, EnumDevicesFlags.AttachedOnly)
                    UsedOne = UsedOne + 1

                    ' Grows the array by one per controller while keeping the devices already
                    ' created.
                    ReDim Preserve applicationDevices(UsedOne)
                    applicationDevices(UsedOne) = New Microsoft.DirectX.DirectInput.Device(instance.InstanceGuid)
                    'Display some useful information
                    If LogMainLoop = True Then Log("Using Device " + instance.InstanceName)
                Next instance

            End If

            ' Reached with Nothing when no name matched and no controller is attached.
            If applicationDevices(0) Is Nothing Then
                If LogMainLoop = True Then Log("Unable to create a joystick device")
                InitDirectInput = False
                Exit Function
            End If
            Dim axisRange As InputRange
            For ReusedInt = 0 To UBound(applicationDevices)
                applicationDevices(ReusedInt).SetDataFormat(DeviceDataFormat.Joystick)

                If Windowed = False Then
                    ' Background with NonExclusive lets input be read while the form lacks focus
                    ' and other programs share the device.
                    applicationDevices(ReusedInt).SetCooperativeLevel(Form.ActiveForm, CooperativeLevelFlags.Background Or CooperativeLevelFlags.NonExclusive)
                Else
                    applicationDevices(ReusedInt).SetCooperativeLevel(Form.ActiveForm, CooperativeLevelFlags.Background Or CooperativeLevelFlags.NonExclusive)
                End If

                ' A failure while setting ranges is swallowed so this device still gets its first
                ' read and later devices are still set up.
                Try
                    For Each ob As DeviceObjectInstance In applicationDevices(ReusedInt).Objects

                        ' The low two bits flag a relative or absolute axis, so only axes get the
                        ' -1000 to +1000 range and buttons and POVs are left alone.
                        If (ob.ObjectId And &H3) <> 0 Then
                            applicationDevices(ReusedInt).Properties.SetRange(ParameterHow.ById, ob.ObjectId, New InputRange(-1000, +1000))
                        End If
                    Next
                Catch
                    'If encountered not supported device
                End Try
                GetData(ReusedInt)
            Next
            InitDirectInput = True
        Catch
            ' Any failure above turns joystick use off instead of raising.
            EnableJoystick = False
        End Try
    End Function

    Public Sub RefreshDevice()
        For ReusedInt = 0 To UBound(applicationDevices)
            ' Each step has its own Try so one failing device does not stop the rest from being
            ' released.
            Try
                applicationDevices(ReusedInt).Unacquire()
            Catch
            End Try
            Try
                applicationDevices(ReusedInt).Dispose()
            Catch
            End Try
            Try
                applicationDevices(ReusedInt) = Nothing
            Catch
            End Try
        Next
        Try

            ' Lets pending messages run and pauses before enumerating again; the result of
            ' InitDirectInput is discarded.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
            Application.DoEvents()
            InitDirectInput()
        Catch
        End Try
    End Sub

    Sub GetData(ByVal devicenum As Integer)
        ' Bad indexes and empty slots return early, leaving state at its previous value.
        If devicenum > UBound(applicationDevices) Then Exit Sub
        If applicationDevices(devicenum) Is Nothing Then Exit Sub
        'Poll the device for info
        Try
            applicationDevices(devicenum).Poll()
        Catch e As InputException
            ' After a successful Acquire the code falls through to read the state; other input
            ' errors also fall through.
            If TypeOf e Is NotAcquiredException OrElse TypeOf e Is InputLostException Then

                'Attempt to acquire the device
                'This is done in case the user had done something
                'to make the device unacquired.  An acquire is needed
                'to get the data, and so we attempt to acquire it here.
                Try
                    applicationDevices(devicenum).Acquire()
                Catch
                    'InputException occured, ignore and
                    'see if we can get it in the next round.
                    Exit Sub
                End Try
            End If
        End Try

        'Get the state of the device.
        Try
            ' If this read fails, state keeps whatever the previous read left.
            state = applicationDevices(devicenum).CurrentJoystickState
        Catch
        End Try

    End Sub
End Class
