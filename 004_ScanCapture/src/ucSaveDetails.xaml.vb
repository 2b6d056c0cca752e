' Collects a case, handler, action code and document class for a table of selected scanned files,
' then registers each file against that case through a stored procedure. It copies each file into
' the case's storage folder, optionally converting it to PDF, deleting the source, passing it to
' IManageHandler and linking it to document folders. matterCode is the shared state:
' LoadCasePopup, the case text box and LoadLastSettings each update it and then call
' ProcessMatterChange, which reloads the document-folder tree and raises NewMatterSelected. User
' options round-trip through the database as key/value settings. The dfControl handlers serve the
' folder tree's XML and icons.
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports ComponentLogon
Imports EvlavelData
Imports KHNetworkSecurity
Imports KHDocFolderTree
Imports KHWPFMatSearch
Imports System.Windows
Imports System.Windows.Input
Imports MessageBox = System.Windows.MessageBox
Imports System.Windows.Media.Imaging

''' <summary>
''' OK and Cancel set DialogResult on the window returned by Window.GetWindow(Me) and close it, so
''' the control has to be hosted inside a Window for either button to finish.
''' </summary>
Public Class ucSaveDetails
    Public ObjDataRow As DataRow
    ''' <summary>
    ''' Filled from KHData.DocumentNamingMethod on every OK click, with "D" when that comes back
    ''' empty. It picks how new file names are built in btnOk_Click, where any value other than "T"
    ''' is handled the same way as "D".
    ''' </summary>
    Dim docNamingMethod As String
    ''' <summary>
    ''' Read from the StorageMethod column of the case-folder row on every OK click, with "C" when
    ''' empty. "D" files into a year-and-month subfolder and "C" files into client/matter folders.
    ''' </summary>
    Dim docStorageMethod As String
    Dim clientCode As String
    ''' <summary>
    ''' Both paths are given by the caller and are only written back out, as
    ''' ScanCaptureLastSelectedFolder and ScanCaptureDirectLastSelectedFolder, by SaveUserSettings.
    ''' </summary>
    Private selectedPathorFilePath As String
    Private directSelectedPath As String
    ''' <summary>
    ''' The current matter. dfControl_GetTreeView and ReloadMatterDocFolders read it for the folder
    ''' tree, and LoadActionCodePopup scopes the action picker to it. An empty value makes
    ''' ProcessMatterChange hide the tree.
    ''' </summary>
    Public matterCode As String
    ''' <summary>
    ''' Raised at the end of every ProcessMatterChange call, whether or not a tree was shown or
    ''' reloaded.
    ''' </summary>
    Public Event NewMatterSelected()
    ''' <summary>
    ''' Starts True, so the first hover over the toggle reloads the tree.
    ''' gDocFoldersToggle_MouseEnter clears it after that reload.
    ''' </summary>
    Private mbNewMatterForDocfolders As Boolean = True
    ''' <summary>
    ''' Mirrors the PinDocFolders registry value. While True, ProcessMatterChange opens the tree
    ''' straight away, and the pin icons decide whether it collapses when the mouse leaves.
    ''' </summary>
    Private mbPinDocFolders As Boolean = False

    Public Property SelectedActionCode As String
    ''' <summary>
    ''' Has one row per file to capture. btnOk_Click reads the columns SelectedFilePath,
    ''' SelectedFileExtension, UserEditedFileName, FileDocClass, FileModifyDate and
    ''' FileLastAccessed.
    ''' </summary>
    Private dtSelectedFiles As DataTable
    ''' <summary>
    ''' matCode may be empty. When it is set, LoadLastSettings validates it and uses it in place of
    ''' the matter saved in the user settings.
    ''' </summary>
    Public Sub New(ByVal dtSelectedFilesList As DataTable, ByVal selPathorFilePath As String, ByVal dirSelPath As String, ByVal matCode As String)

        ' This call is required by the designer.
        InitializeComponent()
        selectedPathorFilePath = selPathorFilePath
        directSelectedPath = dirSelPath
        matterCode = matCode

        ' If no registry key is returned, the pin flag keeps its default of False. GetValue
        ' returns an Object, so only a stored value equal to "True" pins the tree; any other text
        ' unpins it.
        Dim regKey As Microsoft.Win32.RegistryKey = Globals.GetAdvancedMatterSearchRegistryKey()
        If regKey IsNot Nothing Then
            If regKey.GetValue("PinDocFolders", "False") = "True" Then
                mbPinDocFolders = True
            Else
                mbPinDocFolders = False
            End If
        End If

        ' With an empty matCode, this first call only hides the tree and raises NewMatterSelected.
        ' LoadLastSettings then calls ProcessMatterChange again once a matter is known.
        ProcessMatterChange()
        ' Add any initialization after the InitializeComponent() call.
        dtSelectedFiles = dtSelectedFilesList
        ' Settings are loaded after ProcessMatterChange and after the file table is set. The pin
        ' state above is read first, so every ProcessMatterChange call sees the saved preference.
        LoadLastSettings()

    End Sub
    ''' <summary>
    ''' Load the handlers for lookup
    ''' </summary>
    Public Function LoadHandlersLookup(Optional _Code As String = "") As DataTable
        ' The optional code is passed through unchanged as @Code, and the empty default is sent as
        ' an empty string. LoadLastSettings calls this with the handler it is about to select,
        ' before it sets EditValue on the lookup.
        Dim dtTable As New DataTable
        Dim objkhData As New KHData
        Dim objParam(0) As OleDbParameter
        objParam(0) = New OleDbParameter("@Code", _Code)
        dtTable = objkhData.FillDataTable("spGetHandlersLookupList", objParam, True)
        Return dtTable
    End Function

    ''' <summary>
    ''' Load the Document Clases for Lookup
    ''' </summary>
    Public Function LoadDocClassLookup(Optional ByVal _code As String = "") As DataTable
        ' Works the same way as LoadHandlersLookup. LoadLastSettings passes the saved document
        ' class so that the returned table is the items source before that class is selected.
        Dim dtTable As New DataTable
        Dim objKhdata As New KHData
        Dim objParam(0) As OleDbParameter
        objParam(0) = New OleDbParameter("@Code", _code)
        dtTable = objKhdata.FillDataTable("spGetDocumentClassesLookup", objParam, True)
        Return dtTable
    End Function

    ''' <summary>
    ''' Checks the text typed in txtCaseMatter, not matterCode. The scalar comes back as a string:
    ''' callers treat "0" as not found and open the matter search, and they show any other value as
    ''' the case details.
    ''' </summary>
    Public Function ValidateCaseCode() As String
        Dim objKhData As New KHData
        Dim objParam(0) As OleDbParameter

        objParam(0) = New OleDbParameter("@MatterCode", txtCaseMatter.Text)
        Return objKhData.ExecuteScalar("ky_NETSPValidateEnteredCase", objParam, True).ToString()
    End Function

    ''' <summary>
    ''' Uses the same "0" convention as ValidateCaseCode. txtActionCode_PreviewLostKeyboardFocus
    ''' reopens the picker on "0" and otherwise shows the returned text as the action description.
    ''' </summary>
    Public Function ValidateActionCode() As String
        Dim objKhData As New KHData
        Dim objParam(0) As OleDbParameter

        objParam(0) = New OleDbParameter("@ActionCode", txtActionCode.Text)
        Return objKhData.ExecuteScalar("ky_NETSPValidateEnteredActionCode", objParam, True).ToString()
    End Function

    Private Sub txtActionCode_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
        Dim objDXUActionCode As New DXUCaseAction
        Dim selectedCode As String = objDXUActionCode.SelectedActionCode
    End Sub

    ''' <summary>
    ''' Any focus, including tabbing into the box, opens the action picker.
    ''' </summary>
    Private Sub txtActionCode_GotFocus_1(sender As Object, e As RoutedEventArgs)
        LoadActionCodePopup()
    End Sub

    ''' <summary>
    ''' Focusing the case box starts the full matter search at once, the same way the select button
    ''' does.
    ''' </summary>
    Private Sub txttxtCaseMatter_GotFocus_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadCasePopup()
    End Sub

    ''' <summary>
    ''' Builds a new picker every time for the current matterCode and clears whatever the popup
    ''' panel held before, so an earlier picker never lingers.
    ''' </summary>
    Private Sub LoadActionCodePopup()
        Dim dxUCActionCode As New DXUCaseAction(matterCode)
        spUserControl.Children.Clear()
        spUserControl.Children.Add(dxUCActionCode)
        popupAction.IsOpen = True
    End Sub

    ''' <summary>
    ''' Runs the advanced matter search over the window hosting this control, with a single default
    ''' "Select" button. The chosen entry comes back in objMainMatterSearchListSelected; Nothing
    ''' means no matter was picked, and then none of the fields below change.
    ''' </summary>
    Private Sub LoadCasePopup()
        Dim PlainDescription As String
        Dim DocFolderXML As XmlDocument = Nothing
        Dim LandLordsSearch As Boolean = False
        Dim IsBusySpinnerShownDuringSearch As Boolean = False

        Dim ListOfButtons As New List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim objMainMatterSearchChoice As New KHWPFMatSearch.MatterSearchChoice()
        objMainMatterSearchChoice.ButtonOption = "Select"
        objMainMatterSearchChoice.DefaultOption = True
        ListOfButtons.Add(objMainMatterSearchChoice)

        Dim objKHData As New EvlavelData.KHData

        Dim objKHMatSearch As New KHWPFMatSearch.MatSearch
        Dim objMainMatterSearchListSelected As KHWPFMatSearch.MatterListEntry = Nothing
        Dim IsShowAdditionDetails As Boolean = False
        Dim bIncludeClosedMattersInSearchResult As Boolean = False

        objKHMatSearch.AdvancedMatterSearchForFramework(System.Windows.Window.GetWindow(Me), IntPtr.Zero, ComponentLogon.LogonHandler.sHandler, String.Empty, String.Empty, False, ListOfButtons, objMainMatterSearchListSelected, LandLordsSearch, IsBusySpinnerShownDuringSearch, IsShowAdditionDetails, bIncludeClosedMattersInSearchResult,
                                 Globals.DocFolderDefaultRootName, DocFolderXML)

        objKHData.CloseConnection()

        ' Only a real pick updates the text box, the label, clientCode and matterCode, and reloads
        ' the tree. Dismissing the search leaves everything as it was.
        If Not objMainMatterSearchListSelected Is Nothing Then
            'return the selected matter code to the claim screen
            txtCaseMatter.Text = objMainMatterSearchListSelected.Matter
            ' Saves the pick right away as the last matter for this handler, whether or not Retain
            ' options is ticked.
            UpdateUserSettings("ScanCaptureCaseMatter", objMainMatterSearchListSelected.Matter)
            ' Only the text before the first line feed is kept, capped at 50 characters. Without a
            ' line feed, a description over 100 characters is cut to 50 and one of 100 or fewer is
            ' kept whole. For example, 120 characters become the first 50, while 80 characters
            ' stay 80.
            If objMainMatterSearchListSelected.Description.Contains(Chr(10)) Then
                PlainDescription = objMainMatterSearchListSelected.Description.Substring(0, objMainMatterSearchListSelected.Description.IndexOf(Chr(10)))
                If PlainDescription.Length > 50 Then
                    PlainDescription = PlainDescription.Substring(0, 50)
                End If
            Else
                If (objMainMatterSearchListSelected.Description.Length > 100) Then
                    PlainDescription = objMainMatterSearchListSelected.Description.Substring(0, 50)
                Else
                    PlainDescription = objMainMatterSearchListSelected.Description
                End If
            End If

            ' Shows as "name / description". SaveUserSettings later stores this label text under
            ' ScanCaptureCaseDetails, and LoadLastSettings restores it without re-validating it.
            lblCaseDetails.Text = objMainMatterSearchListSelected.Name + " / " + PlainDescription
            clientCode = objMainMatterSearchListSelected.ClientCode
            Me.matterCode = objMainMatterSearchListSelected.Matter
            ' matterCode has to be set before this call because the tree reload reads it.
            ProcessMatterChange()
        End If

    End Sub

    ''' <summary>
    ''' Order of steps: optional settings save, field checks (the first failure shows in lblError
    ''' and nothing is captured), storage folders resolved, each file inserted and copied, a summary
    ''' message, then the window closed with DialogResult True. An exception in the main Try shows a
    ''' generic error and leaves the dialog open.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Runs before validation, so when Retain is ticked the options are stored even if the
        ' checks below then reject the click.
        If chkRetainOptions.IsChecked Then SaveUserSettings()

        lblError.Visibility = Visibility.Hidden
        lblError.Content = String.Empty
        If String.IsNullOrEmpty(txtCaseMatter.Text) Then
            lblError.Visibility = Visibility.Visible
            lblError.Content = "Please select " + Globals.CaseMatterLabel
            Exit Sub
        End If

        If dxlookupHandler.EditValue Is Nothing Then
            lblError.Visibility = Visibility.Visible
            lblError.Content = "Please select a handler"
            Exit Sub
        End If

        If String.IsNullOrEmpty(txtActionCode.Text) Then
            lblError.Content = "Please select action code"
            lblError.Visibility = Visibility.Visible
            Exit Sub
        End If

        ' A document class is required only when at least one row has no FileDocClass of its own.
        ' Rows that carry a class keep it, and the lookup value fills in only the empty ones.
        If dxlookupDocCLass.EditValue = "" Then
            Dim isMissingDocClassInSelectionList As Boolean = False
            For Each drow As DataRow In dtSelectedFiles.Rows
                If String.IsNullOrEmpty(drow("FileDocClass").ToString()) Then
                    isMissingDocClassInSelectionList = True
                End If
            Next
            If isMissingDocClassInSelectionList Then
                lblError.Content = "Please select document class"
                lblError.Visibility = Visibility.Visible
                Exit Sub
            End If
        End If

        Dim objKHData As New KHData
        docNamingMethod = objKHData.DocumentNamingMethod()


        If (String.IsNullOrEmpty(docNamingMethod)) Then
            docNamingMethod = "D"
        End If
        ' Looks up the storage folders for the typed matter. Only the first returned row is used
        ' below.
        Dim dtCaseDocumentPaths As DataTable = LoadCaseDocumentsPath(txtCaseMatter.Text, docNamingMethod)

        Dim clientFolder As String = String.Empty
        Dim docFolder As String = String.Empty
        Dim fileStorePath As String = String.Empty
        Dim UNCClientFolder As String = String.Empty
        Dim UNCDocumentCreateFolder As String = String.Empty

        ' When no rows come back, the Else branch at the end explains that the storage folder
        ' could not be set up, and nothing is captured.
        If dtCaseDocumentPaths.Rows.Count > 0 Then
            Try
                docStorageMethod = dtCaseDocumentPaths.Rows(0)("StorageMethod").ToString()
                If (String.IsNullOrEmpty(docStorageMethod)) Then
                    docStorageMethod = "C"
                End If
                ' UNCSCWPFolder is the root store. It is created when missing unless
                ' Globals.UseAzureBlobStorage is set, and every directory check below is skipped
                ' under blob storage as well.
                fileStorePath = dtCaseDocumentPaths.Rows(0)("UNCSCWPFolder").ToString()
                If Not (Globals.UseAzureBlobStorage) AndAlso Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(fileStorePath) Then
                    Try
                        KHNetworkSecurity.NetworkSecurity.DirectoryCreate(fileStorePath)
                    Catch ex As Exception
                        MessageBox.Show("Error creating document storage folder " & fileStorePath & ". Contact your system administrator.", _
                        "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)

                        Dim objErrorLog As New ErrorLog()
                        objErrorLog.LogError(ex)

                        Exit Sub
                    End Try
                End If
                Select Case docStorageMethod.ToUpper()
                    ' The subfolder is the year followed by the month, with no zero padding. Month
                    ' 3 gives the four-digit year then "3", and month 11 gives the year then "11".
                    Case "D"
                        Dim storagePath As String = Today.Year.ToString & Today.Month.ToString
                        docFolder = fileStorePath & "\" & storagePath
                        UNCDocumentCreateFolder = fileStorePath & "\" & storagePath
                        If Not (Globals.UseAzureBlobStorage) AndAlso Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(UNCDocumentCreateFolder) Then
                            Try
                                KHNetworkSecurity.NetworkSecurity.DirectoryCreate(UNCDocumentCreateFolder)
                            Catch ex As Exception
                                System.Windows.MessageBox.Show("Error creating storage folder " & docFolder & ". Check with your network administrator.", _
                                "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                Dim objErrorLog As New ErrorLog()
                                objErrorLog.LogError(ex)
                                Exit Sub
                            End Try
                        End If
                    ' Stored folder values win here. Each UNC variant falls back to its plain
                    ' counterpart when the column is DBNull or empty.
                    Case "C"
                        clientFolder = dtCaseDocumentPaths.Rows(0)("ClientFolder").ToString()
                        If IsDBNull(dtCaseDocumentPaths.Rows(0)("UNCClientFolder")) Then
                            UNCClientFolder = clientFolder
                        ElseIf String.IsNullOrEmpty(dtCaseDocumentPaths.Rows(0)("UNCClientFolder")) Then
                            UNCClientFolder = clientFolder
                        Else
                            UNCClientFolder = dtCaseDocumentPaths.Rows(0)("UNCClientFolder").ToString()
                        End If

                        docFolder = dtCaseDocumentPaths.Rows(0)("DocumentFolder").ToString()
                        If IsDBNull(dtCaseDocumentPaths.Rows(0)("UNCDocumentFolder")) Then
                            UNCDocumentCreateFolder = docFolder
                        ElseIf String.IsNullOrEmpty(dtCaseDocumentPaths.Rows(0)("UNCDocumentFolder")) Then
                            UNCDocumentCreateFolder = docFolder
                        Else
                            UNCDocumentCreateFolder = dtCaseDocumentPaths.Rows(0)("UNCDocumentFolder").ToString()
                        End If

                        ' When no client folder is stored, it is derived from the matter code
                        ' split on backslashes. For example, "ABC\0001" gives fileStorePath\ABC,
                        ' and the next block adds \0001 for the document folder. A matter code
                        ' with no backslash makes Split(...)(1) throw there, which ends in the
                        ' outer Catch.
                        If String.IsNullOrEmpty(clientFolder) Then
                            Dim clientFolderIdentifier As String = txtCaseMatter.Text.Split("\"c)(0).ToString()
                            clientFolder = fileStorePath & "\" & clientFolderIdentifier
                            UNCClientFolder = fileStorePath & "\" & clientFolderIdentifier
                        End If

                        If String.IsNullOrEmpty(docFolder) Then
                            docFolder = clientFolder & "\" & txtCaseMatter.Text.Split("\"c)(1).ToString()
                            UNCDocumentCreateFolder = UNCClientFolder & "\" & txtCaseMatter.Text.Split("\"c)(1).ToString()
                        End If


                        ' Folder creation happens once, before any file is processed. If it fails,
                        ' the user sees a message, the error is logged and the click ends without
                        ' capturing anything.
                        If Not (Globals.UseAzureBlobStorage) AndAlso Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(UNCDocumentCreateFolder) Then
                            Try
                                KHNetworkSecurity.NetworkSecurity.DirectoryCreate(UNCDocumentCreateFolder)
                            Catch ex As Exception
                                System.Windows.MessageBox.Show("Error creating storage folder " & docFolder & ". Check with your network administrator.", _
            "Evlavel - Error", System.Windows.MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                Dim objErrorLog As New ErrorLog()
                                objErrorLog.LogError(ex)

                                Exit Sub
                            End Try
                        End If
                End Select

                Dim strScanCWPFolder As String = String.Empty
                ' One temporary folder is shared by every conversion in this batch, and
                ' ConvertToPDF writes into it.
                If chkConvertToPDF.IsChecked Then
                    strScanCWPFolder = Globals.CreateATempFolder(False)
                End If

                Dim DocumentStatus As String
                Dim DocumentName As String
                Dim DocumentExtension As String
                Dim DocumentFilePath As String
                Dim DocumentCreateFilePath As String
                Dim ActionId As Long = 0
                Dim SetAsComplete As Short
                Dim WorkProcess As Short
                Dim DelType As String
                Dim DocumentClass As String
                Dim FileModifyDate As Date
                Dim FileLastAccessDate As Date
                Dim actionDueDate As Date
                Dim CaptureKeyword As String

                Dim filepath As String
                ' Together, the two flags pick the closing message: nothing captured, some files
                ' missing, or every file captured.
                Dim FileFoundAndCaptured As Boolean = False
                Dim FileNotFound As Boolean = False

                ' ActionId is declared outside the loop, so a value returned by one insert can
                ' carry into the next iteration (see the chkImportInSingleAction check).
                For Each drr As DataRow In dtSelectedFiles.Rows
                    filepath = drr("SelectedFilePath").ToString()
                    Dim sourceFilePath As String = filepath
                    ' Rows with an empty path are skipped without a message and change neither
                    ' flag.
                    If Not String.IsNullOrEmpty(filepath) Then
                        Dim doesFileExist As Boolean = False
                        Try
                            ' An exception from the existence check is swallowed, so the file is
                            ' treated as missing and the user is warned.
                            doesFileExist = KHNetworkSecurity.NetworkSecurity.FileExists(filepath)
                        Catch
                        End Try

                        If Not doesFileExist Then
                            MessageBox.Show("Your computer reports that a Selected document no longer exists or is no longer accessible:" & Chr(13) & Chr(10) & _
                                  filepath & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                                  "Please re-start your Scan Capture and try again" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                                  "If this issue persists after several attempts, check your network connectivity or contact your IT Department.", _
                                  "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                            ' The loop continues with the remaining files. This flag only changes
                            ' the final summary.
                            FileNotFound = True
                        Else
                            Dim fileText As String = String.Empty
                            Try
                                ' The extracted text is sent as @DocumentText. If reading it
                                ' fails, an empty string is sent and the capture goes on.
                                fileText = KHNetworkSecurity.NetworkSecurity.FileText(filepath)
                            Catch
                            End Try

                            ' Keyword placed in every new file name below. After the insert, both
                            ' paths are searched for "___NTR___" and the tracking reference is put
                            ' in its place.
                            CaptureKeyword = "***NTR***"
                            ' FileLastAccessed goes through ToString and Convert.ToDateTime, so it
                            ' is parsed with the current culture before GetUTCTime converts it.
                            FileLastAccessDate = Globals.GetUTCTime(Convert.ToDateTime(drr("FileLastAccessed").ToString()))
                            ' A description typed in txtDescription becomes @Description for every
                            ' file in the batch. Otherwise each file uses its own edited name.
                            If (txtDescription.Text.Length > 0) Then
                                DocumentName = txtDescription.Text.Trim()
                            Else
                                DocumentName = drr("UserEditedFileName").ToString()
                            End If

                            DocumentExtension = drr("SelectedFileExtension").ToString()

                            ' The leading dot is dropped before the extension is passed to
                            ' ConvertToPDF, so ".tif" becomes "tif".
                            If Not String.IsNullOrEmpty(DocumentExtension) Then
                                If DocumentExtension.Substring(0, 1) = "." Then
                                    DocumentExtension = DocumentExtension.Substring(1)
                                End If
                            End If
                            If chkConvertToPDF.IsChecked Then
                                ' From here on, filepath is whatever ConvertToPDF returned. When
                                ' that path does not end in .pdf, the file is named and recorded
                                ' with its original extension.
                                filepath = Globals.ConvertToPDF(filepath, strScanCWPFolder, DocumentExtension, False)

                                If (Path.GetExtension(filepath).ToLower() = ".pdf") Then
                                    Select Case docNamingMethod.ToUpper()
                                        Case "D"
                                            ' With UserEditedFileName "Letter", naming "D" and the
                                            ' fallback both give "Letter_***NTR***.pdf", and "T"
                                            ' gives "***NTR***.pdf".
                                            DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & ".pdf"
                                        Case "T"
                                            DocumentCreateFilePath = CaptureKeyword.ToString() & ".pdf"
                                        Case Else
                                            DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & ".pdf"
                                    End Select
                                    ' DocumentStatus is sent as @DocumentExtn, which here is "PDF"
                                    ' and otherwise the source extension without its dot.
                                    DocumentStatus = "PDF"
                                Else
                                    Select Case docNamingMethod.ToUpper()
                                        Case "D"
                                            DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                        Case "T"
                                            DocumentCreateFilePath = CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                        Case Else
                                            DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                    End Select
                                    ' ".DOCX" becomes "DOCX", and an empty extension stays empty
                                    ' instead of failing on Substring.
                                    DocumentStatus = drr("SelectedFileExtension").ToString()
                                    If String.IsNullOrEmpty(DocumentStatus) Then
                                        DocumentStatus = String.Empty
                                    ElseIf DocumentStatus.Substring(0, 1) = "." Then
                                        DocumentStatus = DocumentStatus.Substring(1, DocumentStatus.Length - 1)
                                    End If
                                End If
                            Else
                                ' Unconverted files keep SelectedFileExtension with its dot, so
                                ' "Letter" with naming "D" becomes "Letter_***NTR***.docx".
                                Select Case docNamingMethod.ToUpper()
                                    Case "D"
                                        DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                    Case "T"
                                        DocumentCreateFilePath = CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                    Case Else
                                        DocumentCreateFilePath = drr("UserEditedFileName").ToString() & "_" & CaptureKeyword.ToString() & drr("SelectedFileExtension").ToString()
                                End Select
                                DocumentStatus = drr("SelectedFileExtension").ToString()
                                If String.IsNullOrEmpty(DocumentStatus) Then
                                    DocumentStatus = String.Empty
                                ElseIf DocumentStatus.Substring(0, 1) = "." Then
                                    DocumentStatus = DocumentStatus.Substring(1, DocumentStatus.Length - 1)
                                End If
                            End If

                            ' Both paths share the same name after MakeFilePathEvenSafer.
                            ' DocumentFilePath uses docFolder and is what gets recorded as
                            ' @DocumentPath; DocumentCreateFilePath uses the UNC folder and is
                            ' where attributes are set.
                            DocumentFilePath = docFolder & "\" _
                                                & Globals.MakeFilePathEvenSafer(DocumentCreateFilePath)
                            DocumentCreateFilePath = UNCDocumentCreateFolder & "\" _
                                                & Globals.MakeFilePathEvenSafer(DocumentCreateFilePath)
                            ' Paths over 200 characters are cut so that everything from the
                            ' "____NTR___" marker onward survives. For example, a 230-character
                            ' path with the marker at index 220 becomes its first 190 characters
                            ' plus the last 10, 200 in all. If the marker is not found, the path
                            ' is left longer than 200.
                            If DocumentCreateFilePath.Length > 200 Then
                                Dim p = DocumentCreateFilePath.IndexOf("____NTR___")
                                Dim suffix = ""
                                If p > -1 Then
                                    suffix = DocumentCreateFilePath.Substring(p)
                                    DocumentCreateFilePath = DocumentCreateFilePath.Substring(0, 200 - suffix.Length) & suffix
                                    ' The shortened file name is carried into DocumentFilePath, so
                                    ' the recorded path and the created path keep the same name.
                                    DocumentFilePath = Path.Combine(Path.GetDirectoryName(DocumentFilePath), Path.GetFileName(DocumentCreateFilePath))
                                End If
                            End If

                            DocumentClass = drr("FileDocClass").ToString()

                            ' The class from the lookup is only a fallback for rows without one.
                            ' The validation above made sure it is set whenever such a row exists.
                            If String.IsNullOrEmpty(DocumentClass) Then
                                DocumentClass = dxlookupDocCLass.EditValue
                            End If

                            ' The two values always change together: 1 with "Completed", or 0 with
                            ' "Created".
                            If chkSetAsComplete.IsChecked Then
                                SetAsComplete = 1
                                DelType = "Completed"
                            Else
                                SetAsComplete = 0
                                DelType = "Created"
                            End If

                            If chkActionAsGenerated.IsChecked Then
                                WorkProcess = 1
                            Else
                                WorkProcess = 0
                            End If

                            ' With the file date ticked, the due date and the document date both
                            ' come from FileModifyDate. Otherwise the due date comes from the
                            ' picker, or from the current time when the picker is blank, and the
                            ' document date is either FileModifyDate or that same due date. Every
                            ' value passes through GetUTCTime.
                            If chkUseFileDate.IsChecked Then
                                actionDueDate = Globals.GetUTCTime(Convert.ToDateTime(drr("FileModifyDate").ToString()))
                                FileModifyDate = actionDueDate
                            Else
                                If dateSelector.EditValue Is Nothing Then
                                    actionDueDate = Globals.GetUTCTime(DateTime.Now)
                                Else
                                    actionDueDate = Globals.GetUTCTime(dateSelector.DateTime)
                                End If

                                If chkUseFileDateAsDocDate.IsChecked Then
                                    FileModifyDate = Globals.GetUTCTime(Convert.ToDateTime(drr("FileModifyDate").ToString()))
                                Else
                                    FileModifyDate = actionDueDate
                                End If
                            End If

                            If chkImportInSingleAction.IsChecked = False Then
                                ActionId = 0
                            End If

                            ' Output parameters, each with size 50 and read after the call.
                            ' TrackRefNo receives the new document's tracking reference and
                            ' RETURNACTIONID the action ID.
                            Dim TrackRefNo As New OleDbParameter("TrackRefNo", 0)
                            Dim vReturnActionId As New OleDbParameter("RETURNACTIONID", 0)

                            ' Nineteen parameters. OleDb passes them by position, so any new
                            ' parameter must go where the procedure expects it in the array.
                            Dim objParam(18) As OleDbParameter
                            objParam(0) = New OleDbParameter("@ActionID", ActionId)
                            objParam(1) = TrackRefNo
                            objParam(2) = New OleDbParameter("@MatterCode", txtCaseMatter.Text)
                            objParam(3) = New OleDbParameter("@HandlerCode", dxlookupHandler.EditValue)
                            objParam(4) = New OleDbParameter("@ActionCode", txtActionCode.Text)
                            objParam(5) = New OleDbParameter("@Description", DocumentName)
                            objParam(6) = New OleDbParameter("@DocumentName", drr("UserEditedFileName").ToString())
                            objParam(7) = New OleDbParameter("@DocumentPath", DocumentFilePath)
                            objParam(8) = New OleDbParameter("@DocumentExtn", DocumentStatus)
                            objParam(9) = New OleDbParameter("@DocumentClass", DocumentClass)
                            ' Dates are sent as invariant-culture strings in 12-hour form with
                            ' AM/PM. For example, a time of 14:05:09 is written as "02:05:09 PM"
                            ' after the eight-digit yyyyMMdd part. @AssignDate and @DueDate both
                            ' carry actionDueDate.
                            objParam(10) = New OleDbParameter("@AssignDate", String.Format(CultureInfo.InvariantCulture, "{0:yyyyMMdd hh:mm:ss tt}", actionDueDate))
                            objParam(11) = New OleDbParameter("@FileModifyDate", String.Format(CultureInfo.InvariantCulture, "{0:yyyyMMdd hh:mm:ss tt}", FileModifyDate))
                            objParam(12) = New OleDbParameter("@FileLastAccessedDate", String.Format(CultureInfo.InvariantCulture, "{0:yyyyMMdd hh:mm:ss tt}", FileLastAccessDate))
                            objParam(13) = New OleDbParameter("@SetAsComplete", SetAsComplete)
                            objParam(14) = New OleDbParameter("@SetDelType", DelType)
                            objParam(15) = New OleDbParameter("@DueDate", String.Format(CultureInfo.InvariantCulture, "{0:yyyyMMdd hh:mm:ss tt}", actionDueDate))
                            objParam(16) = New OleDbParameter("@WorkProcess", WorkProcess)
                            objParam(17) = New OleDbParameter("@DocumentText", fileText)
                            objParam(18) = vReturnActionId
                            TrackRefNo.Direction = ParameterDirection.Output
                            TrackRefNo.Size = 50
                            vReturnActionId.Direction = ParameterDirection.Output
                            vReturnActionId.Size = 50


                            objKHData.ExecuteNonQuery("[dbo].[ky_NETSPInsertCapturedDocuments]", objParam, True)
                            ' This value is kept in ActionId and becomes @ActionID for the next
                            ' file when a single-action import is ticked.
                            ActionId = Convert.ToInt32(vReturnActionId.Value)
                            ' Both paths receive the tracking reference from the insert before the
                            ' existence check, the copy and the attribute update below.
                            DocumentFilePath = DocumentFilePath.Replace("___NTR___", TrackRefNo.Value.ToString())
                            DocumentCreateFilePath = DocumentCreateFilePath.Replace("___NTR___", TrackRefNo.Value.ToString())

                            ' The file is copied only if nothing exists yet for this tracking
                            ' reference. The copy is addressed by tracking reference rather than
                            ' by path. A failed copy throws, which stops the rest of the batch
                            ' through the outer Catch even though this file's database insert has
                            ' already run.
                            If Not KHNetworkSecurity.NetworkSecurity.FileExists(CInt(TrackRefNo.Value), 0, DocumentFilePath) Then
                                Dim copyFileResult = False
                                Dim copyFileException As Exception = Nothing
                                KHNetworkSecurity.NetworkSecurity.FileCopy(filepath, CInt(TrackRefNo.Value), 0, copyFileResult, copyFileException)
                                If Not copyFileResult Then
                                    If Not copyFileException Is Nothing Then Throw copyFileException
                                    Throw New Exception("An unknown error occurred while copying the file to the destination")
                                End If

                                If Not (Globals.UseAzureBlobStorage) Then
                                    'we need to remove the temporary file attribute from the file we have just copied
                                    Dim attrs As FileAttributes = KHNetworkSecurity.NetworkSecurity.FileGetAttributes(DocumentCreateFilePath)
                                    ' Xor clears the Temporary bit only because the line first
                                    ' checked that it was set. All other attributes are written
                                    ' back unchanged.
                                    If (attrs And FileAttributes.Temporary) = FileAttributes.Temporary Then attrs = attrs Xor FileAttributes.Temporary
                                    KHNetworkSecurity.NetworkSecurity.FileSetAttributes(DocumentCreateFilePath, attrs)
                                End If
                            End If

                            ' Attributes are reset to Normal first so a read-only file can be
                            ' deleted, and a failed reset is ignored. After a conversion, filepath
                            ' is the temporary PDF, so the original at sourceFilePath is deleted
                            ' as well.
                            If (chkRemoveSource.IsChecked) Then
                                Try
                                    KHNetworkSecurity.NetworkSecurity.FileSetAttributes(filepath, FileAttributes.Normal)
                                Catch
                                End Try
                                KHNetworkSecurity.NetworkSecurity.DeleteFileHard(filepath)
                                If (sourceFilePath <> filepath) Then
                                    If KHNetworkSecurity.NetworkSecurity.FileExists(sourceFilePath) Then
                                        Try
                                            KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sourceFilePath, FileAttributes.Normal)
                                        Catch
                                        End Try
                                        KHNetworkSecurity.NetworkSecurity.DeleteFileHard(sourceFilePath)
                                    End If
                                End If
                                ' Shared flag on MainWindow, set once any source file has been
                                ' removed.
                                MainWindow.RemoveSourceFiles = True
                            End If

                            ' The handler code is assigned before StoreFile is called, and the
                            ' stored file is identified by its tracking reference.
                            If IManageHandler.bIManageActive Then
                                IManageHandler.HandlerCode = dxlookupHandler.EditValue
                                IManageHandler.StoreFile(TrackRefNo.Value.ToString())
                            End If

                            ' Links the new document to every folder ticked in the tree. The
                            ' request is a copydocstofolders root holding one copy element per
                            ' folder, each with tofolder and trackreference attributes. If this
                            ' call fails, the error is ignored and the file still counts as
                            ' captured.
                            If Globals.UseDocFolders AndAlso Not Me.dfControl Is Nothing AndAlso Not dfControl.MultiSelect Is Nothing Then
                                Dim selected As XmlDocument = dfControl.MultiSelect

                                Dim toCopy As New XmlDocument
                                Dim toCopyParent As XmlElement = toCopy.CreateElement("copydocstofolders")
                                toCopy.AppendChild(toCopyParent)

                                Dim attr As XmlAttribute
                                For Each folder As XmlElement In selected.SelectNodes("selectedfolders/folder")
                                    Dim idAttr As XmlAttribute = folder.Attributes.GetNamedItem("id")
                                    Dim copy As XmlElement = toCopy.CreateElement("copy")
                                    toCopyParent.AppendChild(copy)
                                    attr = toCopy.CreateAttribute("tofolder")
                                    attr.Value = idAttr.Value
                                    copy.Attributes.SetNamedItem(attr)
                                    attr = toCopy.CreateAttribute("trackreference")
                                    attr.Value = TrackRefNo.Value.ToString
                                    copy.Attributes.SetNamedItem(attr)
                                Next

                                Dim copyParams(0) As OleDbParameter
                                copyParams(0) = New OleDbParameter("@copyxml", toCopy.OuterXml)
                                Try
                                    objKHData.FillDataSet("[dbo].[ky_NETSPCopyDocsToDocFolder]", copyParams, True)
                                Catch
                                End Try

                            End If

                            FileFoundAndCaptured = True
                        End If
                    End If
                Next

                ' Nothing captured: every row was empty or missing. Otherwise the user is told
                ' whether some files were skipped or all were captured.
                If FileFoundAndCaptured = False Then
                    MessageBox.Show("No documents were captured on this occasion for the " & Globals.CaseLabel & " - " + lblCaseDetails.Text, _
                                        "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Else
                    If FileNotFound Then
                        MessageBox.Show("Some document(s) were not captured as detailed in preceding messages for " & Globals.CaseLabel & " - " + lblCaseDetails.Text + Chr(13) + Chr(10) + Chr(13) + Chr(10) +
                                        "Please review the " & Globals.CaseLabel & " Diary for this case and re-capture missing documents.", "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                    Else
                        MessageBox.Show("Selected document(s) are captured for the " & Globals.CaseLabel & " - " + lblCaseDetails.Text, _
                                        "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                    End If
                End If


                'Close the current screen
                UpdateUserSettings("ScanCaptureCaseMatter", txtCaseMatter.Text)
                ' Reached only when no exception occurred. DialogResult True tells the opener that
                ' the capture ran.
                Dim parentWin = System.Windows.Window.GetWindow(Me)
                parentWin.DialogResult = True
                parentWin.Close()

            Catch ex As Exception
                ' Files handled before the failure stay captured, the window stays open, and
                ' FileNotFound and FileFoundAndCaptured are not reported.
                MessageBox.Show("Sorry, unable to capture the selected documents.", _
                        "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Dim objErrorLog As New ErrorLog()

                objErrorLog.LogError(ex)


            End Try
        Else
            ' Shown when LoadCaseDocumentsPath returned no rows.
            MessageBox.Show("Selected document(s) cannot be captured for the " & Globals.CaseLabel & " - " + lblCaseDetails.Text + " as there was problem creating document storage folder.", _
                                       "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)

        End If
    End Sub

    ''' <summary>
    ''' Closes with DialogResult False and saves nothing, not even when Retain options is ticked.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Dim parentWin = System.Windows.Window.GetWindow(Me)
        parentWin.DialogResult = False
        parentWin.Close()
    End Sub

    ''' <summary>
    ''' Sends the matter and the naming method, and returns only the first table of the result.
    ''' btnOk_Click reads StorageMethod, UNCSCWPFolder, ClientFolder, UNCClientFolder,
    ''' DocumentFolder and UNCDocumentFolder from its first row.
    ''' </summary>
    Public Function LoadCaseDocumentsPath(ByVal selectedCase As String, docNamingMethod As String) As DataTable
        Dim dtTable As New DataTable
        Dim objParam(1) As OleDbParameter
        objParam(0) = New OleDbParameter("@matter", selectedCase)
        objParam(1) = New OleDbParameter("@documentnamingmethod", docNamingMethod)
        Dim objKhdata As New KHData
        dtTable = objKhdata.FillDataSet("ky_NETGetCaseFolders", objParam, True).Tables(0)
        Return dtTable
    End Function

    Private Sub btnSelectCase_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSelectCase.Click
        LoadCasePopup()
    End Sub

    ''' <summary>
    ''' Using the file date forces the document date to the file date too and locks that box.
    ''' Unticking unlocks both controls but leaves the document-date box ticked.
    ''' </summary>
    Private Sub chkUseFileDate_Click(sender As Object, e As RoutedEventArgs) Handles chkUseFileDate.Click
        If chkUseFileDate.IsChecked = True Then
            dateSelector.IsEnabled = False
            chkUseFileDateAsDocDate.IsChecked = True
            chkUseFileDateAsDocDate.IsEnabled = False
        Else
            dateSelector.IsEnabled = True
            chkUseFileDateAsDocDate.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' matterCode follows the typed text before validation, so ProcessMatterChange and the tree
    ''' query see even an unknown code. On "0" the matter search opens; a pick there runs
    ''' ProcessMatterChange, and this handler runs it once more afterwards.
    ''' </summary>
    Private Sub txtCaseMatter_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles txtCaseMatter.PreviewLostKeyboardFocus
        Me.matterCode = txtCaseMatter.Text
        If Not String.IsNullOrEmpty(txtCaseMatter.Text) Then
            Dim caseDetails As String
            caseDetails = ValidateCaseCode()
            If caseDetails = "0" Then
                LoadCasePopup()
            Else
                lblCaseDetails.Text = caseDetails
            End If
        Else
            ' Clearing the box clears the details, and the ProcessMatterChange call below then
            ' hides the tree.
            lblCaseDetails.Text = String.Empty
        End If
        ProcessMatterChange()
    End Sub

    ''' <summary>
    ''' Each setting is found by Key, and its value is taken from item index 3 of the row. Every
    ''' lookup indexes (0), so a missing key throws, and the Catch then skips every setting after
    ''' it, leaving those controls as they were. Keep that in mind when reordering or adding keys.
    ''' </summary>
    Private Sub LoadLastSettings()
        Dim objKH As New KHData
        Dim objParam(0) As OleDbParameter

        objParam(0) = New OleDbParameter("@Handler", LogonHandler.sHandler)
        Dim dtSettings As DataTable
        dtSettings = objKH.FillDataTable("ky_NETGetScanCaptureUserSettings", objParam, True)
        Try

            ' No rows means no settings have been saved for this handler, so nothing is restored.
            If dtSettings.Rows.Count = 0 Then
                Exit Sub
            End If
            ' Read first, so a missing ScanCaptureActionCode key stops all other restoring.
            txtActionCode.Text = dtSettings.Select("Key='ScanCaptureActionCode'")(0).ItemArray(3)
            ' A matter given to the constructor overrides the saved one and is validated. A "0"
            ' result opens the matter search.
            If Not String.IsNullOrEmpty(matterCode) Then
                'caseCode value will have vaule when this action called from case access screen
                txtCaseMatter.Text = matterCode
                Dim caseDetails As String
                caseDetails = ValidateCaseCode()
                If caseDetails = "0" Then
                    LoadCasePopup()
                Else
                    lblCaseDetails.Text = caseDetails

                End If
                ProcessMatterChange()
            Else
                'caseCode value will have vaule when this action called directly
                txtCaseMatter.Text = dtSettings.Select("Key='ScanCaptureCaseMatter'")(0).ItemArray(3)
                ' The saved matter and case details are used as stored, without calling
                ' ValidateCaseCode.
                matterCode = txtCaseMatter.Text
                lblCaseDetails.Text = dtSettings.Select("Key='ScanCaptureCaseDetails'")(0).ItemArray(3)
                ProcessMatterChange()
            End If

            lblActionDesc.Text = dtSettings.Select("Key='ScanCaptureActionDesc'")(0).ItemArray(3)
            ' The values are the "True"/"False" strings written by SaveUserSettings, converted to
            ' Boolean when assigned.
            chkConvertToPDF.IsChecked = dtSettings.Select("Key='ScanCaptureConvertToPDF'")(0).ItemArray(3).ToString().Trim()
            chkRemoveSource.IsChecked = dtSettings.Select("Key='ScanCaptureRemoveSource'")(0).ItemArray(3).ToString().Trim()
            chkImportInSingleAction.IsChecked = dtSettings.Select("Key='ScanCaptureImportToSingleAction'")(0).ItemArray(3).ToString().Trim()
            chkSetAsComplete.IsChecked = dtSettings.Select("Key='ScanCaptureSetCapturedAsComplete'")(0).ItemArray(3).ToString().Trim()
            chkActionAsGenerated.IsChecked = dtSettings.Select("Key='ScanCaptureSetAsGenerated'")(0).ItemArray(3).ToString().Trim()
            chkUseFileDate.IsChecked = dtSettings.Select("Key='ScanCaptureUseFileDate'")(0).ItemArray(3).ToString().Trim()
            chkRetainOptions.IsChecked = dtSettings.Select("Key='ScanCaptureRetainSettings'")(0).ItemArray(3).ToString().Trim()

            ' Applies the same locking as chkUseFileDate_Click. The saved document-date choice is
            ' used only when the file date is off.
            If chkUseFileDate.IsChecked <> True Then
                dateSelector.IsEnabled = True
                chkUseFileDateAsDocDate.IsEnabled = True
                chkUseFileDateAsDocDate.IsChecked = dtSettings.Select("Key='ScanCaptureUseFileDateAsDocumentDate'")(0).ItemArray(3).ToString().Trim()
            Else
                dateSelector.IsEnabled = False
                chkUseFileDateAsDocDate.IsChecked = True
                chkUseFileDateAsDocDate.IsEnabled = False
            End If
            ' The date picker always starts at the current time, whatever was saved.
            dateSelector.EditValue = DateTime.Now

            ' The saved handler comes first, then the logged-on handler. The lookup is filled
            ' using that code before EditValue is set, so the value is present in its list.
            If Not (String.IsNullOrEmpty(dtSettings.Select("Key='ScanCaptureHandlerCode'")(0).ItemArray(3))) Then
                dxlookupHandler.ItemsSource = LoadHandlersLookup(dtSettings.Select("Key='ScanCaptureHandlerCode'")(0).ItemArray(3))
                dxlookupHandler.EditValue = dtSettings.Select("Key='ScanCaptureHandlerCode'")(0).ItemArray(3)
            Else
                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    dxlookupHandler.ItemsSource = LoadHandlersLookup(ComponentLogon.LogonHandler.sHandler)
                    dxlookupHandler.EditValue = ComponentLogon.LogonHandler.sHandler
                End If
            End If

            ' Applied only when a class was saved. Otherwise the lookup's source is not set here.
            If Not (String.IsNullOrEmpty(dtSettings.Select("Key='ScanCaptureDocumentClass'")(0).ItemArray(3))) Then
                dxlookupDocCLass.ItemsSource = LoadDocClassLookup(If(dtSettings.Select("Key='ScanCaptureDocumentClass'")(0).ItemArray(3) Is Nothing, _
                                                                 "", dtSettings.Select("Key='ScanCaptureDocumentClass'")(0).ItemArray(3)))
                dxlookupDocCLass.EditValue = dtSettings.Select("Key='ScanCaptureDocumentClass'")(0).ItemArray(3)
            End If
        Catch ex As Exception
            'no case here, if the options not set yet
        End Try


    End Sub

    ''' <summary>
    ''' Builds &lt;ScanCaptureUserSettings handler="…"&gt; with one &lt;Setting Key="…"
    ''' Value="…"/&gt; per option. The keys must match those read in LoadLastSettings. Any failure
    ''' is logged, and the result tells callers whether the settings were stored.
    ''' </summary>
    Private Function SaveUserSettings() As Boolean
        ' All sixteen settings are built in memory before the single database call, so any
        ' exception while building skips the call and returns False.
        Try
            Dim objKhData As New KHData

            Dim xDoc As New XmlDocument
            Dim xRoot As XmlElement
            Dim xChild As XmlElement
            Dim xAttr As XmlAttribute

            xRoot = xDoc.CreateElement("ScanCaptureUserSettings")
            xDoc.AppendChild(xRoot)

            xAttr = xDoc.CreateAttribute("handler")
            ' The handler is sent as an attribute on the root element, not as a separate
            ' parameter.
            xAttr.Value = LogonHandler.sHandler
            xRoot.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureActionCode"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = txtActionCode.Text
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureCaseMatter"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = txtCaseMatter.Text
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureCaseDetails"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = lblCaseDetails.Text
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureActionDesc"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = lblActionDesc.Text.Trim()
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureRemoveSource"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            ' Check boxes are stored as "True"/"False" text, which LoadLastSettings converts back
            ' into IsChecked values.
            xAttr.Value = If(chkRemoveSource.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureConvertToPDF"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkConvertToPDF.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureImportToSingleAction"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkImportInSingleAction.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureSetCapturedAsComplete"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkSetAsComplete.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureSetAsGenerated"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkActionAsGenerated.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureUseFileDate"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkUseFileDate.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureUseFileDateAsDocumentDate"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkUseFileDateAsDocDate.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureHandlerCode"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            ' A null lookup is stored as an empty string. LoadLastSettings reads an empty saved
            ' handler as a signal to use the logged-on handler.
            xAttr.Value = If(dxlookupHandler.EditValue Is Nothing, "", dxlookupHandler.EditValue)
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureDocumentClass"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(dxlookupDocCLass.EditValue Is Nothing, "", dxlookupDocCLass.EditValue)
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureLastSelectedFolder"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            ' The two folder paths given to the constructor are saved here, but LoadLastSettings
            ' does not read them back.
            xAttr.Value = selectedPathorFilePath
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureDirectLastSelectedFolder"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = directSelectedPath
            xChild.Attributes.SetNamedItem(xAttr)

            xChild = xDoc.CreateElement("Setting")
            xRoot.AppendChild(xChild)

            xAttr = xDoc.CreateAttribute("Key")
            xAttr.Value = "ScanCaptureRetainSettings"
            xChild.Attributes.SetNamedItem(xAttr)

            xAttr = xDoc.CreateAttribute("Value")
            xAttr.Value = If(chkRetainOptions.IsChecked, "True", "False")
            xChild.Attributes.SetNamedItem(xAttr)


            Dim oDocXMLParam As New OleDbParameter("XML", OleDbType.VarWChar, -1)
            Dim e(0) As OleDbParameter
            oDocXMLParam.Value = xDoc.OuterXml
            e(0) = oDocXMLParam
            ' The whole XML document goes in one parameter, and the handler inside it picks whose
            ' settings are written.
            objKhData.ExecuteNonQuery("ky_NETSPSaveScanCaptureUserSettings", e, True)
            Return True
        Catch ex As Exception
            Dim objErrorLog As New ErrorLog()
            objErrorLog.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leaving the box re-validates the code. An unknown code ("0") reopens the picker, and an
    ''' empty box clears the description.
    ''' </summary>
    Private Sub txtActionCode_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If Not String.IsNullOrEmpty(txtActionCode.Text) Then
            Dim ActionDes As String
            ActionDes = ValidateActionCode()
            If ActionDes = "0" Then
                LoadActionCodePopup()
            Else
                lblActionDesc.Text = ActionDes
            End If
        Else
            lblActionDesc.Text = String.Empty
        End If
    End Sub

    Private Sub btnSelectAction_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSelectAction.Click
        LoadActionCodePopup()
    End Sub

    ''' <summary>
    ''' Saves on demand even when Retain options is unticked, and reports the Boolean result from
    ''' SaveUserSettings.
    ''' </summary>
    Private Sub btnSaveSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveSettings.Click
        If SaveUserSettings() Then
            MessageBox.Show("The settings has been saved.",
                                       "Evlavel - Capture Documents", MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        Else
            MessageBox.Show("The settings could not be saved.",
                                       "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Writes only this key and does so straight away, so unticking Retain is stored even though OK
    ''' will then skip SaveUserSettings.
    ''' </summary>
    Private Sub chkRetainOptions_Click(sender As Object, e As Windows.RoutedEventArgs) Handles chkRetainOptions.Click
        If chkRetainOptions.IsChecked Then
            UpdateUserSettings("ScanCaptureRetainSettings", "True")
        Else
            UpdateUserSettings("ScanCaptureRetainSettings", "False")
        End If
    End Sub

    ''' <summary>
    ''' Writes one key/value pair for the logged-on handler. Every error is swallowed, so callers
    ''' never learn that a write failed.
    ''' </summary>
    Private Sub UpdateUserSettings(key As String, value As String)
        Try
            Dim objKHData As New KHData
            Dim objParam(2) As OleDbParameter
            objParam(0) = New OleDbParameter(" @Handler", LogonHandler.sHandler)
            objParam(1) = New OleDbParameter("@key", key)
            objParam(2) = New OleDbParameter("@value", value)

            objKHData.ExecuteNonQuery("Ky_NETSetUserSettings", objParam, True)

        Catch ex As Exception

        End Try
    End Sub

#Region "Docfolders"

    ''' <summary>
    ''' FolderID 0 together with KeyValue set to matterCode selects the matter's tree, and
    ''' dfControl_GetTreeView supplies its data from matterCode.
    ''' </summary>
    Sub ReloadMatterDocFolders()
        Me.dfControl.FolderID = 0
        Me.dfControl.KeyValue = Me.matterCode
        Me.dfControl.ReloadTreeview()
    End Sub

    ''' <summary>
    ''' Raised when the Docfolders UserControl requests a document folder icon from storage
    ''' </summary>
    ''' <param name="nID">The unique ID of the document folder's image - stored in the document folder's XML and in the images database table</param>
    ''' <param name="oImg">Returned image</param>
    Private Sub dfControl_GetFolderIcon(nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        ' oImg stays Nothing unless the first table has an "image" column and at least one row.
        ' Each guard below disposes the DataSet and exits, and query errors are swallowed.
        oImg = Nothing
        Dim oDS As DataSet = Nothing
        Try
            Dim objKHData As New KHData
            Dim objParam(0) As OleDb.OleDbParameter

            objParam(0) = New OleDb.OleDbParameter("@id", nID)

            oDS = objKHData.FillDataSet("[dbo].[ky_NETSPGetDocFolderUploadedImage]", objParam, True)
        Catch
        End Try
        If oDS Is Nothing Then
            oImg = Nothing
            Exit Sub
        End If
        If oDS.Tables Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables.Count = 0 Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Columns Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If Not oDS.Tables(0).Columns.Contains("image") Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Rows Is Nothing Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        If oDS.Tables(0).Rows.Count = 0 Then
            Try
                oDS.Dispose()
                oDS = Nothing
                Exit Sub
            Catch
            End Try
        End If
        Try
            ' Only the first row is read. A failed assignment, such as from DBNull, is swallowed
            ' and leaves oImg as Nothing.
            oImg = oDS.Tables(0).Rows(0)("image")
        Catch
        End Try
        Try
            oDS.Dispose()
            oDS = Nothing
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Raised when the Docfolders UserControl has a new image that needs to be stored in the database - usually as the user selects one from their file system
    ''' </summary>
    ''' <param name="oImg">The new icon - will already have been resized appropriately by the user control itself</param>
    ''' <param name="NewId">The newly created ID of the record that has been added to the images database table. This is necessary to identify the image in the document folder's XML when it is saved by the user control.</param>
    Private Sub dfControl_StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer) Handles dfControl.StoreFolderIcon
        'insert into the images table and get the new id
        Dim oParams(0) As OleDb.OleDbParameter

        ' The binary parameter has no name, so it is matched by position in the SQL text that
        ' ResCode returns.
        Dim param As New OleDb.OleDbParameter
        param.OleDbType = OleDb.OleDbType.VarBinary
        param.Direction = ParameterDirection.Input
        param.Value = oImg

        oParams(0) = param

        Dim oKHData As New KHData
        ' The scalar result is the new image row's ID. It is both returned through NewId and used
        ' as the key in the shared icon collection.
        Dim newImageId As Integer = oKHData.ExecuteScalar(ResCode.GetSQLStatement("AddDocFolderUploadedImage"), oParams, True)

        Dim oBitMapImg As New System.Windows.Media.Imaging.BitmapImage
        Dim oMemoryStream As New MemoryStream(oImg)
        oBitMapImg.BeginInit()
        ' OnLoad decodes the whole stream during EndInit, which is why the MemoryStream can be
        ' closed just after. Freeze makes the image read-only so it can be shared across threads.
        oBitMapImg.CacheOption = BitmapCacheOption.OnLoad
        oBitMapImg.StreamSource = oMemoryStream
        oBitMapImg.EndInit()
        Try
            If oBitMapImg.CanFreeze Then
                oBitMapImg.Freeze()
            End If
        Catch
        End Try
        Try
            oMemoryStream.Close()
        Catch
        End Try
        Try
            oMemoryStream.Dispose()
        Catch
        End Try
        oMemoryStream = Nothing
        ' The decoded image is added to the shared icon collection under its new ID, so the tree
        ' has it without another database read.
        Globals.moDocFolderIcons.Add(newImageId, oBitMapImg)
        NewId = newImageId
    End Sub

    ''' <summary>
    ''' Raised when the document folder UserControl requests the document folder XML in order to load or save it.
    ''' </summary>
    ''' <param name="MaintenanceMode">The maintenance mode is a selection determined by the two parameters sKey and iFolderID</param>
    ''' <param name="sKey">The second parameter of the maintenance mode. Will be the template code if iFolderID is 0.</param>
    ''' <param name="iFolderID">The id of the template or folder being viewed</param>
    ''' <param name="oDS">Set to the returned DataSet which must contain the selected document folder XML.</param>
    Private Sub dfControl_GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        ' MaintenanceMode, sKey and iFolderID are ignored. The returned tree always belongs to the
        ' current matterCode.
        Dim oKHData As New KHData

        Dim oParams(0) As OleDbParameter
        oParams(0) = New OleDbParameter("@MatterCode", matterCode)

        oDS = oKHData.FillDataSet("[dbo].[ky_NETSPGetMatterDocFolderTree]", oParams, True)
    End Sub

    ''' <summary>
    ''' Hovering the toggle swaps it for the tree, its border, its label and the pin area.
    ''' </summary>
    Private Sub gDocFoldersToggle_MouseEnter(sender As Object, e As MouseEventArgs) Handles gDocFoldersToggle.MouseEnter

        Me.gDocFoldersToggle.Visibility = Windows.Visibility.Hidden
        Me.dfControl.Visibility = Windows.Visibility.Visible
        Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Visible
        Me.gDocFolderTreeLabel.Visibility = Windows.Visibility.Visible
        Me.gDocFolderTreePin.Visibility = System.Windows.Visibility.Visible

        ' Pending window messages are handled first so the panels just made visible can paint
        ' before the tree reloads.
        System.Windows.Forms.Application.DoEvents()
        ' Reloads only on the first hover. Later reloads come from ProcessMatterChange, which
        ' calls ReloadMatterDocFolders directly.
        If Me.mbNewMatterForDocfolders Then
            Me.dfControl.ReloadTreeview()
        End If
        Me.mbNewMatterForDocfolders = False


    End Sub

    ''' <summary>
    ''' Visibility value 0 is Visible. While the pin-set icon shows, the tree is unpinned and
    ''' collapses back to the toggle when the mouse leaves; when pinned it stays open.
    ''' </summary>
    Private Sub gdfControl_MouseLeave(sender As Object, e As MouseEventArgs) Handles gdfControl.MouseLeave
        If Me.iDocFolderTreePinSet.Visibility = 0 Then
            Me.dfControl.Visibility = Windows.Visibility.Hidden
            Me.gDocFolderTreePin.Visibility = Windows.Visibility.Hidden
            Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Hidden
            Me.gDocFolderTreeLabel.Visibility = System.Windows.Visibility.Hidden
            Me.gDocFoldersToggle.Visibility = System.Windows.Visibility.Visible


        End If
    End Sub

    ''' <summary>
    ''' Pinning swaps the icons, writes PinDocFolders as "True" to the registry for later sessions,
    ''' and updates the in-memory flag that ProcessMatterChange reads.
    ''' </summary>
    Private Sub iDocFolderTreePinSet_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles iDocFolderTreePinSet.MouseLeftButtonUp
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Hidden
        Globals.GetAdvancedMatterSearchRegistryKey().SetValue("PinDocFolders", "True")
        mbPinDocFolders = True
    End Sub

    ''' <summary>
    ''' The reverse of pinning: after this, leaving the tree area collapses it again.
    ''' </summary>
    Private Sub iDocFolderTreeUnPin_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles iDocFolderTreeUnPin.MouseLeftButtonUp
        Me.iDocFolderTreePinSet.Visibility = Windows.Visibility.Visible
        Me.iDocFolderTreeUnPin.Visibility = Windows.Visibility.Hidden
        Globals.GetAdvancedMatterSearchRegistryKey().SetValue("PinDocFolders", "False")
        mbPinDocFolders = False
    End Sub

#End Region

    ''' <summary>
    ''' Called after every matter change. It decides whether the folder tree is shown, reloads it
    ''' for matterCode, and always raises NewMatterSelected.
    ''' </summary>
    Private Sub ProcessMatterChange()

        ' When doc folders are off or no matter is set, only dfControl is hidden and the tree is
        ' not reloaded.
        If Not Globals.UseDocFolders Then
            Me.dfControl.Visibility = Windows.Visibility.Hidden
        ElseIf String.IsNullOrEmpty(Me.matterCode) Then
            Me.dfControl.Visibility = Windows.Visibility.Hidden
        Else
            ' Only the outer grid is forced visible. Unless pinned, the tree itself waits for a
            ' hover over the toggle.
            Me.gdfControl.Visibility = System.Windows.Visibility.Visible
            ' When pinned, the tree opens without a hover and the unpin icon is shown in place of
            ' the pin icon.
            If mbPinDocFolders Then
                Me.gDocFoldersToggle.Visibility = System.Windows.Visibility.Hidden
                Me.dfControl.Visibility = Windows.Visibility.Visible
                Me.gDocFolderTreeBorder.Visibility = Windows.Visibility.Visible
                Me.gDocFolderTreeLabel.Visibility = Windows.Visibility.Visible
                Me.gDocFolderTreePin.Visibility = Windows.Visibility.Visible
                Me.iDocFolderTreeUnPin.Visibility = System.Windows.Visibility.Visible
                Me.iDocFolderTreePinSet.Visibility = System.Windows.Visibility.Hidden
            End If

            ' Pending window messages are handled so the visibility changes can paint before
            ' ReloadMatterDocFolders runs.
            System.Windows.Forms.Application.DoEvents()
            ReloadMatterDocFolders()
        End If
        ' Raised on every path through this method, including when the tree stays hidden.
        RaiseEvent NewMatterSelected()
    End Sub


End Class
