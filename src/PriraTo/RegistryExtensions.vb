Imports Microsoft.Win32

Namespace Global.PriraTo.Registry

    Public Module RegistryExtensions

        ''' <summary>
        ''' Opens the key whose full path is given as RegistryKey.ToString writes it, hive name first,
        ''' for example HKEY_CURRENT_USER\Software\Test. Empty text gives Nothing.
        ''' </summary>
        Public Function ParseKey(KeyPath As String, Writable As Boolean) As RegistryKey
            If String.IsNullOrEmpty(KeyPath) Then Return Nothing
            ' Splitting into at most two parts keeps every later backslash in the subkey path:
            ' HKEY_CURRENT_USER\Software\Test gives the hive name and Software\Test.
            Dim Parts As String() = KeyPath.Split({"\"c}, 2)
            Dim Hive As RegistryKey
            ' The hive name is upper-cased first, so it matches in any letter case; any other
            ' first part throws ArgumentException.
            Select Case Parts(0).ToUpperInvariant
                Case "HKEY_CLASSES_ROOT" : Hive = Microsoft.Win32.Registry.ClassesRoot
                Case "HKEY_CURRENT_USER" : Hive = Microsoft.Win32.Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE" : Hive = Microsoft.Win32.Registry.LocalMachine
                Case "HKEY_USERS" : Hive = Microsoft.Win32.Registry.Users
                Case "HKEY_CURRENT_CONFIG" : Hive = Microsoft.Win32.Registry.CurrentConfig
                Case Else : Throw New ArgumentException(String.Format("Unknown registry hive in {0}", KeyPath))
            End Select
            ' A path that is only a hive name returns the hive itself, with Writable unused;
            ' OpenSubKey returns Nothing for a subkey that does not exist.
            If Parts.Length = 1 Then Return Hive
            Return Hive.OpenSubKey(Parts(1), Writable)
        End Function

    End Module

End Namespace
