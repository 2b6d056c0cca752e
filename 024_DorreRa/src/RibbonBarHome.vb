' Home ribbon bar control that opens diary entry windows and completes diary actions on whichever
' page is visible in the main window's center grid. Each action method scans gCenterPage.Children
' for the first TasksMain, CaseDiaryPage and TasksCalenderView and checks which one is visible.
' The add methods open a non-modal DiaryActionWindow owned by this control's window, and pass it a
' TaskAddActionData that carries one TaskAddActionResult created lazily and kept on this instance.
' CompleteAction picks the task grid, then the case diary, then the calendar, in that order of
' priority. RefreshDataContext reapplies the current user's control access.
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar


    Public Shared Event RestartSelectedTimer As RestartSelectedTimerEventHandler

    Public Shared goScanCaptureMain As ScanCapture.MainWindow = Nothing

#Region "Declarations"
    Private Shared WithEvents moDocAssistTester As DocAssistTesterWindow

    Private WithEvents m_oME As Window

    Private WithEvents tmrClickedRibbonBarItem As System.Windows.Forms.Timer

    Private WithEvents m_oPopupUndertakingsOwner As Window
    Private WithEvents m_oPopupPrintTimeLedgerOwner As Window
    Private WithEvents m_oPopupSearchSelectOwner As Window
    Private WithEvents m_oPopupNewItemOwner As Window
    Private WithEvents m_oPopupNewAMLOwner As Window
    Private WithEvents dtShowPopup As System.Windows.Forms.Timer
    Private WithEvents dtProcessLabelButton As System.Windows.Forms.Timer

    ''' <summary>
    ''' Created on first use by AddNewAction or ActionAddSub and then reused, so every window this
    ''' instance opens is handed the same result object.
    ''' </summary>
    Private WithEvents oTasksAddActionResult As TaskAddActionResult
#End Region

    ''' <summary>
    ''' Applies the current user's access rules to this control; the rules and how they are applied
    ''' live in CurrentUser.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

#Region "Actions"
    ''' <summary>
    ''' Opens a new Action entry window. Of the three pages it looks up, only whether the case diary
    ''' is visible changes what the window receives.
    ''' </summary>
    Public Sub AddNewAction()
        'Add new action
        'If tasks/case diary open
        Dim oTasksMain As TasksMain = Nothing
        ' The Nothing check keeps the first TasksMain child; any later TasksMain children are
        ' passed over. The two loops below work the same way for their page types.
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasksMain Is Nothing Then
                oTasksMain = TryCast(obj, TasksMain)
            End If
        Next
        Dim oCaseDiaryPage As CaseDiaryPage = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCaseDiaryPage Is Nothing Then
                oCaseDiaryPage = TryCast(obj, CaseDiaryPage)
            End If
        Next
        Dim oCalendarView As TasksCalenderView = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCalendarView Is Nothing Then
                oCalendarView = TryCast(obj, TasksCalenderView)
            End If
        Next
        Dim bCaseDiaryView As Boolean = False
        If oTasksMain IsNot Nothing Then
            If oTasksMain.Visibility = Visibility.Visible Then
            End If
        End If
        If oCaseDiaryPage IsNot Nothing Then
            If oCaseDiaryPage.Visibility = Visibility.Visible Then
                bCaseDiaryView = True
            End If
        End If
        If oCalendarView IsNot Nothing Then
            If oCalendarView.Visibility = Visibility.Visible Then
            End If
        End If

        'If So on the Action button set the owner to the App.xaml window
        'and the child object as the newtaskpopup from grid or calendar selected instance
        Dim sOption As String = "ADD"
        Dim iActID As Integer = 0
        ' When the shared TasksMain.resvalue is non-empty, its second "**"-separated part becomes
        ' the original action ID. For example, "A**42" gives 42. A value with no "**" raises an
        ' index error, and a number above the Integer range overflows in CInt.
        If TasksMain.resvalue <> "" Then
            iActID = CInt(Convert.ToInt64(Split(TasksMain.resvalue, "**")(1)))
        End If
        ' The window is created in ADD mode with the Action status type, the derived action ID and
        ' blank values for the remaining arguments.
        Dim ofrm As New DiaryActionWindow(sOption, iActID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
        ofrm.Owner = Window.GetWindow(Me)

        If oTasksAddActionResult Is Nothing Then
            oTasksAddActionResult = New TaskAddActionResult()
        End If
        Dim oTasksDataToAdd As New TaskAddActionData()
        ' FromAction tags the request so the receiver can tell which ribbon command started it.
        oTasksDataToAdd.FromAction = "RibbonBarHomeAddNewAction"
        oTasksDataToAdd.OriginalActionID = iActID
        oTasksDataToAdd.oTaskAddActionResult = oTasksAddActionResult
        ofrm.oTasksAddActionData = oTasksDataToAdd

        ' Only when the case diary is visible does the window get that page's diary item source.
        ' Otherwise the field is left unset.
        If bCaseDiaryView Then
            ofrm.oCaseDiaryItemSource = oCaseDiaryPage.moDiaryItemsSource
        End If
        ' Show is non-modal, so this method returns at once and the result arrives later through
        ' the shared result object.
        ofrm.Show()

    End Sub

    ''' <summary>
    ''' Completes the selected action or actions on the visible page. If more than one page is
    ''' visible, the task grid wins, then the case diary, then the calendar. If none is visible,
    ''' nothing happens.
    ''' </summary>
    Public Sub CompleteAction()

        Dim oTasksMain As TasksMain = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasksMain Is Nothing Then
                oTasksMain = TryCast(obj, TasksMain)
            End If
        Next
        Dim oCaseDiaryPage As CaseDiaryPage = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCaseDiaryPage Is Nothing Then
                oCaseDiaryPage = TryCast(obj, CaseDiaryPage)
            End If
        Next
        Dim oCalendarView As TasksCalenderView = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCalendarView Is Nothing Then
                oCalendarView = TryCast(obj, TasksCalenderView)
            End If
        Next

        'Figure out which tab is being viewed
        Dim bTaskGridView As Boolean = False
        Dim bCaseDiaryView As Boolean = False
        Dim bCalView As Boolean = False

        If oTasksMain IsNot Nothing Then
            If oTasksMain.Visibility = Visibility.Visible Then
                bTaskGridView = True
            End If
        End If
        If oCaseDiaryPage IsNot Nothing Then
            If oCaseDiaryPage.Visibility = Visibility.Visible Then
                bCaseDiaryView = True
            End If
        End If
        If oCalendarView IsNot Nothing Then
            If oCalendarView.Visibility = Visibility.Visible Then
                bCalView = True
            End If
        End If

        If bTaskGridView Then
            'Call the SelectDiaryItem so highlighted item is the one selected for next action
            If oTasksMain.dxgDiary.VisibleRowCount = 0 AndAlso oTasksMain.dxgDiary.SelectedItem Is Nothing Then
                Dim asButs As New List(Of String)
                asButs.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordFound"), "Tasks Main", MessageDialog.IconType.Exclamation, asButs, Nothing, 1)
                Exit Sub
            Else
                If oTasksMain.dxgDiary.SelectedItem Is Nothing Then
                    ' When nothing is selected, SelectDiaryItem(0) is called. The check that
                    ' follows completes only if that call produced a selection.
                    oTasksMain.SelectDiaryItem(0)
                End If
                If oTasksMain.dxgDiary.SelectedItem IsNot Nothing Then
                    'Clicked from DroppedMenus or clicked from CaseDiary BarItem.
                    oTasksMain.CompleteAction(False)
                End If
            End If

        ElseIf bCaseDiaryView Then
            ' Here the warning depends only on the visible row count; the selection is not
            ' checked.
            If oCaseDiaryPage.grdDiary58.VisibleRowCount = 0 Then
                Dim asButs As New List(Of String)
                asButs.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordFound"), Globals.CaseLabel + " Diary", MessageDialog.IconType.Exclamation, asButs, Nothing, 1)
                Exit Sub
            Else
                If oCaseDiaryPage.grdDiary58.SelectedItem Is Nothing Then
                    oCaseDiaryPage.SelectDiaryItem(0)
                End If
                If oCaseDiaryPage.grdDiary58.SelectedItem IsNot Nothing Then
                    Dim sActionIDs As String = String.Empty
                    Dim sActionTypes As String = String.Empty
                    Dim sActionArrangementTypes As String = String.Empty
                    Dim sChargeArrangement As String = String.Empty
                    ' Maps ACTIONID to each selected CaseDiaryItem. These entries are reloaded at
                    ' the end when grid reloads are suppressed. Two selected items with the same
                    ' ACTIONID would make Add throw.
                    Dim diaryDetails As New Dictionary(Of Integer, CaseDiaryItem)

                    For Each rw As Object In oCaseDiaryPage.grdDiary58.SelectedItems
                        Dim diaryItem As CaseDiaryItem = TryCast(rw, CaseDiaryItem)
                        If diaryItem IsNot Nothing Then
                            diaryDetails.Add(diaryItem.ACTIONID, diaryItem)
                        End If
                    Next

                    ' Builds a comma-joined list with one "id*type*arrangement*charge" entry per
                    ' selected row handle. For example, rows 12 (type A, arrangement X, charge X)
                    ' and 15 (type S, arrangement Y, charge Z) give "12*A*X*X,15*S*Y*Z". A comma
                    ' or asterisk inside a cell value would shift the fields when the list is
                    ' split later.
                    For Each iRowHandle As Integer In oCaseDiaryPage.grdDiary58.GetSelectedRowHandles()
                        'rewritten to enable multiple completes using new complete action code
                        If sActionIDs = "" Then
                            sActionIDs = oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ACTIONID").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ACTIONTYPE").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "Arrangement").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ChargeArrangement").ToString()
                        Else
                            sActionIDs = sActionIDs + "," + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ACTIONID").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ACTIONTYPE").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "Arrangement").ToString() + "*" + oCaseDiaryPage.grdDiary58.GetCellValue(iRowHandle, "ChargeArrangement").ToString()
                        End If
                    Next
                    For Each value As String In sActionIDs.Split(","c)
                        Dim sAction As String = value
                        ' Starts True and is cleared only when a completion actually runs. If it
                        ' is still True after the branches, the item is dropped from diaryDetails
                        ' so it is not reloaded.
                        Dim bHasCompleteActionFired As Boolean = True

                        Dim sActionValue() As String = sAction.Split("*"c)
                        Dim sParamActionID As String = sActionValue(0)
                        sActionTypes = sActionValue(1)
                        sActionArrangementTypes = sActionValue(2)
                        sChargeArrangement = sActionValue(3)

                        ' A "U" action type is skipped and left out of the reload below; later
                        ' items are still completed.
                        If sActionTypes = "U" Then
                            diaryDetails.Remove(CInt(sParamActionID))
                            Continue For
                        End If

                        ' Saves the grid layout before each completion. This happens every time
                        ' round the loop, because each completion may refetch the grid.
                        oCaseDiaryPage.StoreCasediaryLayout()

                        ' Statute-date ("S") actions need explicit confirmation. ShowMessage
                        ' returns 1 for the first button (Yes); any other result skips the action.
                        If sActionTypes = "S" Then
                            Dim sButtons As New List(Of String)
                            sButtons.Add(KHSkin.GetResourceString("YesButton"))
                            sButtons.Add(KHSkin.GetResourceString("NoButton"))

                            Dim iDoDelete As Integer = Globals.ShowMessage(Window.GetWindow(Me), "Are you sure you want complete the statute date on this " + Globals.CaseLabel, ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, sButtons, Nothing, 2)

                            Select Case iDoDelete
                                Case 1
                                    ' This completes the selected action once, when its visible row
                                    ' is a statute date with DStatus 0. If there is no such row,
                                    ' nothing is completed even after Yes.
                                    For iRowCaseDiary As Integer = 0 To oCaseDiaryPage.grdDiary58.VisibleRowCount - 1
                                        ' Looks through the visible rows for one that has this
                                        ' ACTIONID, is type S and has DStatus 0. The match uses
                                        ' string comparison of the ID, so "12" matches only "12".
                                        If Convert.ToString(oCaseDiaryPage.grdDiary58.GetCellValue(iRowCaseDiary, "ACTIONID")) = sParamActionID AndAlso Convert.ToString(oCaseDiaryPage.grdDiary58.GetCellValue(iRowCaseDiary, "ACTIONTYPE")) = "S" And Convert.ToInt64(oCaseDiaryPage.grdDiary58.GetCellValue(iRowCaseDiary, "DStatus")) = 0 Then
                                            ' The arrangement is sent as empty when it equals the
                                            ' charge arrangement. For example, X and X send "",
                                            ' while Y and Z send "Y".
                                            oCaseDiaryPage.CompleteAction(CInt(sParamActionID), False, If(sActionArrangementTypes = sChargeArrangement, "", sActionArrangementTypes), "")
                                            bHasCompleteActionFired = False
                                            ' With reloads allowed, the grid is refetched right
                                            ' after each completion. Otherwise the reload waits
                                            ' for the per-item Reload pass after the loop.
                                            If Globals.DoNotReloadGrids = False Then
                                                oCaseDiaryPage.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Case Else
                            End Select
                        Else
                            ' Types other than S and U are completed without confirmation, using
                            ' the same rule for the arrangement value.
                            oCaseDiaryPage.CompleteAction(CInt(sParamActionID), False, If(sActionArrangementTypes = sChargeArrangement, "", sActionArrangementTypes), "")
                            bHasCompleteActionFired = False
                            If Globals.DoNotReloadGrids = False Then

                                oCaseDiaryPage.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
                                ' With the ActionScrollTop user setting on, the first visible
                                ' row's action is selected. With it off, the just-completed action
                                ' is selected again.
                                If CommonMethods.GetUserSettingsBool(CurrentUser.msCurrentHandler, "ActionScrollTop", False) Then
                                    If oCaseDiaryPage.grdDiary58.VisibleRowCount > 0 Then  'only scroll to top
                                        oCaseDiaryPage.SelectDiaryItem(CInt(oCaseDiaryPage.grdDiary58.GetCellValue(0, "ACTIONID")))
                                    End If
                                Else
                                    oCaseDiaryPage.SelectDiaryItem(CInt(sParamActionID))
                                End If
                            End If
                        End If

                        If bHasCompleteActionFired Then
                            diaryDetails.Remove(CInt(sParamActionID))
                        End If

                    Next value

                    ' Runs only when grid reloads are suppressed. Each item still in diaryDetails,
                    ' meaning each one that was completed, reloads itself instead of the whole
                    ' grid being refetched.
                    If Globals.DoNotReloadGrids Then
                        For Each key As Integer In diaryDetails.Keys
                            diaryDetails(key).Reload()
                        Next key

                    End If

                End If
            End If

        ElseIf bCalView Then
            ' The warning depends only on whether any appointment is selected.
            If oCalendarView.scTasks.SelectedAppointments.Count = 0 Then
                Dim asButs As New List(Of String)
                asButs.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordFound"), "Calendar View", MessageDialog.IconType.Exclamation, asButs, Nothing, 1)
                Exit Sub
            Else
                ' Only the first selected appointment is checked. An Id of 0 means nothing is
                ' completed and no message is shown.
                If Not oCalendarView.scTasks.SelectedAppointments(0).Id = 0 Then
                    'Clicked from DroppedMenus or clicked from CaseDiary BarItem.
                    oCalendarView.CompleteAction(False)
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Opens a new entry window of the given status type. Unlike AddNewAction, the original action
    ''' ID is always 0 and TasksMain.resvalue is not read.
    ''' </summary>
    Public Sub ActionAddSub(iSts As StatusUpdateType)

        Dim oTasksMain As TasksMain = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasksMain Is Nothing Then
                oTasksMain = TryCast(obj, TasksMain)
            End If
        Next
        Dim oCaseDiaryPage As CaseDiaryPage = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCaseDiaryPage Is Nothing Then
                oCaseDiaryPage = TryCast(obj, CaseDiaryPage)
            End If
        Next
        Dim oCalendarView As TasksCalenderView = Nothing
        For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oCalendarView Is Nothing Then
                oCalendarView = TryCast(obj, TasksCalenderView)
            End If
        Next
        Dim bCaseDiaryView As Boolean = False
        If oTasksMain IsNot Nothing Then
            If oTasksMain.Visibility = Visibility.Visible Then
            End If
        End If
        If oCaseDiaryPage IsNot Nothing Then
            If oCaseDiaryPage.Visibility = Visibility.Visible Then
                bCaseDiaryView = True
            End If
        End If
        If oCalendarView IsNot Nothing Then
            If oCalendarView.Visibility = Visibility.Visible Then
            End If
        End If

        'If So on the Action button set the owner to the App.xaml window
        'and the child object as the newtaskpopup from grid or calendar selected instance
        Dim sOption As String = "ADD"
        Dim iActID As Integer = 0
        Dim ofrm As New DiaryActionWindow(sOption, iActID, iSts, 0, "", "", "", "", "", "", "", False)
        ofrm.Owner = Window.GetWindow(Me)

        If oTasksAddActionResult Is Nothing Then
            oTasksAddActionResult = New TaskAddActionResult()
        End If
        Dim oTasksDataToAdd As New TaskAddActionData()
        ' Appointments get their own FromAction tag; notes, phone messages and any other type
        ' share the generic tag.
        If iSts = StatusUpdateType.Appointment Then
            oTasksDataToAdd.FromAction = "RibbonBarHomeActionAddAppointment"
        Else
            oTasksDataToAdd.FromAction = "RibbonBarHomeActionAddSub"
        End If
        oTasksDataToAdd.OriginalActionID = iActID
        oTasksDataToAdd.oTaskAddActionResult = oTasksAddActionResult
        ofrm.oTasksAddActionData = oTasksDataToAdd

        ' As in AddNewAction, the case diary item source is passed only when that page is visible.
        If bCaseDiaryView Then
            ofrm.oCaseDiaryItemSource = oCaseDiaryPage.moDiaryItemsSource
        End If
        ofrm.Show()

    End Sub

    ''' <summary>
    ''' These three wrappers differ only in the status type they pass to ActionAddSub.
    ''' </summary>
    Public Sub AddNewNote()
        ActionAddSub(StatusUpdateType.Note)
    End Sub

    Public Sub AddPhoneMessage()
        ActionAddSub(StatusUpdateType.PhoneMessage)
    End Sub

    Public Sub AddAppointment()
        ActionAddSub(StatusUpdateType.Appointment)
    End Sub
#End Region

End Class
