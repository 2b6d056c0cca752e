Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' A connection to a ShareFile account over its REST interface (v3, JSON). Hostname is the
''' account's subdomain, Domain its control plane (sharefile.com, sharefile.eu, ...). Sign-in is
''' OAuth2: the authorisation code comes from the host (GetAuthorisationKey) and is exchanged with
''' the client ID and secret for an access token.
''' </summary>
Friend Class ShareFileConnection
    Implements iKHShare

    Private Const RedirectURI As String = "https://secure.sharefile.com/oauth/oauthcomplete.aspx"

    Public Property Hostname As String = String.Empty Implements iKHShare.Hostname
    Public Property Domain As String = String.Empty Implements iKHShare.Domain
    Public Property SiteID As String = String.Empty Implements iKHShare.SiteID
    Public Property ClientID As String = String.Empty Implements iKHShare.ClientID
    Public Property ClientSecret As String = String.Empty Implements iKHShare.ClientSecret
    Public Property Username As String = String.Empty Implements iKHShare.Username
    Public Property Password As String = String.Empty Implements iKHShare.Password
    Public Property ProxyType As KHFileShareInterfaces.ProxyTypes = KHFileShareInterfaces.ProxyTypes.None Implements iKHShare.ProxyType
    Public Property ProxyServer As String = String.Empty Implements iKHShare.ProxyServer
    Public Property ProxyPort As Integer = 0 Implements iKHShare.ProxyPort

    Public Event GetAuthorisationKey As AuthorisationKeyHandler Implements iKHShare.GetAuthorisationKey

    Private msAccessToken As String = String.Empty
    Private msApiBase As String = String.Empty
    Private mdExpires As Date = Date.MinValue
    Private Shared ReadOnly moJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public ReadOnly Property Expired As Boolean Implements iKHShare.Expired
        Get
            Return String.IsNullOrEmpty(msAccessToken) OrElse Date.Now >= mdExpires
        End Get
    End Property

    Private ReadOnly Property AccountHost As String
        Get
            If String.IsNullOrEmpty(Domain) Then Return Hostname & ".sharefile.com"
            Return Hostname & "." & Domain
        End Get
    End Property

    Public Function Login() As Boolean Implements iKHShare.Login
        Dim sURL As String = "https://" & AccountHost & "/oauth/authorize?response_type=code&client_id=" & Uri.EscapeDataString(ClientID) & "&redirect_uri=" & Uri.EscapeDataString(RedirectURI)
        Dim sCode As String = String.Empty
        RaiseEvent GetAuthorisationKey(sURL, Username, Password, sCode)
        If String.IsNullOrEmpty(sCode) Then FileShareHandler.RequestAuthorisationKey(sURL, Username, Password, sCode)
        If String.IsNullOrEmpty(sCode) Then
            FileShareHandler.Log("Login " & AccountHost & ": no authorisation code")
            Return False
        End If
        Try
            Dim sBody As String = "grant_type=authorization_code&code=" & Uri.EscapeDataString(sCode) & "&client_id=" & Uri.EscapeDataString(ClientID) & "&client_secret=" & Uri.EscapeDataString(ClientSecret)
            Dim oToken = Send("POST", "https://" & AccountHost & "/oauth/token", Encoding.UTF8.GetBytes(sBody), "application/x-www-form-urlencoded", False)
            msAccessToken = CStr(oToken("access_token"))
            Dim sApiCP As String = If(oToken.ContainsKey("apicp"), CStr(oToken("apicp")), "sf-api.com")
            Dim sSubdomain As String = If(oToken.ContainsKey("subdomain"), CStr(oToken("subdomain")), Hostname)
            msApiBase = "https://" & sSubdomain & "." & sApiCP & "/sf/v3/"
            mdExpires = Date.Now.AddSeconds(If(oToken.ContainsKey("expires_in"), CDbl(oToken("expires_in")), 3600) - 60)
            Return Not String.IsNullOrEmpty(msAccessToken)
        Catch ex As Exception
            FileShareHandler.Log("Login " & AccountHost & ": " & ex.Message)
            Logout()
            Return False
        End Try
    End Function

    Public Sub Logout() Implements iKHShare.Logout
        msAccessToken = String.Empty
        msApiBase = String.Empty
        mdExpires = Date.MinValue
    End Sub

    Public Function SharingRootFolder() As iKHShareFolder Implements iKHShare.SharingRootFolder
        Return GetFolder("allshared")
    End Function

    Public Function GetFolder(ByVal sFolderID As String) As iKHShareFolder Implements iKHShare.GetFolder
        Dim oItem = GetItem(sFolderID)
        If oItem Is Nothing OrElse Not IsFolder(oItem) Then Return Nothing
        Return New ShareFileFolder(Me, oItem)
    End Function

    Public Function GetFile(ByVal sFileID As String) As iKHShareFile Implements iKHShare.GetFile
        Dim oItem = GetItem(sFileID)
        If oItem Is Nothing OrElse IsFolder(oItem) Then Return Nothing
        Return New ShareFileFile(Me, oItem)
    End Function

    Public Function CreateFolder(ByVal sParentFolderID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder Implements iKHShare.CreateFolder
        If String.IsNullOrEmpty(sParentFolderID) Then Return Nothing
        Try
            Dim oItem = Api("POST", "Items(" & sParentFolderID & ")/Folder?overwrite=false", New Dictionary(Of String, Object) From {{"Name", sName}, {"Description", sDescription}})
            Return New ShareFileFolder(Me, oItem)
        Catch ex As Exception
            FileShareHandler.Log("CreateFolder " & sName & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function UploadFile(ByVal sFolderID As String, ByVal sLocalFile As String, ByVal sFileName As String, ByVal sDescription As String) As List(Of iKHShareFile) Implements iKHShare.UploadFile
        Try
            Dim aBytes As Byte() = IO.File.ReadAllBytes(sLocalFile)
            Dim oSpec = Api("POST", "Items(" & sFolderID & ")/Upload2", New Dictionary(Of String, Object) From {
                {"Method", "Standard"}, {"Raw", True}, {"FileName", sFileName}, {"FileLength", aBytes.LongLength},
                {"Details", sDescription}, {"Overwrite", False}, {"ClientModifiedDateUTC", IO.File.GetLastWriteTimeUtc(sLocalFile).ToString("o")}})
            Send("POST", CStr(oSpec("ChunkUri")), aBytes, "application/octet-stream", False)
        Catch ex As Exception
            FileShareHandler.Log("UploadFile " & sLocalFile & ": " & ex.Message)
            Return Nothing
        End Try
        Dim oFolder = GetFolder(sFolderID)
        If oFolder Is Nothing Then Return Nothing
        Return oFolder.KHFiles.Where(Function(f) String.Equals(f.KHFileName, sFileName, StringComparison.OrdinalIgnoreCase)).ToList
    End Function

    ''' <summary>The interface gives no web address for a folder; the program falls back to the server type's.</summary>
    Public Function KHFolderAccessURL(ByVal sFolderID As String) As String Implements iKHShare.KHFolderAccessURL
        Return String.Empty
    End Function

    Public Function KHFolderPermissionsURL(ByVal sFolderID As String) As String Implements iKHShare.KHFolderPermissionsURL
        Return String.Empty
    End Function

#Region "Requests"
    Friend Function GetItem(ByVal sID As String) As Dictionary(Of String, Object)
        If String.IsNullOrEmpty(sID) Then Return Nothing
        Try
            Return Api("GET", "Items(" & sID & ")?$expand=Parent", Nothing)
        Catch ex As Exception
            FileShareHandler.Log("GetItem " & sID & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    Friend Function GetChildren(ByVal sID As String) As List(Of Dictionary(Of String, Object))
        Dim oList As New List(Of Dictionary(Of String, Object))
        Dim oResult = Api("GET", "Items(" & sID & ")/Children?$expand=Parent", Nothing)
        If oResult IsNot Nothing AndAlso oResult.ContainsKey("value") Then
            For Each o As Object In CType(oResult("value"), ArrayList)
                oList.Add(CType(o, Dictionary(Of String, Object)))
            Next
        End If
        Return oList
    End Function

    Friend Shared Function IsFolder(ByVal oItem As Dictionary(Of String, Object)) As Boolean
        Return oItem.ContainsKey("odata.type") AndAlso CStr(oItem("odata.type")).EndsWith(".Folder", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Sends a request to the interface (a path below the API base) with an optional JSON body.</summary>
    Friend Function Api(ByVal sMethod As String, ByVal sPath As String, ByVal oBody As Object) As Dictionary(Of String, Object)
        If Expired Then Throw New InvalidOperationException("Not logged in to " & AccountHost & ".")
        Dim aBody As Byte() = If(oBody Is Nothing, Nothing, Encoding.UTF8.GetBytes(moJson.Serialize(oBody)))
        Return Send(sMethod, msApiBase & sPath, aBody, "application/json", True)
    End Function

    Friend Function ApiURL(ByVal sPath As String) As String
        If Expired Then Throw New InvalidOperationException("Not logged in to " & AccountHost & ".")
        Return msApiBase & sPath
    End Function

    Friend Function Send(ByVal sMethod As String, ByVal sURL As String, ByVal aBody As Byte(), ByVal sContentType As String, ByVal bAuthorise As Boolean) As Dictionary(Of String, Object)
        FileShareHandler.Log(sMethod & " " & sURL)
        Dim oRequest As HttpWebRequest = CreateRequest(sMethod, sURL, bAuthorise)
        If aBody IsNot Nothing Then
            oRequest.ContentType = sContentType
            oRequest.ContentLength = aBody.Length
            Using s As IO.Stream = oRequest.GetRequestStream()
                s.Write(aBody, 0, aBody.Length)
            End Using
        End If
        Using oResponse As WebResponse = oRequest.GetResponse(), oReader As New IO.StreamReader(oResponse.GetResponseStream())
            Dim sText As String = oReader.ReadToEnd()
            If String.IsNullOrWhiteSpace(sText) OrElse Not sText.TrimStart().StartsWith("{") Then Return New Dictionary(Of String, Object)
            Return moJson.Deserialize(Of Dictionary(Of String, Object))(sText)
        End Using
    End Function

    Friend Function CreateRequest(ByVal sMethod As String, ByVal sURL As String, ByVal bAuthorise As Boolean) As HttpWebRequest
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
        oRequest.Method = sMethod
        oRequest.Accept = "application/json"
        Select Case ProxyType
            Case KHFileShareInterfaces.ProxyTypes.None
                oRequest.Proxy = Nothing
            Case KHFileShareInterfaces.ProxyTypes.NetworkCredentials
                oRequest.Proxy = New WebProxy(ProxyServer, ProxyPort) With {.Credentials = CredentialCache.DefaultNetworkCredentials}
            Case Else
                oRequest.Proxy = WebRequest.DefaultWebProxy
                If oRequest.Proxy IsNot Nothing Then oRequest.Proxy.Credentials = CredentialCache.DefaultCredentials
        End Select
        If bAuthorise Then oRequest.Headers(HttpRequestHeader.Authorization) = "Bearer " & msAccessToken
        Return oRequest
    End Function
#End Region
End Class

Friend Class ShareFileFolder
    Implements iKHShareFolder

    Private ReadOnly moConnection As ShareFileConnection
    Private ReadOnly moItem As Dictionary(Of String, Object)

    Friend Sub New(ByVal oConnection As ShareFileConnection, ByVal oItem As Dictionary(Of String, Object))
        moConnection = oConnection
        moItem = oItem
    End Sub

    Public ReadOnly Property KHFolderId As String Implements iKHShareFolder.KHFolderId
        Get
            Return ItemText(moItem, "Id")
        End Get
    End Property

    Public ReadOnly Property KHFolderName As String Implements iKHShareFolder.KHFolderName
        Get
            Return ItemText(moItem, "Name")
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFolder.KHParentId
        Get
            Return ParentID(moItem)
        End Get
    End Property

    Public ReadOnly Property KHChildFolders As List(Of iKHShareFolder) Implements iKHShareFolder.KHChildFolders
        Get
            Return moConnection.GetChildren(KHFolderId).Where(AddressOf ShareFileConnection.IsFolder).Select(Function(o) CType(New ShareFileFolder(moConnection, o), iKHShareFolder)).ToList
        End Get
    End Property

    Public ReadOnly Property KHFiles As List(Of iKHShareFile) Implements iKHShareFolder.KHFiles
        Get
            Return moConnection.GetChildren(KHFolderId).Where(Function(o) Not ShareFileConnection.IsFolder(o)).Select(Function(o) CType(New ShareFileFile(moConnection, o), iKHShareFile)).ToList
        End Get
    End Property

    Public Function KHChildFoldersSearch(ByVal sSearch As String) As List(Of iKHShareFolder) Implements iKHShareFolder.KHChildFoldersSearch
        Return KHChildFolders.Where(Function(f) String.IsNullOrEmpty(sSearch) OrElse f.KHFolderName.IndexOf(sSearch, StringComparison.OrdinalIgnoreCase) > -1).ToList
    End Function

    Public Function GrantAccessToEmails(ByVal colEmails As List(Of String)) As List(Of String) Implements iKHShareFolder.GrantAccessToEmails
        Dim colGranted As New List(Of String)
        If colEmails Is Nothing Then Return colGranted
        For Each sEmail As String In colEmails
            Try
                moConnection.Api("POST", "Items(" & KHFolderId & ")/AccessControls?sendDefaultNotification=false", New Dictionary(Of String, Object) From {
                    {"Principal", New Dictionary(Of String, Object) From {{"Email", sEmail}}},
                    {"CanView", True}, {"CanDownload", True}, {"CanUpload", True}})
                colGranted.Add(sEmail)
            Catch ex As Exception
                FileShareHandler.Log("GrantAccess " & sEmail & ": " & ex.Message)
            End Try
        Next
        Return colGranted
    End Function

    Public Function RequestFiles(ByVal bSendThroughAPI As Boolean, ByVal sSubject As String, ByVal sMessage As String, ByVal colEmails As List(Of String)) As iKHRequest Implements iKHShareFolder.RequestFiles
        Dim oShare = moConnection.Api("POST", "Shares/Request", New Dictionary(Of String, Object) From {
            {"FolderId", KHFolderId}, {"Emails", If(colEmails, New List(Of String))}, {"Subject", sSubject}, {"Body", sMessage},
            {"Notify", bSendThroughAPI}, {"RequireUserInfo", False}})
        Return New ShareFileRequest(ItemText(oShare, "Uri"))
    End Function

    Friend Shared Function ItemText(ByVal oItem As Dictionary(Of String, Object), ByVal sKey As String) As String
        If oItem Is Nothing OrElse Not oItem.ContainsKey(sKey) OrElse oItem(sKey) Is Nothing Then Return String.Empty
        Return CStr(oItem(sKey))
    End Function

    Friend Shared Function ParentID(ByVal oItem As Dictionary(Of String, Object)) As String
        If oItem Is Nothing OrElse Not oItem.ContainsKey("Parent") Then Return String.Empty
        Return ItemText(TryCast(oItem("Parent"), Dictionary(Of String, Object)), "Id")
    End Function
End Class

Friend Class ShareFileFile
    Implements iKHShareFile

    Private ReadOnly moConnection As ShareFileConnection
    Private ReadOnly moItem As Dictionary(Of String, Object)
    Private msDownloadedTo As String = String.Empty

    Friend Sub New(ByVal oConnection As ShareFileConnection, ByVal oItem As Dictionary(Of String, Object))
        moConnection = oConnection
        moItem = oItem
    End Sub

    Public ReadOnly Property KHFileId As String Implements iKHShareFile.KHFileId
        Get
            Return ShareFileFolder.ItemText(moItem, "Id")
        End Get
    End Property

    Public ReadOnly Property KHFileName As String Implements iKHShareFile.KHFileName
        Get
            Dim s As String = ShareFileFolder.ItemText(moItem, "FileName")
            If String.IsNullOrEmpty(s) Then s = ShareFileFolder.ItemText(moItem, "Name")
            Return s
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFile.KHParentId
        Get
            Return ShareFileFolder.ParentID(moItem)
        End Get
    End Property

    ''' <summary>The file's own modification date where the server keeps it, else its upload date (local time).</summary>
    Public ReadOnly Property KHModificationDate As Date Implements iKHShareFile.KHModificationDate
        Get
            For Each sKey As String In {"ClientModifiedDate", "CreationDate"}
                Dim d As Date
                If Date.TryParse(ShareFileFolder.ItemText(moItem, sKey), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, d) Then Return d.ToLocalTime
            Next
            Return Date.MinValue
        End Get
    End Property

    Public ReadOnly Property KHCreator As String Implements iKHShareFile.KHCreator
        Get
            Return ShareFileFolder.ItemText(moItem, "CreatorNameShort")
        End Get
    End Property

    Public ReadOnly Property KHDownloadedTo As String Implements iKHShareFile.KHDownloadedTo
        Get
            Return msDownloadedTo
        End Get
    End Property

    ''' <summary>Downloads into %TEMP%\KHFileShare\&lt;file id&gt;\&lt;file name&gt;.</summary>
    Public Function KHDownload() As Boolean Implements iKHShareFile.KHDownload
        Try
            Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "KHFileShare", KHFileId)
            IO.Directory.CreateDirectory(sFolder)
            Dim sPath As String = IO.Path.Combine(sFolder, KHFileName)
            Dim oRequest = moConnection.CreateRequest("GET", moConnection.ApiURL("Items(" & KHFileId & ")/Download?redirect=true"), True)
            oRequest.Accept = "*/*"
            Using oResponse As Net.WebResponse = oRequest.GetResponse(), oIn As IO.Stream = oResponse.GetResponseStream(), oOut As IO.FileStream = IO.File.Create(sPath)
                oIn.CopyTo(oOut)
            End Using
            msDownloadedTo = sPath
            Return True
        Catch ex As Exception
            FileShareHandler.Log("Download " & KHFileId & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function KHDelete() As Boolean Implements iKHShareFile.KHDelete
        Try
            moConnection.Api("DELETE", "Items(" & KHFileId & ")", Nothing)
            Return True
        Catch ex As Exception
            FileShareHandler.Log("Delete " & KHFileId & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function KHRename(ByVal sNewName As String) As iKHShareFile Implements iKHShareFile.KHRename
        Try
            Dim oItem = moConnection.Api("PATCH", "Items(" & KHFileId & ")", New Dictionary(Of String, Object) From {{"Name", sNewName}, {"FileName", sNewName}})
            Return New ShareFileFile(moConnection, moConnection.GetItem(ShareFileFolder.ItemText(oItem, "Id")))
        Catch ex As Exception
            FileShareHandler.Log("Rename " & KHFileId & ": " & ex.Message)
            Return Nothing
        End Try
    End Function
End Class

Friend Class ShareFileRequest
    Implements iKHRequest

    Private ReadOnly msURL As String

    Friend Sub New(ByVal sURL As String)
        msURL = sURL
    End Sub

    Public ReadOnly Property KHRequestURL As String Implements iKHRequest.KHRequestURL
        Get
            Return msURL
        End Get
    End Property
End Class
