' Stand-in for the VolControl COM library: a master volume (0-255) kept here and shared by all instances; no taskbar to hide.
Namespace VolControl

    Public Class Class1
        Private Shared volume As Integer = 200

        Public Function GetMasterVolume() As Integer
            Return volume
        End Function

        Public Sub SetMasterVolume(volume As Short)
            Class1.volume = Math.Max(0, Math.Min(255, CInt(volume)))
        End Sub

        Public Sub TaskBar(show As Boolean)
        End Sub
    End Class

    Public Class Class1Class
        Inherits Class1
    End Class

End Namespace
