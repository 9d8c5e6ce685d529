' Stand-in for the ArcadeVGA card's resolution switcher (AVGAComObj COM object): answers the resolution asked for, unstretched.
Namespace AVGAComObj

    Public Class AVGAComObj
        ' Answers "<x>x<y>x<stretch>"; the caller splits on "x" and reads "S" in the third field as hardware stretch.
        Public Function GetAVGAResO(xres As Integer, yres As Integer, orientation As String, tryToStretchTo256 As Boolean, stretchResToX As Integer, stretchResToY As Integer) As String
            Return xres & "x" & yres & "xN"
        End Function
    End Class

    Public Class AVGAComObjClass
        Inherits AVGAComObj
    End Class

End Namespace
