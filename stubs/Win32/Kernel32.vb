' Stand-in for the kernel32.dll functions the program declared: the system folders are the
' program's own folder (where the cmd.exe stand-in is); drives answer from the file system.
Namespace StandIn.Win32
    Public Module Kernel32
        Private Function OwnFolder() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        End Function

        ' lpBuffer is ByRef here (ByVal in the Declare): a managed stand-in can only hand the text
        ' back through ByRef. The caller reads up to the first null.
        Private Function Answer(ByRef lpBuffer As String, ByVal nSize As Long) As Long
            Dim folder As String = OwnFolder()
            If folder.Length + 1 > nSize Then Return folder.Length + 1
            lpBuffer = folder & vbNullChar
            Return folder.Length
        End Function

        Public Function GetSystemDirectory(ByRef lpBuffer As String, ByVal nSize As Long) As Long
            Return Answer(lpBuffer, nSize)
        End Function

        Public Function GetWindowsDirectory(ByRef lpBuffer As String, ByVal nSize As Long) As Long
            Return Answer(lpBuffer, nSize)
        End Function

        ''' <summary>3 (fixed) for an existing root, else 1 (no such root).</summary>
        Public Function GetDriveType(ByVal DriveLetter As String) As Integer
            Return If(Directory.Exists(DriveLetter), 3, 1)
        End Function

        ''' <summary>No volume labels here: buffers stay as given; nonzero for an existing root.</summary>
        Public Function GetVolumeInformation(ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As UInteger, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
            If Not Directory.Exists(lpRootPathName) Then Return 0
            lpVolumeSerialNumber = 0 : lpMaximumComponentLength = 255 : lpFileSystemFlags = 0
            Return 1
        End Function
    End Module
End Namespace
