' A side-menu control for the tasks area that turns nav-bar clicks into task loads on whichever
' tasks page sits in the main window's center panel. Each filter click stores a filter code in
' strTaskType and then, based on the shared Globals.CurrentTaskViewType, calls LoadTaskList for
' the grid or LoadCalenderViewTaskList for the calendar. Both loaders find the hosted page by
' scanning gCenterPage.Children. If the page is missing or hidden, they ask the main window to
' host it and refresh its data context. The My and Team clicks flip isMyTaskMode, which decides
' whether the handler lookup or the team lookup drives the grid load. The date navigator is shown
' only in calendar view; it keeps CurrentDisplayDate and pins the scheduler's interval to that
' date.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.Management
Imports WForms = System.Windows.Forms
Imports System.Data.SqlClient
Imports DevExpress.Xpo
Imports EvlavelData
Imports EvlavelData.SessionStorage
Imports DevExpress.XtraScheduler

''' <summary>
''' Side-menu state for the tasks area; RefreshDataContext is its ISideBar entry point and sets
''' which nav items show for the current view type.
''' </summary>
Public Class SideMenuTasks
    Implements ISideBar
    Public Shared CurrentTaskViewType As String = String.Empty
#Region "Properties"

    ''' <summary>
    ''' True makes the grid load filter by handler and False by team. It starts True, so loads are
    ''' handler-based until the Team item is clicked.
    ''' </summary>
    Dim isMyTaskMode As Boolean = True
    ''' <summary>
    ''' Last filter code chosen by a click (ALL, LASTMONTH, LASTWEEK, OUTSTANDING, OVERDUE,
    ''' NEXTMONTH, NEXTWEEK, DAYTASK or TEAMTASK). It is Nothing until the first click, and both
    ''' loaders turn an empty value into OVERDUE.
    ''' </summary>
    Dim strTaskType As String
    ''' <summary>
    ''' Day the calendar view is pinned to. It starts at construction time, the date navigator
    ''' handlers replace it, and it becomes both ends of the scheduler's LimitInterval and the start
    ''' of the one-month calendar load.
    ''' </summary>
    Dim CurrentDisplayDate As Date = System.DateTime.Now
#End Region


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public Sub RefreshDataContext() Implements ISideBar.RefreshDataContext

        ' The access rules are applied first, so the visibility switch below has the last word on
        ' IsVisible for the eight filter items; the My, Team, overview and view-switch items are
        ' left as access set them.
        CurrentUser.SetControlAccess(Me)
        ' In calendar view the eight filter items are hidden and the navigator is shown. Any other
        ' value, including an empty one, shows the filters and collapses the navigator so it takes
        ' no layout space.
        If Globals.CurrentTaskViewType = "CalendarView" Then
            nbNextMonthTask.IsVisible = False
            nbNextWeekTask.IsVisible = False
            nbOutstandingTask.IsVisible = False
            nbOverdueTask.IsVisible = False
            nbLastMonthTask.IsVisible = False
            nbLastWeekTask.IsVisible = False
            nbAllTask.IsVisible = False
            nbDayTask.IsVisible = False

            DateNavigator.Visibility = Windows.Visibility.Visible
        Else
            nbNextMonthTask.IsVisible = True
            nbNextWeekTask.IsVisible = True
            nbOutstandingTask.IsVisible = True
            nbOverdueTask.IsVisible = True
            nbLastMonthTask.IsVisible = True
            nbLastWeekTask.IsVisible = True
            nbAllTask.IsVisible = True
            nbDayTask.IsVisible = True
            DateNavigator.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Each of the eight filter handlers follows this pattern: store the code, then dispatch on the
    ''' view type, where any value other than "CalendarView" goes to the grid loader.
    ''' </summary>
    Private Sub nbAllTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "ALL"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            ' In the calendar loader the filter code only feeds the shared settings when a matter
            ' is open; the calendar itself always loads one month from CurrentDisplayDate.
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If

    End Sub

    Private Sub nbLastMonthTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "LASTMONTH"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If

    End Sub

    Private Sub nbLastWeekTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "LASTWEEK"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If

    End Sub

    Private Sub nbOutstandingTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "OUTSTANDING"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If
    End Sub

    Private Sub nbOverdueTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "OVERDUE"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If
    End Sub

    Private Sub nbNextMonthTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "NEXTMONTH"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If
    End Sub

    Private Sub nbNextWeekTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "NEXTWEEK"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If
    End Sub

    Private Sub nbDayTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "DAYTASK"
        If Globals.CurrentTaskViewType <> "CalendarView" Then
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If
    End Sub

    ''' <summary>
    ''' On the grid path, "TEAMTASK" is only a placeholder: it is replaced below by the saved
    ''' TaskCurrentType, so the click reloads the last grid filter under team scope. On the calendar
    ''' path it is passed through unchanged.
    ''' </summary>
    Private Sub nbTeamTask_Click(sender As System.Object, e As System.EventArgs)
        strTaskType = "TEAMTASK"
        If Globals.CurrentTaskViewType <> "CalendarView" Then


            ' The hosted page is touched only when actually switching from handler to team mode; a
            ' repeat click skips straight to the reload.
            If isMyTaskMode Then
                isMyTaskMode = False


                Dim oTasksMain As TasksMain = Nothing
                ' The Nothing guard keeps the first TasksMain found; any later match among the
                ' children is ignored.
                For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                    If oTasksMain Is Nothing Then oTasksMain = TryCast(objChild, TasksMain)
                Next

                If oTasksMain Is Nothing Then
                    ' No tasks page is hosted, so the main window is asked to host one in team
                    ' view; otherwise the existing page is flipped to team view in place.
                    oTasksMain = oMainWindow.MainCenterForm.GetTasksMain(True)
                Else
                    oTasksMain.IsTeamView = True
                End If

            End If


            ' A blank or unknown saved type becomes OVERDUE; for example, a saved "TEAMTASK" falls
            ' to Case Else and is replaced, while a saved "LASTWEEK" is kept.
            If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then
                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End If

            Select Case TasksMainLoadTasksSettings.TaskCurrentType
                Case "ALL", "LASTMONTH", "LASTWEEK", "OUTSTANDING", "OVERDUE", "NEXTMONTH", "NEXTWEEK", "DAYTASK"
                Case Else
                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End Select

            strTaskType = TasksMainLoadTasksSettings.TaskCurrentType

            With oMainWindow
                ' The first group is activated and the item matching the restored filter is
                ' highlighted, so the nav bar shows what is about to load; the control is reached
                ' through the main window's side-menu reference.
                .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups.Item(0)
                Select Case TasksMainLoadTasksSettings.TaskCurrentType
                    Case "ALL"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbAllTask
                    Case "LASTMONTH"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbLastMonthTask
                    Case "LASTWEEK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbLastWeekTask
                    Case "OUTSTANDING"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOutstandingTask
                    Case "OVERDUE"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOverdueTask
                    Case "NEXTMONTH"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbNextMonthTask
                    Case "NEXTWEEK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbNextWeekTask
                    Case "DAYTASK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbDayTask
                End Select
            End With

            ' isMyTaskMode is now False, so LoadTaskList reads the team lookup instead of the
            ' handler lookup.
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If

    End Sub
    ''' <summary>
    ''' Mirror of the Team handler. It does not set strTaskType first, so the calendar branch
    ''' receives whatever code the previous click left.
    ''' </summary>
    Private Sub nbMyTask_Click(sender As System.Object, e As System.EventArgs)


        If Globals.CurrentTaskViewType <> "CalendarView" Then
            If Not isMyTaskMode Then
                isMyTaskMode = True

                Dim oTasksMain As TasksMain = Nothing
                For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                    If oTasksMain Is Nothing Then oTasksMain = TryCast(objChild, TasksMain)
                Next

                If oTasksMain Is Nothing Then
                    ' Hosts a tasks page in handler view when none is present; an existing page is
                    ' switched back with IsTeamView = False.
                    oMainWindow.MainCenterForm.GetTasksMain(False)
                Else
                    oTasksMain.IsTeamView = False
                End If

            End If


            If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) Then
                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End If

            Select Case TasksMainLoadTasksSettings.TaskCurrentType
                Case "ALL", "LASTMONTH", "LASTWEEK", "OUTSTANDING", "OVERDUE", "NEXTMONTH", "NEXTWEEK", "DAYTASK"
                Case Else
                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End Select

            strTaskType = TasksMainLoadTasksSettings.TaskCurrentType
            With oMainWindow
                .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups.Item(0)
                Select Case TasksMainLoadTasksSettings.TaskCurrentType
                    Case "ALL"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbAllTask
                    Case "LASTMONTH"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbLastMonthTask
                    Case "LASTWEEK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbLastWeekTask
                    Case "OUTSTANDING"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOutstandingTask
                    Case "OVERDUE"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOverdueTask
                    Case "NEXTMONTH"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbNextMonthTask
                    Case "NEXTWEEK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbNextWeekTask
                    Case "DAYTASK"
                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbDayTask
                End Select
            End With

            ' isMyTaskMode is True here, so the grid load uses the handler lookup.
            LoadTaskList(isMyTaskMode, strTaskType)
        Else
            LoadCalenderViewTaskList(isMyTaskMode, strTaskType)
        End If


    End Sub

    Private Sub nbMyOverview_Click_1(sender As System.Object, e As System.EventArgs)
        With oMainWindow
            .moLoadScreen = Nothing
            ' After the clear, the page lookups in the loaders and date handlers find no TasksMain
            ' or TasksCalenderView until one is hosted again.
            .MainCenterForm.gCenterPage.Children.Clear()

            ' The bottom menu is switched only if Tasks is not already active, so a repeat click
            ' does not run SetActive again.
            If .MainBottomMenu.msCurrentActive <> "Tasks" Then
                .MainBottomMenu.SetActive("Tasks")
            End If

            .MainRibbonBar.grbHome.SetView("MyOverview")
            .MainRibbonBar.SetCurrentTab("Home")

            .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups.Item(0)
            .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbMyOverview

            .MainCenterForm.GetMyOverviewPage()
            .MainWindow.SearchText.Visibility = Windows.Visibility.Visible
            .MainRibbonBar.Visibility = Windows.Visibility.Visible

            FWDoEvents()
        End With
    End Sub

    Private Sub nbGridView_Click(sender As System.Object, e As System.EventArgs)
        ' The view type is set before RefreshDataContext below, so that refresh shows the filter
        ' items and collapses the date navigator.
        Globals.CurrentTaskViewType = "GridView"
        With oMainWindow
            .MainCenterForm.GetTasksMain(False)
            .MainRibbonBar.grbHome.SetView("Tasks")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub


    Private Sub nbCalendarView_Click(sender As Object, e As EventArgs)
        ' Set before RefreshDataContext below, so that refresh hides the filter items and shows
        ' the date navigator.
        Globals.CurrentTaskViewType = "CalendarView"

        With oMainWindow
            .MainCenterForm.GetTasksCalendarView()
            .MainRibbonBar.grbHome.SetView("Tasks")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub LoadTaskList(taskMode As Boolean, taskType As String)

        Dim ourMainWindow As DatabaseWindow = Window.GetWindow(Me)
        Dim taskHandler As String = ""
        Dim taskHandlerTeam As String = ""
        ' Every grid load resets the shared view type to GridView, even when it is reached from a
        ' filter click.
        Globals.CurrentTaskViewType = "GridView"
        'Need to track clients task type and handler switches earlier.  Then just pass the settings object.
        If oMainWindow.moCurrentMatter IsNot Nothing Then
            TasksMainLoadTasksSettings.TaskCurrentType = taskType
            If String.IsNullOrEmpty(taskType) Then
                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End If
        End If


        Dim oTasksMain As TasksMain = Nothing
        For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasksMain Is Nothing Then oTasksMain = TryCast(objChild, TasksMain)
        Next

        ' Activating the Tasks bottom menu is expected to host a tasks page, so the children are
        ' searched again. If there is still none, the If below skips the whole load.
        If oTasksMain Is Nothing Then
            oMainWindow.MainBottomMenu.SetActive("Tasks")

            For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                If oTasksMain Is Nothing Then oTasksMain = TryCast(objChild, TasksMain)
            Next
        End If

        If oTasksMain IsNot Nothing Then
            ' A hidden page is re-hosted with its current team flag and the ribbon is reset, then
            ' the load continues on the instance already found.
            If oTasksMain.Visibility <> Windows.Visibility.Visible Then

                With oMainWindow
                    .MainCenterForm.GetTasksMain(oTasksMain.IsTeamView)
                    .MainRibbonBar.grbHome.SetView("Tasks")
                    .MainRibbonBar.SetCurrentTab("Home")
                    .MainRibbonBar.Visibility = Windows.Visibility.Visible
                    .RefreshDataContext()
                End With
            End If

            ' Handler mode takes the lookup's value if it is non-empty, else the current user's
            ' handler, and clears the team. Team mode below does the reverse with the team lookup
            ' and the user's team.
            If taskMode Then
                If Not String.IsNullOrEmpty(oTasksMain.dxlookupHandler.EditValue) Then
                    taskHandler = oTasksMain.dxlookupHandler.EditValue.ToString
                Else
                    taskHandler = CurrentUser.msCurrentHandler
                End If
                taskHandlerTeam = String.Empty

                If oMainWindow.moCurrentMatter IsNot Nothing Then
                    TasksMainLoadTasksSettings.TaskCurrentHandler = taskHandler
                End If

            Else
                If Not String.IsNullOrEmpty(oTasksMain.dxlookupTeam.EditValue) Then
                    taskHandlerTeam = oTasksMain.dxlookupTeam.EditValue.ToString
                Else
                    taskHandlerTeam = CurrentUser.msCurrentHandlerTeam
                End If

                taskHandler = String.Empty

                If oMainWindow.moCurrentMatter IsNot Nothing Then
                    TasksMainLoadTasksSettings.TaskCurrentTeam = taskHandlerTeam
                End If
            End If

            ' From here on the field strTaskType is used, not the parameter. Callers pass the
            ' field itself, so they match unless the value was empty, in which case it becomes
            ' OVERDUE.
            If String.IsNullOrEmpty(taskType) Then strTaskType = "OVERDUE"

            TasksMainLoadTasksSettings.TaskCurrentType = strTaskType

            If taskMode Then
                ' A False return from SetTaskControls stops the method before any tasks are
                ' loaded. Handler mode passes the handler with True; team mode passes an empty
                ' handler, False and the team.
                If Not oTasksMain.SetTaskControls(taskHandler, True, strTaskType, "", "", "", 0, 5000) Then
                    Exit Sub
                End If
            Else
                If Not oTasksMain.SetTaskControls("", False, strTaskType, "", "", taskHandlerTeam, 0, 5000) Then
                    Exit Sub
                End If
            End If

            Dim loadTasksSettings As TasksMainLoadTasksSettings = Nothing
            loadTasksSettings = oTasksMain.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
            oTasksMain.LoadTasks(loadTasksSettings)

        End If


    End Sub
    ''' <summary>
    ''' Finds or hosts the calendar page. If it is hidden, it re-hosts it and returns without
    ''' loading; otherwise it loads one month from CurrentDisplayDate and pins the scheduler to that
    ''' date.
    ''' </summary>
    Private Sub LoadCalenderViewTaskList(taskMode As Boolean, taskType As String)

        Dim ourMainWindow As DatabaseWindow = Window.GetWindow(Me)

        'Need to track clients task type and handler switches earlier.  Then just pass the settings object.
        If oMainWindow.moCurrentMatter IsNot Nothing Then
            TasksMainLoadTasksSettings.TaskCurrentType = taskType
            If String.IsNullOrEmpty(taskType) Then
                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End If
        End If

        Dim oCalendarView As TasksCalenderView = Nothing
        For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
            If oCalendarView Is Nothing Then oCalendarView = TryCast(objChild, TasksCalenderView)
        Next

        ' No calendar page is hosted: one is hosted, the ribbon is reset and the data context
        ' refreshed, then the children are searched again for the new instance.
        If oCalendarView Is Nothing Then
            With oMainWindow
                .MainCenterForm.GetTasksCalendarView()
                .MainRibbonBar.grbHome.SetView("Tasks")
                .MainRibbonBar.SetCurrentTab("Home")
                .MainRibbonBar.Visibility = Windows.Visibility.Visible
                .RefreshDataContext()
            End With

            For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                If oCalendarView Is Nothing Then oCalendarView = TryCast(objChild, TasksCalenderView)
            Next
        End If

        Dim date1 As String = DateTime.Now().Date
        Dim date2 As String = DateTime.Now().AddDays(1)

        ' Beyond this empty check and the matter-settings block, taskType does not affect what the
        ' calendar loads.
        If String.IsNullOrEmpty(taskType) Then
            strTaskType = "OVERDUE"
        End If

        ' A page that is present but not visible is re-hosted and the method returns before
        ' LoadCalender runs.
        If oCalendarView.Visibility <> Windows.Visibility.Visible Then

            With oMainWindow
                .MainCenterForm.GetTasksCalendarView()
                .MainRibbonBar.grbHome.SetView("Tasks")
                .MainRibbonBar.SetCurrentTab("Home")
                .MainRibbonBar.Visibility = Windows.Visibility.Visible
                .RefreshDataContext()
            End With
            Exit Sub
        End If

        ' The range ends one month later by AddMonths, which clamps the day: a display date on the
        ' 31st ends on the 30th when the next month has 30 days.
        oCalendarView.LoadCalender(CurrentDisplayDate, CurrentDisplayDate.AddMonths(1))

        Dim start As TimeInterval
        start = New TimeInterval()


        ' Start and End are the same instant, so LimitInterval restricts the scheduler to the
        ' display date.
        start.Start = CurrentDisplayDate
        start.End = CurrentDisplayDate
        oCalendarView.scTasks.LimitInterval = start
    End Sub


    ''' <summary>
    ''' Responds to a pick in the date navigator. It stores the date, then pins both the limit
    ''' interval and the scheduler's Start to it so the view moves there. Any exception ends the
    ''' handler silently.
    ''' </summary>
    Private Sub DateNavigator_SelectedDatesChanged_1(sender As Object, e As SelectionChangedEventArgs) Handles DateNavigator.SelectedDatesChanged
        Try

            Dim selectedDate As Date? = DateNavigator.SelectedDate()
            ' Clearing the selection gives no date, and the handler returns leaving
            ' CurrentDisplayDate unchanged.
            If Not selectedDate.HasValue Then Exit Sub
            CurrentDisplayDate = selectedDate.Value
            DateNavigator.SelectedDates.Add(CurrentDisplayDate)


            Dim oCalendarView As TasksCalenderView = Nothing
            For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                If oCalendarView Is Nothing Then oCalendarView = TryCast(objChild, TasksCalenderView)
            Next


            If oCalendarView IsNot Nothing Then
                Dim start As TimeInterval
                start = New TimeInterval()

                start.Start = CurrentDisplayDate
                start.End = CurrentDisplayDate
                oCalendarView.scTasks.LimitInterval = start
                oCalendarView.scTasks.Start = CurrentDisplayDate
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Chooses CurrentDisplayDate when the navigator's shown month changes. Example with the
    ''' selection on the 20th of month M: moving back from M+1 to M (added 1st of M, removed 1st of
    ''' M+1) keeps the 20th. Moving forward from M-1 to M also keeps the 20th, because the 1st of M
    ''' plus one month passes it. Moving on to M+2 makes the 1st of M+2 the display date. With no
    ''' selection, the nullable comparisons are not True, so the added date is used.
    ''' </summary>
    Private Sub DateNavigator_DisplayDateChanged(sender As Object, e As CalendarDateChangedEventArgs) Handles DateNavigator.DisplayDateChanged
        Try

            If e.AddedDate < DateNavigator.SelectedDate AndAlso e.RemovedDate > DateNavigator.SelectedDate Then
                'going back
                CurrentDisplayDate = DateNavigator.SelectedDate
            Else
                If e.AddedDate < DateNavigator.SelectedDate AndAlso Convert.ToDateTime(e.AddedDate).AddMonths(1) > DateNavigator.SelectedDate Then
                    'going forward
                    CurrentDisplayDate = DateNavigator.SelectedDate
                Else
                    'limit True
                    CurrentDisplayDate = e.AddedDate
                End If
            End If

            Dim oCalendarView As TasksCalenderView = Nothing
            For Each objChild In oMainWindow.MainCenterForm.gCenterPage.Children
                If oCalendarView Is Nothing Then oCalendarView = TryCast(objChild, TasksCalenderView)
            Next


            ' Unlike the selection handler, only LimitInterval is changed here; the scheduler's
            ' Start is left as it was.
            If oCalendarView IsNot Nothing Then
                Dim start As TimeInterval
                start = New TimeInterval()

                start.Start = CurrentDisplayDate
                start.End = CurrentDisplayDate
                oCalendarView.scTasks.LimitInterval = start
            End If


        Catch ex As Exception

        End Try
    End Sub
End Class
