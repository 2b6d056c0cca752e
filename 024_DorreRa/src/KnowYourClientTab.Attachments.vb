' Lets the know-your-client tab attach a user-picked file to a diary action, save the client's KYC
' details, jump to that action in the case diary, list and delete the client's other contact
' details, and step through attachments in the preview pane. Attaching runs in a fixed order: read
' the action's status, show a file dialog that starts in the remembered folder, remember the new
' folder, take a new track reference, work out a storage path, insert the attachment row, then
' save the document. The preview handlers share the attachment table dtPreviewAttachment and the
' row index nPreviewRow, and they create the document processor on first use and reuse it
' afterwards. The contact grid's saved view is reapplied only after the first load, which the
' bLoadedBefore flag records.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports KHNetworkSecurity
Imports KHNetworkSecurity.NetworkSecurity
Imports KHSkins.KHSkin
Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpf.Grid
Imports System.IO

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

#Region "Attachments"

    ''' <summary>
    ''' Returns True only when a file was picked, its row was inserted and the document was saved.
    ''' It returns False when the dialog is cancelled, the storage folder can't be made, the insert
    ''' reports "NOCHANGE", or any step inside the capture throws. In each of those cases except a
    ''' cancel, a message is shown first.
    ''' </summary>
    Private Function LoadAttachments(ByVal Actionid As Integer) As Boolean
        BusyOrNot.SetBusy()
        Dim blnMakeReadonly As Boolean = False

        Dim oParams() As OleDbParameter = New OleDbParameter() _
        {
            New OleDbParameter("@ACTIONID", Actionid)
        }

        Dim dataTable As DataTable = Nothing
        Try
            ' If the action query fails, dataTable stays Nothing and the read-only flag stays
            ' False, so the capture still goes ahead.
            dataTable = DBCode.moKHD.FillDataTableWithoutTransaction((ResCode.GetSQLStatement("CCFetchAllDiary")), CType(oParams, System.Data.OleDb.OleDbParameter()))
        Catch
        End Try
        If dataTable IsNot Nothing Then
            If dataTable.Rows IsNot Nothing AndAlso dataTable.Rows.Count > 0 Then
                Try
                    ' Only the first row is read. The file is made read-only only when the action
                    ' is complete and the system setting is on, since the setting defaults to
                    ' False. A missing or unconvertible STATUS is swallowed and leaves the flag
                    ' False.
                    If dataTable.Rows(0)("STATUS") = 1 Then 'Complete
                        blnMakeReadonly = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    End If
                Catch
                End Try
            End If
            ' Only the read-only flag is needed later, so the table is released as soon as that
            ' flag is known.
            Try
                dataTable.Dispose()
            Catch
            End Try
            dataTable = Nothing
        End If


        Dim oOpenFile As New System.Windows.Forms.OpenFileDialog

        oOpenFile.Title = ResCode.GetResourceString("OpenFile")
        Dim oParHand As New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        Dim oParKey As New OleDbParameter("@Key", "TaskAttachmentPath")

        Dim oVal As Object
        Dim sUserSetting As String
        Dim oParams2() As OleDbParameter = New OleDbParameter() {oParHand, oParKey}
        ' This is the folder remembered for the current handler under TaskAttachmentPath. The
        ' dialog opens there only if that folder still exists; otherwise, or if no value is
        ' stored, it opens in the user's Personal (Documents) folder.
        oVal = DBCode.moKHD.ExecuteScalar((ResCode.GetSQLStatement("GetUserSettings")), oParams2, True)
        If Not oVal Is Nothing Then
            sUserSetting = CStr(oVal)
            If NetworkSecurity.DirectoryExists(sUserSetting) Then
                oOpenFile.InitialDirectory = oVal.ToString
            Else
                oOpenFile.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

        Else
            oOpenFile.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        oOpenFile.Filter = "All files (*.*)|*.*"

        ' Win32Wrapper parents the WinForms dialog to the WPF window that holds this control. Any
        ' result other than OK returns False before any write is made.
        If oOpenFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then
            ' Update the stored Path in User Settings
            Try
                ' The text before the last backslash is stored, so C:\Docs\Letters\a.pdf stores
                ' C:\Docs\Letters. This runs before the insert, so the folder is remembered even
                ' if the capture later fails.
                UpdateUserSettings("TaskAttachmentPath", oOpenFile.FileName.Substring(0, oOpenFile.FileName.LastIndexOf("\")))
                BusyOrNot.SetBusy()
                ' The scalar is converted through its string form to Int64 and then narrowed with
                ' CInt. A value outside the Integer range throws and ends in the capture-error
                ' message.
                Dim nTrackReference As Long = Convert.ToInt64(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString)

                Dim oNewDoc As New NSDocItem
                oNewDoc.TrackReference = CInt(nTrackReference)
                oNewDoc.FilePath = oOpenFile.FileName
                ' The document keeps the type from Get3CharFileType. The raw extension in sType
                ' below is what goes to the insert and to the WAV check.
                oNewDoc.Type = Get3CharFileType(oNewDoc.FilePath)
                oNewDoc.IMDocID = ""
                oNewDoc.DocumentName = IO.Path.GetFileNameWithoutExtension(oOpenFile.FileName)
                Dim sType As String
                sType = IO.Path.GetExtension(oOpenFile.FileName)
                ' GetExtension gives ".pdf", which is trimmed to "pdf". A file with no extension
                ' gives "", which is kept as it is.
                If sType.Length > 0 Then
                    sType = sType.Substring(1)
                End If

                ' The storage location comes from the matter code, document name and track
                ' reference. The original extension is added after this check.
                Dim sPath As String = NSDocItem.GetEvlavelLocation(Globals.oMainWindow.moCurrentMatter.MatterCode, oNewDoc.DocumentName, oNewDoc.TrackReference)
                If sPath Is Nothing Then
                    'Unable to create the storage folder
                    Dim asButtons As New List(Of String)
                    asButtons.Add(GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCreateStorageFolder", "Please"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, asButtons, Nothing, 1)
                    Return False
                End If
                ' The extension is appended only when the source has one, so a.docx gives the
                ' returned path plus ".docx".
                If Not String.IsNullOrEmpty(IO.Path.GetExtension(oOpenFile.FileName)) Then
                    sPath = sPath & IO.Path.GetExtension(oOpenFile.FileName)
                End If

                Dim sLawSociety As String = "GEN"
                Dim sWAVFile As String = "N"
                ' UCase makes "wav", "Wav" and "WAV" all flag the row as a WAV file.
                If UCase(sType) = "WAV" Then
                    sWAVFile = "Y"
                End If

                ' The row records sPath, the storage location, while oNewDoc.FilePath still points
                ' at the picked source file. Any result other than "NOCHANGE" counts as inserted;
                ' "NOCHANGE" is answered with the path-limit message.
                If InsertDiaryAttachment(Actionid, CInt(nTrackReference), Globals.oMainWindow.moCurrentMatter.MatterCode, String.Empty, oNewDoc.DocumentName, sPath, sType, sLawSociety, Date.Now, CurrentUser.msCurrentHandler,
                                       Date.Now, CurrentUser.msCurrentHandler, "Y", sWAVFile, "Capture", 0, 0, oNewDoc.DocumentText) <> "NOCHANGE" Then
                    Dim sFileName As String = String.Empty
                    Try
                        sFileName = IO.Path.GetFileName(sPath)
                    Catch ex As Exception

                    End Try
                    ' Unless the naming method is "T", the document name is cut from the stored
                    ' file name at its last underscore, so "Report_123.pdf" becomes "Report". A
                    ' name with no underscore keeps the earlier name.
                    If Not String.IsNullOrEmpty(sFileName) AndAlso
                               msDocumentNamingMethod <> "T" _
                            AndAlso sFileName.LastIndexOf("_") > -1 Then
                        oNewDoc.DocumentName = sFileName.Substring(0, sFileName.LastIndexOf("_"))
                    End If
                    ' The read-only flag worked out from the action's status at the start is
                    ' applied when the document is saved.
                    oNewDoc.SaveAsEvlavelDocument(Globals.oMainWindow.moCurrentMatter.MatterCode, blnMakeReadonly)
                Else
                    Dim asButtons As New List(Of String)
                    asButtons.Add(GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FilePathlimitExceeded"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
                    Return False
                End If

            Catch ex As Exception
                ' Reached for any exception in the capture steps, such as a failed track-reference
                ' conversion or a failed save.
                Dim asButtons As New List(Of String)
                asButtons.Add(GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, asButtons, Nothing, 1)
                Return False
            End Try
        Else
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Writes one key/value pair for the current handler through the SetUserSettings statement.
    ''' Every error is swallowed, so remembering a setting never stops the caller.
    ''' </summary>
    Private Sub UpdateUserSettings(ByVal key As String, ByVal value As String)
        Try
            Dim oParHand As New OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
            Dim oParKey As New OleDbParameter("@key", key)
            Dim oParValue As New OleDbParameter("@value", value)
            Dim oParams() As OleDbParameter = New OleDbParameter() _
            {
                oParHand,
                oParKey,
                oParValue
            }
            DBCode.moKHD.ExecuteNonQuery((ResCode.GetSQLStatement("SetUserSettings")), CType(oParams, System.Data.OleDb.OleDbParameter()), True)

        Catch ex As Exception

        End Try

    End Sub



#End Region


#Region "Diary Actions"
    Private Sub btnIDCode_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnIDCode.Click
        ' The diary entry is added before the ID-code popup is closed.
        AddDiary()
        PopupIDCode.IsOpen = False
    End Sub

    Private Sub btnIDCodeCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnIDCodeCancel.Click
        PopupIDCode.IsOpen = False
    End Sub

    ''' <summary>
    ''' The ID code list has the focus as soon as the popup asks for the code.
    ''' </summary>
    Private Sub PopupIDCode_Opened(ByVal sender As Object, ByVal e As System.EventArgs)
        lkIDCode.Focus()
    End Sub

    ''' <summary>
    ''' Saves the KYC details for the current matter's client. An empty type, client type or
    ''' introduction combo sends "0", and an empty status sends "". The instruction time is sent as
    ''' year, month and day digits followed by 24-hour time.
    ''' </summary>
    Private Sub MoneyLaundering()

        Try
            Dim oParams() As OleDbParameter = New OleDbParameter() _
             {
                     New OleDbParameter("@KYCTYPE", If(cmbType.EditValue Is Nothing, "0", cmbType.EditValue)),
                     New OleDbParameter("@STATUS", If(cmbStatus.EditValue Is Nothing, "", cmbStatus.EditValue)),
                     New OleDbParameter("@CLIENTTYPE", If(cmbClientType.EditValue Is Nothing, "0", cmbClientType.EditValue)),
                     New OleDbParameter("@INTRODUCTOINBY", If(cmdIntroductionBy.EditValue Is Nothing, "0", cmdIntroductionBy.EditValue)),
                     New OleDbParameter("@CLIENTCODE", Globals.oMainWindow.moCurrentMatter.ClientCode),
                     New OleDbParameter("@SCDD_Category", txtSCDD.Text),
                     New OleDbParameter("@LASTINSTRUCTIONRECIEVED", Now.ToString("yyyyMMdd HH:mm"))
             }
            DBCode.moKHD.ExecuteNonQuery((ResCode.GetSQLStatement("KYCSaveDetails")), CType(oParams, System.Data.OleDb.OleDbParameter()), True)
            ' The label shows today's date in the current culture's short pattern, and only after
            ' the save succeeds, because an exception skips this line.
            tbLastInstructionRecieved.Text = Date.Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the first CaseDiaryPage found among the centre page's children. If there is none, it
    ''' activates the client-case menu and selects the case diary item in the first navigation
    ''' group. If the page is collapsed, it only activates the menu; if it is visible, it only
    ''' updates the current action and matter.
    ''' </summary>
    Private Sub GoToCaseDiary(ByVal Actionid As Integer, ByVal casecode As String)
        Try
            BusyOrNot.SetBusy()
            Dim oCaseDiaryPage As CaseDiaryPage = Nothing
            For Each view In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                If oCaseDiaryPage Is Nothing Then
                    oCaseDiaryPage = TryCast(view, CaseDiaryPage)
                End If
            Next

            If oCaseDiaryPage Is Nothing Then
                Globals.oMainWindow.moCurrentAction.ActionID = CStr(Actionid)
                SetCurrentMatterAndFormFields(casecode)
                With Globals.oMainWindow
                    .MainBottomMenu.SetActive("ClientCaseMain")
                    .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuClientCase.navBar.Groups(0)
                    .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuClientCase.smCaseDiary
                End With

            ElseIf oCaseDiaryPage.Visibility = Visibility.Collapsed Then
                Globals.oMainWindow.moCurrentAction.ActionID = CStr(Actionid)
                SetCurrentMatterAndFormFields(casecode)
                Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
            ElseIf oCaseDiaryPage.Visibility = Visibility.Visible Then
                Globals.oMainWindow.moCurrentAction.ActionID = CStr(Actionid)
                SetCurrentMatterAndFormFields(casecode)
            End If
            ' The children are searched again so that a page which appeared after the navigation
            ' above is used. The page then refetches interactively and selects the requested
            ' action.
            For Each view In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                If oCaseDiaryPage Is Nothing Then
                    oCaseDiaryPage = TryCast(view, CaseDiaryPage)
                End If
            Next
            oCaseDiaryPage.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
            oCaseDiaryPage.SelectDiaryItem(Actionid)
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub bDiaryActivityGoTo_Click(sender As Object, e As RoutedEventArgs) Handles bDiaryActivityGoTo.Click
        ' ActionId and CaseCode come from the focused record row as Objects. Visual Basic converts
        ' them implicitly to the Integer and String that GoToCaseDiary takes.
        Dim bc As Object = gcDiaryRecord.GetFocusedRowCellValue("ActionId")
        Dim casecode As Object = gcDiaryRecord.GetFocusedRowCellValue("CaseCode")
        GoToCaseDiary(bc, casecode)
    End Sub

    Private Sub gcDiaryRecord_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles gcDiaryRecord.MouseDown
        ' The go-to button is enabled only while the record grid has at least one selected item.
        If gcDiaryRecord.SelectedItems.Count > 0 Then
            bDiaryActivityGoTo.IsEnabled = True
        Else
            bDiaryActivityGoTo.IsEnabled = False
        End If
    End Sub
#End Region

#Region "1.9 - Contacts - Other Details"
    ''' <summary>
    ''' Clearing ItemsSource first means an empty or failed query never leaves the previous client's
    ''' rows showing. No rows leaves the grid unbound.
    ''' </summary>
    Public Sub FetchLatestOtherContactDetails()
        Dim oDT As New DataTable
        gcOtherDetails.ItemsSource = Nothing

        Try
            Dim oParams() As OleDbParameter = New OleDbParameter() _
         {
                 New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)
         }
            oDT = DBCode.moKHD.FillDataTableWithoutTransaction((ResCode.GetSQLStatement("CONFetchOtherContactDetails")), CType(oParams, System.Data.OleDb.OleDbParameter()))
            If oDT.Rows.Count > 0 Then
                gcOtherDetails.ItemsSource = oDT
            Else
                gcOtherDetails.ItemsSource = Nothing

            End If

            ' Each column is made non-focusable and named from its field name via
            ' MakeFieldNameValid. A failure on one column is ignored so the other columns are
            ' still processed.
            For Each oColumn In gcOtherDetails.Columns
                Try
                    oColumn.AllowFocus = False
                    oColumn.Name = Globals.MakeFieldNameValid(oColumn.FieldName)
                Catch
                End Try
            Next
            ' Clearing the current item, setting and then clearing the current column, and
            ' clearing the selection leave the grid with no focused row or cell.
            gcOtherDetails.CurrentItem = Nothing
            gcOtherDetails.CurrentColumn = gcOtherDetails.Columns(0)
            gcOtherDetails.CurrentColumn = Nothing
            gcOtherDetails.SelectedItem = Nothing
            ' The first load applies the search control's default view; later loads reapply the
            ' saved view msdxgClientContact_SearchView.
            If bLoadedBefore Then
                dxgClientContact_Search.SetView(msdxgClientContact_SearchView)
            Else
                dxgClientContact_Search.SetDefaultView()
            End If

            bLoadedBefore = True
            gcOtherDetails.CurrentItem = Nothing

            dxgClientContact_Search.txtSearch.Text = ""
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the contact in the first selected row, keyed by its trimmed CLNUMCONTACT, and only
    ''' when the grid shows rows. An output result of "1" means deleted and triggers a reload; any
    ''' other result shows the failure message.
    ''' </summary>
    Private Sub DeleteOtherContactDetails()
        Dim nResult As New OleDbParameter("@Result", String.Empty)
        Try
            If gcOtherDetails.VisibleRowCount > 0 Then
                Dim oItems = gcOtherDetails.SelectedItems
                Dim curCode As String = CType(gcOtherDetails.SelectedItems(0), DataRowView)("CLNUMCONTACT").ToString.Trim

                Dim oParams() As OleDbParameter = New OleDbParameter() _
              {
                  New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                  New OleDbParameter("@NumContact", curCode),
                  nResult
              }

                nResult.Direction = ParameterDirection.Output
                nResult.Size = 1
                DBCode.moKHD.ExecuteNonQuery((ResCode.GetSQLStatement("CONDeleteOtherContacts")), CType(oParams, System.Data.OleDb.OleDbParameter()), True)
                If nResult.Value <> "1" Then
                    Dim asButtons As New List(Of String)
                    asButtons.Add(GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("OtherContactFailedDelete"), ResCode.GetResourceString("OtherContact"), MessageDialog.IconType.Question, asButtons, Nothing, 1)
                Else
                    FetchLatestOtherContactDetails()
                End If
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region


#Region "Preview"
    ''' <summary>
    ''' The preview asks for a document by its IManage id; the local path of the fetched copy is
    ''' returned through msPreviewDoc. A failed fetch returns "" instead of raising.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(ByVal msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            msPreviewDoc = String.Empty
        End Try

    End Sub

    ''' <summary>
    ''' Opens only the previewed document, as a one-item list. Its matter code comes from
    ''' GetDocumentContext for the track reference.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer) Handles pvPreview.OpenDocument
        Dim moDocs As New List(Of NSDocItem)
        Dim nCurrentDocTrackReference As Integer = 0
        Dim sCurrentMatterCode As String = String.Empty
        NSDocItem.GetDocumentContext(nTrackReference, sCurrentMatterCode, nCurrentDocTrackReference)

        Dim oFirstDoc As New NSDocItem
        oFirstDoc.IMDocID = sIMDocID
        oFirstDoc.FilePath = sFilePath
        oFirstDoc.Type = sType
        oFirstDoc.DocumentName = sDocName
        oFirstDoc.TrackReference = nTrackReference
        oFirstDoc.MatterCode = sCurrentMatterCode
        moDocs.Add(oFirstDoc)

        ' The processor, its owner window and its temp folder are set up only once and then
        ' reused. Only its document list is replaced on each open.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = OwnerWindow
            moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        End If

        moDocumentProcessor.Documents = moDocs

        moDocumentProcessor.DocumentOpen()
    End Sub

    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        If Not dtPreviewAttachment Is Nothing Then
            ' The index advances only while it is below the last row. With 3 rows it stops at 2,
            ' and pressing Next again re-shows row 2.
            If (dtPreviewAttachment.Rows.Count - 1) > nPreviewRow Then
                nPreviewRow = nPreviewRow + 1
            End If
            ShowNextDocument(nPreviewRow)
        End If
    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        If Not dtPreviewAttachment Is Nothing Then
            ' The index stops at 0, so pressing Previous on the first row re-shows row 0.
            If nPreviewRow <> 0 Then
                nPreviewRow = nPreviewRow - 1
            End If
            ShowPreviousDocument(nPreviewRow)
        End If
    End Sub

    ''' <summary>
    ''' Refocuses the activity row with the focused ActionId, then previews row _ID of the
    ''' attachment table. Preview happens only when the table has rows and SCWPFolderExists is true,
    ''' and access is logged only for a non-zero track reference.
    ''' </summary>
    Private Sub ShowNextDocument(ByVal _ID As Integer)
        Try
            BusyOrNot.SetBusy()
            Dim ID As Object = gcActivityGrid.GetFocusedRowCellValue("ActionId")
            Dim RowIndex As Integer = 0
            Dim b_FoundRow As Boolean = False
            Dim nHandle As Integer = 0

            ' Group rows are skipped because only data rows carry an ActionId cell. The first
            ' matching visible row wins.
            For RowIndex = 0 To gcActivityGrid.VisibleRowCount - 1
                nHandle = gcActivityGrid.GetRowHandleByVisibleIndex(RowIndex)
                If Not gcActivityGrid.IsGroupRowHandle(nHandle) AndAlso gcActivityGrid.GetCellValue(nHandle, "ActionId") = ID Then
                    b_FoundRow = True
                    Exit For
                End If
            Next

            If b_FoundRow = True Then
                ' The row is selected and the view and grid are focused before FocusedRowHandle is
                ' set, which keeps keyboard focus on that activity row while the preview changes.
                gcActivityGrid.SelectItem(nHandle)
                CType(gcActivityGrid.View, UIElement).Focus()
                CType(gcActivityGrid, UIElement).Focus()
                gcActivityGrid.View.FocusedRowHandle = nHandle
            End If

            If dtPreviewAttachment Is Nothing Then Exit Sub

            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"

                If dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CType(dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE"), Integer), "Preview")
                End If
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(_ID)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(_ID)("FILEPATH").ToString.Trim,
               dtPreviewAttachment.Rows(_ID)("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(_ID)("IMDOCID").ToString.Trim, CType(dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE"), Integer))
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as ShowNextDocument, but reads the attachment row from the nPreviewRow
    ''' field. Its only caller passes that same field as _ID.
    ''' </summary>
    Private Sub ShowPreviousDocument(ByVal _ID As Integer)
        Try
            BusyOrNot.SetBusy()
            Dim ID As Object = gcActivityGrid.GetFocusedRowCellValue("ActionId")
            Dim RowIndex As Integer = 0
            Dim b_FoundRow As Boolean = False
            Dim nHandle As Integer = 0

            For RowIndex = 0 To gcActivityGrid.VisibleRowCount - 1
                nHandle = gcActivityGrid.GetRowHandleByVisibleIndex(RowIndex)
                If Not gcActivityGrid.IsGroupRowHandle(nHandle) AndAlso gcActivityGrid.GetCellValue(nHandle, "ActionId") = ID Then
                    b_FoundRow = True
                    Exit For
                End If
            Next

            If b_FoundRow = True Then
                gcActivityGrid.SelectItem(nHandle)
                CType(gcActivityGrid.View, UIElement).Focus()
                CType(gcActivityGrid, UIElement).Focus()
                gcActivityGrid.View.FocusedRowHandle = nHandle
            End If

            If dtPreviewAttachment Is Nothing Then Exit Sub

            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"

                If dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CType(dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE"), Integer), "Preview")
                End If
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(nPreviewRow)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow)("FILEPATH").ToString.Trim,
                        dtPreviewAttachment.Rows(nPreviewRow)("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(nPreviewRow)("IMDOCID").ToString.Trim, CType(dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE"), Integer))
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The preview is collapsed only when the toggle is visible and the preview isn't showing its
    ''' context menu. The toggle's background and text are then set to fixed ARGB colours.
    ''' </summary>
    Private Sub HidePreviewToggle()
        If gPreviewToggle.Visibility = Visibility.Visible Then
            If pvPreview.IsShowingContextMenu = False Then
                bdrPreview.Visibility = Visibility.Collapsed
                gPreviewToggle.Background = CType(New BrushConverter().ConvertFromString("#FFABABAB"), Brush)
                tbPreviewToggle.Foreground = CType(New BrushConverter().ConvertFromString("#FF444444"), Brush)
            End If
        End If
    End Sub

#End Region

End Class
