' Stand-in for Managed DirectX DirectSound: one default device; a secondary buffer loads its .wav and plays silently.
Namespace Microsoft.DirectX.DirectSound

    Public Enum CooperativeLevel
        Priority = 2
    End Enum

    Public Enum BufferPlayFlags
        [Default] = 0
    End Enum

    Public Class SoundException
        Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class DeviceInformation
        Public ReadOnly Property Description As String = "Primary Sound Driver"
        Public ReadOnly Property DriverGuid As Guid = Guid.Empty
    End Class

    Public Class DevicesCollection
        Implements IEnumerable
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New DeviceInformation() {New DeviceInformation}.GetEnumerator()
        End Function
    End Class

    Public Class Device
        Implements IDisposable
        Public Sub New(driverGuid As Guid)
        End Sub
        Public Sub SetCooperativeLevel(owner As Control, level As CooperativeLevel)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SecondaryBuffer
        Private position As Integer
        Private playing As Boolean

        ''' <summary>Opens a RIFF/WAVE file; a missing or broken file raises SoundException.</summary>
        Public Sub New(fileName As String, parent As Device)
            Try
                Using r As New BinaryReader(File.OpenRead(fileName), Text.Encoding.ASCII)
                    Dim riff = New String(r.ReadChars(4)) : r.ReadInt32()
                    If riff <> "RIFF" OrElse New String(r.ReadChars(4)) <> "WAVE" Then Throw New InvalidDataException("not a WAVE file")
                    Dim fmt = False
                    Do
                        Dim id = New String(r.ReadChars(4)), size = r.ReadInt32()
                        If id = "data" Then
                            If Not fmt Then Throw New InvalidDataException("no format chunk")
                            Exit Do
                        End If
                        If id = "fmt " Then fmt = True
                        r.BaseStream.Seek(size + (size And 1), SeekOrigin.Current)
                    Loop
                End Using
            Catch ex As Exception
                Throw New SoundException("Cannot load the sound " & fileName, ex)
            End Try
        End Sub

        Public Sub SetCurrentPosition(newPosition As Integer)
            position = newPosition
        End Sub

        Public Sub Play(priority As Integer, flags As BufferPlayFlags)
            playing = True
        End Sub
    End Class
End Namespace
