' Handles attachment toolbar actions, attachment splitter sizing, a push-date count query and the
' completion of background diary fetches on the case diary page. Several buttons only restart a
' short Windows Forms timer, so the real work runs on that timer's Tick once the current UI event
' has finished. FetchAndSelectAction stores a pending selection in the mnAfterFetch fields and
' starts dtFetchAction, whose Tick runs a threaded fetch through moTDP. moTDP then raises
' ActionsFinished, ActionTypesFinished and Finished, handled here. Finished detaches every moTDP
' handler, disposes it, consumes the pending selection once and then checks that the action-type
' lookup has data.
Imports DevExpress.Xpf.LayoutControl
Imports DorreRa.Action.ReminderPopup
Imports KHNetworkSecurity
Imports System.Threading
Imports System.ServiceModel
Imports System.Windows.Markup
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports System.Data.SqlClient
Imports EvlavelData
Imports ScanCapture
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Editors
Imports System.Windows.Media.Animation
Imports KHCaseImport
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.RichEdit
Imports System.Windows.Threading
Imports LanneVan
Imports KHAzureFunctions
Imports MsgReaderKH
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    Implements ICenterForm
    Implements IDisposable
    Implements ICanGoBack





#Region "Attachments Tab"

    ''' <summary>
    ''' Compares two selected word-processor attachments and adds the comparison result to the
    ''' action as if the file had been dropped onto it. The first selected row is passed to the
    ''' comparer as the destination and the second as the source, so the order of selection decides
    ''' which is which.
    ''' </summary>
    Private Sub bAttachmentCWL_Click(sender As Object, e As RoutedEventArgs) Handles bAttachmentCWL.Click

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        Call SetBusy()

        Dim lsTempFolderOn As String

        ' The comparison output is written into this new temporary folder, which is passed to the
        ' comparer below.
        lsTempFolderOn = CreateATempFolder(True)

        Dim moADRDestination As DataRow = Nothing
        Dim moADRSource As DataRow = Nothing

        Dim lsOutputFilePath As String

        ' Exactly two selected rows are required; any other count does nothing.
        If dxgAttachments.SelectedItems IsNot Nothing _
        AndAlso dxgAttachments.SelectedItems.Count = 2 Then

            moADRDestination = DirectCast(dxgAttachments.SelectedItems(0), System.Data.DataRowView).Row
            moADRSource = DirectCast(dxgAttachments.SelectedItems(1), System.Data.DataRowView).Row

            Dim lsSourceFilePath As String
            ' Despite its name, this variable ends up holding the upper-cased extension of the
            ' first selected row's FILEPATH.
            lsSourceFilePath = moADRDestination.Item("FILEPATH").ToString.Trim

            ' The extension is taken after the last dot, so "Letter.final.docx" gives "DOCX"; a
            ' path with no dot gives an empty string, which fails the type check below.
            If lsSourceFilePath.LastIndexOf(".") < 0 Then
                lsSourceFilePath = ""
            Else
                lsSourceFilePath = lsSourceFilePath.Substring(lsSourceFilePath.LastIndexOf(".") + 1).ToUpper
            End If

            Dim lsDestinationFilePath As String

            lsDestinationFilePath = moADRSource.Item("FILEPATH").ToString.Trim
            If lsDestinationFilePath.LastIndexOf(".") < 0 Then
                lsDestinationFilePath = ""
            Else
                lsDestinationFilePath = lsDestinationFilePath.Substring(lsDestinationFilePath.LastIndexOf(".") + 1).ToUpper
            End If

            ' Both files must be DOC, DOCX, RTF, TXT or ODT; if either is not, the click ends
            ' silently.
            If lsSourceFilePath = "DOC" _
            OrElse lsSourceFilePath = "DOCX" _
            OrElse lsSourceFilePath = "RTF" _
            OrElse lsSourceFilePath = "TXT" _
            OrElse lsSourceFilePath = "ODT" Then

                If lsDestinationFilePath = "DOC" _
               OrElse lsDestinationFilePath = "DOCX" _
               OrElse lsDestinationFilePath = "RTF" _
               OrElse lsDestinationFilePath = "TXT" _
               OrElse lsDestinationFilePath = "ODT" Then

                    Dim moNSDocItemDestination As NSDocItem
                    Dim moNSDocItemSource As NSDocItem

                    moNSDocItemDestination = New NSDocItem()
                    moNSDocItemSource = New NSDocItem()

                    ' Each NSDocItem is filled from the same five grid columns; TYPE is trimmed
                    ' and upper-cased, the other values are copied as they stand.
                    moNSDocItemDestination.IMDocID = moADRDestination.Item("IMDocID")
                    moNSDocItemDestination.FilePath = moADRDestination.Item("FILEPATH")
                    moNSDocItemDestination.Type = moADRDestination.Item("TYPE").ToString.Trim.ToUpper
                    moNSDocItemDestination.DocumentName = moADRDestination.Item("DOCUMENT")
                    moNSDocItemDestination.TrackReference = moADRDestination.Item("TRACKREFERENCE")

                    moNSDocItemSource.IMDocID = moADRSource.Item("IMDocID")
                    moNSDocItemSource.FilePath = moADRSource.Item("FILEPATH")
                    moNSDocItemSource.Type = moADRSource.Item("TYPE").ToString.Trim.ToUpper
                    moNSDocItemSource.DocumentName = moADRSource.Item("DOCUMENT")
                    moNSDocItemSource.TrackReference = moADRSource.Item("TRACKREFERENCE")


                    ' The owning window is passed so the comparer has a parent for any UI it
                    ' shows; its return is the path of the produced file, or empty.
                    lsOutputFilePath = DocumentProcessor.CompareLiterawithReturn(moNSDocItemDestination, moNSDocItemSource, lsTempFolderOn, Window.GetWindow(Me))

                    ' Nothing is pasted when no path comes back or the file is not found.
                    If lsOutputFilePath <> "" AndAlso NetworkSecurity.FileExists(lsOutputFilePath) Then
                        Dim loFileList As String()
                        ReDim loFileList(0)
                        loFileList(0) = lsOutputFilePath
                        ' A one-element FileDrop array makes the result look like a single file
                        ' dragged from Explorer.
                        Dim doOurDataObject As New System.Windows.DataObject(System.Windows.DataFormats.FileDrop, loFileList)

                        ' Reuses the page's paste/drop path, so the compared file is stored the
                        ' same way as any dropped document.
                        DoPasteDocsToAction(doOurDataObject)
                    End If

                End If
            End If
        End If

    End Sub

    Private Sub bPlayDictation_Click(sender As Object, e As RoutedEventArgs) Handles bPlayDictation.Click

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        Try
            ' Other page timers are stopped first so that they do not fire alongside the playback
            ' request.
            KillMyTimers(True)
            ' The playback itself runs on this timer's Tick, 50 ms later, after the click handler
            ' has returned.
            dtPlayDication = New System.Windows.Forms.Timer()
            dtPlayDication.Interval = 50
            dtPlayDication.Start()

        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try

    End Sub

#End Region

#Region "Attachments"

    Private Sub gsAtt_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles AttachmentSplitter.DragDelta

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        gCenterPanelWPF.RowDefinitions(1).MinHeight = 120
        ' Keeps the attachment row between 120 and the page height less 158, so on a 700-pixel
        ' page the row can grow to 542 pixels.
        gCenterPanelWPF.RowDefinitions(1).MaxHeight = Me.ActualHeight - 158

    End Sub

    Private Sub CaseDiaryPage_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        If Me.ActualHeight <> 0 Then
            ' The limits are reapplied on resize only while the splitter is shown, and not while
            ' the page has zero height during layout.
            If AttachmentSplitter.Visibility <> Visibility.Collapsed Then
                gCenterPanelWPF.RowDefinitions(1).MinHeight = 120
                gCenterPanelWPF.RowDefinitions(1).MaxHeight = Me.ActualHeight - 158
            End If
        End If

    End Sub

#End Region

#Region "Pusher"
    ''' <summary>
    ''' Shows, next to the date picker, a count returned by the "GetTaskPushDate" statement for the
    ''' focused action and the chosen date.
    ''' </summary>
    Private Sub PushToDate_EditValueChanged(sender As Object, e As EventArgs) Handles PushToDate.EditValueChanged

#If CODE_VERSION <> "MOCK" Then
        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^
#End If

        Try


            ' Without a focused action there is nothing to count, so the label keeps its old text.
            If grdDiary58.GetFocusedRowCellValue("ACTIONID") Is Nothing Then Exit Sub


            ' Clearing the date also clears the count.
            If Not PushToDate.EditValue.HasValue Then
                lblActionCount.Content = ""
                Exit Sub
            End If

            ' OleDb binds parameters by position, so this order must match the statement; @Status
            ' is always 1 and @Result receives the text.
            Dim loOleDBParam As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@ActionID", grdDiary58.GetFocusedRowCellValue("ACTIONID")),
                                                          New OleDb.OleDbParameter("@Date", PushToDate.EditValue),
                                                          New OleDb.OleDbParameter("@Status", 1),
                                                          New OleDb.OleDbParameter("@Result", "")}

            ' A variable-length output parameter needs a size before execution; results longer
            ' than 50 characters are cut off.
            loOleDBParam(3).Size = 50
            loOleDBParam(3).Direction = ParameterDirection.Output

            moKHD.ExecuteNonQuery(GetSQLStatement("GetTaskPushDate"), loOleDBParam, True)

            ' The output value is shown in brackets, so a result of 4 displays as "(4)".
            lblActionCount.Content = "(" & loOleDBParam(3).Value.ToString & ")"

        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    Private Sub btnRetiredFieldNotificationIgnore_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnRetiredFieldNotificationOk_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub bAttachmentLogRegisteredPost_Click(sender As Object, e As RoutedEventArgs) Handles bAttachmentLogRegisteredPost.Click

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        If dxgAttachments.SelectedItems IsNot Nothing _
        AndAlso dxgAttachments.SelectedItems.Count = 1 Then
            ' Zero means "no reference" and stops the registration below.
            Dim lnTrackReference As Integer = 0
            Try
                ' The value comes from the focused row; a DBNull or non-numeric cell makes the
                ' conversion throw, which is swallowed and leaves 0.
                lnTrackReference = dxgAttachments.GetFocusedRowCellValue("TRACKREFERENCE")
            Catch
            End Try

            If lnTrackReference <> 0 Then
                RegisteredPostType.RegisterTrackReference(lnTrackReference, Window.GetWindow(Me))
            End If
        End If

    End Sub


    ''' <summary>
    ''' This keeps trying on every tick until the grid view has focus or mnRefocusCounter runs out,
    ''' then stops itself. It only moves focus when exactly one row is selected.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As EventArgs) Handles mdtRefocusTimer.Tick

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        If Not mdtRefocusTimer Is Nothing Then

            ' The counter is decremented before the check, so a starting value of 3 gives at most
            ' two focus attempts before the timer stops.
            mnRefocusCounter -= 1
            If grdDiary58.View.IsFocused OrElse mnRefocusCounter <= 0 Then
                mdtRefocusTimer.Enabled = False
                mdtRefocusTimer.Stop()
                Exit Sub
            End If

            ' With more than one row selected there is no single row to focus, so this tick does
            ' nothing and the next tick checks again.
            If grdDiary58.SelectedItems.Count = 1 Then
                grdDiary58.View.Focus()
                ' The grid view is focused before the focused row is set, so keyboard navigation
                ' starts from the selected row.
                grdDiary58.View.FocusedRowHandle = grdDiary58.GetSelectedRowHandles()(0)
            End If

        End If

    End Sub

    Private Sub bDocumentText_Click(sender As Object, e As RoutedEventArgs) Handles bDocumentText.Click

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        If mdtDoDocumentTextClick IsNot Nothing Then
            ' Any pending timer is stopped and dropped first, so rapid clicks leave a single
            ' pending Tick instead of several.
            mdtDoDocumentTextClick.Stop()
            mdtDoDocumentTextClick.Enabled = False
            mdtDoDocumentTextClick = Nothing
        End If
        ' The document-text work runs on this timer's Tick 100 ms later, once the click has
        ' finished.
        mdtDoDocumentTextClick = New System.Windows.Forms.Timer
        mdtDoDocumentTextClick.Interval = 100
        mdtDoDocumentTextClick.Start()
    End Sub

#Region " Some Action Word Document Controls "

    Private Sub bOpenAttachment_Click(sender As Object, e As RoutedEventArgs) Handles bOpenAttachment.Click

        '^ logging
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        '^

        If mdtDoAttDoubleClick IsNot Nothing Then
            ' Same restart pattern as the document-text button: one pending open request at a
            ' time.
            mdtDoAttDoubleClick.Stop()
            mdtDoAttDoubleClick.Enabled = False
            mdtDoAttDoubleClick = Nothing
        End If

        mdtDoAttDoubleClick = New System.Windows.Forms.Timer
        mdtDoAttDoubleClick.Interval = 100
        mdtDoAttDoubleClick.Start()

    End Sub

#End Region


    ''' <summary>
    ''' Requests a background reload of the diary and, in most states, records nActionID so
    ''' moTDP_Finished can select it afterwards.
    ''' </summary>
    Public Sub FetchAndSelectAction(ByVal nActionID As Integer)

        ' Other timers are killed so an older deferred action cannot run between this request and
        ' the fetch.
        KillMyTimers(True)
        dtFetchAction = New System.Windows.Forms.Timer()
        dtFetchAction.Interval = 50
        dtFetchAction.Enabled = True

        ' The ID is recorded unless the pending state is exactly None with ID -2; after
        ' moTDP_Finished resets the state to SelectID and -1, the next call does record its ID.
        If mnAfterFetchAction <> AfterFetchAction.None OrElse mnAfterFetchActionID <> -2 Then
            mnAfterFetchAction = AfterFetchAction.SelectID
            mnAfterFetchActionID = nActionID
        End If

    End Sub

    ''' <summary>
    ''' One-shot tick: the timer is stopped and released before the fetch, so it never fires twice
    ''' for one request.
    ''' </summary>
    Private Sub dtFetchAction_Tick(sender As Object, e As EventArgs) Handles dtFetchAction.Tick

        If dtFetchAction IsNot Nothing Then
            dtFetchAction.Stop()
            dtFetchAction = Nothing
        End If

        ' The threaded retrieval raises the moTDP events handled below when its parts complete.
        FetchDiaryAction(CaseDiaryRetrievalMode.ThreadedForPage)

    End Sub

    Private Sub moTDP_ActionsFinished()

        ' get the action types from the thread...
        moDiaryItems = moTDP.moDiaryItems

        ' The selection handler is detached while the grid is rebound, so swapping the items and
        ' UnselectAll do not act as a user selection.
        RemoveHandler Me.grdDiary58.SelectedItemChanged, AddressOf grdDiary58_SelectedItemChanged

        ' Failures while hiding the wait panel or rebinding are swallowed, so the handler is still
        ' reattached below.
        Try
            Me.gWait.Visibility = Visibility.Collapsed
            moDiaryItemsSource.ItemsSource = moTDP.moDiaryItems
        Catch
        End Try


        grdDiary58.UnselectAll()

        AddHandler Me.grdDiary58.SelectedItemChanged, AddressOf grdDiary58_SelectedItemChanged

        ' Keeps the page's search box in step with the text in the grid's search control.
        Me.tbSearch.Text = grdDiary58_Search.txtSearch.Text

        If mbScrollToTop Then


            ' The flag is cleared first, so the scroll-to-top runs only once per request.
            mbScrollToTop = False
            ' Only a List(Of CaseDiaryItem) source is handled, because the first item is read from
            ' it directly.
            If Not grdDiary58 Is Nothing _
            AndAlso Not grdDiary58.ItemsSource Is Nothing _
            AndAlso TypeOf grdDiary58.ItemsSource Is List(Of CaseDiaryItem) Then

                Dim loItemsSource As List(Of CaseDiaryItem) = TryCast(grdDiary58.ItemsSource, List(Of CaseDiaryItem))

                If loItemsSource.Count > 0 Then
                    grdDiary58.SelectedItem = loItemsSource(0)
                End If

                ' Focus, focused row and top row are each set in their own Try, so a failure in
                ' one does not skip the others.
                Try
                    grdDiary58.View.Focus()
                Catch ex As Exception

                End Try

                Try
                    grdDiary58.View.FocusedRowHandle = 0
                Catch ex As Exception

                End Try

                Try
                    grdDiary58.View.TopRowIndex = 0
                Catch ex As Exception

                End Try

                loItemsSource = Nothing
            End If
        End If

    End Sub

    Private Sub moTDP_ActionTypesFinished()

        ' get the action types from the thread...

        RemoveHandler lkActionTypes.EditValueChanged, AddressOf lkActionTypes_EditValueChanged
        ' EditValueChanged is detached while the list is replaced, so rebinding the lookup does
        ' not run lkActionTypes_EditValueChanged.
        lkActionTypes.ItemsSource = moTDP.moDSListOfActionTypes
        AddHandler lkActionTypes.EditValueChanged, AddressOf lkActionTypes_EditValueChanged

    End Sub

    ''' <summary>
    ''' Restarts the appointment timer, replacing any pending one; the "donotlaunch" Tag is set on
    ''' each new timer instance.
    ''' </summary>
    Public Sub LaunchAppt()

        If mdtDoApptOut IsNot Nothing Then
            mdtDoApptOut.Stop()
            mdtDoApptOut = Nothing

        End If
        mdtDoApptOut = New System.Windows.Forms.Timer
        mdtDoApptOut.Tag = "donotlaunch"
        mdtDoApptOut.Interval = 100
        mdtDoApptOut.Start()

    End Sub

    Private Sub moTDP_Finished()

        ' Local copies of the pending selection; the fields are reset further down before these
        ' are acted on.
        Dim mnAfterFetchActionValue As AfterFetchAction
        Dim mnAfterFetchActionIDValue As Integer
        Dim mnAfterFetchTrackReferenceValue As Integer
        Dim mbNewMatterPreselected As Boolean = False

        ' After a new matter is chosen, the selection comes from the retrieval itself and the
        ' stored fields are ignored.
        If moTDP.RetrievalMode = CaseDiaryRetrievalMode.NewMatterSelected Then

            ' A preselected item ID is used when one was given; otherwise -2 asks for the current
            ' action or current row, and the track reference stays 0.
            If moTDP.NewMatterPreselectedItem <> 0 Then
                mnAfterFetchActionValue = AfterFetchAction.SelectID
                mnAfterFetchActionIDValue = moTDP.NewMatterPreselectedItem
                mbNewMatterPreselected = True
            Else
                mnAfterFetchActionValue = AfterFetchAction.SelectID
                mnAfterFetchActionIDValue = -2
                mbNewMatterPreselected = True
            End If

        ElseIf moTDP.RetrievalMode = CaseDiaryRetrievalMode.NewItemCreated Then

            ' After a new item is created, the original action is selected and the method ends
            ' early, skipping the search refresh, pending-selection handling and action-type check
            ' below.
            Call SelectDiaryItem(moTDP.TaskAddActionOriginalActionID)

            ' Only an item made from a new appointment restarts the appointment timer, in the same
            ' way as LaunchAppt.
            If moTDP.TaskAddActionFromAction = "CaseDiaryNewAppointment" Then

                If mdtDoApptOut IsNot Nothing Then
                    mdtDoApptOut.Stop()
                    mdtDoApptOut = Nothing

                End If
                mdtDoApptOut = New System.Windows.Forms.Timer
                mdtDoApptOut.Tag = "donotlaunch"
                mdtDoApptOut.Interval = 100
                mdtDoApptOut.Start()
            End If

            ' Each handler is removed in its own Try so that one failure does not leave the rest
            ' attached to the disposed object.
            Try
                RemoveHandler moTDP.ActionsFinished, AddressOf moTDP_ActionsFinished
            Catch ex As Exception
            End Try
            Try
                RemoveHandler moTDP.ActionTypesFinished, AddressOf moTDP_ActionTypesFinished
            Catch ex As Exception
            End Try
            Try
                RemoveHandler moTDP.Finished, AddressOf moTDP_Finished
            Catch ex As Exception
            End Try
            Try
                RemoveHandler moTDP.NotificationFinished, AddressOf moTDP_NotificationFinished
            Catch ex As Exception
            End Try
            Try
                RemoveHandler moTDP.WorkTypeFinished, AddressOf moTDP_WorkTypeFinished
            Catch ex As Exception
            End Try
            Try
                moTDP.Dispose()
            Catch ex As Exception
            End Try

            ' Clearing the reference leaves moTDP as Nothing once this retrieval has finished.
            moTDP = Nothing

            Exit Sub
        End If

        Try
            RemoveHandler moTDP.ActionsFinished, AddressOf moTDP_ActionsFinished
        Catch ex As Exception
        End Try
        Try
            RemoveHandler moTDP.ActionTypesFinished, AddressOf moTDP_ActionTypesFinished
        Catch ex As Exception
        End Try
        Try
            RemoveHandler moTDP.Finished, AddressOf moTDP_Finished
        Catch ex As Exception
        End Try
        Try
            RemoveHandler moTDP.NotificationFinished, AddressOf moTDP_NotificationFinished
        Catch ex As Exception
        End Try
        Try
            RemoveHandler moTDP.WorkTypeFinished, AddressOf moTDP_WorkTypeFinished
        Catch ex As Exception
        End Try
        Try
            moTDP.Dispose()
        Catch ex As Exception
        End Try

        moTDP = Nothing

        ' When a search is active and no rows show, the search string is cleared and set again so
        ' the filter is reapplied to the newly loaded rows.
        If Me.grdDiary58.VisibleRowCount = 0 Then
            If grdDiary58.View.SearchString <> "" Then
                ' re-search if required to...
                Dim lsSearchText As String = String.Empty
                lsSearchText = grdDiary58.View.SearchString
                grdDiary58.View.SearchString = ""
                grdDiary58.View.SearchString = lsSearchText
            End If
        End If

        ' Outside the new-matter case, the pending selection recorded by FetchAndSelectAction or
        ' elsewhere is taken from the fields.
        If Not mbNewMatterPreselected Then
            mnAfterFetchActionValue = Me.mnAfterFetchAction
            mnAfterFetchActionIDValue = Me.mnAfterFetchActionID
            mnAfterFetchTrackReferenceValue = Me.mnAfterFetchTrackReference
        End If

        ' Resetting the fields here consumes the pending request, so a later fetch does not repeat
        ' this selection.
        Me.mnAfterFetchAction = AfterFetchAction.SelectID
        Me.mnAfterFetchActionID = -1
        Me.mnAfterFetchTrackReference = -1

        ' Only the None value has a branch; any other value makes no selection here.
        Select Case mnAfterFetchActionValue

            Case AfterFetchAction.None

                ' -1 clears the grid's focused row, -2 re-selects the current action or row, and
                ' any other value selects that action ID.
                If mnAfterFetchActionIDValue = -1 Then
                    Me.grdDiary58.View.FocusedRowHandle = -1
                Else
                    If mnAfterFetchActionIDValue = -2 Then

                        mnAfterFetchActionIDValue = 0
                        Dim mbFound As Boolean = False

                        ' The main window's current action is preferred when its ActionID text is
                        ' not empty; the text is converted to a 64-bit number.
                        If oMainWindow.moCurrentAction IsNot Nothing Then
                            If Not String.IsNullOrEmpty(oMainWindow.moCurrentAction.ActionID) Then
                                Call SelectDiaryItem(Convert.ToInt64(oMainWindow.moCurrentAction.ActionID))
                                mbFound = True
                            End If
                        End If
                        ' Otherwise the row that is still focused after the reload is selected
                        ' again.
                        If Not mbFound Then
                            Dim loCurrentDiary As CaseDiaryItem = Nothing

                            If Not grdDiary58.GetFocusedRow() Is Nothing Then
                                Try
                                    loCurrentDiary = TryCast(grdDiary58.GetFocusedRow(), CaseDiaryItem)
                                Catch

                                End Try

                                If Not loCurrentDiary Is Nothing Then
                                    SelectDiaryItem(loCurrentDiary.ACTIONID)
                                End If
                            End If
                        End If
                    Else
                        Call SelectDiaryItem(mnAfterFetchActionIDValue)

                        ' A positive track reference also selects that attachment within the
                        ' chosen action.
                        If mnAfterFetchTrackReferenceValue > 0 Then
                            Call SelectDiaryAttachment(mnAfterFetchTrackReferenceValue)
                        End If
                    End If
                End If
        End Select

        ' Restores the normal cursor for the whole application.
        Mouse.OverrideCursor = Nothing

        ' Refreshes when the action-type lookup has no source, is not bound to a DataTable, or the
        ' table has no Rows collection.
        If Not lkActionTypes Is Nothing Then
            If lkActionTypes.ItemsSource Is Nothing Then
                RefreshClick()
            Else
                If Not TypeOf lkActionTypes.ItemsSource Is DataTable Then
                    RefreshClick()
                Else
                    If CType(lkActionTypes.ItemsSource, DataTable).Rows Is Nothing Then
                        RefreshClick()
                    Else
                        If CType(lkActionTypes.ItemsSource, DataTable).Rows.Count = 0 Then
                            Dim loDataTableForRowCount As DataTable = Nothing

                            ' For an empty lookup, the static action types for the current handler
                            ' and matter are read only to see whether any exist.
                            Try
                                loDataTableForRowCount = StaticData.ActionTypes(CurrentUser.msCurrentHandler, oMainWindow.moCurrentMatter.MatterCode)
                            Catch
                                ' If that read throws, for example with no current matter, the
                                ' method ends without refreshing.
                                Exit Sub
                            End Try

                            ' The table is only needed for its row count, so it is disposed on
                            ' every branch.
                            If Not loDataTableForRowCount Is Nothing Then
                                If loDataTableForRowCount.Rows Is Nothing Then
                                    Try
                                        loDataTableForRowCount.Dispose()
                                    Catch

                                    End Try
                                ElseIf loDataTableForRowCount.Rows.Count = 0 Then
                                    Try
                                        loDataTableForRowCount.Dispose()
                                    Catch

                                    End Try
                                Else
                                    Try
                                        loDataTableForRowCount.Dispose()
                                    Catch

                                    End Try

                                    ' Refreshes only when the static list has rows that the lookup
                                    ' lacks; when both are empty, no refresh is made.
                                    RefreshClick()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub


End Class
