' Handles the attachment grid's menu buttons on the case diary page. Each handler logs its own
' name, reads the selected or focused rows of dxgAttachments and passes the documents on to a
' helper. History and Properties work on exactly one selected row, then reload the grid and
' restore the selection. Print, Print as PDF and Convert to PDF build NSDocItem lists for the
' shared moDocumentProcessor field, which is created on first use and reused after that. The three
' action buttons check that the file exists and is not in use, then call CACommon.ModifyDocument,
' create a diary entry with Me.Add and move the attachment to it with the MoveAttachment
' statement. The two ID handlers leave a type code and the new id in msAddIdActionType and
' mnIdActionID, then open PopupIDCode.
Imports System.Data.OleDb
Imports System.Threading
Imports System.Windows
Imports KHDocFolderTree
Imports DorreRa.SideBarControl
Imports KHLitera
Imports LanneVan
Imports KHSkins
Imports KHWPFMatSearch
Imports KHDocManager
Imports System.Management
Imports System.Windows.Automation.Peers
Imports KHAzureFunctions
Imports TelleVia
Imports KHNetworkSecurity

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable
    Implements ICanGoBack

    ''' <summary>
    ''' Opens the history dialog for exactly one selected attachment; with zero or several rows
    ''' selected nothing happens. ShowDialog blocks until the window closes. The grid is then
    ''' reloaded and the selection restored by row handle, not by track reference, so it lands on
    ''' whatever row holds that handle after the reload.
    ''' </summary>
    Private Sub bHistory_ItemClick(sender As Object, e As RoutedEventArgs) Handles bHistory.Click

        ' GetCurrentMethod().Name yields the running handler's own name, here
        ' "bHistory_ItemClick", so the diary log shows which menu entry ran; every handler below
        ' opens the same way.
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oDocItem As DocumentListItem = Nothing

        If dxgAttachments.SelectedItems IsNot Nothing AndAlso
                dxgAttachments.SelectedItems.Count = 1 Then

            Dim oDR As System.Data.DataRow = Nothing
            ' If SelectedItem is Nothing or not a DataRowView, the cast or the .Row access throws.
            ' The empty Catch leaves oDR as Nothing, so the handler ends without a message.
            Try
                oDR = CType(dxgAttachments.SelectedItem, DataRowView).Row
            Catch ex As System.Exception
            End Try

            If oDR IsNot Nothing Then
                Try
                    ' DataRow column lookup ignores case, so "TrackReference" finds the
                    ' TRACKREFERENCE column. A DBNull value fails CInt; the error is logged and
                    ' no window opens.
                    oDocItem = DocumentListItem.GetDocument(CInt(oDR.Item("TrackReference")))
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                ' Declared outside the inner Try so the Catch can still close and dispose a window
                ' that failed partway through setup or display.
                Dim oHistoryWindow As DocumentHistoryWindow = Nothing
                If oDocItem IsNot Nothing Then
                    Try
                        oHistoryWindow = New DocumentHistoryWindow(oDocItem)
                        oHistoryWindow.Owner = Window.GetWindow(Me)
                        ' Each opening gets a fresh folder from Globals.CreateATempFolder,
                        ' assigned before ShowDialog so the window has it for its whole lifetime.
                        oHistoryWindow.msTempFolder = Globals.CreateATempFolder(False)
                        oHistoryWindow.ShowDialog()
                        oHistoryWindow.Dispose()
                        oHistoryWindow = Nothing

                        ' Index 0 exists because the outer check required exactly one selected
                        ' item; the handle is read before LoadAttachmentsGrid replaces the rows.
                        Dim row As Integer = dxgAttachments.GetSelectedRowHandles()(0)
                        LoadAttachmentsGrid()
                        dxgAttachments.UnselectAll()
                        dxgAttachments.SelectItem(row)
                        dxgAttachments.View.FocusedRowHandle = row
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                        ' Close and Dispose sit in separate Try blocks so a failing Close still
                        ' lets Dispose run; both exceptions are dropped because the original error
                        ' has already been logged.
                        If oHistoryWindow IsNot Nothing Then
                            Try
                                oHistoryWindow.Close()
                            Catch
                            End Try
                            Try
                                oHistoryWindow.Dispose()
                            Catch
                            End Try
                            oHistoryWindow = Nothing
                        End If
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the track reference to CACommon.ModifyDocument, with TYPE and FILEPATH from the
    ''' focused attachment row and ACTIONID, SUBJECT and ACTIONTYPE from the focused grdDiary58 row.
    ''' The last argument is an empty string, whereas bNewAction passes "SendToNewAction". Only a
    ''' True result refreshes anything.
    ''' </summary>
    Private Sub ModifyDocument(ByVal nTrackReference As Integer, ByVal actionid As Integer)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim sSubject As String = grdDiary58.GetFocusedRowCellValue("SUBJECT")
        Dim bModifySuccess As Boolean = CACommon.ModifyDocument(nTrackReference,
                                                                dxgAttachments.GetFocusedRowCellValue("TYPE"),
                                                                dxgAttachments.GetFocusedRowCellValue("FILEPATH"),
                                                                grdDiary58.GetFocusedRowCellValue("ACTIONID"),
                                                                sSubject,
                                                                grdDiary58.GetFocusedRowCellValue("ACTIONTYPE"),
                                                                Window.GetWindow(Me),
                                                                "")
        If bModifySuccess Then
            LoadAttachmentsGrid()
            ' The diary attachment grid is rebound for the action id passed in by the caller, with
            ' -1 as the second argument.
            DiaryAttachmentgridbind(actionid, -1)
            ' Runs after both reloads, because reloading loses the focused row; this puts the
            ' edited document back under the cursor.
            FocusTrackReference(nTrackReference)
        End If
    End Sub

    ''' <summary>
    ''' Scans the DataTable bound to dxgAttachments for the first row whose TRACKREFERENCE equals
    ''' nTrackReference. That row becomes the current and only selected row. If the grid is not
    ''' bound to a DataTable, the column is missing, the table is empty or no row matches, the grid
    ''' is left untouched.
    ''' </summary>
    Private Sub FocusTrackReference(ByVal nTrackReference As Integer)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oDataTable = TryCast(dxgAttachments.ItemsSource, DataTable)
        If oDataTable IsNot Nothing Then
            Dim nIndexOfRowWithTrackReference As Integer = -1
            If oDataTable.Rows IsNot Nothing AndAlso
                   oDataTable.Columns IsNot Nothing AndAlso
                   oDataTable.Columns.Contains("TRACKREFERENCE") AndAlso
                   oDataTable.Rows.Count <> 0 Then
                Dim nRow As Integer
                For nRow = 0 To oDataTable.Rows.Count - 1

                    ' DBNull cells are skipped so only real values reach the comparison. Example:
                    ' rows holding DBNull, 17 and 42 with nTrackReference 42 skip row 0, compare
                    ' 17, and stop at index 2.
                    If Not IsDBNull(oDataTable.Rows(nRow).Item("TRACKREFERENCE")) Then
                        ' The cell is an Object, so the equality is resolved at run time against
                        ' the Integer argument.
                        If nTrackReference = oDataTable.Rows(nRow).Item("TRACKREFERENCE") Then
                            nIndexOfRowWithTrackReference = nRow
                            ' The first match wins; later rows with the same track reference are
                            ' never considered.
                            Exit For
                        End If
                    End If
                Next
            End If
            If nIndexOfRowWithTrackReference > -1 Then
                ' The table index is mapped to the grid's row handle, so sorting or filtering
                ' does not change which row is focused and selected.
                Dim nRowHandle As Integer = dxgAttachments.GetRowHandleByListIndex(nIndexOfRowWithTrackReference)
                ' CurrentItem is set from the same row handle so the focused record and the
                ' selected row agree. UnselectAll runs next so this row ends up as the only
                ' selection.
                dxgAttachments.CurrentItem = dxgAttachments.GetRow(nRowHandle)
                dxgAttachments.UnselectAll()
                dxgAttachments.SelectItem(nRowHandle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the one selected attachment through ModifyDocument with its TrackReference and
    ''' DIARYID. DIARYID becomes the action id used to rebind the diary attachment grid afterwards.
    ''' </summary>
    Private Sub bProperties_ItemClick(sender As Object, e As RoutedEventArgs) Handles bProperties.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If dxgAttachments.SelectedItems IsNot Nothing AndAlso
                dxgAttachments.SelectedItems.Count = 1 Then
            Dim oDR As System.Data.DataRow = Nothing
            Try
                oDR = CType(dxgAttachments.SelectedItem, DataRowView).Row
            Catch ex As System.Exception
            End Try

            If oDR IsNot Nothing Then
                ModifyDocument(CInt(oDR.Item("TrackReference")), oDR.Item("DIARYID"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the PDF handlers, this takes every selected row and fills each NSDocItem straight
    ''' from grid cells, without reloading the document. If nothing is selected, the list is empty
    ''' and DocumentPrint is still called with it.
    ''' </summary>
    Private Sub bPrint_ItemClick(sender As Object, e As RoutedEventArgs) Handles bPrint.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oDocItems As New List(Of NSDocItem)
        If dxgAttachments.SelectedItems IsNot Nothing Then
            ' Row handles are used with GetCellValue so the values come from the rows as the grid
            ' shows them, whatever the sort or filter.
            Dim pnSelectedRowHandles = dxgAttachments.GetSelectedRowHandles()
            For Each nRow As Integer In pnSelectedRowHandles
                Dim oDocItem As New NSDocItem
                oDocItem.IMDocID = dxgAttachments.GetCellValue(nRow, "IMDocID")
                oDocItem.FilePath = dxgAttachments.GetCellValue(nRow, "FILEPATH")
                ' TYPE is trimmed and upper-cased, so a cell holding " pdf " becomes "PDF"; a
                ' Nothing cell would throw on ToString, and this handler has no Try to catch it.
                oDocItem.Type = dxgAttachments.GetCellValue(nRow, "TYPE").ToString().Trim.ToUpper()
                oDocItem.DocumentName = dxgAttachments.GetCellValue(nRow, "DOCUMENT")
                oDocItem.TrackReference = dxgAttachments.GetCellValue(nRow, "TRACKREFERENCE")
                oDocItem.MatterCode = dxgAttachments.GetCellValue(nRow, "CASECODE")
                oDocItems.Add(oDocItem)
            Next
        End If
        ' The processor is created once and kept in moDocumentProcessor. OwnerWindow and
        ' msTempFolder are set only at creation, so later prints reuse the same owner and temp
        ' folder.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        ' Documents is replaced on every call, so rows from an earlier print are not carried over.
        moDocumentProcessor.Documents = oDocItems
        moDocumentProcessor.DocumentPrint()

    End Sub

    ''' <summary>
    ''' Each selected row is reloaded through DocumentListItem.GetDocument from its TRACKREFERENCE,
    ''' and the NSDocItem fields are copied from that loaded item, not from grid cells. Rows whose
    ''' lookup throws or returns Nothing are dropped. If none remain, the processor is never called.
    ''' </summary>
    Private Sub bPrintAsPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bPrintAsPDF.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Try
            Dim oDocumentListItem As DocumentListItem = Nothing
            Dim oDocumentsToPrintAsPDF As New List(Of DocumentListItem)
            If dxgAttachments.SelectedItems Is Nothing Then
                Exit Sub
            End If
            If dxgAttachments.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            'Create a list of documents to be printed as pdf
            Dim pnSelectedRowHandles = dxgAttachments.GetSelectedRowHandles()
            For Each nRow As Integer In pnSelectedRowHandles
                oDocumentListItem = Nothing
                Try
                    ' A Nothing TRACKREFERENCE cell makes ToString throw. The empty Catch swallows
                    ' it, so only that row is skipped and the loop continues.
                    oDocumentListItem = DocumentListItem.GetDocument(dxgAttachments.GetCellValue(nRow, "TRACKREFERENCE").ToString())
                Catch
                End Try
                If oDocumentListItem IsNot Nothing Then
                    oDocumentsToPrintAsPDF.Add(oDocumentListItem)
                End If
            Next
            If oDocumentsToPrintAsPDF.Count = 0 Then
                Exit Sub
            End If
            'Convert the above list into list of nsDocuments so as to feed it into the document processor
            Dim nsDocuments As List(Of NSDocItem) = New List(Of NSDocItem)
            ' RowIMDocID and RowFileType from the loaded item fill IMDocID and Type. Type is
            ' copied as is, without the trim and upper-casing bPrint applies.
            For Each oDailyDocumentListItem In oDocumentsToPrintAsPDF
                Dim sDocument As NSDocItem = New NSDocItem
                sDocument.IMDocID = oDailyDocumentListItem.RowIMDocID
                sDocument.FilePath = oDailyDocumentListItem.FilePath
                sDocument.Type = oDailyDocumentListItem.RowFileType
                sDocument.DocumentName = oDailyDocumentListItem.DocumentName
                sDocument.TrackReference = oDailyDocumentListItem.TrackReference
                sDocument.MatterCode = oDailyDocumentListItem.MatterCode
                nsDocuments.Add(sDocument)
            Next
            ' An existing processor, for example one created earlier by bPrint, is reused with
            ' whatever owner and temp folder it already has.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            End If
            moDocumentProcessor.Documents = nsDocuments
            moDocumentProcessor.DocumentPrintAsPDF()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the bPrintAsPDF steps exactly: reload each selected row by track reference, drop
    ''' rows that fail, copy them into NSDocItem objects. Only the final call differs:
    ''' DocumentConvertToPDF instead of DocumentPrintAsPDF.
    ''' </summary>
    Private Sub bConvertToPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bConvertToPDF.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Try
            Dim oDocumentListItem As DocumentListItem = Nothing
            Dim oDocumentsToPrintAsPDF As New List(Of DocumentListItem)
            If dxgAttachments.SelectedItems Is Nothing Then
                Exit Sub
            End If
            If dxgAttachments.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            'Create a list of documents to be printed as pdf
            Dim pnSelectedRowHandles = dxgAttachments.GetSelectedRowHandles()
            For Each nRow As Integer In pnSelectedRowHandles
                oDocumentListItem = Nothing
                Try
                    ' As in bPrintAsPDF, a row whose track reference is missing or fails to load
                    ' is skipped silently.
                    oDocumentListItem = DocumentListItem.GetDocument(dxgAttachments.GetCellValue(nRow, "TRACKREFERENCE").ToString())
                Catch
                End Try
                If oDocumentListItem IsNot Nothing Then
                    oDocumentsToPrintAsPDF.Add(oDocumentListItem)
                End If
            Next
            If oDocumentsToPrintAsPDF.Count = 0 Then
                Exit Sub
            End If
            'Convert the above list into list of nsDocuments so as to feed it into the document processor
            Dim nsDocuments As List(Of NSDocItem) = New List(Of NSDocItem)
            For Each oDailyDocumentListItem In oDocumentsToPrintAsPDF
                Dim sDocument As NSDocItem = New NSDocItem
                sDocument.IMDocID = oDailyDocumentListItem.RowIMDocID
                sDocument.FilePath = oDailyDocumentListItem.FilePath
                sDocument.Type = oDailyDocumentListItem.RowFileType
                sDocument.DocumentName = oDailyDocumentListItem.DocumentName
                sDocument.TrackReference = oDailyDocumentListItem.TrackReference
                sDocument.MatterCode = oDailyDocumentListItem.MatterCode
                nsDocuments.Add(sDocument)
            Next
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            End If
            moDocumentProcessor.Documents = nsDocuments
            ' The shared processor's Documents are overwritten first, so only this selection is
            ' converted.
            moDocumentProcessor.DocumentConvertToPDF()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the one selected attachment onto a new diary action. First the handler stops if the
    ''' file is missing or in use. It then runs CACommon.ModifyDocument with "SendToNewAction",
    ''' creates the entry with Me.Add and runs MoveAttachment. Next it asks whether to close the
    ''' current action, calls AddDiary with type "A" and selects the new entry. A False from
    ''' ModifyDocument or a zero id from Add ends the handler with nothing moved.
    ''' </summary>
    Private Sub bNewAction_Click(sender As Object, e As RoutedEventArgs) Handles bNewAction.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If dxgAttachments.SelectedItems IsNot Nothing Then
            If dxgAttachments.SelectedItems.Count = 1 Then
                ' get a datarow for the selected row
                Dim oDR As System.Data.DataRow = Nothing
                Try
                    oDR = CType(dxgAttachments.SelectedItem, DataRowView).Row
                Catch : End Try

                If oDR IsNot Nothing Then
                    'The attachment file coming from the Attachment view table should exist, if not exit
                    Dim sFilePath As String = dxgAttachments.GetFocusedRowCellValue("FILEPATH")
                    ' The path comes from the focused row and is inserted into the
                    ' AttachmentNotFound text, so the user sees which file is missing.
                    If NetworkSecurity.FileExists(sFilePath) = False Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("AttachmentNotFound", sFilePath),
                                    ResCode.GetResourceString("ErrorHeader"),
                                    MessageDialog.IconType.Critical,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If

                    'If file is in use then cannot move ahead
                    If NetworkSecurity.FileIsInUse(sFilePath) = True Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ' "cut" and the path are both passed into the FileCutCopyPaste resource
                        ' text; the message uses the Tasks header rather than ErrorHeader.
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("FileCutCopyPaste", "cut", sFilePath),
                                    ResCode.GetResourceString("Tasks"),
                                    MessageDialog.IconType.Exclamation,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If
                    ' Two copies of the focused subject are kept. saction goes to ModifyDocument;
                    ' actionSubject is left as read and copied back into saction before AddDiary
                    ' when Globals.UpdateSubjectAndAttachment is False.
                    Dim saction As String = grdDiary58.GetFocusedRowCellValue("SUBJECT")
                    Dim actionSubject As String = grdDiary58.GetFocusedRowCellValue("SUBJECT")
                    ' Starts at 1 and is always overwritten by the Yes/No answer before AddDiary
                    ' reads it.
                    Dim nclosePreviousActionEntry As Integer = 1
                    ' Declared without a type, so it holds the raw Object cell value, which is
                    ' passed unchanged to ModifyDocument and to the OleDb parameter.
                    Dim nTrackReference = oDR.Item("TrackReference")
                    Dim nDiaryId As Integer = 0
                    If CACommon.ModifyDocument(nTrackReference,
                                               dxgAttachments.GetFocusedRowCellValue("TYPE"),
                                               dxgAttachments.GetFocusedRowCellValue("FILEPATH"),
                                               grdDiary58.GetFocusedRowCellValue("ACTIONID"),
                                               saction,
                                               grdDiary58.GetFocusedRowCellValue("ACTIONTYPE"),
                                               Window.GetWindow(Me),
                                               "SendToNewAction") Then

                        ' The value returned by Add is used as the new diary id; 0 is treated as
                        ' failure and skips the move.
                        nDiaryId = Me.Add() ' add a new diary order


                        If nDiaryId <> 0 Then
                            'Move current attachment from contextual action to this new diary id
                            Dim moParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@DairyId", nDiaryId), New OleDb.OleDbParameter("@TrackReference", nTrackReference)}
                            ' The table returned by FillDataTable is discarded; the call is made
                            ' only to run the statement.
                            DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MoveAttachment"), moParameters, True)
                            Dim oButtons As New List(Of String)
                            oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                            oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                            ' Yes is the first button added, so a result of 1 means Yes. Example:
                            ' Yes gives 1 and nclosePreviousActionEntry stays 1; No gives 2, or
                            ' any other result gives something else, and it becomes 0.
                            Dim closeCurrentActionChoice As Integer = Globals.ShowMessage(Window.GetWindow(Me),
                                                                                  ResCode.GetResourceString("CloseNewActionCheck"),
                                                                                  ResCode.GetResourceString("CaseDiary", Globals.CaseLabel),
                                                                                  MessageDialog.IconType.Question,
                                                                                  oButtons,
                                                                                  Nothing,
                                                                                  1)
                            If closeCurrentActionChoice = 1 Then
                                nclosePreviousActionEntry = 1
                            Else
                                nclosePreviousActionEntry = 0
                            End If
                            ' The flag is reset to True after one use, so the subject is restored
                            ' from actionSubject only once until other code sets the flag back to
                            ' False.
                            If Globals.UpdateSubjectAndAttachment = False Then
                                saction = actionSubject
                                Globals.UpdateSubjectAndAttachment = True
                            End If
                            ' AddDiary receives the id created above, type "A", the chosen subject
                            ' and the close choice; FetchAndSelectAction then moves the diary grid
                            ' to the new entry.
                            Me.AddDiary(nDiaryId, "A", saction, nclosePreviousActionEntry)
                            FetchAndSelectAction(nDiaryId)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by the two ID handlers below: bPhotoIDAction sets "K" and bNonPhotoIDAction sets "I".
    ''' As properties, they keep their values after the handler returns, while PopupIDCode is open.
    ''' </summary>
    Private Property msAddIdActionType As String
    ''' <summary>
    ''' Holds the id returned by Me.Add in the last ID handler run, or 0 if that Add failed.
    ''' </summary>
    Private Property mnIdActionID As Integer

    ''' <summary>
    ''' Runs the same file checks, ModifyDocument call, Add and MoveAttachment as bNewAction, but
    ''' passes an empty last argument to ModifyDocument and neither asks about closing nor calls
    ''' AddDiary. Instead it loads the ID Code list into lkIDCode and opens PopupIDCode.
    ''' </summary>
    Private Sub bPhotoIDAction_Click(sender As Object, e As RoutedEventArgs) Handles bPhotoIDAction.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If dxgAttachments.SelectedItems IsNot Nothing Then
            If dxgAttachments.SelectedItems.Count = 1 Then
                ' get a datarow for the selected row
                Dim oDR As System.Data.DataRow = Nothing
                Try
                    oDR = CType(dxgAttachments.SelectedItem, DataRowView).Row
                Catch : End Try

                If oDR IsNot Nothing Then
                    'The attachment file coming from the Attachment view table should exist, if not exit
                    Dim sFilePath As String = dxgAttachments.GetFocusedRowCellValue("FILEPATH")
                    If NetworkSecurity.FileExists(sFilePath) = False Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("AttachmentNotFound", sFilePath),
                                    ResCode.GetResourceString("ErrorHeader"),
                                    MessageDialog.IconType.Critical,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If

                    'If file is in use then cannot move ahead
                    If NetworkSecurity.FileIsInUse(sFilePath) = True Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("FileCutCopyPaste", "cut", sFilePath),
                                    ResCode.GetResourceString("Tasks"),
                                    MessageDialog.IconType.Exclamation,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If
                    ' Set before ModifyDocument and Add, so it stays "K" even if either of them
                    ' fails.
                    msAddIdActionType = "K"
                    Dim sactionSubject As String = grdDiary58.GetFocusedRowCellValue("SUBJECT")
                    Dim oTrackReference = oDR.Item("TrackReference")
                    If CACommon.ModifyDocument(oTrackReference,
                                                dxgAttachments.GetFocusedRowCellValue("TYPE"),
                                                dxgAttachments.GetFocusedRowCellValue("FILEPATH"),
                                                grdDiary58.GetFocusedRowCellValue("ACTIONID"),
                                                sactionSubject,
                                                grdDiary58.GetFocusedRowCellValue("ACTIONTYPE"),
                                                Window.GetWindow(Me),
                                                "") Then

                        ' Overwrites any id kept from an earlier run; a failed Add leaves 0 here
                        ' and skips the rest.
                        mnIdActionID = Me.Add()
                        If mnIdActionID <> 0 Then
                            'Move current attachment from contextual action to this new diary id
                            Dim moParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@DairyId", mnIdActionID), New OleDb.OleDbParameter("@TrackReference", oTrackReference)}
                            DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MoveAttachment"), moParameters, True)

                            Dim laParameters As OleDb.OleDbParameter()
                            ' Loads the MaintainLoadMaster rows for the master named "ID Code" as
                            ' the choices for lkIDCode.
                            laParameters = {New OleDb.OleDbParameter("@mastername", "ID Code"),
                                            New OleDb.OleDbParameter("@retired", "")}
                            Me.lkIDCode.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), laParameters)
                            ' Cleared so no value from an earlier popup is pre-selected.
                            Me.lkIDCode.EditValue = Nothing
                            Me.PopupIDCode.IsOpen = True
                            ' With StaysOpen True the popup does not close when the user clicks
                            ' outside it, so it stays until it is closed explicitly.
                            Me.PopupIDCode.StaysOpen = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Identical to bPhotoIDAction step for step except that msAddIdActionType is set to "I", so
    ''' any change to one handler should be checked against the other.
    ''' </summary>
    Private Sub bNonPhotoIDAction_Click(sender As Object, e As RoutedEventArgs) Handles bNonPhotoIDAction.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If dxgAttachments.SelectedItems IsNot Nothing Then
            If dxgAttachments.SelectedItems.Count = 1 Then
                ' get a datarow for the selected row
                Dim oDR As System.Data.DataRow = Nothing
                Try
                    oDR = CType(dxgAttachments.SelectedItem, DataRowView).Row
                Catch : End Try
                If oDR IsNot Nothing Then
                    'The attachment file coming from the Attachment view table should exist, if not exit
                    Dim sFilePath As String = dxgAttachments.GetFocusedRowCellValue("FILEPATH")
                    If NetworkSecurity.FileExists(sFilePath) = False Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("AttachmentNotFound", sFilePath),
                                    ResCode.GetResourceString("ErrorHeader"),
                                    MessageDialog.IconType.Critical,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If

                    'If file is in use then cannot move ahead
                    If NetworkSecurity.FileIsInUse(sFilePath) = True Then
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me),
                                    ResCode.GetResourceString("FileCutCopyPaste", "cut", sFilePath),
                                    ResCode.GetResourceString("Tasks"),
                                    MessageDialog.IconType.Exclamation,
                                    oButtons,
                                    Nothing,
                                    1)
                        Exit Sub
                    End If
                    ' Set before ModifyDocument and Add, so the "I" code remains even when the
                    ' move does not happen.
                    msAddIdActionType = "I"
                    Dim sactionSubject As String = grdDiary58.GetFocusedRowCellValue("SUBJECT")
                    Dim oTrackReference = oDR.Item("TrackReference")
                    If CACommon.ModifyDocument(oTrackReference,
                                               dxgAttachments.GetFocusedRowCellValue("TYPE"),
                                               dxgAttachments.GetFocusedRowCellValue("FILEPATH"),
                                               grdDiary58.GetFocusedRowCellValue("ACTIONID"),
                                               sactionSubject,
                                               grdDiary58.GetFocusedRowCellValue("ACTIONTYPE"),
                                               Window.GetWindow(Me),
                                               "") Then

                        ' The new id replaces the one from any earlier ID action; 0 means Add
                        ' failed and the popup is not opened.
                        mnIdActionID = Me.Add()
                        If mnIdActionID <> 0 Then
                            'Move current attachment from contextual action to this new diary id
                            Dim moParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@DairyId", mnIdActionID), New OleDb.OleDbParameter("@TrackReference", oTrackReference)}
                            DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MoveAttachment"), moParameters, True)

                            Dim laParameters As OleDb.OleDbParameter()
                            laParameters = {New OleDb.OleDbParameter("@mastername", "ID Code"),
                                            New OleDb.OleDbParameter("@retired", "")}
                            Me.lkIDCode.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), laParameters)
                            Me.lkIDCode.EditValue = Nothing
                            ' The popup opens over the same reloaded ID Code list as the photo-ID
                            ' path; only msAddIdActionType tells the two cases apart.
                            Me.PopupIDCode.IsOpen = True
                            Me.PopupIDCode.StaysOpen = True

                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Class
