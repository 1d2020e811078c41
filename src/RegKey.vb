Imports Microsoft.Win32

''' <summary>
''' Reads and writes settings in the registry. The hive is given by its Windows handle, for example
''' &amp;H80000001 for HKEY_CURRENT_USER.
''' </summary>
Module RegKey
    ''' <summary>
    ''' Any value other than the three listed, including &amp;H80000001, falls back to
    ''' HKEY_CURRENT_USER.
    ''' </summary>
    Private Function GetHive(ByVal hive As Integer) As RegistryKey
        Select Case hive
            Case &H80000000
                Return Registry.ClassesRoot
            Case &H80000002
                Return Registry.LocalMachine
            Case &H80000003
                Return Registry.Users
            Case Else
                Return Registry.CurrentUser
        End Select
    End Function

    ''' <summary>
    ''' strDefault is returned when the key is missing or has no value named strName. CStr converts
    ''' a value that is not a string.
    ''' </summary>
    Public Function GetSettingString(ByVal hive As Integer, ByVal strKey As String, ByVal strName As String, ByVal strDefault As String) As String
        Using regKey As RegistryKey = GetHive(hive).OpenSubKey(strKey)
            If regKey Is Nothing Then Return strDefault
            Return CStr(regKey.GetValue(strName, strDefault))
        End Using
    End Function

    Public Sub SaveSettingValue(ByVal hive As Integer, ByVal strKey As String, ByVal strName As String, ByVal objValue As Object)
        ' CreateSubKey opens the key for writing and creates it and any missing parents first.
        ' SetValue chooses the registry type from the type of objValue.
        Using regKey As RegistryKey = GetHive(hive).CreateSubKey(strKey)
            regKey.SetValue(strName, objValue)
        End Using
    End Sub
End Module
