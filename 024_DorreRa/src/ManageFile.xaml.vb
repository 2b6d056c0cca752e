' Window code for maintaining a strong-room file item: on load it fills the item-type, location
' and fee-earner lookups, and it chains client, matter and case-contact lookups so each choice
' narrows the next. The item type decides whether the deeds or the wills tab is shown, and the
' diary grid lets rows be deleted or edited in StrongRoomItemDiaryWindow. Attachments hang off the
' diary action in _ActionID; when it is 0, DiaryInsert and UpdateActionID run before anything is
' attached. Copy and Cut park the chosen row and the mode in CACommon.dtAttachment and
' CACommon._CopyOrCut, and Paste consumes and then resets both.
Imports System.Data.SqlClient
Imports KeyhouseData
Imports System.Data.OleDb
Imports KHSkins
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports KHCommonControls
Imports KHNetworkSecurity

Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

#Region "Variable"

    ''' <summary>
    ''' Passed to StrongRoomItemDiaryWindow on row double-click; FetchDiaryDetails refreshes this
    ''' and the next three fields from the diary selection just before they are read.
    ''' </summary>
    Private _Date As String
    Private _Complete As String
    Private _Details As String
    Private _RecordId As String

#End Region

#Region "Shared Variables"

#End Region

#Region "Controls"


#End Region

    Private Sub btnDiaryDelete_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' With nothing selected the button does nothing, and no confirmation is shown.
        If dxgDiary.SelectedItems.Count > 0 Then
            Dim DeleteDiary As New List(Of String)
            DeleteDiary.Add(KHSkin.GetResourceString("OkButton"))
            DeleteDiary.Add(KHSkin.GetResourceString("CancelButton"))
            ' Buttons are OK then Cancel; only a result of 1 counts as confirmation, and any other
            ' result leaves every row in place.
            If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMsg"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageIcons.IconType.Question, DeleteDiary, Nothing, 1) = 1 Then
                For Each SelectedRow In dxgDiary.SelectedItems
                    ' Each selected row is deleted on its own, keyed by its RECORDID and the
                    ' current handler; the grid is reloaded once after the loop, not per row.
                    DBCode.FillDataSetWithoutTransactionStayConnected("StrongRoomDeleteDiary", SelectedRow.Row("RECORDID"), CurrentUser.msCurrentHandler, 0)
                Next
                LoadDiaryDetails()
            End If
        End If
    End Sub

    Private Sub MaintainStrongRoomManageFile_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim moKHDS As DataSet = Nothing
        Try
            Dim oDBParameters(0) As OleDbParameter
            oDBParameters(0) = New System.Data.OleDb.OleDbParameter("@Number", _number)
            ' One statement keyed by @Number returns several result sets, read by position: 0 item
            ' types, 1 locations, 2 fee earners.
            moKHDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("StrongRoomFetchPageLoad"), oDBParameters, True)
            If (moKHDS.Tables.Count > 0) Then
                If (moKHDS.Tables(0).Rows.Count > 0) Then
                    ' A lookup is bound only when its table has rows, so an empty result leaves
                    ' that lookup's existing source in place.
                    lkItemType.ItemsSource = moKHDS.Tables(0)
                End If
                If (moKHDS.Tables(1).Rows.Count > 0) Then
                    lkLocation.ItemsSource = moKHDS.Tables(1)
                End If
                If (moKHDS.Tables(2).Rows.Count > 0) Then
                    lkFeeEarner.ItemsSource = moKHDS.Tables(2)
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and the window still opens, with unfilled lookups.
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnInsertFileItem_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        AddNewStrongRoomFile()
    End Sub

    Private Sub txtItemCode_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtItemCode.LostFocus
        CheckItemCodeAvailbility()
    End Sub

    Private Sub lkItemType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles lkItemType.SelectedIndexChanged
        ' Both tabs are collapsed first, so a cleared selection, a non-row item or a type with
        ' neither flag leaves both hidden.
        tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
        tbManageFilewills.Visibility = Windows.Visibility.Collapsed
        If lkItemType.SelectedIndex < 0 Then Exit Sub
        If IsNothing(lkItemType.SelectedItem) Then Exit Sub
        Dim drv As DataRowView = TryCast(lkItemType.SelectedItem, DataRowView)
        If drv Is Nothing Then Exit Sub
        ' DeedType is tested before WillType, so a type flagged as both shows only the deeds tab.
        If drv.Row("DeedType") = True Then
            tbManageFiledeeds.Visibility = Windows.Visibility.Visible
            tbManageFilewills.Visibility = Windows.Visibility.Collapsed
        ElseIf drv.Row("WillType") = True Then
            tbManageFilewills.Visibility = Windows.Visibility.Visible
            tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnSelectContact_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frmSelect As New ContactSelectionDialog(True)

        frmSelect.Owner = Window.GetWindow(Me)
        frmSelect.ShowDialog()

        ' On cancel the dialog is disposed and the client code stays as it was.
        If frmSelect.Cancelled Then
            frmSelect.Dispose()
            frmSelect = Nothing
            Exit Sub
        End If

        Dim SelectedContact As ContactInfo = frmSelect.SelectedContact
        frmSelect.Dispose()
        frmSelect = Nothing

        If SelectedContact IsNot Nothing Then
            ' Setting the text raises txtClientCode_EditValueChanged, which reloads the matter
            ' list and the client name for this code.
            txtClientCode.Text = SelectedContact.Code
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Visible
        Else
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Collapsed
        End If
        ' Runs whether or not a contact came back, so it also runs when the info tab has just been
        ' collapsed.
        FetchClientInfobyMatterCode()
    End Sub

    Private Sub dxgTVDiary_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgTVDiary.RowDoubleClick
        ' The diary editor opens only while the insert button is visible and enabled; in other
        ' states a double-click does nothing.
        If Not btnInsertFileItem.Visibility = Windows.Visibility.Visible Then Exit Sub
        If Not btnInsertFileItem.IsEnabled Then Exit Sub
        FetchDiaryDetails()
        ' No item code means there is no item to attach a diary entry to, so nothing opens.
        If Not txtItemCode.Text = "" Then
            Dim ManageFile As New StrongRoomItemDiaryWindow(_number, txtItemCode.Text, _Date, _Details, _Complete, _RecordId)
            ManageFile.Owner = Window.GetWindow(Me)
            ' Only a dialog that returns True refreshes the grid.
            If ManageFile.ShowDialog Then
                ' With _number 0 the rows live in dtDiary, which is rebound only when it holds
                ' rows; otherwise LoadDiaryDetails fetches the diary again by _number.
                If _number = 0 Then
                    If dtDiary.Rows.Count > 0 Then
                        dxgDiary.ItemsSource = dtDiary
                    End If
                Else
                    LoadDiaryDetails()
                End If
            End If
        End If
    End Sub

    Private Sub rbIsFileClose_Checked(sender As Object, e As RoutedEventArgs) Handles rbIsFileClose.Checked
        ' Closing the file reveals the close-details panel; opening it or unchecking Close hides
        ' it again.
        spCloseFileDetails.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub rbIsFileOpen_Checked(sender As Object, e As RoutedEventArgs) Handles rbIsFileOpen.Checked
        spCloseFileDetails.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub rbIsFileClose_UnChecked(sender As Object, e As RoutedEventArgs)
        spCloseFileDetails.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Keeps the selected diary row's date, details, completion and record id for Change.
    ''' </summary>
    Private Sub dxgDiary_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs)
        FetchDiaryDetails()
    End Sub

    Private Sub btnManageFileItemCancel_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Diary rows held in dtDiary are dropped before closing, as Escape does in the KeyDown
        ' handler.
        dtDiary.Clear()
        Me.Close()
    End Sub

    Private Sub ToggleButton_Unchecked_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Unchecked shows OUT in red and checked shows IN in green, so the toggle's text and
        ' colour track its state.
        tgFileStatus.Content = "OUT"
        tgFileStatus.Foreground = Brushes.Red
    End Sub

    Private Sub ToggleButton_Checked_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        tgFileStatus.Content = "IN"
        tgFileStatus.Foreground = Brushes.Green
    End Sub

    Private Sub chkAccountable_Checked_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' While Accountable is checked the fee-earner label carries a trailing " *"; unchecking
        ' restores the plain label from SharedProc.FeeEarnerLabel.
        lblFeeEarner.Content = SharedProc.FeeEarnerLabel & " *"
    End Sub

    Private Sub chkAccountable_Unchecked_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        lblFeeEarner.Content = SharedProc.FeeEarnerLabel
    End Sub

    Private Sub txtMatterCode_EditValueChanged(ByVal sender As System.Object, ByVal e As EditValueChangedEventArgs) Handles txtMatterCode.EditValueChanged
        ' The typed or selected matter text is kept in _matterCode, which Paste later passes to
        ' CACommon.SaveAttachment.
        _matterCode = txtMatterCode.Text
        Dim MyDataSet As DataSet = Nothing
        Try
            If Not _matterCode = String.Empty Then
                ' The same procedure runs twice with matter, "0" and _number, differing only in
                ' the last flag: "F" fills the from-whom list and "T" the to-whom list.
                MyDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "F")
                If Not MyDataSet.Tables Is Nothing Then
                    If MyDataSet.Tables.Count > 0 Then
                        cmbFromWhomCode.ItemsSource = MyDataSet.Tables(0)
                        ' Each contact list is enabled only after a table has come back for it.
                        cmbFromWhomCode.IsEnabled = True
                    End If
                End If
                MyDataSet = Nothing
                MyDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "T")
                If Not MyDataSet.Tables Is Nothing Then
                    If MyDataSet.Tables.Count > 0 Then
                        cmbToWhomCode.ItemsSource = MyDataSet.Tables(0)
                        cmbToWhomCode.IsEnabled = True
                    End If
                End If
            End If
            ' The labels change only when the edit value is a row from the matter list; free text
            ' leaves them as they were, and an empty code still reaches this step.
            Dim drv As DataRowView = TryCast(txtMatterCode.SelectedItem, DataRowView)
            If drv Is Nothing Then Exit Sub
            lblMatterCode.Content = drv.Row("Matter").ToString
            lblMatterDescription.Content = drv.Row("Description")
            txtMatterDescription.Text = drv.Row("Description")
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtClientCode_EditValueChanged(ByVal sender As System.Object, ByVal e As EditValueChangedEventArgs) Handles txtClientCode.EditValueChanged
        Dim moKHDS As New DataSet
        Try
            Dim oDBParameters(0) As OleDbParameter
            oDBParameters(0) = New System.Data.OleDb.OleDbParameter("@Code", txtClientCode.Text)
            ' One statement keyed by @Code returns matters in table 0 and the client's name in
            ' table 1.
            moKHDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetechMattersbyClientCode"), oDBParameters, True)
            If (moKHDS.Tables.Count > 0) Then
                If (moKHDS.Tables(0).Rows.Count > 0) Then
                    txtMatterCode.ItemsSource = moKHDS.Tables(0)
                Else
                    ' With no matters the source is cleared so matters from the previous client
                    ' cannot be picked.
                    txtMatterCode.ItemsSource = Nothing
                End If
            End If
            If moKHDS.Tables.Count > 0 Then
                If (moKHDS.Tables(1).Rows.Count > 0) Then
                    ' The name is replaced only when a client row is found; otherwise the previous
                    ' name stays.
                    txtClientName.Text = moKHDS.Tables(1).Rows(0).Item("Name").ToString.Trim
                End If
            End If
            ' The description is cleared on every client change, because it belongs to a matter of
            ' the previous client.
            txtMatterDescription.Text = String.Empty
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainStrongRoomManageFile_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            dtDiary.Clear()
            Me.Close()
        End If
    End Sub

#Region "Attachment"

    Private Sub bAddDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bAddDocument.Click
        ' An action id of 0 means no diary action exists yet, so DiaryInsert runs before
        ' attachments are loaded and UpdateActionID before the grid is rebound; otherwise the
        ' current action id is used directly.
        If _ActionID = 0 Then
            DiaryInsert()
            LoadAttachments(_ActionID)
            UpdateActionID()
            DiaryAttachmentgridbind(_ActionID)
        Else
            LoadAttachments(_ActionID)
            DiaryAttachmentgridbind(_ActionID)
        End If
    End Sub
    Private Sub GridControl_CustomUnboundColumnData_attachment(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridColumnDataEventArgs)
        Try
            ' Only the unbound TYPEICON column is computed here; other columns and writes are left
            ' to the grid.
            If e.Column.FieldName = "TYPEICON" AndAlso e.IsGetData Then
                Dim row As DataRow = Nothing
                Dim DocType As String = ""
                If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                    ' An empty attachment table leaves the icon cell blank.
                    If CType(gvDiaryAttachment.ItemsSource, DataTable).Rows.Count = 0 Then
                        Exit Sub
                    End If
                    row = CType(IIf(IsNothing(CType(gvDiaryAttachment.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), Nothing, CType(gvDiaryAttachment.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), DataRow)
                    Select Case e.Column.FieldName
                        Case "TYPEICON"
                            ' The row's TYPE is turned into a document type, and
                            ' GetAttachmentImage supplies the matching icon; a blank TYPE leaves
                            ' the cell without an icon.
                            If Not String.IsNullOrEmpty(row.Item("TYPE")) Then
                                DocType = DocumentListItem.GetDocumentTypeFromFileType(row.Item("TYPE"))
                                e.Value = GetAttachmentImage(DocType)
                            End If
                    End Select
                End If
            End If
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the Add Link and Add Folder buttons; it creates the diary action on demand in the
    ''' same order as Add Document.
    ''' </summary>
    Private Sub bAddLinkDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bAddLinkDocument.Click, bAddFolder.Click
        If _ActionID = 0 Then
            DiaryInsert()
            AddLinkItem(_ActionID)
            UpdateActionID()
            DiaryAttachmentgridbind(_ActionID)
        Else
            AddLinkItem(_ActionID)
            DiaryAttachmentgridbind(_ActionID)
        End If
    End Sub

#Region "Copy"

    Private Sub bcopy_ItemClick(sender As Object, e As RoutedEventArgs) Handles bcopy.Click
        ' Clearing the clipboard matters because Paste prefers a clipboard file drop; without
        ' this, files copied elsewhere earlier would be pasted instead of this row.
        System.Windows.Clipboard.Clear()
        ' Only the first selected row is copied.
        Dim dv As DataRowView = gvDiaryAttachment.SelectedItems(0)
        Dim MyRow As DataRow = dv.Row
        ' Folders (TYPE "FOL") skip the file checks; a file that exists and is in use is refused
        ' with a message, and nothing is stored.
        If MyRow("TYPE") <> "FOL" Then
            If (NetworkSecurity.FileExists(MyRow("FILEPATH"))) AndAlso (NetworkSecurity.FileIsInUse(MyRow("FILEPATH"))) Then
                Dim DeleteDoc As New List(Of String)
                DeleteDoc.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCutCopyPaste", "copy", MyRow("FILEPATH")), ResCode.GetResourceString("Tasks"), MessageIcons.IconType.Exclamation, DeleteDoc, Nothing, 1)
                Exit Sub
            End If
        End If
        ' The row and the mode stay in CACommon until a paste consumes them, so they outlast this
        ' window.
        CACommon.dtAttachment = MyRow
        CACommon._CopyOrCut = "Copy"
        Dim uri As New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute)
        Dim bitmap As New BitmapImage(uri)
        ' After Copy the copy button shows its alternate image and the cut button its normal one;
        ' Cut does the reverse and Paste restores both normal images.
        bCutImage.Source = bitmap
        Dim uri1 As New Uri("pack://application:,,,/Images/CopyIcon1.png", UriKind.Absolute)
        Dim bitmap1 As New BitmapImage(uri1)
        bCopyImage.Source = bitmap1
    End Sub

#End Region

#Region "Cut"

    Private Sub bCut_ItemClick(sender As Object, e As RoutedEventArgs) Handles bCut.Click
        Try
            System.Windows.Clipboard.Clear()
            Dim dv As DataRowView = gvDiaryAttachment.SelectedItems(0)
            Dim MyRow As DataRow = dv.Row
            ' Same file checks as Copy; the difference is the "Cut" mode, which makes Paste delete
            ' the source attachment after saving the new one.
            If MyRow("TYPE") <> "FOL" Then
                If (NetworkSecurity.FileExists(MyRow("FILEPATH"))) AndAlso (NetworkSecurity.FileIsInUse(MyRow("FILEPATH"))) Then
                    Dim DeleteDoc As New List(Of String)
                    DeleteDoc.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCutCopyPaste", "cut", MyRow("FILEPATH")), ResCode.GetResourceString("Tasks"), MessageIcons.IconType.Exclamation, DeleteDoc, Nothing, 1)
                    Exit Sub
                End If
            End If
            CACommon.dtAttachment = MyRow
            CACommon._CopyOrCut = "Cut"
            Dim uri As New Uri("pack://application:,,,/Images/Cut1.png", UriKind.Absolute)
            Dim bitmap As New BitmapImage(uri)
            bCutImage.Source = bitmap
            Dim uri1 As New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)
            Dim bitmap1 As New BitmapImage(uri1)
            bCopyImage.Source = bitmap1
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Delete"

    Private Sub bDeleteDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bDeleteDocument.Click
        If gvDiaryAttachment.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Dim DeleteDoc As New List(Of String)
        DeleteDoc.Add(KHSkin.GetResourceString("OkButton"))
        DeleteDoc.Add(KHSkin.GetResourceString("CancelButton"))
        Dim dialogresult As Integer
        ' Buttons are OK then Cancel, and only a result of 1 deletes.
        dialogresult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMessage"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageIcons.IconType.Question, DeleteDoc, Nothing, 1)
        If dialogresult = 1 Then

            ' Reference and path come from the focused row, so with several rows selected only the
            ' focused one is deleted.
            Dim TrackReference As Integer = CInt(gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE"))
            Dim FilePath As String = gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH").ToString()
            DeleteAttachments(TrackReference, FilePath)
            DiaryAttachmentgridbind(_ActionID)
        End If
    End Sub

#End Region

    Private Sub bHistory_ItemClick(sender As Object, e As RoutedEventArgs) Handles bHistory.Click
        Try
            Dim dv As DataRowView = gvDiaryAttachment.SelectedItems(0)
            Dim MyRow As DataRow = dv.Row
            ' The history opened is that of the first selected row's track reference.
            HistoryDocument(MyRow("TRACKREFERENCE"))
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub bModifyDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bModifyDocument.Click
        ' Uses the focused row's track reference, which is Nothing when no row has focus.
        Dim TrackRef As Object = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE")
        ModifyDocument(TrackRef)
    End Sub

#Region "Paste"

    Private Sub bpaste_ItemClick(sender As Object, e As RoutedEventArgs) Handles bpaste.Click
        Try
            BusyOrNot.SetBusy()
            ' Files on the clipboard take precedence over a pending internal copy or cut, and that
            ' pending row is discarded so it cannot be pasted later.
            If System.Windows.Clipboard.GetDataObject() IsNot Nothing AndAlso System.Windows.Clipboard.GetDataObject().GetDataPresent(System.Windows.DataFormats.FileDrop) Then
                CACommon.dtAttachment = Nothing
                If CACommon.DoPasteDocsToAction(System.Windows.Clipboard.GetDataObject(), _ActionID, "", Window.GetWindow(Me)) Then
                    DiaryAttachmentgridbind(_ActionID)
                End If
            Else
                If CACommon.dtAttachment IsNot Nothing Then
                    ' A track reference above 0 means the copy was saved; 0 or a negative value
                    ' skips the delete, the rebind and the editor.
                    Dim AttachmentTrackRef As Integer = CACommon.SaveAttachment(CACommon.dtAttachment, _matterCode, _ActionID, Window.GetWindow(Me))
                    If Not (AttachmentTrackRef <= 0) Then
                        ' For a cut the source attachment is removed only after the new one has
                        ' been saved, so a failed save never loses the original.
                        If CACommon._CopyOrCut = "Cut" Then
                            With CACommon.dtAttachment
                                DeleteAttachments(.Item("TRACKREFERENCE").ToString().Trim, .Item("FILEPATH").ToString().Trim)
                            End With
                        End If
                        DiaryAttachmentgridbind(_ActionID)
                        ' The new attachment opens for editing straight away under its new track
                        ' reference.
                        ModifyDocument(AttachmentTrackRef)
                    End If
                    ' Mode, row and button images are reset even when the save failed, so a failed
                    ' paste also ends the pending copy or cut.
                    CACommon._CopyOrCut = ""
                    CACommon.dtAttachment = Nothing
                    Dim uri As New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute)
                    Dim bitmap As New BitmapImage(uri)
                    bCutImage.Source = bitmap
                    Dim uri1 As New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)
                    Dim bitmap1 As New BitmapImage(uri1)
                    bCopyImage.Source = bitmap1
                End If
            End If
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Every attachment action except paste is enabled only when a row is selected at mouse
    ''' down; paste stays enabled so an empty list can receive items.
    ''' </summary>
    ''' <summary>
    ''' Files dragged from outside are offered as a copy, except in view mode.
    ''' </summary>
    Private Sub AttachmentGrid_DragEnter(sender As Object, e As DragEventArgs)
        ' Dragging is accepted only for clipboard-style file lists; anything else shows the
        ' no-drop cursor.
        If _ViewMode <> "ViewMode" AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub

    Private Sub AttachmentGrid_DragOver(sender As Object, e As DragEventArgs)
        ' Re-runs the enter test on each move, so the drop effect stays the same while the cursor
        ' crosses the grid.
        AttachmentGrid_DragEnter(sender, e)
    End Sub

    ''' <summary>
    ''' Dropped files are attached to the item's diary action as Paste attaches them; an item without
    ''' an action gets one first, as Add Document does.
    ''' </summary>
    Private Sub Attachmentcontrol_Drop(sender As Object, e As DragEventArgs)
        ' The enter test is repeated here because a drop can still arrive when the drag effect was
        ' None.
        If _ViewMode = "ViewMode" OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Exit Sub
        Try
            If _ActionID = 0 Then
                ' DiaryInsert and UpdateActionID both run before the paste, so the dropped files
                ' are attached to the new action id rather than to 0.
                DiaryInsert()
                UpdateActionID()
            End If
            If CACommon.DoPasteDocsToAction(e.Data, _ActionID, "", Window.GetWindow(Me)) Then
                DiaryAttachmentgridbind(_ActionID)
            End If
        Catch ex As Exception
            Call DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub AttachmentGrid_MouseEnter(sender As Object, e As MouseEventArgs)
        ' Rebuilt on every entry because the pending copy, cut or clipboard contents can change
        ' between visits.
        bpaste.ToolTip = CACommon.PasteTooltip()
    End Sub

    ''' <summary>
    ''' Where the left button went down in grid coordinates; Nothing when no drag is pending, and
    ''' cleared once a drag starts, so one press starts at most one drag.
    ''' </summary>
    Private mAttachmentDragStart As Point?

    Private Sub AttachmentView_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        mAttachmentDragStart = e.GetPosition(gvDiaryAttachment)
    End Sub

    ''' <summary>
    ''' Dragging a selected attachment out of the grid drags its file, where the file exists.
    ''' </summary>
    Private Sub Diary_AttachmentMouseMove(sender As Object, e As MouseEventArgs)
        ' A drag needs the button still held and a recorded press point.
        If e.LeftButton <> MouseButtonState.Pressed OrElse Not mAttachmentDragStart.HasValue Then Exit Sub
        Dim oMoved As Vector = e.GetPosition(gvDiaryAttachment) - mAttachmentDragStart.Value
        ' Small moves are ignored: with both system minimums at 4 pixels, a move of (3, 2) does
        ' nothing while (5, 0) starts a drag.
        If Math.Abs(oMoved.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(oMoved.Y) < SystemParameters.MinimumVerticalDragDistance Then Exit Sub
        mAttachmentDragStart = Nothing
        ' The dragged file is the selected row's, not necessarily the row under the cursor.
        Dim oRow As DataRowView = TryCast(gvDiaryAttachment.SelectedItem, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Dim sFilePath As String = oRow("FILEPATH").ToString.Trim
        ' Rows whose file is missing, including folders with no file path, start no drag.
        If Not NetworkSecurity.FileExists(sFilePath) Then Exit Sub
        ' The drag offers only Copy, so the source file is never moved out of its location.
        DragDrop.DoDragDrop(gvDiaryAttachment, New DataObject(DataFormats.FileDrop, New String() {sFilePath}), DragDropEffects.Copy)
    End Sub

    Private Sub gvDiaryAttachment_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gvDiaryAttachment.MouseDown
        If gvDiaryAttachment.SelectedItems.Count = 0 Then
            bcopy.IsEnabled = False
            bCut.IsEnabled = False
            bpaste.IsEnabled = True
            bHistory.IsEnabled = False
            bModifyDocument.IsEnabled = False
            bDeleteDocument.IsEnabled = False
        Else
            bcopy.IsEnabled = True
            bCut.IsEnabled = True
            bpaste.IsEnabled = True
            bHistory.IsEnabled = True
            bModifyDocument.IsEnabled = True
            bDeleteDocument.IsEnabled = True
        End If

    End Sub

End Class
