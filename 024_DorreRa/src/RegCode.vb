Imports Microsoft.Win32

''' <summary>
''' The program's registry keys: its own, HKCU\Software\Evlavel\DorreRa, where windows keep their
''' places and users their choices, and the launcher's (016), whose database list the program keeps.
''' </summary>
Public Class RegCode

    Public Shared Function GetAppRegistryKey() As RegistryKey
        Return KHCommonControls.RegCode.GetAppRegistryKey()
    End Function

    ''' <summary>
    ''' HKCU\Software\Evlavel\KHLocalFrameworkLauncher, opened for writing and made where missing.
    ''' </summary>
    Public Shared Function GetLauncherRegistryKey() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\KHLocalFrameworkLauncher")
    End Function

End Class
