' Drives a WPF task grid (dxgDiary) with a slide-out document preview pane (pvPreview) beside it,
' plus handlers that open, step through and log previewed attachments. Hovering the preview toggle
' strip shows the pane and starts a short attachment-load timer. Leaving the pane's rectangle
' calls HidePreviewToggle, and pinning swaps the toggle strip for a resizable splitter. Next and
' previous navigation moves the nPreviewRow index through dtPreviewAttachment, reselects the
' focused task by ASSIGNNO and previews that row. Many WinForms timers are held as fields, and
' KillMyTimers stops and releases them all. Dialog result events reset the filter controls and
' reload tasks with the original action selected, and Dispose saves the grid view and layout and
' clears the preview temp subfolder.
Imports System.Data.OleDb
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Media
Imports System.Windows.Controls
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports DevExpress.Xpf.Bars
Imports System.IO
Imports System.Windows
Imports TelleVia
Imports KHNetworkSecurity
Imports System.Threading
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors

Partial Public Class TasksMain : Inherits UserControl : Implements ICenterForm, IDisposable
    ''' <summary>
    ''' Reference window for the mouse bounds check in gPreviewWPF_MouseLeave, and the owner handed
    ''' to a newly created DocumentProcessor. Cleared when the control is collapsed or disposed.
    ''' </summary>
    Private WithEvents OwnerWindow As System.Windows.Window

#Region "Master Preview Variables"
    ''' <summary>
    ''' Attachment rows for the focused task. Preview navigation reads the DOCUMENT, FILEPATH, TYPE,
    ''' IMDOCID and TRACKREFERENCE columns of the row at nPreviewRow.
    ''' </summary>
    Private WithEvents dtPreviewAttachment As DataTable

    ''' <summary>
    ''' Created on the first open request and reused after that. Dispose kills its timers and
    ''' disposes it.
    ''' </summary>
    Private WithEvents moDocumentProcessor As DocumentProcessor

#End Region

#Region "Timers"

    ''' <summary>
    ''' Every timer field here is released by KillMyTimers, which stops it and sets it to Nothing.
    ''' Because the fields are WithEvents, setting one to Nothing also detaches its handlers, so a
    ''' fresh instance must be created before the next use.
    ''' </summary>
    Private WithEvents dtDiarySelectedItemChanged As System.Windows.Forms.Timer
    Private WithEvents dtAttachmentLoad As System.Windows.Forms.Timer
    Private WithEvents dtModifyAction As System.Windows.Forms.Timer
    Private WithEvents dtNewAction As System.Windows.Forms.Timer
    Private WithEvents dtAlarmAction As System.Windows.Forms.Timer
    Private WithEvents dtAlarmCase As System.Windows.Forms.Timer
    Private WithEvents dtShowAssignments As System.Windows.Forms.Timer
    Private WithEvents dtAssginAction As System.Windows.Forms.Timer

    Private WithEvents dtGenerateDoc As System.Windows.Forms.Timer
    Private WithEvents dtOutlook As System.Windows.Forms.Timer
    Private WithEvents dtPlayDication As System.Windows.Forms.Timer
    Private WithEvents dtPrintDoc As System.Windows.Forms.Timer
    Private WithEvents dtOpenDoc As System.Windows.Forms.Timer
#End Region

#Region "Controls"
#End Region

#Region "Preview"

    ''' <summary>
    ''' Reset to zero by KillMyTimers whenever the refocus timer is released.
    ''' </summary>
    Private mnRefocusCounter As Integer
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Returns keyboard focus to the grid after the preview asks for it. This only happens when
    ''' exactly one item is selected, so the focused row can be set unambiguously to that item's
    ''' handle.
    ''' </summary>
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        If Not dxgDiary.IsFocused Then
            If dxgDiary.SelectedItems.Count = 1 Then
                dxgDiary.View.Focus()
                dxgDiary.View.FocusedRowHandle = dxgDiary.GetSelectedRowHandles()(0)
            End If
        End If
    End Sub

#Region "Preview toggle"
    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter
        bdrPreview.Visibility = System.Windows.Visibility.Visible
        ' Stops and releases every pending timer before dtAttachmentLoad is replaced, so no
        ' earlier attachment-load timer is left running alongside the new one.
        KillMyTimers(True)
        ' Attachments are loaded only when some document storage is available, either the shared
        ' folder or blob storage. Otherwise the preview is emptied under the task temp subfolder.
        If Globals.SCWPFolderExists Or Globals.UseAzureBlobStorage Then
            dtAttachmentLoad = New System.Windows.Forms.Timer()
            ' The 100 ms interval moves the attachment work onto the timer's tick instead of
            ' running it inside the mouse event.
            dtAttachmentLoad.Interval = 100
            dtAttachmentLoad.Start()
        Else
            pvPreview.PreviewTempSubfolder = "KHTasksMain"
            pvPreview.Clear()
        End If
        ' Recolours the toggle strip to mark it as active while the pane is showing.
        gPreviewToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")

    End Sub
#End Region

#Region "Toggle - pin button"

    ''' <summary>
    ''' Acts as a pin switch. A collapsed toggle strip means the pane is pinned, so this click
    ''' unpins it: the strip returns and the splitter is hidden. Otherwise the pane is pinned: the
    ''' strip collapses and the splitter becomes visible so the width can be dragged.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp
        If gPreviewToggle.Visibility = System.Windows.Visibility.Collapsed Then
            iPreviewPinSet.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
            gPreviewToggle.Visibility = Windows.Visibility.Visible
            ' Hidden rather than Collapsed keeps the splitter's layout space while it cannot be
            ' used.
            gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
        Else
            gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            gsPreviewSplitter.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Visible
            iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

#End Region

    ''' <summary>
    ''' MouseLeave also fires when the pointer moves between gPreviewWPF and the inner pvPreview. To
    ''' avoid false hides, the pointer is compared with gPreviewWPF's rectangle in window
    ''' coordinates, and the pane is hidden only when the pointer is outside it. Example: with the
    ''' control at X=800 and width 400, a pointer at X=1250 is past 1200 and hides the pane. A
    ''' pointer at X=900 leaves it open.
    ''' </summary>
    Private Sub gPreviewWPF_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewWPF.MouseLeave, pvPreview.MouseLeave
        Dim mousePos = Mouse.GetPosition(OwnerWindow)
        Dim controlPos = gPreviewWPF.TranslatePoint(New System.Windows.Point(0, 0), OwnerWindow)
        If mousePos.X < controlPos.X Then
            HidePreviewToggle()
            Return
        End If
        If mousePos.X > controlPos.X + gPreviewWPF.ActualWidth Then
            HidePreviewToggle()
            Return
        End If
        If mousePos.Y < controlPos.Y Then
            HidePreviewToggle()
            Return
        End If
        If mousePos.Y > controlPos.Y + gPreviewWPF.ActualHeight Then
            HidePreviewToggle()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Locks the preview width to the dragged column width minus 8, then sets the column back to
    ''' Auto so the column follows gPreview.Width. Example: a column 508 wide gives a width of 500.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted
        gPreview.Width = gMainContainer.ColumnDefinitions(1).ActualWidth - 8
        gMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
    End Sub

    Private Sub gsPreviewSplitter_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta
        ' Enforces a minimum preview width of 300. Example: a column 290 wide gives 282, which is
        ' below 300, so the drag is cancelled. Pending UI work is then flushed with FWDoEvents,
        ' and the width is set to 300 with the column back on Auto.
        If gMainContainer.ColumnDefinitions(1).ActualWidth - 8 < 300 Then
            gsPreviewSplitter.CancelDrag()
            FWDoEvents()
            gPreview.Width = 300
            gMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
        End If
    End Sub

#End Region


    Private Sub dxgDiary_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles dxgDiary.MouseEnter

        ' Moving into the grid always closes the preview pane.
        HidePreviewToggle()

    End Sub

    Private Sub UserControl_IsVisibleChanged_1(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)

        ' On collapse, the search view and layout are saved and the owner window is dropped. These
        ' are the same steps Dispose takes, so leaving the page keeps the same settings as closing
        ' it.
        If Me.Visibility = Windows.Visibility.Collapsed Then
            ' Remember last view
            dxgDiary_Search.StoreCurrentView()
            ' Save down layout settings
            StoreCasediaryLayout()
            OwnerWindow = Nothing

        End If

    End Sub

#Region "Preview - document handler"

    ''' <summary>
    ''' Load document in appropriate way based on file extension
    ''' </summary>
    ''' <param name="sFilePath"></param>
    ''' <param name="sType"></param>
    ''' <param name="sDocName"></param>
    ''' <param name="nTrackReference"></param>
    ''' <remarks></remarks>
    Private Sub pvPreview_OpenDocument(sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer) Handles pvPreview.OpenDocument
        ' Wraps the single requested document in a one-item list, because DocumentProcessor works
        ' on a Documents list. The matter code starts empty and is passed with the track reference
        ' to GetDocumentContext before it is copied onto the item.
        Dim oDocuments As New List(Of NSDocItem)
        Dim nMatterDocID As Integer = 0
        Dim sMatterCode As String = String.Empty
        NSDocItem.GetDocumentContext(nTrackReference, sMatterCode, nMatterDocID)
        Dim oNewDoc As New NSDocItem()
        oNewDoc.IMDocID = sIMDocID
        oNewDoc.FilePath = sFilePath
        oNewDoc.Type = sType
        oNewDoc.DocumentName = sDocName
        oNewDoc.TrackReference = nTrackReference
        oNewDoc.MatterCode = sMatterCode
        oDocuments.Add(oNewDoc)

        ' The processor and its temp folder are created once. Each later request only replaces
        ' Documents and calls DocumentOpen.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor()
            moDocumentProcessor.OwnerWindow = OwnerWindow
            moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        End If
        moDocumentProcessor.Documents = oDocuments
        moDocumentProcessor.DocumentOpen()
    End Sub

#End Region


#Region "Preview - Next and Previous - IN PROGRESS"

    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        If Not dtPreviewAttachment Is Nothing Then
            ' Moves forward only while rows remain, so the index stops at the last row. Example:
            ' with 3 rows and nPreviewRow at 2, the index stays at 2 and the same document is
            ' shown again.
            If dtPreviewAttachment.Rows.Count - 1 > nPreviewRow Then
                nPreviewRow = nPreviewRow + 1
            End If
            ShowNextDocument(nPreviewRow)
        End If

    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        If Not dtPreviewAttachment Is Nothing Then
            ' The index stops at zero, so Previous on the first row shows the first document
            ' again.
            If nPreviewRow <> 0 Then
                nPreviewRow = nPreviewRow - 1
            End If
            ShowPreviousDocument(nPreviewRow)
        End If
    End Sub

#Region "Preview - Next and Previous - OLD"
    ''' <summary>
    ''' The focused task is found again by ASSIGNNO among the visible rows and reselected. Each
    ''' visible index is turned into its row handle. If no match is found, the selection is left as
    ''' it is.
    ''' </summary>
    Private Sub ShowNextDocument(ByVal _ID As Integer)
        Try
            ' Sets the busy indicator before the grid search and preview load.
            BusyOrNot.SetBusy()
            Dim oFocusedItemAssignNo = dxgDiary.GetFocusedRowCellValue("ASSIGNNO")
            Dim intRow As Integer = 0
            Dim bFound As Boolean = False


            For i As Integer = 0 To dxgDiary.VisibleRowCount - 1
                Dim nHandle As Integer = dxgDiary.GetRowHandleByVisibleIndex(i)
                ' Group rows are skipped so that only data rows are compared on ASSIGNNO.
                If Not dxgDiary.IsGroupRowHandle(nHandle) AndAlso dxgDiary.GetCellValue(nHandle, "ASSIGNNO") = oFocusedItemAssignNo Then
                    intRow = nHandle
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                ' Selects the row, focuses both the view and the grid, then sets the focused
                ' handle, so the matched task becomes both selected and focused.
                dxgDiary.SelectItem(intRow)
                dxgDiary.View.Focus()
                dxgDiary.Focus()
                dxgDiary.View.FocusedRowHandle = intRow
            End If



            If IsNothing(dtPreviewAttachment) Then Return
            ' Needs at least one attachment and available storage. Otherwise the method ends after
            ' the reselect with the preview unchanged.
            If dtPreviewAttachment.Rows.Count > 0 And (SCWPFolderExists Or UseAzureBlobStorage) Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"
                ' A TRACKREFERENCE of zero skips access logging, but the file is still previewed.
                If dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CType(dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE"), Integer), "Preview")
                End If
                ' The file is loaded only while the pane is visible. The arguments are passed in
                ' the order DOCUMENT, FILEPATH, TYPE, IMDOCID, TRACKREFERENCE, each text value
                ' trimmed.
                If pvPreview.IsVisible Then
                    pvPreview.PreviewFile(dtPreviewAttachment.Rows(_ID)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(_ID)("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(_ID)("TYPE").ToString.Trim, dtPreviewAttachment.Rows(_ID)("IMDOCID").ToString.Trim, CType(dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE"), Integer))
                End If
            End If
        Catch ex As Exception
            ' Errors such as an index outside the attachment rows are logged and not rethrown.
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the reselect steps of ShowNextDocument. The attachment row is read at nPreviewRow,
    ''' which the caller has just adjusted and also passes as _ID.
    ''' </summary>
    Private Sub ShowPreviousDocument(ByVal _ID As Integer)

        Try
            BusyOrNot.SetBusy()
            Dim oFocusedItemAssignNo = dxgDiary.GetFocusedRowCellValue("ASSIGNNO")
            Dim intRow As Integer = 0
            Dim bFound As Boolean = False
            For i As Integer = 0 To dxgDiary.VisibleRowCount - 1
                Dim nHandle As Integer = dxgDiary.GetRowHandleByVisibleIndex(i)
                If Not dxgDiary.IsGroupRowHandle(nHandle) AndAlso dxgDiary.GetCellValue(nHandle, "ASSIGNNO") = oFocusedItemAssignNo Then
                    intRow = nHandle
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                dxgDiary.SelectItem(intRow)
                dxgDiary.View.Focus()
                dxgDiary.Focus()
                dxgDiary.View.FocusedRowHandle = intRow
            End If

            If IsNothing(dtPreviewAttachment) Then Return
            If dtPreviewAttachment.Rows.Count > 0 And (SCWPFolderExists Or UseAzureBlobStorage) Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"
                If dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CType(dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE"), Integer), "Preview")
                End If
                If pvPreview.IsVisible Then
                    pvPreview.PreviewFile(dtPreviewAttachment.Rows(nPreviewRow)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow)("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow)("TYPE").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow)("IMDOCID").ToString.Trim, CType(dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE"), Integer))
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#End Region


#Region "Dispose"
    ''' <summary>
    ''' Set once Dispose(Boolean) has run, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean        ' Flag to detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Runs the managed cleanup, then tells the garbage collector that no finalizer run is
        ' needed.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If disposedValue = False Then
            If disposing Then
                ' The processor's timers are killed before it is disposed, and the field is
                ' cleared so a later open creates a new processor.
                If Not moDocumentProcessor Is Nothing Then
                    moDocumentProcessor.KillMyTimers(True)
                    moDocumentProcessor.Dispose()
                    moDocumentProcessor = Nothing
                End If
                ' Remember last view
                dxgDiary_Search.StoreCurrentView()
                ' Save down layout settings
                StoreCasediaryLayout()
                OwnerWindow = Nothing

                ' Removes the preview files kept under the same subfolder name that
                ' pvPreview.PreviewTempSubfolder is set to.
                ClearTempSubfolder("KHTasksMain")

            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Each timer is released in the same pattern: Stop, Enabled = False, then set to Nothing. Each
    ''' step sits in its own empty Try, so a failure on one step or timer does not stop the rest.
    ''' Any timer already Nothing is skipped, so the method can be called repeatedly.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If Not moDocumentProcessor Is Nothing Then
            moDocumentProcessor.KillMyTimers(True)
        End If
        If Not dtAttachmentLoad Is Nothing Then
            Try
                dtAttachmentLoad.Stop()
            Catch
            End Try
            Try
                dtAttachmentLoad.Enabled = False
            Catch
            End Try
            Try
                dtAttachmentLoad.Dispose()
            Catch
            End Try
            dtAttachmentLoad = Nothing
        End If
        If Not dtDiarySelectedItemChanged Is Nothing Then
            Try
                dtDiarySelectedItemChanged.Stop()
            Catch
            End Try
            Try
                dtDiarySelectedItemChanged.Enabled = False
            Catch
            End Try
            dtDiarySelectedItemChanged = Nothing
        End If
        If Not dtAssginAction Is Nothing Then
            Try
                dtAssginAction.Stop()
            Catch
            End Try
            Try
                dtAssginAction.Enabled = False
            Catch
            End Try
            dtAssginAction = Nothing
        End If
        If Not dtNewAction Is Nothing Then
            Try
                dtNewAction.Stop()
            Catch
            End Try
            Try
                dtNewAction.Enabled = False
            Catch
            End Try
            dtNewAction = Nothing
        End If
        If Not dtShowAssignments Is Nothing Then
            Try
                dtShowAssignments.Stop()
            Catch
            End Try
            Try
                dtShowAssignments.Enabled = False
            Catch
            End Try
            dtShowAssignments = Nothing
        End If
        If Not dtModifyAction Is Nothing Then
            Try
                dtModifyAction.Stop()
            Catch
            End Try
            Try
                dtModifyAction.Enabled = False
            Catch
            End Try
            dtModifyAction = Nothing
        End If
        If Not dtAlarmAction Is Nothing Then
            Try
                dtAlarmAction.Stop()
            Catch
            End Try
            Try
                dtAlarmAction.Enabled = False
            Catch
            End Try
            dtAlarmAction = Nothing
        End If
        If Not dtAlarmCase Is Nothing Then
            Try
                dtAlarmCase.Stop()
            Catch
            End Try
            Try
                dtAlarmCase.Enabled = False
            Catch
            End Try
            dtAlarmCase = Nothing
        End If
        If Not dtAlarmCase Is Nothing Then
            Try
                dtAlarmCase.Stop()
            Catch
            End Try
            Try
                dtAlarmCase.Enabled = False
            Catch
            End Try
            dtAlarmCase = Nothing
        End If
        If Not dtOpenDoc Is Nothing Then
            Try
                dtOpenDoc.Stop()
            Catch
            End Try
            Try
                dtOpenDoc.Enabled = False
            Catch
            End Try
            dtOpenDoc = Nothing
        End If
        If Not dtPrintDoc Is Nothing Then
            Try
                dtPrintDoc.Stop()
            Catch
            End Try
            Try
                dtPrintDoc.Enabled = False
            Catch
            End Try
            dtPrintDoc = Nothing
        End If
        If Not dtPlayDication Is Nothing Then
            Try
                dtPlayDication.Stop()
            Catch
            End Try
            Try
                dtPlayDication.Enabled = False
            Catch
            End Try
            dtPlayDication = Nothing
        End If
        If Not dtOutlook Is Nothing Then
            Try
                dtOutlook.Stop()
            Catch
            End Try
            Try
                dtOutlook.Enabled = False
            Catch
            End Try
            dtOutlook = Nothing
        End If
        If Not dtGenerateDoc Is Nothing Then
            Try
                dtGenerateDoc.Stop()
            Catch
            End Try
            Try
                dtGenerateDoc.Enabled = False
            Catch
            End Try
            dtGenerateDoc = Nothing
        End If
        ' The refocus counter is reset together with its timer, so the next refocus cycle starts
        ' from zero.
        If Not mdtRefocusTimer Is Nothing Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                mdtRefocusTimer.Enabled = False
            Catch
            End Try
            Try
                mdtRefocusTimer = Nothing
            Catch
            End Try
        End If
    End Sub
#End Region

    Private Sub dxgTaskView_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Enter opens the focused task in the case page. It stores the action ID on the main
        ' window, sets the current matter from CASECODE and switches the bottom menu to
        ' ClientCaseMain. If the diary page found is visible, that action is then selected in it.
        If e.Key = System.Windows.Input.Key.Enter Then
            Dim nActionID As Integer = 0
            oMainWindow.moCurrentAction.ActionID = dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "ACTIONID")
            nActionID = CInt(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "ACTIONID"))
            SetCurrentMatterAndFormFields(dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "CASECODE"))
            oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
            Dim oPageFound As CaseDiaryPage = Nothing
            ' Keeps the first CaseDiaryPage found among the center page children. Later children
            ' do not overwrite it.
            For Each oChildElement As Object In oMainWindow.MainCenterForm.gCenterPage.Children
                If oPageFound Is Nothing Then
                    oPageFound = TryCast(oChildElement, CaseDiaryPage)
                End If
            Next
            If oPageFound.Visibility = Visibility.Visible Then oPageFound.SelectDiaryItem(Convert.ToInt64(nActionID))
        End If
    End Sub

#Region "Add Action action results"

    Private Sub oTasksAddActionResult_ResultReturned(oResult As TaskAddActionData) Handles oTasksAddActionResult.ResultReturned
        If Not oResult Is Nothing Then
            If Not String.IsNullOrEmpty(oResult.FromAction) Then
                ' Dispatches on the action that opened the dialog, and any other FromAction value
                ' is ignored. On a successful result, each of the four cases resets the filter
                ' controls, builds load settings that select the original action, and reloads. If
                ' SetTaskControls returns False, nothing is reloaded.
                Select Case oResult.FromAction
                    Case "TasksMainShowAssignments"
                        If oResult.DialogResult Then
                            Dim oLoadTasksSettings As TasksMainLoadTasksSettings
                            ' In personal view, the handler code is passed with True and an empty
                            ' team. In team view, the handler is empty, False is passed, and the
                            ' team code goes in the later argument. Both views keep the current
                            ' date range and the 0 and 5000 arguments.
                            If Not IsTeamView Then
                                Dim sTeam As String = dxlookupHandler.EditValue.ToString
                                If Not SetTaskControls(sTeam, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            Else
                                Dim sTeam As String = dxlookupTeam.EditValue.ToString
                                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, sTeam, 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            End If

                            oLoadTasksSettings = SetTasksMainLoadTasksSettings()

                            oLoadTasksSettings.SelectDiaryItem(oResult.OriginalActionID)
                            LoadTasks(oLoadTasksSettings)
                        End If
                    Case "TasksMainAssignAction"
                        If oResult.DialogResult Then
                            Dim oLoadTasksSettings As TasksMainLoadTasksSettings
                            If Not IsTeamView Then
                                Dim sTeam As String = dxlookupHandler.EditValue.ToString
                                If Not SetTaskControls(sTeam, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            Else
                                Dim sTeam As String = dxlookupTeam.EditValue.ToString
                                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, sTeam, 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            End If

                            oLoadTasksSettings = SetTasksMainLoadTasksSettings()

                            oLoadTasksSettings.SelectDiaryItem(oResult.OriginalActionID)
                            LoadTasks(oLoadTasksSettings)
                        End If
                    Case "TasksMainModifyAction"
                        If oResult.DialogResult Then
                            Dim oLoadTasksSettings As TasksMainLoadTasksSettings
                            If Not IsTeamView Then
                                Dim sTeam As String = dxlookupHandler.EditValue.ToString
                                If Not SetTaskControls(sTeam, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            Else
                                Dim sTeam As String = dxlookupTeam.EditValue.ToString
                                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, sTeam, 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            End If

                            oLoadTasksSettings = SetTasksMainLoadTasksSettings()

                            oLoadTasksSettings.SelectDiaryItem(oResult.OriginalActionID)
                            LoadTasks(oLoadTasksSettings)
                        End If
                    Case "TasksMainNewAction"
                        If oResult.DialogResult Then
                            Dim oLoadTasksSettings As TasksMainLoadTasksSettings
                            If Not IsTeamView Then
                                Dim sTeam As String = dxlookupHandler.EditValue.ToString
                                If Not SetTaskControls(sTeam, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            Else
                                Dim sTeam As String = dxlookupTeam.EditValue.ToString
                                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, sTeam, 0, 5000) Then
                                    ' Error setting the control values
                                    Exit Sub
                                End If
                            End If

                            oLoadTasksSettings = SetTasksMainLoadTasksSettings()

                            oLoadTasksSettings.SelectDiaryItem(oResult.OriginalActionID)
                            LoadTasks(oLoadTasksSettings)
                        Else
                            ' Only a cancelled new-action dialog is handled. It reselects the
                            ' original item without reloading the list.
                            Me.SelectDiaryItem(oResult.OriginalActionID)
                        End If
                End Select
            End If
        End If
    End Sub

#End Region

    Private Sub dxeComboPriority_DropDownClosed_1(sender As Object, e As EventArgs)
        Try
            ' Saves the priority of every selected grid item through the stored procedure. Items
            ' that are not TaskItem are skipped.
            For Each oData In dxgDiary.SelectedItems
                Dim oItem As TaskItem = Nothing
                Try
                    oItem = TryCast(oData, Global.DorreRa.TaskItem)
                Catch
                End Try

                If Not oItem Is Nothing Then
                    Dim oParamActionID As New OleDbParameter("ACTIONID", OleDbType.Integer)
                    oParamActionID.Value = oItem.ACTIONID
                    ' PRIORITY is sent as a single-character VarChar, taken from the value already
                    ' on the item.
                    Dim oParamPriority As New OleDbParameter("PRIORITY", OleDbType.VarChar, 1)
                    oParamPriority.Value = oItem.PRIORITY
                    ' The upper bound of 1 gives two slots, one for each parameter.
                    Dim oParams(1) As OleDbParameter
                    oParams(0) = oParamActionID
                    oParams(1) = oParamPriority


                    ' A failure on one row is logged and shown, and the remaining selected rows
                    ' are still saved.
                    Try
                        ' A failure on one row is logged and shown without stopping the loop, so
                        ' the other selected rows are still saved.
                        DBCode.moKHD.ExecuteNonQuery("[dbo].[ky_NETTaskAddPriority]", oParams, True)
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                        Dim ButtonLabels As New List(Of String)
                        ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(System.Windows.Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                    End Try
                End If
            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bMileStoneAction_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bMileStoneAction.ItemClick

        ' Runs the MileStoneAction statement for the focused ACTIONID. The page is then reloaded
        ' and the same action reselected, so the grid shows the change with the same task focused.
        Dim oActionID = dxgDiary.GetFocusedRowCellValue("ACTIONID")
        Dim oParamActionID As New OleDbParameter("@ACTIONID", oActionID)
        Dim oParams As OleDbParameter() = {oParamActionID}
        Dim sQuery As String = ResCode.GetSQLStatement("MileStoneAction")
        DBCode.moKHD.FillDataTable(sQuery, oParams, True)

        ReloadPage()
        SelectDiaryItem(oActionID)
    End Sub

End Class
