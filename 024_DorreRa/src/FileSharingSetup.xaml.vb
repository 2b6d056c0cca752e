' Provides a dialog for adding a file-share server record or editing an existing one. The
' constructor fills the server-type and server combo boxes, and ProcessSelectedItem copies the
' selected record (or blank defaults) into the fields. btnOK_Click validates the input, builds a
' disconnected test share, applies credentials and proxy settings, and logs in. It then finds the
' root folder by name and saves a FileShareRootFolder. mbNewShare and mbServerChanged are shared
' between the loading code, the change handlers and OK. Each failed OK step kills the test share
' and sets mbFouled, so a later Cancel hard-resets the global share and logon state.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media.PixelFormats
Imports System.Net
Imports KHCommonControls
Imports KHSkins
Imports KHFileShare
Imports KHFileShare.ReturnCodes

Partial Public Class FileSharingSetupWindow
    Implements IDialog

    ''' <summary>
    ''' Backing fields for the read-only ServerName, ServerHost, ServerType, UserName and Password
    ''' properties further down.
    ''' </summary>
    Private msServerName As String = String.Empty
    Private msServerHost As String = String.Empty
    Private mnServerType As Integer = 0
    Private msUserName As String = String.Empty
    Private msPassword As String = String.Empty

    ''' <summary>
    ''' True when no existing server is selected. OK then creates a new FileShareRootFolder and
    ''' rejects any existing server name, instead of allowing the selected record's own name.
    ''' </summary>
    Private mbNewShare As Boolean = False

    ''' <summary>
    ''' Set by every failed OK attempt. Cancel checks it and hard-resets FileSharingGlobals and
    ''' FENDAREXHandlerLogon, because a failed attempt may have left share or logon state behind.
    ''' </summary>
    Private mbFouled As Boolean = False

    ''' <summary>
    ''' ProcessSelectedItem resets this to False, and the text, password and type change handlers
    ''' then set it. When an existing server is saved, True makes OK ask for confirmation before
    ''' saving.
    ''' </summary>
    Private mbServerChanged As Boolean = False

    ''' <summary>
    ''' Reported to the caller through IDialog. It is True after either cancel path and False after
    ''' HandleAccepted or a successful save.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public ReadOnly Property NewShare As Boolean
        Get
            Return mbNewShare
        End Get
    End Property

    ''' <summary>
    ''' Closes without validating or saving anything. Only btnOK_Click persists a record.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    ''' <summary>
    ''' Does the same reset-and-close as btnCancel_Click, but closes this object directly rather
    ''' than the window that contains it.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

        If mbFouled Then
            FileSharingGlobals.HardReset()
            FENDAREXHandlerLogon.HardReset()
        End If
        Cancelled = True
        Close()
    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    ''' <summary>
    ''' Any configuration value other than "True" checks the box. If that raises Checked,
    ''' cbUsersMustLogin_Checked writes "False" back, so a missing setting becomes an explicit
    ''' "False".
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If SharedProc.GetConfigurationSetting("FileSharingAnonymousAccess") = "True" Then
            cbUsersMustLogin.IsChecked = False
        Else
            cbUsersMustLogin.IsChecked = True
        End If
        ' Runs before the selection handlers are attached, so the first server's selection does
        ' not go through cmServerItems_SelectionChanged. SetDefaultValues calls
        ' ProcessSelectedItem itself instead.
        SetDefaultValues()

        AddHandler cmServerItems.SelectionChanged, AddressOf cmServerItems_SelectionChanged
        AddHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
        Me.dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Loads the server types and the stored root folders, and preselects the dictionary entry
    ''' whose key comes first in enumeration order. With an empty dictionary nothing is selected, so
    ''' ProcessSelectedItem falls into the blank new-share state.
    ''' </summary>
    Private Sub SetDefaultValues()

        Me.cmServerTypes.ItemsSource = FileShareServerType.GetFileShareServerTypes()

        Dim collRootFolders As Dictionary(Of Integer, FileShareRootFolder)
        collRootFolders = FileShareRootFolder.GetFileShareRootFolders(-1)
        Me.cmServerItems.ItemsSource = collRootFolders.Values

        Dim zDefaultRootFolder As FileShareRootFolder = Nothing
        If Not collRootFolders Is Nothing AndAlso collRootFolders.Count > 0 Then
            zDefaultRootFolder = collRootFolders(collRootFolders.Keys(0))
            Me.cmServerItems.SelectedItem = zDefaultRootFolder
        End If
        ProcessSelectedItem()

    End Sub

    ''' <summary>
    ''' Every change handler that writes to mbServerChanged, or that would overwrite the domain, is
    ''' detached first. The programmatic field writes below therefore do not count as user edits.
    ''' They are reattached at ReattachHandlers on every path.
    ''' </summary>
    Private Sub ProcessSelectedItem()

        RemoveHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
        RemoveHandler radProxyDefault.Checked, AddressOf ProxyChecked
        RemoveHandler radProxyNoProxy.Checked, AddressOf ProxyChecked
        RemoveHandler radProxySpecific.Checked, AddressOf ProxyChecked
        RemoveHandler tbClientID.PasswordChanged, AddressOf PasswordChanged
        RemoveHandler tbClientSecret.PasswordChanged, AddressOf PasswordChanged
        RemoveHandler tbRootFolder.TextChanged, AddressOf ServerChanged
        RemoveHandler tbServer.TextChanged, AddressOf ServerChanged
        RemoveHandler tbServerDomain.TextChanged, AddressOf ServerChanged
        RemoveHandler tbServerName.TextChanged, AddressOf ServerChanged
        RemoveHandler tbSiteID.TextChanged, AddressOf ServerChanged

        Dim zSelectedFileSrv As FileShareRootFolder = Nothing
        If Me.cmServerItems.SelectedItem Is Nothing Then
        Else
            zSelectedFileSrv = TryCast(Me.cmServerItems.SelectedItem, FileShareRootFolder)
        End If
        If Not zSelectedFileSrv Is Nothing Then
            ' The root folder is cleared first and is filled only if the live connection can
            ' resolve the record's ServerFolderID.
            tbRootFolder.Text = String.Empty
            tbServerName.Text = zSelectedFileSrv.ServerName
            ' The name is cut to 50 characters and then trimmed. For example, a 55-character name
            ' whose 50th character is a space ends up 49 characters long or shorter.
            If tbServerName.Text.Length > 50 Then
                tbServerName.Text = tbServerName.Text.Substring(0, 50).Trim
            End If
            tbServer.Text = zSelectedFileSrv.ServerHost
            tbServerDomain.Text = zSelectedFileSrv.Domain
            Dim zshare As KHFileShare.FileShare = Nothing
            ' Any exception from the logon check or the lookup is swallowed. zshare then stays
            ' Nothing, and the code takes the default branch below.
            Try
                FileSharingGlobals.CheckFileSharingLogons(CurrentUser.msCurrentHandler, zSelectedFileSrv.ServerDocFolderID, False)
                If KHFileShare.FileShareHandler.FileShares.ContainsKey(zSelectedFileSrv.ServerName) Then
                    zshare = KHFileShare.FileShareHandler.FileShares(zSelectedFileSrv.ServerName)
                End If
            Catch
            End Try
            If Not zshare Is Nothing Then
                If Not zshare.FileShareConnection Is Nothing Then
                    ' The credentials shown come from the live connection, not from the stored
                    ' record.
                    tbUserName.Text = zshare.FileShareConnection.Username
                    tbPassword.Password = zshare.FileShareConnection.Password
                    tbClientID.Password = zshare.FileShareConnection.ClientID
                    tbClientSecret.Password = zshare.FileShareConnection.ClientSecret
                    ' The site ID is overwritten only when the record has one. Otherwise tbSiteID
                    ' keeps whatever it already held.
                    If Not String.IsNullOrEmpty(zSelectedFileSrv.SiteID) Then
                        tbSiteID.Text = zSelectedFileSrv.SiteID
                    End If
                    Try
                        ' A failing GetFolder call is swallowed, which leaves the root folder text
                        ' empty.
                        If Not String.IsNullOrEmpty(zSelectedFileSrv.ServerFolderID) AndAlso Not zshare.FileShareConnection.GetFolder(zSelectedFileSrv.ServerFolderID) Is Nothing Then
                            tbRootFolder.Text = zshare.FileShareConnection.GetFolder(zSelectedFileSrv.ServerFolderID).KHFolderName
                        End If
                    Catch
                    End Try
                End If
            Else 'default stuff
                ' Without a live share, only the server type is selected. Credentials, site ID and
                ' proxy controls keep their previous contents, and the GoTo skips the proxy
                ' section. The loop relies on ItemsSource being a List(Of FileShareServerType).
                For Each oItem As FileShareServerType In TryCast(Me.cmServerTypes.ItemsSource, List(Of FileShareServerType))
                    If oItem.id = zSelectedFileSrv.ServerTypeID Then
                        cmServerTypes.SelectedItem = oItem
                    End If
                Next
                mbNewShare = False
                GoTo ReattachHandlers
            End If
            ' Matches the type by id. If several match, the last one wins. If none match, the
            ' previous type selection stays.
            For Each oItem As FileShareServerType In TryCast(Me.cmServerTypes.ItemsSource, List(Of FileShareServerType))
                If oItem.id = zSelectedFileSrv.ServerTypeID Then
                    cmServerTypes.SelectedItem = oItem
                End If
            Next
            ' ProxyChecked is detached, so the panel visibility is set here directly. Any
            ' ProxyType other than ProxyDont or ProxySpecific is shown as the default proxy.
            Select Case zSelectedFileSrv.ProxyType
                Case KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxyDont
                    radProxyNoProxy.IsChecked = True
                    gProxyValues.Visibility = Visibility.Collapsed
                Case KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxySpecific
                    radProxySpecific.IsChecked = True
                    gProxyValues.Visibility = Visibility.Visible
                    tbProxyServer.Text = zSelectedFileSrv.ProxyServer
                    tbProxyPort.Text = zSelectedFileSrv.ProxyPort.ToString
                Case Else
                    radProxyDefault.IsChecked = True
                    gProxyValues.Visibility = Visibility.Collapsed
            End Select
            mbNewShare = False
        Else
            ' Blank new-share state. The root folder name comes from configuration, and the
            ' fallback "ShareRoot" is written back so later reads get the same name.
            Dim sRootFolder As String = SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
            If String.IsNullOrEmpty(sRootFolder) Then
                sRootFolder = "ShareRoot"
                SharedProc.SetConfigurationSetting("FileSharingRootFolderName", sRootFolder)
            End If
            tbRootFolder.Text = sRootFolder
            tbServerName.Text = String.Empty
            tbServer.Text = String.Empty
            tbServerDomain.Text = String.Empty
            tbUserName.Text = String.Empty
            tbPassword.Password = String.Empty
            tbClientID.Password = String.Empty
            tbClientSecret.Password = String.Empty
            tbSiteID.Text = String.Empty
            cmServerTypes.SelectedItem = Nothing
            mbNewShare = True
            radProxyDefault.IsChecked = True
        End If
' Target of the GoTo from the no-live-share branch. Reattachment must happen on every path, or
' later edits would go unnoticed.
ReattachHandlers:
        AddHandler radProxyDefault.Checked, AddressOf ProxyChecked
        AddHandler radProxyNoProxy.Checked, AddressOf ProxyChecked
        AddHandler radProxySpecific.Checked, AddressOf ProxyChecked
        AddHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
        AddHandler tbClientID.PasswordChanged, AddressOf PasswordChanged
        AddHandler tbClientSecret.PasswordChanged, AddressOf PasswordChanged
        AddHandler tbRootFolder.TextChanged, AddressOf ServerChanged
        AddHandler tbServer.TextChanged, AddressOf ServerChanged
        AddHandler tbServerDomain.TextChanged, AddressOf ServerChanged
        AddHandler tbServerName.TextChanged, AddressOf ServerChanged
        AddHandler tbSiteID.TextChanged, AddressOf ServerChanged

        ' Reset only after loading, so only user edits made after this point mark the server as
        ' changed.
        mbServerChanged = False

    End Sub

    ''' <summary>
    ''' Closes the window that contains this control, via Window.GetWindow, after the same
    ''' conditional hard reset as HandleCancel.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        If mbFouled Then
            FileSharingGlobals.HardReset()
            FENDAREXHandlerLogon.HardReset()
        End If
        Cancelled = True
        Window.GetWindow(Me).Close()
    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order: host, name, type, then name uniqueness. The first
    ''' failure shows a message, sets mbFouled and returns with the dialog still open.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If String.IsNullOrEmpty(Me.tbServer.Text.Trim) Then
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServer"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        ElseIf String.IsNullOrEmpty(Me.tbServerName.Text.Trim) Then
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServerName"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        ElseIf Me.cmServerTypes.SelectedItem Is Nothing Then
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServerType"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub

        Else
            If mbNewShare Then
                ' On a new share, any nonzero result from FileSharingServerExists rejects the
                ' name. On an edit, a match is allowed only if it is the selected record's own
                ' name. For example, keeping "Alpha" while editing "Alpha" passes, but renaming it
                ' to an existing "Beta" is rejected. The comparison uses trimmed text against the
                ' stored name.
                If DBCode.ExecuteScalarStayConnected("FileSharingServerExists", Me.tbServerName.Text.Trim) <> 0 Then
                    'server name already exists
                    Dim zCollButtons As New List(Of String)
                    zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddAlreadyExists"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
                    mbFouled = True
                    Exit Sub
                End If
            Else
                If DBCode.ExecuteScalarStayConnected("FileSharingServerExists", Me.tbServerName.Text.Trim) <> 0 Then
                    If Not Me.tbServerName.Text.Trim = TryCast(cmServerItems.SelectedItem, FileShareRootFolder).ServerName Then
                        'server name already exists
                        Dim zCollButtons As New List(Of String)
                        zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddAlreadyExists"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
                        mbFouled = True
                        Exit Sub
                    End If
                End If
            End If
        End If

        Dim zNewShare As KHFileShare.FileShare = Nothing


        Try
            ' GetAuthorisationKey is accessed through the type, so it is a shared event. It is
            ' removed on both the success and the failure path, so repeated OK clicks do not stack
            ' duplicate subscriptions.
            AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            zNewShare = KHFileShare.FileShareHandler.GetDisconnectedFileShare(tbServer.Text, tbServerDomain.Text, tbServerName.Text, TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).TypeName, TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).id, Me.tbSiteID.Text, Me.tbClientID.Password, Me.tbClientSecret.Password)
            RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
        Catch ex As Exception
            ' zNewShare holds a value here only if GetDisconnectedFileShare returned before the
            ' exception.
            If Not zNewShare Is Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try

            End If
            RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithError", {ex.Message}), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        End Try
        ' A missing share and a share without a connection both get the "without error" message.
        ' The second case also kills the share.
        If zNewShare Is Nothing Then
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithoutError"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        End If
        If zNewShare.FileShareConnection Is Nothing Then
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithoutError"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        End If

        ' Host, domain, user name and password are copied onto the connection before the test
        ' login. User name and password are not passed to GetDisconnectedFileShare, so this step
        ' is what makes them count.
        zNewShare.FileShareConnection.Hostname = tbServer.Text
        zNewShare.FileShareConnection.Domain = tbServerDomain.Text
        zNewShare.FileShareConnection.Username = tbUserName.Text
        zNewShare.FileShareConnection.Password = tbPassword.Password

        zNewShare.FileShareConnection.SiteID = tbSiteID.Text
        zNewShare.FileShareConnection.ClientID = tbClientID.Password
        zNewShare.FileShareConnection.ClientSecret = tbClientSecret.Password

        ' Select Case True takes the first radio button whose nullable IsChecked is True. If
        ' neither of the first two is checked, the default proxy is used.
        Select Case True
            Case Me.radProxyNoProxy.IsChecked
                zNewShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxyDont
                zNewShare.FileShareConnection.ProxyServer = String.Empty
                zNewShare.FileShareConnection.ProxyPort = 0
            Case Me.radProxySpecific.IsChecked
                zNewShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxySpecific
                zNewShare.FileShareConnection.ProxyServer = Me.tbProxyServer.Text
                ' A port text that does not convert throws here. It is replaced by 0 and the box
                ' is set to "0". The port check further down then rejects the proxy. For example,
                ' "80a" becomes 0, and the proxy is refused.
                Try
                    zNewShare.FileShareConnection.ProxyPort = CType(tbProxyPort.Text, Integer)
                Catch
                    zNewShare.FileShareConnection.ProxyPort = 0
                    tbProxyPort.Text = "0"
                End Try
            Case Else
                zNewShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxyDefault
                zNewShare.FileShareConnection.ProxyServer = String.Empty
                zNewShare.FileShareConnection.ProxyPort = 0
        End Select
        Dim bSoFar As Boolean = True
        If zNewShare.FileShareConnection.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxySpecific Then
            Dim zProxyServer As WebRequest = HttpWebRequest.Create("http://www.proxycheck.example/")
            Try
                Dim zIP As System.Net.IPAddress = Nothing
                Dim s As String = zNewShare.FileShareConnection.ProxyServer
                If System.Net.IPAddress.TryParse(s, zIP) Then
                    If Not zIP Is Nothing Then
                        Try
                            Try
                                s = zIP.MapToIPv4.ToString
                            Catch ex As Exception
                            End Try
                            zNewShare.FileShareConnection.ProxyServer = s
                        Catch
                            bSoFar = False
                        End Try
                    Else
                        bSoFar = False
                    End If
                Else
                    bSoFar = False
                End If
                If bSoFar Then
                    zProxyServer.Proxy = New WebProxy(zNewShare.FileShareConnection.ProxyServer, zNewShare.FileShareConnection.ProxyPort)
                End If
                Try
                    ' Reads back the host that WebProxy built from the address and port, and
                    ' compares it with the stored server. If the read fails, the exception is
                    ' swallowed and s keeps the mapped address.
                    s = TryCast(zProxyServer.Proxy, WebProxy).Address.Host
                Catch ex As Exception
                End Try
                If Not s = zNewShare.FileShareConnection.ProxyServer Then
                    bSoFar = False
                End If
                ' A zero port fails validation, including a port that was forced to 0 by a failed
                ' conversion.
                If zNewShare.FileShareConnection.ProxyPort = 0 Then
                    bSoFar = False
                End If
                If bSoFar Then
                    ' The normalised address is written back, so the user sees it and the record
                    ' saved later stores the same form.
                    tbProxyServer.Text = zNewShare.FileShareConnection.ProxyServer
                End If
            Catch
                bSoFar = False
            End Try
        End If
        If Not bSoFar Then
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddProxy"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        End If
        Globals.FWDoEvents()

        'test setup
        AddHandler zNewShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
        BusyOrNot.SetBusy()
        zNewShare.FileShareConnection.Logout()
        ' A failed login removes the handler and kills the share before reporting a credentials
        ' error.
        If Not zNewShare.FileShareConnection.Login() Then
            'we have a problem
            RemoveHandler zNewShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddCredentials"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        End If
        RemoveHandler zNewShare.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey

        Dim zFileShareServer As FileShareRootFolder = Nothing
        Dim zRootFolderName As String
        ' For a new record, the root folder is found by name among the child folders of
        ' SharingRootFolder; the last match wins. An empty text box falls back to the configured
        ' name, then to "ShareRoot".
        If mbNewShare Then
            zFileShareServer = New FileShareRootFolder
            zRootFolderName = tbRootFolder.Text
            If String.IsNullOrEmpty(zRootFolderName) Then
                zRootFolderName = SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
            End If
            If String.IsNullOrEmpty(zRootFolderName) Then
                zRootFolderName = "ShareRoot"
                SharedProc.SetConfigurationSetting("FileSharingRootFolderName", zRootFolderName)
            End If

            For Each oShareFolder As KHFileShare.iKHShareFolder In zNewShare.FileShareConnection.SharingRootFolder.KHChildFolders
                If oShareFolder.KHFolderName = zRootFolderName Then
                    zFileShareServer.ServerFolderID = oShareFolder.KHFolderId
                End If
            Next
            'If we got here, we haven't got the folder from the root. So is it there?
            If String.IsNullOrEmpty(zFileShareServer.ServerFolderID) Then
                If zNewShare IsNot Nothing Then
                    Try
                        zNewShare.Kill()
                    Catch
                    End Try
                End If
                Dim zCollButtons As New List(Of String)
                zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddRoot", {zRootFolderName}), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
                mbFouled = True
                Exit Sub
            End If
        Else
            ' Editing a server whose details changed asks for confirmation. The buttons are
            ' Continue then Cancel, so a result of 2 means the user declined.
            If mbServerChanged Then
                Dim zCollButtons As New List(Of String)
                zCollButtons.Add(ResCode.GetResourceString("DoContinue"))
                zCollButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                Dim nUserSelection As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingSaveLoseAllShares"), ResCode.GetResourceString("FileShareSharingServer"), MessageDialog.IconType.Question, zCollButtons, Nothing, 2)
                If nUserSelection = 2 Then
                    If zNewShare IsNot Nothing Then
                        Try
                            zNewShare.Kill()
                        Catch
                        End Try
                    End If
                    mbFouled = True
                    Exit Sub
                End If
            End If
            ' The selected record object itself is updated, so Save changes that record.
            ' ServerFolderID is overwritten only when a child folder matches, so otherwise it
            ' keeps its earlier value.
            zFileShareServer = TryCast(cmServerItems.SelectedItem, FileShareRootFolder)
            zRootFolderName = tbRootFolder.Text
            If String.IsNullOrEmpty(zRootFolderName) Then
                zRootFolderName = SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
            End If
            If String.IsNullOrEmpty(zRootFolderName) Then
                zRootFolderName = "ShareRoot"
                SharedProc.SetConfigurationSetting("FileSharingRootFolderName", zRootFolderName)
            End If
            If zNewShare.FileShareConnection Is Nothing Then
                If zNewShare IsNot Nothing Then
                    Try
                        zNewShare.Kill()
                    Catch
                    End Try
                End If
                Dim zCollButtons As New List(Of String)
                zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddRoot", {zRootFolderName}), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
                mbFouled = True
                Exit Sub
            ElseIf zNewShare.FileShareConnection.SharingRootFolder() Is Nothing Then
                If zNewShare IsNot Nothing Then
                    Try
                        zNewShare.Kill()
                    Catch
                    End Try
                End If
                Dim zCollButtons As New List(Of String)
                zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddRoot", {zRootFolderName}), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
                mbFouled = True
                Exit Sub
            End If
            For Each oShareFolder As KHFileShare.iKHShareFolder In zNewShare.FileShareConnection.SharingRootFolder.KHChildFolders
                If oShareFolder.KHFolderName = zRootFolderName Then
                    zFileShareServer.ServerFolderID = oShareFolder.KHFolderId
                End If
            Next
        End If
        ' This is reached when the selected item is not a FileShareRootFolder. The code exits
        ' without a message but still kills the share and sets mbFouled.
        If zFileShareServer Is Nothing Then
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If
            mbFouled = True
            Exit Sub
        End If
        ' Fills the type's URL templates: %02 becomes the host, %03 the site ID and %04 the
        ' domain. For example, "%02/%03" with host srv1 and site s9 gives "srv1/s9". Replacements
        ' run in that order, so placeholder text inside an earlier value is also replaced.
        zFileShareServer.ServerClientFolderURL = TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).ClientFolderURL.Replace("%02", tbServer.Text).Replace("%03", tbSiteID.Text).Replace("%04", tbServerDomain.Text)
        zFileShareServer.ServerClientFolderPermissionsURL = TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).ClientFolderPermissionsURL.Replace("%02", tbServer.Text).Replace("%03", tbSiteID.Text).Replace("%04", tbServerDomain.Text)
        zFileShareServer.ServerHost = tbServer.Text
        zFileShareServer.Domain = tbServerDomain.Text
        zFileShareServer.ServerName = tbServerName.Text
        zFileShareServer.ServerType = TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).TypeName
        zFileShareServer.ServerTypeID = TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).id
        ' Admin user ID and password are stored through Encryption.Encrypt. Client ID, client
        ' secret and site ID are stored as entered.
        zFileShareServer.AdminUserId = Encryption.Encrypt(tbUserName.Text)
        zFileShareServer.AdminPassword = Encryption.Encrypt(tbPassword.Password)
        zFileShareServer.ClientID = tbClientID.Password
        zFileShareServer.ClientSecret = tbClientSecret.Password
        zFileShareServer.SiteID = tbSiteID.Text
        ' Repeats the proxy mapping for the stored record. tbProxyServer already holds the address
        ' normalised during validation.
        Select Case True
            Case Me.radProxyNoProxy.IsChecked
                zFileShareServer.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxyDont
                zFileShareServer.ProxyServer = String.Empty
                zFileShareServer.ProxyPort = 0
            Case Me.radProxySpecific.IsChecked
                zFileShareServer.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxySpecific
                zFileShareServer.ProxyServer = Me.tbProxyServer.Text
                Try
                    zFileShareServer.ProxyPort = CType(tbProxyPort.Text, Integer)
                Catch
                    zFileShareServer.ProxyPort = 0
                    tbProxyPort.Text = "0"
                End Try
            Case Else
                zFileShareServer.ProxyType = KHFileShare.KHFileShareInterfaces.ProxyTypes.ProxyDefault
                zFileShareServer.ProxyServer = String.Empty
                zFileShareServer.ProxyPort = 0
        End Select
        zFileShareServer.Save()
        ' A ServerID still 0 after Save is treated as a duplicate, and the dialog stays open.
        If zFileShareServer.ServerID = 0 Then
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If
            Dim zCollButtons As New List(Of String)
            zCollButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddDuplicate"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, zCollButtons, Nothing, 1)
            mbFouled = True
            Exit Sub
        Else
            ' The test share is killed even on success; only the saved record persists. Both hard
            ' resets clear the global share and logon state before the window closes.
            If zNewShare IsNot Nothing Then
                Try
                    zNewShare.Kill()
                Catch
                End Try
            End If


            Me.Cancelled = False
            FileSharingGlobals.HardReset()
            FENDAREXHandlerLogon.HardReset()
            Window.GetWindow(Me).Close()
        End If

    End Sub

    Public ReadOnly Property ServerName As String
        Get
            Return msServerName
        End Get
    End Property

    Public ReadOnly Property ServerHost As String
        Get
            Return msServerHost
        End Get
    End Property

    Public ReadOnly Property ServerType As Integer
        Get
            Return mnServerType
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            Return msUserName
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return msPassword
        End Get
    End Property

    ''' <summary>
    ''' Clearing the selection raises SelectionChanged, which runs ProcessSelectedItem into the
    ''' blank state. mbNewShare is also set explicitly here.
    ''' </summary>
    Private Sub gNew_Click(sender As Object, e As MouseButtonEventArgs)
        Me.cmServerItems.SelectedItem = Nothing
        mbNewShare = True
    End Sub

    Private Sub cmServerItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ProcessSelectedItem()
    End Sub
    ''' <summary>
    ''' A chosen type fills in its DefaultDomain and marks the server changed. Clearing the type
    ''' empties the domain. If that changes the text, ServerChanged also marks the server changed.
    ''' </summary>
    Private Sub cmServerTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me.cmServerTypes.SelectedItem Is Nothing Then
            Me.tbServerDomain.Text = String.Empty
        Else
            Me.tbServerDomain.Text = TryCast(Me.cmServerTypes.SelectedItem, FileShareServerType).DefaultDomain
            mbServerChanged = True
        End If
    End Sub

    ''' <summary>
    ''' The proxy address and port panel is visible only for a specific proxy.
    ''' </summary>
    Private Sub ProxyChecked(sender As Object, e As RoutedEventArgs)
        Select Case True
            Case Me.radProxySpecific.IsChecked
                Me.gProxyValues.Visibility = Visibility.Visible
            Case Me.radProxyNoProxy.IsChecked
                Me.gProxyValues.Visibility = Visibility.Collapsed
            Case Else
                Me.gProxyValues.Visibility = Visibility.Collapsed
        End Select
    End Sub


    ''' <summary>
    ''' The mapping is inverted: requiring login stores "False" for anonymous access, and the
    ''' constructor reads it back the same way.
    ''' </summary>
    Private Sub cbUsersMustLogin_Checked(sender As Object, e As RoutedEventArgs) Handles cbUsersMustLogin.Checked
        SharedProc.SetConfigurationSetting("FileSharingAnonymousAccess", "False")
    End Sub

    Private Sub cbUsersMustLogin_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbUsersMustLogin.Unchecked
        SharedProc.SetConfigurationSetting("FileSharingAnonymousAccess", "True")
    End Sub

    ''' <summary>
    ''' Attached only outside ProcessSelectedItem, so only user edits reach this flag.
    ''' </summary>
    Private Sub ServerChanged(sender As Object, e As TextChangedEventArgs)
        mbServerChanged = True
    End Sub

    Private Sub PasswordChanged(sender As Object, e As RoutedEventArgs)
        mbServerChanged = True
    End Sub

    ''' <summary>
    ''' "Yes" is the first button, so a response of 1 runs the FileSharesClear command and closes.
    ''' Cancelled is not set here.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        Dim zCollButtons As New List(Of String)
        zCollButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
        zCollButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
        Dim nResponse As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileShareClear"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Question, zCollButtons, Nothing, 2)
        If nResponse = 1 Then
            DBCode.ExecuteNonQueryStayConnected("FileSharesClear")
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Same confirmation as btnClear_Click, but runs the FileSharesReset command instead.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs) Handles btnReset.Click
        Dim zCollButtons As New List(Of String)
        zCollButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
        zCollButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
        Dim nResponse As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileShareReset"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Question, zCollButtons, Nothing, 2)
        If nResponse = 1 Then
            DBCode.ExecuteNonQueryStayConnected("FileSharesReset")
            Me.Close()
        End If
    End Sub
End Class
