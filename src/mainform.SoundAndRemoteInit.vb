' Sets up the form's sound output and remote-control input. InitDsound walks the DirectSound
' devices in order. On each it tries to create a device, take priority cooperation for this form
' and call LoadSoundFiles, stopping at the first device where all three succeed. It then records
' the outcome in SoundOn. InitRemote registers this form's window handle for raw input from two
' HID usage collections.
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

#Region " Public Functions "

    Public Sub InitDsound()
        Dim Foundsound As DeviceInformation
        Dim gotit As Boolean = False

        ' Skipped entirely when sound is disabled; otherwise SoundOn is overwritten with the
        ' outcome below.
        If SoundOn = False Then Exit Sub

        Dim ColDev As New DevicesCollection

        For Each Foundsound In ColDev
            Log("Trying: " & Foundsound.Description.ToString)

            Try
                ' A failure here, in SetCooperativeLevel or in LoadSoundFiles jumps to the Catch,
                ' which disposes the partial device and moves to the next one.
                ApplicationDevice = New Device(Foundsound.DriverGuid)
                ApplicationDevice.SetCooperativeLevel(Me, CooperativeLevel.Priority)

                Log("Loading Sound Files")
                LoadSoundFiles()
                gotit = True
                SoundOn = True
                Exit For

            Catch

                gotit = False

                Try
                    ApplicationDevice.Dispose()
                Catch

                End Try

                Try
                    ApplicationDevice = Nothing
                Catch

                End Try

            End Try

        Next

        ' Also reached when the collection is empty, so sound is switched off.
        If gotit = False Then
            SoundOn = False
            Log("Unable to Create DirectSound Device")
        Else
            SoundOn = True
            Log("DirectSound Device Created Successfully")
        End If
    End Sub

    Public Sub InitRemote()
        Dim RIDs(1) As RAWINPUTDEVICE
        Dim success As Boolean

        Try
            ' Both entries use flags 0 and target this form's handle.
            RIDs(0).usUsagePage = &HFFBCS
            RIDs(0).usUsage = &H88
            RIDs(0).dwFlags = 0
            RIDs(0).hwndTarget = Me.Handle

            RIDs(1).usUsagePage = &HC ' HID_USAGE_PAGE_CONSUMER
            RIDs(1).usUsage = &H1 ' HID_USAGE_CONSUMER_CONSUMER_CONTROL
            RIDs(1).dwFlags = 0
            RIDs(1).hwndTarget = Me.Handle

            ' The size passed is taken from the first entry; both entries share the same structure
            ' type.
            success = RegisterRawInputDevices(RIDs, RIDs.Length, Marshal.SizeOf(RIDs(0)))
            If success = True Then Exit Sub
        Catch
        End Try
    End Sub

#End Region

End Class
