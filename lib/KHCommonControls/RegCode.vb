Imports Microsoft.Win32

''' <summary>
''' The program's own registry space: HKCU\Software\Evlavel\&lt;program&gt;, where the program is the
''' assembly that started the process (DorreRa for the main program), as its dialogs keep their
''' places there.
''' </summary>
Public Class RegCode

    ''' <summary>The key opened (or created) for reading and writing; Nothing when that fails.</summary>
    Public Shared Function GetAppRegistryKey() As RegistryKey
        Dim sAppName As String = String.Empty
        Try
            Dim oEntry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
            If oEntry IsNot Nothing Then sAppName = oEntry.GetName.Name
        Catch
        End Try
        If String.IsNullOrEmpty(sAppName) Then sAppName = "Unknown"
        Try
            Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch
            Return Nothing
        End Try
    End Function

End Class
