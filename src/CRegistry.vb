Imports Microsoft.Win32

''' <summary>
''' Small helper over the registry (Mono keeps its own file-backed registry). Failures give False
''' or the default value.
''' </summary>
Public Class CRegistry
    Public Enum RootKey
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
    End Enum

    Private Shared Function Base(ByVal root As RootKey) As RegistryKey
        Return If(root = RootKey.HKEY_LOCAL_MACHINE, Registry.LocalMachine, Registry.CurrentUser)
    End Function

    Private Shared Function Open(ByVal root As RootKey, ByVal subKey As String, ByVal writable As Boolean) As RegistryKey
        Return Base(root).OpenSubKey(subKey.Trim("\"c), writable)
    End Function

    ' Value names match without regard to case, as in Windows' registry (Mono's own does not).
    Private Shared Function ActualName(ByVal k As RegistryKey, ByVal name As String) As String
        For Each n As String In k.GetValueNames()
            If String.Equals(n, name, StringComparison.OrdinalIgnoreCase) Then Return n
        Next
        Return name
    End Function

    Public Function KeyExists(ByVal root As RootKey, ByVal subKey As String) As Boolean
        Try
            Using k As RegistryKey = Open(root, subKey, False)
                Return k IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Function GetValueString(ByVal root As RootKey, ByVal subKey As String, ByVal valueName As String, ByVal defaultValue As String) As String
        Try
            Using k As RegistryKey = Open(root, subKey, False)
                If k Is Nothing Then Return defaultValue
                Dim v As Object = k.GetValue(ActualName(k, valueName))
                Return If(v Is Nothing, defaultValue, v.ToString())
            End Using
        Catch
            Return defaultValue
        End Try
    End Function

    Public Function SetValue(ByVal root As RootKey, ByVal subKey As String, ByVal valueName As String, ByVal value As Object, ByVal createKey As Boolean) As Boolean
        Try
            Dim k As RegistryKey = Open(root, subKey, True)
            If k Is Nothing AndAlso createKey Then k = Base(root).CreateSubKey(subKey.Trim("\"c))
            If k Is Nothing Then Return False
            Using k
                k.SetValue(ActualName(k, valueName), value)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function CreateKey(ByVal root As RootKey, ByVal subKey As String) As Boolean
        Try
            Using k As RegistryKey = Base(root).CreateSubKey(subKey.Trim("\"c))
                Return k IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function
End Class
