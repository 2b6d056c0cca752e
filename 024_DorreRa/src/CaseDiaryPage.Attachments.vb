Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity
Imports KHSkins

''' <summary>
''' The attachments of the selected action (CCFetchDiaryAttachments) and their preview: the first
''' attachment, or the action's text when it has none or the user prefers the action details.
''' </summary>
Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The attachment shown in the preview, as its row in dtListofAttachments.
    ''' </summary>
    Private nPreviewRow As Integer = 0

#Region "Attachments grid"

    ''' <summary>
    ''' Reloads the attachments of the first selected action, keeping the focused attachment.
    ''' </summary>
    Private Sub LoadAttachmentsGrid()
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then
            dtListofAttachments = Nothing
            dxgAttachments.ItemsSource = Nothing
            Exit Sub
        End If
        Dim nTrackReference As Integer = -1
        Try
            Dim oFocused As Object = dxgAttachments.GetFocusedRowCellValue("TRACKREFERENCE")
            If oFocused IsNot Nothing AndAlso Not IsDBNull(oFocused) Then nTrackReference = CInt(oFocused)
        Catch
        End Try
        DiaryAttachmentgridbind(oAction.ACTIONID, nTrackReference)
    End Sub

    ''' <summary>
    ''' Shows the attachments of an action and focuses the one with the track reference given, if
    ''' any (-1 for none).
    ''' </summary>
    Public Sub DiaryAttachmentgridbind(ByVal nActionID As Integer, ByVal nTrackReference As Integer)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Try
            Dim oParams(0) As OleDbParameter
            oParams(0) = New OleDbParameter("@DIARYID", nActionID)
            dtListofAttachments = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oParams)
            dxgAttachments.ItemsSource = dtListofAttachments
            If nTrackReference > 0 Then FocusTrackReference(nTrackReference)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a document has been generated for an action, its attachments are shown once the
    ''' diary has reloaded (RibbonBarHome's Generate Documents).
    ''' </summary>
    Public Sub DoDiaryAttachmentGridBindAfterLoad(ByVal nActionID As Integer)
        mnDoDiaryAttachmentGridBindAfterLoad = nActionID
        If dtDiaryAttachmentGridBindAfterLoad IsNot Nothing Then
            dtDiaryAttachmentGridBindAfterLoad.Stop()
            dtDiaryAttachmentGridBindAfterLoad = Nothing
        End If
        dtDiaryAttachmentGridBindAfterLoad = New System.Windows.Forms.Timer()
        dtDiaryAttachmentGridBindAfterLoad.Interval = 500
        dtDiaryAttachmentGridBindAfterLoad.Start()
    End Sub

    Private Sub dtDiaryAttachmentGridBindAfterLoad_Tick(sender As Object, e As EventArgs) Handles dtDiaryAttachmentGridBindAfterLoad.Tick
        ' The diary is still loading: the binding waits for the next tick.
        If moTDP IsNot Nothing Then Exit Sub
        dtDiaryAttachmentGridBindAfterLoad.Stop()
        dtDiaryAttachmentGridBindAfterLoad = Nothing
        If mnDoDiaryAttachmentGridBindAfterLoad <> 0 Then
            SelectDiaryItem(mnDoDiaryAttachmentGridBindAfterLoad)
            DiaryAttachmentgridbind(mnDoDiaryAttachmentGridBindAfterLoad, -1)
        End If
        mnDoDiaryAttachmentGridBindAfterLoad = 0
    End Sub

    ''' <summary>
    ''' An action window that changed an action's attachments (DiaryActionWindow.ReloadAction):
    ''' the attachments are reloaded when that action is the one shown.
    ''' </summary>
    Private Sub ReloadAttachments(ByVal nActionID As Integer)
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction IsNot Nothing AndAlso oAction.ACTIONID = nActionID Then LoadAttachmentsGrid()
    End Sub

    ''' <summary>
    ''' The attachments of a newly selected action are loaded, then its preview.
    ''' </summary>
    Private Sub dtAttachmentLoad_Tick(sender As Object, e As EventArgs) Handles dtAttachmentLoad.Tick
        If dtAttachmentLoad IsNot Nothing Then
            dtAttachmentLoad.Stop()
            dtAttachmentLoad = Nothing
        End If
        LoadAttachmentsGrid()
        dtLoadPreviewDocument = New System.Windows.Forms.Timer()
        dtLoadPreviewDocument.Interval = 50
        dtLoadPreviewDocument.Start()
    End Sub

    Private Sub dxgAttachments_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles dxgAttachments.SelectedItemChanged
        If dtAttachmentchange IsNot Nothing Then
            dtAttachmentchange.Stop()
            dtAttachmentchange = Nothing
        End If
        dtAttachmentchange = New System.Windows.Forms.Timer()
        dtAttachmentchange.Interval = 100
        dtAttachmentchange.Start()
    End Sub

    ''' <summary>
    ''' The attachment picked in the attachments grid is previewed.
    ''' </summary>
    Private Sub dtAttachmentchange_Tick(sender As Object, e As EventArgs) Handles dtAttachmentchange.Tick
        If dtAttachmentchange IsNot Nothing Then
            dtAttachmentchange.Stop()
            dtAttachmentchange = Nothing
        End If
        Dim oRowView As DataRowView = TryCast(dxgAttachments.SelectedItem, DataRowView)
        If oRowView Is Nothing OrElse dtListofAttachments Is Nothing Then Exit Sub
        Dim nIndex As Integer = dtListofAttachments.Rows.IndexOf(oRowView.Row)
        If nIndex < 0 Then Exit Sub
        nPreviewRow = nIndex
        PreviewAttachment(nPreviewRow)
    End Sub

    Private Sub dxgAttachmentsView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgAttachmentsView.RowDoubleClick
        bOpenAttachment_Click(sender, Nothing)
    End Sub

    Private Sub dxgAttachmentsView_ShowGridMenu(sender As Object, e As GridMenuEventArgs) Handles dxgAttachmentsView.ShowGridMenu
        For Each item In e.Items
            Dim barButtonItem As DevExpress.Xpf.Bars.BarButtonItem = TryCast(item, DevExpress.Xpf.Bars.BarButtonItem)
            If barButtonItem IsNot Nothing AndAlso barButtonItem.Name = "ItemGroupBox" Then
                barButtonItem.IsEnabled = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' The items that an undertaking disables while its attachment menu is open are enabled again
    ''' once the menu is closed.
    ''' </summary>
    Private Sub cmAttachmentMenu_Unloaded(sender As Object, e As RoutedEventArgs)
        bAdd.IsEnabled = True
        bAttachmentCWL.IsEnabled = True
        bAttachmentCWS.IsEnabled = True
        bAttachmentCWW.IsEnabled = True
    End Sub

#End Region

#Region "Attachments drag and drop"

    ''' <summary>
    ''' Files dropped on the attachments join the selected action; a closed matter takes none.
    ''' </summary>
    Private Sub dxgAttachments_DragEnter(sender As Object, e As DragEventArgs) Handles dxgAttachments.DragEnter, dxgAttachments.DragOver
        If Globals.oMainWindow.moCurrentMatter.Closed OrElse GetFirstSelectedDiaryItem() Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.None
        Else
            e.Effects = DragDropEffects.Copy
        End If
        e.Handled = True
    End Sub

    Private Sub dxgAttachments_DragLeave(sender As Object, e As DragEventArgs) Handles dxgAttachments.DragLeave
        e.Effects = DragDropEffects.None
        e.Handled = True
    End Sub

    Private Sub dxgAttachments_Drop(sender As Object, e As DragEventArgs) Handles dxgAttachments.Drop
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        e.Effects = DragDropEffects.None
        e.Handled = True
        If Globals.oMainWindow.moCurrentMatter.Closed Then Exit Sub
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then DoPasteDocsToAction(e.Data)
    End Sub

#End Region

#Region "Attachments menu"

    ''' <summary>
    ''' Attaches files picked from disk to the selected action, as a paste of those files.
    ''' </summary>
    Private Sub bAttachment_Click(sender As Object, e As RoutedEventArgs) Handles bAttachment.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If GetFirstSelectedDiaryItem() Is Nothing Then Exit Sub
        Dim oDialog As New Forms.OpenFileDialog With {.Multiselect = True, .Filter = "All files (*.*)|*.*", .Title = ResCode.GetResourceString("OpenFile")}
        If oDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then
            DoPasteDocsToAction(New DataObject(DataFormats.FileDrop, oDialog.FileNames))
        End If
    End Sub

    ''' <summary>
    ''' Links a folder to the selected action: an attachment of type FOL named "Link Folder" and
    ''' the path, which opens the folder.
    ''' </summary>
    Private Sub bAddLinktoFolder_Click(sender As Object, e As RoutedEventArgs) Handles bAddLinktoFolder.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        Try
            Dim oDialog As New Forms.FolderBrowserDialog()
            If oDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then
                Dim nTrackReference As Long = Convert.ToInt64(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())
                Globals.InsertDiaryAttachment(oAction.ACTIONID, nTrackReference, Globals.oMainWindow.moCurrentMatter.MatterCode, String.Empty, "Link Folder " & oDialog.SelectedPath, oDialog.SelectedPath, "FOL", "GEN", Date.Now, CurrentUser.msCurrentHandler, Date.Now, CurrentUser.msCurrentHandler, "Y", String.Empty, "Capture", 0, 0, String.Empty)
                DiaryAttachmentgridbind(oAction.ACTIONID, CInt(nTrackReference))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected attachments for a later paste onto an action; unlike a cut, the
    ''' originals stay where they are.
    ''' </summary>
    Private Sub bAttachmentCopy_Click(sender As Object, e As RoutedEventArgs) Handles bAttachmentCopy.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        CACommon.dtCaseAttchment = Nothing
        If dtListofAttachments Is Nothing Then Exit Sub
        For Each i As Integer In dxgAttachments.GetSelectedRowHandles
            Dim sFilePath As String = Convert.ToString(dxgAttachments.GetCellValue(i, "FILEPATH"))
            If Not NetworkSecurity.FileExists(CInt(dxgAttachments.GetCellValue(i, "TRACKREFERENCE")), 0, sFilePath) Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AttachmentNotFound", sFilePath), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, New List(Of String) From {KHSkin.GetResourceString("OkButton")})
                CACommon.dtCaseAttchment = Nothing
                Exit Sub
            End If
            Clipboard.Clear()
            If CACommon.dtCaseAttchment Is Nothing Then CACommon.dtCaseAttchment = dtListofAttachments.Clone
            For Each dr As DataRow In dtListofAttachments.Rows
                If dr.Item("TRACKREFERENCE") = dxgAttachments.GetCellValue(i, "TRACKREFERENCE") Then
                    CACommon.dtCaseAttchment.ImportRow(dr)
                End If
            Next
        Next
        CACommon._CopyOrCut = "Copy"
        ImgCut.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute))
        ImgCopy.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/CopyIcon1.png", UriKind.Absolute))
    End Sub

    ''' <summary>
    ''' Deletes the selected attachment after the user confirms, then reloads the attachments.
    ''' </summary>
    Private Sub bAttachmentDelete_Click(sender As Object, e As RoutedEventArgs) Handles bAttachmentDelete.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oRowView As DataRowView = TryCast(dxgAttachments.SelectedItem, DataRowView)
        If oRowView Is Nothing Then Exit Sub
        Dim sButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
        If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteAttachment"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, sButtons, Nothing, 2) <> 1 Then Exit Sub
        DiaryItemAtt.DeleteAttachment(CInt(oRowView.Row("TRACKREFERENCE")), oRowView.Row("FILEPATH").ToString.Trim, Window.GetWindow(Me))
        LoadAttachmentsGrid()
    End Sub

    ''' <summary>
    ''' The selected attachments as the document processor takes them.
    ''' </summary>
    Private Function SelectedAttachmentDocuments() As List(Of NSDocItem)
        Dim oDocItems As New List(Of NSDocItem)
        If dxgAttachments.SelectedItems Is Nothing Then Return oDocItems
        For Each nRow As Integer In dxgAttachments.GetSelectedRowHandles()
            Dim oDocItem As New NSDocItem
            oDocItem.IMDocID = Convert.ToString(dxgAttachments.GetCellValue(nRow, "IMDocID"))
            oDocItem.FilePath = Convert.ToString(dxgAttachments.GetCellValue(nRow, "FILEPATH"))
            oDocItem.Type = Convert.ToString(dxgAttachments.GetCellValue(nRow, "TYPE")).Trim.ToUpper
            oDocItem.DocumentName = Convert.ToString(dxgAttachments.GetCellValue(nRow, "DOCUMENT"))
            oDocItem.TrackReference = CInt(dxgAttachments.GetCellValue(nRow, "TRACKREFERENCE"))
            oDocItem.MatterCode = Convert.ToString(dxgAttachments.GetCellValue(nRow, "CASECODE"))
            oDocItems.Add(oDocItem)
        Next
        Return oDocItems
    End Function

    Private Function AttachmentProcessor() As DocumentProcessor
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        moDocumentProcessor.Documents = SelectedAttachmentDocuments()
        Return moDocumentProcessor
    End Function

    Private Sub bEmail_Click(sender As Object, e As RoutedEventArgs) Handles bEmail.Click
        AttachmentProcessor().DocumentEmail()
    End Sub

    Private Sub bEmailPDF_Click(sender As Object, e As RoutedEventArgs) Handles bEmailPDF.Click
        AttachmentProcessor().DocumentEmailPDF()
    End Sub

    Private Sub bEmailBoth_Click(sender As Object, e As RoutedEventArgs) Handles bEmailBoth.Click
        AttachmentProcessor().DocumentEmailBoth()
    End Sub

    Private Sub bEmailEncryptedPDF_Click(sender As Object, e As RoutedEventArgs) Handles bEmailEncryptedPDF.Click
        AttachmentProcessor().DocumentEmailEncryptedPDF()
    End Sub

#End Region

#Region "Preview"

    ''' <summary>
    ''' Previews the selected action: its first attachment, or its text when it has no
    ''' attachment or the preview is set to the action details rather than the document.
    ''' </summary>
    Private Sub dtLoadPreviewDocument_Tick(sender As Object, e As EventArgs) Handles dtLoadPreviewDocument.Tick
        If dtLoadPreviewDocument IsNot Nothing Then
            dtLoadPreviewDocument.Stop()
            dtLoadPreviewDocument = Nothing
        End If
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        pvPreview.PreviewTempSubfolder = "KHCaseDiary"
        If dtListofAttachments IsNot Nothing AndAlso dtListofAttachments.Rows.Count > 0 AndAlso pvPreview.PreviewDocumentChecked AndAlso Globals.SCWPFolderExists Then
            PreviewAttachment(nPreviewRow)
        Else
            PreviewActionText(oAction.ACTIONID)
        End If
    End Sub

    ''' <summary>
    ''' Previews one attachment of the selected action. For a PDF the preview is disabled while it
    ''' loads and the refocus timer takes the focus back to the diary.
    ''' </summary>
    Private Sub PreviewAttachment(ByVal nRow As Integer)
        If dtListofAttachments Is Nothing OrElse nRow < 0 OrElse nRow >= dtListofAttachments.Rows.Count Then Exit Sub
        Dim oRow As DataRow = dtListofAttachments.Rows(nRow)
        Dim nTrackReference As Integer = CInt(oRow("TRACKREFERENCE"))
        If nTrackReference <> 0 Then DocumentListItem.LogAccess(nTrackReference, "Preview")
        pvPreview.PreviewTempSubfolder = "KHCaseDiary"
        If oRow("TYPE").ToString.Trim.ToUpper = "PDF" Then pvPreview.IsEnabled = False
        pvPreview.PreviewFile(oRow("DOCUMENT").ToString.Trim, oRow("FILEPATH").ToString.Trim, oRow("TYPE").ToString.Trim.ToUpper, oRow("IMDOCID").ToString.Trim, nTrackReference)
        If pvPreview.IsEnabled = False Then
            mnRefocusCounter = 20
            StopTimer(mdtRefocusTimer)
            mdtRefocusTimer = New System.Windows.Forms.Timer()
            mdtRefocusTimer.Interval = 500
            mdtRefocusTimer.Start()
            pvPreview.IsEnabled = True
        End If
    End Sub

    Private Sub PreviewActionText(ByVal nActionID As Integer)
        Dim oParams(0) As OleDbParameter
        oParams(0) = New OleDbParameter("@DairyId", nActionID)
        Dim dtDescription As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), oParams)
        If dtDescription IsNot Nothing AndAlso dtDescription.Rows.Count > 0 Then
            Dim sFilePath As String = pvPreview.CreatePreviewFileForText(Convert.ToString(dtDescription.Rows(0)("Txt")))
            pvPreview.PreviewFile("Description", sFilePath, Globals.Get3CharFileType(sFilePath), "", 0)
        Else
            pvPreview.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The preview's "document first" box is stored as the user's CaseDiaryPreviewPriority, which
    ''' ReloadPage reads back, and the preview follows it.
    ''' </summary>
    Private Sub pvPreview_CheckedPreviewDocument() Handles pvPreview.CheckedPreviewDocument
        StartPageTimer(dtPreviewChecked)
    End Sub

    Private Sub pvPreview_UncheckedPreviewDocument() Handles pvPreview.UncheckedPreviewDocument
        StartPageTimer(dtPreviewUnchecked)
    End Sub

    Private Sub dtPreviewChecked_Tick(sender As Object, e As EventArgs) Handles dtPreviewChecked.Tick
        StopTimer(dtPreviewChecked) : dtPreviewChecked = Nothing
        StorePreviewPriority("DOCUMENT")
    End Sub

    Private Sub dtPreviewUnchecked_Tick(sender As Object, e As EventArgs) Handles dtPreviewUnchecked.Tick
        StopTimer(dtPreviewUnchecked) : dtPreviewUnchecked = Nothing
        StorePreviewPriority("ACTION")
    End Sub

    Private Sub StorePreviewPriority(ByVal sPriority As String)
        Dim oParams As OleDbParameter() = {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                           New OleDbParameter("@key", "CaseDiaryPreviewPriority"),
                                           New OleDbParameter("@value", sPriority)}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oParams, True)
        dtLoadPreviewDocument_Tick(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The preview counts as visible only while its pane is shown, docked or from its strip.
    ''' </summary>
    Private Sub pvPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvPreview.AmIVisible
        bVisible = (bdrPreview.Visibility = Visibility.Visible)
    End Sub

    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        If grdDiary58.IsFocused = False AndAlso grdDiary58.SelectedItems.Count = 1 Then
            grdDiary58.View.Focus()
            grdDiary58.View.FocusedRowHandle = grdDiary58.GetSelectedRowHandles()(0)
        End If
    End Sub

    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            msPreviewDoc = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Opens the previewed document, from the preview pane or a preview window.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvPreview.OpenDocument, moPreviewDialog.OpenDocument
        Dim nActionID As Integer = 0
        Dim sMatterCode As String = String.Empty
        NSDocItem.GetDocumentContext(nTrackReference, sMatterCode, nActionID)
        Dim oDocItem As New NSDocItem
        oDocItem.IMDocID = sIMDocID
        oDocItem.FilePath = sFilePath
        oDocItem.Type = sType
        oDocItem.DocumentName = sDocName
        oDocItem.TrackReference = nTrackReference
        oDocItem.MatterCode = sMatterCode
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        moDocumentProcessor.Documents = New List(Of NSDocItem) From {oDocItem}
        moDocumentProcessor.DocumentOpen()
    End Sub

    ''' <summary>
    ''' The preview's arrows page through the attachments of the selected action.
    ''' </summary>
    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        StartPageTimer(dtShowNextDoc)
    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        StartPageTimer(dtShowPreviousDoc)
    End Sub

    Private Sub dtShowNextDoc_Tick(sender As Object, e As EventArgs) Handles dtShowNextDoc.Tick
        StopTimer(dtShowNextDoc) : dtShowNextDoc = Nothing
        If dtListofAttachments Is Nothing OrElse dtListofAttachments.Rows.Count = 0 Then Exit Sub
        If nPreviewRow < dtListofAttachments.Rows.Count - 1 Then nPreviewRow += 1
        PreviewAttachment(nPreviewRow)
    End Sub

    Private Sub dtShowPreviousDoc_Tick(sender As Object, e As EventArgs) Handles dtShowPreviousDoc.Tick
        StopTimer(dtShowPreviousDoc) : dtShowPreviousDoc = Nothing
        If dtListofAttachments Is Nothing OrElse dtListofAttachments.Rows.Count = 0 Then Exit Sub
        If nPreviewRow > 0 Then nPreviewRow -= 1
        PreviewAttachment(nPreviewRow)
    End Sub

#End Region

End Class
