Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity
Imports KHSkins

''' <summary>
''' The diary menu: new actions, notes, appointments and phone messages in the action window,
''' changes, deletion, completion, delegation, pushing dates, alarms, e-mails and Outlook items,
''' generated documents, copying and moving actions, and the export of the diary. Each item starts
''' a short timer and does its work on the Tick, once the menu has closed.
''' </summary>
Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Replaces a pending timer with a new one that ticks once after nInterval ms.
    ''' </summary>
    Private Function StartPageTimer(ByRef oTimer As System.Windows.Forms.Timer, Optional ByVal nInterval As Integer = 50) As System.Windows.Forms.Timer
        StopTimer(oTimer)
        oTimer = New System.Windows.Forms.Timer With {.Interval = nInterval}
        oTimer.Start()
        Return oTimer
    End Function

    Private Function FocusedActionID() As Integer
        Dim oValue As Object = grdDiary58.GetFocusedRowCellValue("ACTIONID")
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CInt(oValue)
    End Function

#Region "The action window"

    ''' <summary>
    ''' Opens the action window, telling it which menu item opened it: its result comes back through
    ''' oTasksAddActionResult_ResultReturned.
    ''' </summary>
    Private Sub ShowActionWindow(ByVal sStatus As String, ByVal nActionID As Integer, ByVal nType As StatusUpdateType, ByVal sFromAction As String,
                                 Optional ByVal sDelegatedFE As String = "", Optional ByVal sFNCode As String = "", Optional ByVal sCompleted As String = "")
        Dim fAddAction As New DiaryActionWindow(sStatus, nActionID, nType, 0, sDelegatedFE, sFNCode, "CaseDiary", sCompleted, "", "", "", False) With {
            .Owner = Window.GetWindow(Me)
        }
        If oTasksAddActionResult Is Nothing Then oTasksAddActionResult = New TaskAddActionResult()
        Dim addData As New TaskAddActionData()
        addData.FromAction = sFromAction
        addData.OriginalActionID = FocusedActionID()
        addData.oTaskAddActionResult = oTasksAddActionResult
        fAddAction.oTasksAddActionData = addData
        fAddAction.oCDI = GetFirstSelectedDiaryItem()
        fAddAction.oCaseDiaryItemSource = moDiaryItemsSource
        fAddAction.Show()
    End Sub

    ''' <summary>
    ''' The diary menu items that open a window start its timer, so that the menu closes first; the timer's tick does the work.
    ''' </summary>
    Private Sub DiaryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles bAction.Click, bNote.Click, bAppointment.Click, bPhMsg.Click, bModifyAction.Click, _
            bShowAssignments.Click, bAssignAction.Click, bAlarmAction.Click, bAlarmCase.Click, bEmailAction.Click, _
            bEmailActionTemplate.Click, bCreateOutlookTask.Click, bGenerateDocs.Click
        KillMyTimers(True)
        If sender Is bAction Then
            StartPageTimer(dtNewAction)
        ElseIf sender Is bNote Then
            StartPageTimer(dtNote)
        ElseIf sender Is bAppointment Then
            StartPageTimer(dtAppointment)
        ElseIf sender Is bPhMsg Then
            StartPageTimer(dtPhnMsg)
        ElseIf sender Is bModifyAction Then
            StartPageTimer(dtModifyAction)
        ElseIf sender Is bShowAssignments Then
            StartPageTimer(dtShowAssignments)
        ElseIf sender Is bAssignAction Then
            StartPageTimer(dtAssginAction)
        ElseIf sender Is bAlarmAction Then
            StartPageTimer(dtAlarmAction)
        ElseIf sender Is bAlarmCase Then
            StartPageTimer(dtAlarmCase)
        ElseIf sender Is bEmailAction Then
            StartPageTimer(dtOutlookNew)
        ElseIf sender Is bEmailActionTemplate Then
            StartPageTimer(dtOutlookTemplate)
        ElseIf sender Is bCreateOutlookTask Then
            StartPageTimer(dtOutlook)
        ElseIf sender Is bGenerateDocs Then
            StartPageTimer(dtGenerateDoc)
        End If
    End Sub

    ''' <summary>
    ''' A new action, note, appointment or phone message on the current matter (none on a closed one), in the action
    ''' window, which is told which menu item opened it.
    ''' </summary>
    Private Sub NewDiaryEntry_Tick(sender As Object, e As EventArgs) Handles dtNewAction.Tick, dtNote.Tick, dtAppointment.Tick, dtPhnMsg.Tick
        Try
            ' Which timer ticked is read first: KillMyTimers clears them all.
            Dim nType As StatusUpdateType = StatusUpdateType.Action
            Dim sFromAction As String = "CaseDiaryAddNewAction"
            If sender Is dtNote Then
                nType = StatusUpdateType.Note : sFromAction = "CaseDiaryNewNote"
            ElseIf sender Is dtAppointment Then
                nType = StatusUpdateType.Appointment : sFromAction = "CaseDiaryNewAppointment"
            ElseIf sender Is dtPhnMsg Then
                nType = StatusUpdateType.PhoneMessage : sFromAction = "CaseDiaryNewPhoneMessage"
            End If
            KillMyTimers(True)
            If Globals.oMainWindow.moCurrentMatter.Closed Then Exit Sub
            ShowActionWindow("ADD", 0, nType, sFromAction)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub dtModifyAction_Tick(sender As Object, e As EventArgs) Handles dtModifyAction.Tick
        Try
            KillMyTimers(True)
            Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
            If oAction IsNot Nothing Then ModifyExistingAction(oAction)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the first selected diary item for modification, as the Modify menu item does. Used by the action window
    ''' after it moves an action to this matter and selects it here.
    ''' </summary>
    Public Sub ModifySelectedAction()
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction IsNot Nothing Then ModifyExistingAction(oAction)
    End Sub

    ''' <summary>
    ''' The focused action's assignments, shown or to be added to, in the action window.
    ''' </summary>
    Private Sub Assignments_Tick(sender As Object, e As EventArgs) Handles dtShowAssignments.Tick, dtAssginAction.Tick
        Try
            ' Which timer ticked is read first: KillMyTimers clears them all.
            Dim bAssign As Boolean = (sender Is dtAssginAction)
            KillMyTimers(True)
            Dim nActionID As Integer = FocusedActionID()
            If nActionID = 0 Then Exit Sub
            If bAssign Then
                ShowActionWindow("Modify", nActionID, StatusUpdateType.AssignAction, "CaseDiaryAssignAction")
            Else
                ShowActionWindow("Modify", nActionID, StatusUpdateType.ShowAssignment, "CaseDiaryShowAssignments")
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens an action: a draft bill, cheque request or lodgement transfer in its own window, any
    ''' other action in the action window.
    ''' </summary>
    Private Sub ModifyExistingAction(ByVal oAction As CaseDiaryItem)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Select Case oAction.ACTIONCODE.Trim
            Case SystemActionCodes.DraftBill
                If oAction.DRAFTBILLNO <> 0 Then
                    StartPageTimer(mdtShowBillDetailEdit, 100)
                    Exit Sub
                End If
            Case SystemActionCodes.ChequeRequest
                If oAction.CHEQUEREQNO <> 0 Then
                    StartPageTimer(mdtShowChequeDetailEdit, 100)
                    Exit Sub
                End If
            Case SystemActionCodes.LodgementTransfer
                StartPageTimer(dtShowLodgementTransfer, 100)
                Exit Sub
        End Select
        ShowActionWindow("Modify", oAction.ACTIONID, StatusUpdateType.Action, "CaseDiaryModifyAction", oAction.DelegatedFE, oAction.FNCODE, oAction.COMPELETEORGENERATE)
    End Sub

    Private Sub mdtShowBillDetailEdit_Tick(sender As Object, e As EventArgs) Handles mdtShowBillDetailEdit.Tick
        StopTimer(mdtShowBillDetailEdit) : mdtShowBillDetailEdit = Nothing
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        Dim oWindow As Window = Window.GetWindow(Me)
        Globals.EditBill(oWindow, BillListItem.GetBill(oAction.DRAFTBILLNO))
        FetchAndSelectAction(oAction.ACTIONID)
    End Sub

    Private Sub mdtShowChequeDetailEdit_Tick(sender As Object, e As EventArgs) Handles mdtShowChequeDetailEdit.Tick
        StopTimer(mdtShowChequeDetailEdit) : mdtShowChequeDetailEdit = Nothing
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        Dim oCheque As ChequeListItem = ChequeListItem.GetCheque(oAction.CHEQUEREQNO)
        If oCheque Is Nothing Then Exit Sub
        Dim oWindow As New ChequeRequestWindow(oCheque) With {.Owner = Window.GetWindow(Me)}
        oWindow.ShowDialog()
        FetchAndSelectAction(oAction.ACTIONID)
    End Sub

    ''' <summary>
    ''' A lodgement transfer is shown in the matter's ledger.
    ''' </summary>
    Private Sub dtShowLodgementTransfer_Tick(sender As Object, e As EventArgs) Handles dtShowLodgementTransfer.Tick
        StopTimer(dtShowLodgementTransfer) : dtShowLodgementTransfer = Nothing
        Dim oWindow As Window = Window.GetWindow(Me)
        Globals.ShowACLedgerDialog(oWindow, Globals.oMainWindow.moCurrentMatter.MatterCode)
    End Sub

#End Region

#Region "Deleting, completing, taking and delegating"

    ''' <summary>
    ''' Deletes the focused action after the user confirms; an undertaking needs the undertaking
    ''' permission.
    ''' </summary>
    Private Sub bDeleteAction_Click(sender As Object, e As RoutedEventArgs) Handles bDeleteAction.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        If oAction.ACTIONTYPE = "U" And Globals.CanMaintainUndertakings = False Then
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            Exit Sub
        End If
        Dim sMessage As String = If(oAction.FNCODE = CurrentUser.msCurrentHandler, "ConfirmDeleteAction", "ConfirmDeleteOtherAction")
        Dim oButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
        If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString(sMessage), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 2) <> 1 Then Exit Sub
        If Not FileSharingGlobals.DeleteActionShares(oAction.ACTIONID) Then
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            Exit Sub
        End If
        Dim sResult As String = DiaryItem.DeleteAction(oAction.ACTIONID)
        If sResult <> "True" Then
            Globals.ShowMessage(Window.GetWindow(Me), sResult, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            Exit Sub
        End If
        If Globals.DoNotReloadGrids Then
            moDiaryItemsSource.RemoveItem(oAction)
        Else
            FetchDiaryAction(CaseDiaryRetrievalMode.Interactive)
        End If
    End Sub

    ''' <summary>
    ''' Completes the selected actions through the ribbon's Complete, which serves the diary too.
    ''' </summary>
    Private Sub bUpdateAction_Click(sender As Object, e As RoutedEventArgs) Handles bUpdateAction.Click
        Globals.oMainWindow.MainRibbonBar.grbHome.CompleteAction()
    End Sub

    ''' <summary>
    ''' Completes the focused action but keeps its action date.
    ''' </summary>
    Private Sub bHoldCompleteActionDate_Click(sender As Object, e As RoutedEventArgs) Handles bHoldCompleteActionDate.Click
        Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
        If oAction Is Nothing Then Exit Sub
        CompleteAction(oAction.ACTIONID, True, If(oAction.Arrangement = oAction.ChargeArrangement, "", oAction.Arrangement), "")
        FetchAndSelectAction(oAction.ACTIONID)
    End Sub

    ''' <summary>
    ''' Completes one action (TaskCompleteAction). The owner is asked for the next actions of the
    ''' plan unless the user turned the prompt off; sArrangement, when given, becomes the matter's
    ''' charge arrangement after the user agrees. Rows returned by the statement are errors and are
    ''' shown. With MakeFileReadonlyWhenComplete on, the attachments become read-only.
    ''' </summary>
    Public Sub CompleteAction(ByVal nActionID As Integer, ByVal bHoldDate As Boolean, ByVal sArrangement As String, ByVal sChargeArrangement As String)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim oAction As DataTable = Nothing
        Try
            oAction = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), {New OleDbParameter("@ACTIONID", nActionID)})
            If oAction Is Nothing OrElse oAction.Rows.Count = 0 OrElse oAction.Rows(0).Item("STATUS") <> 0 Then Exit Sub

            Dim recoTeam As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("TaskGetTeamCode"), {New OleDbParameter("@code", CurrentUser.msCurrentHandler)}, True)

            Dim sNextActions As New System.Text.StringBuilder(String.Empty)
            If oAction.Rows(0).Item("FNCODE") = CurrentUser.msCurrentHandler AndAlso
               Not CommonMethods.GetUserSettingsBool(CurrentUser.msCurrentHandler, "CompleteActionWhatNextPrompt", False) Then
                Dim aPro As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetNextActionCode"), {New OleDbParameter("@ActionCode", nActionID)})
                If aPro IsNot Nothing AndAlso aPro.Rows.Count <> 0 Then
                    If aPro.Rows(0)("NEXTACTIONOPTIONAL") = "N" Then
                        Dim x As New NextActionSelectionDialog(aPro, oAction.Rows(0).Item("Subject").ToString()) With {.Owner = Window.GetWindow(Me)}
                        If x.ShowDialog() = True Then
                            aPro = CACommon.NextActionXML
                            CACommon._NextActionXML = Nothing
                        End If
                    End If
                    If aPro IsNot Nothing AndAlso aPro.Rows.Count <> 0 Then
                        sNextActions.Append("<NA>")
                        For i As Integer = 0 To aPro.Rows.Count - 1
                            sNextActions.Append("<NextAction><Process>Y</Process>")
                            sNextActions.Append("<Decision>" & System.Security.SecurityElement.Escape(Convert.ToString(aPro.Rows(i)("Decision"))) & "</Decision>")
                            sNextActions.Append("<Code>" & System.Security.SecurityElement.Escape(Convert.ToString(aPro.Rows(i)("NextAction"))) & "</Code>")
                            sNextActions.Append("<Date>" & aPro.Rows(i)("On") & "</Date>")
                            sNextActions.Append("</NextAction>")
                        Next
                        sNextActions.Append("</NA>")
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(sArrangement) Then
                Dim oButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
                If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChargeArrangementUpdate", sChargeArrangement, sArrangement), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, oButtons, Nothing, 1) <> 1 Then
                    sArrangement = String.Empty
                End If
            End If

            Dim oParams(6) As OleDbParameter
            oParams(0) = New OleDbParameter("@ActionID", nActionID)
            oParams(1) = New OleDbParameter("@CurFee", CurrentUser.msCurrentHandler)
            oParams(2) = New OleDbParameter("@CurTeam", Convert.ToString(recoTeam))
            oParams(3) = New OleDbParameter("@NextActionsXML", sNextActions.ToString())
            oParams(4) = New OleDbParameter("@TakeOwnership", 0)
            oParams(5) = New OleDbParameter("@HoldDate", bHoldDate)
            oParams(6) = New OleDbParameter("@Arrangement", sArrangement)
            Dim dsRes As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("TaskCompleteAction"), oParams, True)
            If dsRes IsNot Nothing AndAlso dsRes.Rows.Count <> 0 Then
                For j As Integer = 0 To dsRes.Rows.Count - 1
                    Globals.ShowMessage(Window.GetWindow(Me), dsRes.Rows(j)("ErrorMsg").ToString, ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                Next
                Exit Sub
            End If

            If CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False) Then
                Dim oAttachments As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), {New OleDbParameter("@DIARYID", nActionID)})
                If oAttachments IsNot Nothing Then
                    For Each oRow As DataRow In oAttachments.Rows
                        Try
                            If NetworkSecurity.FileExists(oRow.Item("FILEPATH")) Then NetworkSecurity.FileSetAttributes(oRow.Item("FILEPATH"), IO.FileAttributes.ReadOnly)
                        Catch
                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            If oAction IsNot Nothing Then oAction.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The delegations of an action that were processed without a team are given the current
    ''' handler's team and today's date (CCUpdateDiaryDelegations).
    ''' </summary>
    Public Sub Updatedelegation(ByVal nActionID As Integer)
        Dim oParams(2) As OleDbParameter
        oParams(0) = New OleDbParameter("@ACTIONID", nActionID)
        oParams(1) = New OleDbParameter("@ASSIGNNO", 0)
        oParams(2) = New OleDbParameter("@STATUS", 2)
        Dim dtDelegations As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations"), oParams)
        If dtDelegations Is Nothing Then Exit Sub
        For Each dts As DataRow In dtDelegations.Rows
            If dts("DELTYPE").ToString.Trim = "Processed" AndAlso IsDBNull(dts("TEAM")) Then
                Dim oUpdate(6) As OleDbParameter
                oUpdate(0) = New OleDbParameter("@AssignNo", dts("ASSIGNNO"))
                oUpdate(1) = New OleDbParameter("@TEAM", CurrentUser.msCurrentHandlerTeam)
                oUpdate(2) = New OleDbParameter("@DATE", DateTime.Now.ToString("yyyyMMdd"))
                oUpdate(3) = New OleDbParameter("@TIME", Globals.ConvertToShortTime(DateTime.Now))
                oUpdate(4) = New OleDbParameter("@DUEDATE", DateTime.Now.ToString("yyyyMMdd"))
                oUpdate(5) = New OleDbParameter("@DUETIME", Globals.ConvertToShortTime(DateTime.Now))
                oUpdate(6) = New OleDbParameter("@STATUS", 2)
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CCUpdateDiaryDelegations"), oUpdate, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The current handler takes over the selected actions that are not completed.
    ''' </summary>
    Private Sub bTakeAction_Click(sender As Object, e As RoutedEventArgs) Handles bTakeAction.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Dim nLastActionID As Integer = 0
        For Each oRow As Object In grdDiary58.SelectedItems.ToList
            Dim oAction As CaseDiaryItem = TryCast(oRow, CaseDiaryItem)
            If oAction Is Nothing Then Continue For
            If oAction.FNCODE = CurrentUser.msCurrentHandler Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ActionAlreadyBelongs"), ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            ElseIf oAction.DStatus = "1" Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotTakeCompletedAction"), ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            Else
                DBCode.ExecuteNonQueryStayConnected("TakeAction", {CurrentUser.msCurrentHandler, CStr(oAction.ACTIONID)})
                nLastActionID = oAction.ACTIONID
            End If
        Next
        If nLastActionID <> 0 Then FetchAndSelectAction(nLastActionID)
    End Sub

#End Region

#Region "Pushing action dates"

    Private Sub bToDate_Click(sender As Object, e As RoutedEventArgs) Handles bToDate.Click
        PushToDate.EditValue = Nothing
        lblActionCount.Content = ""
        PopupPushDate.IsOpen = True
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        PopupPushDate.IsOpen = False
    End Sub

    ''' <summary>
    ''' Pushes the selected actions to the date picked in the popup (TaskPushDate with that date).
    ''' </summary>
    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        PopupPushDate.IsOpen = False
        If Not PushToDate.EditValue.HasValue Then Exit Sub
        PushSelectedActions(0, PushToDate.EditValue.Value)
    End Sub

    Private Sub bPlus7Days_Click(sender As Object, e As RoutedEventArgs) Handles bPlus7Days.Click
        PushSelectedActions(7, Nothing)
    End Sub

    Private Sub bPlus14Days_Click(sender As Object, e As RoutedEventArgs) Handles bPlus14Days.Click
        PushSelectedActions(14, Nothing)
    End Sub

    Private Sub bPlus31Days_Click(sender As Object, e As RoutedEventArgs) Handles bPlus31Days.Click
        PushSelectedActions(31, Nothing)
    End Sub

    ''' <summary>
    ''' Moves the selected actions on by a number of days, or to a date. Completed actions, and
    ''' actions delegated away from another handler, are refused; a push past the due date of an
    ''' action delegated by someone else needs AllowUsersChangeOthersActionDueDate.
    ''' </summary>
    Private Sub PushSelectedActions(ByVal nDays As Integer, ByVal dDate As Date?)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        Try
            Dim nLastActionID As Integer = 0
            For Each oRow As Object In grdDiary58.SelectedItems.ToList
                Dim oAction As CaseDiaryItem = TryCast(oRow, CaseDiaryItem)
                If oAction Is Nothing Then Continue For
                If oAction.COMPELETEORGENERATE = "C" OrElse (oAction.DELEGATIONSTATUS = 2 AndAlso oAction.FNCODE <> CurrentUser.msCurrentHandler) Then
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                    Exit For
                End If
                Dim bDelegated As Boolean = Not String.IsNullOrEmpty(oAction.DelegatedFE) AndAlso oAction.DelegatedFE <> oAction.FNCODE
                If bDelegated AndAlso oAction.FNCODE <> CurrentUser.msCurrentHandler AndAlso Not Globals.AllowUsersChangeOthersActionDueDate Then
                    Dim dNewDate As Date = If(dDate.HasValue, dDate.Value, oAction.DATE1.AddDays(nDays))
                    If dNewDate.Date > oAction.DUEDATE.Date Then
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                        Exit For
                    End If
                End If
                Dim mParameters(4) As OleDbParameter
                mParameters(0) = New OleDbParameter("@days", OleDbType.Integer) With {.Value = nDays}
                mParameters(1) = New OleDbParameter("@date", OleDbType.Date) With {.Value = If(dDate.HasValue, CObj(dDate.Value), DBNull.Value)}
                mParameters(2) = New OleDbParameter("@AssignNo", OleDbType.Integer) With {.Value = 0}
                mParameters(3) = New OleDbParameter("@ActionID", OleDbType.Integer) With {.Value = oAction.ACTIONID}
                mParameters(4) = New OleDbParameter("@Delegated", OleDbType.Integer) With {.Value = If(bDelegated, 1, 0)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), mParameters, True)
                nLastActionID = oAction.ACTIONID
            Next
            If nLastActionID <> 0 Then FetchAndSelectAction(nLastActionID)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Alarms"

    ''' <summary>
    ''' An alarm is set only on an action that is not completed.
    ''' </summary>
    Private Sub dtAlarmAction_Tick(sender As Object, e As EventArgs) Handles dtAlarmAction.Tick
        Try
            KillMyTimers(True)
            Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
            If oAction Is Nothing Then Exit Sub
            If oAction.DStatus <> "0" Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TakeAlarm"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            Else
                Dim oAF As New RMSetAlarmDialog(oAction.ACTIONID, "Action") With {.Owner = Window.GetWindow(Me)}
                oAF.ShowDialog()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub dtAlarmCase_Tick(sender As Object, e As EventArgs) Handles dtAlarmCase.Tick
        Try
            KillMyTimers(True)
            Dim oAF As New RMSetAlarmDialog(FocusedActionID(), "Case") With {.Owner = Window.GetWindow(Me)}
            oAF.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "E-mail and Outlook"

    Private Sub bviaOutlook_Click(sender As Object, e As RoutedEventArgs) Handles bviaOutlook.Click
        StopTimer(mdtDoApptOut)
        mdtDoApptOut = New System.Windows.Forms.Timer With {.Interval = 100, .Tag = "launch"}
        mdtDoApptOut.Start()
    End Sub

    ''' <summary>
    ''' The running Outlook, or a new one.
    ''' </summary>
    Friend Shared Function GetOutlook() As Object
        Try
            Return GetObject("", "Outlook.Application")
        Catch
        End Try
        Try
            Return CreateObject("Outlook.Application")
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The focused action as Outlook takes it (GetDairyInfoForOutLookTask).
    ''' </summary>
    Private Function FocusedActionForOutlook(ByRef nActionID As Integer) As DataRow
        nActionID = FocusedActionID()
        If nActionID = 0 Then Return Nothing
        Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetDairyInfoForOutLookTask"), {New OleDbParameter("@ACTIONID", nActionID)})
        If oDt Is Nothing OrElse oDt.Rows.Count = 0 Then Return Nothing
        Return oDt.Rows(0)
    End Function

    Private Shared Function OutlookBody(ByVal oRow As DataRow, ByVal nActionID As Integer) As String
        Return oRow("CASECODE").ToString & Environment.NewLine &
               oRow("Name").ToString & Environment.NewLine &
               oRow("MatterDescription").ToString & Environment.NewLine &
               "EvlavelID : " & nActionID.ToString & Environment.NewLine &
               oRow("Text1").ToString
    End Function

    ''' <summary>
    ''' A new Outlook item (0 an e-mail, 3 a task) about the focused action, whose row (GetDairyInfoForOutLookTask) and
    ''' id come back; Nothing without a focused action or without Outlook.
    ''' </summary>
    Private Function NewOutlookItem(ByVal nItemType As Integer, ByRef oRow As DataRow, ByRef nActionID As Integer) As Object
        oRow = FocusedActionForOutlook(nActionID)
        If oRow Is Nothing Then Return Nothing
        Dim oApp As Object = GetOutlook()
        If oApp Is Nothing Then Return Nothing
        Return oApp.CreateItem(nItemType)
    End Function

    ''' <summary>
    ''' An Outlook task for the focused action, addressed to its recipient, due on its due date.
    ''' </summary>
    Private Sub dtOutlook_Tick(sender As Object, e As EventArgs) Handles dtOutlook.Tick
        Try
            KillMyTimers(True)
            Dim nActionID As Integer
            Dim oRow As DataRow = Nothing
            Dim oItem As Object = NewOutlookItem(3, oRow, nActionID)
            If oItem Is Nothing Then Exit Sub
            oItem.Assign()
            oItem.Recipients.Add(If(oRow("ADDRESSTO").ToString.Trim.Length > 0, oRow("ADDRESSTO").ToString.Trim, "~"))
            oItem.Subject = If(oRow("ADDRESSTO").ToString.Trim.Length > 0, oRow("ADDRESSTO").ToString, oRow("TEXT1").ToString)
            oItem.Body = OutlookBody(oRow, nActionID)
            oItem.DueDate = oRow("DUEDATE").ToString
            oItem.ReminderTime = oItem.DueDate
            oItem.Importance = oRow("PRIORITY").ToString
            oItem.Save()
            oItem.Display()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An e-mail about the focused action, with its attachments, for the user to send.
    ''' </summary>
    Private Sub dtOutlookNew_Tick(sender As Object, e As EventArgs) Handles dtOutlookNew.Tick
        Try
            KillMyTimers(True)
            Dim nActionID As Integer
            Dim oRow As DataRow = Nothing
            Dim oItem As Object = NewOutlookItem(0, oRow, nActionID)
            If oItem Is Nothing Then Exit Sub
            Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
            oItem.Subject = If(oAction IsNot Nothing, oAction.SUBJECT, oRow("TEXT1").ToString)
            oItem.Body = OutlookBody(oRow, nActionID)
            If dtListofAttachments IsNot Nothing Then
                For Each oAttachment As DataRow In dtListofAttachments.Rows
                    If oAttachment("TYPE").ToString.Trim.ToUpper <> "FOL" AndAlso NetworkSecurity.FileExists(oAttachment("FILEPATH").ToString.Trim) Then
                        oItem.Attachments.Add(oAttachment("FILEPATH").ToString.Trim)
                    End If
                Next
            End If
            oItem.Display()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The e-mails that the action's template sets up, with the action's attachments.
    ''' </summary>
    Private Sub dtOutlookTemplate_Tick(sender As Object, e As EventArgs) Handles dtOutlookTemplate.Tick
        Try
            KillMyTimers(True)
            Dim nActionID As Integer = FocusedActionID()
            If nActionID <> 0 Then ProcessTemplateEmails(nActionID)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the action's attachments to DiaryItem for the e-mails of its action code's templates.
    ''' </summary>
    Private Sub ProcessTemplateEmails(ByVal nActionID As Integer)
        Dim oItem As New DiaryItem With {.ActionID = nActionID}
        Dim oDocItems As New List(Of NSDocItem)
        Dim sActionCode As String = TemplateActionCode
        Dim dtAttachments As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), {New OleDbParameter("@DIARYID", nActionID)})
        If dtAttachments IsNot Nothing Then
            For Each dr As DataRow In dtAttachments.Rows
                oDocItems.Add(New NSDocItem With {.IMDocID = dr("IMDocID").ToString, .FilePath = dr("FilePath").ToString, .Type = dr("TYPE").ToString.Trim.ToUpper,
                                                  .DocumentName = dr("Document").ToString, .TrackReference = CInt(dr("TrackReference"))})
            Next
        End If
        If String.IsNullOrEmpty(sActionCode) Then
            Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
            If oAction IsNot Nothing Then sActionCode = oAction.ACTIONCODE
        End If
        oItem.PrepareTemplateEmails(oDocItems, Globals.oMainWindow.moCurrentMatter.MatterCode, sActionCode)
    End Sub

    ''' <summary>
    ''' An appointment action in Outlook's calendar: shown for the user when asked from the menu,
    ''' only saved when a new appointment was added in the action window ("donotlaunch").
    ''' </summary>
    Private Sub mdtDoApptOut_Tick(sender As Object, e As EventArgs) Handles mdtDoApptOut.Tick
        Dim bDoNotLaunch As Boolean = (Convert.ToString(mdtDoApptOut.Tag) = "donotlaunch")
        StopTimer(mdtDoApptOut) : mdtDoApptOut = Nothing
        Try
            Dim nActionID As Integer
            Dim oRow As DataRow = FocusedActionForOutlook(nActionID)
            If oRow Is Nothing Then Exit Sub
            Dim oAction As CaseDiaryItem = GetFirstSelectedDiaryItem()
            Dim oApp As Object = GetOutlook()
            If oApp Is Nothing Then Exit Sub
            Dim oItem As Object = oApp.CreateItem(1)
            oItem.Subject = If(oAction IsNot Nothing, oAction.SUBJECT, oRow("TEXT1").ToString)
            oItem.Body = OutlookBody(oRow, nActionID)
            If oAction IsNot Nothing Then
                oItem.Start = oAction.DATE1
                oItem.End = oAction.DUEDATE
            End If
            oItem.Save()
            If Not bDoNotLaunch Then oItem.Display()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Documents of an action"

    ''' <summary>
    ''' Generates the documents of the selected actions; the documents added are shown unless the
    ''' generator leaves them open itself.
    ''' </summary>
    Private Sub dtGenerateDoc_Tick(sender As Object, e As EventArgs) Handles dtGenerateDoc.Tick
        Try
            KillMyTimers(True)
            If Not Globals.DocGenExists() Then
                Globals.DocGenMissing(Window.GetWindow(Me))
                Exit Sub
            End If
            Dim nLastActionID As Integer = 0
            For Each oRow As Object In grdDiary58.SelectedItems.ToList
                Dim oAction As CaseDiaryItem = TryCast(oRow, CaseDiaryItem)
                If oAction Is Nothing Then Continue For
                If oAction.ACTIONTYPE = "U" And Globals.CanMaintainUndertakings = False Then
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                    Continue For
                End If
                If Globals.GenerateDoc(oAction.ACTIONID, CurrentUser.msCurrentHandler, Window.GetWindow(Me)) Then
                    Updatedelegation(oAction.ACTIONID)
                    nLastActionID = oAction.ACTIONID
                End If
            Next
            If nLastActionID <> 0 Then
                FetchAndSelectAction(nLastActionID)
                If Not Globals.DotNetDocumentGeneratorActive AndAlso Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then
                    DoDiaryAttachmentGridBindAfterLoad(nLastActionID)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generates the documents of the focused action again.
    ''' </summary>
    Private Sub dtReGenerateDoc_Tick(sender As Object, e As EventArgs) Handles dtReGenerateDoc.Tick
        Try
            KillMyTimers(True)
            Dim nActionID As Integer = FocusedActionID()
            If nActionID <> 0 AndAlso Globals.GenerateDoc(nActionID, CurrentUser.msCurrentHandler, Window.GetWindow(Me)) Then
                Updatedelegation(nActionID)
                FetchAndSelectAction(nActionID)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Plays the dictation files of the focused action (TaskGetDictationFile).
    ''' </summary>
    Private Sub dtPlayDication_Tick(sender As Object, e As EventArgs) Handles dtPlayDication.Tick
        KillMyTimers(True)
        Try
            Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetDictationFile"), {New OleDbParameter("@Actionid", FocusedActionID())})
            If oDt Is Nothing OrElse oDt.Rows.Count = 0 Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DictationFileFoundorNot"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                Exit Sub
            End If
            Dim alDocs As New List(Of NSDocItem)()
            For Each oRow As DataRow In oDt.Rows
                If NetworkSecurity.FileExists(CStr(oRow("Filepath"))) Then
                    alDocs.Add(New NSDocItem With {.IMDocID = CStr(oRow("IMDocID")), .FilePath = CStr(oRow("Filepath")), .Type = CStr(oRow("TYPE")),
                                                   .DocumentName = CStr(oRow("DocumentName")), .TrackReference = CInt(oRow("TrackReference"))})
                Else
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                End If
            Next
            If alDocs.Count > 0 Then
                If moDocumentProcessor Is Nothing Then
                    moDocumentProcessor = New DocumentProcessor()
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                    moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                End If
                moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.Documents = alDocs
                moDocumentProcessor.DocumentOpen()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Copying and moving actions"

    ''' <summary>
    ''' Keeps the focused action for a later paste on this or another matter.
    ''' </summary>
    Private Sub bcopy_Click(sender As Object, e As RoutedEventArgs) Handles bcopy.Click
        mnPasteActionid = FocusedActionID()
        If Globals.oMainWindow.moCurrentAction IsNot Nothing Then Globals.oMainWindow.moCurrentAction.CopyActionID = mnPasteActionid.ToString
    End Sub

    ''' <summary>
    ''' Adds a copy of the copied action to the open matter (CopyDiaryAction).
    ''' </summary>
    Private Sub bpaste_Click(sender As Object, e As RoutedEventArgs) Handles bpaste.Click
        If mnPasteActionid = 0 OrElse Globals.oMainWindow.moCurrentMatter.Closed Then Exit Sub
        CopyActionToMatter(mnPasteActionid, Globals.oMainWindow.moCurrentMatter.MatterCode)
        FetchDiaryAction(CaseDiaryRetrievalMode.Interactive)
    End Sub

    Private Function CopyActionToMatter(ByVal nActionID As Integer, ByVal sMatterCode As String) As Integer
        Dim oParams As OleDbParameter() = {New OleDbParameter("@ACTIONID", nActionID),
                                           New OleDbParameter("@CASECODE", sMatterCode),
                                           New OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler)}
        Return CInt(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CopyDiaryAction"), oParams, True))
    End Function

    ''' <summary>
    ''' Copies the selected actions to a matter picked in the matter search.
    ''' </summary>
    Private Sub bcopyto_Click(sender As Object, e As RoutedEventArgs) Handles bcopyto.Click
        Dim sMatterCode As String = String.Empty
        Globals.DoMatterSearch(Window.GetWindow(Me), sMatterCode)
        If String.IsNullOrEmpty(sMatterCode) Then Exit Sub
        For Each oRow As Object In grdDiary58.SelectedItems.ToList
            Dim oAction As CaseDiaryItem = TryCast(oRow, CaseDiaryItem)
            If oAction IsNot Nothing Then CopyActionToMatter(oAction.ACTIONID, sMatterCode)
        Next
    End Sub

    ''' <summary>
    ''' Moves the selected actions to a matter picked in the matter search (DiaryItem.MoveActionsTo).
    ''' </summary>
    Private Sub bmoveto_Click(sender As Object, e As RoutedEventArgs) Handles bmoveto.Click
        Dim oActions As New List(Of DiaryItem)
        For Each oRow As Object In grdDiary58.SelectedItems.ToList
            Dim oAction As CaseDiaryItem = TryCast(oRow, CaseDiaryItem)
            If oAction IsNot Nothing Then oActions.Add(New DiaryItem With {.ActionID = oAction.ACTIONID})
        Next
        Dim nFirstActionID As Integer = 0
        Dim sToMatter As String = String.Empty
        If DiaryItem.MoveActionsTo(oActions, Window.GetWindow(Me), nFirstActionID, sToMatter) Then
            FetchDiaryAction(CaseDiaryRetrievalMode.Interactive)
        End If
    End Sub

#End Region

#Region "The case plan"

    Private Sub lstCasePlanActionList_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstCasePlanActionList.MouseDoubleClick
        StopTimer(mdtDoCasePlanDoubleClick)
        mdtDoCasePlanDoubleClick = New System.Windows.Forms.Timer With {.Interval = 100}
        mdtDoCasePlanDoubleClick.Start()
    End Sub

    ''' <summary>
    ''' Dragging a plan item with the left button down carries its row to the diary, where
    ''' grdDiary58_Drop adds it as an action.
    ''' </summary>
    Private Sub lstCasePlanActionList_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lstCasePlanActionList.MouseMove
        If e.LeftButton <> System.Windows.Input.MouseButtonState.Pressed Then Exit Sub
        ' A change of selection in the last quarter second is a click, not a drag.
        If DateTime.Now.Ticks - mdatLastCasePlanItemChange < TimeSpan.TicksPerMillisecond * 250 Then Exit Sub
        Dim oRowView As DataRowView = TryCast(lstCasePlanActionList.SelectedItem, DataRowView)
        If oRowView Is Nothing Then Exit Sub
        Dim oRow As DataRow = oRowView.Row
        If Not oRow.Table.Columns.Contains("WORKTYPE") AndAlso lkActionTypes.EditValue IsNot Nothing Then
            oRow.Table.Columns.Add("WORKTYPE", GetType(String), "'" & lkActionTypes.EditValue.ToString.Trim.Replace("'", "''") & "'")
        End If
        DragDrop.DoDragDrop(lstCasePlanActionList, New DataObject("System.Data.DataRow", oRow), DragDropEffects.Copy)
    End Sub

    ''' <summary>
    ''' The case plan's "Add to Case" adds the selected plan item, as a double click does.
    ''' </summary>
    Private Sub AddtoCasefromTemplatePreview()
        mdtDoCasePlanDoubleClick_Tick(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "Actions added from an attachment"

    ''' <summary>
    ''' Adds an open action on the open matter for the focused action's attachment, with the
    ''' focused action's subject; returns its id, or 0 when none was added.
    ''' </summary>
    Private Function Add() As Integer
        Dim sSubject As String = Convert.ToString(grdDiary58.GetFocusedRowCellValue("SUBJECT"))
        Return SaveDiaryEntry(0, "A", 0, sSubject)
    End Function

    ''' <summary>
    ''' Sets the type and subject of an action added for an attachment. With nClosePreviousAction
    ''' 1, the action the attachment came from is completed.
    ''' </summary>
    Private Sub AddDiary(ByVal nActionID As Integer, ByVal sActionType As String, ByVal sSubject As String, ByVal nClosePreviousAction As Integer)
        Dim nPreviousActionID As Integer = FocusedActionID()
        SaveDiaryEntry(nActionID, sActionType, 0, sSubject)
        If nClosePreviousAction = 1 AndAlso nPreviousActionID <> 0 AndAlso nPreviousActionID <> nActionID Then
            CompleteAction(nPreviousActionID, False, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Writes a diary action of the open matter, dated now for the current handler
    ''' (CCModifyDiaryDetails); nActionID 0 adds one (CCInsertDiaryDetails). Returns the action's id.
    ''' </summary>
    Private Function SaveDiaryEntry(ByVal nActionID As Integer, ByVal sActionType As String, ByVal nStatus As Integer, ByVal sSubject As String) As Integer
        Dim dateLocal As Date = Globals.GetUTCTime(Date.ParseExact(DateTime.Now.ToString("yyyyMMdd HH:mm"), "yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture))
        Dim nResult As New OleDbParameter("@Result", 0) With {.Size = 100, .Direction = ParameterDirection.Output}
        Dim aParam As OleDbParameter() = {
            New OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.MatterCode),
            New OleDbParameter("@DATE", dateLocal),
            New OleDbParameter("@STATUS", nStatus),
            New OleDbParameter("@ACTIONCODE", ""),
            New OleDbParameter("@ACTIONSTATUS", DBNull.Value),
            New OleDbParameter("@ACTIONTYPE", sActionType),
            New OleDbParameter("@PROCESSTYPE", DBNull.Value),
            New OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler),
            New OleDbParameter("@TEAMCODE", CurrentUser.msCurrentHandlerTeam),
            New OleDbParameter("@TEXT1", sSubject),
            New OleDbParameter("@TEXT2", DBNull.Value),
            New OleDbParameter("@DELEGATEDFNR", DBNull.Value),
            New OleDbParameter("@DELEGATEDDATE", DBNull.Value),
            New OleDbParameter("@DELEGATEDBACKDATE", DBNull.Value),
            New OleDbParameter("@DEFERRED", DBNull.Value),
            New OleDbParameter("@DUEDATE", DBNull.Value),
            New OleDbParameter("@PUBLISH", "N"),
            New OleDbParameter("@DYSTARTTIME", Globals.ConvertToShortTime(Now)),
            New OleDbParameter("@DYENDTIME", Globals.ConvertToShortTime(Now)),
            New OleDbParameter("@DURATION", 0),
            New OleDbParameter("@ACTIONID", nActionID),
            New OleDbParameter("@ORGINALACTIONID", 0),
            New OleDbParameter("@PRIORITY", "N"),
            New OleDbParameter("@HIGHLIGHTED", "N"),
            New OleDbParameter("@MILESTEONETYPE", DBNull.Value),
            New OleDbParameter("@ATTACHMENTS", "N"),
            New OleDbParameter("@PROCESSSTATUS", 0),
            New OleDbParameter("@WORKPROCESS", 0),
            New OleDbParameter("@BILLABLE", 0),
            New OleDbParameter("@BILLDESCRIPTION", DBNull.Value),
            New OleDbParameter("@EMAILADDRESS", DBNull.Value),
            New OleDbParameter("@ADDRESSTO", DBNull.Value),
            New OleDbParameter("@CCTo", DBNull.Value),
            New OleDbParameter("@BCCTo", DBNull.Value),
            New OleDbParameter("@EMAIL", DBNull.Value),
            New OleDbParameter("@SUBJECT", sSubject),
            New OleDbParameter("@DELEGATIONSTATUS", 0),
            New OleDbParameter("@DRAFTBILLNO", DBNull.Value),
            New OleDbParameter("@CHEQUEREQNO", DBNull.Value),
            New OleDbParameter("@TxmSent", 0),
            New OleDbParameter("@Location", DBNull.Value),
            New OleDbParameter("@HearingType", DBNull.Value),
            New OleDbParameter("@ForCopy", DBNull.Value),
            New OleDbParameter("@TxmDate", DBNull.Value),
            New OleDbParameter("@TxmSeqNo", DBNull.Value),
            New OleDbParameter("@Flag", 0),
            New OleDbParameter("@KYC", "N"),
            nResult}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(If(nActionID = 0, "CCInsertDiaryDetails", "CCModifyDiaryDetails")), aParam, True)
        Dim nNewActionID As Integer = 0
        Integer.TryParse(Convert.ToString(nResult.Value), nNewActionID)
        Return If(nActionID <> 0, nActionID, nNewActionID)
    End Function

    ''' <summary>
    ''' The ID code picked in the popup names the identity action added for the attachment.
    ''' </summary>
    Private Sub btnIDCode_Click(sender As Object, e As RoutedEventArgs) Handles btnIDCode.Click
        PopupIDCode.IsOpen = False
        If mnIdActionID = 0 Then Exit Sub
        Dim sIDCode As String = Convert.ToString(lkIDCode.DisplayText).Trim
        If sIDCode = String.Empty Then sIDCode = Convert.ToString(grdDiary58.GetFocusedRowCellValue("SUBJECT"))
        AddDiary(mnIdActionID, msAddIdActionType, sIDCode, 0)
        FetchAndSelectAction(mnIdActionID)
        mnIdActionID = 0
    End Sub

    ''' <summary>
    ''' Without an ID code the identity action stays as added.
    ''' </summary>
    Private Sub btnIDCodeCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnIDCodeCancel.Click
        PopupIDCode.IsOpen = False
        If mnIdActionID <> 0 Then FetchAndSelectAction(mnIdActionID)
        mnIdActionID = 0
    End Sub

#End Region

#Region "Export of the diary"

    Private Sub bExportPDF_Click(sender As Object, e As RoutedEventArgs) Handles bExportPDF.Click
        SaveFile(0)
    End Sub

    Private Sub bExportTxt_Click(sender As Object, e As RoutedEventArgs) Handles bExportTxt.Click
        SaveFile(1)
    End Sub

    Private Sub bExportRTF_Click(sender As Object, e As RoutedEventArgs) Handles bExportRTF.Click
        SaveFile(2)
    End Sub

    Private Sub bExportExcel_Click(sender As Object, e As RoutedEventArgs) Handles bExportExcel.Click
        SaveFile(3)
    End Sub

    ''' <summary>
    ''' Exports the diary as shown to a file the user names: 0 PDF, 1 text, 2 RTF, 3 Excel.
    ''' </summary>
    Public Sub SaveFile(ByVal nFileType As Integer)
        Try
            Dim oSaveFileDialog As New Forms.SaveFileDialog With {.RestoreDirectory = True}
            Select Case nFileType
                Case 0 : oSaveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1 : oSaveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2 : oSaveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3
                    oSaveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
                    oSaveFileDialog.FilterIndex = 2
            End Select
            If oSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) <> Forms.DialogResult.OK Then Exit Sub
            Dim sPath As String = oSaveFileDialog.FileName
            Select Case nFileType
                Case 0, 2
                    Dim oLink As New DevExpress.Xpf.Printing.PrintableControlLink(dxgTaskView)
                    oLink.Landscape = True
                    oLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                    oLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                    oLink.CreateDocument()
                    If nFileType = 0 Then oLink.ExportToPdf(sPath) Else oLink.ExportToRtf(sPath)
                Case 1
                    dxgTaskView.ExportToText(sPath)
                Case 3
                    If IO.Path.GetExtension(sPath).ToLower = ".xls" Then
                        dxgTaskView.ExportToXls(sPath)
                    Else
                        dxgTaskView.ExportToXlsx(sPath)
                    End If
            End Select
            If NetworkSecurity.FileExists(sPath) Then Process.Start(sPath)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
        End Try
    End Sub

#End Region

End Class
