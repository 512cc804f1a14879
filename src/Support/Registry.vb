Imports Microsoft.Win32


Namespace Support
''' <summary>
''' Reads and writes values under HKEY_CURRENT_USER.
''' </summary>
Public Class Registry

    Public Function GetRegistryKey(ByVal tstrRegKey As String, ByVal tstrRegName As String) As String
        Dim RegKey As RegistryKey

        ' The key is opened for writing even though it is only read; a missing key returns an
        ' empty string.
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(tstrRegKey, True)
        If RegKey Is Nothing Then
            GetRegistryKey = ""
        Else
            ' A missing value yields Nothing rather than an empty string.
            GetRegistryKey = RegKey.GetValue(tstrRegName)
            RegKey.Close()
        End If
    End Function

    Public Sub SetRegistryKey(ByVal tstrRegKey As String, ByVal tstrRegName As String, ByVal tstrRegValue As String)
        Dim RegKey As RegistryKey

        ' CreateSubKey opens the key, creating it first if it does not exist.
        RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(tstrRegKey)
        RegKey.SetValue(tstrRegName, tstrRegValue)
        RegKey.Close()
    End Sub

    Public Sub SetRegistryKey(ByVal regKey As String, ByVal regName As String, ByVal regValue As Object, ByVal registryValueKind As RegistryValueKind)
        Dim subKey As RegistryKey
        subKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regKey)
        Select Case registryValueKind
            Case RegistryValueKind.DWord
                ' DWord values arrive as hex text, for example "1A" becomes 26 and "10" becomes
                ' 16; other kinds are stored unchanged.
                regValue = Convert.ToInt32(regValue.ToString, 16) 'hex
        End Select
        subKey.SetValue(regName, regValue, registryValueKind)
        subKey.Close()
    End Sub

End Class
End Namespace
