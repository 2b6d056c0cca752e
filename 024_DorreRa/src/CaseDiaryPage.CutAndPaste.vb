' Handles cutting, copying and pasting of case attachments in the case diary, and sets the
' attachment menu buttons to match the selection and the pending operation. Cut stages the chosen
' attachment rows in the shared CACommon.dtCaseAttchment table and sets CACommon._CopyOrCut. A
' later paste saves the staged rows onto the selected diary action, deletes the originals when the
' operation was a cut, and clears the table. When the Windows clipboard holds a file drop, that
' wins over any staged rows. The file also pastes clipboard documents into the whole case,
' restarts the template-preview timer, reacts to add-action dialog results and toggles an action's
' milestone flag.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports DevExpress.Xpf
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler
Imports System.Security.Principal
Imports DevExpress.Xpf.Bars
Imports System.Web.UI.WebControls
Imports DevExpress.Xpf.Grid
Imports System.Threading
Imports DevExpress.Data
Imports EvlavelData
Imports System.ComponentModel.Design
Imports KHNetworkSecurity
Imports KHSkins.KHSkin


Imports DevExpress.Xpf.Grid.TableView


Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable, ICanGoBack


    ''' <summary>
    ''' Every selected attachment is checked before its rows are staged. The first one that fails a
    ''' check ends the whole cut and resets the staging table to Nothing, so rows already staged for
    ''' earlier selections are dropped too.
    ''' </summary>
    Private Sub bAttachmentCut_Click(sender As Object, e As RoutedEventArgs) Handles bAttachmentCut.Click
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)

        ' Starting from Nothing keeps rows from an earlier cut or copy out of this one.
        CACommon.dtCaseAttchment = Nothing

        Dim aSelectedRows() As Integer = dxgAttachments.GetSelectedRowHandles

        For Each i As Integer In aSelectedRows
            Dim sFilePath As String = dxgAttachments.GetCellValue(i, "FILEPATH")
            ' A file that cannot be found aborts the cut with an error message. No row for this
            ' selection is staged.
            If Not NetworkSecurity.FileExists(CInt(dxgAttachments.GetCellValue(i, "TRACKREFERENCE")), 0, sFilePath) Then
                Dim asOptions As New List(Of String) From {GetResourceString("OkButton")}
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AttachmentNotFound", sFilePath), ResCode.GetResourceString("ErrorHeader"), nIcon:=MessageDialog.IconType.Critical, sButtons:=asOptions)
                CACommon.dtCaseAttchment = Nothing
                Exit Sub
            ElseIf Not UseAzureBlobStorage Then
                If NetworkSecurity.FileIsInUse(sFilePath) Then
                    Dim asOptions As New List(Of String) From {GetResourceString("OkButton")}
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCutCopyPaste", "copy", sFilePath), ResCode.GetResourceString("Tasks"), nIcon:=MessageDialog.IconType.Exclamation, sButtons:=asOptions)
                    CACommon.dtCaseAttchment = Nothing
                    Exit Sub
                End If
            End If

            ' Clearing the Windows clipboard removes any file drop. Without that,
            ' DoPasteDocsToAction would take its FileDrop branch and ignore the staged rows.
            Clipboard.Clear()
            ' Clone copies only the schema of dtListofAttachments. It is done once, for the first
            ' selected row that passes the checks.
            If CACommon.dtCaseAttchment Is Nothing Then
                CACommon.dtCaseAttchment = dtListofAttachments.Clone
            End If
            ' The whole attachment list is scanned for each selected row, and every row whose
            ' TRACKREFERENCE matches is copied in. For example, selecting references 5 and 9
            ' imports exactly those two rows after two full scans.
            For Each dr As DataRow In dtListofAttachments.Rows
                If dr.Item("TRACKREFERENCE") = dxgAttachments.GetCellValue(i, "TRACKREFERENCE") Then
                    CACommon.dtCaseAttchment.ImportRow(dr)
                End If
            Next
        Next
        ' The Cut marker makes a later paste delete each original attachment after its copy is
        ' saved.
        CACommon._CopyOrCut = "Cut"

        ' While a cut is pending, the Cut button shows Cut1.png and the Copy button is reset to
        ' CopyIcon.png. DoPasteDocsToAction puts Cut.png back after pasting.
        Dim uriImageCut As New Uri("pack://application:,,,/Images/Cut1.png", UriKind.Absolute)

        Dim bitmapLogoCut As New BitmapImage(uriImageCut)

        ImgCut.Source = bitmapLogoCut

        Dim uriImageCopy As New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)

        Dim bitmapLogoCopy As New BitmapImage(uriImageCopy)

        ImgCopy.Source = bitmapLogoCopy
    End Sub

    ''' <summary>
    ''' Pastes onto the first selected diary action from one of two sources. A clipboard file drop
    ''' is passed to CACommon.DoPasteDocsToAction. Otherwise the rows staged by a cut or copy are
    ''' saved one by one. Any exception is logged and swallowed, so rows after a failing one are not
    ''' pasted.
    ''' </summary>
    Private Sub DoPasteDocsToAction(oDO As IDataObject)
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        Try
            BusyOrNot.SetBusy()
            ' Without a target action nothing is pasted, and any staged rows stay available for a
            ' later paste.
            Dim oSelectedDiaryItem As CaseDiaryItem = GetFirstSelectedDiaryItem()

            If oSelectedDiaryItem Is Nothing Then
                Exit Sub
            End If

            If oDO IsNot Nothing AndAlso oDO.GetDataPresent(DataFormats.FileDrop) Then 'from Enterprise file browser
                ' A file drop takes over, so staged rows are discarded and cannot be pasted later
                ' by mistake.
                CACommon.dtCaseAttchment = Nothing
                If CACommon.DoPasteDocsToAction(oDO, oSelectedDiaryItem.ACTIONID, oSelectedDiaryItem.SUBJECT, Window.GetWindow(Me)) Then

                    LoadAttachmentsGrid()
                    ' After the grid reloads, the largest TrackReference in it is taken as the
                    ' document to open. For example, references 10, 42 and 17 open 42. An empty
                    ' grid, or one whose source is not a DataTable, leaves 0, and then no document
                    ' is opened.
                    Dim nNewID As Integer = 0
                    Dim oTb As DataTable = TryCast(dxgAttachments.ItemsSource, DataTable)
                    If oTb IsNot Nothing Then
                        If oTb.Rows IsNot Nothing Then
                            For Each oRow As DataRow In oTb.Rows
                                If oRow("TrackReference") > nNewID Then
                                    nNewID = oRow("TrackReference")
                                End If
                            Next
                        End If
                    End If
                    If nNewID <> 0 Then
                        ModifyDocument(nNewID, oSelectedDiaryItem.ACTIONID)
                    End If
                End If
            ElseIf Not (CACommon.dtCaseAttchment Is Nothing) Then
                ' SaveAttachment returns the new reference, and only a value above 0 counts as
                ' saved. With a cut, the original is deleted only after its copy was saved, so a
                ' failed save leaves the source attachment in place.
                For Each dr As Object In CACommon.dtCaseAttchment.Rows
                    grdDiary58.Focus()
                    Dim nNewID As Integer = CACommon.SaveAttachment(dr, Globals.oMainWindow.moCurrentMatter.MatterCode, oSelectedDiaryItem.ACTIONID, Window.GetWindow(Me))
                    If nNewID > 0 Then
                        If CACommon._CopyOrCut = "Cut" Then
                            ' The old reference and path come from the staged row. They identify
                            ' the source attachment, not the new copy.
                            Dim nOldID As Integer = dr("TRACKREFERENCE").ToString.Trim
                            Dim sOldFilePath As String = dr("FILEPATH").ToString.Trim
                            DiaryItemAtt.DeleteAttachment(nOldID, sOldFilePath, Window.GetWindow(Me))
                        End If
                        ' The grid is reloaded and ModifyDocument is called once for each pasted
                        ' row, not once at the end.
                        LoadAttachmentsGrid()

                        ModifyDocument(nNewID, oSelectedDiaryItem.ACTIONID)
                    End If
                Next
                ' Once all rows are processed, the icons go back to normal and the staging table
                ' is cleared, so one cut or copy can be pasted only once.
                Dim uriImageCut As New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute)

                Dim bitmapLogoCut As New BitmapImage(uriImageCut)

                ImgCut.Source = bitmapLogoCut

                Dim uriImageCopy As New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)

                Dim bitmapLogoCopy As New BitmapImage(uriImageCopy)

                ImgCopy.Source = bitmapLogoCopy
                CACommon.dtCaseAttchment = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Windows clipboard and hands it to DoPasteDocsToAction. Staged rows are used only
    ''' when the clipboard has no file drop.
    ''' </summary>
    Private Sub bAttachmentPaste_ItemClick(sender As Object, e As RoutedEventArgs) Handles bAttachmentPaste.Click
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        Dim oDO As IDataObject = Nothing
        oDO = Clipboard.GetDataObject

        DoPasteDocsToAction(oDO)
    End Sub

    ''' <summary>
    ''' Same path as the attachment Paste button, started from the diary context menu.
    ''' </summary>
    Private Sub cmPasteDocsToAction_Click(sender As Object, e As RoutedEventArgs) Handles cmPasteDocsToAction.Click
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        Dim oDO As IDataObject = Clipboard.GetDataObject
        DoPasteDocsToAction(oDO)
    End Sub

    ''' <summary>
    ''' Pastes clipboard documents into the case itself rather than into an action. A document class
    ''' is chosen from two stored user settings, and the user may be asked to confirm the class
    ''' first. If the clipboard cannot be read, nothing happens.
    ''' </summary>
    Private Sub cmPasteDocsToCase_Click(sender As Object, e As RoutedEventArgs) Handles cmPasteDocsToCase.Click
        Dim oDO As IDataObject = Nothing
        Try
            oDO = Clipboard.GetDataObject()
        Catch
        End Try

        If oDO IsNot Nothing Then
            ' Clipboard data carrying a FileGroupDescriptor is refused with a message and nothing
            ' is pasted.
            If oDO.GetDataPresent("FileGroupDescriptor") Then
                Dim bytes = New Byte((TryCast(oDO.GetData("FileGroupDescriptor"), System.IO.MemoryStream).Length) - 1) {}
                TryCast(oDO.GetData("FileGroupDescriptor"), System.IO.MemoryStream).Read(bytes, 0, CInt(TryCast(oDO.GetData("FileGroupDescriptor"), System.IO.MemoryStream).Length))
                MsgBox("You can't paste from here.")
            Else
                DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)

                Dim bOkToPaste As Boolean = False
                Dim bAskForClass As Boolean = False
                ' GEN is the class used when no class setting has been stored.
                Dim sClass As String = "GEN"
                Dim oUserSettingsDataSet As DataSet = Nothing

                Try
                    ' A failed settings query, a Nothing result or a result without tables ends
                    ' the paste silently.
                    oUserSettingsDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDiaryPTCDocClassPicked")
                Catch
                    Exit Sub
                End Try

                If Not (oUserSettingsDataSet Is Nothing) Then
                    If oUserSettingsDataSet.Tables.Count = 0 Then
                        oUserSettingsDataSet.Dispose() : oUserSettingsDataSet = Nothing
                        Exit Sub
                    End If

                    ' With no stored row, sClass keeps its default.
                    If oUserSettingsDataSet.Tables(0).Rows.Count > 0 Then
                        sClass = oUserSettingsDataSet.Tables(0).Rows(0).Item("Value").ToString
                    End If
                    oUserSettingsDataSet.Dispose() : oUserSettingsDataSet = Nothing


                    Try
                        oUserSettingsDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDiaryPTCDocClassAsk")
                    Catch
                        Exit Sub
                    End Try

                    If Not (oUserSettingsDataSet Is Nothing) Then
                        If oUserSettingsDataSet.Tables.Count = 0 Then
                            oUserSettingsDataSet.Dispose() : oUserSettingsDataSet = Nothing
                            Exit Sub
                        End If
                        If oUserSettingsDataSet.Tables(0).Rows.Count > 0 Then
                            ' Only the exact text "False" skips the question. A missing row or any
                            ' other value leads to the dialog.
                            If oUserSettingsDataSet.Tables(0).Rows(0).Item("Value").ToString = "False" Then
                                bOkToPaste = True
                            End If
                        End If
                        oUserSettingsDataSet.Dispose() : oUserSettingsDataSet = Nothing

                        If bOkToPaste Then
                            ' With the question turned off, the documents are copied straight away
                            ' with the stored class.
                            DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject, Globals.oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.CaseDiary, sClass)
                            Exit Sub
                        End If
                        Dim oChoices As New List(Of String) From {ResCode.GetResourceString("PasteDocumentsCase", Globals.CaseLabel), GetResourceString("CancelButton")}
                        ' sClass and bOkToPaste are passed to the class-selector dialog. The code
                        ' after it uses them as the class to copy with and as whether to remember
                        ' the choice.
                        Dim Choice = ShowMessageWithDocumentClassSelector(Window.GetWindow(Me), ResCode.GetResourceString("PasteDocumentsCaseQuestion",
                                                        Globals.oMainWindow.moCurrentMatter.MatterDescription, Globals.CaseLabel),
                                                        ResCode.GetResourceString("PasteDocumentsQuestionHeader"), MessageDialog.IconType.Question, oChoices, Nothing, 1, False, True, bAskForClass, bOkToPaste, False, sClass)

                        ' Only a result of 1 goes on to paste.
                        If Choice <> 1 Then Exit Sub 'The user actually decided not to copy
                        ' bOkToPaste is False on reaching the dialog, so it can only be True here
                        ' if the dialog call set it. In that case the ask flag is stored as
                        ' "False" with the picked class, and later pastes skip the dialog.
                        If bOkToPaste Then
                            DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDiaryPTCDocClassAsk", "False")
                            DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDiaryPTCDocClassPicked", sClass)
                        End If
                        DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject, Globals.oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.CaseDiary, sClass)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Any pending case-plan double-click or drag-drop timer is cancelled so that only the
    ''' template-preview timer remains. The preview timer is also replaced, so repeated presses
    ''' restart its 100 ms delay instead of stacking timers.
    ''' </summary>
    Private Sub ActionTemplatePreview_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles ActionTemplatePreview.PreviewMouseDown
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)

        If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
            mdtAddToCaseFromTemplatePreview.Stop()
            mdtAddToCaseFromTemplatePreview.Enabled = False
            ' Setting the field to Nothing lets later checks see that no timer is pending.
            mdtAddToCaseFromTemplatePreview = Nothing
        End If

        If mdtDoCasePlanDoubleClick IsNot Nothing Then
            mdtDoCasePlanDoubleClick.Stop()
            mdtDoCasePlanDoubleClick.Enabled = False
            mdtDoCasePlanDoubleClick = Nothing
        End If
        If mdtDoCasePlanDragDrop IsNot Nothing Then
            mdtDoCasePlanDragDrop.Stop()
            mdtDoCasePlanDragDrop.Enabled = False
            mdtDoCasePlanDragDrop = Nothing
        End If


        ' A Windows Forms timer raises its ticks through the UI message loop, so its handler runs
        ' on the UI thread.
        mdtAddToCaseFromTemplatePreview = New System.Windows.Forms.Timer
        mdtAddToCaseFromTemplatePreview.Interval = 100
        mdtAddToCaseFromTemplatePreview.Start()
    End Sub


    ''' <summary>
    ''' Same timer reset as the template-preview mouse-down, started when the mouse is released over
    ''' the preview panel button.
    ''' </summary>
    Private Sub btnPanelPreview_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles btnPanelPreview.MouseUp
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)

        If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
            mdtAddToCaseFromTemplatePreview.Stop()
            mdtAddToCaseFromTemplatePreview.Enabled = False
            mdtAddToCaseFromTemplatePreview = Nothing
        End If

        If mdtDoCasePlanDoubleClick IsNot Nothing Then
            mdtDoCasePlanDoubleClick.Stop()
            mdtDoCasePlanDoubleClick.Enabled = False
            mdtDoCasePlanDoubleClick = Nothing
        End If
        If mdtDoCasePlanDragDrop IsNot Nothing Then
            mdtDoCasePlanDragDrop.Stop()
            mdtDoCasePlanDragDrop.Enabled = False
            mdtDoCasePlanDragDrop = Nothing
        End If


        mdtAddToCaseFromTemplatePreview = New System.Windows.Forms.Timer
        mdtAddToCaseFromTemplatePreview.Interval = 100
        mdtAddToCaseFromTemplatePreview.Start()

    End Sub

    ''' <summary>
    ''' Handles the result of an add-action task and refreshes the diary according to which command
    ''' started it. Any unknown or empty FromAction is ignored.
    ''' </summary>
    Private Sub oTasksAddActionResult_ResultReturned(oResult As TaskAddActionData) Handles oTasksAddActionResult.ResultReturned
        ' The fields are cleared first, so values from an earlier result never survive a cancelled
        ' or unrelated one.
        TaskAddActionOriginalActionID = Nothing
        TaskAddActionFromAction = String.Empty

        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        If oResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(oResult.FromAction) Then
            Select Case oResult.FromAction
                Case "CaseDiaryAddNewAction", "CaseDiaryNewPhoneMessage", "CaseDiaryNewAppointment", "CaseDiaryNewNote"
                    ' When the dialog was confirmed, the originating action and command are kept
                    ' for the fetch in NewItemCreated mode. When it was cancelled, the original
                    ' action is simply selected again.
                    If oResult.DialogResult Then
                        TaskAddActionOriginalActionID = oResult.OriginalActionID
                        TaskAddActionFromAction = oResult.FromAction
                        FetchDiaryAction(CaseDiaryRetrievalMode.NewItemCreated)
                    Else
                        SelectDiaryItem(oResult.OriginalActionID)
                    End If
                Case "CaseDiaryShowAssignments", "CaseDiaryAssignAction"
                    ' The select-after-fetch request is set even when the dialog was cancelled.
                    ' Only a confirmed dialog starts the threaded fetch that acts on it.
                    mnAfterFetchAction = AfterFetchAction.SelectID
                    mnAfterFetchActionID = oResult.OriginalActionID
                    If oResult.DialogResult Then FetchDiaryAction(CaseDiaryRetrievalMode.ThreadedForPage)
                Case "CaseDiaryModifyAction"
                    ' The window reloads the modified row itself when grids are not reloaded.
                    If oResult.DialogResult AndAlso Not Globals.DoNotReloadGrids Then FetchAndSelectAction(oResult.OriginalActionID)
                Case Else
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Shows or hides the attachment editing buttons before the context menu opens. A closed case
    ''' hides them all. An open case shows them, plus Log Registered Post when that feature is on.
    ''' </summary>
    Private Sub dxgAttachments_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles dxgAttachments.ContextMenuOpening
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        If Globals.oMainWindow.moCurrentMatter.Closed = True Then
            bAdd.Visibility = Visibility.Collapsed
            bAttachmentCut.Visibility = Visibility.Collapsed
            bAttachmentPaste.Visibility = Visibility.Collapsed
            bAttachmentDelete.Visibility = Visibility.Collapsed
            bAttachmentLogRegisteredPost.Visibility = Visibility.Collapsed
        Else
            bAdd.Visibility = Visibility.Visible
            bAttachmentCut.Visibility = Visibility.Visible
            bAttachmentPaste.Visibility = Visibility.Visible
            bAttachmentDelete.Visibility = Visibility.Visible
            If Globals.oMainWindow.moCurrentMatter.Closed Then
                bAttachmentLogRegisteredPost.Visibility = Visibility.Collapsed
            ElseIf Globals.UseLogRegisteredPost Then
                bAttachmentLogRegisteredPost.Visibility = Visibility.Visible
            Else
                bAttachmentLogRegisteredPost.Visibility = Visibility.Collapsed
            End If
        End If

        Dim oSelectedDiaryItem As CaseDiaryItem = Nothing
        Dim sACTIONDATE As String = String.Empty
        ' A failed cast leaves oSelectedDiaryItem as Nothing, and the undertaking check is then
        ' skipped.
        Try
            oSelectedDiaryItem = TryCast(grdDiary58.SelectedItem, CaseDiaryItem)

        Catch

        End Try

        If oSelectedDiaryItem IsNot Nothing Then
            ' An undertaking action ("U") without the permission to maintain undertakings disables
            ' the editing and attachment buttons. This handler never re-enables them, while
            ' dxgAttachments_MouseDown sets Cut, Paste and Delete again.
            If oSelectedDiaryItem.ACTIONTYPE = "U" And CanMaintainUndertakings = False Then
                bAdd.IsEnabled = False
                bAttachmentCut.IsEnabled = False
                bAttachmentCWL.IsEnabled = False
                bAttachmentCWS.IsEnabled = False
                bAttachmentCWW.IsEnabled = False
                bAttachmentPaste.IsEnabled = False
                bAttachmentDelete.IsEnabled = False

            End If
        End If

    End Sub


    ''' <summary>
    ''' Sets each attachment button from the number of selected attachments, from whether something
    ''' is staged for paste, and from the clipboard. The attachment menu is hidden when no diary
    ''' item is selected.
    ''' </summary>
    Private Sub dxgAttachments_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dxgAttachments.MouseDown
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)
        Dim oSelectedDiaryItem As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If grdDiary58.SelectedItems.Count = 0 Then
            cmAttachmentMenu.Visibility = Visibility.Collapsed
        Else
            cmAttachmentMenu.Visibility = Visibility.Visible

        End If

        ' With exactly one attachment selected, every single-item action is on. Delete then
        ' depends on a database setting.
        If dxgAttachments.SelectedItems.Count = 1 Then
            bProperties.IsEnabled = True
            bHistory.IsEnabled = True
            bEmail.IsEnabled = True
            bEmailPDF.IsEnabled = True
            bEmailBoth.IsEnabled = True
            bPrint.IsEnabled = True
            bOpenAttachment.IsEnabled = True
            bAttachmentCopy.IsEnabled = True
            bSendto.IsEnabled = True
            bAttachmentCut.IsEnabled = True
            ' Paste is enabled whenever rows are staged. Otherwise it is enabled only when the
            ' clipboard holds a document copy list and exactly one diary item is selected as the
            ' target.
            If Not (CACommon.dtCaseAttchment Is Nothing) Then
                bAttachmentPaste.IsEnabled = True
            ElseIf DocumentListItem.ClipBoardContainsCopyList Then
                If grdDiary58.SelectedItems Is Nothing Then
                    bAttachmentPaste.IsEnabled = False
                ElseIf grdDiary58.SelectedItems.Count <> 1 Then
                    bAttachmentPaste.IsEnabled = False
                Else
                    Try
                        If oSelectedDiaryItem IsNot Nothing Then
                            bAttachmentPaste.IsEnabled = True
                        Else
                            bAttachmentPaste.IsEnabled = False
                        End If

                    Catch
                        bAttachmentPaste.IsEnabled = False
                    End Try
                End If
            Else
                bAttachmentPaste.IsEnabled = False
            End If
            ' The icons mirror the pending operation: Cut1.png for a cut, CopyIcon1.png for a
            ' copy.
            If CACommon._CopyOrCut = "Cut" Then
                Dim uriImageCut As New Uri("pack://application:,,,/Images/Cut1.png", UriKind.Absolute)
                Dim bitmapLogoCut As New BitmapImage(uriImageCut)

                ImgCut.Source = bitmapLogoCut
            ElseIf CACommon._CopyOrCut = "Copy" Then
                Dim uriImageCopy As New Uri("pack://application:,,,/Images/CopyIcon1.png", UriKind.Absolute)
                Dim bitmapLogoCopy As New BitmapImage(uriImageCopy)

                ImgCopy.Source = bitmapLogoCopy

            End If

            ' AllowToDeleteActionAttachment is read on every mouse down with one attachment
            ' selected. An empty value allows deletion. "False" or "0" becomes False and disables
            ' Delete. A value CBool cannot convert, such as "yes", leaves the default True.
            Dim myParams() As System.Data.OleDb.OleDbParameter = _
                            {New System.Data.OleDb.OleDbParameter("@keyname", "AllowToDeleteActionAttachment")}

            Dim oVal = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetSettings"), myParams)
            Dim bVal As Boolean = True
            If Not String.IsNullOrEmpty(oVal) Then
                Try
                    bVal = CBool(oVal)
                Catch

                End Try
            End If

            If bVal = False Then
                bAttachmentDelete.IsEnabled = False
            Else
                bAttachmentDelete.IsEnabled = True
            End If
        ElseIf dxgAttachments.SelectedItems.Count > 1 Then
            bProperties.IsEnabled = False
            bHistory.IsEnabled = False
            bEmail.IsEnabled = True
            bEmailPDF.IsEnabled = True
            bEmailBoth.IsEnabled = True
            bOpenAttachment.IsEnabled = True
            bPrint.IsEnabled = False
            bAttachmentCopy.IsEnabled = True
            bSendto.IsEnabled = False
            bAttachmentCut.IsEnabled = True
            If Not (CACommon.dtCaseAttchment Is Nothing) Then
                bAttachmentPaste.IsEnabled = True
            ElseIf DocumentListItem.ClipBoardContainsCopyList Then
                If grdDiary58.SelectedItems Is Nothing Then
                    bAttachmentPaste.IsEnabled = False
                ElseIf grdDiary58.SelectedItems.Count <> 1 Then
                    bAttachmentPaste.IsEnabled = False
                Else
                    Try
                        If oSelectedDiaryItem IsNot Nothing Then
                            bAttachmentPaste.IsEnabled = True
                        Else
                            bAttachmentPaste.IsEnabled = False
                        End If

                    Catch
                        bAttachmentPaste.IsEnabled = False
                    End Try
                End If
            Else
                bAttachmentPaste.IsEnabled = False
            End If
            If CACommon._CopyOrCut = "Cut" Then
                Dim uriImageCut As New Uri("pack://application:,,,/Images/Cut1.png", UriKind.Absolute)
                Dim bitmapLogoCut As New BitmapImage(uriImageCut)

                ImgCut.Source = bitmapLogoCut
            ElseIf CACommon._CopyOrCut = "Copy" Then
                Dim uriImageCopy As New Uri("pack://application:,,,/Images/CopyIcon1.png", UriKind.Absolute)
                Dim bitmapLogoCopy As New BitmapImage(uriImageCopy)

                ImgCopy.Source = bitmapLogoCopy
            End If
            bAttachmentDelete.IsEnabled = False
        ElseIf dxgAttachments.SelectedItems.Count = 0 Then
            bProperties.IsEnabled = False
            bHistory.IsEnabled = False
            bEmail.IsEnabled = False
            bEmailPDF.IsEnabled = False
            bOpenAttachment.IsEnabled = False
            bEmailBoth.IsEnabled = False
            bPrint.IsEnabled = False
            bAttachmentCopy.IsEnabled = False
            bSendto.IsEnabled = False
            bAttachmentCut.IsEnabled = False

            bAttachmentDelete.IsEnabled = False
            If Not (CACommon.dtCaseAttchment Is Nothing) Then
                bAttachmentPaste.IsEnabled = True
            ElseIf DocumentListItem.ClipBoardContainsCopyList Then
                If grdDiary58.SelectedItems Is Nothing Then
                    bAttachmentPaste.IsEnabled = False
                    Exit Sub
                End If
                If grdDiary58.SelectedItems.Count <> 1 Then
                    bAttachmentPaste.IsEnabled = False
                    Exit Sub
                End If
                Try

                    If oSelectedDiaryItem IsNot Nothing Then
                        bAttachmentPaste.IsEnabled = True
                    Else
                        bAttachmentPaste.IsEnabled = False
                    End If
                Catch
                    bAttachmentPaste.IsEnabled = False
                End Try
            Else
                bAttachmentPaste.IsEnabled = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' Toggles the milestone flag of the selected action, which must first pass the undertaking
    ''' permission check.
    ''' </summary>
    Private Sub bMileStoneAction_Click(sender As Object, e As RoutedEventArgs) Handles bMileStoneAction.Click
        DiaryItem.LogDiary(MethodInfo.GetCurrentMethod().Name)

        ' Even though this seems similar to EditAction NEVER CALL EditAction() as we just toggle the milestone DB value
        Dim oSelectedDiaryItem As CaseDiaryItem = Nothing
        Try
            ' A failed cast leaves no selection, and then nothing is done.
            oSelectedDiaryItem = TryCast(grdDiary58.SelectedItem, CaseDiaryItem)

        Catch

        End Try
        If oSelectedDiaryItem IsNot Nothing Then
            Dim sError As String = String.Empty

            'moved the undertakings check to here
            If oSelectedDiaryItem.ACTIONTYPE = "U" And CanMaintainUndertakings = False Then
                Dim asOptions As New List(Of String) From {(GetResourceString("OkButton"))}
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), nIcon:=MessageDialog.IconType.Information, sButtons:=asOptions)
                Exit Sub
            End If

            Dim myParams() As System.Data.OleDb.OleDbParameter = _
                            {New System.Data.OleDb.OleDbParameter("@ACTIONID", oSelectedDiaryItem.ACTIONID)}

            ' The returned table is not used. The statement is run for its effect on the action
            ' identified by @ACTIONID.
            DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MileStoneAction"), myParams)

            ' Fetching the action again and reselecting it makes the grid show the new milestone
            ' state.
            FetchAndSelectAction(oSelectedDiaryItem.ACTIONID)
        End If
    End Sub


End Class
