Imports Microsoft.Win32

''' <summary>
''' The Outlook add-in's own registry key and log, as the options dialog calls them.
''' </summary>
Friend NotInheritable Class Globals

    Private Sub New()
    End Sub

    ''' <summary>
    ''' HKEY_CURRENT_USER\Software\Evlavel\KHOUTL, opened (or created) for writing. Nothing when it
    ''' cannot be opened or created.
    ''' </summary>
    Friend Shared Function GetKHOUTLRegistryKey() As RegistryKey
        Try
            Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\KHOUTL", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends one line (time, source, message and any detail) to KHOUTLLog.txt in the temp
    ''' folder. A failure to write is ignored, so logging never stops the dialog.
    ''' </summary>
    Friend Shared Sub DoAskToLog(ByVal sSource As String, ByVal sMessage As String, ByVal oDetail As Object)
        Dim sLine As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & sSource & vbTab & sMessage
        If Not oDetail Is Nothing Then
            sLine &= vbTab & oDetail.ToString
        End If
        Try
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath, "KHOUTLLog.txt"), sLine & vbCrLf)
        Catch
        End Try
    End Sub

End Class
