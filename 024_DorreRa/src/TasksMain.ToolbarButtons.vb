' Handles the toolbar clicks on the diary screen that push due dates, delete, take over or export
' diary rows, or start follow-up jobs. The three push buttons walk the grid's selected row
' handles. They check each row's status and delegation cells, then pass allowed rows to
' PushTo7or14or30days or DelegatedFE7or14or30. After changing data, a handler rebuilds the filter
' with SetTaskControls, using the handler lookup or the team lookup depending on IsTeamView, and
' calls LoadTasks only if that returns True. Ten buttons call KillMyTimers(True) and start a new
' 50 ms Windows Forms timer, and the export buttons pass a format code to SaveFile.
Imports System.Windows.Markup
Imports DevExpress.Printing.ExportHelpers
Imports DevExpress.Utils

Imports System.Windows.Threading
Imports DevExpress.Xpo
Imports KHSearch
Imports DevExpress.Xpf.Bars
Imports KHCaseImport
Imports DevExpress.Xpf.LayoutControl
Imports System.Math
Imports KHCommonResources.ActionDiaryScreenLayoutManager
Imports DevExpress.Xpf.Docking
Imports DevExpress.XtraEditors
Imports System.Windows.Controls.Primitives
Imports KHPDFBuilderDataModel
Imports KHFileShare
Imports System.Threading
Imports KHDiaryDataHandler

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

#Region "Push dates"

    ''' <summary>
    ''' Pushes each selected row forward by seven days. A row is refused when COMPELETEORGENERATE is
    ''' "C", or when DELEGATIONSTATUS is 2 and FNCODE is not the current handler. A row goes to
    ''' DelegatedFE7or14or30 only when four things hold: DelegatedFE is set, it differs from FNCODE,
    ''' FNCODE is another user, and AllowUsersChangeOthersActionDueDate is False. That path must
    ''' also keep the pushed date on or before DueDate. Every other row goes to PushTo7or14or30days.
    ''' </summary>
    Private Sub bPlus7Days_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bPlus7Days.ItemClick
        Try
            ' An empty selection changes no row, but the refresh after the loop still runs.
            Dim ListOfIntegers As Integer() = dxgDiary.GetSelectedRowHandles
            For Each element In ListOfIntegers
                ' VB's Or and And evaluate both operands, so COMPELETEORGENERATE, DELEGATIONSTATUS
                ' and FNCODE are all read for every row before the branch is chosen.
                If (dxgDiary.GetCellValue(element, "COMPELETEORGENERATE") = "C") Or
                    (dxgDiary.GetCellValue(element, "DELEGATIONSTATUS") = 2 And
                     Not (CurrentUser.msCurrentHandler = dxgDiary.GetCellValue(element, "FNCODE"))) Then
                    Dim ButtonLabels As New List(Of String)
                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"),
                                    ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                    ' Leaving here stops the loop part way. Rows earlier in the selection have
                    ' already been pushed, and the list is still reloaded by the refresh below.
                    Exit For
                Else
                    ' A row with no delegate skips the nested checks and takes the plain push in
                    ' the last Else.
                    If dxgDiary.GetCellValue(element, "DelegatedFE") <> String.Empty Then
                        If dxgDiary.GetCellValue(element, "DelegatedFE") <> dxgDiary.GetCellValue(element, "FNCODE") Then
                            ' If the user owns FNCODE, or AllowUsersChangeOthersActionDueDate is
                            ' True, a delegated row takes the plain push with no DueDate check.
                            If dxgDiary.GetCellValue(element, "FNCODE") <> CurrentUser.msCurrentHandler And
                                Not AllowUsersChangeOthersActionDueDate Then
                                ' DATE1 plus the push, cut to its date, must not be later than
                                ' DueDate's date. With DATE1 five days before DueDate, +7 lands
                                ' two days past it and is refused. With DATE1 nine days before, it
                                ' lands two days short and is allowed. Landing on the DueDate day
                                ' passes, because .Date drops the time of day and only a later
                                ' date is refused.
                                Dim k As Date = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DATE1"))
                                k = k.AddDays(7)
                                Dim dt1 As Date = k.Date
                                k = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DueDate"))
                                Dim dt2 As Date = k.Date
                                If dt1 > dt2 Then
                                    Dim ButtonLabels As New List(Of String)
                                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"),
                                                    ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                                    ' The first row that would pass its due date ends the loop.
                                    ' Rows handled earlier keep their new dates, and the refresh
                                    ' below still runs.
                                    Exit For
                                Else
                                    DelegatedFE7or14or30(7, element)
                                End If
                            Else
                                PushTo7or14or30days(7, element)
                            End If
                        Else
                            PushTo7or14or30days(7, element)
                        End If
                    Else
                        PushTo7or14or30days(7, element)
                    End If
                End If
            Next
            ' Team view filters by the team lookup, with an empty handler and False. The personal
            ' view filters by the handler lookup, with True. If EditValue is Nothing, ToString
            ' throws and the Catch skips the reload. A False from SetTaskControls also leaves
            ' without LoadTasks.
            If Not IsTeamView Then
                Dim lookupHandlerEditvalue As String = dxlookupHandler.EditValue.ToString
                If Not SetTaskControls(lookupHandlerEditvalue, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) Then Exit Sub
            Else
                Dim lookupHandlerEditvalue As String = dxlookupTeam.EditValue.ToString
                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, lookupHandlerEditvalue) Then Exit Sub
            End If
            LoadTasks()
        Catch ex As Exception
            ' Convert.ToDateTime failing on a DATE1 or DueDate cell also ends here. Rows pushed
            ' before the exception stay pushed, the list is not reloaded, and the user gets no
            ' message.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rules and DueDate check as the seven-day button, with 14 days. Here LoadTasks is called
    ''' inside each refresh branch, which gives the same order of calls as the seven-day version.
    ''' </summary>
    Private Sub bPlus14Days_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bPlus14Days.ItemClick
        Try
            Dim ListOfIntegers As Integer() = dxgDiary.GetSelectedRowHandles
            For Each element In ListOfIntegers
                If (dxgDiary.GetCellValue(element, "COMPELETEORGENERATE") = "C") Or
                    (dxgDiary.GetCellValue(element, "DELEGATIONSTATUS") = 2 And
                     Not (CurrentUser.msCurrentHandler = dxgDiary.GetCellValue(element, "FNCODE"))) Then
                    Dim ButtonLabels As New List(Of String)
                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"),
                                ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                    ' Leaving the loop here still reloads the list for rows already pushed.
                    Exit For
                Else
                    If dxgDiary.GetCellValue(element, "DelegatedFE") <> String.Empty Then
                        If dxgDiary.GetCellValue(element, "DelegatedFE") <> dxgDiary.GetCellValue(element, "FNCODE") Then
                            If dxgDiary.GetCellValue(element, "FNCODE") <> CurrentUser.msCurrentHandler And
                                Not AllowUsersChangeOthersActionDueDate Then
                                ' Example: DATE1 ten days before DueDate gives a date four days
                                ' past it, so this delegated row is refused and the loop stops.
                                Dim k As Date = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DATE1"))
                                k = k.AddDays(14)
                                Dim dt1 As Date = k.Date
                                k = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DueDate"))
                                Dim dt2 As Date = k.Date
                                If dt1 > dt2 Then
                                    Dim ButtonLabels As New List(Of String)
                                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"),
                                                    ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                                    Exit For
                                Else
                                    DelegatedFE7or14or30(14, element)
                                End If
                            Else
                                PushTo7or14or30days(14, element)
                            End If
                        Else
                            PushTo7or14or30days(14, element)
                        End If
                    Else
                        PushTo7or14or30days(14, element)
                    End If
                End If
            Next
            If Not IsTeamView Then
                Dim lookupHandlerEditvalue As String = dxlookupHandler.EditValue.ToString
                If Not SetTaskControls(lookupHandlerEditvalue, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) Then Exit Sub
                LoadTasks()
            Else
                Dim lookupHandlerEditvalue As String = dxlookupTeam.EditValue.ToString
                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, _
                    lookupHandlerEditvalue) Then Exit Sub
                LoadTasks()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same rules as the seven-day button. The value passed to both helpers, and added to DATE1 in
    ''' the DueDate check, is 30.
    ''' </summary>
    Private Sub bPlus31Days_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bPlus31Days.ItemClick
        Try
            Dim ListOfIntegers As Integer() = dxgDiary.GetSelectedRowHandles
            For Each element In ListOfIntegers
                If (dxgDiary.GetCellValue(element, "COMPELETEORGENERATE") = "C") Or
                    (dxgDiary.GetCellValue(element, "DELEGATIONSTATUS") = 2 And
                     Not (CurrentUser.msCurrentHandler = dxgDiary.GetCellValue(element, "FNCODE"))) Then
                    Dim ButtonLabels As New List(Of String)
                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"),
                                ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                    ' Leaving the loop here still reloads the list for rows already pushed.
                    Exit For
                Else
                    If dxgDiary.GetCellValue(element, "DelegatedFE") <> String.Empty Then
                        If dxgDiary.GetCellValue(element, "DelegatedFE") <> dxgDiary.GetCellValue(element, "FNCODE") Then
                            If dxgDiary.GetCellValue(element, "FNCODE") <> CurrentUser.msCurrentHandler And
                                Not AllowUsersChangeOthersActionDueDate Then
                                Dim k As Date = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DATE1"))
                                k = k.AddDays(30)
                                Dim dt1 As Date = k.Date
                                k = Convert.ToDateTime(dxgDiary.GetCellValue(element, "DueDate"))
                                Dim dt2 As Date = k.Date
                                If dt1 > dt2 Then
                                    Dim ButtonLabels As New List(Of String)
                                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"),
                                                    ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, ButtonLabels)
                                    Exit For
                                Else
                                    DelegatedFE7or14or30(30, element)
                                End If
                            Else
                                PushTo7or14or30days(30, element)
                            End If
                        Else
                            PushTo7or14or30days(30, element)
                        End If
                    Else
                        PushTo7or14or30days(30, element)
                    End If
                End If
            Next
            If Not IsTeamView Then
                Dim lookupHandlerEditvalue As String = dxlookupHandler.EditValue.ToString
                If Not SetTaskControls(lookupHandlerEditvalue, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) Then Exit Sub
                LoadTasks()
            Else
                Dim lookupHandlerEditvalue As String = dxlookupTeam.EditValue.ToString
                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, _
                    lookupHandlerEditvalue) Then Exit Sub
                LoadTasks()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only opens the PopupPushDate popup. This handler reads no selection and changes no row.
    ''' </summary>
    Private Sub bToDate_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bToDate.ItemClick
        PopupPushDate.IsOpen = True
    End Sub
#End Region


    ''' <summary>
    ''' The click does no diary work itself. KillMyTimers(True) runs first, then dtShowAssignments
    ''' is replaced by a new Windows Forms timer with a 50 ms interval and started. A Windows Forms
    ''' timer raises Tick through the UI thread's message loop, so its first tick can only arrive
    ''' after this handler has returned.
    ''' </summary>
    Private Sub bShowAssignments_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bShowAssignments.ItemClick
        Try
            KillMyTimers(True)
            dtShowAssignments = New System.Windows.Forms.Timer
            dtShowAssignments.Interval = 50
            dtShowAssignments.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern as bShowAssignments, using the dtAssginAction field.
    ''' </summary>
    Private Sub bAssignAction_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAssignAction.ItemClick
        Try
            KillMyTimers(True)
            dtAssginAction = New System.Windows.Forms.Timer
            dtAssginAction.Interval = 50
            dtAssginAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtModifyAction. KillMyTimers(True) runs before the field is
    ''' replaced.
    ''' </summary>
    Private Sub bModifyTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bModifyTask.ItemClick
        Try
            KillMyTimers(True)
            dtModifyAction = New System.Windows.Forms.Timer
            dtModifyAction.Interval = 50
            dtModifyAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtAlarmAction.
    ''' </summary>
    Private Sub bAlarmAction_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAlarmAction.ItemClick
        Try
            KillMyTimers(True)
            dtAlarmAction = New System.Windows.Forms.Timer
            dtAlarmAction.Interval = 50
            dtAlarmAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the focused row only, not on the whole selection. The prompt text depends on whether
    ''' that row's HANDLER equals the current handler.
    ''' </summary>
    Private Sub bDeleteTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bDeleteTask.ItemClick
        Try
            Dim sMessage As String = ""

            If Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "HANDLER") = CurrentUser.msCurrentHandler Then
                sMessage = "ConfirmDeleteAction"
            Else
                sMessage = "ConfirmDeleteOtherAction"
            End If

            Dim ButtonLabels As New List(Of String)
            ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' The labels are added Yes then No. Case 1 is handled as Yes and Case 2 as No. Any
            ' other return value matches no Case, and the sub ends without deleting.
            Select Case ShowMessage(System.Windows.Window.GetWindow(Me),
                            ResCode.GetResourceString(sMessage),
                   ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, ButtonLabels)

                Case 1
                    ' Share removal runs before the delete. A False here shows a message and
                    ' leaves the sub, so DeleteAction is not called for the row.
                    If Not FileSharingGlobals.DeleteActionShares(Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle,
                                                                "ACTIONID")) Then
                        Dim OkButtonLabels As New List(Of String)
                        OkButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"),
                                    ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, OkButtonLabels)
                        Exit Sub
                    End If
                    ' DeleteAction reports through a string. Only the exact text "True" counts as
                    ' success. Any other text becomes the body of the error message, and the list
                    ' is not refreshed.
                    Dim sResult As String = DiaryItem.DeleteAction(Me.dxgDiary.GetCellValue(Me.dxgDiary.View.FocusedRowHandle, "ACTIONID"))
                    If Not sResult = "True" Then
                        Dim OkButtonLabels As New List(Of String)
                        OkButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(System.Windows.Window.GetWindow(Me), sResult, ResCode.GetResourceString("DeleteError"),
                                    MessageDialog.IconType.Question, OkButtonLabels)
                    Else
                        ' Only a successful delete reaches this refresh. It takes the same two
                        ' paths as the push buttons and reloads only if SetTaskControls returns
                        ' True.
                        If Not IsTeamView Then
                            Dim lookupHandlerEditvalue As String = dxlookupHandler.EditValue.ToString
                            If Not SetTaskControls(lookupHandlerEditvalue, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) Then Exit Sub
                        Else
                            Dim lookupHandlerEditvalue As String = dxlookupTeam.EditValue.ToString
                            If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, lookupHandlerEditvalue) Then Exit Sub
                        End If
                        LoadTasks()
                    End If

                Case 2
                    Return
            End Select

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Same timer pattern, using dtAlarmCase. The focused or selected row is not read in this
    ''' handler.
    ''' </summary>
    Private Sub bAlarmCase_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAlarmCase.ItemClick
        Try
            KillMyTimers(True)
            dtAlarmCase = New System.Windows.Forms.Timer
            dtAlarmCase.Interval = 50
            dtAlarmCase.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region "Export buttons"

    ''' <summary>
    ''' The argument is a format code that SaveFile reads. In this class PDF is 0, text 1, RTF 2 and
    ''' Excel 3.
    ''' </summary>
    Private Sub bExportPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportPDF.ItemClick
        SaveFile(0)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportExcel.ItemClick
        ' Excel uses code 3, which is out of sequence with the other buttons' order.
        SaveFile(3)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportTxt.ItemClick
        SaveFile(1)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportRTF.ItemClick
        SaveFile(2)
    End Sub


#End Region

    ''' <summary>
    ''' Gives each selected row to the current handler through the TakeAction command, then reloads
    ''' with one diary item selected. A row already owned by the user is skipped after a notice. A
    ''' row with DStatus 1 stops the loop.
    ''' </summary>
    Private Sub bTakeAction_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bTakeAction.ItemClick
        Try

            ' An empty grid leaves at once, with no message and no refresh.
            If dxgDiary.VisibleRowCount = 0 Then Exit Sub

            ' iTopRowIndex keeps being replaced while it is zero or negative, so it settles on the
            ' first positive handle the loop meets.
            Dim iTopRowIndex As Integer = 0
            Dim CurrentDiaryItemId As Integer = 0
            Dim ListOfIntegers As Integer() = dxgDiary.GetSelectedRowHandles
            For Each element In ListOfIntegers
                If iTopRowIndex = 0 Or iTopRowIndex < 0 Then
                    iTopRowIndex = element
                End If
                ' This is set before either check. After the loop it holds the ACTIONID of the
                ' last row visited, even one that was skipped or that stopped the loop. If no row
                ' is selected, it stays 0.
                CurrentDiaryItemId = Convert.ToInt64(dxgDiary.GetCellValue(element, "ACTIONID"))

                ' Both checks read the selected row itself. A row that already belongs to the
                ' user is skipped after this message, so no take-over runs for it.
                If dxgDiary.GetCellValue(element, "FNCODE") = CurrentUser.msCurrentHandler Then
                    Dim ButtonLabels As New List(Of String)
                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("ActionAlreadyBelongs"),
                                    ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, ButtonLabels)
                    Continue For
                End If

                ' A completed row stops the loop at once. Rows taken over on earlier
                ' passes stay taken, and the list is still reloaded.
                If dxgDiary.GetCellValue(element, "DStatus") = 1 Then
                    Dim ButtonLabels As New List(Of String)
                    ButtonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotTakeCompletedAction"),
                                        ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, ButtonLabels)
                    Exit For
                Else
                    ' The command gets the current handler and the row's ACTIONID as a string, in
                    ' that order, and runs once for each row that passes both checks.
                    DBCode.ExecuteNonQueryStayConnected("TakeAction", {CurrentUser.msCurrentHandler, CStr(dxgDiary.GetCellValue(element, "ACTIONID"))})
                End If
            Next

            ' The refresh chooses the team or handler lookup as the other handlers do. A False
            ' from SetTaskControls skips the reload and the item selection below.
            If Not IsTeamView Then
                Dim lookupHandlerEditvalue As String = dxlookupHandler.EditValue.ToString
                If Not SetTaskControls(lookupHandlerEditvalue, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime) Then Exit Sub
            Else
                Dim lookupHandlerEditvalue As String = dxlookupTeam.EditValue.ToString
                If Not SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, lookupHandlerEditvalue) Then Exit Sub
            End If

            ' Unlike the other handlers, this reload builds settings with
            ' SetTasksMainLoadTasksSettings and passes CurrentDiaryItemId to SelectDiaryItem
            ' before calling LoadTasks with them.
            Dim params As TasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings()
            params.SelectDiaryItem(CurrentDiaryItemId)
            LoadTasks(params)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtOutlook.
    ''' </summary>
    Private Sub bCreateOutlookTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bCreateOutlookTask.ItemClick
        Try
            KillMyTimers(True)
            dtOutlook = New System.Windows.Forms.Timer
            dtOutlook.Interval = 50
            dtOutlook.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtGenerateDoc.
    ''' </summary>
    Private Sub bGenerateDocs_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bGenerateDocs.ItemClick
        Try
            KillMyTimers(True)
            dtGenerateDoc = New System.Windows.Forms.Timer
            dtGenerateDoc.Interval = 50
            dtGenerateDoc.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using the dtPlayDication field.
    ''' </summary>
    Private Sub bPlayDictation_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bPlayDictation.ItemClick
        Try
            KillMyTimers(True)
            dtPlayDication = New System.Windows.Forms.Timer
            dtPlayDication.Interval = 50
            dtPlayDication.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtPrintDoc.
    ''' </summary>
    Private Sub bPrintDoc_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bPrintDoc.ItemClick
        Try
            KillMyTimers(True)
            dtPrintDoc = New System.Windows.Forms.Timer
            dtPrintDoc.Interval = 50
            dtPrintDoc.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same timer pattern, using dtOpenDoc. Any failure in KillMyTimers or in starting the timer is
    ''' only logged.
    ''' </summary>
    Private Sub bOpenDocument_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bOpenDocument.ItemClick
        Try
            KillMyTimers(True)
            dtOpenDoc = New System.Windows.Forms.Timer
            dtOpenDoc.Interval = 50
            dtOpenDoc.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


End Class
