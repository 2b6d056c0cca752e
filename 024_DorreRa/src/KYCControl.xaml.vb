' Drives a client tab's grids and preview panes. Selecting a diary entry in gcActivityGrid or
' gcDiaryRecord uses the focused row's ActionId to fetch its attachments. The first attachment
' goes to pvPreview or pvaPreview. With no attachments, the entry's text is written to a file and
' previewed instead. A PDF load starts a shared timer that pulls keyboard focus back to the grid
' of the selected tab. The other handlers maintain extra case details and other contacts, and
' reload their grids when an edit or delete goes through.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports System.Windows
Imports System.Windows.Input
Imports KHPreviewControl

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Set to 0 by each of the three preview loaders before their attachment lookup.
    ''' </summary>
    Private nPreviewRow As Integer
    ''' <summary>
    ''' Attachment rows for the focused gcActivityGrid entry. Both the selection handler and the
    ''' dtAttachmentLoad tick overwrite it, and only Rows(0) is ever previewed.
    ''' </summary>
    Private dtPreviewAttachment As DataTable
    ''' <summary>
    ''' Ticks left before the refocus timer gives up. It is set to 20 with a 500 ms interval, so the
    ''' 20th tick, at about 10 seconds, stops the timer. That leaves at most 19 refocus attempts.
    ''' </summary>
    Private mnRefocusCounter As Integer
    ''' <summary>
    ''' WithEvents lets the Handles clause on mdtRefocusTimer_Tick follow each new Timer assigned to
    ''' this field. Both grids share it, so starting it from one grid replaces a timer started by
    ''' the other.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Previews the focused diary entry of gcActivityGrid in pvPreview. It uses the first
    ''' attachment when one exists and the folder check passes; otherwise it uses the entry's text
    ''' field.
    ''' </summary>
    Private Sub gcActivityGrid_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles gcActivityGrid.SelectedItemChanged
        Try
            Dim xx = gcActivityGrid.SelectedItems
            ' With no focused row there is no ActionId to look up, so the preview is left
            ' unchanged.
            If (gcActivityGrid.GetFocusedRow() Is Nothing) Then
                Return
            End If

            Dim wantedRow As System.Data.DataRowView = gcActivityGrid.SelectedItems(0)

            If (gcActivityGrid.SelectedItems.Count = 0) Then
                Return
            End If

            nPreviewRow = 0

            ' The ActionId comes from the focused row, not from SelectedItems. With several rows
            ' selected, the focused one decides what is previewed.
            Dim detailParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DIARYID", gcActivityGrid.GetFocusedRowCellValue("ActionId"))}
            dtPreviewAttachment = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), detailParams)

            ' Both conditions are needed for the attachment path. If SCWPFolderExists is False,
            ' the code falls through to the text description even when attachments exist.
            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                ' Attachments previewed from this handler use the KHUndertaking subfolder. The
                ' text path below and the timer-driven loader use KHTasksMain.
                pvPreview.PreviewTempSubfolder = "KHUndertaking"
                ' The type is trimmed and upper-cased first, so "pdf " also matches. The viewer
                ' stays disabled during PreviewFile and is enabled again below, after the refocus
                ' timer has started.
                If dtPreviewAttachment.Rows(0)("TYPE").ToString().Trim().ToUpper() = "PDF" Then pvPreview.IsEnabled = False

                ' A TRACKREFERENCE of 0 skips the access log entry. Any other value is logged as a
                ' "Preview" access before the file is shown.
                If dtPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                    ' log access
                    DocumentListItem.LogAccess(dtPreviewAttachment.Rows(0)("TRACKREFERENCE"), "Preview")
                End If
                Dim sImDocId = dtPreviewAttachment.Rows(0)("IMDOCID").ToString().Trim()

                ' Arguments are document name, file path, upper-cased type, IMDOCID and track
                ' reference, all read from the first attachment row.
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(0)("DOCUMENT").ToString().Trim(), dtPreviewAttachment.Rows(0)("FILEPATH").ToString().Trim(),
                                               dtPreviewAttachment.Rows(0)("TYPE").ToString().Trim().ToUpper(), sImDocId, dtPreviewAttachment.Rows(0)("TRACKREFERENCE"))

                ' IsEnabled is False here only when the PDF branch above disabled it, or the
                ' viewer was already disabled. In that case the refocus cycle starts with 20 ticks
                ' at 500 ms.
                If pvPreview.IsEnabled = False Then
                    mnRefocusCounter = 20
                    ' Disposing the old timer first means only one refocus timer ticks at a time.
                    ' Assigning the new one rebinds the Tick handler through WithEvents.
                    If Me.mdtRefocusTimer IsNot Nothing Then Me.mdtRefocusTimer.Dispose()
                    Me.mdtRefocusTimer = New Windows.Forms.Timer
                    Me.mdtRefocusTimer.Interval = 500
                    Me.mdtRefocusTimer.Enabled = True
                    Me.mdtRefocusTimer.Start()
                    pvPreview.IsEnabled = True
                End If
            Else

                ' Text path. It runs when there are no attachment rows or when SCWPFolderExists is
                ' False.
                Dim dtDesc As New DataTable
                Dim detailDescParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DairyId", gcActivityGrid.GetFocusedRowCellValue("ActionId"))}
                dtDesc = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), detailDescParams)
                ' If the text query returns Nothing, the handler returns and leaves the current
                ' preview and buttons as they were.
                If dtDesc Is Nothing Then Return

                If dtDesc.Rows.Count > 0 Then
                    Dim sFilePath = ""
                    ' If the text file cannot be created, a message is shown and sFilePath stays
                    ' "". The preview is then cleared below instead of showing stale content.
                    Try
                        sFilePath = pvPreview.CreatePreviewFileForText(Convert.ToString(dtDesc.Rows(0)("Txt")))
                    Catch ex As Exception
                        Dim sKYButtons As New List(Of String)
                        sKYButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), "Please run as administrator", ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, sKYButtons)
                    End Try


                    If sFilePath = "" Then
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.Clear()
                    Else
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        ' The preview type comes from the created file's path through
                        ' Get3CharFileType, and the track reference passed is 0.
                        pvPreview.PreviewFile("Description", sFilePath, Get3CharFileType(sFilePath), "", 0)
                    End If

                    ' Next/Previous stay visible whenever a text row exists, even when the file
                    ' could not be created. They are collapsed only when the query returns no
                    ' rows.
                    pvPreview.NextButtonVisibility = Visibility.Visible
                    pvPreview.PreviousButtonVisibility = Visibility.Visible
                Else
                    pvPreview.PreviewTempSubfolder = "KHTasksMain"
                    pvPreview.Clear()
                    pvPreview.NextButtonVisibility = Visibility.Collapsed
                    pvPreview.PreviousButtonVisibility = Visibility.Collapsed

                End If

            End If

        Catch ex As Exception
            ' Any failure is logged and swallowed, so the grid selection still changes even when
            ' the preview did not update.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Kept separate from dtPreviewAttachment so that the activity tab's pane and the client-record
    ''' pane do not overwrite each other's rows.
    ''' </summary>
    Private dtActivityTabPreviewAttachment As DataTable
    ''' <summary>
    ''' KillMyTimers runs first, so one start of dtAttachmentLoad gives one load. The lookup matches
    ''' the selection handler, with two differences: attachments use the KHTasksMain subfolder,
    ''' and PDFs get no disable-and-refocus step.
    ''' </summary>
    Private Sub dtAttachmentLoadn_Tick(sender As Object, e As System.EventArgs) Handles dtAttachmentLoad.Tick
        KillMyTimers(True)
        Try

            ' This loader needs only a focused ActionId value. It does not check SelectedItems,
            ' unlike the two selection handlers.
            If gcActivityGrid.GetFocusedRowCellValue("ActionId") Is Nothing Then Return
            nPreviewRow = 0


            Dim detailParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DIARYID", gcActivityGrid.GetFocusedRowCellValue("ActionId"))}
            ' Writes the same dtPreviewAttachment as the gcActivityGrid selection handler, so
            ' whichever runs last decides its contents.
            dtPreviewAttachment = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), detailParams)

            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"

                If dtPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                    ' log access
                    DocumentListItem.LogAccess(dtPreviewAttachment.Rows(0)("TRACKREFERENCE"), "Preview")
                End If
                Dim sImDocId = dtPreviewAttachment.Rows(0)("IMDOCID").ToString().Trim()

                pvPreview.PreviewFile(dtPreviewAttachment.Rows(0)("DOCUMENT").ToString().Trim(), dtPreviewAttachment.Rows(0)("FILEPATH").ToString().Trim(),
                                               dtPreviewAttachment.Rows(0)("TYPE").ToString().Trim().ToUpper(), sImDocId, dtPreviewAttachment.Rows(0)("TRACKREFERENCE"))

            Else

                Dim dtDesc As New DataTable
                Dim detailDescParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DairyId", gcActivityGrid.GetFocusedRowCellValue("ActionId"))}
                dtDesc = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), detailDescParams)
                If dtDesc Is Nothing Then Return

                If dtDesc.Rows.Count > 0 Then
                    Dim sFilePath = ""
                    Try
                        sFilePath = pvPreview.CreatePreviewFileForText(Convert.ToString(dtDesc.Rows(0)("Txt")))
                    Catch ex As Exception
                        Dim sKYButtons As New List(Of String)
                        sKYButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), "Please run as administrator", ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, sKYButtons)
                    End Try


                    If sFilePath = "" Then
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.Clear()
                    Else
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.PreviewFile("Description", sFilePath, Get3CharFileType(sFilePath), "", 0)
                    End If

                    pvPreview.NextButtonVisibility = Visibility.Visible
                    pvPreview.PreviousButtonVisibility = Visibility.Visible
                Else
                    pvPreview.PreviewTempSubfolder = "KHTasksMain"
                    pvPreview.Clear()
                    pvPreview.NextButtonVisibility = Visibility.Collapsed
                    pvPreview.PreviousButtonVisibility = Visibility.Collapsed

                End If

            End If
        Catch ex As Exception
            ' Errors are logged only; no message reaches the user from this tick.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on the grid of the selected tab. It stops itself once that grid's view has focus,
    ''' or after mnRefocusCounter ticks. Until then, each tick refocuses the view only when exactly one row is selected, and sets the
    ''' focused row to that selected row so focus does not land on another row. If neither tab is
    ''' selected, the tick does nothing but count.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As EventArgs) Handles mdtRefocusTimer.Tick
        ' The counter drops before anything else, so the limit also ends the timer on a tick where
        ' no tab is selected.
        mnRefocusCounter -= 1
        If mnRefocusCounter <= 0 AndAlso Me.mdtRefocusTimer IsNot Nothing Then
            Me.mdtRefocusTimer.Enabled = False
            Me.mdtRefocusTimer.Stop()
            Return
        End If
        ' The choice between grids is made at tick time. A PDF opened on one tab therefore
        ' refocuses whichever tab is selected when each tick fires.
        If Me.tbClientRecord.IsSelected = True Then
            If Me.mdtRefocusTimer IsNot Nothing Then
                If Me.gcActivityGrid.View.IsFocused = True Then
                    Me.mdtRefocusTimer.Enabled = False
                    Me.mdtRefocusTimer.Stop()
                    Return
                End If

                ' With zero or several selected rows, the tick does not touch focus but keeps
                ' counting down.
                If gcActivityGrid.SelectedItems.Count = 1 Then
                    Me.gcActivityGrid.View.Focus()
                    ' Focus() alone can leave the focused row elsewhere. Setting FocusedRowHandle
                    ' to the first selected handle keeps the focused and selected rows together.
                    Me.gcActivityGrid.View.FocusedRowHandle = gcActivityGrid.GetSelectedRowHandles(0)
                End If
            End If
        ElseIf Me.tbActivity.IsSelected Then
            If Me.mdtRefocusTimer IsNot Nothing Then
                If Me.gcDiaryRecord.View.IsFocused = True Then
                    Me.mdtRefocusTimer.Enabled = False
                    Me.mdtRefocusTimer.Stop()
                    Return
                End If

                If gcDiaryRecord.SelectedItems.Count = 1 Then
                    Me.gcDiaryRecord.View.Focus()
                    Me.gcDiaryRecord.View.FocusedRowHandle = gcDiaryRecord.GetSelectedRowHandles(0)
                End If
            End If
        End If
    End Sub

    Private Sub gcDiaryRecord_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gcDiaryRecord.MouseEnter
        ' Runs every time the pointer enters the grid, not only when the selection changes.
        ActivityTabHidePreviewToggle()
    End Sub

    ''' <summary>
    ''' Same lookup as the gcActivityGrid handler, but it uses pvaPreview and
    ''' dtActivityTabPreviewAttachment. It shares the refocus timer and counter with that handler.
    ''' </summary>
    Private Sub gcDiaryRecord_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles gcDiaryRecord.SelectedItemChanged
        Try
            Dim xx = gcDiaryRecord.SelectedItems
            If (gcDiaryRecord.GetFocusedRow() Is Nothing) Then
                Return
            End If

            Dim wantedRow As System.Data.DataRowView = gcDiaryRecord.SelectedItems(0)

            If (gcDiaryRecord.SelectedItems.Count = 0) Then
                Return
            End If

            nPreviewRow = 0


            Dim detailParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DIARYID", gcDiaryRecord.GetFocusedRowCellValue("ActionId"))}
            dtActivityTabPreviewAttachment = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), detailParams)

            ' As on the other tab, attachments need SCWPFolderExists; otherwise the text
            ' description is shown even when attachments exist.
            If dtActivityTabPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvaPreview.PreviewTempSubfolder = "KHUndertaking"
                If dtActivityTabPreviewAttachment.Rows(0)("TYPE").ToString().Trim().ToUpper() = "PDF" Then pvaPreview.IsEnabled = False

                If dtActivityTabPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                    ' log access
                    DocumentListItem.LogAccess(dtActivityTabPreviewAttachment.Rows(0)("TRACKREFERENCE"), "Preview")
                End If
                Dim sImDocId = dtActivityTabPreviewAttachment.Rows(0)("IMDOCID").ToString().Trim()

                pvaPreview.PreviewFile(dtActivityTabPreviewAttachment.Rows(0)("DOCUMENT").ToString().Trim(), dtActivityTabPreviewAttachment.Rows(0)("FILEPATH").ToString().Trim(),
                                               dtActivityTabPreviewAttachment.Rows(0)("TYPE").ToString().Trim().ToUpper(), sImDocId, dtActivityTabPreviewAttachment.Rows(0)("TRACKREFERENCE"))

                ' A PDF here restarts the shared refocus timer, discarding any cycle started from
                ' gcActivityGrid.
                If pvaPreview.IsEnabled = False Then
                    mnRefocusCounter = 20
                    If Me.mdtRefocusTimer IsNot Nothing Then Me.mdtRefocusTimer.Dispose()
                    Me.mdtRefocusTimer = New Windows.Forms.Timer
                    Me.mdtRefocusTimer.Interval = 500
                    Me.mdtRefocusTimer.Enabled = True
                    Me.mdtRefocusTimer.Start()
                    pvaPreview.IsEnabled = True
                End If
            Else

                Dim dtDesc As New DataTable
                Dim detailDescParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@DairyId", gcDiaryRecord.GetFocusedRowCellValue("ActionId"))}
                dtDesc = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), detailDescParams)
                If dtDesc Is Nothing Then Return

                If dtDesc.Rows.Count > 0 Then
                    Dim sFilePath = ""
                    Try
                        sFilePath = pvaPreview.CreatePreviewFileForText(Convert.ToString(dtDesc.Rows(0)("Txt")))
                    Catch ex As Exception
                        Dim sKYButtons As New List(Of String)
                        sKYButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), "Please run as administrator", ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, sKYButtons)
                    End Try

                    If sFilePath = "" Then
                        pvaPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvaPreview.Clear()
                    Else
                        pvaPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvaPreview.PreviewFile("Description", sFilePath, Get3CharFileType(sFilePath), "", 0)
                    End If

                    pvaPreview.NextButtonVisibility = Visibility.Visible
                    pvaPreview.PreviousButtonVisibility = Visibility.Visible
                Else
                    pvaPreview.PreviewTempSubfolder = "KHTasksMain"
                    pvaPreview.Clear()
                    pvaPreview.NextButtonVisibility = Visibility.Collapsed
                    pvaPreview.PreviousButtonVisibility = Visibility.Collapsed
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gcDiaryRecordView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gcDiaryRecordView.RowDoubleClick
        Try
            If gcDiaryRecord.SelectedItems Is Nothing Then Return

            ' The focused handle is stored before the single-selection check, so a double-click
            ' with several rows selected still updates gcDiaryRecordSelectedIndex.
            gcDiaryRecordSelectedIndex = gcDiaryRecord.View.FocusedRowHandle

            ' ActionChange runs only when exactly one row is selected, and it is passed that row's
            ' ActionId.
            If gcDiaryRecord.SelectedItems.Count <> 1 Then Return
            Dim nID = gcDiaryRecord.GetFocusedRowCellValue("ActionId")
            ActionChange(nID)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gcDiaryRecord_Search_PreSearch() Handles gcDiaryRecord_Search.PreSearch
        ' StopGrabbing runs before each search of gcDiaryRecord begins.
        StopGrabbing()
    End Sub

    Private Sub binsert_Click(sender As Object, e As RoutedEventArgs) Handles binsert.Click
        OtherCaseAdd()
    End Sub


    Private Sub bChange_Click(sender As Object, e As RoutedEventArgs) Handles bChange.Click
        EditOtherCaseDetails()
        ' FIELDNAME is read after the edit but before PageLoadData. The reload replaces the rows,
        ' and the saved trimmed name is then used to select the same detail again.
        If gvOtherCaseDetails.SelectedItems.Count <> 0 Then
            Dim sFIELDNAME As String = gvOtherCaseDetails.SelectedItems(0).Item("FIELDNAME").ToString
            PageLoadData()
            SelectOtherCaseDetails(sFIELDNAME.Trim)
            sFIELDNAME = Nothing
        Else
            PageLoadData()

        End If
    End Sub

    ''' <summary>
    ''' Deletes one extra case detail after confirmation. With no selection it falls back to the
    ''' first row of the grid's DataTable. If that table is empty, Rows(0) throws, the Catch logs
    ''' and reports it, and nothing is deleted.
    ''' </summary>
    Private Sub bDelete_Click(sender As Object, e As RoutedEventArgs) Handles bDelete.Click
        Try
            Dim sResult As Integer = 0
            Dim sFILEPREFIX As String
            Dim sFIELDNAME As String
            Dim sUDFCategory As String
            ' With no selection, the code focuses handle 0 and takes its values from the first
            ' DataTable row instead of a DataRowView.
            If gvOtherCaseDetails.SelectedItems.Count = 0 Then
                gvOtherCaseDetails.View.FocusedRowHandle = 0
                ' If ItemsSource is not a DataTable, TryCast gives Nothing. The next line then
                ' throws, and the Catch below reports it.
                Dim datasource As DataTable = TryCast(gvOtherCaseDetails.ItemsSource, DataTable)
                sFILEPREFIX = datasource.Rows(0).Item("FILEPREFIX").ToString
                sFIELDNAME = datasource.Rows(0).Item("FIELDNAME").ToString
                sUDFCategory = datasource.Rows(0).Item("UDFCategory").ToString
            Else
                Dim xx = gvOtherCaseDetails.SelectedItems
                Dim selectedrow As DataRowView = TryCast(gvOtherCaseDetails.SelectedItems(0), DataRowView)
                sFILEPREFIX = selectedrow.Item("FILEPREFIX").ToString
                sFIELDNAME = selectedrow.Item("FIELDNAME").ToString
                sUDFCategory = selectedrow.Item("UDFCategory").ToString
            End If


            Dim lsStr As New List(Of String)
            lsStr.Add(KHSkin.GetResourceString("OkButton"))
            lsStr.Add(KHSkin.GetResourceString("CancelButton"))
            Dim nRes = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", sFIELDNAME), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, lsStr)
            ' Deletion runs only when ShowMessage returns 1. Any other result just clears the
            ' locals.
            If nRes = 1 Then


                ' OutResult is the same object placed in LeadParams, so setting Direction and Size
                ' after building the array still affects the parameter that is sent. Its value is
                ' not read afterwards.
                Dim OutResult = New System.Data.OleDb.OleDbParameter("@Result", sResult)
                Dim LeadParams As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                                                                        New System.Data.OleDb.OleDbParameter("@FILEPREFIX", sFILEPREFIX),
                                                                        New System.Data.OleDb.OleDbParameter("@FIELDNAME", sFIELDNAME),
                                                                        OutResult}
                OutResult.Direction = ParameterDirection.Output
                OutResult.Size = 255


                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientOtherDetailsDelete"), LeadParams, True)
                ' Reloading after the delete refreshes the grid so the removed detail disappears.
                PageLoadData()
            End If

            lsStr = Nothing
            sResult = Nothing
            sFIELDNAME = Nothing
            sFILEPREFIX = Nothing

        Catch ex As Exception
            ' Errors are both logged and shown to the user, with the exception message in a
            ' warning dialog.
            Application.LogHandledError(ex)
            Dim lsErrButtons As New List(Of String)
            lsErrButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Warning, lsErrButtons)
        End Try
    End Sub


    Private Sub gvOtherCaseDetails_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles gvOtherCaseDetails.MouseDown
        ' Insert stays enabled in both branches. Change and Delete follow whether anything is
        ' selected at the moment of the mouse press.
        If gvOtherCaseDetails.SelectedItems.Count < 1 Then
            binsert.IsEnabled = True
            bChange.IsEnabled = False
            bDelete.IsEnabled = False
        Else
            binsert.IsEnabled = True
            bChange.IsEnabled = True
            bDelete.IsEnabled = True
        End If
    End Sub



    Private Sub bInsertClientContact_ItemClick(sender As Object, e As RoutedEventArgs) Handles bInsertClientContact.Click
        ' Same steps as btnInsertClientContact_Click. The contact list is reloaded only when the
        ' dialog returns True.
        Dim oWin As New MaintainContactOtherContactWindow(Globals.oMainWindow.moCurrentMatter.ClientCode)
        oWin.Owner = Window.GetWindow(Me)
        If oWin.ShowDialog Then
            FetchLatestOtherContactDetails()
        End If
    End Sub
    ''' <summary>
    ''' Only CLNUMCONTACT and the client code reach the dialog. If the dialog's constructor throws,
    ''' the error is logged and nothing opens. With a selection but no visible rows, the user is
    ''' asked to select a record; with no selection, nothing happens.
    ''' </summary>
    Sub ChangeClientContact()
        If gcOtherDetails.SelectedItems.Count > 0 Then
            ' With a selection but no visible rows, the user gets the SelectRecord warning. With
            ' no selection, the method does nothing.
            If gcOtherDetails.VisibleRowCount > 0 Then
                Dim xx = gcOtherDetails.SelectedItems
                Dim selectedrow As DataRowView = gcOtherDetails.SelectedItems(0)

                Dim Initials As String = selectedrow("Initials").ToString.Trim
                Dim FullName As String = selectedrow("FullName").ToString.Trim
                Dim HomePhone As String = selectedrow("HomePhone").ToString.Trim
                Dim WorkPhone As String = selectedrow("WorkPhone").ToString.Trim
                Dim Mobile As String = selectedrow("Mobile").ToString.Trim
                Dim FirstName As String = selectedrow("FirstName").ToString.Trim
                Dim Surname As String = selectedrow("Surname").ToString.Trim
                Dim Salutation As String = selectedrow("Salutation").ToString.Trim
                Dim PPSNumber As String = selectedrow("PPSNumber").ToString.Trim
                Dim Title As String = selectedrow("Title").ToString.Trim
                Dim Address As String = selectedrow("Address").ToString.Trim
                Dim EmailAddress As String = selectedrow("EmailAddress").ToString.Trim
                Dim DOB As String = selectedrow("DOB").ToString.Trim
                Dim MarriageDate As String = selectedrow("MarriageDate").ToString.Trim
                Dim Occupation As String = selectedrow("Occupation").ToString.Trim
                Dim DateofDeath As String = selectedrow("DateofDeath").ToString.Trim
                Dim MStatus As String = selectedrow("MStatus").ToString.Trim
                Dim FaxNumber As String = selectedrow("FaxNumber").ToString.Trim
                Dim PostalCode As String = selectedrow("PostalCode").ToString.Trim
                Dim County As String = selectedrow("County").ToString.Trim
                Dim CLNUMCONTACT As String = selectedrow("CLNUMCONTACT").ToString.Trim
                ' The focused handle is captured before the dialog opens. After the reload, that
                ' same handle is selected and focused again, so the result depends on which row
                ' holds that handle after the refresh.
                Dim nGridIndex As Integer = gcOtherDetails.View.FocusedRowHandle
                Dim oWin As MaintainContactOtherContactWindow = Nothing
                Try
                    oWin = New MaintainContactOtherContactWindow(Globals.oMainWindow.moCurrentMatter.ClientCode, CLNUMCONTACT)

                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                If oWin Is Nothing Then Return

                oWin.Owner = Window.GetWindow(Me)
                If oWin.ShowDialog Then
                    FetchLatestOtherContactDetails()
                    ' SelectItem, Focus and FocusedRowHandle are all set so that selection,
                    ' keyboard focus and the focused row agree after the reload.
                    gcOtherDetails.SelectItem(nGridIndex)
                    gcOtherDetails.View.Focus()
                    gcOtherDetails.View.FocusedRowHandle = nGridIndex
                End If

            Else
                Dim lsStr As New List(Of String)
                lsStr.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), "KYC", MessageDialog.IconType.Warning, lsStr)

            End If
        End If
    End Sub

    Private Sub bChangeClientContact_ItemClick(sender As Object, e As RoutedEventArgs) Handles bChangeClientContact.Click
        ChangeClientContact()
    End Sub

    Sub DeleteClientContact()
        ' Both checks must pass, but unlike ChangeClientContact, no message appears when the grid
        ' has no visible rows.
        If gcOtherDetails.SelectedItems.Count > 0 Then
            If gcOtherDetails.VisibleRowCount > 0 Then

                Dim lsStr As New List(Of String)
                lsStr.Add(KHSkin.GetResourceString("YesButton"))
                lsStr.Add(KHSkin.GetResourceString("NoButton"))
                Dim res As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMsg"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, lsStr)
                ' DeleteOtherContactDetails runs only when ShowMessage returns 1 for the Yes/No
                ' prompt.
                If res = 1 Then
                    DeleteOtherContactDetails()
                End If

            End If
        End If
    End Sub

    Private Sub bDeleteClientContact_ItemClick(sender As Object, e As RoutedEventArgs) Handles bDeleteClientContact.Click
        DeleteClientContact()
    End Sub

    Private Sub btnInsertClientContact_Click(sender As Object, e As RoutedEventArgs) Handles btnInsertClientContact.Click
        ' Same steps as bInsertClientContact_ItemClick.
        Dim oWin As New MaintainContactOtherContactWindow(Globals.oMainWindow.moCurrentMatter.ClientCode)
        oWin.Owner = Window.GetWindow(Me)
        If oWin.ShowDialog Then
            FetchLatestOtherContactDetails()
        End If
    End Sub

    Private Sub btnChangeClientContact_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeClientContact.Click
        ' Same steps as ChangeClientContact, written inline. It opens the dialog with the trimmed
        ' CLNUMCONTACT, then after a True result reloads and restores the captured focused handle.
        If gcOtherDetails.SelectedItems.Count > 0 Then
            If gcOtherDetails.VisibleRowCount > 0 Then

                Dim xx = gcOtherDetails.SelectedItems
                Dim selectedrow As DataRowView = gcOtherDetails.SelectedItems(0)

                Dim Initials As String = selectedrow("Initials").ToString.Trim
                Dim FullName As String = selectedrow("FullName").ToString.Trim
                Dim HomePhone As String = selectedrow("HomePhone").ToString.Trim
                Dim WorkPhone As String = selectedrow("WorkPhone").ToString.Trim
                Dim Mobile As String = selectedrow("Mobile").ToString.Trim
                Dim FirstName As String = selectedrow("FirstName").ToString.Trim
                Dim Surname As String = selectedrow("Surname").ToString.Trim
                Dim Salutation As String = selectedrow("Salutation").ToString.Trim
                Dim PPSNumber As String = selectedrow("PPSNumber").ToString.Trim
                Dim Title As String = selectedrow("Title").ToString.Trim
                Dim Address As String = selectedrow("Address").ToString.Trim
                Dim EmailAddress As String = selectedrow("EmailAddress").ToString.Trim
                Dim DOB As String = selectedrow("DOB").ToString.Trim
                Dim MarriageDate As String = selectedrow("MarriageDate").ToString.Trim
                Dim Occupation As String = selectedrow("Occupation").ToString.Trim
                Dim DateofDeath As String = selectedrow("DateofDeath").ToString.Trim
                Dim MStatus As String = selectedrow("MStatus").ToString.Trim
                Dim FaxNumber As String = selectedrow("FaxNumber").ToString.Trim
                Dim PostalCode As String = selectedrow("PostalCode").ToString.Trim
                Dim County As String = selectedrow("County").ToString.Trim
                Dim CLNUMCONTACT As String = selectedrow("CLNUMCONTACT").ToString.Trim
                Dim nGridIndex As Integer = gcOtherDetails.View.FocusedRowHandle
                Dim oWin As MaintainContactOtherContactWindow = Nothing
                Try
                    oWin = New MaintainContactOtherContactWindow(Globals.oMainWindow.moCurrentMatter.ClientCode, CLNUMCONTACT)

                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                If oWin Is Nothing Then Return

                oWin.Owner = Window.GetWindow(Me)
                If oWin.ShowDialog Then
                    FetchLatestOtherContactDetails()

                    ' Reselects by the handle captured before the dialog, so the rows may have
                    ' shifted during the reload.
                    gcOtherDetails.SelectItem(nGridIndex)
                    gcOtherDetails.View.Focus()
                    gcOtherDetails.View.FocusedRowHandle = nGridIndex
                End If

            Else
                Dim lsStr As New List(Of String)
                lsStr.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), "KYC", MessageDialog.IconType.Warning, lsStr)

            End If
        End If
    End Sub

End Class
