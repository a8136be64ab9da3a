''' <summary>
''' Reads a string from a local-machine registry subkey, using the upper-cased key path as the value
''' name; returns Nothing when the subkey is absent.
''' </summary>
Public Class RegistryFunctions

  Public Shared Function Read(ByVal keyName As String) As String
    Dim key As Microsoft.Win32.RegistryKey
    key = Microsoft.Win32.Registry.LocalMachine
    Dim io As Microsoft.Win32.RegistryKey = key.OpenSubKey(keyName)
    If io Is Nothing Then Return Nothing
    Read = CStr(io.GetValue(keyName.ToUpper))
    io.Close()
  End Function

  Public Shared Function Write(ByVal KeyName As String, ByVal Value As Object) As Boolean
    Return False
  End Function

End Class
