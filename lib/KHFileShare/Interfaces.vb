Namespace KHFileShareInterfaces
    ''' <summary>
    ''' How a connection reaches its server. The program stores the number (0 no proxy, 1 the
    ''' system's default proxy, 2 a named proxy server and port); the screens name the same three
    ''' values in three ways.
    ''' </summary>
    Public Enum ProxyTypes
        None = 0
        DefaultCredentials = 1
        NetworkCredentials = 2
        ProxyDont = None
        ProxyDefault = DefaultCredentials
        ProxySpecific = NetworkCredentials
        ndoNoProxy = None
        ndoDefault = DefaultCredentials
        ndoSpecific = NetworkCredentials
    End Enum
End Namespace

''' <summary>
''' Asks the host for an OAuth2 authorisation code: the host shows sURL (the server's sign-in page,
''' which may be filled with sUserName and sPassword) and puts the code the server hands back into
''' sCode; sCode stays empty when the user gives up.
''' </summary>
Public Delegate Sub AuthorisationKeyHandler(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String, ByRef sCode As String)

''' <summary>One connection to a file-sharing server.</summary>
Public Interface iKHShare
    Property Hostname As String
    Property Domain As String
    Property SiteID As String
    Property ClientID As String
    Property ClientSecret As String
    Property Username As String
    Property Password As String
    Property ProxyType As KHFileShareInterfaces.ProxyTypes
    Property ProxyServer As String
    Property ProxyPort As Integer
    ''' <summary>True while no session is open or the open one has run out.</summary>
    ReadOnly Property Expired As Boolean
    Event GetAuthorisationKey As AuthorisationKeyHandler
    Function Login() As Boolean
    Sub Logout()
    ''' <summary>The folder whose children are the program's root folders.</summary>
    Function SharingRootFolder() As iKHShareFolder
    Function GetFolder(ByVal sFolderID As String) As iKHShareFolder
    Function GetFile(ByVal sFileID As String) As iKHShareFile
    Function CreateFolder(ByVal sParentFolderID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder
    ''' <summary>
    ''' Uploads sLocalFile into the folder as sFileName and returns the folder's files of that name
    ''' (the new one and any older ones the server keeps beside it); Nothing when the upload fails.
    ''' </summary>
    Function UploadFile(ByVal sFolderID As String, ByVal sLocalFile As String, ByVal sFileName As String, ByVal sDescription As String) As List(Of iKHShareFile)
    ''' <summary>The web address of the folder, or empty where the server gives none.</summary>
    Function KHFolderAccessURL(ByVal sFolderID As String) As String
    ''' <summary>The web address of the folder's permissions page, or empty where the server gives none.</summary>
    Function KHFolderPermissionsURL(ByVal sFolderID As String) As String
End Interface

Public Interface iKHShareFolder
    ReadOnly Property KHFolderId As String
    ReadOnly Property KHFolderName As String
    ReadOnly Property KHParentId As String
    ReadOnly Property KHChildFolders As List(Of iKHShareFolder)
    ReadOnly Property KHFiles As List(Of iKHShareFile)
    ''' <summary>The child folders whose name contains sSearch (case-insensitive).</summary>
    Function KHChildFoldersSearch(ByVal sSearch As String) As List(Of iKHShareFolder)
    ''' <summary>Gives each address access to the folder; returns the addresses that were given it.</summary>
    Function GrantAccessToEmails(ByVal colEmails As List(Of String)) As List(Of String)
    ''' <summary>
    ''' Asks the addresses to upload files into the folder. With bSendThroughAPI the server mails
    ''' them; otherwise the caller mails the request's address itself.
    ''' </summary>
    Function RequestFiles(ByVal bSendThroughAPI As Boolean, ByVal sSubject As String, ByVal sMessage As String, ByVal colEmails As List(Of String)) As iKHRequest
End Interface

Public Interface iKHShareFile
    ReadOnly Property KHFileId As String
    ReadOnly Property KHFileName As String
    ReadOnly Property KHParentId As String
    ReadOnly Property KHModificationDate As Date
    ReadOnly Property KHCreator As String
    ''' <summary>The local path of the last download, empty before one.</summary>
    ReadOnly Property KHDownloadedTo As String
    Function KHDownload() As Boolean
    Function KHDelete() As Boolean
    ''' <summary>Renames the file on the server; returns the renamed file, or Nothing on failure.</summary>
    Function KHRename(ByVal sNewName As String) As iKHShareFile
End Interface

Public Interface iKHRequest
    ''' <summary>The address where the recipients upload their files.</summary>
    ReadOnly Property KHRequestURL As String
End Interface
