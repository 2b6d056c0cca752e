''' <summary>
''' A handler's logon to one file-sharing server. The logons come from the handler's stored
''' credentials (FileSharingAddHandlerCredentials saves them from the logon dialog) and are kept as
''' the open shares of KHFileShare.FileShareHandler, by server name. Called by FileSharingGlobals'
''' logon checks and by the file-sharing set-up window.
''' </summary>
Public Class FENDAREXHandlerLogon
    Public Property ServerID As Integer
    Public Property ServerName As String
    Public Property Username As String

    ''' <summary>
    ''' The handler's logons to the servers of a document folder (FileShareRootFolder's choice of
    ''' servers for it), signing in to each server that has no open session: with the stored
    ''' credentials, else, with bWithPrompt, through the logon dialog; without bWithPrompt it only
    ''' counts what the stored credentials open. Nothing when the stored credentials cannot be read;
    ''' an empty list when no server is logged on.
    ''' </summary>
    Public Shared Function GetFENDAREXHandlerLogons(ByVal sHandler As String,
                                                    ByVal nDocFolderID As Integer,
                                                    Optional ByVal bWithPrompt As Boolean = False) As List(Of FENDAREXHandlerLogon)
        Dim oCredentials As Dictionary(Of Integer, String()) = GetHandlerCredentials(sHandler)
        If oCredentials Is Nothing Then Return Nothing

        Dim colLogons As New List(Of FENDAREXHandlerLogon)
        For Each oServer As FileShareRootFolder In FileShareRootFolder.GetFileShareRootFolders(nDocFolderID).Values
            Dim oShare As KHFileShare.FileShare = Nothing
            SyncLock KHFileShare.FileShareHandler.FileShares
                If KHFileShare.FileShareHandler.FileShares.ContainsKey(oServer.ServerName) Then oShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName)
            End SyncLock
            Dim sUsername As String = String.Empty
            If oCredentials.ContainsKey(oServer.ServerID) Then sUsername = oCredentials(oServer.ServerID)(0)

            If oShare Is Nothing OrElse oShare.FileShareConnection Is Nothing OrElse oShare.FileShareConnection.Expired Then
                oShare = Nothing
                AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                Try
                    oShare = KHFileShare.FileShareHandler.GetDisconnectedFileShare(oServer.ServerHost, oServer.Domain, oServer.ServerName, oServer.ServerType, oServer.ServerTypeID, oServer.SiteID, oServer.ClientID, oServer.ClientSecret)
                    With oShare.FileShareConnection
                        .ProxyType = oServer.ProxyType
                        .ProxyServer = oServer.ProxyServer
                        .ProxyPort = oServer.ProxyPort
                    End With
                    Dim bLoggedOn As Boolean = False
                    If oCredentials.ContainsKey(oServer.ServerID) Then
                        oShare.FileShareConnection.Username = sUsername
                        oShare.FileShareConnection.Password = oCredentials(oServer.ServerID)(1)
                        bLoggedOn = oShare.FileShareConnection.Login()
                    End If
                    If Not bLoggedOn AndAlso bWithPrompt Then
                        Dim oLogon As New LogonDialog(sHandler, oServer.ServerID, oServer.ServerHost, oServer.ServerType, oShare.FileShareConnection)
                        oLogon.Username = sUsername
                        If Globals.oMainWindow IsNot Nothing Then oLogon.Owner = Globals.oMainWindow
                        oLogon.ShowDialog()
                        bLoggedOn = Not oLogon.Cancelled
                        If bLoggedOn Then sUsername = oLogon.Username
                    End If
                    If Not bLoggedOn Then
                        oShare.Kill()
                        oShare = Nothing
                    End If
                Catch ex As Exception
                    If oShare IsNot Nothing Then oShare.Kill()
                    oShare = Nothing
                    Application.LogHandledError(ex)
                End Try
                RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            End If

            If oShare IsNot Nothing Then
                colLogons.Add(New FENDAREXHandlerLogon With {.ServerID = oServer.ServerID, .ServerName = oServer.ServerName, .Username = sUsername})
            End If
        Next
        Return colLogons
    End Function

    ''' <summary>True when the handler has stored credentials for a server of the document folder; signs in to none.</summary>
    Public Shared Function AreThereFENDAREXHandlerLogons(ByVal sHandler As String, ByVal nDocFolderID As Integer) As Boolean
        Dim oCredentials As Dictionary(Of Integer, String()) = GetHandlerCredentials(sHandler)
        If oCredentials Is Nothing OrElse oCredentials.Count = 0 Then Return False
        Return FileShareRootFolder.GetFileShareRootFolders(nDocFolderID).Keys.Any(Function(n) oCredentials.ContainsKey(n))
    End Function

    ''' <summary>Ends every open file-sharing session, so that the next check signs in afresh.</summary>
    Public Shared Sub HardReset()
        Dim colShares As List(Of KHFileShare.FileShare)
        SyncLock KHFileShare.FileShareHandler.FileShares
            colShares = KHFileShare.FileShareHandler.FileShares.Values.ToList
        End SyncLock
        For Each oShare As KHFileShare.FileShare In colShares
            oShare.Kill()
        Next
    End Sub

    ''' <summary>
    ''' The handler's stored credentials by server ID, user name and password decrypted; Nothing
    ''' when they cannot be read.
    ''' </summary>
    Private Shared Function GetHandlerCredentials(ByVal sHandler As String) As Dictionary(Of Integer, String())
        Dim oTable As DataTable
        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetHandlerCredentials", {sHandler}).Tables(0)
        Catch
            Return Nothing
        End Try
        Dim oCredentials As New Dictionary(Of Integer, String())
        For Each oRow As DataRow In oTable.Rows
            If IsDBNull(oRow("ServerID")) Then Continue For
            oCredentials(CInt(oRow("ServerID"))) = {Encryption.Decrypt(CStr(oRow("Username"))), Encryption.Decrypt(CStr(oRow("Password")))}
        Next
        oTable.Dispose()
        Return oCredentials
    End Function
End Class
