' Restores the task calendar's saved layout, opens the add windows from the calendar menu, and
' moves a selected appointment to a new date. LoadLayout reads the stored scheduler XML for the
' current handler and pulls out the preview, action and attach sections. It then sets the preview
' pane state and width, and reapplies a saved action filter and view type from user settings. Each
' add handler stops timers, opens a DiaryActionWindow for the selected interval, and gives it a
' TaskAddActionData that shares the one oTasksAddActionResult field. The push-date popup checks
' fields of the selected appointment's pipe-delimited Location string, runs the TaskPushDate
' statement through DelegatedFEPushAction or PushtoNewDate, and then reloads the calendar.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Math
Imports System.Xml
Imports KHPreviewControl
Imports DevExpress.XtraScheduler
Imports System.Drawing
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Utils
Imports DevExpress.DXperience.Demos
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Core
Imports System.Windows.Media.Animation
Imports ExpressionBlendHelpers.Behaviors.Animated
Imports CommonMethods
Imports DevExpress.XtraPrinting
Imports NDde.Client
Imports TelleVia
Partial Public Class TasksCalenderView
    Inherits UserControl
    Implements ICenterForm

    ''' <summary>
    ''' Applies the stored layout only while DatabaseWindow.TaskCalendarLoadLayout is True. When the
    ''' flag is False, nothing here runs, including the filter and view restore at the end.
    ''' </summary>
    Public Sub LoadLayout()
        If DatabaseWindow.TaskCalendarLoadLayout Then
            ' The settings row is found by three values: the current handler, the control name
            ' "scTasks" and the owner "TaskCalendarView".
            Dim userParam() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
                            New OleDb.OleDbParameter("@ControlName", "scTasks"), _
                            New OleDb.OleDbParameter("@OwnerName", "TaskCalendarView")}
            ' ExecuteScalar gives back the saved XML as a string. It can be empty or malformed,
            ' which the Try below allows for.
            Dim XMLLayoutValue As String = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryGetSettings"), userParam, True)
            Dim strPreviewState As String = ""
            Dim mlPreviewWidth As Integer = 300
            Dim oRoot As XmlDocument = New XmlDocument()
            ' A parse failure is swallowed and leaves oRoot empty. SelectSingleNode then returns
            ' Nothing, so the final Else applies the defaults "Auto Hide" and width 300.
            Try
                oRoot.LoadXml(XMLLayoutValue)
            Catch
            End Try
            ' PreviewSettings, ActionSettings and AttachSettings are custom children of the
            ' XtraSerializer root. Each one is read and then removed from the DOM.
            If Not oRoot.SelectSingleNode("XtraSerializer") Is Nothing Then
                Dim oPreviewSettings As XmlElement = oRoot.SelectSingleNode("XtraSerializer/" & "PreviewSettings")
                If Not oPreviewSettings Is Nothing Then
                    'Load the collapse state to current document
                    Dim oCollapseState As XmlElement = oPreviewSettings.SelectSingleNode("PreviewState")
                    ' A missing PreviewState counts as "Auto Hide". Any value other than "Docked"
                    ' gets the same collapsed treatment below.
                    If oCollapseState Is Nothing Then
                        strPreviewState = "Auto Hide"
                    Else
                        strPreviewState = oCollapseState.InnerText
                    End If

                    'Load the width of the current document
                    mlPreviewWidth = 300
                    Dim oProcessWidth As XmlElement = oPreviewSettings.SelectSingleNode("PreviewWidth")
                    If Not oProcessWidth Is Nothing Then
                        Try
                            ' InnerText is converted to Integer implicitly. "450" gives 450, while
                            ' non-numeric text throws, the error is swallowed, and the width stays
                            ' 300.
                            mlPreviewWidth = oProcessWidth.InnerText
                        Catch
                        End Try
                    End If

                    ' Removing the element means oRoot.InnerXml afterwards holds only the
                    ' remaining serializer content.
                    oRoot.SelectSingleNode("XtraSerializer").RemoveChild(oPreviewSettings)
                    XMLLayoutValue = oRoot.InnerXml
                Else
                    ' Each later section writes XMLLayoutValue again, either as the current
                    ' InnerXml or as empty. The AttachSettings branch therefore decides its final
                    ' value.
                    XMLLayoutValue = ""
                    mlPreviewWidth = 300
                    strPreviewState = "Auto Hide"
                End If

                ' ActionSettings follows the same read-then-remove pattern as the preview section.
                Dim oActionSettings As XmlElement = oRoot.SelectSingleNode("XtraSerializer/" & "ActionSettings")
                If Not oActionSettings Is Nothing Then
                    'Load the collapse state
                    Dim oCollapseState As XmlElement = oActionSettings.SelectSingleNode("ActionState")
                    Dim strActionState As String
                    If Not oCollapseState Is Nothing Then
                        strActionState = oCollapseState.InnerText
                    End If

                    Dim oCurrentWidth As XmlElement = oActionSettings.SelectSingleNode("ActionWidth")
                    Dim lTempWidth As Integer

                    If Not oCurrentWidth Is Nothing Then
                        Try
                            ' Empty or whitespace-only text is skipped, so lTempWidth keeps its
                            ' default of 0. Non-numeric text throws inside the Try and is ignored.
                            If Not String.IsNullOrEmpty(oCurrentWidth.InnerText.ToString.Trim) Then
                                lTempWidth = oCurrentWidth.InnerText
                            End If
                        Catch
                        End Try
                    End If

                    ' Removing this node keeps it out of the XML text stored in XMLLayoutValue.
                    oRoot.SelectSingleNode("XtraSerializer").RemoveChild(oActionSettings)
                    XMLLayoutValue = oRoot.InnerXml

                Else
                    XMLLayoutValue = ""
                End If

                ' AttachSettings is handled the same way; only its state text is read before it is
                ' removed.
                Dim oAttachSettings As XmlElement = oRoot.SelectSingleNode("XtraSerializer/" & "AttachSettings")
                If Not oAttachSettings Is Nothing Then
                    'Load the collapse state
                    Dim oCollapseState As XmlElement = oAttachSettings.SelectSingleNode("AttachState")
                    Dim strAttachState As String
                    If Not oCollapseState Is Nothing Then
                        strAttachState = oCollapseState.InnerText
                    End If

                    oRoot.SelectSingleNode("XtraSerializer").RemoveChild(oAttachSettings)
                    XMLLayoutValue = oRoot.InnerXml
                Else
                    XMLLayoutValue = ""
                End If

            Else
                ' No XtraSerializer root, including XML that failed to parse: the pane starts
                ' collapsed at the default width and the layout string is cleared.
                strPreviewState = "Auto Hide"
                mlPreviewWidth = 300
                XMLLayoutValue = ""
            End If

            ' "Docked" shows the preview border and splitter, hides the toggle strip, swaps the
            ' pin icons and reloads the preview. Every other state does the reverse.
            If strPreviewState = "Docked" Then
                gPreviewToggle.Visibility = Windows.Visibility.Collapsed
                gsPreviewSplitter.Visibility = Windows.Visibility.Visible
                bdrPreview.Visibility = Windows.Visibility.Visible
                pvPreview.ForceReload()
                iPreviewUnPin.Visibility = Windows.Visibility.Visible
                iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
            Else
                bdrPreview.Visibility = Windows.Visibility.Collapsed
                iPreviewPinSet.Visibility = Windows.Visibility.Visible
                iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
                gPreviewToggle.Visibility = Windows.Visibility.Visible
                gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
                ' BrushConverter parses the ARGB hex strings into brushes for the collapsed toggle
                ' strip and its text.
                gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")

            End If


            ' The width is applied in both states. With no stored value it is 300.
            gPreview.Width = mlPreviewWidth
            ''set filter grid settings
            Dim strFilterString As String = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "TaskCalendarViewFilterString")
            Dim arrFilterString As String() = strFilterString.Split(New Char() {"|"c})
            ' Example: "A,B|x|Week" gives ChkAction the list {"A","B"} and switches to Week view.
            ' Field 1 is not read here.
            If arrFilterString.Length > 1 Then
                Dim lstActionToAdd As New List(Of String)()
                Dim arrString As String() = arrFilterString(0).Split(New Char() {","c})
                For Each strItem As String In arrString
                    lstActionToAdd.Add(strItem)
                Next
                ChkAction.EditValue = lstActionToAdd

                ChangeCalenderViewType(arrFilterString(2))

            End If
            DatabaseWindow.TaskCalendarLoadLayout = True
        End If
    End Sub

    ''' <summary>
    ''' Load Calander view layout as per radio button selection
    ''' </summary>
    ''' <param name="ViewType">Type of layout</param>
    ''' <remarks></remarks>
    Public Sub ChangeCalenderViewType(ByVal ViewType As String)
        ' Matching is exact and case-sensitive. Any other string, including empty, leaves
        ' ActiveViewType as it was.
        Select Case ViewType
            Case "Day"
                scTasks.ActiveViewType = SchedulerViewType.Day
            Case "Gantt"
                scTasks.ActiveViewType = SchedulerViewType.Gantt
            Case "Month"
                scTasks.ActiveViewType = SchedulerViewType.Month
            Case "Timeline"
                scTasks.ActiveViewType = SchedulerViewType.Timeline
            Case "Week"
                scTasks.ActiveViewType = SchedulerViewType.Week
            Case "WorkWeek"
                scTasks.ActiveViewType = SchedulerViewType.WorkWeek


        End Select
    End Sub

    Private Sub scTasks_DragEnter(sender As Object, e As DragEventArgs) Handles scTasks.DragEnter

    End Sub

    ''' <summary>
    ''' Showing the scheduler's in-place editor goes to AddNewAction; the event args are left
    ''' unchanged.
    ''' </summary>
    Private Sub scTasks_InplaceEditorShowing(sender As Object, e As DevExpress.Xpf.Scheduler.InplaceEditorEventArgs) Handles scTasks.InplaceEditorShowing
        AddNewAction()
    End Sub

    ''' <summary>
    ''' Add New Appointment
    ''' </summary>
    Private Sub bAppointment_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Timers are stopped first, so they stay stopped even if building the window fails below.
        KillMyTimers(True)
        Try
            ' Outside Day view, the selection end lies one day past the last selected day.
            ' Example: selecting only the 10th in Month view ends at the 11th 00:00, which becomes
            ' the 10th after AddDays(-1).
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            ' Only the dates of the selection are kept. Both start and end get the current time of
            ' day, so a 10th–11th selection at 14:05 opens as the 10th 14:05 to the 10th 14:05.
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.Appointment, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "AP", False)
            oUprops.Owner = Window.GetWindow(Me)
            ' One TaskAddActionResult is created lazily and then shared by every add window opened
            ' from this view.
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            ' FromAction tells the window which menu item opened it; OriginalActionID "0" marks a
            ' new entry rather than an edit.
            oAddActionData.FromAction = "TasksCalendarNewAppointment"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            ' Show is modeless, so this handler returns while the window stays open.
            oUprops.Show()
        Catch ex As Exception
            ' Errors are only logged; the user sees no message and no window opens.
            Application.LogHandledError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Add New Action
    ''' </summary>
    Private Sub bAction_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Same flow as the appointment handler, but with StatusUpdateType.Action, code "A" and tag
        ' "TasksCalendarAddAction".
        KillMyTimers(True)
        Try
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.Action, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "A", False)
            oUprops.Owner = Window.GetWindow(Me)
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            oAddActionData.FromAction = "TasksCalendarAddAction"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            oUprops.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Add New Reminder
    ''' </summary>
    Private Sub bReminder_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Reminder variant: StatusUpdateType.Reminder, code "R", tag "TasksCalendarReminder". The
        ' end-date adjustment is the same.
        KillMyTimers(True)
        Try
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.Reminder, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "R", False)
            oUprops.Owner = Window.GetWindow(Me)
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            oAddActionData.FromAction = "TasksCalendarReminder"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            oUprops.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Add New CourtDate
    ''' </summary>
    Private Sub bCourtDate_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Court date variant: StatusUpdateType.CourtDate with code "O".
        KillMyTimers(True)
        Try
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.CourtDate, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "O", False)
            oUprops.Owner = Window.GetWindow(Me)
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            oAddActionData.FromAction = "TasksCalendarCourtDate"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            oUprops.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Add New CriticalDate
    ''' </summary>
    Private Sub bCriticalDate_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Critical date variant: StatusUpdateType.CriticalDate with code "C".
        KillMyTimers(True)
        Try
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.CriticalDate, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "C", False)
            oUprops.Owner = Window.GetWindow(Me)
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            oAddActionData.FromAction = "TasksCalendarCriticalDate"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            oUprops.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Add New StatueDate
    ''' </summary>
    Private Sub bStatueDate_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Statute date variant: StatusUpdateType.StatuteDate with code "S" and tag
        ' "TasksCalendarStatueDate".
        KillMyTimers(True)
        Try
            Dim _strEndDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> SchedulerViewType.Day Then
                _strEndDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            Dim sCaption As String = "ADD"
            Dim oUprops As New DiaryActionWindow(sCaption, 0, StatusUpdateType.StatuteDate, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start.ToShortDateString & " " & ConvertToShortTime(DateTime.Now), Convert.ToDateTime(_strEndDate).ToShortDateString & " " & ConvertToShortTime(DateTime.Now), "S", False)
            oUprops.Owner = Window.GetWindow(Me)
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            Dim oAddActionData As New TaskAddActionData
            oAddActionData.FromAction = "TasksCalendarStatueDate"
            oAddActionData.OriginalActionID = "0"
            oAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oUprops.oTasksAddActionData = oAddActionData
            oUprops.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

    Private Sub ChkAction_PopupClosed(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ClosePopupEventArgs) Handles ChkAction.PopupClosed
        ' Only a normal close reloads the calendar with the new action selection. Cancelling the
        ' popup leaves the view as it is.
        If e.CloseMode = DevExpress.Xpf.Editors.PopupCloseMode.Normal Then
            LoadCalanderView()
        End If
    End Sub

    ''' <summary>
    ''' Load Calendar user selection
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub dxlookupHandler_SelectedIndexChanged(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles dxlookupHandler.SelectedIndexChanged
        ' Changing the selected handler reloads the calendar for that choice.
        LoadCalanderView()
    End Sub

    ''' <summary>
    ''' Push to the date
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_ok_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_ok.Click
        Try
            ' An empty push date leaves the popup open and changes nothing.
            If String.IsNullOrEmpty(PushToDate.EditValue.ToString()) Then
                Exit Sub
            End If
            ' Uses the first selected appointment; with no selection the indexer throws and the
            ' Catch logs it. The push is refused when Location field 3 is "1", or when StatusId is
            ' 2 and field 9 is not the current handler.
            If scTasks.SelectedAppointments(0).Location.Split("|")(3) = "1" Or (scTasks.SelectedAppointments(0).StatusId = 2 And CurrentUser.msCurrentHandler <> scTasks.SelectedAppointments(0).Location.Split("|")(9)) Then
                Dim buttonList As New List(Of String)
                buttonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, buttonList, Nothing, 1)
                PopupPushDate.IsOpen = False
                Exit Sub
            End If
            ' An empty field 7 skips every delegation check and goes straight to PushtoNewDate.
            If scTasks.SelectedAppointments(0).Location.Split("|")(7) <> String.Empty Then
                If scTasks.SelectedAppointments(0).Location.Split("|")(7) <> scTasks.SelectedAppointments(0).Location.Split("|")(9) Then

                    ' Delegated path: field 7 differs from field 9, and field 9 is not the current
                    ' handler.
                    If scTasks.SelectedAppointments(0).Location.Split("|")(9) <> CurrentUser.msCurrentHandler Then

                        ' The new date may not be later than the date in field 8; the same day is
                        ' allowed because only Compare > 0 is refused. Example: field 8 on the
                        ' 10th and a push to the 11th shows the error and closes the popup.
                        If Date.Compare(Me.PushToDate.DateTime.Date, Convert.ToDateTime(scTasks.SelectedAppointments(0).Location.Split("|")(8)).Date) > 0 Then
                            Dim buttonList As New List(Of String)
                            buttonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, buttonList, Nothing, 1)
                            PopupPushDate.IsOpen = False
                            Exit Sub
                        End If
                        ' Field 6 is passed as the assign number and converted implicitly to
                        ' Integer.
                        DelegatedFEPushAction(Me.scTasks.SelectedAppointments(0).Location.Split("|")(6), scTasks.SelectedAppointments(0).Id)
                    Else
                        PushtoNewDate(scTasks.SelectedAppointments(0).Location.Split("|")(6), scTasks.SelectedAppointments(0).Id)
                    End If
                Else
                    PushtoNewDate(scTasks.SelectedAppointments(0).Location.Split("|")(6), scTasks.SelectedAppointments(0).Id)
                End If
            Else
                PushtoNewDate(scTasks.SelectedAppointments(0).Location.Split("|")(6), scTasks.SelectedAppointments(0).Id)
            End If

            ' The reload and close happen only after a push call returns. An exception earlier
            ' skips both and leaves the popup open.
            LoadCalanderView()
            PopupPushDate.IsOpen = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
       
    End Sub
    ''' <summary>
    ''' Close the popup
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_cancel.Click
        PopupPushDate.IsOpen = False
    End Sub

    ''' <summary>
    ''' This function select delegated from drop down, the user can push the task to a future due date, The Action task date received, will become the new due date of the original action for the receiver, The delegated sender button and push action functionality will be disabled in the assigner handler Action display on the receiver side (FE).
    ''' UR #ID:16584
    ''' </summary>
    Public Sub DelegatedFEPushAction(ByVal _AssignNo As Integer, ByVal _ActionId As Integer)
        ' These are OleDb parameters, which bind by position, so the order in Params must match
        ' the placeholders of the TaskPushDate statement.
        Dim Days As New OleDb.OleDbParameter("@days", OleDb.OleDbType.Integer)
        Dim actDate As New OleDb.OleDbParameter("@date", OleDb.OleDbType.Date)
        Dim AssignNo As New OleDb.OleDbParameter("@AssignNo", OleDb.OleDbType.Integer)
        Dim ActionID As New OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer)
        Dim Delegated As New OleDb.OleDbParameter("@Delegated", OleDb.OleDbType.Integer)
        Dim Params() As OleDb.OleDbParameter = Nothing
        Days.Value = 0
        actDate.Value = PushToDate.DateTime
        ' Days and AssignNo are sent as 0, and Delegated as 1. The picked date and the action ID
        ' are the only values taken from the caller and the popup.
        AssignNo.Value = 0
        ActionID.Value = _ActionId
        Delegated.Value = 1

        Params = {Days, actDate, AssignNo, ActionID, Delegated}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), Params, True)

    End Sub

    ''' <summary>
    ''' This Function Execute when delegated agree to push action date
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PushtoNewDate(ByVal _Assigno As Integer, _ActionID As Integer)


        ' Reads the selected appointment's Location fields again, so an appointment must still be
        ' selected when this is called.
        Dim Days As New OleDb.OleDbParameter("@days", OleDb.OleDbType.Integer)
        Dim actDate As New OleDb.OleDbParameter("@date", OleDb.OleDbType.Date)
        Dim AssignNo As New OleDb.OleDbParameter("@AssignNo", OleDb.OleDbType.Integer)
        Dim ActionID As New OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer)
        Dim Delegated As New OleDb.OleDbParameter("@Delegated", OleDb.OleDbType.Integer)
        Dim Params() As OleDb.OleDbParameter = Nothing
        ' Compares the dates in Location fields 4 and 8, ignoring time. Only when they differ does
        ' the new date need checking against field 8.
        If Convert.ToDateTime(scTasks.SelectedAppointments(0).Location.Split("|")(4)).Date <> Convert.ToDateTime(scTasks.SelectedAppointments(0).Location.Split("|")(8)).Date Then
            'If send date and due date not changed and updated due date condition checked in previous task updated due date received by current assignee change.
            If Convert.ToDateTime(Me.PushToDate.DateTime).Date >= Convert.ToDateTime(scTasks.SelectedAppointments(0).Location.Split("|")(8)).Date Then
                Dim buttonList As New List(Of String)
                buttonList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                buttonList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                'New due date greater than or equal to current  Ask for change parent due date or do not update parent due date.
                Dim nMessage As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SetNewDueDate"), ResCode.GetResourceString("SetNewDueDateTitle"), MessageDialog.IconType.Question, buttonList, Nothing, 1)
                ' Only a return of 1 runs the update with Delegated 1. Any other answer writes
                ' nothing, and btn_ok still reloads the calendar and closes the popup.
                If nMessage = 1 Then

                    'Yes change to the parent CPL due date (¿second last action≈ and ¿CPL action≈)
                    Days.Value = 0
                    actDate.Value = PushToDate.DateTime
                    AssignNo.Value = 0
                    ActionID.Value = _ActionID
                    Delegated.Value = 1

                    Params = {Days, actDate, AssignNo, ActionID, Delegated}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), Params, True)

                    'No =>Cancel -> do not change the parent due date
                    'pushed back to the assigner with the new date =new due date, 
                    'assign due date and send date will remain the original ones =The parent ¿second to last action≈⁄¿CPL action≈
                    'Unable to push the received reminder
                End If
            Else
                ' A new date earlier than field 8's date is pushed without asking and with
                ' Delegated 0. Example: field 4 on the 1st, field 8 on the 8th, push to the 6th.
                Days.Value = 0
                actDate.Value = PushToDate.DateTime
                AssignNo.Value = 0
                ActionID.Value = _ActionID
                Delegated.Value = 0

                Params = {Days, actDate, AssignNo, ActionID, Delegated}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), Params, True)

            End If

        Else
            ' When fields 4 and 8 fall on the same date, the push always goes through with
            ' Delegated 0 and no prompt.
            Days.Value = 0
            actDate.Value = PushToDate.DateTime
            AssignNo.Value = 0
            ActionID.Value = _ActionID
            Delegated.Value = 0

            Params = {Days, actDate, AssignNo, ActionID, Delegated}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskPushDate"), Params, True)

        End If

    End Sub

End Class
