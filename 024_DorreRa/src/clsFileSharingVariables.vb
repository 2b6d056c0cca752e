''' <summary>
''' Holds one file-sharing server's connection settings and its root folder. Instances are written
''' through stored procedures by Save or SaveRootFolder, and read back by two shared loaders that
''' turn each result row into an item.
''' </summary>
Public Class FileShareRootFolder
    Public Property ServerID As Integer
    Public Property ServerName As String
    Public Property ServerHost As String
    Public Property ServerTypeID As Integer
    Public Property ServerType As String
    Public Property ServerFolderID As String
    Public Property ServerClientFolderURL As String
    Public Property ServerClientFolderPermissionsURL As String
    Public Property ServerDocFolderID As Integer
    Public Property ServerCollabMatter As String
    ''' <summary>
    ''' These two start as empty strings, unlike the other strings, which start as Nothing. Save
    ''' sends both only when ServerCollabMatterFolderID is non-empty.
    ''' </summary>
    Public Property ServerCollabMatterCode As String = String.Empty
    Public Property ServerCollabMatterFolderID As String = String.Empty
    Public Property ServerCollabFolder As String
    Public Property ClientID As String
    Public Property ClientSecret As String
    Public Property SiteID As String
    Public Property Domain As String
    ''' <summary>
    ''' These defaults mean no proxy. The loaders also reset ProxyServer and ProxyPort to these
    ''' values whenever the stored type is not 2.
    ''' </summary>
    Public Property ProxyType As KHFileShare.KHFileShareInterfaces.ProxyTypes = KHFileShare.KHFileShareInterfaces.ProxyTypes.None
    Public Property ProxyServer As String = String.Empty
    Public Property ProxyPort As Integer = 0
    ''' <summary>
    ''' The value can only leave the object through Save's parameter list. Neither loader sets the
    ''' admin fields, so an item read from the database sends empty admin credentials on Save unless
    ''' the caller sets them first.
    ''' </summary>
    Public WriteOnly Property AdminUserId As String
        Set(value As String)
            msAdminUserId = value
        End Set
    End Property
    Public WriteOnly Property AdminPassword As String
        Set(value As String)
            msAdminPassword = value
        End Set
    End Property
    Private msAdminUserId As String = String.Empty
    Private msAdminPassword As String = String.Empty
    ''' <summary>
    ''' A ServerID of 0 marks an item that has not been stored, so it goes through the full Save,
    ''' which also fills in ServerID. Any other ID updates only the server folder ID of that
    ''' existing server. An exception returns False.
    ''' </summary>
    Public Function SaveRootFolder() As Boolean
        Dim bAns As Boolean

        If ServerID = 0 Then
            bAns = Save()
        Else

            Try
                DBCode.ExecuteNonQueryStayConnected("FileSharingSaveRootFolder", {ServerID.ToString, ServerFolderID})
            Catch ex As Exception
                Return False
            End Try
            bAns = True
        End If
        Return bAns
    End Function
    ''' <summary>
    ''' Encrypts ClientID and ClientSecret before storing them; the loaders decrypt them again. The
    ''' 21 values are passed by position, so their order must match the FileSharingAddServer
    ''' procedure. Any exception returns False.
    ''' </summary>
    Public Function Save() As Boolean
        Try

            Dim sClientID As String = String.Empty
            Dim sSecret As String = String.Empty

            sClientID = Encryption.Encrypt(ClientID)
            sSecret = Encryption.Encrypt(ClientSecret)

            Dim sCollabMatter As String = String.Empty
            Dim sCollabFolder As String = String.Empty

            ' Null or empty collab values are sent as empty strings, and other values are trimmed.
            ' For example, " Shared " is sent as "Shared".
            If ServerCollabMatter IsNot Nothing AndAlso Not String.IsNullOrEmpty(ServerCollabMatter) Then
                sCollabMatter = ServerCollabMatter.Trim
            End If

            If ServerCollabFolder IsNot Nothing AndAlso Not String.IsNullOrEmpty(ServerCollabFolder) Then
                sCollabFolder = ServerCollabFolder.Trim
            End If

            Dim sCollabMatterCode As String = String.Empty
            Dim sCollabMatterFolderID As String = String.Empty

            ' The matter code is paired with its folder ID. With ServerCollabMatterCode "ABC" and
            ' an empty folder ID, both are sent as empty strings.
            If Not String.IsNullOrEmpty(ServerCollabMatterFolderID) Then
                sCollabMatterCode = ServerCollabMatterCode
                sCollabMatterFolderID = ServerCollabMatterFolderID
            End If
            ' ServerID is sent as it stands, so it is 0 for a new server. The returned scalar then
            ' overwrites it, which means a failed result leaves ServerID at 0.
            ServerID = DBCode.ExecuteScalarStayConnected("FileSharingAddServer", {ServerID.ToString, ServerTypeID.ToString, ServerName,
                ServerHost, msAdminUserId, msAdminPassword, ServerFolderID, ServerClientFolderURL, ServerClientFolderPermissionsURL, ServerDocFolderID.ToString, sCollabMatter, sCollabFolder,
                    sClientID, sSecret, SiteID, Domain, CInt(ProxyType).ToString, ProxyServer, ProxyPort.ToString, sCollabMatterCode, sCollabMatterFolderID})

            If ServerID = 0 Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Reads every root folder row and filters by document folder. A value of 0 returns all rows.
    ''' Otherwise rows whose CollabDocFolderID equals nDocFolderID are returned. Rows with 0 are
    ''' kept apart as a fallback and returned only when nothing matched. For example, with
    ''' nDocFolderID 7 and rows 0, 7 and 9, only the 7 row comes back. Without the 7 row, the 0 row
    ''' comes back, and row 9 is never returned.
    ''' </summary>
    Public Shared Function GetFileShareRootFolders(nDocFolderID As Integer) As Dictionary(Of Integer, FileShareRootFolder)

        BusyOrNot.SetBusy()
        Dim dict As Dictionary(Of Integer, FileShareRootFolder) = New Dictionary(Of Integer, FileShareRootFolder)
        Dim dict2 As Dictionary(Of Integer, FileShareRootFolder) = New Dictionary(Of Integer, FileShareRootFolder)
        Dim oTable As DataTable = Nothing
        Try
            ' A query failure yields an empty dictionary, so callers cannot tell an error from
            ' having no servers.
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetRootFolder").Tables(0)
        Catch ex As Exception
            Return dict
        End Try
        If oTable Is Nothing Then Return dict
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return dict
        End If

        For Each oRow As DataRow In oTable.Rows

            Dim oItem As FileShareRootFolder = New FileShareRootFolder
            ' Rows without a ServerID are skipped because ServerID is the dictionary key.
            If IsDBNull(oRow("ServerID")) Then
                Continue For
            End If
            oItem.ServerFolderID = CStr(oRow("ServerFolderID"))
            oItem.ServerID = CInt(oRow("ServerID"))
            oItem.ServerName = CStr(oRow("ServerName"))
            oItem.ServerHost = CStr(oRow("ServerHost"))
            oItem.ServerType = CStr(oRow("ServerType"))
            oItem.ServerTypeID = CInt(oRow("ServerTypeID"))
            oItem.ServerClientFolderURL = CStr(oRow("ServerClientFolderURL"))
            oItem.ServerClientFolderPermissionsURL = CStr(oRow("ServerClientFolderPermissionsURL"))
            oItem.ServerDocFolderID = CInt(oRow("CollabDocFolderID"))
            oItem.ServerCollabMatter = CStr(oRow("CollabMatter"))
            oItem.ServerCollabFolder = CStr(oRow("CollabFolder"))
            oItem.ClientID = Encryption.Decrypt(CStr(oRow("ClientID")))
            oItem.ClientSecret = Encryption.Decrypt(CStr(oRow("ClientSecret")))
            oItem.SiteID = CStr(oRow("SiteID"))
            oItem.Domain = CStr(oRow("Domain"))
            ' A null ProxyType is treated as 0. A value of 1 uses default credentials with no
            ' server or port. A value of 2 reads ProxyServer and ProxyPort from the row. Any other
            ' value, 0 included, means no proxy.
            Select Case If(IsDBNull(oRow("ProxyType")), 0, oRow("ProxyType"))
                Case 1
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.DefaultCredentials
                    oItem.ProxyServer = String.Empty
                    oItem.ProxyPort = 0
                Case 2
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.NetworkCredentials
                    oItem.ProxyServer = CStr(oRow("ProxyServer"))
                    oItem.ProxyPort = CInt(oRow("ProxyPort"))
                Case Else
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.None
                    oItem.ProxyServer = String.Empty
                    oItem.ProxyPort = 0
            End Select

            ' ServerID values must be unique within the result, because Dictionary.Add throws on a
            ' repeated key and this loop is not inside a Try.
            If nDocFolderID = 0 Then
                dict.Add(oItem.ServerID, oItem)
            Else
                If oItem.ServerDocFolderID = 0 Then
                    dict2.Add(oItem.ServerID, oItem)
                ElseIf oItem.ServerDocFolderID = nDocFolderID Then
                    dict.Add(oItem.ServerID, oItem)
                End If
            End If

        Next

        oTable.Dispose()
        oTable = Nothing

        If dict.Count > 0 Then
            Return dict
        End If
        Return dict2
    End Function

    ''' <summary>
    ''' A cache shared by every caller and keyed by ServerID, filled only by GetFileShareServer.
    ''' Nothing in this class removes or refreshes entries, so changes saved later are not seen in
    ''' items already cached.
    ''' </summary>
    Private Shared moServers As New Dictionary(Of Integer, FileShareRootFolder)
    ''' <summary>
    ''' Returns the cached instance when there is one. Otherwise it queries the server, caches every
    ''' row returned and then looks the ID up again, returning Nothing when it is absent or the
    ''' query fails. The returned object is shared, so changing its properties affects every later
    ''' caller that asks for the same ID.
    ''' </summary>
    Public Shared Function GetFileShareServer(nServerID As Integer) As FileShareRootFolder

        BusyOrNot.SetBusy()

        If moServers.ContainsKey(nServerID) Then
            Return moServers(nServerID)
        End If

        Dim oTable As DataTable = Nothing

        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetServer", {nServerID.ToString}).Tables(0)
        Catch ex As Exception
            Return Nothing
        End Try

        If oTable Is Nothing Then Return Nothing

        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return Nothing
        End If

        For Each oRow As DataRow In oTable.Rows

            Dim oItem As FileShareRootFolder = New FileShareRootFolder
            If IsDBNull(oRow("ServerID")) Then
                Continue For
            End If
            oItem.ServerFolderID = CStr(oRow("ServerFolderID"))
            oItem.ServerID = CInt(oRow("ServerID"))
            oItem.ServerName = CStr(oRow("ServerName"))
            oItem.ServerHost = CStr(oRow("ServerHost"))
            oItem.ServerType = CStr(oRow("ServerType"))
            oItem.ServerTypeID = CInt(oRow("ServerTypeID"))
            oItem.ServerClientFolderURL = CStr(oRow("ServerClientFolderURL"))
            oItem.ServerClientFolderPermissionsURL = CStr(oRow("ServerClientFolderPermissionsURL"))
            oItem.ServerDocFolderID = CInt(oRow("CollabDocFolderID"))
            oItem.ServerCollabMatter = CStr(oRow("CollabMatter"))
            oItem.ServerCollabFolder = CStr(oRow("CollabFolder"))
            oItem.ClientID = Encryption.Decrypt(CStr(oRow("ClientID")))
            oItem.ClientSecret = Encryption.Decrypt(CStr(oRow("ClientSecret")))
            oItem.SiteID = CStr(oRow("SiteID"))
            oItem.Domain = CStr(oRow("Domain"))
            Select Case If(IsDBNull(oRow("ProxyType")), 0, oRow("ProxyType"))
                Case 1
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.DefaultCredentials
                    oItem.ProxyServer = String.Empty
                    oItem.ProxyPort = 0
                Case 2
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.NetworkCredentials
                    oItem.ProxyServer = CStr(oRow("ProxyServer"))
                    oItem.ProxyPort = CInt(oRow("ProxyPort"))
                Case Else
                    oItem.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.None
                    oItem.ProxyServer = String.Empty
                    oItem.ProxyPort = 0
            End Select
            ' The key comes from the row, not from nServerID. A row whose ServerID is already
            ' cached makes Add throw.
            moServers.Add(CInt(oRow("ServerID")), oItem)

        Next

        oTable.Dispose()
        oTable = Nothing

        If moServers.ContainsKey(nServerID) Then
            Return moServers(nServerID)
        End If
        Return Nothing
    End Function

End Class
''' <summary>
''' One document folder of a matter and the file-sharing server folder it is linked to, as read by
''' GetFileShareMatterFolders.
''' </summary>
Public Class FileShareMatterFolder
    Public Property DocFolderID As Integer
    Public Property FolderName As String
    Public Property ServerID As Integer
    Public Property ServerFolderID As String
    Public Property IsShared As Boolean

    Public Function Save() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Loads every folder row for the matter code and skips rows without a DocFolderID. A query
    ''' failure or an empty result gives an empty list.
    ''' </summary>
    Public Shared Function GetFileShareMatterFolders(sMatterCode As String) As List(Of FileShareMatterFolder)
        BusyOrNot.SetBusy()
        Dim list As List(Of FileShareMatterFolder) = New List(Of FileShareMatterFolder)
        Dim oTable As DataTable = Nothing
        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetAllMatterFolders", {sMatterCode}).Tables(0)
        Catch ex As Exception
            Return list
        End Try
        If oTable Is Nothing Then Return list
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return list
        End If

        For Each oRow As DataRow In oTable.Rows

            Dim oItem As FileShareMatterFolder = New FileShareMatterFolder
            If IsDBNull(oRow("DocFolderID")) Then
                Continue For
            End If
            oItem.DocFolderID = CInt(oRow("DocFolderID"))
            oItem.FolderName = CStr(oRow("FolderName"))
            oItem.ServerFolderID = CStr(oRow("FileSharingServerFolderID"))
            oItem.ServerID = CInt(oRow("FileSharingServersID"))
            ' The Shared column is converted with CBool, so a null value in that column would
            ' throw here.
            oItem.IsShared = CBool(oRow("Shared"))
            list.Add(oItem)

        Next

        oTable.Dispose()
        oTable = Nothing
        Return list
    End Function

End Class
''' <summary>
''' Links a tracked document, identified by TrackReference, to a file ID on a file-sharing server.
''' It is stored and cleared through the FileSharingSaveFSDocument procedure.
''' </summary>
Public Class FileShareDocument
    Public Property DocFolderID As Integer
    Public Property ServerID As Integer
    Public Property ServerFolderID As String
    Public Property DocumentID As String
    Public Property TrackReference As Integer
    ''' <summary>
    ''' Deletion is an update: the same procedure is called with an empty DocumentID.
    ''' </summary>
    Public Function Delete() As Boolean
        DocumentID = String.Empty
        Return Save()
    End Function
    Public Function Save() As Boolean
        Try
            ' The values are positional, in the order track reference, document folder, server and
            ' document ID. An exception returns False.
            DBCode.ExecuteNonQueryStayConnected("FileSharingSaveFSDocument", {TrackReference.ToString, DocFolderID.ToString, ServerID.ToString, DocumentID})
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Finds the stored links for a share file, matched by its file ID and the server. When none
    ''' exist, it asks IsFileInSystem about the file name. A non-zero answer is taken as the track
    ''' reference: a new link is built from the file's ID and parent ID, saved and returned as the
    ''' only item. A zero answer returns an empty list.
    ''' </summary>
    Public Shared Function GetFileShareDocuments(oKHFileItem As KHFileShare.iKHShareFile, nServerID As Integer, nDocFolderID As Integer) As List(Of FileShareDocument)

        BusyOrNot.SetBusy()
        Dim list As List(Of FileShareDocument) = New List(Of FileShareDocument)
        Dim sDocId As String = String.Empty
        sDocId = oKHFileItem.KHFileId
        Dim oTable As DataTable = Nothing


        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetFSDocument", {sDocId, nServerID.ToString}).Tables(0)
        Catch ex As Exception
            Return list
        End Try
        If oTable Is Nothing Then Return list
        If oTable.Rows.Count = 0 Then
            ' This call is outside the Try, so its exceptions reach the caller, unlike a failure
            ' of the query above.
            Dim nFileInSystem As Integer = DBCode.ExecuteScalarStayConnected("IsFileInSystem", {oKHFileItem.KHFileName})
            If nFileInSystem <> 0 Then
                Dim oItem1 As FileShareDocument = New FileShareDocument
                oItem1.DocFolderID = nDocFolderID
                oItem1.DocumentID = oKHFileItem.KHFileId
                oItem1.ServerFolderID = oKHFileItem.KHParentId
                oItem1.TrackReference = nFileInSystem
                oItem1.ServerID = nServerID
                ' The result of Save is not checked, so the new item is returned even when storing
                ' it failed.
                oItem1.Save()
                list.Add(oItem1)

            Else
                oTable.Dispose()
                oTable = Nothing
                Return list
            End If
        End If
        ' When the new link was created above, the table has no rows, so this loop adds nothing
        ' and the list holds only that link.
        For Each oRow As DataRow In oTable.Rows

            Dim oItem As FileShareDocument = New FileShareDocument
            ' Rows without a TrackReference are skipped because that value identifies the tracked
            ' document.
            If IsDBNull(oRow("TrackReference")) Then
                Continue For
            End If
            oItem.TrackReference = CInt(oRow("TrackReference"))
            oItem.DocumentID = CStr(oRow("FileSharingDocumentID"))
            oItem.DocFolderID = CInt(oRow("FileSharingDocFoldersID"))
            oItem.ServerFolderID = CStr(oRow("FileSharingServerFolderID"))
            oItem.ServerID = CInt(oRow("FileSharingServersID"))
            list.Add(oItem)

        Next

        oTable.Dispose()
        oTable = Nothing
        Return list
    End Function

End Class
