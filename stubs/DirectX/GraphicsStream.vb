' Stand-in for Managed DirectX's Microsoft.DirectX.GraphicsStream: the pixel pointer of a locked DirectDraw surface.
Namespace Microsoft.DirectX
    Public Class GraphicsStream
        Private ReadOnly ptr As IntPtr

        Friend Sub New(pointer As IntPtr)
            ptr = pointer
        End Sub

        Public ReadOnly Property InternalData As IntPtr
            Get
                Return ptr
            End Get
        End Property
    End Class
End Namespace
