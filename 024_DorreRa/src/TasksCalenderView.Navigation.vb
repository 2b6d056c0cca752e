' Loads task appointments into the scheduler for the interval it currently shows, and pages the
' side-menu date navigator backward or forward by one view-sized step. LoadCalanderView reads the
' handler and team filters only when their lookups are visible. It then asks LoadTasks for rows
' inside the active view's visible interval and turns each row into a CustomEvent whose subject
' packs many columns into one pipe-separated string. The back and next handlers and LoadSidemenu
' all work out a date range and write it into the parent window's navigator. Double-clicking the
' scheduler either adds an action or opens the case diary for the first selected appointment.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Scheduler.Native
Imports DevExpress.Xpf.Scheduler.UI
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraScheduler

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' A hidden lookup, or one with no value, leaves its filter as an empty string, so LoadTasks
    ''' gets "" rather than a stale selection.
    ''' </summary>
    Private Sub LoadCalanderView()
        Dim HandlerCode As String = ""
        If dxlookupHandler.Visibility = Visibility.Visible AndAlso dxlookupHandler.EditValue IsNot Nothing Then
            HandlerCode = dxlookupHandler.EditValue.ToString
        End If
        Dim TeamCode As String = ""
        If dxlookupTeam.Visibility = Visibility.Visible AndAlso dxlookupTeam.EditValue IsNot Nothing Then
            TeamCode = dxlookupTeam.EditValue.ToString
        End If
        Dim TaskList As New BindingList(Of CustomEvent)
        Dim TaskType As String = TasksMainLoadTasksSettings.TaskCurrentType
        Dim Subject As String

        ' TaskTable is late-bound, so each column is looked up by name at run time, and a missing
        ' column throws inside the loop.
        Dim TaskTable As Object = LoadTasks(HandlerCode, True, TasksMainLoadTasksSettings.TaskCurrentType, scTasks.ActiveView.GetVisibleIntervals.Start, scTasks.ActiveView.GetVisibleIntervals.End, TeamCode)
        If TaskTable IsNot Nothing Then
            For i As Integer = 0 To TaskTable.Rows.Count - 1
                ' The subject joins 14 values with "|", and DStatus appears at both the fourth and
                ' sixth positions. Any code that splits this string depends on this exact order.
                Subject = TaskTable.Rows(i)("CaseCode").ToString() & "|" & TaskTable.Rows(i)("HANDLER").ToString() & "|" & TaskTable.Rows(i)("ACTIONTYPE").ToString() & "|" & TaskTable.Rows(i)("DStatus").ToString() & "|" + TaskTable.Rows(i)("DelDate").ToString() & "|" + TaskTable.Rows(i)("DStatus").ToString() & "|" + TaskTable.Rows(i)("ASSIGNNO").ToString() & "|" + TaskTable.Rows(i)("DelegatedFE").ToString() & "|" + TaskTable.Rows(i)("DueDate").ToString() & "|" + TaskTable.Rows(i)("From").ToString() & "|" + TaskTable.Rows(i)("Arrangement").ToString() & "|" + TaskTable.Rows(i)("ChargeArrangement").ToString() & "|" + TaskTable.Rows(i)("FNCODE").ToString() & "|" + TaskTable.Rows(i)("COMPELETEORGENERATEDD").ToString()
                ' The end argument is text made of the due date, a space and DYENDTIME. An end
                ' time of "00:00:00" is swapped for "00:01:00", so a task due on a date with no
                ' end time ends one minute past midnight rather than exactly at midnight.
                TaskList.Add(
                    CreateEvent(
                        TaskTable.Rows(i)("Action").ToString(),
                        TaskTable.rows(i)("DELEGATIONSTATUS"),
                        GetColorBasedOnActionWorkType(TaskTable.Rows(i)("ACTIONTYPE").ToString()),
                        CDate(TaskTable.Rows(i)("Date1")),
                        (Date.Parse(TaskTable.Rows(i)("DueDate").ToString()) & " " & If(TaskTable.Rows(i)("DYENDTIME").ToString() <> "00:00:00", TaskTable.rows(i)("DYENDTIME").ToString(), "00:01:00")),
                        Integer.Parse(TaskTable.Rows(i)("ActionId").ToString()),
                        Subject
                        )
                    )
            Next

            ' The data source is replaced only when LoadTasks returns a table, so a Nothing result
            ' leaves the earlier appointments on screen.
            scTasks.Storage.AppointmentStorage.DataSource = TaskList
        End If
    End Sub

    ''' <summary>
    ''' Both range ends are held as strings and parsed again with Convert.ToDateTime at each step,
    ''' so dtFromDate and dtToDate must hold values that parse as dates.
    ''' </summary>
    Private Sub barNext_Click(sender As Object, e As RoutedEventArgs) Handles barNext.Click
        Dim FromDate, ToDate, strFromDate, strToDate As String
        FromDate = dtFromDate.EditValue
        ToDate = dtToDate.EditValue
        strFromDate = FromDate
        strToDate = ToDate
        Dim tmi As New TimeInterval
        Dim ParentWindow As DatabaseWindow
        ' The host window is converted to DatabaseWindow, so this control must sit inside one for
        ' the navigator updates below to work.
        ParentWindow = Window.GetWindow(Me)
        tmi.Start = DateTime.MinValue.AddYears(1800)
        tmi.End = Date.Now.AddYears(10)

        ' The next range starts from the current end date. For example, Week with an end of the
        ' 7th gives the 8th to the 14th, and Work Week with a Friday end gives Monday to Friday.
        ' The month case turns an end of Jan 31 into Feb 1 to Feb 28 in a non-leap year.
        Select Case scTasks.ActiveView.DisplayName
            Case "Week Calendar"
                strFromDate = Convert.ToDateTime(strToDate).AddDays(1)
                strToDate = Convert.ToDateTime(strFromDate).AddDays(6)

            Case "Day Calendar"
                strFromDate = Convert.ToDateTime(strToDate).AddDays(1)
                strToDate = Convert.ToDateTime(strFromDate)

            Case "Work Week Calendar"
                strFromDate = Convert.ToDateTime(strToDate).AddDays(3)
                strToDate = Convert.ToDateTime(strFromDate).AddDays(4)

            Case "Timeline Calendar"
                strFromDate = Convert.ToDateTime(strToDate).AddDays(1)
                strToDate = Convert.ToDateTime(strFromDate).AddDays(9)

            Case Else
                strFromDate = Convert.ToDateTime(strToDate).AddDays(1)
                strToDate = Convert.ToDateTime(strFromDate).AddMonths(1).AddDays(-1)
        End Select
        ' The selection is cleared before AddRange so that only the new range stays selected, and
        ' DisplayDate scrolls the navigator to its first day.
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.Clear()
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.AddRange(strFromDate, strToDate)
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.DisplayDate = strFromDate
    End Sub


    Private Sub barBack_Click(sender As Object, e As RoutedEventArgs) Handles barBack.Click
        Dim FromDate, ToDate, strFromDate, strToDate As String
        FromDate = dtFromDate.EditValue
        ToDate = dtToDate.EditValue

        strFromDate = FromDate
        strToDate = ToDate
        Dim tmi As New TimeInterval
        Dim ParentWindow As DatabaseWindow
        ParentWindow = Window.GetWindow(Me)
        tmi.Start = DateTime.MinValue.AddYears(1800)
        tmi.End = Date.Now.AddYears(10)

        ' The previous range ends the day before the current start. For example, a Week start of
        ' the 8th gives the 1st to the 7th, and a Work Week Monday start gives the prior Monday to
        ' Friday. The month case turns a start of Feb 1 into Jan 1 to Jan 31.
        Select Case scTasks.ActiveView.DisplayName
            Case "Week Calendar"
                strToDate = Convert.ToDateTime(strFromDate).AddDays(-1)
                strFromDate = Convert.ToDateTime(strToDate).AddDays(-6)

            Case "Day Calendar"
                strToDate = Convert.ToDateTime(strFromDate).AddDays(-1)
                strFromDate = Convert.ToDateTime(strToDate)

            Case "Work Week Calendar"
                strToDate = Convert.ToDateTime(strFromDate).AddDays(-3)
                strFromDate = Convert.ToDateTime(strToDate).AddDays(-4)

            Case "Timeline Calendar"
                strToDate = Convert.ToDateTime(strFromDate).AddDays(-1)
                strFromDate = Convert.ToDateTime(strToDate).AddDays(-9)

            Case Else
                strToDate = Convert.ToDateTime(strFromDate).AddDays(-1)
                strFromDate = Convert.ToDateTime(strToDate).AddDays(1).AddMonths(-1)
        End Select
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.Clear()
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.AddRange(strFromDate, strToDate)
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.DisplayDate = strFromDate
    End Sub

    ''' <summary>
    ''' With nothing selected, a double-click creates a new action. Otherwise only the first
    ''' selected appointment is used, passing its Id and the part of its Location before the first
    ''' "|".
    ''' </summary>
    Private Sub scTasks_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles scTasks.MouseDoubleClick
        If scTasks.SelectedAppointments.Count = 0 Then
            AddNewAction()
        Else
            RedirectToCaseDiary(CInt(scTasks.SelectedAppointments.Item(0).Id), scTasks.SelectedAppointments.Item(0).Location.Split("|"c)(0))
        End If
    End Sub

    ''' <summary>
    ''' Emptying the menu named RulerMenu means right-clicking the time ruler shows no menu items.
    ''' </summary>
    Private Sub scTasks_PopupMenuShowing(sender As Object, e As SchedulerMenuEventArgs) Handles scTasks.PopupMenuShowing
        If (e.Menu.Name = "RulerMenu") Then
            e.Menu.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Any change of team reloads the calendar at once, using the scheduler's current visible
    ''' interval.
    ''' </summary>
    Private Sub dxlookupTeam_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupTeam.SelectedIndexChanged
        LoadCalanderView()
    End Sub

    ''' <summary>
    ''' Applies an explicit range to the navigator in the same way the back and next handlers do,
    ''' including the DatabaseWindow host requirement.
    ''' </summary>
    Public Sub LoadSidemenu(fromdate As Date, todate As Date)
        Dim ParentWindow As DatabaseWindow
        ParentWindow = Window.GetWindow(Me)
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.Clear()
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.SelectedDates.AddRange(fromdate, todate)
        ParentWindow.MainSideMenu.ctrSideMenuTasks.DateNavigator.DisplayDate = fromdate
    End Sub

End Class
