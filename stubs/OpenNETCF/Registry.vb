' Stand-in for OpenNETCF.Win32.Registry and RegistryKey: hands on to Microsoft.Win32, whose
' Mono implementation keeps a real registry on disk.
Namespace Win32

    Public Class Registry
        Public Shared ReadOnly LocalMachine As New RegistryKey(Microsoft.Win32.Registry.LocalMachine)
    End Class

    Public Class RegistryKey
        Private key As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal aKey As Microsoft.Win32.RegistryKey)
            key = aKey
        End Sub

        Private Shared Function wrap(ByVal aKey As Microsoft.Win32.RegistryKey) As RegistryKey
            If aKey Is Nothing Then
                Return Nothing
            End If
            Return New RegistryKey(aKey)
        End Function

        Public Function OpenSubKey(ByVal name As String) As RegistryKey
            Return wrap(key.OpenSubKey(name))
        End Function

        Public Function OpenSubKey(ByVal name As String, ByVal writable As Boolean) As RegistryKey
            Return wrap(key.OpenSubKey(name, writable))
        End Function

        Public Function CreateSubKey(ByVal name As String) As RegistryKey
            Return wrap(key.CreateSubKey(name))
        End Function

        Public Function GetValue(ByVal name As String) As Object
            Return key.GetValue(name)
        End Function

        Public Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
            Return key.GetValue(name, defaultValue)
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            key.SetValue(name, value)
        End Sub

        Public Sub Close()
            key.Close()
        End Sub
    End Class

End Namespace
