''' <summary>
''' Reads and writes string values under the keys of one registry hive, chosen by Init.
''' </summary>
Public Class FTRegistry
    Public Enum RegistryLocation
        CurrentUser
    End Enum

    Private _root As Microsoft.Win32.RegistryKey

    Public Sub Init(ByVal location As RegistryLocation)
        _root = Microsoft.Win32.Registry.CurrentUser
    End Sub

    ''' <summary>
    ''' Gives defaultValue when the key or the value is missing.
    ''' </summary>
    Public Function GetValue(ByVal keyPath As String, ByVal valueName As String, ByVal defaultValue As String) As String
        Using key As Microsoft.Win32.RegistryKey = _root.OpenSubKey(keyPath)
            If key Is Nothing Then Return defaultValue
            Return Convert.ToString(key.GetValue(valueName, defaultValue))
        End Using
    End Function

    ''' <summary>
    ''' Creates the key when it is missing.
    ''' </summary>
    Public Sub SetValue(ByVal keyPath As String, ByVal valueName As String, ByVal value As String, ByVal kind As Microsoft.Win32.RegistryValueKind)
        Using key As Microsoft.Win32.RegistryKey = _root.CreateSubKey(keyPath)
            key.SetValue(valueName, value, kind)
        End Using
    End Sub
End Class
