' Holds process-wide shared state and helpers for the desktop client: cached paths, settings,
' permission flags, labels and colours. Each is filled lazily on first read from the registry,
' from the settings database through KHData, or from configuration settings, and then kept in
' Shared fields for the life of the process. Many caches use a tri-state integer (0 not yet read,
' 1 yes, 2 no), or Nothing or an empty string, as the unread marker, so a cached answer is not
' refreshed until restart. File-system work goes through KHNetworkSecurity.NetworkSecurity, and
' temp folders hang off EvlavelTempFolderPath. ConvertToPDF drives Office through COM interop to
' write a PDF beside a temp copy of the source. Most failures are swallowed and turned into a
' default, an empty string or Nothing rather than an exception.
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.Windows.Media.Imaging
Imports Microsoft.Office.Interop

Public Class Globals

#Region "Application Level Variables"
    ''' <summary>
    ''' Cache for EvlavelTempFolderPath. Empty means not yet built, and it stays empty after a
    ''' failed build, so the next read tries again.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String
    ''' <summary>
    ''' Cache for EvlavelAppPath, with the same empty-means-retry rule as the temp folder cache.
    ''' </summary>
    Private Shared msEvlavelAppPath As String

    Public Shared ClosingDown As Boolean = False

    ''' <summary>
    ''' Appended to the prefix to form the HMAC key in HashString, so it must be set before any
    ''' hashing, and every hash changes if it changes.
    ''' </summary>
    Public Shared CK As String = ""
    Public Shared sPKH As String = ""

    Public Const MaxPrivileges As Long = -1

    ' Application specific references ...

    ' one time shared reference to the main window
    Public Shared oMainWindow As MainWindow

    ''' <summary>
    ''' Cache for GetTextForegroundColour, keyed by the exact input text, so "Red" and "red" are
    ''' separate entries. Its values are only "black" or "white".
    ''' </summary>
    Private Shared moColors As New Dictionary(Of String, String)

    Public Shared Property msSamIni As String                          ' HB V 7.60
    Public Shared Property msConsoleIni As String                          ' HB V 7.60
    Public Shared Property msDocumentNamingMethod As String = ""

    Public Shared Property msEvlavelDTSearchIndex As String = ""

    ''' <summary>
    ''' Cache for GetColour, keyed by the name followed by the RGB integer's text, for example
    ''' "Red-1" for a named colour or "255" for an empty name with RGB 255. No entry is ever
    ''' removed.
    ''' </summary>
    Public Shared mcolFileColours As New Dictionary(Of String, Color)

#End Region

#Region "Settings Local copy"
    Private Shared mnUseDocFolders As Integer = 0
    Private Shared msDocFolderDefaultRootName As String = String.Empty

    Private Shared mnUseAzureBlobStorage As Integer = 0
    Private Shared msAzureBlobStorageAccountName As String = Nothing
    Private Shared msAzureBlobStorageAccountKey As String = Nothing
    Private Shared msAzureBlobStorageClientFolder As String = Nothing
    Private Shared msAzureBlobStorageTemplatesFolder As String = Nothing


    Private Shared mcolSettings As Dictionary(Of String, String) = Nothing

    Public Shared moDocFolderIcons As New Dictionary(Of Integer, BitmapImage)
#End Region

#Region "Externals"
    ''' <summary>
    ''' ANSI Win32 INI reader. It copies the value of a key in a section of an INI file into the
    ''' caller-supplied buffer string of nSize characters and returns the count copied, using
    ''' lpDefault when the key is absent.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String _
    ) As Integer
    ''' <summary>
    ''' IsIconic reports whether a window is minimized, ShowWindow with SW_RESTORE restores it, and
    ''' SetForegroundWindow activates it.
    ''' </summary>
    Public Declare Auto Function IsIconic Lib "user32" Alias "IsIconic" (ByVal hWnd As IntPtr) As Boolean
    Public Declare Auto Function SetForegroundWindow Lib "user32" Alias "SetForegroundWindow" (ByVal hwnd As IntPtr) As Long
    Public Declare Auto Function ShowWindow Lib "user32" Alias "ShowWindow" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
    Public Const SW_RESTORE = 9
#End Region

#Region "KHD spec"
    ' Root data object for desktop framework (at application level)
    Friend Shared Function GetKHD() As EvlavelData.KHData
        ' The caller owns the returned object and must Dispose it. A failure while setting the
        ' handler or application name disposes the half-built object and returns Nothing instead
        ' of throwing.
        Dim oKHD As EvlavelData.KHData = Nothing
        Try
            oKHD = New EvlavelData.KHData()

            oKHD.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler()
            ' Registers the name from GetMyAppName, which differs per user domain, machine and
            ' Windows session.
            oKHD.ApplicationName(Globals.GetMyAppName)
        Catch
            Try
                If oKHD IsNot Nothing Then
                    Try : oKHD.Dispose() : Catch : End Try
                    oKHD = Nothing
                End If
            Catch
            End Try
        End Try
        Return oKHD
    End Function

#End Region

#Region "32 Bit Info"
    Private Shared ms32BitPath As String = String.Empty
    ''' <summary>
    ''' Looks for a "32Bit" folder first beside the running assembly, then under the KHD's
    ''' EvlavelExePath. Only an existing folder is cached. Otherwise "" is returned and the search
    ''' runs again on the next call.
    ''' </summary>
    Public Shared ReadOnly Property S32BitPath As String
        Get
            Dim oKHD As EvlavelData.KHData = Nothing
            If String.IsNullOrEmpty(ms32BitPath) = True Then
                Dim sPath As String = String.Empty
                Try
                    ' A KHData is fetched before the beside-assembly check even when that check
                    ' succeeds. The Finally block disposes it on every path.
                    oKHD = GetKHD()
                    sPath = System.Reflection.Assembly.GetExecutingAssembly.Location
                    If String.IsNullOrEmpty(sPath) = False Then
                        sPath = System.IO.Path.GetDirectoryName(sPath)
                        If IO.Directory.Exists(sPath) = True Then
                            ' Example: an assembly at C:\Prog\App\x.dll gives C:\Prog\App\32Bit,
                            ' which is kept only if that folder exists.
                            sPath = IO.Path.Combine(sPath, "32Bit")
                        End If
                        If IO.Directory.Exists(sPath) = False Then
                            sPath = String.Empty
                        End If
                    End If
                    If String.IsNullOrEmpty(sPath) = True Then
                        ' Fallback location. If GetKHD returned Nothing this line throws, the
                        ' empty Catch swallows it, and the property returns "" with nothing
                        ' cached.
                        sPath = oKHD.EvlavelExePath
                        If IO.Directory.Exists(sPath) = True Then
                            sPath = IO.Path.Combine(sPath, "32Bit")
                            If IO.Directory.Exists(sPath) = False Then
                                sPath = String.Empty
                            End If
                        End If
                    End If
                    If IO.Directory.Exists(sPath) = True Then
                        ms32BitPath = sPath
                    End If
                Catch
                Finally
                    If oKHD IsNot Nothing Then
                        Try : oKHD.Dispose() : Catch : End Try
                        oKHD = Nothing
                    End If
                End Try
            End If
            Return ms32BitPath
        End Get

    End Property
#End Region

#Region "SaaS control"
    Private Shared msAzureHandler As String = String.Empty
    Private Shared msAzureEmailAddress As String = String.Empty
    ''' <summary>
    ''' Set by SetAzureHandler and read by IsAzureDatabase, GetLocalTime and GetUTCTime.
    ''' </summary>
    Private Shared mbIsAzureDatabase As Boolean = False
    ''' <summary>
    ''' Only the e-mail address is examined. A non-empty address marks this process and the network
    ''' security layer as using an Azure database, and no member here sets the flag back to False.
    ''' </summary>
    Public Shared Sub SetAzureHandler(sAzureEmailAddress As String, ByRef sAzureHandlerCode As String)
        If String.IsNullOrEmpty(sAzureEmailAddress) = False Then
            mbIsAzureDatabase = True
            KHNetworkSecurity.NetworkSecurity.IsAzureDatabase = True
        End If
    End Sub
    Public Shared ReadOnly Property IsAzureDatabase() As Boolean
        Get
            Return mbIsAzureDatabase
        End Get
    End Property
    ''' <summary>
    ''' Returns the value unchanged for a non-Azure database. Under Azure, ToLocalTime treats an
    ''' Unspecified or Utc date as UTC, so 12:00 becomes 13:00 on a machine at UTC+1. A date already
    ''' of Kind Local is returned as it is.
    ''' </summary>
    Friend Shared Function GetLocalTime(dDate As Date) As Date
        If IsAzureDatabase = False Then
            Return dDate
        Else
            Return dDate.ToLocalTime()
        End If
    End Function
    ''' <summary>
    ''' Mirror of GetLocalTime. Under Azure, ToUniversalTime treats an Unspecified or Local date as
    ''' local time, so 13:00 becomes 12:00 at UTC+1, while a Utc date is unchanged.
    ''' </summary>
    Friend Shared Function GetUTCTime(dDate As Date) As Date
        If IsAzureDatabase = False Then
            Return dDate
        Else
            Return dDate.ToUniversalTime()
        End If
    End Function
#End Region

#Region "Find appropriate Viewer"
    Friend Shared Function GetAdobeViewer() As String
        Dim rkFramework As Microsoft.Win32.RegistryKey = GetFrameworkRegistryKey()
        ' The registry value is read as text, with "GhostScript" as the default when it is absent.
        ' "False" maps to "Moon", "True" maps to "Adobe", and any other stored text is returned
        ' unchanged. GetFrameworkRegistryKey can return Nothing, and GetValue on that would throw
        ' to the caller.
        Dim sAnswer As String = rkFramework.GetValue("UseAdobeForPreview", "GhostScript")
        ' The key is closed straight after reading because whoever calls GetFrameworkRegistryKey
        ' owns the returned key.
        rkFramework.Close()
        If sAnswer = "False" Then sAnswer = "Moon"
        If sAnswer = "True" Then sAnswer = "Adobe"
        Return sAnswer
    End Function
#End Region

#Region "Registry space"
    ''' <summary>
    ''' Opens HKCU\Software\Evlavel\DorreRa for read and write, creating any missing level. It
    ''' returns Nothing if any level cannot be opened or created, so callers must check for it.
    ''' </summary>
    Friend Shared Function GetFrameworkRegistryKey() As Microsoft.Win32.RegistryKey
        Dim slevelName As String = "DorreRa"
        Dim rkMe As Microsoft.Win32.RegistryKey = Nothing
        Dim rkMachine As Microsoft.Win32.RegistryKey = Nothing
        Dim rkSoftware As Microsoft.Win32.RegistryKey = Nothing
        Dim rkApp As Microsoft.Win32.RegistryKey = Nothing 'NoKeyHere
        Try
            ' Each level is first opened and is created only when the open fails or returns
            ' Nothing, so existing keys and their values are left untouched.
            rkSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If rkSoftware Is Nothing Then
            Try
                rkSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If rkSoftware Is Nothing Then Return Nothing
        rkMachine = Nothing
        Try
            rkMachine = rkSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If rkMachine Is Nothing Then
            Try
                rkMachine = rkSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkSoftware.Close()
                Return Nothing
            End Try
        End If
        ' Once the child handle is held, its parent is closed. The child RegistryKey stays valid
        ' on its own, and the caller must Close the key that is finally returned.
        rkSoftware.Close()
        If rkMachine Is Nothing Then Return Nothing
        rkApp = Nothing
        Try
            rkApp = rkMachine.OpenSubKey(slevelName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If rkApp Is Nothing Then
            Try
                rkApp = rkMachine.CreateSubKey(slevelName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkMachine.Close()
                Return Nothing
            End Try
        End If
        rkMachine.Close()
        If rkApp Is Nothing Then Return Nothing
        Return rkApp
    End Function
#End Region

#Region "Can this Hanlder access the Components/Features/Groups"

#Region "Is AML Approver"
    ' AML Approver ...
    ' -- 0     = not yet initialised for this Instance
    ' -- 1     = has Privileges to control group
    ' -- 2     = NO Privileges to control group
    Private Shared mnCanDoAML As Integer = 0

    ''' <summary>
    ''' see the flags above ...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CanDoAML As Boolean
        Get
            ' The answer is worked out once per process and afterwards only read from mnCanDoAML.
            ' Non-supervisors are authorised outright, while supervisors are checked with
            ' ky_NETSPHandlerIsAuthorisedToControlGroup for the "AML Approval" group.
            If mnCanDoAML = 0 Then
                Dim bIsAuthorised As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = False Then
                    bIsAuthorised = True
                Else
                    Try
                        Dim dt As DataTable
                        Dim myKHData As New EvlavelData.KHData
                        Dim oParams(1) As System.Data.OleDb.OleDbParameter
                        oParams(0) = New System.Data.OleDb.OleDbParameter("@Handler", ComponentLogon.LogonHandler.sHandler)
                        oParams(1) = New System.Data.OleDb.OleDbParameter("@GroupName", "AML Approval")
                        dt = myKHData.FillDataTable("[dbo].[ky_NETSPHandlerIsAuthorisedToControlGroup]", oParams, True)
                        ' Compares the first row's IsAuthorised column with 1. No rows, a missing
                        ' column or any database error lands in the empty Catch with bIsAuthorised
                        ' still False, and that denial is cached as 2 until the process restarts.
                        If dt.Rows(0)("IsAuthorised") = 1 Then
                            bIsAuthorised = True
                        Else
                            bIsAuthorised = False
                        End If
                        dt.Dispose()
                        myKHData.Dispose()
                        myKHData = Nothing
                    Catch
                    End Try
                End If
                If bIsAuthorised = True Then
                    mnCanDoAML = 1
                Else
                    mnCanDoAML = 2
                End If
            End If
            If mnCanDoAML = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Setup New Case"
    Private Shared mnCanDoNewCase As Integer = 0

    ''' <summary>
    ''' Is this Handler able to setup a new Case
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CanDoNewCase As Boolean
        Get
            ' Same scheme as CanDoAML, but checks the "Setup New Case" group and caches 1 or 2 in
            ' mnCanDoNewCase, including a denial caused by a failed query.
            If mnCanDoNewCase = 0 Then
                Dim bIsAuthorised As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = False Then
                    bIsAuthorised = True
                Else
                    Try
                        Dim dt As DataTable
                        Dim myKHData As New EvlavelData.KHData
                        Dim oParams(1) As System.Data.OleDb.OleDbParameter
                        oParams(0) = New System.Data.OleDb.OleDbParameter("@Handler", ComponentLogon.LogonHandler.sHandler)
                        oParams(1) = New System.Data.OleDb.OleDbParameter("@GroupName", "Setup New Case")
                        dt = myKHData.FillDataTable("[dbo].[ky_NETSPHandlerIsAuthorisedToControlGroup]", oParams, True)
                        If dt.Rows(0)("IsAuthorised") = 1 Then
                            bIsAuthorised = True
                        Else
                            bIsAuthorised = False
                        End If
                        dt.Dispose()
                        myKHData.Dispose()
                        myKHData = Nothing
                    Catch
                    End Try
                End If
                If bIsAuthorised = True Then
                    mnCanDoNewCase = 1
                Else
                    mnCanDoNewCase = 2
                End If
            End If
            If mnCanDoNewCase = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#End Region

#Region "Can Use Document Folders"
    ' Document Folders ...
    ' -- 0     = not yet initialised for this Instance
    ' -- 1     = Available
    ' -- 2     = Not Available
    Public Shared ReadOnly Property UseDocFolders As Object
        Get
            ' Typed As Object, so callers receive a boxed Boolean. It uses the same 0/1/2 cache as
            ' CanDoAML, filled from the UseDocFolders row returned by ky_NETGetSettings.
            If mnUseDocFolders = 1 Then
                Return True
            ElseIf mnUseDocFolders = 2 Then
                Return False
            Else
                Dim myKHData As EvlavelData.KHData = Nothing
                Try
                    Dim dt As DataTable
                    myKHData = New EvlavelData.KHData
                    Dim oParams(0) As System.Data.OleDb.OleDbParameter
                    oParams(0) = New System.Data.OleDb.OleDbParameter("@keyname", "UseDocFolders")
                    dt = myKHData.FillDataTable("[dbo].[ky_NETGetSettings]", oParams, True)
                    ' Only a KeyValue equal to "True" enables folders. Any other value, an empty
                    ' result or an exception caches 2, which keeps folders off until restart.
                    If dt.Rows(0)("KeyValue") = "True" Then
                        mnUseDocFolders = 1
                        dt.Dispose()
                        Return True
                    End If
                    dt.Dispose()
                    dt = Nothing
                    mnUseDocFolders = 2
                    Return False
                Catch
                    mnUseDocFolders = 2
                    Return False
                Finally
                    If myKHData IsNot Nothing Then myKHData.Dispose()
                End Try
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DocFolderDefaultRootName As String
        Get
            ' A successful lookup is cached, including the "Documents" default for a blank value.
            ' A failed lookup returns "Documents" without caching it, so the next read queries
            ' again.
            If String.IsNullOrEmpty(msDocFolderDefaultRootName) = False Then
                Return msDocFolderDefaultRootName
            Else
                Dim myKHData As EvlavelData.KHData = Nothing
                Try
                    Dim dt As DataTable
                    myKHData = New EvlavelData.KHData
                    Dim oParams(0) As System.Data.OleDb.OleDbParameter
                    oParams(0) = New System.Data.OleDb.OleDbParameter("@keyname", "DocFolderDefaultRootName")
                    dt = myKHData.FillDataTable("[dbo].[ky_NETGetSettings]", oParams, True)
                    ' ToString followed by Trim means a DBNull or whitespace-only value counts as
                    ' blank.
                    Dim sKeyValue As String = dt.Rows(0)("KeyValue").ToString.Trim
                    If String.IsNullOrEmpty(sKeyValue) = True Then
                        msDocFolderDefaultRootName = "Documents"
                    Else
                        msDocFolderDefaultRootName = sKeyValue
                    End If
                    dt.Dispose()
                    Return msDocFolderDefaultRootName
                Catch
                    Return "Documents"
                Finally
                    If myKHData IsNot Nothing Then myKHData.Dispose()
                End Try
            End If
        End Get
    End Property
#End Region

#Region "Temp File Spaces"
    Public Shared Function GetMyAppName() As String
        Dim oProcess As Global.System.Diagnostics.Process = Global.System.Diagnostics.Process.GetCurrentProcess()
        ' Example: domain CORP, machine PC01 and session 2 give "KHDesktop_CORP-PC01_2", so two
        ' sessions on the same machine get different names.
        Return "KHDesktop_" + CKName() + "_" + oProcess.SessionId.ToString()
    End Function

    ''' <summary>
    ''' The name is cut at the first dot, so a process named "App.vshost" yields "App". This name is
    ''' a folder level in EvlavelTempFolderPath and EvlavelAppPath.
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim sEXE As String = Global.System.Diagnostics.Process.GetCurrentProcess().ProcessName
        Dim i As Integer = sEXE.IndexOf(".")
        If i > -1 Then sEXE = sEXE.Substring(0, i)
        Return sEXE
    End Function

    Public Shared Function CKName() As String
        ' Joins the user's domain and the machine name with a hyphen, for example "CORP-PC01".
        Return Environment.UserDomainName + "-" + Environment.MachineName
    End Function

    ''' <summary>
    ''' Builds and caches %LOCALAPPDATA%\Evlavel\&lt;run name&gt;\Temp, falling back to the system
    ''' temp path as the root. Each level is created if missing. On failure it returns "" and caches
    ''' nothing, so the next call tries again.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath As String
        Get
            If String.IsNullOrEmpty(msEvlavelTempFolderPath) = False Then
                Return msEvlavelTempFolderPath
            End If
            Dim sTempRoot As String = ""
            Try
                ' LocalApplicationData is preferred. The system temp path is used only if that
                ' comes back empty or cannot be read.
                sTempRoot = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
            End Try
            If sTempRoot = "" Then
                Try
                    sTempRoot = System.IO.Path.GetTempPath
                Catch ex As Exception
                End Try
            End If
            Dim bfolderExists As Boolean = False
            If sTempRoot = "" Then
                Return ""
            End If
            Try
                ' Drops one trailing backslash so the levels below can be joined with a single
                ' "\".
                If Right(sTempRoot, 1) = "\" Then sTempRoot = sTempRoot.Substring(0, sTempRoot.Length - 1)
            Catch ex As Exception
            End Try
            Try
                ' The root itself is never created. If it does not exist, the property gives up
                ' and returns "".
                bfolderExists = KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot)
            Catch ex As Exception
            End Try
            If bfolderExists = False Then
                Return ""
            End If
            sTempRoot = sTempRoot + "\" + "Evlavel"
            Try
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot) = False Then KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sTempRoot)
            Catch ex As Exception
                Return ""
            End Try
            ' Each level is created in turn, so a failure creating Evlavel, the run-name folder or
            ' Temp returns "" and leaves the cache empty.
            sTempRoot = sTempRoot + "\" + GetMyRunName()
            Try
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot) = False Then KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sTempRoot)
            Catch ex As Exception
                Return ""
            End Try
            sTempRoot = sTempRoot + "\" + "Temp"
            Try
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot) = False Then KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sTempRoot)
            Catch ex As Exception
                Return ""
            End Try
            ' Because the path is cached only here, a later read never rechecks that the folder
            ' still exists.
            msEvlavelTempFolderPath = sTempRoot
            Return sTempRoot
        End Get
    End Property

    ''' <summary>
    ''' Works like EvlavelTempFolderPath but under roaming AppData and without the Temp level, for
    ''' example ...\AppData\Roaming\Evlavel\&lt;run name&gt;.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelAppPath As String
        Get
            If String.IsNullOrEmpty(msEvlavelAppPath) = False Then
                Return msEvlavelAppPath
            End If
            Dim sTempRoot As String = ""
            Try
                ' Follows the same steps as EvlavelTempFolderPath, but starts from roaming
                ' ApplicationData and stops at the run-name level.
                sTempRoot = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
            End Try
            If sTempRoot = "" Then
                Try
                    sTempRoot = System.IO.Path.GetTempPath
                Catch ex As Exception
                End Try
            End If
            Dim bfolderExists As Boolean = False
            If sTempRoot = "" Then
                Return ""
            End If
            Try
                If Right(sTempRoot, 1) = "\" Then sTempRoot = sTempRoot.Substring(0, sTempRoot.Length - 1)
            Catch ex As Exception
            End Try
            Try
                bfolderExists = KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot)
            Catch ex As Exception
            End Try
            If bfolderExists = False Then
                Return ""
            End If
            sTempRoot = sTempRoot + "\" + "Evlavel"
            Try
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot) = False Then KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sTempRoot)
            Catch ex As Exception
                Return ""
            End Try
            sTempRoot = sTempRoot + "\" + GetMyRunName()
            Try
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sTempRoot) = False Then KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sTempRoot)
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelAppPath = sTempRoot
            Return sTempRoot
        End Get
    End Property

    ''' <summary>
    ''' Returns a new, empty, uniquely named folder under EvlavelTempFolderPath, or "" if it cannot
    ''' be created. bClear first deletes every existing subfolder of the temp root, including ones
    ''' other parts of the app may still be using.
    ''' </summary>
    Public Shared Function CreateATempFolder(bClear As Boolean) As String
        ' When EvlavelTempFolderPath cannot be built it returns "", and sRoot is then empty.
        Dim sRoot As String = EvlavelTempFolderPath
        Dim sFolderName As String
        ' before we add new folders, sort out IF we are on the network
        ' and clean up the temps on the roaming instance
        Dim sRoaming As String = sRoot
        ' Example: sRoot C:\Users\x\AppData\Local\Evlavel\App\Temp yields
        ' C:\Users\x\AppData\Roaming\Evlavel\App\Temp, and the matched seven characters keep their
        ' original case. Every subfolder there is deleted on each call whether or not bClear is
        ' set, and any failure listing or deleting is ignored.
        If sRoaming.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            Dim sReplace As String = sRoaming.Substring(sRoaming.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            sRoaming = sRoaming.Replace(sReplace, "\Roaming\")
            ' session hasan entry in the roaming folder of the User space
            ' therefore we much get rid of the WHOLE structure and try and reset the whole thing ..
            Try
                For Each sFolderName In KHNetworkSecurity.NetworkSecurity.DirectoryGetDirectories(sRoaming)
                    Try
                        KHNetworkSecurity.NetworkSecurity.DirectoryDelete(sFolderName, True)
                    Catch
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
        ' clear down the current area
        If bClear = True Then
            Try
                ' Each subfolder is deleted recursively on its own, so one locked folder does not
                ' stop the rest. Loose files in the root are kept.
                For Each sFolderName In KHNetworkSecurity.NetworkSecurity.DirectoryGetDirectories(sRoot)
                    Try
                        KHNetworkSecurity.NetworkSecurity.DirectoryDelete(sFolderName, True)
                    Catch
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
        ' A Guid in default format with its hyphens removed is 32 hex characters, so a clash with
        ' an existing folder is practically impossible.
        sFolderName = sRoot + "\" + System.Guid.NewGuid.ToString.Replace("-", "")
        Try
            KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sFolderName)
        Catch ex As Exception
            Return ""
        End Try
        Return sFolderName
    End Function

    ''' <summary>
    ''' Puts sPath at the front of this process's PATH, moving it there if it is already present, so
    ''' it is searched first by this process and by any child it starts later. Other processes and
    ''' the saved environment are not changed. Empty input does nothing, and all errors are
    ''' swallowed.
    ''' </summary>
    Friend Shared Sub AddPathToEnvPath(ByVal sPath As String)
        Dim sPathV As String
        Dim nPos As Integer
        Dim nNextPos As Integer
        Dim sFirstPart As String
        Dim sLastPart As String = ""

        Try
            If sPath = "" Then Exit Sub
            sPathV = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
            ' A trailing ";" lets the last entry be matched as "path;" like any other entry.
            sPathV = sPathV + ";"
            ' Case-insensitive search for the first occurrence of the path plus ";". Example: PATH
            ' "C:\A;C:\B" with sPath "C:\B" gives nPos 5, nNextPos 9, first part "C:\A;" and last
            ' part "", so the new PATH is "C:\B;C:\A;".
            nPos = sPathV.ToLower.IndexOf((sPath + ";").ToLower)
            If nPos > -1 Then
                nNextPos = sPathV.IndexOf(";", nPos)
                sFirstPart = sPathV.Substring(0, nPos)
                Try
                    ' When the match is the final entry, nNextPos + 1 equals the string length and
                    ' Substring returns "".
                    sLastPart = sPathV.Substring(nNextPos + 1)
                Catch ex As Exception
                End Try
            Else
                sFirstPart = sPathV
                sLastPart = ""
            End If

            sPathV = sPath + ";" + sFirstPart + sLastPart

            Environment.SetEnvironmentVariable("PATH", sPathV, EnvironmentVariableTarget.Process)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Null or empty input becomes "novalue". Each character is kept if it is an ASCII letter or
    ''' digit or one of the listed symbols, and is otherwise replaced with "_", so the length never
    ''' changes. With binary string comparison, "Smith &amp; Co." becomes "Smith___Co_".
    ''' </summary>
    Public Shared Function MakeFilePathSafe(sOriginal As String) As String
        ' Only LOWER and UPPER Alpha chars allowed ..
        ' and value of a - z invlude the tilde char so allowing it in would cause problems !!
        ' tilde had to be boxed out separately 
        If String.IsNullOrEmpty(sOriginal) Then sOriginal = "novalue"
        Dim sValid As String = ""
        Dim sLetter As String
        For nIndex As Integer = 0 To sOriginal.Length - 1
            sLetter = sOriginal.Substring(nIndex, 1)
            Select Case True
                Case sLetter >= "a" And sLetter <= "z"
                    sValid = sValid & sLetter
                Case sLetter >= "A" And sLetter <= "Z"
                    sValid = sValid & sLetter
                Case sLetter >= "0" And sLetter <= "9"
                    sValid = sValid & sLetter
                Case sLetter = ","
                    sValid = sValid & sLetter
                Case sLetter = "_"
                    sValid = sValid & sLetter
                Case sLetter = "$"
                    sValid = sValid & sLetter
                Case sLetter = "£"
                    sValid = sValid & sLetter
                Case sLetter = "#"
                    sValid = sValid & sLetter
                Case sLetter = "("
                    sValid = sValid & sLetter
                Case sLetter = ")"
                    sValid = sValid & sLetter
                Case sLetter = "-"
                    sValid = sValid & sLetter
                Case sLetter = "+"
                    sValid = sValid & sLetter
                Case sLetter = "!"
                    sValid = sValid & sLetter
                Case sLetter = ";"
                    sValid = sValid & sLetter
                Case sLetter = "~"
                    sValid = sValid & sLetter
                Case Else
                    sValid = sValid + "_"
            End Select
        Next
        Return sValid
    End Function

    ''' <summary>
    ''' Unlike MakeFilePathSafe, it keeps space, dot and @ but replaces the other punctuation. A
    ''' Nothing argument throws on Length. Example: "a/b:c.pdf" becomes "a_b_c.pdf", with the length
    ''' preserved.
    ''' </summary>
    Public Shared Function MakeFilePathEvenSafer(sOrg As String) As String
        Dim sNew As String = ""
        Dim nLen As Integer = sOrg.Length
        Dim sLetter As String
        For nIndex As Integer = 1 To nLen
            sLetter = sOrg.Substring(nIndex - 1, 1)
            Select Case True
                Case sLetter >= "a" And sLetter <= "z"
                    sNew += sLetter
                Case sLetter >= "A" And sLetter <= "Z"
                    sNew += sLetter
                Case sLetter >= "0" And sLetter <= "9"
                    sNew += sLetter
                Case sLetter = "#"
                    sNew += sLetter
                Case sLetter = "$"
                    sNew += sLetter
                Case sLetter = "@"
                    sNew += sLetter
                Case sLetter = " "
                    sNew += sLetter
                Case sLetter = "."
                    sNew += sLetter
                Case Else
                    sNew += "_"
            End Select
        Next
        Return sNew
    End Function

    ''' <summary>
    ''' Drops, rather than replaces, anything outside ASCII letters and digits, so "First Name!"
    ''' becomes "FirstName". Input made only of symbols gives "", because the "novalue" default
    ''' applies only to null or empty input.
    ''' </summary>
    Public Shared Function MakeFieldNameValid(ByVal sOriginal As String) As String
        ' Only LOWER and UPPER Alpha chars allowed ..
        If String.IsNullOrEmpty(sOriginal) Then sOriginal = "novalue"
        Dim sValid As String = ""
        Dim sLetter As String
        For nIndex As Integer = 0 To sOriginal.Length - 1
            sLetter = sOriginal.Substring(nIndex, 1)
            Select Case True
                Case sLetter >= "a" And sLetter <= "z"
                    sValid = sValid & sLetter
                Case sLetter >= "A" And sLetter <= "Z"
                    sValid = sValid & sLetter
                Case sLetter >= "0" And sLetter <= "9"
                    sValid = sValid & sLetter
            End Select
        Next
        Return sValid
    End Function

#End Region

#Region "Handle Security Hashing"
    ''' <summary>
    ''' Computes an HMAC-SHA512 of StringToHash, keyed by sPrefix followed by CK, and returns the
    ''' 64-byte result as 88 Base64 characters ending in "==". The same inputs and CK always give
    ''' the same text, so results can be compared as strings.
    ''' </summary>
    Public Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String) As String
        Dim encoding As System.Text.UTF32Encoding
        Dim key As Byte()
        Dim StringAsBytes As Byte()
        Dim Crypto As System.Security.Cryptography.HMACSHA512
        Dim HashedBytes As Byte()
        Dim Output As String

        encoding = New System.Text.UTF32Encoding
        ' UTF-32 uses 4 bytes per character, so both key and message bytes differ from a UTF-8
        ' encoding of the same text. Anything that must reproduce these hashes has to use the same
        ' encoding.
        key = encoding.GetBytes(sPrefix + CK)
        StringAsBytes = encoding.GetBytes(StringToHash)

        Crypto = New System.Security.Cryptography.HMACSHA512(key)
        HashedBytes = Crypto.ComputeHash(StringAsBytes)

        Output = Convert.ToBase64String(HashedBytes)

        Return Output
    End Function
#End Region

#Region "Support Popups"
    Private Shared moPopup As System.Windows.Controls.Primitives.Popup
    Private Shared WithEvents mdtShowPopup As System.Windows.Forms.Timer

    ''' <summary>
    ''' Opening is deferred by 100 ms through a one-shot timer. Only one popup is pending at a time:
    ''' a second call within that window replaces moPopup and restarts the timer, so the earlier
    ''' popup is never opened.
    ''' </summary>
    Public Shared Sub ShowContextPopup(oPopup As System.Windows.Controls.Primitives.Popup)
        moPopup = oPopup
        If mdtShowPopup IsNot Nothing Then mdtShowPopup.Dispose()
        mdtShowPopup = New System.Windows.Forms.Timer()
        mdtShowPopup.Interval = 100
        mdtShowPopup.Enabled = True
    End Sub

    Private Shared Sub mdtShowPopup_Tick(sender As Object, e As EventArgs) Handles mdtShowPopup.Tick
        ' Stops and discards the timer first so the tick runs only once, then opens the popup and
        ' clears the reference. An exception while opening is ignored.
        mdtShowPopup.Enabled = False
        mdtShowPopup.Dispose()
        mdtShowPopup = Nothing
        Try
            If moPopup IsNot Nothing Then
                moPopup.IsOpen = True
            End If
        Catch
        End Try
        moPopup = Nothing
    End Sub
#End Region

#Region "Encode String for HTML"
    ''' <summary>
    ''' Splits search text on spaces while keeping double-quoted phrases whole. Example: foo "bar
    ''' baz" qux gives foo, bar baz and qux. Null or blank input returns Nothing rather than an
    ''' empty list, so callers must check for it.
    ''' </summary>
    Public Shared Function SplitSearchStrings(ByVal sSearchText As String) As List(Of String)
        Dim Answer As List(Of String) = New List(Of String)
        If String.IsNullOrEmpty(sSearchText) = True Then Return Nothing
        If sSearchText.Trim = "" Then Return Nothing
        Dim nStart As Integer = sSearchText.IndexOf("""")
        Dim nEnd As Integer
        Dim sStart As String
        Dim sEnd As String
        Do While nStart > -1
            ' An opening quote with no closing quote ends the loop. That quote is later turned
            ' into a space like the others.
            nEnd = sSearchText.IndexOf("""", nStart + 1)
            If nEnd = -1 Then Exit Do
            ' this entry is a quoted entry with spaces in it- 
            ' let's change the spaces to ***SP*** and process it again
            ' when processing we change ***SP*** to space
            sStart = sSearchText.Substring(0, nStart + 1) + sSearchText.Substring(nStart + 1, nEnd - nStart - 1).Replace(" ", "***SP***")
            sEnd = sSearchText.Substring(nEnd)
            nEnd = sStart.Length
            sSearchText = sStart + sEnd
            nStart = sSearchText.IndexOf("""", nEnd + 1)
        Loop
        sSearchText = sSearchText.Replace("""", " ")
        Dim arrEntries() As String = sSearchText.Split(" ")
        For Each sEntry As String In arrEntries
            sSearchText = sEntry
            ' Empty entries from repeated spaces are skipped. Text that already contained ***SP***
            ' before the call is also turned into spaces here.
            If (String.IsNullOrEmpty(sSearchText) = False) AndAlso (sSearchText.Trim <> "") Then Answer.Add(sSearchText.Replace("***SP***", " "))
        Next
        Return Answer
    End Function

    Public Shared Function HTMLEncode(ByVal sOriginal As String) As String
        Dim sNewText As String = ""
        Dim sEntry As String = ""
        ' change all the line endings to our code first ...
        sOriginal = sOriginal.Replace(vbCrLf, "**newline**")
        sOriginal = sOriginal.Replace(vbCr, "**newline**")
        sOriginal = sOriginal.Replace(vbLf, "**newline**")
        sOriginal = sOriginal.Replace("�", " ")
        ' HTML encode the string
        sOriginal = HttpUtility.HtmlEncode(sOriginal)
        ' change all the line endings to HTML br tags
        sOriginal = sOriginal.Replace("**newline**", "<BR>")
        Return sOriginal
    End Function

#End Region

#Region "Basic Data Formatting and Shortening"

#Region "Currency / Decimals"
    Public Shared Function ConvertToCurrency(ByVal oValue As Object) As String
        ' Nothing, DBNull and any value CDbl cannot convert all give zero. Output uses the current
        ' culture's N2 format, for example 1234.567 gives "1,234.57" under en-US.
        If oValue Is Nothing Then Return 0.ToString("N2")
        If IsDBNull(oValue) Then Return 0.ToString("N2")
        Try
            Return CDbl(oValue).ToString("N2")
        Catch
            Return 0.ToString("N2")
        End Try
    End Function

    Public Shared Function ConvertToDec(ByVal oValue As Object, ByVal nPlaces As Integer) As String
        ' Same as ConvertToCurrency but with nPlaces decimals, for example 3.14159 with 3 places
        ' gives "3.142".
        If oValue Is Nothing Then Return 0.ToString("N" + nPlaces.ToString())
        If IsDBNull(oValue) Then Return 0.ToString("N" + nPlaces.ToString())
        Try
            Return CDbl(oValue).ToString("N" + nPlaces.ToString())
        Catch
            Return 0.ToString("N" + nPlaces.ToString())
        End Try
    End Function
#End Region

#Region "Dates and Times"
    Public Shared Function ConvertToShortDate(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            ' Uses the culture's short date pattern. Strings are parsed by CDate using the current
            ' culture, and unparsable values give "".
            Return CDate(oValue).ToString("d")
        Catch
            Return ""
        End Try
    End Function
    Public Shared Function ConvertToShortTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            ' 24-hour clock, so 14:05:09 gives "14:05", while ConvertToLongTime below adds seconds
            ' to give "14:05:09".
            Return CDate(oValue).ToString("HH:mm")
        Catch
            Return ""
        End Try
    End Function
    Public Shared Function ConvertToLongTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return CDate(oValue).ToString("HH:mm:ss")
        Catch
            Return ""
        End Try
    End Function
#End Region

#Region "Text Shortening"
    Public Shared Function CreateShortenedText(oValue As Object, nLength As Integer) As String
        Dim sAnswer As String
        Try
            If oValue Is Nothing Then
                Return ""
            ElseIf IsDBNull(oValue) Then
                Return ""
            Else
                sAnswer = oValue.ToString
            End If
        Catch
            Return ""
        End Try
        ' Only CRLF pairs become spaces, so a lone CR or LF is kept. Runs of spaces then collapse
        ' to one.
        sAnswer = sAnswer.Trim.Replace(vbCrLf, " ")
        Do While sAnswer.IndexOf("  ") > -1
            sAnswer = sAnswer.Replace("  ", " ")
        Loop
        ' Text is cut only when it is longer than nLength + 20. It is then trimmed back to its
        ' last space if that space is at index nLength or later, so the result can run up to 20
        ' characters past nLength. Example: with nLength 10, 40 characters are cut to 30; a last
        ' space at index 24 gives 24 characters, while a last space at index 5 leaves all 30.
        If sAnswer.Length > nLength + 20 Then
            sAnswer = sAnswer.Substring(0, nLength + 20)
            If sAnswer.LastIndexOf(" ") > nLength - 1 Then
                sAnswer = sAnswer.Substring(0, sAnswer.LastIndexOf(" "))
            End If
        End If
        Return sAnswer
    End Function
#End Region

#End Region

    Public Shared Sub ClearTempSubfolder(sFolderName As String)
        ' GetTempPath ends with a backslash, so the folder name is appended directly, for example
        ' "Scans" gives %TEMP%\Scans. The method does nothing if that folder is missing.
        Dim sRootFolder As String = System.IO.Path.GetTempPath


        If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sRootFolder + sFolderName) = False Then Exit Sub

        Dim oFiles As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateFiles(sRootFolder + sFolderName)
        Dim lstFiles As New List(Of String)

        Dim n As Integer = 0
        ' Entries are copied into a list before anything is deleted, so the deletions do not
        ' disturb the enumeration.
        Do While n < oFiles.Count
            lstFiles.Add(oFiles(n))
            n += 1
        Loop

        n = 0
        Do While n < lstFiles.Count
            Try
                Try
                    ' Resetting attributes to Normal first lets read-only or hidden files be
                    ' deleted. Each file failure is skipped so the remaining files are still
                    ' tried.
                    KHNetworkSecurity.NetworkSecurity.FileSetAttributes(lstFiles(n), IO.FileAttributes.Normal)
                Catch
                End Try
                KHNetworkSecurity.NetworkSecurity.DeleteFileHard(lstFiles(n))


            Catch ex As Exception
            End Try
            n += 1
        Loop

        Dim oDirectories As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateDirectories(sRootFolder + sFolderName)
        Dim lstDirectories As New List(Of String)

        Dim nDir As Integer = 0
        Do While nDir < oDirectories.Count
            lstDirectories.Add(oDirectories(nDir))
            nDir += 1
        Loop

        nDir = 0
        Do While nDir < lstDirectories.Count
            Try
                KHNetworkSecurity.NetworkSecurity.DirectoryDelete(lstDirectories(nDir), True)
            Catch ex As Exception
            End Try
            nDir += 1
        Loop

        Try
            ' Final recursive delete of the folder itself. It fails silently if a locked file or
            ' subfolder is still there.
            KHNetworkSecurity.NetworkSecurity.DirectoryDelete(sRootFolder + sFolderName, True)
        Catch ex As Exception
        End Try

    End Sub

#Region "Colours"
    ''' <summary>
    ''' Picks "black" or "white" text for a background colour given as a colour name or a "#" hex
    ''' code. It compares the perceived brightness sqrt(0.299R² + 0.587G² + 0.114B²) against 167.
    ''' Example: "#FFFF00" scores about 240, giving black, while "#000080" scores about 43, giving
    ''' white. Every answer, including the fallback for bad input, is cached in moColors.
    ''' </summary>
    Public Shared Function GetTextForegroundColour(ByVal value As String) As String
        Dim sColour As String
        Dim sHex As String
        Dim oColor As Color
        Dim r As Decimal
        Dim g As Decimal
        Dim b As Decimal
        Dim L As Decimal

        ' Convert an arbitrary colour value into something we can use (RRGGBB format)

        Try
            sColour = value.ToString
        Catch ex As Exception
            Return "black"
        End Try

        If moColors.ContainsKey(sColour) Then Return moColors.Item(sColour)

        ' Start by determining if the colour text is a name or numbers and convert to RGB
        If sColour.IndexOf("#") = -1 Then
            ' No # sign, so it should be a colour name
            Try
                ' An unknown name does not throw: FromName returns a colour with all components
                ' zero, which scores 0 and so gives "white".
                oColor = Color.FromName(sColour)
            Catch ex As Exception
                moColors.Add(sColour, "black")
                Return "black"
            End Try
        Else
            ' ARGB, RGB, or colour code reference to SolidBrush (INCLUDES ALPHA)
            Try
                sHex = sColour.Substring(1)
                ' Only the last six hex digits are used, so alpha is ignored. For example,
                ' "#80FF0000" uses FF0000, which is red 255 with brightness about 139, giving
                ' white.
                If sHex.Length > 6 Then
                    sHex = sHex.Substring(sHex.Length - 6)
                End If
                oColor = Color.FromArgb(CInt("&H" & sHex))
            Catch ex As Exception
                moColors.Add(sColour, "black")
                Return "black"
            End Try
        End If

        ' Convert its colours to a CanvasColour
        r = CDec(oColor.R)
        g = CDec(oColor.G)
        b = CDec(oColor.B)

        L = CDec(Math.Sqrt((CDbl(0.299 * r * r + 0.587 * g * g + 0.114 * b * b))))

        If L >= 167 Then
            moColors.Add(sColour, "black")
            Return "black"
        Else
            moColors.Add(sColour, "white")
            Return "white"
        End If

    End Function

    ''' <summary>
    ''' Builds a Color from the name when iRGB is -1, and otherwise from the RGB integer with alpha
    ''' forced to 255. Every result, fallbacks included, is cached in mcolFileColours.
    ''' </summary>
    Public Shared Function GetColour(sName As String, iRGB As Integer) As Color
        Dim sKey As String = sName + iRGB.ToString
        If Globals.mcolFileColours.ContainsKey(sKey) = True Then
            Return Globals.mcolFileColours(sKey)
        End If
        Dim colorMe As Color
        Try
            If iRGB = -1 Then
                colorMe = Color.FromName(sName)
                ' A name that FromName does not know gives ARGB 0, which falls through to the
                ' Transparent result below.
                If colorMe.ToArgb() <> 0 Then
                    Globals.mcolFileColours.Add(sKey, colorMe)
                    Return colorMe
                End If
                If sName.ToLower = "black" Then
                    Globals.mcolFileColours.Add(sKey, colorMe)
                    Return colorMe
                End If
                If iRGB = -1 Then
                    colorMe = Color.Transparent
                    Globals.mcolFileColours.Add(sKey, colorMe)
                    Return colorMe
                End If
            End If
            ' Or with &HFF000000 sets the alpha byte to 255 and keeps the low 24 bits as RRGGBB.
            ' For example, iRGB 255 gives opaque R 0, G 0, B 255.
            colorMe = Color.FromArgb((iRGB Or &HFF000000))
            Globals.mcolFileColours.Add(sKey, colorMe)
            Return colorMe
        Catch
            colorMe = Color.Transparent
            Globals.mcolFileColours.Add(sKey, colorMe)
            Return colorMe
        End Try

    End Function

    Public Shared Function GetColourCode(oColor As Color) As String
        Dim sColorCode As String
        ' Alpha is always written as FF, so a semi-transparent colour loses its alpha. For
        ' example, R 255, G 128, B 0 gives "#FFFF8000".
        If oColor.Name = "Transparent" Then
            sColorCode = "Transparent"
        Else
            sColorCode = String.Format("#FF{0:X2}{1:X2}{2:X2}", oColor.R, oColor.G, oColor.B)
        End If

        Return sColorCode
    End Function

#End Region

#Region "Handle DOC FOLDERS"
    ''' <summary>
    ''' Returns Nothing when HKCU\software or its Evlavel subkey cannot be opened or created.
    ''' </summary>
    Public Shared Function GetAdvancedMatterSearchRegistryKey() As Microsoft.Win32.RegistryKey
        ' Unlike GetFrameworkRegistryKey, the software key is only opened here, never created.
        ' Nothing is also returned when the AdvancedMatterSearch subkey cannot be opened or
        ' created. The caller owns any returned key and must Close it.
        Dim rkUserinfo As Microsoft.Win32.RegistryKey = Nothing
        Dim rkSoftware As Microsoft.Win32.RegistryKey = Nothing
        Dim rkEvlavelMS As Microsoft.Win32.RegistryKey = Nothing
        Dim rkAdvancedMatterSearch As Microsoft.Win32.RegistryKey = Nothing

        Try
            rkUserinfo = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            rkUserinfo = Nothing
        End Try
        If rkUserinfo Is Nothing Then
            Return Nothing
        End If

        rkEvlavelMS = Nothing
        Try
            rkEvlavelMS = rkUserinfo.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            rkEvlavelMS = Nothing
        End Try
        If rkEvlavelMS Is Nothing Then
            Try
                rkEvlavelMS = rkUserinfo.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkEvlavelMS = Nothing
            End Try
        End If
        If rkEvlavelMS Is Nothing Then
            Return Nothing
        End If

        rkAdvancedMatterSearch = Nothing
        Try
            rkAdvancedMatterSearch = rkEvlavelMS.OpenSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            rkAdvancedMatterSearch = Nothing
        End Try
        If rkAdvancedMatterSearch Is Nothing Then
            Try
                rkAdvancedMatterSearch = rkEvlavelMS.CreateSubKey("AdvancedMatterSearch", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkAdvancedMatterSearch = Nothing
            End Try
        End If
        Return rkAdvancedMatterSearch
    End Function
#End Region

#Region "Fetch CaseMatter Label"
    Private Shared Function GetDefaultConfigurationSetting(sName As String) As String
        ' Returns an empty string whatever name is passed.
        Return ""
    End Function

    ''' <summary>
    ''' Label caches. Each property below reads its configuration setting on first use, falls back
    ''' to a fixed default when the value is empty or the lookup throws, and caches whichever it
    ''' got, so a setting changed later is not seen until restart.
    ''' </summary>
    Private Shared msCaseMatterLabel As String
    Private Shared msCaseLabel As String
    Private Shared msMatterLabel As String
    Private Shared msClientLabel As String
    Private Shared msContactLabel As String
    Private Shared msPartnerLabel As String
    Private Shared msAssociateLabel As String

    Public Shared ReadOnly Property CaseMatterLabel As String
        Get
            If String.IsNullOrEmpty(msCaseMatterLabel) = False Then
                Return msCaseMatterLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("CaseMatterLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msCaseMatterLabel = "Case/Matter"
            Else
                msCaseMatterLabel = sValue
            End If

            Return msCaseMatterLabel
        End Get
    End Property

    Public Shared ReadOnly Property CaseLabel As String
        Get
            If String.IsNullOrEmpty(msCaseLabel) = False Then
                Return msCaseLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("CaseLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msCaseLabel = "Case"
            Else
                msCaseLabel = sValue
            End If

            Return msCaseLabel
        End Get
    End Property

    Public Shared ReadOnly Property MatterLabel As String
        Get
            If String.IsNullOrEmpty(msMatterLabel) = False Then
                Return msMatterLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("MatterLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msMatterLabel = "Matter"
            Else
                msMatterLabel = sValue
            End If

            Return msMatterLabel
        End Get
    End Property

    Public Shared ReadOnly Property ClientLabel As String
        Get
            If String.IsNullOrEmpty(msClientLabel) = False Then
                Return msClientLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("ClientLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msClientLabel = "Client"
            Else
                msClientLabel = sValue
            End If

            Return msClientLabel
        End Get
    End Property

    Public Shared ReadOnly Property ContactLabel As String
        Get
            If String.IsNullOrEmpty(msContactLabel) = False Then
                Return msContactLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("ContactLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msContactLabel = "Contact"
            Else
                msContactLabel = sValue
            End If

            Return msContactLabel
        End Get
    End Property

    Public Shared ReadOnly Property PartnerLabel As String
        Get
            If String.IsNullOrEmpty(msPartnerLabel) = False Then
                Return msPartnerLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("PartnerLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msPartnerLabel = "Partner"
            Else
                msPartnerLabel = sValue
            End If

            Return msPartnerLabel
        End Get
    End Property

    Public Shared ReadOnly Property AssociateLabel As String
        Get
            If String.IsNullOrEmpty(msAssociateLabel) = False Then
                Return msAssociateLabel
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AssociateLabel")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) = True Then
                msAssociateLabel = "Associate"
            Else
                msAssociateLabel = sValue
            End If

            Return msAssociateLabel
        End Get
    End Property

#End Region

#Region "Convert to PDF"
    ''' <summary>
    ''' Converts a file to PDF through the Office application chosen by strExtension, whose cases
    ''' are listed in upper case without the dot. The source is first copied, overwriting, into
    ''' sTempFolder and the copy is used, so the PDF lands beside it. If the copy fails, the
    ''' original path is used and the PDF is written beside the original. Returns the PDF path, ""
    ''' on failure or a too-old Office version, and the working path unchanged for unhandled
    ''' extensions.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, sTempFolder As String, strExtension As String, bIncludeTrackChanges As Boolean) As String
        Dim sFilename As String = ""
        If Not strOriginalFileDoc = "" Then
            Try
                ' Takes the text after the last backslash; a path without a backslash gives
                ' LastIndexOf -1 and so the whole string.
                sFilename = strOriginalFileDoc.Substring(strOriginalFileDoc.LastIndexOf("\") + 1)
            Catch ex As Exception
                sFilename = strOriginalFileDoc
            End Try
            Try
                KHNetworkSecurity.NetworkSecurity.FileCopy(strOriginalFileDoc, sTempFolder + "\" + sFilename, True)
                strOriginalFileDoc = sTempFolder + "\" + sFilename
            Catch ex As Exception
            End Try
        End If
        Select Case strExtension
            Case "MSG"
                Dim oWordApp As Word.Application = Nothing
                Dim oOutlookApp As Outlook.Application = Nothing
                Try
                    oOutlookApp = New Outlook.Application
                    Dim omailItem As Outlook._MailItem = oOutlookApp.Session.OpenSharedItem(strOriginalFileDoc)
                    ' Outlook saves the message as RTF beside it, for example x.msg.RTF, which
                    ' Word then exports. The PDF name cuts the working path at its last dot, so
                    ' x.msg gives x.PDF.
                    omailItem.SaveAs(strOriginalFileDoc + ".RTF", Outlook.OlSaveAsType.olRTF)
                    omailItem.Close(Outlook.OlInspectorClose.olDiscard)
                    Try
                    Catch ex As Exception
                    End Try
                    Try
                        oOutlookApp.Quit()
                    Catch
                    End Try
                    oWordApp = New Word.Application
                    Dim nVersion As Integer = 0
                    Try
                        Dim sVersionNumb As String = oWordApp.Version.Trim
                        ' The major version is the text before the first dot of Word's Version, so
                        ' "16.0" gives 16. An unparsable version leaves 0, and the conversion is
                        ' refused below.
                        nVersion = CInt(sVersionNumb.Substring(0, sVersionNumb.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    If nVersion < 12 Then
                        oWordApp.Quit(0)
                        Try
                            oWordApp = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If
                    ' With track changes, the export includes markup (wdExportDocumentWithMarkup);
                    ' otherwise it includes only the document content.
                    If (bIncludeTrackChanges = True) Then
                        Dim doc As Word.Document = oWordApp.Documents.Open(strOriginalFileDoc + ".RTF")
                        doc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1, Word.WdExportItem.wdExportDocumentWithMarkup, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    Else
                        Dim doc As Word.Document = oWordApp.Documents.Open(strOriginalFileDoc + ".RTF")
                        doc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1, Word.WdExportItem.wdExportDocumentContent, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    End If
                    ' Quit(0) closes Word without saving changes, which also discards the opened
                    ' document.
                    oWordApp.Quit(0)
                    Try
                        oWordApp = Nothing
                    Catch ex As Exception
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        ' Success is judged only by the PDF existing afterwards at the derived
                        ' path.
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF")
                    Catch
                        Return ""
                    End Try
                    If bFileExists = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If oOutlookApp IsNot Nothing Then oOutlookApp.Quit()
                        oOutlookApp = Nothing
                    Catch
                    End Try
                    Try
                        If oWordApp IsNot Nothing Then oWordApp.Quit(0)
                        oWordApp = Nothing
                    Catch
                    End Try
                    Return ""
                End Try


            ' Same Word steps as the MSG case, but the working file is opened directly.
            Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML", "ODT", "MHT", "MHTML"
                Dim oWordApp As Word.Application = Nothing
                Try
                    oWordApp = New Word.Application
                    Dim nVersion As Integer = 0
                    Try
                        Dim sVersionNumb As String = oWordApp.Version.Trim
                        nVersion = CInt(sVersionNumb.Substring(0, sVersionNumb.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    If nVersion < 12 Then
                        oWordApp.Quit(0)
                        Try
                            oWordApp = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If
                    If (bIncludeTrackChanges = True) Then
                        Dim doc As Word.Document = oWordApp.Documents.Open(strOriginalFileDoc)
                        doc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1, Word.WdExportItem.wdExportDocumentWithMarkup, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    Else
                        Dim doc As Word.Document = oWordApp.Documents.Open(strOriginalFileDoc)
                        doc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", Word.WdExportFormat.wdExportFormatPDF, False, Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument, 1, 1, Word.WdExportItem.wdExportDocumentContent, False, True, Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
                    End If
                    oWordApp.Quit(0)
                    Try
                        oWordApp = Nothing
                    Catch ex As Exception
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF")
                    Catch
                        Return ""
                    End Try
                    If bFileExists = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If oWordApp IsNot Nothing Then oWordApp.Quit(0)
                        oWordApp = Nothing
                    Catch
                    End Try
                    Return ""
                End Try


            Case "PPT", "PPTX"
                Dim appPP As PowerPoint._Application = Nothing
                Dim presPP As PowerPoint._Presentation = Nothing
                Try
                    appPP = New PowerPoint.Application
                    System.Windows.Forms.Application.DoEvents()
                    Dim nVersion As Integer = 0
                    Try
                        Dim sVersionNumb As String = appPP.Version.Trim
                        nVersion = CInt(sVersionNumb.Substring(0, sVersionNumb.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    ' PowerPoint needs a major version of at least 14 here, compared with 12 for
                    ' Word.
                    If nVersion < 14 Then
                        Try
                            If Not appPP Is Nothing Then appPP.Quit()
                            appPP = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If
                    presPP = appPP.Presentations.Open(strOriginalFileDoc, , , Microsoft.Office.Core.MsoTriState.msoTrue)
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        ' An export error is shown in a message box and then ignored, so the
                        ' result still depends on the PDF existence check below.
                        presPP.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint)
                    Catch ex As Exception
                        MsgBox("damn you powerpoint " + ex.ToString + " - " + ex.Message)
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    ' Messages are pumped and the thread sleeps 500 ms after the export and again
                    ' after quitting, before the output is checked.
                    System.Threading.Thread.Sleep(500)
                    Try
                        presPP.Close()
                    Catch
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        appPP.Quit()
                    Catch
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(500)
                Catch ex As Exception
                    Try
                        presPP = Nothing
                    Catch
                    End Try
                    Try
                        If Not appPP Is Nothing Then
                            Try
                                appPP.Quit()
                            Catch
                            End Try
                        End If
                        appPP = Nothing
                    Catch
                    End Try
                    Return ""
                End Try
                ' After the normal path, Quit is called again with any error ignored, and then the
                ' existence check decides the result.
                Try
                    presPP = Nothing
                Catch
                End Try
                Try
                    If Not appPP Is Nothing Then
                        Try
                            appPP.Quit()
                        Catch
                        End Try
                    End If
                    appPP = Nothing
                Catch
                End Try
                Dim bFileExists As Boolean = False
                Try
                    bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF")
                Catch
                    Return ""
                End Try
                If bFileExists = True Then
                    Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF"
                Else
                    Return ""
                End If
            Case "XLS", "XLSX", "CSV", "ODC", "ODS"
                Dim appXL As Excel.Application = Nothing
                Dim wbXL As Excel._Workbook = Nothing
                Try
                    ' Excel has no version check. The workbook is closed unsaved and Excel quits
                    ' before the output is checked.
                    appXL = New Excel.Application
                    wbXL = appXL.Workbooks.Open(strOriginalFileDoc)
                    wbXL.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF", 0)
                    wbXL.Close(False)
                    appXL.Quit()
                    Try
                    Catch
                    End Try
                    Try
                    Catch
                    End Try
                    Dim bFileExists As Boolean = False
                    Try
                        bFileExists = KHNetworkSecurity.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF")
                    Catch
                        Return ""
                    End Try
                    If bFileExists = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) + ".PDF"
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Try
                        If wbXL IsNot Nothing Then wbXL.Close(False)
                    Catch
                    End Try
                    Try
                        If appXL IsNot Nothing Then appXL.Quit()
                    Catch
                    End Try

                    Return ""
                End Try
            Case Else
                ' Unhandled extensions return the working path itself, so callers get a non-empty
                ' result that is not a PDF.
                Return strOriginalFileDoc
        End Select
    End Function
#End Region

#Region "Settings in Azure ..."
    Public Shared Property UseAzureBlobStorage As Boolean
        Get
            ' The cache is set to 2 before the lookup, so a failed read means False, and only the
            ' exact text "True" gives 1. Every read, cached or not, also pushes AccountName and
            ' AccountKey into KHAzureFunctions.AzureFunctions, which loads and decrypts them on
            ' first use.
            If mnUseAzureBlobStorage = 0 Then
                mnUseAzureBlobStorage = 2
                Dim sValue As String = String.Empty
                Try
                    sValue = KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage")
                Catch
                    sValue = "False"
                End Try
                If sValue = "True" Then
                    mnUseAzureBlobStorage = 1
                End If
            End If
            Try
                KHAzureFunctions.AzureFunctions.AccountName = AzureBlobStorageAccountName
            Catch
            End Try
            Try
                KHAzureFunctions.AzureFunctions.AccountKey = AzureBlobStorageAccountKey
            Catch
            End Try
            If mnUseAzureBlobStorage = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                ' The setter writes the setting and updates the cache directly, so the next get
                ' does not read the setting again.
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "True")
                mnUseAzureBlobStorage = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "False")
                mnUseAzureBlobStorage = 2
            End If
        End Set
    End Property

    Public Shared Property AzureBlobStorageAccountName As String
        Get
            ' Nothing marks a value not yet read. A failed or empty read caches String.Empty,
            ' which is not Nothing, so it is not retried until restart.
            If msAzureBlobStorageAccountName Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName")
                    If String.IsNullOrEmpty(sValue) = False Then
                        sValue = Encryption.Decrypt(sValue)
                    End If
                Catch
                    sValue = String.Empty
                End Try
                If String.IsNullOrEmpty(sValue) = True Then
                    sValue = String.Empty
                End If
                msAzureBlobStorageAccountName = sValue
            End If
            Return msAzureBlobStorageAccountName
        End Get
        Set(value As String)
            ' The plain value is cached, and only the encrypted form is stored.
            msAzureBlobStorageAccountName = value
            value = Encryption.Encrypt(value)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountName", value)
        End Set
    End Property

    Public Shared Property AzureBlobStorageAccountKey As String
        Get
            ' The key is stored as one encrypted string split over AzureBlobStorageAccountKey0 to
            ' AzureBlobStorageAccountKey(N-1), with N kept under AzureBlobStorageAccountKeyCOUNT.
            ' A missing or non-numeric count, a count of 0 or any empty chunk caches String.Empty.
            ' Otherwise the chunks are joined in order and then decrypted.
            If msAzureBlobStorageAccountKey Is Nothing Then
                Dim sValue1 As String = String.Empty
                Dim nCount As Integer = 0
                Try
                    nCount = CInt(KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT"))
                Catch
                    msAzureBlobStorageAccountKey = String.Empty
                    Return msAzureBlobStorageAccountKey
                End Try
                If nCount = 0 Then
                    msAzureBlobStorageAccountKey = String.Empty
                    Return msAzureBlobStorageAccountKey
                End If
                Try
                    For nIndex As Integer = 0 To nCount - 1
                        Dim sValue As String = String.Empty
                        Try
                            sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey" + nIndex.ToString)
                        Catch
                            msAzureBlobStorageAccountKey = String.Empty
                            Return msAzureBlobStorageAccountKey
                        End Try
                        If String.IsNullOrEmpty(sValue) = True Then
                            msAzureBlobStorageAccountKey = String.Empty
                            Return msAzureBlobStorageAccountKey
                        End If
                        sValue1 += sValue
                    Next
                    If String.IsNullOrEmpty(sValue1) = False Then
                        sValue1 = Encryption.Decrypt(sValue1)
                    End If
                Catch
                    sValue1 = String.Empty
                End Try
                If String.IsNullOrEmpty(sValue1) = True Then
                    sValue1 = String.Empty
                End If
                msAzureBlobStorageAccountKey = sValue1
            End If
            Return msAzureBlobStorageAccountKey
        End Get
        Set(value As String)
            msAzureBlobStorageAccountKey = value
            value = Encryption.Encrypt(value)
            Dim oStrings As New List(Of String)
            ' Splits the encrypted text into 100-character chunks. For example, 250 characters
            ' give 100, 100 and 50 with COUNT 3, exactly 200 give two chunks with no empty third,
            ' and an empty string gives COUNT 0. Chunk settings beyond a new, smaller count are
            ' left in place but ignored by the getter.
            Do Until Len(value) <= 100
                oStrings.Add(value.Substring(0, 100))
                value = value.Substring(100)
            Loop
            If String.IsNullOrEmpty(value) = False Then
                oStrings.Add(value)
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT", oStrings.Count.ToString)
            Dim nCount As Integer = 0
            Dim nLimit As Integer = oStrings.Count
            Do While nCount < oStrings.Count
                KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKey" + nCount.ToString, oStrings(nCount))
                nCount += 1
            Loop
        End Set
    End Property

    Public Shared Property AzureBlobStorageClientFolder As String
        Get
            ' An empty or unreadable setting caches the default "clientdocuments". The setter
            ' stores the value as given and caches it.
            If msAzureBlobStorageClientFolder Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder")
                Catch
                    sValue = "clientdocuments"
                End Try
                If String.IsNullOrEmpty(sValue) = True Then
                    sValue = "clientdocuments"
                End If
                msAzureBlobStorageClientFolder = sValue
            End If
            Return msAzureBlobStorageClientFolder
        End Get
        Set(value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientFolder", value)
            msAzureBlobStorageClientFolder = value
        End Set
    End Property

    Public Shared Property AzureBlobStorageTemplatesFolder As String
        Get
            ' Same pattern as AzureBlobStorageClientFolder, with "templates" as the default.
            If msAzureBlobStorageTemplatesFolder Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder")
                Catch
                    sValue = "templates"
                End Try
                If String.IsNullOrEmpty(sValue) = True Then
                    sValue = "templates"
                End If
                msAzureBlobStorageTemplatesFolder = sValue
            End If
            Return msAzureBlobStorageTemplatesFolder
        End Get
        Set(value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageTemplatesFolder", value)
            msAzureBlobStorageTemplatesFolder = value
        End Set
    End Property

#End Region


End Class
