Imports Microsoft.Win32

''' <summary>
''' The program's own registry key, HKCU\Software\Evlavel\&lt;program&gt;, where its windows keep their
''' places and its users their choices.
''' </summary>
Public Class RegCode

    ''' <summary>
    ''' Opened for writing, and made where it is missing; the program is the running executable
    ''' (DorreRa for the desktop).
    ''' </summary>
    Public Shared Function GetAppRegistryKey() As RegistryKey
        Dim oEntry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
        Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & If(oEntry Is Nothing, "Unknown", oEntry.GetName.Name))
    End Function

End Class
