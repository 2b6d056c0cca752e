' Links a document folder of the current matter to a file-sharing server, using stored
' FileShareRootFolder records and live FileShare handlers from KHFileShare. The constructor fills
' defaults through SetDefaultValues, switches the layout by purpose, seeds the proxy radio buttons
' from the first stored root, attaches the change handlers and, in nEvlavel mode, opens
' ImportSettings straight away. OkClicked does the validation: it checks the required fields,
' accepts at once when a server of the same name already has an unexpired connection, and
' otherwise creates a disconnected handler. It then applies credentials and proxy, logs in and,
' for a new share, finds the server root folder and saves a new root. Callers read Cancelled,
' NewShare and ValidationAlreadyPassed after the window closes.
Imports System.Xml
Imports KHFileShare
Imports KHCommonControls
Imports DevExpress.Xpf.Editors

''' <summary>
''' Dialog that links a document folder to a file-sharing server. In nEvlavel mode it shows the
''' full server, credential and proxy form and saves a new root. In the other modes it shows only an
''' explanatory text and reuses the existing root.
''' </summary>
Public Class FileSharingPurposeWindow : Inherits Window : Implements IDialog
    ''' <summary>
    ''' Code of the current matter when a folder was passed, otherwise empty. It is written to the
    ''' saved root only when an imported file supplied a matter folder ID.
    ''' </summary>
    Private msMatterCode As String = String.Empty
    ''' <summary>
    ''' Shown as "code - description" and exposed through MatterName; edits the user makes in
    ''' tbMatterName do not flow back into this field.
    ''' </summary>
    Private msMatterName As String = String.Empty
    Private msFolderName As String = String.Empty
    Private msServerName As String = String.Empty
    Private msServerHost As String = String.Empty
    Private mnServerType As Integer = 0
    Private msUserName As String = String.Empty
    Private msPassword As String = String.Empty
    ''' <summary>
    ''' Folder being linked; may be Nothing, in which case the matter and folder names stay empty
    ''' and a saved root gets document folder ID 0.
    ''' </summary>
    Private moFolder As KHDocFolderTree.DocFolderItem
    ''' <summary>
    ''' True only when the dialog is built for nEvlavel. It decides whether OkClicked, after a
    ''' successful login, looks up the root folder on the server and saves a new
    ''' FileShareRootFolder.
    ''' </summary>
    Private mbNewShare As Boolean = False
    ''' <summary>
    ''' Filled only from the matterfolderid attribute of an imported file. When non-empty the saved
    ''' root also records the matter code and this ID; a failed import clears it again.
    ''' </summary>
    Private msFileSharingMatterFolderID As String = String.Empty
    ''' <summary>
    ''' Set True when OkClicked closes the window as accepted, either through the existing-server
    ''' shortcut or after login and, for a new share, a save. ImportSettings reads it to decide
    ''' whether to wipe the imported values.
    ''' </summary>
    Public ValidationAlreadyPassed As Boolean = False
    ''' <summary>
    ''' The three images are Shared, so every instance uses the same cache; each property below
    ''' loads its image on first use and reuses it while it is non-Nothing.
    ''' </summary>
    Private Shared moCitrixSharefileImage As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moGenericImage As System.Windows.Media.Imaging.BitmapImage = Nothing
    Private Shared moHighQImage As System.Windows.Media.Imaging.BitmapImage = Nothing

    ''' <summary>
    ''' Only nEvlavel shows the editable form and sets mbNewShare. Every other value takes the
    ''' collapsed, read-only layout.
    ''' </summary>
    Enum FileSharingPurposes
        nPublic = 1
        nEvlavel = 2
        nPublicMulti = 3
    End Enum

    Public Shared ReadOnly Property CitrixSharefileImage As System.Windows.Media.Imaging.BitmapImage
        Get
            ' The current culture name is passed to the loader with the resource name, but the
            ' cached image is kept even if the culture changes later.
            If moCitrixSharefileImage Is Nothing Then moCitrixSharefileImage = GetPNGBitmapImage("CitrixSharefileImage", System.Globalization.CultureInfo.CurrentCulture.Name)
            Return moCitrixSharefileImage
        End Get
    End Property
    Public Shared ReadOnly Property HighQImage As System.Windows.Media.Imaging.BitmapImage
        Get
            If moHighQImage Is Nothing Then moHighQImage = GetPNGBitmapImage("HighQ", System.Globalization.CultureInfo.CurrentCulture.Name)
            Return moHighQImage
        End Get
    End Property
    Public Shared ReadOnly Property GenericImage As System.Windows.Media.Imaging.BitmapImage
        Get
            If moGenericImage Is Nothing Then moGenericImage = GetPNGBitmapImage("EvlavelFileSharingSmall", System.Globalization.CultureInfo.CurrentCulture.Name)
            Return moGenericImage
        End Get
    End Property
    ''' <summary>
    ''' Nothing is needed after load; this and the other IDialog members with empty bodies are
    ''' present to satisfy the interface.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Private _Cancelled As Boolean

    ''' <summary>
    ''' Becomes True through HandleCancel or the Cancel button and False through HandleAccepted or
    ''' an accepting OkClicked. Closing the window any other way leaves the previous value, which
    ''' starts as False.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' Mirrors mbNewShare, so it is True only for a dialog built with nEvlavel.
    ''' </summary>
    Public ReadOnly Property NewShare() As Boolean
        Get
            Return mbNewShare
        End Get
    End Property
    ''' <summary>
    ''' Accepts without running OkClicked, so no checks, login or save happen on this path and
    ''' ValidationAlreadyPassed keeps its current value.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub
    Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    ''' <summary>
    ''' Order matters here: SetDefaultValues fills the fields and may select a server type before
    ''' the SelectionChanged handler is attached, and the layout switch then relies on msMatterName
    ''' and msFolderName already being set.
    ''' </summary>
    Public Sub New(ByVal oFolder As KHDocFolderTree.DocFolderItem, nPurpose As FileSharingPurposes)
        ' This call is required by the designer.            
        InitializeComponent()

        moFolder = oFolder

        'Set default values for link that were defined via the registry (and if not exists, set them also)
        'Matter Name, Folder Name, etc...
        SetDefaultValues(nPurpose)


        ' Only the entry under the first key in enumeration order is used, both for the
        ' server-type text in the read-only layout and for the proxy defaults below.
        Dim oRoots As System.Collections.Generic.Dictionary(Of Integer, FileShareRootFolder) = FileShareRootFolder.GetFileShareRootFolders(-1)

        ' nEvlavel shows every field and makes the matter and folder boxes editable, painting them
        ' with the normal window brush.
        If nPurpose = FileSharingPurposes.nEvlavel Then
            Me.tbMatterName.Background = System.Windows.SystemColors.WindowBrush
            Me.tbMatterName.Focusable = True
            Me.tbMatterName.IsHitTestVisible = True
            Me.tbMatterName.Visibility = Visibility.Visible
            Me.txtMatterName.Visibility = Visibility.Visible

            Me.tbFolderName.Background = System.Windows.SystemColors.WindowBrush
            Me.tbFolderName.Focusable = True
            Me.tbFolderName.IsHitTestVisible = True
            Me.tbFolderName.Visibility = Visibility.Visible
            Me.txtFolderName.Visibility = Visibility.Visible

            Me.txtServerTypes.Visibility = Visibility.Visible
            Me.cmServerTypes.Visibility = Visibility.Visible

            Me.txtServerName.Visibility = Visibility.Visible
            Me.tbServerName.Visibility = Visibility.Visible

            Me.txtServer.Visibility = Visibility.Visible
            Me.gServerAndDomain.Visibility = Visibility.Visible

            Me.txtSiteID.Visibility = Visibility.Visible
            Me.tbSiteID.Visibility = Visibility.Visible

            Me.txtClientID.Visibility = Visibility.Visible
            Me.tbClientID.Visibility = Visibility.Visible

            Me.txtClientSecret.Visibility = Visibility.Visible
            Me.tbClientSecret.Visibility = Visibility.Visible

            Me.txtRootFolder.Visibility = Visibility.Visible
            Me.tbRootFolder.Visibility = Visibility.Visible

            Me.txtUserName.Visibility = Visibility.Visible
            Me.tbUserName.Visibility = Visibility.Visible

            Me.txtPassword.Visibility = Visibility.Visible
            Me.tbPassword.Visibility = Visibility.Visible

            Me.gProxySettings.Visibility = Visibility.Visible

            Me.txtOtherPartiesShare.Visibility = Visibility.Collapsed
            Me.txtOtherPartiesLink.Visibility = Visibility.Visible

            ' Refreshes the product image for whatever type SetDefaultValues selected.
            SetFileSharingServerTypeImage()

            mbNewShare = True
        Else
            ' Importing a settings file is offered only in nEvlavel mode.
            Me.btnImport.Visibility = Visibility.Collapsed

            ' The name boxes get the info brush, are made non-interactive and are collapsed, but
            ' still hold the matter and folder names, so OkClicked's emptiness checks on them
            ' still pass when a folder was given.
            Me.tbMatterName.Background = System.Windows.SystemColors.InfoBrush
            Me.tbMatterName.Focusable = False
            Me.tbMatterName.IsHitTestVisible = False
            Me.tbMatterName.Text = msMatterName
            Me.tbMatterName.Visibility = Visibility.Collapsed
            Me.txtMatterName.Visibility = Visibility.Collapsed

            Me.tbFolderName.Background = System.Windows.SystemColors.InfoBrush
            Me.tbFolderName.Focusable = False
            Me.tbFolderName.IsHitTestVisible = False
            Me.tbFolderName.Text = msFolderName
            Me.tbFolderName.Visibility = Visibility.Collapsed
            Me.txtFolderName.Visibility = Visibility.Collapsed

            Me.txtServerTypes.Visibility = Visibility.Collapsed
            Me.cmServerTypes.Visibility = Visibility.Collapsed

            Me.txtServerName.Visibility = Visibility.Collapsed
            Me.tbServerName.Visibility = Visibility.Collapsed

            Me.txtServer.Visibility = Visibility.Collapsed
            Me.gServerAndDomain.Visibility = Visibility.Collapsed

            Me.txtSiteID.Visibility = Visibility.Collapsed
            Me.tbSiteID.Visibility = Visibility.Collapsed

            Me.txtClientID.Visibility = Visibility.Collapsed
            Me.tbClientID.Visibility = Visibility.Collapsed

            Me.txtClientSecret.Visibility = Visibility.Collapsed
            Me.tbClientSecret.Visibility = Visibility.Collapsed

            Me.txtRootFolder.Visibility = Visibility.Collapsed
            Me.tbRootFolder.Visibility = Visibility.Collapsed

            Me.txtUserName.Visibility = Visibility.Collapsed
            Me.tbUserName.Visibility = Visibility.Collapsed

            Me.txtPassword.Visibility = Visibility.Collapsed
            Me.tbPassword.Visibility = Visibility.Collapsed

            Me.gProxySettings.Visibility = Visibility.Collapsed

            Me.txtOtherPartiesShare.Visibility = Visibility.Visible
            ' The %01 placeholder in the explanatory text is replaced with the first root's server
            ' type only when at least one root exists.
            If oRoots.Count > 0 Then rOtherPartiesFileSharingSolution.Text = rOtherPartiesFileSharingSolution.Text.Replace("%01", oRoots(oRoots.Keys(0)).ServerType)
            Me.txtOtherPartiesLink.Visibility = Visibility.Collapsed
            SetFileSharingServerTypeImage()

            mbNewShare = False
        End If

        'Set default Proxy behaviour (is dangerous if saved in registry)
        Me.radProxyDefault.IsChecked = True
        ' Proxy starts as Default with empty server and port. Only a stored NoProxy or Specific
        ' type on the first root changes that; any other stored type keeps Default.
        Me.tbProxyServer.Text = String.Empty
        Me.tbProxyPort.Text = String.Empty
        If Not oRoots Is Nothing Then
            If oRoots.Count > 0 Then
                Dim oActiveRoot As FileShareRootFolder = oRoots(oRoots.Keys(0))
                Select Case oActiveRoot.ProxyType
                    Case KHFileShareInterfaces.ProxyTypes.ndoNoProxy
                        Me.radProxyNoProxy.IsChecked = True
                        Me.tbProxyServer.Text = String.Empty
                        Me.tbProxyPort.Text = String.Empty
                    Case KHFileShareInterfaces.ProxyTypes.ndoSpecific
                        Me.radProxySpecific.IsChecked = True
                        Me.tbProxyServer.Text = oActiveRoot.ProxyServer
                        ' The stored port is shown through CStr, so a stored 0 appears as "0".
                        Me.tbProxyPort.Text = CStr(oActiveRoot.ProxyPort)
                End Select
                oActiveRoot = Nothing
            End If
        End If

        ' Handlers are attached only after SetDefaultValues has run, so its selection of the
        ' stored server type does not replace the domain it loaded from the root with the type's
        ' default domain.
        AddHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
        AddHandler radProxyDefault.Checked, AddressOf ProxyChecked
        AddHandler radProxyNoProxy.Checked, AddressOf ProxyChecked
        AddHandler radProxySpecific.Checked, AddressOf ProxyChecked

        ' In nEvlavel mode the open-file dialog appears during construction; a usable file goes
        ' straight through OkClicked, and a cancelled dialog leaves the form with its defaults.
        If nPurpose = FileSharingPurposes.nEvlavel Then
            ImportSettings(Me)
        End If

        dcLoad.DoLoaded(Me)

    End Sub
    ''' <summary>
    ''' Fills names, the root folder name and the server type list. When the current matter has at
    ''' least one matter mapping, it also fills server fields and credentials from the first root
    ''' and its live handler. Called by the constructor and again by ImportSettings to restore the
    ''' form after an import.
    ''' </summary>
    Private Sub SetDefaultValues(nPurpose As FileSharingPurposes)
        'File Sharing Matter Folder ID
        Dim sRootName As String = SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
        ' A missing or empty setting falls back to the built-in default name, which is also
        ' written back so later reads find it.
        If String.IsNullOrEmpty(sRootName) Then
            sRootName = "Evlavel"
            SharedProc.SetConfigurationSetting("FileSharingRootFolderName", sRootName)
        End If
        tbRootFolder.Text = sRootName

        If Not moFolder Is Nothing Then
            ' The matter name is built as code and description, e.g. code M1 with description Sale
            ' gives "M1 - Sale".
            msMatterCode = oMainWindow.moCurrentMatter.MatterCode
            msMatterName = oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription
            msFolderName = moFolder.foldername
        Else
            msMatterCode = String.Empty
            msMatterName = String.Empty
            msFolderName = String.Empty
        End If
        tbMatterName.Text = msMatterName
        tbFolderName.Text = msFolderName
        ' The same list object is later cast back to List(Of FileShareServerType) by the selection
        ' loops here and in ImportSettings.
        cmServerTypes.ItemsSource = FileShareServerType.GetFileShareServerTypes

        ' Only the count of matter mappings is used: with none, the server, credential and type
        ' fields are not touched and only names and root folder name are filled.
        Dim oServerMapping As Dictionary(Of Integer, FileShareMatterMapping) = FileShareMatterMapping.GetFileShareMatterMappings(oMainWindow.moCurrentMatter.MatterCode)
        FileShareClientMapping.GetFileShareClientMappings(oMainWindow.moCurrentMatter.ClientCode)
        ' The first root in enumeration order becomes the active root.
        Dim oRoots As Dictionary(Of Integer, FileShareRootFolder) = FileShareRootFolder.GetFileShareRootFolders(0)
        Dim oActiveRoot As FileShareRootFolder = Nothing

        If oServerMapping.Count > 0 Then

            If Not oRoots Is Nothing Then
                If oRoots.Count > 0 Then
                    oActiveRoot = oRoots(oRoots.Keys(0))
                End If
            End If


            If Not oActiveRoot Is Nothing Then
                ' nPublic shows the bare server name; other purposes append matter code and folder
                ' name, e.g. server Srv, matter M1 and folder Docs give "Srv - M1 - Docs".
                If nPurpose = FileSharingPurposes.nPublic Then
                    tbServerName.Text = oActiveRoot.ServerName
                Else
                    tbServerName.Text = oActiveRoot.ServerName & " - " & oMainWindow.moCurrentMatter.MatterCode & " - " & msFolderName
                End If
            End If

            ' Capped at 50 characters, then trimmed, so a cut that ends in spaces gives fewer than
            ' 50; a 60-character name keeps characters 0 to 49.
            If tbServerName.Text.Length > 50 Then
                tbServerName.Text = tbServerName.Text.Substring(0, 50).Trim
            End If

            If Not oActiveRoot Is Nothing Then
                ' Values from the root are loaded first; a live connection below overwrites client
                ' ID, client secret and site ID with the handler's own values.
                tbServer.Text = oActiveRoot.ServerHost
                tbServerDomain.Text = oActiveRoot.Domain
                tbClientID.Password = oActiveRoot.ClientID
                tbClientSecret.Password = oActiveRoot.ClientSecret
                tbSiteID.Text = oActiveRoot.SiteID
            End If

            Dim oHandler As KHFileShare.FileShare = Nothing

            If Not oActiveRoot Is Nothing Then
                ' Logons for the root's document folder are checked before the handler is fetched
                ' by server name. Any exception is swallowed and leaves oHandler Nothing, so the
                ' credential boxes are then not filled from a connection.
                Try : FileSharingGlobals.CheckFileSharingLogons(CurrentUser.msCurrentHandler, oActiveRoot.ServerDocFolderID) : oHandler = KHFileShare.FileShareHandler.FileShares(oActiveRoot.ServerName) : Catch : End Try
            End If

            If Not oHandler Is Nothing Then
                If Not oHandler.FileShareConnection Is Nothing Then
                    tbUserName.Text = oHandler.FileShareConnection.Username
                    tbPassword.Password = oHandler.FileShareConnection.Password
                    tbClientID.Password = oHandler.FileShareConnection.ClientID
                    tbClientSecret.Password = oHandler.FileShareConnection.ClientSecret
                    tbSiteID.Text = oHandler.FileShareConnection.SiteID
                End If
            End If

            If Not oActiveRoot Is Nothing Then
                ' Selects the list entry whose id equals the root's type id; if none matches, the
                ' selection stays as it was.
                For Each oServer As FileShareServerType In TryCast(cmServerTypes.ItemsSource, List(Of FileShareServerType))
                    If oServer.id = oActiveRoot.ServerTypeID Then
                        cmServerTypes.SelectedItem = oServer
                    End If
                Next
            End If
        End If
        ' Runs whether or not a mapping was found, so the image always follows the current
        ' selection.
        SetFileSharingServerTypeImage()
    End Sub
    ''' <summary>
    ''' Picks the product image from the selected type's TypeName: two specific names get their own
    ''' images, any other name gets the generic image, and so does having no selection.
    ''' </summary>
    Private Sub SetFileSharingServerTypeImage()
        'Server Type
        If Not cmServerTypes.SelectedItem Is Nothing Then
            Select Case TryCast(cmServerTypes.SelectedItem, FileShareServerType).TypeName
                Case "Citrix ShareFile"
                    imgFileSharingProduct.Source = CitrixSharefileImage
                    Exit Sub
                Case "HighQ"
                    imgFileSharingProduct.Source = HighQImage
                    Exit Sub
                Case Else
                    imgFileSharingProduct.Source = GenericImage
                    Exit Sub
            End Select
        End If

        imgFileSharingProduct.Source = GenericImage
    End Sub
    ''' <summary>
    ''' Same effect as HandleCancel; GetWindow on this dialog yields the dialog itself, since it
    ''' derives from Window.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Window.GetWindow(Me).Close()
    End Sub
    ''' <summary>
    ''' Checks in order matter name, folder name, server host, server name and server type, then the
    ''' existing-server shortcut, handler creation, proxy check, login and, for a new share, root
    ''' lookup and save. The first failure shows a one-button message and returns with the window
    ''' open. The window to close is passed in so ImportSettings can use the same path.
    ''' </summary>
    Private Sub OkClicked(oWindow As Window)
        ' Holds the button captions for the message boxes; each message gets a fresh list
        ' containing only the OK caption.
        Dim olRoots As List(Of String) = Nothing

        ' Trim makes a whitespace-only entry count as empty.
        If String.IsNullOrEmpty(tbMatterName.Text.Trim) Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoMatter"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        If String.IsNullOrEmpty(tbFolderName.Text.Trim) Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoFolder"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        If String.IsNullOrEmpty(tbServer.Text.Trim) Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServer"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        If String.IsNullOrEmpty(tbServerName.Text.Trim) Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServerName"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        If cmServerTypes.SelectedItem Is Nothing Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoServerType"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        Dim oHandler As KHFileShare.FileShare = Nothing

        ' When the server name is already known, the dialog accepts only if a handler of that name
        ' has an unexpired connection; otherwise it refuses with the already-exists message. No
        ' new root is saved on this path, even for a new share.
        If DBCode.ExecuteScalarStayConnected("FileSharingServerExists", tbServerName.Text.Trim) Then
            Try : oHandler = KHFileShare.FileShareHandler.FileShares(tbServerName.Text) : Catch : End Try
            If Not oHandler Is Nothing Then
                If Not oHandler.FileShareConnection Is Nothing Then
                    If Not oHandler.FileShareConnection.Expired Then
                        Cancelled = False
                        ValidationAlreadyPassed = True
                        oWindow.Close()
                        Exit Sub
                    End If
                End If
            End If

            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddAlreadyExists"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        Try
            ' The authorisation-key handler on the shared event is attached only around handler
            ' creation and removed on both success and failure, so repeated OK clicks do not stack
            ' handlers.
            AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            ' Arguments are host, domain, server name, type name, type id, site ID, client ID and
            ' client secret, all taken from the form.
            oHandler = KHFileShare.FileShareHandler.GetDisconnectedFileShare(tbServer.Text, tbServerDomain.Text, tbServerName.Text, TryCast(cmServerTypes.SelectedItem, FileShareServerType).TypeName, TryCast(cmServerTypes.SelectedItem, FileShareServerType).id, tbSiteID.Text, tbClientID.Password, tbClientSecret.Password)
            RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
        Catch ex As Exception
            RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithError", ex.Message), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End Try

        ' A Nothing handler and a handler without a connection both get the same message without
        ' error text.
        If oHandler Is Nothing Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithoutError"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If
        If oHandler.FileShareConnection Is Nothing Then
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddNoShareWithoutError"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If
        ' Form values are copied onto the connection before the proxy check and login, so Login
        ' works with what the form shows.
        oHandler.FileShareConnection.Hostname = tbServer.Text
        oHandler.FileShareConnection.Domain = tbServerDomain.Text
        oHandler.FileShareConnection.Username = tbUserName.Text
        oHandler.FileShareConnection.Password = tbPassword.Password
        oHandler.FileShareConnection.SiteID = tbSiteID.Text
        oHandler.FileShareConnection.ClientID = tbClientID.Password
        oHandler.FileShareConnection.ClientSecret = tbClientSecret.Password

        ' Select Case True takes the first checked radio button; Default is the fallback, also
        ' when none is checked.
        Select Case True
            Case radProxyNoProxy.IsChecked
                oHandler.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoNoProxy
                oHandler.FileShareConnection.ProxyServer = String.Empty
                oHandler.FileShareConnection.ProxyPort = 0
            Case radProxySpecific.IsChecked
                oHandler.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoSpecific
                oHandler.FileShareConnection.ProxyServer = tbProxyServer.Text
                Try
                    ' A non-numeric or out-of-range port becomes 0 and the box is reset to "0";
                    ' the proxy check below then rejects port 0.
                    oHandler.FileShareConnection.ProxyPort = CInt(tbProxyPort.Text)
                Catch
                    oHandler.FileShareConnection.ProxyPort = 0
                    tbProxyPort.Text = "0"
                End Try
            Case Else
                oHandler.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoDefault
                oHandler.FileShareConnection.ProxyServer = String.Empty
                oHandler.FileShareConnection.ProxyPort = 0
        End Select

        'Verify Proxy Configuration
        Dim bProxyOK As Boolean = True
        If oHandler.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoSpecific Then
            ' The request is never sent; it only serves as a place to assign the proxy and read
            ' its host back.
            Dim oRequest As System.Net.WebRequest = System.Net.WebRequest.Create("http://www.vendor.example/")
            Try

                Dim oIP As System.Net.IPAddress = Nothing
                Dim sProxyServer As String = oHandler.FileShareConnection.ProxyServer

                If System.Net.IPAddress.TryParse(sProxyServer, oIP) Then
                    If Not oIP Is Nothing Then
                        Try
                            Try : sProxyServer = oIP.MapToIPv4.ToString : Catch ex As Exception : End Try
                            oHandler.FileShareConnection.ProxyServer = sProxyServer
                        Catch
                            bProxyOK = False
                        End Try
                    Else
                        bProxyOK = False
                    End If
                Else
                    bProxyOK = False
                End If

                If bProxyOK Then oRequest.Proxy = New System.Net.WebProxy(oHandler.FileShareConnection.ProxyServer, oHandler.FileShareConnection.ProxyPort)

                Try : sProxyServer = CType(oRequest.Proxy, System.Net.WebProxy).Address.Host : Catch ex As Exception : End Try
                If sProxyServer <> oHandler.FileShareConnection.ProxyServer Then bProxyOK = False

                If oHandler.FileShareConnection.ProxyPort = 0 Then bProxyOK = False

                If bProxyOK Then
                    ' The normalised address goes back into the box, and the saved root below
                    ' reads the proxy server from that box.
                    tbProxyServer.Text = oHandler.FileShareConnection.ProxyServer
                End If
            Catch
                bProxyOK = False
            End Try
        End If

        ' From this check on, each failure calls Kill on the handler before returning.
        If Not bProxyOK Then
            oHandler.Kill()
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddProxy"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If

        FWDoEvents()
        ' A per-connection authorisation-key handler is attached around Logout and Login and
        ' removed on both outcomes.
        AddHandler oHandler.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey

        BusyOrNot.SetBusy()

        oHandler.FileShareConnection.Logout()
        ' Login's Boolean result decides: False shows the credentials message and keeps the window
        ' open.
        If Not oHandler.FileShareConnection.Login() Then
            RemoveHandler oHandler.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
            oHandler.Kill()
            olRoots = New List(Of String)
            olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddCredentials"), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
            Exit Sub
        End If
        RemoveHandler oHandler.FileShareConnection.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey

        ' Only nEvlavel reaches the save; other purposes accept once login succeeds and reuse the
        ' existing root.
        If mbNewShare Then
            Dim oNewRoot As New FileShareRootFolder

            'Check root folder existence
            Dim sRootName As String = tbRootFolder.Text
            ' The root folder name is taken from the text box, then configuration, then
            ' "Evlavel", which is also written to configuration.
            If String.IsNullOrEmpty(sRootName) Then sRootName = SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
            If String.IsNullOrEmpty(sRootName) Then
                sRootName = "Evlavel"
                SharedProc.SetConfigurationSetting("FileSharingRootFolderName", sRootName)
            End If
            ' Only the direct children of the sharing root are searched for an exact name match,
            ' and with several matches the last one wins. No match, or no sharing root, leaves
            ' ServerFolderID empty and aborts with the root-name message.
            If Not oHandler.FileShareConnection.SharingRootFolder Is Nothing Then
                For Each oFolder As iKHShareFolder In oHandler.FileShareConnection.SharingRootFolder.KHChildFolders
                    If oFolder.KHFolderName = sRootName Then oNewRoot.ServerFolderID = oFolder.KHFolderId
                Next
            End If

            If String.IsNullOrEmpty(oNewRoot.ServerFolderID) Then
                oHandler.Kill()
                olRoots = New List(Of String)
                olRoots.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingNoAddRoot", sRootName), ResCode.GetResourceString("FileSharingNoAddHeader"), MessageDialog.IconType.Exclamation, olRoots, Nothing, 1)
                Exit Sub
            End If

            'Prepare root object to be saved
            oNewRoot.ServerClientFolderURL = TryCast(cmServerTypes.SelectedItem, FileShareServerType).ClientFolderURL.Replace("%02", tbServer.Text).Replace("%03", tbSiteID.Text).Replace("%04", tbServerDomain.Text)
            oNewRoot.ServerClientFolderPermissionsURL = TryCast(cmServerTypes.SelectedItem, FileShareServerType).ClientFolderPermissionsURL.Replace("%02", tbServer.Text).Replace("%03", tbSiteID.Text).Replace("%04", tbServerDomain.Text)
            oNewRoot.ServerCollabFolder = tbFolderName.Text
            oNewRoot.ServerCollabMatter = tbMatterName.Text
            If Not moFolder Is Nothing Then
                ' The document folder ID is 0 when no folder was given.
                oNewRoot.ServerDocFolderID = moFolder.id
            Else
                oNewRoot.ServerDocFolderID = 0
            End If
            oNewRoot.ServerHost = tbServer.Text
            oNewRoot.Domain = tbServerDomain.Text
            oNewRoot.ServerName = tbServerName.Text
            oNewRoot.ServerType = TryCast(cmServerTypes.SelectedItem, FileShareServerType).TypeName
            oNewRoot.ServerTypeID = TryCast(cmServerTypes.SelectedItem, FileShareServerType).id
            ' Admin user and password are passed through Encryption.Encrypt before saving; client
            ' ID and secret are stored as entered.
            oNewRoot.AdminUserId = Encryption.Encrypt(tbUserName.Text)
            oNewRoot.AdminPassword = Encryption.Encrypt(tbPassword.Password)
            oNewRoot.ClientID = tbClientID.Password
            oNewRoot.ClientSecret = tbClientSecret.Password
            oNewRoot.SiteID = tbSiteID.Text
            ' Matter code and matter folder ID are recorded only when an import supplied
            ' matterfolderid.
            If Not String.IsNullOrEmpty(msFileSharingMatterFolderID) Then
                oNewRoot.ServerCollabMatterCode = msMatterCode
                oNewRoot.ServerCollabMatterFolderID = msFileSharingMatterFolderID
            End If
            'Set proxy settings
            Select Case True
                Case radProxyNoProxy.IsChecked
                    oNewRoot.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoNoProxy
                    oNewRoot.ProxyServer = String.Empty
                    oNewRoot.ProxyPort = 0
                Case radProxySpecific.IsChecked
                    oNewRoot.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoSpecific
                    oNewRoot.ProxyServer = tbProxyServer.Text
                    Try
                        oNewRoot.ProxyPort = CInt(tbProxyPort.Text)
                    Catch
                        oNewRoot.ProxyPort = 0
                        tbProxyPort.Text = "0"
                    End Try
                Case Else
                    oNewRoot.ProxyType = KHFileShareInterfaces.ProxyTypes.ndoDefault
                    oNewRoot.ProxyServer = String.Empty
                    oNewRoot.ProxyPort = 0
            End Select

            'Save new element in the database
            oNewRoot.Save()
            ' Success is judged by ServerID after Save: 0 means nothing was saved, and the window
            ' stays open without a message.
            If oNewRoot.ServerID <> 0 Then
                'OK, Close the window
            Else
                oHandler.Kill()
                Exit Sub
            End If
        End If

        ' Reached after a successful login and, for a new share, after a non-zero ServerID.
        Cancelled = False
        ValidationAlreadyPassed = True
        oWindow.Close()

    End Sub
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        OkClicked(Window.GetWindow(Me))
    End Sub
    ''' <summary>
    ''' Set in SetDefaultValues from the current matter; neither editing nor importing into
    ''' tbMatterName changes it.
    ''' </summary>
    Public ReadOnly Property MatterName() As String
        Get
            Return msMatterName
        End Get
    End Property
    Public ReadOnly Property FolderName() As String
        Get
            Return msFolderName
        End Get
    End Property
    Public ReadOnly Property ServerName() As String
        Get
            Return msServerName
        End Get
    End Property
    Public ReadOnly Property ServerHost() As String
        Get
            Return msServerHost
        End Get
    End Property
    Public ReadOnly Property ServerType() As Integer
        Get
            Return mnServerType
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return msUserName
        End Get
    End Property
    Public ReadOnly Property Password() As String
        Get
            Return msPassword
        End Get
    End Property

    ''' <summary>
    ''' Each type change made by the user updates the image and replaces the domain with the type's
    ''' default, dropping any typed domain; clearing the selection empties it.
    ''' </summary>
    Private Sub cmServerTypes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        SetFileSharingServerTypeImage()
        If Not cmServerTypes.SelectedItem Is Nothing Then
            tbServerDomain.Text = TryCast(cmServerTypes.SelectedItem, FileShareServerType).DefaultDomain
        Else
            tbServerDomain.Text = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Only Specific shows the proxy server and port boxes; the other two choices collapse them.
    ''' </summary>
    Private Sub ProxyChecked(sender As Object, e As RoutedEventArgs)
        Select Case True
            Case radProxySpecific.IsChecked
                gProxyValues.Visibility = Visibility.Visible
            Case radProxyNoProxy.IsChecked
                gProxyValues.Visibility = Visibility.Collapsed
            Case Else
                gProxyValues.Visibility = Visibility.Collapsed
        End Select
    End Sub
    ''' <summary>
    ''' Reads an exported settings file, fills the form from it and runs OkClicked at once. If that
    ''' does not accept, the connection and credential fields are cleared and defaults are reloaded.
    ''' A cancelled dialog or an unreadable file leaves the form as it was.
    ''' </summary>
    Private Sub ImportSettings(oWindow As Window)
        Dim odlg As New System.Windows.Forms.OpenFileDialog
        Dim sContents As String = String.Empty

        odlg.AddExtension = True
        odlg.CheckFileExists = True
        odlg.CheckPathExists = True
        odlg.DefaultExt = "FENDAREX"
        odlg.DereferenceLinks = True
        odlg.Filter = "Evlavel File Sharing Files (*.FENDAREX)|*.FENDAREX"
        odlg.InitialDirectory = FileSharingGlobals.GetDownloadsFolder()
        odlg.Title = "Select Evlavel File Sharing Export File"
        odlg.Multiselect = False
        If odlg.ShowDialog() = Forms.DialogResult.OK Then
            ' The contents are first treated as encrypted text; if decrypting or reading throws,
            ' the raw text is read instead, and if that fails too the empty result ends the
            ' import.
            Try
                sContents = Encryption.Decrypt(KHNetworkSecurity.NetworkSecurity.FileReadAllText(odlg.FileName))
            Catch
                Try
                    sContents = KHNetworkSecurity.NetworkSecurity.FileReadAllText(odlg.FileName)
                Catch
                    sContents = String.Empty
                End Try
            End Try
        End If
        ' The file dialog is disposed whether or not a file was chosen.
        odlg.Dispose()
        odlg = Nothing

        If Not String.IsNullOrEmpty(sContents) Then
            Dim oDoc As New XmlDocument
            Try
                oDoc.LoadXml(sContents)
            Catch ex As XmlException
                Exit Sub
            End Try
            ' Expected layout: a EvlavelFileSharingSettings root with a ServerType text element
            ' and a Server element whose attributes hold the values. clientid, clientsecret,
            ' clientuserid and clientpassword are encrypted.
            Dim oRoot As XmlElement = oDoc.SelectSingleNode("EvlavelFileSharingSettings")
            If Not oRoot Is Nothing Then
                Dim oServerType As XmlElement = oRoot.SelectSingleNode("ServerType")
                If Not oServerType Is Nothing Then
                    Dim bVerified As Boolean = False
                    ' The file's ServerType text must equal a TypeName in the list. The selection
                    ' handler is detached around the change, so the image and domain update runs
                    ' here rather than through the event.
                    For Each oServer As FileShareServerType In TryCast(cmServerTypes.ItemsSource, List(Of FileShareServerType))
                        If oServer.TypeName = oServerType.InnerText Then
                            bVerified = True

                            'Select appropriate server type and change all its dependencies
                            RemoveHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
                            cmServerTypes.SelectedItem = oServer
                            SetFileSharingServerTypeImage()
                            If Not cmServerTypes.SelectedItem Is Nothing Then
                                tbServerDomain.Text = oServer.DefaultDomain
                            Else
                                tbServerDomain.Text = String.Empty
                            End If
                            AddHandler cmServerTypes.SelectionChanged, AddressOf cmServerTypes_SelectionChanged
                        End If
                    Next

                    ' An unknown server type resets the form through SetDefaultValues and stops;
                    ' nothing else from the file is applied.
                    If Not bVerified Then
                        SetDefaultValues(FileSharingPurposes.nEvlavel)
                        Exit Sub
                    End If

                    ' The server name becomes "matter code - folder name", e.g. "M1 - Docs"; the
                    ' file does not carry a server name.
                    tbServerName.Text = oMainWindow.moCurrentMatter.MatterCode & " - " & moFolder.foldername

                    Dim oServerElement As XmlElement = oRoot.SelectSingleNode("Server")
                    If Not oServerElement Is Nothing Then
                        Dim oAttribute As XmlAttribute

                        ' Each attribute is optional and a missing one leaves its field unchanged;
                        ' the name attribute holds the server host, not the display server name.
                        oAttribute = oServerElement.Attributes.GetNamedItem("name")
                        If Not oAttribute Is Nothing Then
                            tbServer.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("domain")
                        If Not oAttribute Is Nothing Then
                            tbServerDomain.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("siteid")
                        If Not oAttribute Is Nothing Then
                            tbSiteID.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("clientid")
                        If Not oAttribute Is Nothing Then
                            ' Decrypt is not inside a Try here, so an exception from it leaves
                            ' ImportSettings.
                            tbClientID.Password = Encryption.Decrypt(oAttribute.Value)
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("clientsecret")
                        If Not oAttribute Is Nothing Then
                            tbClientSecret.Password = Encryption.Decrypt(oAttribute.Value)
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("rootfolder")
                        If Not oAttribute Is Nothing Then
                            tbRootFolder.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("collabmatter")
                        If Not oAttribute Is Nothing Then
                            tbMatterName.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("collabfolder")
                        If Not oAttribute Is Nothing Then
                            tbFolderName.Text = oAttribute.Value
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("clientuserid")
                        If Not oAttribute Is Nothing Then
                            tbUserName.Text = Encryption.Decrypt(oAttribute.Value)
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("clientpassword")
                        If Not oAttribute Is Nothing Then
                            tbPassword.Password = Encryption.Decrypt(oAttribute.Value)
                        End If

                        oAttribute = oServerElement.Attributes.GetNamedItem("matterfolderid")
                        If Not oAttribute Is Nothing Then
                            ' The matter folder ID is kept only in this field and reaches the
                            ' database only through the save in OkClicked.
                            msFileSharingMatterFolderID = oAttribute.Value
                        End If

                        ' Runs the full validation with the imported values;
                        ' ValidationAlreadyPassed then tells whether it accepted and closed the
                        ' window.
                        OkClicked(oWindow)

                        ' On failure the matter folder ID, server and credential fields are
                        ' cleared, then SetDefaultValues reloads the names, root folder name and
                        ' anything stored for the matter; root folder, matter and folder boxes are
                        ' reset there rather than here.
                        If Not ValidationAlreadyPassed Then
                            msFileSharingMatterFolderID = String.Empty
                            tbServerName.Text = String.Empty
                            tbServer.Text = String.Empty
                            tbServerDomain.Text = String.Empty
                            tbSiteID.Text = String.Empty
                            tbClientID.Password = String.Empty
                            tbClientSecret.Password = String.Empty
                            tbUserName.Text = String.Empty
                            tbPassword.Password = String.Empty
                            SetDefaultValues(FileSharingPurposes.nEvlavel)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click
        ' The button is collapsed outside nEvlavel mode; each run overwrites whatever an earlier
        ' import filled in.
        ImportSettings(Window.GetWindow(Me))
    End Sub
End Class
