Namespace Support
Public Class Registry

#Region " Registry functions "

    ''' <summary>
    ''' Reads from HKEY_CURRENT_USER only, never from the machine-wide hive.
    ''' </summary>
    Public Function GetRegistryKey(tstrRegKey As String, tstrRegName As String) As String
        ' Retrieves a windows registry string from the local users hkey_current_user file
        Dim lobjRegistryKey As Microsoft.Win32.RegistryKey

        ' The key is opened writable, so even a read needs write access to it.
        lobjRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(tstrRegKey, True)
        If lobjRegistryKey Is Nothing Then
            ' A missing key reads as an empty string, not Nothing.
            Return ""
        Else
            GetRegistryKey = CStr(lobjRegistryKey.GetValue(tstrRegName))
            lobjRegistryKey.Close()
        End If

    End Function

    Public Sub SetRegistryKey(tstrRegKey As String, tstrRegName As String, tstrRegValue As String)
        ' Updates a windows registry string in the local users hkey_current_user file
        Dim lobjRegistryKey As Microsoft.Win32.RegistryKey

        ' CreateSubKey also opens an existing key, so repeated saves reuse it.
        lobjRegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(tstrRegKey)
        lobjRegistryKey.SetValue(tstrRegName, tstrRegValue)
        lobjRegistryKey.Close()

    End Sub

#End Region

End Class
End Namespace
