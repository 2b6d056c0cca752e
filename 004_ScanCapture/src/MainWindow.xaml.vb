' Runs a WPF window where the signed-in handler picks a folder or files, sees them as a checkable
' DevExpress tree with a preview pane, and hands the checked files to a capture dialog. Startup is
' deferred through a one-tick timer started from Loaded: InitialPageLoad logs on, reads the
' handler's settings from the database, then loads a folder or files, either directly for the path
' and file-list constructors or after asking. Selection changes are debounced by a 50 ms timer
' before the preview and any pending rename run. A File Name edit is recorded by row handle in
' _rowhandle and applied on the next debounce tick or capture click. LoadFolder arms and resets
' the shared timeout fields of FolderSystemItemModel around its folder walk.
Imports System.Configuration
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Guid
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Spreadsheet
Imports System.IO
Imports EvlavelData
Imports ComponentLogon
Imports KHNetworkSecurity
Imports DevExpress.Xpf.Grid.Native
Imports DevExpress.Xpf.Grid.TreeList


''' <summary>
''' Implements IDisposable so the dialogs, timer, preview control and selection table it creates can
''' be released together.
''' </summary>
Public Class MainWindow
    Implements IDisposable

    ''' <summary>
    ''' Checked after each LoadFolder call from a button or from start-up; when True the hosting
    ''' window closes. Each constructor clears it.
    ''' </summary>
    Public Shared Crashed As Boolean = False
    ''' <summary>
    ''' Shared flag read after the capture dialog returns True; when set, the captured file nodes
    ''' are removed from the tree and the flag is reset.
    ''' </summary>
    Public Shared RemoveSourceFiles As Boolean = False

    Public Shared Sub SetAzureHandler(sAzureEmailAddress As String, sAzureHandler As String)
        Globals.SetAzureHandler(sAzureEmailAddress, sAzureHandler)
    End Sub

    Private Sub EvlavelLogon()

        ' On a failed logon it warns, sets mbLogonFailed so InitialPageLoad stops before any
        ' settings or database reads, and closes the window.
        If Not LogonHandler.LogonToEvlavel("DorreRa") Then
            System.Windows.MessageBox.Show("Connection to Evlavel failed." & Environment.NewLine & Environment.NewLine & "Try logging in to Evlavel by re-entering your Handler Code and Password and linking these to your Windows Login again." & Environment.NewLine & Environment.NewLine & "If your network infrastructure has changed you may need to review the configuration settings for Evlavel on your PC.", "Evlavel - Scan capture", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
            mbLogonFailed = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Handles the preview control's zoom change. The fit flag is always stored, but a zoom factor
    ''' of 0 is never written, so the last non-zero factor stays in the registry.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim regKey As Microsoft.Win32.RegistryKey = Globals.GetFrameworkRegistryKey()
        regKey.SetValue("ScanCaptureZoomFit", ucPreviewControl.PDFFitToWidth.ToString())
        If Not ucPreviewControl.PDFZoomFactor = 0 Then
            regKey.SetValue("ScanCaptureZoomFactor", ucPreviewControl.PDFZoomFactor.ToString())
        End If
        regKey.Close()

    End Sub
    ''' <summary>
    ''' Builds the preview control and restores its zoom from the framework registry key.
    ''' Fit-to-width wins whenever the stored flag is True, unreadable or throws; only a False flag
    ''' lets the stored factor apply. Example: "False" with "150" gives a 150 zoom factor, while
    ''' "False" with "0" or "abc" falls back to fit-to-width.
    ''' </summary>
    Private Sub CreateNewPreviewControl()

        ucPreviewControl = New KHPreviewControl.PreviewControl
        Dim regKey As Microsoft.Win32.RegistryKey = Globals.GetFrameworkRegistryKey()
        Dim bFitToWidth As Boolean = True
        Try
            ' An unreadable flag keeps the fit-to-width default.
            If Not Boolean.TryParse(regKey.GetValue("ScanCaptureZoomFit", "True"), bFitToWidth) Then bFitToWidth = True
            ucPreviewControl.PDFFitToWidth = bFitToWidth
        Catch ex As Exception
            bFitToWidth = True
            ucPreviewControl.PDFFitToWidth = bFitToWidth
        End Try
        If Not bFitToWidth Then
            Dim dZoomRate As Double = 100
            Try
                If Double.TryParse(regKey.GetValue("ScanCaptureZoomFactor", "100"), dZoomRate) Then
                    If dZoomRate <> 0 Then
                        ucPreviewControl.PDFZoomFactor = dZoomRate
                    Else
                        ucPreviewControl.PDFFitToWidth = True
                    End If
                Else
                    ucPreviewControl.PDFFitToWidth = True
                End If
            Catch ex As Exception
                ucPreviewControl.PDFFitToWidth = True
            End Try
        End If
        If regKey IsNot Nothing Then regKey.Close()
        ' The handler is attached after the restore, so any change event raised by the property
        ' sets above is not written back to the registry.
        AddHandler ucPreviewControl.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
    End Sub

    ''' <summary>
    ''' Default constructor for browse mode: the saved folder or a prompt decides what loads, and
    ''' mbInitialLoad keeps the first capture on the matter code already held.
    ''' </summary>
    Public Sub New()

        KHPreviewControl.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()
        Crashed = False

        ' This call is required by the designer.
        InitializeComponent()
        CreateNewPreviewControl()
        Globals.ClearTempSubfolder("KHScanCapture")
        UpgradeSettings()
        ' Add any initialization after the InitializeComponent() call.
        SizeUpdater.Instance.WindowDispatcher = Me.Dispatcher
        ' it's clean-up time!
        AddHandler Me.Unloaded, AddressOf NodeChecking_Unloaded

        ' Logs any unhandled exception in the app domain through MyHandler; MainWindow_Closed
        ' removes it again.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        mbInitialLoad = True
        ' bNewCaseWizard comes from the XAML, so this must follow InitializeComponent; the button
        ' is hidden when Globals.CanDoNewCase is False and its label uses Globals.CaseLabel.
        If Globals.CanDoNewCase = False Then
            bNewCaseWizard.IsVisible = False
        End If
        bNewCaseWizard.Content = "New " & Globals.CaseLabel & " Wizard"
    End Sub
    ''' <summary>
    ''' Replaces the matter code passed to the capture dialog; a later capture may still overwrite
    ''' it from the ScanCaptureCaseMatter setting when mbInitialLoad is False.
    ''' </summary>
    Public Sub ChangeMatter(sNewMatCode As String)
        matCode = sNewMatCode
    End Sub
    ''' <summary>
    ''' Matter constructor: same start-up as the default, but the matter code is kept and also
    ''' stored as the ScanCaptureCaseMatter setting, which later captures read back.
    ''' </summary>
    Public Sub New(ByVal matterCode As String)

        KHPreviewControl.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()
        Crashed = False

        ' This call is required by the designer.
        InitializeComponent()
        CreateNewPreviewControl()
        Globals.ClearTempSubfolder("KHScanCapture")
        UpgradeSettings()
        ' Add any initialization after the InitializeComponent() call.
        SizeUpdater.Instance.WindowDispatcher = Me.Dispatcher
        ' it's clean-up time!
        AddHandler Me.Unloaded, AddressOf NodeChecking_Unloaded

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        matCode = matterCode
        UpdateUserSettings("ScanCaptureCaseMatter", matCode)
        mbInitialLoad = True
        If Globals.CanDoNewCase = False Then
            bNewCaseWizard.IsVisible = False
        End If
        bNewCaseWizard.Content = "New " & Globals.CaseLabel & " Wizard"
    End Sub
    ''' <summary>
    ''' Direct-upload folder constructor: the path replaces the saved folder at start-up and is
    ''' stored as ScanCaptureDirectLastSelectedFolder. mbInitialLoad stays False, so even the first
    ''' capture reads the matter code from the settings.
    ''' </summary>
    Public Sub New(ByVal selectedPath As String, Optional ByVal isDirectoryCapture As Boolean = True)

        KHPreviewControl.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()
        Crashed = False

        ' This call is required by the designer.
        InitializeComponent()
        CreateNewPreviewControl()
        Globals.ClearTempSubfolder("KHScanCapture")
        UpgradeSettings()
        _ScanLastFilePath = selectedPath
        ' Add any initialization after the InitializeComponent() call.
        SizeUpdater.Instance.WindowDispatcher = Me.Dispatcher
        ' it's clean-up time!
        AddHandler Me.Unloaded, AddressOf NodeChecking_Unloaded

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        UpdateUserSettings("ScanCaptureDirectLastSelectedFolder", selectedPath)
        isDirectUpload = True
        If Globals.CanDoNewCase = False Then
            bNewCaseWizard.IsVisible = False
        End If
        bNewCaseWizard.Content = "New " & Globals.CaseLabel & " Wizard"
    End Sub
    ''' <summary>
    ''' Direct-upload file constructor: isDirCapture False sends InitialPageLoad to
    ''' LoadFilesForDirectUpload, which binds the public selectFiles field.
    ''' </summary>
    Public Sub New(ByVal selectFiles As String())

        KHPreviewControl.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()
        Crashed = False

        ' This call is required by the designer.
        InitializeComponent()
        CreateNewPreviewControl()
        Globals.ClearTempSubfolder("KHScanCapture")
        UpgradeSettings()
        ' Add any initialization after the InitializeComponent() call.
        SizeUpdater.Instance.WindowDispatcher = Me.Dispatcher
        ' it's clean-up time!
        AddHandler Me.Unloaded, AddressOf NodeChecking_Unloaded

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler

        isDirCapture = False
        isDirectUpload = True

        ' Each pass overwrites the path, so the folder of the last file wins: C:\A\x.pdf then
        ' C:\B\y.pdf leaves C:\B. A name with no backslash makes LastIndexOf return -1 and
        ' Substring throw.
        For Each selectedFile As String In selectFiles
            _ScanLastFilePath = selectedFile.Substring(0, selectedFile.LastIndexOf("\"))
        Next
        If Globals.CanDoNewCase = False Then
            bNewCaseWizard.IsVisible = False
        End If
        bNewCaseWizard.Content = "New " & Globals.CaseLabel & " Wizard"
    End Sub

    ''' <summary>
    ''' Upgrade runs only while UpgradeRequired is set; clearing and saving the flag stops it
    ''' running on later starts.
    ''' </summary>
    Private Sub UpgradeSettings()
        If My.Settings.UpgradeRequired Then
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
            My.Settings.Save()
        End If
    End Sub
    ''' <summary>
    ''' Reads this handler's scan-capture settings into directSelectedPath and
    ''' selectedPathorFilePath. If the query returns nothing, no columns, no rows, or lacks either
    ''' folder key, SaveScanCapture seeds the rows from My.Settings and the query runs once more.
    ''' </summary>
    Private Sub LoadLastSettings()
        directSelectedPath = String.Empty
        selectedPathorFilePath = String.Empty
        Dim objKHData = New KHData
        Dim paramArrayLastFolder(0) As OleDbParameter
        paramArrayLastFolder(0) = New OleDbParameter("@Handler", LogonHandler.sHandler)
        Dim dtResult As DataTable = objKHData.FillDataTable("ky_NETGetScanCaptureUserSettings", paramArrayLastFolder, True)
        Dim datarow1() As DataRow = Nothing
        If dtResult Is Nothing Then
            SaveScanCapture()
            dtResult = Nothing
        Else
            If dtResult.Columns Is Nothing Then
                SaveScanCapture()
                dtResult = Nothing
            Else
                If dtResult.Columns.Count = 0 Then
                    SaveScanCapture()
                    dtResult = Nothing
                Else
                    If dtResult.Rows Is Nothing Then
                        SaveScanCapture()
                        dtResult = Nothing
                    Else
                        If dtResult.Rows.Count = 0 Then
                            SaveScanCapture()
                            dtResult = Nothing
                        Else
                            ' Select throws when the table has no Key column; the empty Catch
                            ' leaves datarow1 Nothing, which is treated as a missing key.
                            Try
                                datarow1 = dtResult.Select("Key='ScanCaptureDirectLastSelectedFolder'")
                            Catch
                            End Try
                            If datarow1 Is Nothing Then
                                SaveScanCapture()
                                dtResult.Dispose()
                                dtResult = Nothing
                            Else
                                If datarow1.Count = 0 Then
                                    SaveScanCapture()
                                    dtResult.Dispose()
                                    dtResult = Nothing
                                End If
                            End If
                            ' Reached only when the direct-folder key was found; the normal folder
                            ' key is then checked the same way.
                            If Not dtResult Is Nothing Then
                                Try
                                    datarow1 = dtResult.Select("Key='ScanCaptureLastSelectedFolder'")
                                Catch
                                End Try
                                If datarow1 Is Nothing Then
                                    SaveScanCapture()
                                    dtResult.Dispose()
                                    dtResult = Nothing
                                Else
                                    If Not dtResult Is Nothing AndAlso datarow1.Count = 0 Then
                                        SaveScanCapture()
                                        dtResult.Dispose()
                                        dtResult = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Second fetch after seeding; an error here leaves dtResult Nothing, so both paths stay
        ' empty.
        If dtResult Is Nothing Then
            Try
                paramArrayLastFolder = New OleDbParameter() {New OleDbParameter("@Handler", LogonHandler.sHandler)}
                dtResult = objKHData.FillDataTable("ky_NETGetScanCaptureUserSettings", paramArrayLastFolder, True)
            Catch

            End Try
        End If
        If Not dtResult Is Nothing Then
            If dtResult.Rows Is Nothing Then
                dtResult.Dispose()
                Return
            Else
                If dtResult.Rows.Count = 0 Then
                    dtResult.Dispose()
                    Return
                Else
                    Try
                        datarow1 = dtResult.Select("Key='ScanCaptureDirectLastSelectedFolder'")
                    Catch
                    End Try
                    If Not datarow1 Is Nothing Then
                        If (datarow1.Count() <> 0) Then
                            directSelectedPath = datarow1(0)("Value")
                        End If
                    End If
                    datarow1 = Nothing
                    Try
                        datarow1 = dtResult.Select("Key='ScanCaptureLastSelectedFolder'")
                    Catch
                    End Try
                    If Not datarow1 Is Nothing Then
                        If (datarow1.Count() <> 0) Then
                            selectedPathorFilePath = datarow1(0)("Value")
                        End If
                    End If
                    ' An empty or missing folder falls back to the user's Documents folder;
                    ' directSelectedPath gets no such fallback and may stay empty.
                    If String.IsNullOrEmpty(selectedPathorFilePath) Then
                        selectedPathorFilePath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    Else
                        If Not NetworkSecurity.DirectoryExists(selectedPathorFilePath) Then
                            selectedPathorFilePath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores one key/value pair for the handler. Any failure is swallowed, so a lost write shows
    ''' only as an old value on the next start.
    ''' </summary>
    Private Sub UpdateUserSettings(ByVal key As String, ByVal value As String)
        Try
            Dim objKHData = New KHData
            Dim [paramArray](2) As OleDbParameter
            [paramArray](0) = New OleDbParameter(" @Handler", LogonHandler.sHandler)
            [paramArray](1) = New OleDbParameter("@key", key)
            [paramArray](2) = New OleDbParameter("@value", value)
            objKHData.ExecuteNonQuery("Ky_NETSetUserSettings", [paramArray], True)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Writes all fifteen stored scan-capture settings for the handler. OleDb binds parameters by
    ''' position rather than by name, so this order has to match the procedure's parameter list.
    ''' </summary>
    Private Sub SaveScanCapture()
        Dim objKHData = New KHData
        Dim [paramArray](14) As OleDbParameter
        [paramArray](0) = New OleDbParameter("@Handler", LogonHandler.sHandler)
        [paramArray](1) = New OleDbParameter("@ActionCode", My.Settings.ActionCode)
        [paramArray](2) = New OleDbParameter("@MatterCode", My.Settings.MatterCode)
        [paramArray](3) = New OleDbParameter("@MatterName", My.Settings.MatterName)
        [paramArray](4) = New OleDbParameter("@ActionDescription", My.Settings.ActionDescription)
        [paramArray](5) = New OleDbParameter("@RemoveSourceFile", My.Settings.RemoveSourceFile)
        [paramArray](6) = New OleDbParameter("@ImportToSingleAction", My.Settings.ImportToSingleAction)
        [paramArray](7) = New OleDbParameter("@SetCapturedAsComplete", My.Settings.SetCapturedAsComplete)
        [paramArray](8) = New OleDbParameter("@SetAsGenerated", My.Settings.SetAsGenerated)
        [paramArray](9) = New OleDbParameter("@UseFileDate", My.Settings.UseFileDate)
        [paramArray](10) = New OleDbParameter("@HandlerCode", My.Settings.HandlerCode)
        [paramArray](11) = New OleDbParameter("@DocumentClass", My.Settings.DocumentClass)
        [paramArray](12) = New OleDbParameter("@LastSelectedFolder", My.Settings.LastSelectedFolder)
        [paramArray](13) = New OleDbParameter("@DirectLastSelectedFolder", My.Settings.DirectLastSelectedFolder)
        [paramArray](14) = New OleDbParameter("@RetainSettings", My.Settings.RetainSettings)


        objKHData.ExecuteNonQuery("ky_NETSaveScanCaptureUserSettings", [paramArray], True)
    End Sub


    ''' <summary>
    ''' Loads a folder into the tree. On the first load with a saved folder, isFormLoad skips the
    ''' dialog and opens it directly; otherwise the folder browser opens at the current folder, and
    ''' Cancel returns empty so nothing changes.
    ''' </summary>
    Private Sub LoadFolder()
        treeList.ShowLoadingPanel = True
        Me.spPreviewPanel.Children.Clear()
        Dim strFolder As String
        strFolder = selectedPathorFilePath

        Dim filesystemObj As New FileSystem
        If isFormLoad = True Then
            If (String.IsNullOrEmpty(selectedPathorFilePath)) Then
                strFolder = GetFolder(selectedPathorFilePath)
            End If
        Else
            strFolder = GetFolder(selectedPathorFilePath)
        End If
        If strFolder <> String.Empty Then
            selectedPathorFilePath = strFolder
            ' A path that no longer exists gives a warning and leaves the current tree as it was.
            If NetworkSecurity.DirectoryExists(selectedPathorFilePath) Then

                Me.DataContext = Nothing
                filesystemObj.selectedPath = selectedPathorFilePath
                ' Starts FolderSystemItemModel's shared clock; each folder it builds checks it and
                ' sets bTimeout once more than 19 whole seconds have passed.
                FolderSystemItemModel.dTimeoutStart = DateTime.Now
                FolderSystemItemModel.bTimeout = False
                filesystemObj.LoadFolders()
                Dim dTime2 = DateTime.Now
                ' On a timeout the statics go back to MinValue and False, which turns the limit
                ' off for later walks that do not arm the clock. The partial tree is never bound.
                If FolderSystemItemModel.bTimeout = True Then
                    FolderSystemItemModel.bTimeout = False
                    FolderSystemItemModel.dTimeoutStart = DateTime.MinValue
                    treeList.ShowLoadingPanel = False
                    MsgBox("You appear to have selected a folder with many subfolders and files in it" + vbNewLine + vbNewLine + "It contains too many folders and files to process" + vbNewLine + vbNewLine + "Please select a different folder to scan", MsgBoxStyle.Critical, "Cannot load this folder")
                    Exit Sub
                End If
                ' Clock and flag are re-armed around the binding and checked once more, so a
                ' timeout set while the tree binds is reported the same way.
                FolderSystemItemModel.dTimeoutStart = DateTime.Now
                FolderSystemItemModel.bTimeout = False

                Me.DataContext = filesystemObj
                If FolderSystemItemModel.bTimeout = True Then
                    FolderSystemItemModel.bTimeout = False
                    FolderSystemItemModel.dTimeoutStart = DateTime.MinValue
                    treeList.ShowLoadingPanel = False
                    MsgBox("You appear to have selected a folder with many subfolders and files in it" + vbNewLine + vbNewLine + "It contains too many folders and files to process" + vbNewLine + vbNewLine + "Please select a different folder to scan", MsgBoxStyle.Critical, "Cannot load this folder")
                    Exit Sub
                End If
                ' Cleared before returning so no later walk inherits this clock.
                FolderSystemItemModel.bTimeout = False
                FolderSystemItemModel.dTimeoutStart = DateTime.MinValue
                Me.ExpandNodeToFirstLevel()
                bTxtPath.EditValue = selectedPathorFilePath
                ' Only a successfully bound folder is shown in the path box and saved as
                ' ScanCaptureLastSelectedFolder.
                UpdateUserSettings("ScanCaptureLastSelectedFolder", selectedPathorFilePath)
            Else
                System.Windows.MessageBox.Show("The folder " & selectedPathorFilePath & " does not exist", "Evlavel - Capture Documents", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
            End If

        End If
        treeList.ShowLoadingPanel = False
    End Sub
    ''' <summary>
    ''' Expands only root nodes, those with no parent at level 0, so the chosen folder opens one
    ''' level. After more than 19 whole seconds the walk stops with a warning, leaving later roots
    ''' collapsed.
    ''' </summary>
    Private Sub ExpandNodeToFirstLevel()
        Dim dTimeStart As DateTime = DateTime.Now
        Dim iterator = New TreeListNodeIterator(Me.view.Nodes, True)
        While iterator.MoveNext()
            Dim dTimeEnd As DateTime = DateTime.Now
            If DateDiff(DateInterval.Second, dTimeStart, dTimeEnd) > 19 Then 'There are too many files here
                treeList.ShowLoadingPanel = False
                MsgBox("You appear to have selected a folder with many subfolders and files in it" + vbNewLine + vbNewLine + "It contains too many folders and files to process" + vbNewLine + vbNewLine + "Please select a different folder to scan", MsgBoxStyle.Critical, "Cannot load this folder")
                Exit Sub
            End If
            If iterator.Current.ParentNode Is Nothing Then
                If iterator.Current.Level <= 0 Then
                    iterator.Current.IsExpanded = True
                End If
            End If
        End While
    End Sub
    ''' <summary>
    ''' Lets the user pick any number of files and shows them as a flat list of root nodes. On
    ''' Cancel the previous tree stays, but the preview pane has already been cleared.
    ''' </summary>
    Private Sub LoadFiles()
        treeList.ShowLoadingPanel = True
        Me.spPreviewPanel.Children.Clear()
        Dim filesystemObj As New FileSystem

        BrowseFiles = New System.Windows.Forms.OpenFileDialog
        BrowseFiles.Multiselect = True ' To allow selection of multiple files
        If BrowseFiles.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            filesystemObj.selectedFiles = BrowseFiles.FileNames
            filesystemObj.LoadFiles()

            Me.DataContext = filesystemObj
            Me.treeList.View.ExpandAllNodes()
        End If
        treeList.ShowLoadingPanel = False
    End Sub
    ''' <summary>
    ''' Loads a folder for direct upload and, when isAllChecked is True, checks every node so
    ''' capture can run at once. directSelectedPath is walked instead of the current folder when it
    ''' is set, while the existence test still looks at selectedPathorFilePath.
    ''' </summary>
    Private Sub LoadFolderForDirectUpload(ByVal isAllChecked As Boolean)
        treeList.ShowLoadingPanel = True
        Me.spPreviewPanel.Children.Clear()
        Dim filesystemObj As New FileSystem

        If selectedPathorFilePath <> String.Empty Or directSelectedPath <> String.Empty Then
            If NetworkSecurity.DirectoryExists(selectedPathorFilePath) Then

                Me.DataContext = Nothing


                If isDirectUpload = True And directSelectedPath.Length > 0 Then
                    filesystemObj.selectedPath = directSelectedPath

                Else
                    filesystemObj.selectedPath = selectedPathorFilePath
                End If

                ' LoadFolderForDirectUpload never arms the clock; while it is MinValue, as
                ' LoadFolder leaves it, this walk runs to the end however large the folder is.
                filesystemObj.LoadFolders()
                Me.DataContext = filesystemObj
                ExpandNodeToFirstLevel()
                If isAllChecked = True Then
                    treeList.View.CheckAllNodes()
                End If

            End If
        Else
            System.Windows.MessageBox.Show("The folder " & selectedPathorFilePath & " does not exist", "Evlavel - Capture Documents", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
        End If
        treeList.ShowLoadingPanel = False
    End Sub
    ''' <summary>
    ''' Binds the public selectFiles list, expands it and checks every file so they are ready for
    ''' capture.
    ''' </summary>
    Private Sub LoadFilesForDirectUpload()
        treeList.ShowLoadingPanel = True
        Dim filesystemObj As New FileSystem

        filesystemObj.selectedFiles = selectFiles
        filesystemObj.LoadFiles()
        Me.DataContext = filesystemObj
        Me.treeList.View.ExpandAllNodes()
        Me.treeList.View.CheckAllNodes()
        treeList.ShowLoadingPanel = False
    End Sub
    ''' <summary>
    ''' Returns the chosen folder, or an empty string on Cancel, which callers treat as no change.
    ''' </summary>
    Public Function GetFolder(ByVal strStartingFolder As String)

        BrowseFolder = New System.Windows.Forms.FolderBrowserDialog
        BrowseFolder.SelectedPath = strStartingFolder
        If BrowseFolder.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return BrowseFolder.SelectedPath
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Drops SizeUpdater's queued work when the window unloads.
    ''' </summary>
    Private Sub NodeChecking_Unloaded(sender As Object, e As RoutedEventArgs)
        ' empty the tasks
        SizeUpdater.Instance.ClearTasks()
    End Sub
    ''' <summary>
    ''' File nodes have no children, so their expand button is hidden as each node is added.
    ''' </summary>
    Private Sub view_NodeChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeChangedEventArgs)
        If (e.ChangeType = NodeChangeType.Add) Then
            If (TryCast(e.Node.Content, FileSystemItemModelBase).ItemType = "File") Then
                e.Node.IsExpandButtonVisible = DevExpress.Utils.DefaultBoolean.False
            End If
        End If
    End Sub
    Private WithEvents ucPreviewControl As KHPreviewControl.PreviewControl
    ''' <summary>
    ''' Runs from the debounce tick and after a capture. It first applies a rename pending in
    ''' _rowhandle: a blank FileName is reset to the part of Name before the first dot and the
    ''' method stops, so "scan.v2.pdf" gives "scan"; otherwise ChangeDocumentName renames on disk.
    ''' Then the focused row is previewed if it is a file. Every error is swallowed.
    ''' </summary>
    Private Sub TreeListSelectionChanged()
        Try
            If _rowhandle.HasValue Then
                Dim selectedrow As FileSystemItemModel = treeList.GetRow(_rowhandle.Value)
                If Not selectedrow Is Nothing Then
                    If selectedrow.FileName Is Nothing Then
                        Dim filename1() = selectedrow.Name.Split(".")
                        selectedrow.FileName = filename1(0)
                        treeList.RefreshRow(_rowhandle.Value)
                        _rowhandle = Nothing
                        Exit Sub
                    Else
                        ChangeDocumentName(selectedrow.FileName, selectedrow.FullName, selectedrow.FileType)
                        _rowhandle = Nothing
                    End If
                End If
            End If
            If treeList.View.FocusedRowData IsNot Nothing Then
                If treeList.View.FocusedRowData.Row IsNot Nothing Then
                    If TryCast(treeList.View.FocusedRowData.Row, FileSystemItemModelBase).ItemType = "File" Then

                        Dim sFileExtension As String = TryCast(treeList.View.FocusedRowData.Row, FileSystemItemModelBase).FileType
                        Dim sFileName As String = TryCast(treeList.View.FocusedRowData.Row, FileSystemItemModelBase).Name
                        Dim sFilePath As String = TryCast(treeList.View.FocusedRowData.Row, FileSystemItemModelBase).FullName
                        Dim sDocType As String = sFileExtension.ToUpper
                        ucPreviewControl.PreviewFile(sFilePath, sFilePath, GetDocType(sFilePath), "", 0)

                        ' The control is re-added after loading so the pane holds only the current
                        ' preview.
                        spPreviewPanel.Children.Clear()
                        spPreviewPanel.Children.Add(ucPreviewControl)

                    End If

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One-shot 50 ms Windows Forms timer, replaced on every selection change, so a run of quick
    ''' moves previews only the row where focus settles. Its Tick runs on the UI thread.
    ''' </summary>
    Private WithEvents dtSelectionChanged As Windows.Forms.Timer
    ''' <summary>
    ''' Restarts the debounce: the old timer is stopped and disposed before a fresh one starts.
    ''' </summary>
    Private Sub treeList_CurrentItemChanged(sender As Object, e As DevExpress.Xpf.Grid.CurrentItemChangedEventArgs) Handles treeList.CurrentItemChanged
        If Not dtSelectionChanged Is Nothing Then
            Try
                dtSelectionChanged.Stop()
            Catch ex As Exception
            End Try
            Try
                dtSelectionChanged.Dispose()
            Catch ex As Exception
            End Try
        End If
        dtSelectionChanged = New Windows.Forms.Timer
        dtSelectionChanged.Interval = 50
        dtSelectionChanged.Start()
    End Sub
    ''' <summary>
    ''' Same restart as CurrentItemChanged; either event arriving within 50 ms pushes the preview
    ''' back again.
    ''' </summary>
    Private Sub treeList_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles treeList.SelectedItemChanged
        If Not dtSelectionChanged Is Nothing Then
            Try
                dtSelectionChanged.Stop()
            Catch ex As Exception
            End Try
            Try
                dtSelectionChanged.Dispose()
            Catch ex As Exception
            End Try
        End If
        dtSelectionChanged = New Windows.Forms.Timer
        dtSelectionChanged.Interval = 50
        dtSelectionChanged.Start()
    End Sub
    ''' <summary>
    ''' Disposes and clears the timer before the work, so it fires once and the next selection
    ''' change starts with a new timer.
    ''' </summary>
    Private Sub dtSelectionChanged_Tick(sender As Object, e As EventArgs) Handles dtSelectionChanged.Tick
        If Not dtSelectionChanged Is Nothing Then
            Try
                dtSelectionChanged.Stop()
            Catch ex As Exception
            End Try
            Try
                dtSelectionChanged.Dispose()
            Catch ex As Exception
            End Try
            dtSelectionChanged = Nothing
        End If
        TreeListSelectionChanged()
    End Sub
    Private Sub treeList_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListSelectionChangedEventArgs) Handles treeList.SelectionChanged

    End Sub
    ''' <summary>
    ''' Replaces the preview pane with an ExcelViewer for a fixed spreadsheet file.
    ''' </summary>
    Private Sub bOpenExcel_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bOpenExcel.ItemClick
        Dim objSectionChanged As New ExcelViewer("C:\JSmith\Evlavel Make Estimate Effort.xlsx")


        Me.spPreviewPanel.Children.Clear()
        Me.spPreviewPanel.Children.Add(objSectionChanged)
    End Sub

    ''' <summary>
    ''' Crashed is checked after the folder load; when set, the hosting window closes.
    ''' </summary>
    Private Sub bOpen_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bOpen.ItemClick
        LoadFolder()
        If Crashed = True Then
            Dim win As Window = Window.GetWindow(Me)
            win.Close()
        End If


    End Sub
    Private Sub bNew_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bNew.ItemClick
        LoadFiles()
    End Sub

    ''' <summary>
    ''' Opens the case wizard modally; nothing here reacts to its result.
    ''' </summary>
    Private Sub bNewCaseWizard_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bNewCaseWizard.ItemClick
        Dim oWindow As New NewCaseWizard
        oWindow.ShowDialog()
    End Sub
    ''' <summary>
    ''' Gathers every checked file into objSelectedFiles and opens the capture dialog with it.
    ''' </summary>
    Private Sub SmartExpandNodes(ByVal minChildCount As Integer)
        treeList.ShowLoadingPanel = True
        ' Steps one cell on and back so an edit still open in the grid is closed before node
        ' values are read.
        treeList.View.MoveNextCell()
        treeList.View.MovePrevCell()
        ' The table is rebuilt on every call; the column order here must match the value order in
        ' Rows.Add below.
        Me.objSelectedFiles.Rows.Clear()
        Me.objSelectedFiles.Columns.Clear()
        Dim dcSelectedFileName As DataColumn = New DataColumn("SelectedFileName", GetType(String))
        Dim dcSelectedFilePath As DataColumn = New DataColumn("SelectedFilePath", GetType(String))
        Dim dcUserEditedFileName As DataColumn = New DataColumn("UserEditedFileName", GetType(String))
        Dim dcSelectedFileExtn As DataColumn = New DataColumn("SelectedFileExtension", GetType(String))
        Dim dcFileDocClass As DataColumn = New DataColumn("FileDocClass", GetType(String))
        Dim dcFileCreatedOn As DataColumn = New DataColumn("FileCreatedOn", GetType(String))
        Dim dcFileModifyDate As DataColumn = New DataColumn("FileModifyDate", GetType(String))
        Dim dcFileLastAccessed As DataColumn = New DataColumn("FileLastAccessed", GetType(String))
        Me.objSelectedFiles.Columns.Add(dcSelectedFileName)
        Me.objSelectedFiles.Columns.Add(dcSelectedFilePath)
        Me.objSelectedFiles.Columns.Add(dcUserEditedFileName)
        Me.objSelectedFiles.Columns.Add(dcSelectedFileExtn)
        Me.objSelectedFiles.Columns.Add(dcFileDocClass)
        Me.objSelectedFiles.Columns.Add(dcFileCreatedOn)
        Me.objSelectedFiles.Columns.Add(dcFileModifyDate)
        Me.objSelectedFiles.Columns.Add(dcFileLastAccessed)
        Try

            treeList.View.ExpandAllNodes()
            Dim nodeIterator = New TreeListNodeIterator(view.Nodes, True)
            While nodeIterator.MoveNext()
                ' Only checked leaf nodes whose item is a File are taken; a checked folder
                ' contributes only through its checked files.
                If nodeIterator.Current.IsChecked = True Then
                    If nodeIterator.Current.HasChildren = False Then
                        If CType(nodeIterator.Current.Content, FileSystemItemModelBase).ItemType = "File" Then

                            Dim nodevalOne As FileSystemItemModelBase = nodeIterator.Current.Content
                            Dim sDescription As String
                            Dim sFileName As String
                            ' A file with no FileName cancels the whole capture, not just that
                            ' file, and no dialog opens.
                            If Not treeList.View.GetNodeValue(nodeIterator.Current, "FileName") Is Nothing Then
                                sFileName = treeList.View.GetNodeValue(nodeIterator.Current, "FileName").ToString
                            Else
                                treeList.ShowLoadingPanel = False
                                MessageBox.Show("Please enter name for the selected document.", "Evlavel - Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                                Exit Sub
                            End If
                            ' Holds the document class CODE, the lookup's ValueMember. An
                            ' unset class is empty, and the capture dialog's class stands in
                            ' for it.
                            sDescription = treeList.View.GetNodeValue(nodeIterator.Current, "Description").ToString
                            ' Dates are stored as text, since every column here is typed String.
                            Me.objSelectedFiles.Rows.Add(nodevalOne.Name, nodevalOne.FullName, sFileName, nodevalOne.FileType, sDescription, nodevalOne.CreatedOn, nodevalOne.ModifyDate, nodevalOne.LastAccessedOn)
                        End If
                    End If
                End If
            End While

            treeList.ShowLoadingPanel = False
            If objSelectedFiles.Rows.Count > 0 Then
                ' After the first capture, or from the start when mbInitialLoad was never set, the
                ' handler's ScanCaptureCaseMatter setting replaces matCode; an empty result keeps
                ' the current code.
                If mbInitialLoad = False Then
                    Dim objKHData = New KHData
                    Dim [paramArray](1) As OleDbParameter
                    [paramArray](0) = New OleDbParameter("@Handler", LogonHandler.sHandler)
                    [paramArray](1) = New OleDbParameter("@key", "ScanCaptureCaseMatter")


                    Dim result = objKHData.ExecuteScalar("Ky_NETGetUserSettings", [paramArray], True)
                    If Not String.IsNullOrEmpty(result) Then
                        matCode = result
                    End If

                End If
                mbInitialLoad = False
                ' The dialog receives both remembered folders and the matter code along with the
                ' file table.
                Dim objDXItem As New DXItem(Me.objSelectedFiles, selectedPathorFilePath, directSelectedPath, matCode)
                Dim bWindowLoaded As Boolean
                bWindowLoaded = False
                Try
                    ' If the owning window is gone or not loaded, for example while it closes, the
                    ' capture ends quietly with no message.
                    bWindowLoaded = Window.GetWindow(Me).IsLoaded
                Catch

                End Try
                If bWindowLoaded = False Then
                    Return

                End If

                Try
                    ' If setting Owner throws, the error is shown and logged only while the window
                    ' is still loaded.
                    objDXItem.Owner = Window.GetWindow(Me)
                Catch ex As Exception
                    bWindowLoaded = False
                    Try
                        bWindowLoaded = Window.GetWindow(Me).IsLoaded

                    Catch

                    End Try
                    If bWindowLoaded = False Then
                        Return
                    End If
                    MessageBox.Show("Sorry, unable to process the selected documents.", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Dim objErrorLog = New ErrorLog
                    objErrorLog.LogError(ex)
                    Return
                End Try
                ' After a confirmed capture all checks are cleared; when RemoveSourceFiles was
                ' set, the captured file nodes are first deleted from the tree and the flag reset.
                If objDXItem.ShowDialog() = True Then
                    If RemoveSourceFiles = True Then
                        MaintainFileNames(objSelectedFiles)
                        RemoveSourceFiles = False
                    End If

                    treeList.View.UncheckAllNodes()

                End If
            Else
                MessageBox.Show("Please select documents to capture.", "Evlavel - Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            treeList.ShowLoadingPanel = False
            MessageBox.Show("Sorry, unable to process the selected documents.", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim objErrorLog = New ErrorLog
            objErrorLog.LogError(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Deletes every checked file node that has a FileName, which after a capture are the nodes
    ''' just sent. Nodes are collected during the walk and deleted afterwards, since removing them
    ''' mid-iteration would change the collection being walked.
    ''' </summary>
    Private Sub MaintainFileNames(ByVal dtSelectedFiles As DataTable)
        treeList.ShowLoadingPanel = True
        Try
            Me.spPreviewPanel.Children.Clear()
            Dim nodesToDelete As New List(Of TreeListNode)
            Dim nodeIterator = New TreeListNodeIterator(view.Nodes, True)
            While nodeIterator.MoveNext()
                If nodeIterator.Current.IsChecked = True Then
                    If nodeIterator.Current.HasChildren = False Then
                        If CType(nodeIterator.Current.Content, FileSystemItemModelBase).ItemType = "File" Then
                            If Not treeList.View.GetNodeValue(nodeIterator.Current, "FileName") Is Nothing Then
                                If Not nodeIterator.Current Is Nothing Then

                                    nodesToDelete.Add(nodeIterator.Current)

                                End If
                            End If
                        End If
                    End If
                End If
            End While
            ' Each deletion is wrapped in its own BeginDataUpdate and EndDataUpdate pair.
            For Each nodeToDelete As TreeListNode In nodesToDelete
                treeList.BeginDataUpdate()
                treeList.View.DeleteNode(nodeToDelete, True)
                treeList.EndDataUpdate()
            Next
        Catch ex As Exception
            Dim objErrorLog = New ErrorLog
            objErrorLog.LogError(ex)
            MessageBox.Show("Error while refreshing the tree list", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        treeList.ShowLoadingPanel = False
    End Sub
    ''' <summary>
    ''' Capture button. It closes any open edit and applies a pending rename when FileName differs
    ''' from Name before its first dot, so "scan.pdf" with FileName "scan" counts as unchanged. A
    ''' blank FileName is reset and the click stops there; otherwise the capture runs and the
    ''' preview refreshes. Errors are swallowed.
    ''' </summary>
    Private Sub bTest_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAssignDocuments.ItemClick
        Try
            treeList.View.MoveNextCell()
            treeList.View.MovePrevCell()
            If _rowhandle.HasValue Then
                Dim selectedrow As FileSystemItemModel = treeList.GetRow(_rowhandle.Value)
                Dim CurrentVal As String
                Dim NewVal As Object
                CurrentVal = selectedrow.FileName
                NewVal = selectedrow.Name.Split(".")
                If Not CurrentVal = NewVal(0) Then
                    If _rowhandle.HasValue Then
                        If selectedrow IsNot Nothing Then
                            If selectedrow.FileName Is Nothing Then
                                Dim filename1() = selectedrow.Name.Split(".")
                                selectedrow.FileName = filename1(0)
                                treeList.RefreshRow(_rowhandle.Value)
                                _rowhandle = Nothing
                                Exit Sub
                            Else
                                ChangeDocumentName(selectedrow.FileName, selectedrow.FullName, selectedrow.FileType)
                                _rowhandle = Nothing
                            End If
                        End If
                    End If
                End If
            End If
            SmartExpandNodes(1)
            TreeListSelectionChanged()
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Filters the tree down to checked rows; bRemoveFilter clears the filter again.
    ''' </summary>
    Private Sub bShowSelectedFiles_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bShowSelectedFiles.ItemClick
        Me.treeList.FilterString = "[Checked] = 'True'"

    End Sub
    Private Sub bRemoveFilter_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bRemoveFilter.ItemClick
        Me.treeList.FilterString = ""
    End Sub
    ''' <summary>
    ''' Document classes for the class lookup, read fresh each time the editor loads.
    ''' </summary>
    Public Function LoadDocClassLookup() As DataTable
        Dim dtResult As New DataTable
        Dim objKHData = New KHData
        dtResult = objKHData.FillDataTable("spGetDocumentClassesLookup", True)


        Return dtResult
    End Function
    Private Sub cboDocClass_Loaded(sender As Object, e As RoutedEventArgs)
        ' Items show DESCRIPTION, while the value written to the row is CODE.
        cboDocClass.ItemsSource = LoadDocClassLookup()
        cboDocClass.DisplayMember = "DESCRIPTION"
        cboDocClass.ValueMember = "CODE"
    End Sub
    ''' <summary>
    ''' Folder the tree shows, saved as ScanCaptureLastSelectedFolder; LoadLastSettings fills it,
    ''' with a Documents fallback.
    ''' </summary>
    Private selectedPathorFilePath As String
    ''' <summary>
    ''' Saved ScanCaptureDirectLastSelectedFolder; when non-empty, direct folder uploads walk it
    ''' instead of selectedPathorFilePath.
    ''' </summary>
    Private directSelectedPath As String
    ''' <summary>
    ''' Folder handed in by the direct-upload constructors; at start-up it replaces the saved
    ''' folder.
    ''' </summary>
    Private _ScanLastFilePath As String = ""
    Private BrowseFolder As System.Windows.Forms.FolderBrowserDialog
    Private BrowseFiles As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' True until InitialPageLoad finishes; lets the first LoadFolder open the saved folder without
    ''' a dialog.
    ''' </summary>
    Dim isFormLoad As Boolean = True
    ''' <summary>
    ''' False only for the file-list constructor; it picks files over a folder for a direct upload.
    ''' </summary>
    Dim isDirCapture As Boolean = True
    ''' <summary>
    ''' Set by the path and file-list constructors; InitialPageLoad then loads without asking.
    ''' </summary>
    Dim isDirectUpload As Boolean = False
    ''' <summary>
    ''' File list bound by LoadFilesForDirectUpload.
    ''' </summary>
    Public selectFiles As String()
    Dim str As String
    Public Property MyTextData As String
        Get
            Return str
        End Get
        Set(ByVal value As String)
            str = value
        End Set
    End Property
    ''' <summary>
    ''' Logs each unhandled exception in the app domain while the window is open, then sets
    ''' DoHandle.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Dim ex As Exception = CType(args.ExceptionObject, Exception)
        DoHandle = True
        Dim objErrorLog = New ErrorLog
        objErrorLog.LogError(ex)
        Dim blnError As Boolean = DoHandle

    End Sub
    Public Property DoHandle As Boolean
        Get
            Return m_DoHandle
        End Get
        Set(value As Boolean)
            m_DoHandle = value
        End Set
    End Property
    Private WithEvents dtInitialLoad As Windows.Forms.Timer
    Dim mbLoading As Boolean
    Private matCode As String
    ''' <summary>
    ''' Row handle of a File Name edit still waiting to be applied; view_CellValueChanged sets it
    ''' and it is cleared once the rename or reset has been handled.
    ''' </summary>
    Private _rowhandle As Integer? = Nothing
    Private m_DoHandle As Boolean
    ''' <summary>
    ''' Rows of the current capture, rebuilt by SmartExpandNodes and handed to the capture dialog.
    ''' </summary>
    Private objSelectedFiles As New DataTable

    ''' <summary>
    ''' Start-up sequence, run once from the initial-load timer. A logon failure stops it before any
    ''' settings are read.
    ''' </summary>
    Private Sub InitialPageLoad()
        BusyOrNot.SetBusy()
        mbLoading = True
        EvlavelLogon()
        If mbLogonFailed Then
            mbLoading = False
            Exit Sub
        End If
        LoadLastSettings()

        ' Direct upload: the constructor's path overrides the saved folder, and the load runs
        ' without prompting, checking every node.
        If isDirectUpload = True Then
            If _ScanLastFilePath <> "" Then
                selectedPathorFilePath = _ScanLastFilePath
                bTxtPath.EditValue = selectedPathorFilePath
            End If

            If isDirCapture = True Then
                LoadFolderForDirectUpload(True)
            Else
                LoadFilesForDirectUpload()
            End If
        Else
            ' Browse mode with a known folder opens it straight away; with none the user chooses
            ' folders (Yes), files (No) or nothing (Cancel).
            If selectedPathorFilePath <> String.Empty Then
                LoadFolder()
                If Crashed = True Then
                    Dim win As Window = Window.GetWindow(Me)
                    win.Close()
                    Exit Sub
                End If
            Else
                Dim myResult As MessageBoxResult
                myResult = MessageBox.Show("Do you want to capture files or folders? Click Yes to capture folders, No to capture files", "Capture", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

                If myResult = MessageBoxResult.Yes Then
                    LoadFolder()
                    If Crashed = True Then
                        Dim win As Window = Window.GetWindow(Me)
                        win.Close()
                        Exit Sub
                    End If
                ElseIf myResult = MessageBoxResult.No Then
                    LoadFiles()
                End If
            End If
        End If
        ' From here on LoadFolder always shows the folder dialog.
        isFormLoad = False
        mbLoading = False

    End Sub
    ''' <summary>
    ''' Stops and clears the timer before loading so the start-up runs only once, even if loading
    ''' takes longer than the interval.
    ''' </summary>
    Private Sub dtInitialLoad_Tick(sender As Object, e As EventArgs) Handles dtInitialLoad.Tick
        dtInitialLoad.Stop()
        dtInitialLoad.Enabled = False
        dtInitialLoad = Nothing
        InitialPageLoad()
    End Sub
    ''' <summary>
    ''' Raised from Closed with this window as its argument, so a listener can tell which window
    ''' closed.
    ''' </summary>
    Public Event RaiseOnScanCaptureWindowCloseEvent(ByVal oMe As MainWindow)

    Private mbInitialLoad As Boolean
    Private mbLogonFailed As Boolean
    ''' <summary>
    ''' Defers InitialPageLoad through a 1 ms Windows Forms timer, so it runs from the message loop
    ''' after Loaded returns and the window is activated; any timer left from an earlier Loaded is
    ''' stopped first.
    ''' </summary>
    Private Sub DXRibbonWindow_Loaded(sender As Object, e As RoutedEventArgs)
        If Not dtInitialLoad Is Nothing Then
            dtInitialLoad.Stop()
            dtInitialLoad.Enabled = False
            dtInitialLoad = Nothing
        End If
        Me.Activate()

        dtInitialLoad = New System.Windows.Forms.Timer
        dtInitialLoad.Interval = 1
        dtInitialLoad.Enabled = True
    End Sub
    ''' <summary>
    ''' Writes a shortcut file into the user's SendTo folder, pointing at ScanCaptureApp.exe beside
    ''' this assembly and using an icon from its Images\Icons folder. Failures are shown and logged.
    ''' </summary>
    Private Sub CreateSendToShortcut()
        Try
            Dim wshShell As New IWshRuntimeLibrary.WshShellClass()

            Dim shortcut As IWshRuntimeLibrary.IWshShortcut = CType(wshShell.CreateShortcut(Environment.GetFolderPath(Environment.SpecialFolder.SendTo) + "\Evlavel - Capture documents.lnk"), IWshRuntimeLibrary.IWshShortcut)
            shortcut.TargetPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "//ScanCaptureApp.exe"

            Dim strIconLocation As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "//ScanCaptureApp.exe"
            ' Cuts at the last "//", back to the assembly folder, e.g.
            ' "C:\App//ScanCaptureApp.exe" gives "C:\App".
            strIconLocation = strIconLocation.Substring(0, strIconLocation.LastIndexOf("//"))
            shortcut.IconLocation = strIconLocation + "\Images\Icons\KHLogoSC.ico"
            shortcut.Description = "Evlavel - Capture Documents"

            shortcut.Save()
            MessageBox.Show("Evlavel - Capture documents shortcut created on windows context menu.", "Evlavel - Capture Documents", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Sorry, shortcut creation on windows context menu failed.", "Evlavel - Capture Documents", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim objErrorLog = New ErrorLog
            objErrorLog.LogError(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Keys pass to the grid only on file rows; on a folder row they are marked handled, so the
    ''' grid does not act on them. Errors are ignored.
    ''' </summary>
    Private Sub treeList_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles treeList.PreviewKeyDown
        Try
            If treeList.View.FocusedRowData IsNot Nothing Then
                If treeList.View.FocusedRowData.Row IsNot Nothing Then
                    If TryCast(treeList.View.FocusedRowData.Row, FileSystemItemModelBase).ItemType = "File" Then
                        e.Handled = False
                    Else
                        e.Handled = True
                    End If

                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub bShortCut_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bShortCut.ItemClick
        CreateSendToShortcut()
    End Sub

    Private Sub bCheckAll_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bCheckAll.ItemClick
        treeList.View.CheckAllNodes()
    End Sub

    Private Sub bUnCheckAll_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bUnCheckAll.ItemClick
        treeList.View.UncheckAllNodes()
    End Sub

    Private Sub mainWindow_ContentRendered_1(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' The AppDomain event is process-wide, so the handler is removed here or it would keep
    ''' referencing and logging through this closed window.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        RaiseEvent RaiseOnScanCaptureWindowCloseEvent(Me)
    End Sub

    ''' <summary>
    ''' Adopts the typed path as the current folder and saves it without reloading the tree; the
    ''' next folder dialog starts there.
    ''' </summary>
    Private Sub bPathOk_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bPathOk.ItemClick
        UpdateUserSettings("ScanCaptureLastSelectedFolder", bTxtPath.EditValue)
        selectedPathorFilePath = bTxtPath.EditValue
        treeList.Focus()
        bPathOk.IsVisible = False
        bPathCancel.IsVisible = False
    End Sub

    ''' <summary>
    ''' Restores the path box to the current folder and hides the confirm buttons.
    ''' </summary>
    Private Sub bPathCancel_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bPathCancel.ItemClick
        bTxtPath.EditValue = selectedPathorFilePath
        treeList.Focus()
        bPathOk.IsVisible = False
        bPathCancel.IsVisible = False
    End Sub

    ''' <summary>
    ''' Leaving the path box shows the OK and Cancel buttons so the typed path can be confirmed or
    ''' discarded.
    ''' </summary>
    Private Sub Editor_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        btnFilePath.IsVisible = True
        bPathOk.IsVisible = True
        bPathCancel.IsVisible = True
    End Sub
    ''' <summary>
    ''' Renames the file on disk to the edited FileName plus its FileType, keeping the row's
    ''' FileName, FullName and Name in step. Nothing happens when the handler's
    ''' ScanCaptureSourceFileRename setting is exactly "False". Needs _rowhandle set; every error is
    ''' swallowed.
    ''' </summary>
    Private Sub ChangeDocumentName(ByVal filename As String, ByVal filepath As String, ByVal filetype As String)
        Try
            Dim objKHData = New KHData
            Dim [paramArray](1) As OleDbParameter
            [paramArray](0) = New OleDbParameter("@Handler", LogonHandler.sHandler)
            [paramArray](1) = New OleDbParameter("@key", "ScanCaptureSourceFileRename")


            Dim result As String = objKHData.ExecuteScalar("Ky_NETGetUserSettings", [paramArray], True)
            If result = "False" Then
                Exit Sub
            End If
            Dim selectedrow As FileSystemItemModel = treeList.GetRow(_rowhandle.Value)

            ' The last path segment is the file's current name on disk.
            Dim completefile As String() = filepath.Split("\")
            Dim filenames As String = completefile(completefile.Count - 1)
            Dim editedfilepath As String
            ' A True result rejects the name, resets FileName from Name and refocuses the row.
            If RemoveInvalidCharacter(filename) Then
                System.Windows.MessageBox.Show("This file name can't contain any of the following characters  / \ < > : * | ; ", "Evlavel - Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)

                Dim filename1() = selectedrow.Name.Split(".")
                selectedrow.FileName = filename1(0)
                treeList.RefreshRow(_rowhandle.Value)
                treeList.SelectItem(_rowhandle.Value)
                treeList.View.FocusedRowHandle = _rowhandle.Value
                _rowhandle = Nothing

                Exit Sub
            End If
            ' Example: C:\Scans\a.pdf with FileName "Invoice" and FileType ".PDF" gives
            ' C:\Scans\Invoice.PDF.
            editedfilepath = filepath.Replace(filenames, filename + filetype)

            ' On a clash, suffixes (1) to (100) are tried and the first free one is offered: Yes
            ' renames to it, No restores the old FileName. If all 100 are taken the loop ends
            ' without asking and the steps below run.
            If NetworkSecurity.FileExists(editedfilepath) Then
                For i As Integer = 1 To 100
                    Dim filenames1 As String = filename + " (" + i.ToString + ")"
                    If Not NetworkSecurity.FileExists(filepath.Replace(filenames, filenames1 + filetype)) Then
                        Dim messageresult As MessageBoxResult = MessageBox.Show("There is already a file with the same name in this location. Do you want to rename " + filenames + " to " + filenames1 + filetype, "Rename File", System.Windows.MessageBoxButton.YesNo)
                        Select Case messageresult
                            Case MessageBoxResult.Yes
                                filenames1 = filename + " (" + i.ToString + ")"

                                If Not NetworkSecurity.FileExists(filepath) Then
                                    System.Windows.MessageBox.Show("File Not Found.", "Evlavel - Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                                    Dim filename1() = selectedrow.Name.Split(".")
                                    selectedrow.FileName = filename1(0)
                                    treeList.RefreshRow(_rowhandle.Value)
                                    treeList.SelectItem(_rowhandle.Value)
                                    treeList.View.FocusedRowHandle = _rowhandle.Value
                                    _rowhandle = Nothing
                                    Return
                                End If

                                selectedrow.FileName = filenames1
                                selectedrow.FullName = filepath.Replace(filenames, filenames1 + filetype)
                                selectedrow.Name = filenames1 + filetype

                                ' RenameFile takes a bare new name, not a path, so the file stays
                                ' in its folder.
                                FileIO.FileSystem.RenameFile(filepath, filenames1 + filetype)

                                treeList.RefreshRow(_rowhandle.Value)
                                treeList.SelectItem(_rowhandle.Value)
                                treeList.View.FocusedRowHandle = _rowhandle.Value
                                _rowhandle = Nothing
                                Exit Sub

                            Case MessageBoxResult.No
                                Dim filename1() = selectedrow.Name.Split(".")
                                selectedrow.FileName = filename1(0)
                                treeList.RefreshRow(_rowhandle.Value)
                                treeList.SelectItem(_rowhandle.Value)
                                treeList.View.FocusedRowHandle = _rowhandle.Value
                                _rowhandle = Nothing
                                Exit Sub
                        End Select
                    End If
                Next
            End If


            ' A file open elsewhere is left as it is; the row keeps the edited FileName and
            ' _rowhandle stays set.
            If IsFileinUse(filepath) = True Then
                MessageBox.Show("Cannot rename the file '" + filepath + "' because it is being used by another process. " & vbCrLf & "Please make sure the source file is closed and try renaming.", "Evlavel - Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                Exit Sub
            End If
            If NetworkSecurity.FileExists(filepath) Then

                FileIO.FileSystem.RenameFile(filepath, filename + filetype)
                selectedrow.FileName = filename
                selectedrow.FullName = editedfilepath
                selectedrow.Name = filename + filetype
            Else
                System.Windows.MessageBox.Show("File Not Found.", "Evlavel - Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                Exit Sub

            End If
            treeList.RefreshRow(_rowhandle.Value)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns True when the name contains any of / \ : * ? &lt; &gt; | or a double quote; for
    ''' example "a:b" gives True and "scan 01" gives False.
    ''' </summary>
    Public Function RemoveInvalidCharacter(ByVal FileName As String) As String
        Dim invalidChars As String() = {"/", "\", ":", "*", "?", "\", "<", ">", "|", """"}

        For i As Integer = 0 To invalidChars.Length - 1

            If FileName.Contains(invalidChars(i)) = True Then
                Return True
            End If
        Next
        Return False
    End Function


    Private Function IsFileinUse(ByVal _file As String) As Boolean

        Return NetworkSecurity.FileIsInUse(_file)
    End Function
    ''' <summary>
    ''' Remembers the first selected row when the File Name column changes; the rename itself waits
    ''' for the next debounce tick or capture click.
    ''' </summary>
    Private Sub view_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListCellValueChangedEventArgs) Handles view.CellValueChanged
        If treeList.CurrentColumn.HeaderCaption.ToString = "File Name" Then
            _rowhandle = treeList.GetSelectedRowHandles()(0)

        End If

    End Sub

    ''' <summary>
    ''' Typing filters the tree through the view's search, and the clear icon shows only while there
    ''' is text.
    ''' </summary>
    Private Sub tbSearch_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles tbSearch.EditValueChanged
        treeList.View.SearchString = tbSearch.Text
        If Not String.IsNullOrEmpty(tbSearch.Text.ToString) Then
            tbSearchImage.Visibility = Visibility.Visible
        Else
            tbSearchImage.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Clearing the text raises EditValueChanged, which resets the search and hides the icon.
    ''' </summary>
    Private Sub tbSearchImage_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles tbSearchImage.MouseUp

        tbSearch.Text = ""

    End Sub

    ''' <summary>
    ''' Upper-case extension without the dot: C:\x\scan.pdf gives "PDF". An empty path, a name with
    ''' no extension or a path GetExtension rejects gives an empty string.
    ''' </summary>
    Private Function GetDocType(ByVal sFile As String) As String
        If (String.IsNullOrEmpty(sFile)) Then
            Return String.Empty
        End If

        Dim sExt As String = String.Empty

        Try
            sExt = System.IO.Path.GetExtension(sFile)
        Catch
        End Try

        If (String.IsNullOrEmpty(sExt)) Then
            Return String.Empty

        End If

        If sExt.Substring(0, 1) = "." Then
            sExt = sExt.Substring(1).ToUpper
        End If

        Return sExt

    End Function
#Region " IDisposable Support "
    Private disposedValue As Boolean

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes a second call do nothing; each release sits in its own Try so one
        ' failure does not skip the rest.
        If Not Me.disposedValue Then
            If disposing Then
                If Not BrowseFolder Is Nothing Then
                    Try
                        BrowseFolder.Dispose()
                    Catch
                    End Try
                    BrowseFolder = Nothing
                End If
                If Not BrowseFiles Is Nothing Then
                    Try
                        BrowseFiles.Dispose()
                    Catch
                    End Try
                    BrowseFiles = Nothing
                End If

                If Not dtInitialLoad Is Nothing Then
                    Try
                        dtInitialLoad.Stop()
                    Catch
                    End Try
                    Try
                        dtInitialLoad.Dispose()
                    Catch
                    End Try
                    dtInitialLoad = Nothing
                End If
                If Not ucPreviewControl Is Nothing Then
                    Try

                        ' The control is detached only from a Grid parent before disposal; any
                        ' other parent is left as it is.
                        Dim gridParent As System.Windows.Controls.Grid = Nothing
                        Try
                            gridParent = TryCast(ucPreviewControl.Parent, System.Windows.Controls.Grid)
                        Catch
                        End Try
                        If Not gridParent Is Nothing Then
                            Try
                                gridParent.Children.Remove(ucPreviewControl)
                            Catch
                            End Try
                        End If
                        Try
                            ucPreviewControl.Dispose()
                        Catch
                        End Try
                        ucPreviewControl = Nothing
                    Catch
                    End Try
                End If

                If Not Me.objSelectedFiles Is Nothing Then
                    Try
                        Me.objSelectedFiles.Dispose()
                    Catch
                    End Try
                    Me.objSelectedFiles = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
