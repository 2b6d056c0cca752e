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
    ''' <summary>
    ''' A saved preview column width in whole pixels; 400 when none is saved. The width is saved as
    ''' GridLength.ToString writes it, in invariant text such as "412.5".
    ''' </summary>
    Public Shared Function GetPreviewWidth(oKey As RegistryKey, sName As String) As Integer
        Return CInt(Double.Parse(CStr(oKey.GetValue(sName, "400")), Globalization.CultureInfo.InvariantCulture))
    End Function

End Class
