''' <summary>One named file-sharing server and its connection.</summary>
Public Class FileShare
    Public Property Name As String
    Public Property FileShareConnection As iKHShare

    ''' <summary>Ends the session and forgets the share.</summary>
    Public Sub Kill()
        If FileShareConnection IsNot Nothing Then
            Try
                FileShareConnection.Logout()
            Catch
            End Try
        End If
        SyncLock FileShareHandler.FileShares
            If Name IsNot Nothing AndAlso FileShareHandler.FileShares.ContainsKey(Name) AndAlso FileShareHandler.FileShares(Name) Is Me Then
                FileShareHandler.FileShares.Remove(Name)
            End If
        End SyncLock
        FileShareConnection = Nothing
    End Sub
End Class

''' <summary>
''' The program's file shares by server name, and the making of a connection for a server type.
''' </summary>
Public Class FileShareHandler
    ''' <summary>The shares opened in this process, by server name.</summary>
    Public Shared ReadOnly FileShares As New Dictionary(Of String, FileShare)
    ''' <summary>When set, every request and its outcome is written to %TEMP%\KHFileShareLog.txt.</summary>
    Public Shared mbLogging As Boolean = False

    ''' <summary>Raised when a connection needs an authorisation code and its own handler gave none.</summary>
    Public Shared Event GetAuthorisationKey As AuthorisationKeyHandler

    Friend Shared Sub RequestAuthorisationKey(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String, ByRef sCode As String)
        RaiseEvent GetAuthorisationKey(sURL, sUserName, sPassword, sCode)
    End Sub

    ''' <summary>
    ''' A share for the server, not yet signed in, registered under sName (replacing one of that
    ''' name). The server type's name picks the client; a type that no client serves throws.
    ''' </summary>
    Public Shared Function GetDisconnectedFileShare(ByVal sHostname As String, ByVal sDomain As String, ByVal sName As String,
                                                    ByVal sServerType As String, ByVal nServerTypeID As Integer,
                                                    ByVal sSiteID As String, ByVal sClientID As String, ByVal sClientSecret As String) As FileShare
        Dim oConnection As iKHShare
        If Not String.IsNullOrEmpty(sServerType) AndAlso sServerType.IndexOf("ShareFile", StringComparison.OrdinalIgnoreCase) > -1 Then
            oConnection = New ShareFileConnection
        Else
            Throw New NotSupportedException("File sharing server type '" & sServerType & "' is not supported.")
        End If
        oConnection.Hostname = sHostname
        oConnection.Domain = sDomain
        oConnection.SiteID = sSiteID
        oConnection.ClientID = sClientID
        oConnection.ClientSecret = sClientSecret

        Dim oShare As New FileShare With {.Name = sName, .FileShareConnection = oConnection}
        SyncLock FileShares
            If FileShares.ContainsKey(sName) Then
                Dim oOld As FileShare = FileShares(sName)
                FileShares.Remove(sName)
                If oOld.FileShareConnection IsNot Nothing Then
                    Try
                        oOld.FileShareConnection.Logout()
                    Catch
                    End Try
                End If
            End If
            FileShares.Add(sName, oShare)
        End SyncLock
        Return oShare
    End Function

    Friend Shared Sub Log(ByVal sText As String)
        If Not mbLogging Then Return
        Try
            IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "KHFileShareLog.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sText & Environment.NewLine)
        Catch
        End Try
    End Sub
End Class
