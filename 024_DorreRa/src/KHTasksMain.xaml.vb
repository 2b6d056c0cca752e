' Drives a task and diary grid (dxgDiary) with a preview pane (pvPreview) and a popup for pushing
' due dates. When the selection changes, dtDiarySelectedItemChanged hands off to a short
' dtAttachmentLoad timer. That timer previews the focused row's first attachment or its text
' field, and for a PDF it starts mdtRefocusTimer to pull focus back to the grid. Each filter
' control ignores changes while mbLoading is True, calls SetTaskControls, and calls LoadTasks only
' when that returns True. The shared TasksMainLoadTasksSettings holds the current task type, which
' defaults to "OVERDUE", and the chosen date range.
Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Editors

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl



#Region "EVENTS"

#Region "TIMER EVENTS"

    ''' <summary>
    ''' Calls KillMyTimers(True) before anything else. It then calls DiaryAttachmentgridbind once
    ''' for each selected row, in selection order, so with three rows selected it runs three times.
    ''' </summary>
    Private Sub dtOpenDoc_Tick(sender As Object, e As EventArgs) Handles dtOpenDoc.Tick

        KillMyTimers(True)

        ' Only the focused row's ACTIONID is tested here; each selected row's own ACTIONID is
        ' passed as it stands.
        If dxgDiary.GetFocusedRowCellValue("ACTIONID") IsNot Nothing Then
            Dim rowHandles As Integer() = dxgDiary.GetSelectedRowHandles
            For Each rowHandle As Integer In rowHandles

                DiaryAttachmentgridbind(dxgDiary.GetCellValue(rowHandle, "ACTIONID"))

            Next
        End If
    End Sub

    ''' <summary>
    ''' Defers work after a grid selection change to a second, short timer instead of loading
    ''' attachments inside this tick.
    ''' </summary>
    Private Sub dtDiarySelectedItemChanged_Tick(sender As Object, e As EventArgs) Handles dtDiarySelectedItemChanged.Tick

        ' Setting the WithEvents field to Nothing also unhooks this handler, so this timer fires
        ' only once. The null check covers a tick that arrives after the field is cleared.
        If dtDiarySelectedItemChanged IsNot Nothing Then
            dtDiarySelectedItemChanged.Stop()
            dtDiarySelectedItemChanged.Enabled = False
            dtDiarySelectedItemChanged = Nothing
        End If


        Call BusyOrNot.SetBusy()

        KillMyTimers(True)

        ' The attachment load runs only when the folder exists or blob storage is on. Assigning a
        ' new timer to the WithEvents field hooks dtAttachmentLoadn_Tick, which runs about 100 ms
        ' later. Otherwise the preview is emptied at once.
        If SCWPFolderExists = True Or UseAzureBlobStorage = True Then
            dtAttachmentLoad = New System.Windows.Forms.Timer
            dtAttachmentLoad.Interval = 100
            dtAttachmentLoad.Start()
        Else
            pvPreview.PreviewTempSubfolder = "KHTasksMain"
            pvPreview.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Loads the preview for the focused row. It shows the first attachment row if there is one,
    ''' and otherwise falls back to the diary entry's text. Every exception is logged, not shown.
    ''' </summary>
    Private Sub dtAttachmentLoadn_Tick(sender As Object, e As EventArgs) Handles dtAttachmentLoad.Tick

        KillMyTimers(True)

        Try

            ' Exit Sub inside the Try still leaves cleanly; with no focused ACTIONID the preview
            ' is left unchanged.
            If dxgDiary.GetFocusedRowCellValue("ACTIONID") Is Nothing Then Exit Sub

            ' nPreviewRow is reset to 0 to match Rows(0), which is the row previewed below.
            nPreviewRow = 0
            Dim sqlParams(0) As OleDbParameter
            sqlParams(0) = New OleDbParameter("@DIARYID", dxgDiary.GetFocusedRowCellValue("ACTIONID"))

            ' The result is kept in the field dtPreviewAttachment rather than a local, so it
            ' outlives this tick.
            dtPreviewAttachment = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchDiaryAttachments"), sqlParams)


            ' And evaluates both sides. A Nothing table throws here and is logged by the Catch. A
            ' table with no rows takes the text-field branch below.
            If dtPreviewAttachment.Rows.Count > 0 And (SCWPFolderExists = True Or UseAzureBlobStorage = True) Then

                pvPreview.PreviewTempSubfolder = "KHTasksMain"


                ' A TYPE of " pdf " becomes "PDF" after Trim and ToUpper. The preview is then
                ' disabled while the file opens and is re-enabled in the refocus block below.
                If dtPreviewAttachment.Rows(0)("TYPE").ToString.Trim.ToUpper = "PDF" Then
                    pvPreview.IsEnabled = False
                End If

                ' A TRACKREFERENCE of 0 means no access is logged; any other value is logged as a
                ' "Preview" access before the file is shown.
                If dtPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(dtPreviewAttachment.Rows(0)("TRACKREFERENCE"), "Preview")
                End If


                If pvPreview.IsVisible Then
                    ' Passes the first row's DOCUMENT, FILEPATH, TYPE, IMDOCID and TRACKREFERENCE.
                    ' Nothing is shown while the pane is not visible, but the access above has
                    ' already been logged.
                    pvPreview.PreviewFile(dtPreviewAttachment.Rows(0)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(0)("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(0)("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(0)("IMDOCID").ToString.Trim, dtPreviewAttachment.Rows(0)("TRACKREFERENCE"))
                End If


                ' The refocus timer ticks every 500 ms until the grid view reports focus, at
                ' most mnRefocusCounter times.
                If pvPreview.IsEnabled = False Then
                    ' 20 ticks at 500 ms limit the retries to about 10 seconds.
                    mnRefocusCounter = 20
                    ' Any earlier refocus timer is disposed first so only one ticks. Assigning the
                    ' new one to the WithEvents field hooks mdtRefocusTimer_Tick.
                    If mdtRefocusTimer IsNot Nothing Then mdtRefocusTimer.Dispose()
                    mdtRefocusTimer = New System.Windows.Forms.Timer

                    mdtRefocusTimer.Interval = 500
                    mdtRefocusTimer.Enabled = True
                    mdtRefocusTimer.Start()
                    ' The preview is re-enabled at once; returning focus to the grid is left to
                    ' the timer.
                    pvPreview.IsEnabled = True
                End If


            Else
                ' Fallback for a diary entry with no attachment rows: its "Txt" field is written
                ' to a temporary file and that file is previewed.
                Dim dtAttachment As New DataTable
                Dim sqlParameter(0) As OleDbParameter
                sqlParameter(0) = New OleDbParameter("@DairyId", dxgDiary.GetFocusedRowCellValue("ACTIONID"))
                dtAttachment = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CASEDIARYFetchTextField"), sqlParameter)

                ' A Nothing result does nothing, so the previous preview stays on screen.
                If dtAttachment Is Nothing Then

                Else
                    If dtAttachment.Rows.Count > 0 Then

                        Dim sTextFilePath As String = ""
                        ' If the text file cannot be created, a message asks the user to run as
                        ' administrator. sTextFilePath stays "", so the preview is then cleared.
                        Try
                            sTextFilePath = pvPreview.CreatePreviewFileForText(Convert.ToString(dtAttachment.Rows(0)("Txt")))
                        Catch ex As Exception
                            Dim lsButtonNames As New List(Of String)
                            lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me),
                                        "Please run as administrator",
                                        GetResourceString("CaseDiary",
                                                          CaseLabel),
                                        MessageDialog.IconType.Question,
                                        lsButtonNames)
                        End Try
                        If sTextFilePath = "" Then
                            pvPreview.PreviewTempSubfolder = "KHTasksMain"
                            pvPreview.Clear()
                        Else
                            pvPreview.PreviewTempSubfolder = "KHTasksMain"
                            If pvPreview.IsVisible Then
                                ' Previewed under the name "Description" with an empty IMDOCID and
                                ' a track reference of 0, so no access is logged on this path.
                                pvPreview.PreviewFile("Description", sTextFilePath, Get3CharFileType(sTextFilePath), "", 0)
                            End If

                        End If


                        ' The next and previous buttons are shown whenever a text row exists, even
                        ' when its file could not be created. They are collapsed when there is no
                        ' text row.
                        pvPreview.NextButtonVisibility = Visibility.Visible
                        pvPreview.PreviousButtonVisibility = Visibility.Visible
                    Else
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.Clear()
                        pvPreview.NextButtonVisibility = Visibility.Collapsed
                        pvPreview.PreviousButtonVisibility = Visibility.Collapsed
                    End If
                End If


            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every 500 ms after a PDF preview until the grid view has focus again or the counter
    ''' reaches zero.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(sender As Object, e As EventArgs) Handles mdtRefocusTimer.Tick

        If mdtRefocusTimer IsNot Nothing Then

            ' Focus has returned to the grid, or the ticks have run out, so the timer stops. It
            ' is left assigned and is replaced on the next PDF preview.
            mnRefocusCounter -= 1
            If dxgDiary.View.IsFocused = True OrElse mnRefocusCounter <= 0 Then
                mdtRefocusTimer.Enabled = False
                mdtRefocusTimer.Stop()
                Exit Sub
            End If

            ' Focus is moved back only when exactly one row is selected. With zero or several rows
            ' selected, the timer ticks until its count runs out.
            If dxgDiary.SelectedItems.Count = 1 Then
                dxgDiary.View.Focus()
                ' The focused row is set to the single selected row, so the focused row and the
                ' selection match again.
                dxgDiary.View.FocusedRowHandle = dxgDiary.GetSelectedRowHandles(0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a ComboBoxEditItem whose shown content and tooltip are the two given strings.
    ''' </summary>
    Private Function AddNewComboItem(Strcontent As String, StrTooltip As String) As ComboBoxEditItem
        Dim tempone As New ComboBoxEditItem

        tempone.Content = Strcontent
        tempone.ToolTip = StrTooltip

        Return tempone

    End Function

    ''' <summary>
    ''' Clears the grid selection, so btn_ok and the flag save, which both walk the selected rows,
    ''' act on no rows until rows are chosen again.
    ''' </summary>
    Private Sub dxlookupHandler_GotFocus(sender As Object, e As RoutedEventArgs) Handles dxlookupHandler.GotFocus

        dxgDiary.UnselectAll()

    End Sub

    ''' <summary>
    ''' Reloads tasks for the chosen handler in handler mode (True), using the stored task type but
    ''' no date range.
    ''' </summary>
    Private Sub dxlookupHandler_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupHandler.SelectedIndexChanged
        Dim msHandler As String

        ' mbLoading is True while the control's own code fills the controls, so those changes do
        ' not each trigger a reload.
        If mbLoading = True Then Exit Sub

        ' With no handler chosen, a prompt is shown and nothing is reloaded.
        If dxlookupHandler.EditValue IsNot Nothing Then
            msHandler = dxlookupHandler.EditValue.ToString
        Else
            Dim lsButtonNames As New List(Of String)
            lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me),
                GetResourceString("SelectHandler"),
                GetResourceString("Tasks"),
                MessageDialog.IconType.Question,
                lsButtonNames)

            Exit Sub
        End If


        ' The default type is written back into the shared settings, so later reloads from other
        ' controls use "OVERDUE" too.
        If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"

        If SetTaskControls(msHandler, True, TasksMainLoadTasksSettings.TaskCurrentType) = True Then
            LoadTasks()
        End If
    End Sub

#End Region

#Region "BUTTON EVENTS"


    ''' <summary>
    ''' Writes PushToDate as the new due date for one row without asking. The call passes days 0,
    ''' AssignNo 0 and Delegated 1, in the same order as every other TaskPushDate call.
    ''' </summary>
    Public Sub DelegatedFEPushAction(rowindex As Integer)

        Dim daysParam As New OleDbParameter("@days", OleDbType.Integer)
        Dim dueDateParam As New OleDbParameter("@date", OleDbType.Date)
        Dim assignno As New OleDbParameter("@AssignNo", OleDbType.Integer)
        Dim ActionIDs As New OleDbParameter("@ActionID", OleDbType.Integer)
        Dim Delegated As New OleDbParameter("@Delegated", OleDbType.Integer)

        daysParam.Value = 0
        dueDateParam.Value = PushToDate.DateTime
        assignno.Value = 0
        ActionIDs.Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
        Delegated.Value = 1
        Dim [ParamArray]() As OleDbParameter = {daysParam, dueDateParam, assignno, ActionIDs, Delegated}

        moKHD.ExecuteNonQuery(GetSQLStatement("TaskPushDate"), [ParamArray])

    End Sub


    ''' <summary>
    ''' Pushes each selected row to the date in PushToDate, then reloads the grid and closes the
    ''' popup.
    ''' </summary>
    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        Dim msHandler, msTeam As String

        Try
            ' An empty date returns with the popup still open. A Nothing EditValue throws on
            ' ToString, and the Catch logs it.
            If String.IsNullOrEmpty(PushToDate.EditValue.ToString) Then Return

            Dim rowHandles As Integer() = dxgDiary.GetSelectedRowHandles
            For Each rowHandle As Integer In rowHandles
                ' A completed row ("C"), or a row with delegation status 2 owned by someone other
                ' than the current handler, stops the loop with a warning. Rows earlier in the
                ' loop are already pushed, and no reload follows. Or and And evaluate every cell.
                If dxgDiary.GetCellValue(rowHandle, "COMPELETEORGENERATE") = "C" Or (dxgDiary.GetCellValue(rowHandle, "DELEGATIONSTATUS") = 2 And dxgDiary.GetCellValue(rowHandle, "FNCODE") <> CurrentUser.msCurrentHandler) Then
                    Dim lsButtonNames As New List(Of String)
                    lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim nChoice As Integer = ShowMessage(Window.GetWindow(Me),
                                                         GetResourceString("CompletedActionCheck"),
                                                         GetResourceString("ErrorHeader"),
                                                         MessageDialog.IconType.Warning,
                                                         lsButtonNames)
                    Me.PopupPushDate.IsOpen = False
                    Return
                Else


                    If dxgDiary.GetCellValue(rowHandle, "DelegatedFE") <> String.Empty Then




                        ' The row is delegated to someone other than its owner.
                        If dxgDiary.GetCellValue(rowHandle, "DelegatedFE") <> dxgDiary.GetCellValue(rowHandle, "FNCODE") Then


                            ' If the current user does not own the row and may not change others'
                            ' due dates, they may only bring the date forward. A later date than
                            ' DueDate is refused and stops the loop. An equal or earlier date is
                            ' written with no prompt.
                            If dxgDiary.GetCellValue(rowHandle, "FNCODE") <> CurrentUser.msCurrentHandler And Not AllowUsersChangeOthersActionDueDate Then

                                If PushToDate.DateTime > dxgDiary.GetCellValue(rowHandle, "DueDate") Then

                                    Dim lsButtonNames As New List(Of String)
                                    lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    Dim nChoice As Integer = ShowMessage(Window.GetWindow(Me),
                                                                         GetResourceString("CantSetDueDateError"),
                                                                         GetResourceString("ErrorHeader"),
                                                                         MessageDialog.IconType.Warning,
                                                                         lsButtonNames)
                                    Me.PopupPushDate.IsOpen = False
                                    Return


                                End If

                                DelegatedFEPushAction(rowHandle)

                            Else
                                ' Rows the current user owns, or may change, go through
                                ' PushtoNewDate, which may ask for confirmation.
                                PushtoNewDate(rowHandle)
                            End If
                        Else
                            PushtoNewDate(rowHandle)

                        End If
                    Else
                        PushtoNewDate(rowHandle)
                    End If

                End If
            Next

            ' The reload uses handler mode or team mode with the current type and date range. If
            ' SetTaskControls returns False, the popup stays open and nothing is reloaded.
            If Me.IsTeamView = False Then
                msHandler = dxlookupHandler.EditValue.ToString

                If Me.SetTaskControls(msHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) = False Then
                    Exit Sub
                End If

            Else

                msTeam = dxlookupTeam.EditValue.ToString

                If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, msTeam) = False Then
                    Exit Sub
                End If
            End If

            LoadTasks()

            ' The popup closes only after a successful reload.
            Me.PopupPushDate.IsOpen = False

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes PushToDate as the row's new due date, first asking Yes or No in one case.
    ''' </summary>
    Public Sub PushtoNewDate(rowindex As Integer)

        Dim daysParam As New OleDbParameter("@days", OleDbType.Integer)
        Dim dueDateParam As New OleDbParameter("@date", OleDbType.Date)
        Dim assignno As New OleDbParameter("@AssignNo", OleDbType.Integer)
        Dim ActionIDs As New OleDbParameter("@ActionID", OleDbType.Integer)
        Dim Delegated As New OleDbParameter("@Delegated", OleDbType.Integer)
        ' Stays Nothing until one of the three branches builds the array.
        Dim myParams As OleDbParameter() = Nothing


        ' Compares by day only. When DATE1 and DueDate differ, a push to a date on or after
        ' DueDate asks first. For example, with DATE1 on day 1 and DueDate on day 5, a push to day
        ' 7 prompts and a push to day 3 is written at once. A DBNull date makes Convert.ToDateTime
        ' throw, and the exception reaches the caller.
        If Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DATE1")).Date <> Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DueDate")).Date Then


            If Convert.ToDateTime(PushToDate.DateTime).Date >= Convert.ToDateTime(dxgDiary.GetCellValue(rowindex, "DueDate")).Date Then
                Dim lsButtonNames As New List(Of String)
                lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim nChoice As Integer = ShowMessage(Window.GetWindow(Me),
                                                     GetResourceString("SetNewDueDate"),
                                                     GetResourceString("SetNewDueDateTitle"),
                                                     MessageDialog.IconType.Question,
                                                     lsButtonNames)

                ' A return of 1 writes the date; any other return leaves the row unchanged.
                If nChoice = 1 Then
                    daysParam.Value = 0
                    dueDateParam.Value = PushToDate.DateTime
                    assignno.Value = 0
                    ActionIDs.Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
                    Delegated.Value = 1
                    myParams = {daysParam, dueDateParam, assignno, ActionIDs, Delegated}

                    moKHD.ExecuteNonQuery(GetSQLStatement("TaskPushDate"), myParams)
                End If
            Else
                daysParam.Value = 0
                dueDateParam.Value = PushToDate.DateTime
                assignno.Value = 0
                ActionIDs.Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
                Delegated.Value = 1
                myParams = {daysParam, dueDateParam, assignno, ActionIDs, Delegated}

                moKHD.ExecuteNonQuery(GetSQLStatement("TaskPushDate"), myParams)

            End If

        Else

            ' When DATE1 and DueDate fall on the same day, the new date is written with no prompt,
            ' whichever way it moves.
            daysParam.Value = 0
            dueDateParam.Value = PushToDate.DateTime
            assignno.Value = 0
            ActionIDs.Value = dxgDiary.GetCellValue(rowindex, "ACTIONID")
            Delegated.Value = 1
            myParams = {daysParam, dueDateParam, assignno, ActionIDs, Delegated}

            moKHD.ExecuteNonQuery(GetSQLStatement("TaskPushDate"), myParams)

        End If
    End Sub

    ''' <summary>
    ''' Closes the popup without writing anything.
    ''' </summary>
    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Me.PopupPushDate.IsOpen = False
    End Sub

#End Region

#Region "COMBO BOXES EVENTS"

    ''' <summary>
    ''' Reloads for the new start date. It reloads only when ValidateInvalidError passes and an end
    ''' date is shown.
    ''' </summary>
    Private Sub dtFromDate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles dtFromDate.EditValueChanged
        Dim nAction As String
        Dim nTeam As String

        Try
            If mbLoading = True Then Exit Sub

            If ValidateInvalidError() = True AndAlso dtToDate.DisplayText <> "" Then
                If Me.IsTeamView = False Then
                    nAction = dxlookupHandler.EditValue.ToString
                    If Me.SetTaskControls(nAction, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) = False Then
                        Exit Sub
                    End If
                Else
                    nTeam = dxlookupTeam.EditValue.ToString

                    If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, nTeam) = False Then
                        Exit Sub
                    End If
                End If

                LoadTasks()
            End If

            ' The start date is saved even when validation fails. It is not saved when
            ' SetTaskControls returns False, because the Exit Sub above skips this line.
            TasksMainLoadTasksSettings.TaskCurrentFromDate = dtFromDate.DateTime

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the start-date handler, but without a Try, so exceptions reach the caller.
    ''' </summary>
    Private Sub dtToDate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles dtToDate.EditValueChanged
        Dim nAction As String
        Dim nTeam As String

        If mbLoading = True Then Exit Sub

        If ValidateInvalidError() = True AndAlso dtToDate.DisplayText <> "" Then

            If Me.IsTeamView = False Then
                nAction = dxlookupHandler.EditValue.ToString
                If Me.SetTaskControls(nAction, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) = False Then
                    Exit Sub
                End If
                LoadTasks()
            Else
                nTeam = dxlookupTeam.EditValue.ToString
                If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, nTeam) = False Then
                    Exit Sub
                End If
                LoadTasks()

            End If
        End If

        ' As with the start date, the end date is saved unless an Exit Sub above skips this line.
        TasksMainLoadTasksSettings.TaskCurrentToDate = dtToDate.DateTime
    End Sub

    ''' <summary>
    ''' No reload follows the save, and with no rows selected nothing is written.
    ''' </summary>
    Private Sub dxeComboFlag_DropDownClosed_1(sender As Object, e As EventArgs)
        Try
            Dim rowHandles As Integer() = dxgDiary.GetSelectedRowHandles
            For Each rowHandle As Integer In rowHandles
                ' The Flag value already in the grid cell is saved, once per selected row. A
                ' failure on one row skips the rows after it, and the error is logged.
                Dim AddFlagParam(1) As OleDbParameter
                AddFlagParam(0) = New OleDbParameter("@Actionid", dxgDiary.GetCellValue(rowHandle, "ACTIONID"))
                AddFlagParam(1) = New OleDbParameter("@Flag", dxgDiary.GetCellValue(rowHandle, "Flag"))
                moKHD.ExecuteNonQuery(GetSQLStatement("TaskAddFlag"), AddFlagParam)
            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both checking and unchecking come here. The box's state is not passed on; the handler only
    ''' reruns SetTaskControls and LoadTasks with the current settings.
    ''' </summary>
    Private Sub chkOutStandingOnly_Checked(sender As Object, e As RoutedEventArgs) Handles chkOutStandingOnly.Checked, chkOutStandingOnly.Unchecked
        Dim nTeam As String
        Dim nHandler As String

        If mbLoading = True Then Exit Sub

        If Me.IsTeamView = False Then
            ' EditValue is converted to String implicitly, so a Nothing value passes as Nothing
            ' instead of throwing as ToString does in the other handlers.
            nHandler = dxlookupHandler.EditValue
            If Me.SetTaskControls(nHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) = False Then
                Exit Sub
            End If

        Else
            nTeam = dxlookupTeam.EditValue
            If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, nTeam) = False Then
                Exit Sub
            End If

        End If

        LoadTasks()
    End Sub

    ''' <summary>
    ''' Maps the chosen item to a start and end record number and reloads with that window.
    ''' </summary>
    Private Sub ComboboxLimit_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles ComboboxLimit.SelectedIndexChanged

        Dim nTeam As String
        Dim nHandler As String
        Dim nStartLimit As Integer
        Dim nTotalLimit As Integer

        Try
            If mbLoading = True Then Exit Sub

            dxgDiary_Search.lblText = String.Empty
            dxgDiary_Search.lblTextTooltip = String.Empty

            ' 0 gives all records (0 to mnTotalRecords). 1 gives 0 to 5000, 2 gives 5001 to 10000,
            ' 3 gives 10001 to 20000, 4 gives 20001 to 50000, and 5 gives 50001 to mnTotalRecords.
            ' Any other index, such as -1 when nothing is selected, gives the same window as 1.
            ' Every case shows the filter label.
            Select Case ComboboxLimit.SelectedIndex
                Case 0
                    nStartLimit = 0
                    nTotalLimit = mnTotalRecords
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                Case 1
                    nStartLimit = 0
                    nTotalLimit = 5000
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                    dxgDiary_Search.lblText = ""
                Case 2
                    nStartLimit = 5001
                    nTotalLimit = 10000
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                Case 3
                    nStartLimit = 10001
                    nTotalLimit = 20000
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                Case 4
                    nStartLimit = 20001
                    nTotalLimit = 50000
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                Case 5
                    nStartLimit = 50001
                    nTotalLimit = mnTotalRecords
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
                Case Else
                    nStartLimit = 0
                    nTotalLimit = 5000
                    dxgDiary_Search.lblFilterVisible = Visibility.Visible
            End Select


            ' The task type falls back to "OVERDUE" before the window is passed. Team mode passes
            ' an empty handler and the team value in its place.
            If Me.IsTeamView = False Then
                nHandler = dxlookupHandler.EditValue.ToString
                If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then
                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
                End If
                If Me.SetTaskControls(nHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", nStartLimit, nTotalLimit) = False Then
                    Exit Sub
                End If
                LoadTasks()
            Else
                nTeam = dxlookupTeam.EditValue.ToString
                If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then
                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
                End If
                If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, nTeam, nStartLimit, nTotalLimit) = False Then
                    Exit Sub
                End If
                LoadTasks()

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reloads for the chosen team in team mode. Unlike the other team reloads, it passes "" for
    ''' both dates instead of the date pickers' values.
    ''' </summary>
    Private Sub dxlookupTeam_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupTeam.SelectedIndexChanged
        Dim msTeam As String

        If mbLoading = True Then Exit Sub

        ' With no team chosen, a prompt is shown and nothing is reloaded.
        If dxlookupTeam.EditValue IsNot Nothing Then
            msTeam = dxlookupTeam.EditValue.ToString
        Else
            Dim lsButtonNames As New List(Of String)
            lsButtonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me),
               GetResourceString("SelectTeam"),
               GetResourceString("Tasks"),
               MessageDialog.IconType.Question,
               lsButtonNames)
            Exit Sub
        End If

        If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
        If Me.SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, "", "", msTeam) = True Then
            LoadTasks()
        End If

    End Sub

    ''' <summary>
    ''' Answers through the ByRef argument. It reports True only when bdrPreview is Visible, so
    ''' Hidden and Collapsed both give False.
    ''' </summary>
    Private Sub pvPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvPreview.AmIVisible
        If bdrPreview.Visibility = Visibility.Visible Then
            bVisible = True
        Else
            bVisible = False
        End If
    End Sub

#End Region

End Class
