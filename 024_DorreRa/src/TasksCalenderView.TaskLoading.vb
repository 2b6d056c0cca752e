' Loads calendar tasks for the scheduler from a stored SQL statement, shows them as appointments,
' and picks the scheduler view from the current task type. LoadTasks builds its filter values from
' the action checklist, the handler and team lookups and the scheduler's visible interval. It runs
' the query and returns a DataTable, or Nothing when LoadCount is 1. The outstanding-only
' unchecked handler turns each returned row into a CustomEvent and binds the list to the
' appointment storage. mbLoading is set while the query runs, and the handler checks it so it does
' not start another load.
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraScheduler
Imports System.Windows.Controls
Imports System.Windows
Imports System.ComponentModel
Imports DevExpress.Xpf.Scheduler

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl

    Private Sub chkOutStandingOnly_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkOutStandingOnly.Unchecked
        ' Returns at once while a load is in progress, so check changes made during a load do not
        ' start another query.
        If mbLoading Then Return
        Dim lsHandlerid As String = If(dxlookupHandler.EditValue Is Nothing, "", dxlookupHandler.EditValue.ToString)
        Dim tempObjc As New BindingList(Of CustomEvent)

        Dim SelectedTaskType As String = TasksMainLoadTasksSettings.TaskCurrentType
        ' LoadTasks recomputes taskMode from the handler lookup's visibility and reads the visible
        ' interval itself, so the query depends here on lsHandlerid and the current filter
        ' controls.
        Dim ddd = LoadTasks(lsHandlerid, True, "UNCHECKOUTSTANDING", scTasks.ActiveView.GetVisibleIntervals.Start, scTasks.ActiveView.GetVisibleIntervals.End)
        Dim ss As String = ""
        ' Nothing means LoadCount is 1; the appointment storage then keeps its previous data.
        If ddd Is Nothing Then
        Else

            For i As Integer = 0 To ddd.Rows.Count - 1
                ' Fourteen fields are joined by "|" in a fixed order, with DStatus at zero-based
                ' positions 3 and 5. Anything that splits this string must use the same indexes.
                ' DBNull fields become empty text.
                ss = ddd.Rows(i)("CaseCode").ToString & "|" &
                                      ddd.Rows(i)("HANDLER").ToString & "|" &
                                      ddd.Rows(i)("ACTIONTYPE").ToString & "|" &
                                      ddd.Rows(i)("DStatus").ToString & "|" &
                                      ddd.Rows(i)("DelDate").ToString & "|" &
                                      ddd.Rows(i)("DStatus").ToString & "|" &
                                      ddd.Rows(i)("ASSIGNNO").ToString & "|" &
                                         ddd.Rows(i)("DelegatedFE").ToString & "|" &
                                         ddd.Rows(i)("DueDate").ToString & "|" &
                                         ddd.Rows(i)("From").ToString & "|" &
                                         ddd.Rows(i)("Arrangement").ToString & "|" &
                                         ddd.Rows(i)("ChargeArrangement").ToString & "|" &
                                         ddd.Rows(i)("FNCODE").ToString & "|" &
                                         ddd.Rows(i)("COMPELETEORGENERATEDD").ToString
                ' The start is Date1. The end is DueDate's text with DYENDTIME appended, converted
                ' back by CDate. A DYENDTIME of "00:00:00" is replaced by "00:01:00", so that task
                ' ends one minute after midnight of its due date.
                tempObjc.Add(CreateEvent(ddd.Rows(i)("Action").ToString, ddd.rows(i)("DELEGATIONSTATUS"), GetColorBasedOnActionWorkType(ddd.Rows(i)("ACTIONTYPE").ToString), CDate(ddd.Rows(i)("Date1")), CDate(DateTime.Parse(ddd.Rows(i)("DueDate").ToString) & " " & If(ddd.Rows(i)("DYENDTIME").ToString = "00:00:00", "00:01:00", ddd.rows(i)("DYENDTIME").ToString)), Integer.Parse(ddd.Rows(i)("ActionId").ToString), ss))
            Next

            ' Replaces the whole data source, so appointments from the previous load are dropped.
            scTasks.Storage.AppointmentStorage.DataSource = tempObjc

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when LoadCount is 1. Otherwise it returns the query result, or an empty
    ''' table if anything throws.
    ''' </summary>
    Public Function LoadTasks(Optional handlerId As String = "", Optional ByVal taskMode As Boolean = True, Optional ByVal taskType As String = "", Optional ByVal fromDate As String = "", Optional ByVal toDate As String = "", Optional ByVal teamId As String = "")

        If LoadCount = 1 Then
            Return Nothing
        End If

        Dim dtTasks As New DataTable
        Try
            Dim TypeCode As String = ""

            If ChkAction.EditValue IsNot Nothing Then
                ' Joins the checked action codes into a comma list, so "A" and "B" become "A,B".
                For Each item In ChkAction.EditValue
                    If TypeCode = "" Then
                        TypeCode = item
                    Else
                        TypeCode = TypeCode + "," + item
                    End If
                Next
            End If

            ' With nothing checked, the checklist shows Appointment and @ActionType falls back to
            ' "P".
            If TypeCode = "" Then
                ChkAction.EditValue = "P"
                ChkAction.Text = "Appointment"
            End If

            dtFromDate.EditValue = scTasks.ActiveView.GetVisibleIntervals.Start
            ' The to-date editor shows one day before the interval's End, while the query below
            ' uses the unadjusted End.
            dtToDate.EditValue = scTasks.ActiveView.GetVisibleIntervals.End.AddDays(-1)


            ' The taskMode argument is always overwritten here.
            If dxlookupHandler.Visibility = Windows.Visibility.Visible Then
                taskMode = True
            Else
                taskMode = False
            End If

            ' Arguments are filled from the lookups only when empty and the lookup is visible with
            ' a value.
            If handlerId = "" Then
                If dxlookupHandler.Visibility = Windows.Visibility.Visible Then
                    If dxlookupHandler.EditValue IsNot Nothing Then
                        handlerId = dxlookupHandler.EditValue.ToString
                    End If
                End If
            End If

            If teamId = "" Then
                If dxlookupTeam.Visibility = Windows.Visibility.Visible Then
                    If dxlookupTeam.EditValue IsNot Nothing Then
                        teamId = dxlookupTeam.EditValue.ToString
                    End If
                End If
            End If

            mbLoading = True

            Dim ActionText As String = String.Empty
            Dim WorkStatusText As String = String.Empty
            Dim cmSQLCase As String = String.Empty

            ' OleDb binds parameters by position, so this order must match the placeholders in the
            ' statement.
            Dim sprocParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@HandlerID", handlerId),
                 New OleDb.OleDbParameter("@FromDate", scTasks.ActiveView.GetVisibleIntervals.Start),
                 New OleDb.OleDbParameter("@ToDate", scTasks.ActiveView.GetVisibleIntervals.End),
                 New OleDb.OleDbParameter("@TaskListMode", taskMode),
                 New OleDb.OleDbParameter("@TeamID", teamId),
                 New OleDb.OleDbParameter("@IsOutstandingOnly", chkOutStandingOnly.IsChecked.GetValueOrDefault()),
                 New OleDb.OleDbParameter("@BitWiseID", CurrentUser.mnCurrentHandlerPrivileges),
                 New OleDb.OleDbParameter("@ActionType", IIf(TypeCode = "", "P", TypeCode))
                                                        }


            dtTasks = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCalenderTaskList"), sprocParams)


            mbLoading = False

        Catch ex As Exception
            ' The error is logged and not rethrown, and mbLoading stays as set before the failure.
            Application.LogHandledError(ex)
        End Try

        Return dtTasks


    End Function

    Sub ChangeCalenderView()


        ' Only the view type changes, except that ALL also checks every action item. Week types
        ' get Week, DAYTASK gets Day, and the other listed types get Month. CHECKOUTSTANDING,
        ' UNCHECKOUTSTANDING and unlisted values leave the view as it is.
        Select Case TasksMainLoadTasksSettings.TaskCurrentType

            Case "ALL"
                ChkAction.SelectAllItems()
                scTasks.ActiveViewType = SchedulerViewType.Month

            Case "LASTMONTH"

                scTasks.ActiveViewType = SchedulerViewType.Month

            Case "LASTWEEK"
                scTasks.ActiveViewType = SchedulerViewType.Week


            Case "OUTSTANDING"
                scTasks.ActiveViewType = SchedulerViewType.Month

            Case "OVERDUE"
                scTasks.ActiveViewType = SchedulerViewType.Month

            Case "NEXTMONTH"
                scTasks.ActiveViewType = SchedulerViewType.Month

            Case "NEXTWEEK"
                scTasks.ActiveViewType = SchedulerViewType.Week

            Case "DAYTASK"
                scTasks.ActiveViewType = SchedulerViewType.Day


            Case "CHECKOUTSTANDING"

            Case "UNCHECKOUTSTANDING"


        End Select

    End Sub

End Class
