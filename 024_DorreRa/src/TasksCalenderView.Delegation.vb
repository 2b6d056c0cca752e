' Delegates the selected scheduler appointment to the handler chosen in
' TasksInsertActionAssignmentsDialog, and reloads the calendar's appointments from task rows.
' InsertResources fetches the action's existing delegations and, unless the dialog's handler
' already holds an open released one, calls DiaryInsertDelegation. The delegation's handler, team,
' date and time come from the dialog's shared members, so the dialog must set them before either
' method runs. Appointment Location strings are pipe-separated fields in the layout
' chkOutStandingOnly_Checked builds, and InsertResources reads fields 0, 2 and 12 back out of
' them.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable



    ''' <summary>
    ''' Requires at least one selected appointment. With none, indexing SelectedAppointments throws,
    ''' and the exception is logged and shown.
    ''' </summary>
    Public Sub InsertResources()
        ' Set to 1 once a conflicting delegation is found, which blocks the insert further down.
        Dim IsActive As Integer = 0
        Try
            Dim oNow As DateTime = Date.Now
            Dim dtNow As DateTime = CDate(oNow.ToString("HH:mm"))
            Dim sStartTime As String = dtNow.ToShortTimeString
            ' The fetch uses assignment number 0 and status 2 for the first selected appointment's
            ' Id.
            Dim parameters() As OleDbParameter = {New OleDbParameter("@ACTIONID", scTasks.SelectedAppointments(0).Id),
                                                    New OleDbParameter("@ASSIGNNO", 0),
                                                    New OleDbParameter("@STATUS", 2)}
            Dim DTDoc As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations"), parameters)
            For Each row As DataRow In DTDoc.Rows
                ' All three tests must hold: the trimmed HANDLER equals the dialog's CCode, STATUS
                ' is 0 and DELTYPE is "Released". The message is shown once for each matching row,
                ' so two matching rows show it twice.
                If row.Item("HANDLER").ToString.Trim = TasksInsertActionAssignmentsDialog.CCode And row.Item("STATUS") = 0 And row.Item("DELTYPE") = "Released" Then
                    IsActive = 1
                    Dim ButtonsContent As New List(Of String)
                    ButtonsContent.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AlreadyHandlerAssignArgs",
                                                                    scTasks.SelectedAppointments(0).Location.Split("|"c)(0)), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, ButtonsContent, Nothing, 1)
                End If
            Next
            If IsActive = 0 Then
                ' ReleaseAction 0 records owner "N" with type "Delegated". Any other value records
                ' owner "Y" with type "Released". Both branches pass 0 for both status arguments.
                If TasksInsertActionAssignmentsDialog.ReleaseAction = 0 Then
                    ' Location fields 12, 2 and 0 hold FNCODE, ACTIONTYPE and CaseCode. They are
                    ' passed as delegate, category and case code. This needs at least 13 fields,
                    ' or indexing throws and the handler below reports it.
                    DiaryInsertDelegation("N", "Delegated", 0, 0, scTasks.SelectedAppointments(0).Location.Split("|"c)(12), scTasks.SelectedAppointments(0).Location.Split("|"c)(2), CInt(scTasks.SelectedAppointments(0).Id), scTasks.SelectedAppointments(0).Location.Split("|"c)(0))
                Else
                    DiaryInsertDelegation("Y", "Released", 0, 0, scTasks.SelectedAppointments(0).Location.Split("|"c)(12), scTasks.SelectedAppointments(0).Location.Split("|"c)(2), CInt(scTasks.SelectedAppointments(0).Id), scTasks.SelectedAppointments(0).Location.Split("|"c)(0))
                End If
            End If
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one delegation record and inserts it with CCInsertDiaryDelegations. The statement's
    ''' scalar result is read as a success flag or an error text.
    ''' </summary>
    Public Sub DiaryInsertDelegation(diaryowner As String, DelType As String,
                                         Optional ByVal diarystatus As Integer = 0,
                                         Optional ByVal DELEGATESTATUS As Integer = 0,
                                         Optional ByVal Handler1 As String = "",
                                         Optional ByVal category As String = "",
                                         Optional ByVal actionid1 As Integer = 0, Optional ByVal CaseCode As String = "")
        ' Failures are logged and shown, not rethrown.
        Try
            Dim sCurHandler As String = ""
            Dim sCurTeam As String = ""
            sCurHandler = TasksInsertActionAssignmentsDialog.CCode
            sCurTeam = TasksInsertActionAssignmentsDialog.CTeam
            Dim sCurDate As String = TasksInsertActionAssignmentsDialog.ActionDate
            Dim sCurTime As String = TasksInsertActionAssignmentsDialog.ActionTime

            ' OleDb binds parameters by position, not name, so this order must match the
            ' placeholders in CCInsertDiaryDelegations. The dialog's date and time fill both the
            ' start and due columns. The returned, reviewed and returned-by columns are null. The
            ' current user is both the from-handler and the recording user.
            Dim parameters() As OleDbParameter = {New OleDbParameter("@ACTIONID", actionid1),
                                                  New OleDbParameter("@HANDLER", sCurHandler),
                                                  New OleDbParameter("@TEAM", sCurTeam),
                                                  New OleDbParameter("@DATE", sCurDate),
                                                  New OleDbParameter("@TIME", Globals.ConvertToShortTime(sCurTime)),
                                                  New OleDbParameter("@DATER", DBNull.Value),
                                                  New OleDbParameter("@TIMER", DBNull.Value),
                                                  New OleDbParameter("@DUEDATE", sCurDate),
                                                  New OleDbParameter("@DUETIME", Globals.ConvertToShortTime(sCurTime)),
                                                  New OleDbParameter("@REVIEW", DBNull.Value),
                                                  New OleDbParameter("@STATUS", diarystatus),
                                                  New OleDbParameter("@OWNER", diaryowner),
                                                  New OleDbParameter("@DELEGATE", Handler1),
                                                  New OleDbParameter("@DELEGATESTATUS", DELEGATESTATUS),
                                                  New OleDbParameter("@ACTIONTYPE", category),
                                                  New OleDbParameter("@ASSIGNNO", 0),
                                                  New OleDbParameter("@FROMHANDLER", CurrentUser.msCurrentHandler),
                                                  New OleDbParameter("@RETURNEDBY", DBNull.Value),
                                                  New OleDbParameter("@DELTYPE", DelType),
                                                   New OleDbParameter("@CRRUSER", CurrentUser.msCurrentHandler)}
            ' If the scalar is Nothing, ToString throws and the catch below reports it. Any text
            ' other than "True" is treated as an error message.
            Dim StrRes As String = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CCInsertDiaryDelegations"), parameters, True).ToString
            If StrRes <> "True" Then
                Dim ButtonsContent As New List(Of String)
                ButtonsContent.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ' The failure text is followed by the delegation type and case code, e.g. "err
                ' Released ( C1 )".
                Globals.ShowMessage(Window.GetWindow(Me), StrRes & " " & DelType & " ( " & CaseCode & " )", ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Question, ButtonsContent, Nothing, 1)
            End If
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the GetTeamLookupList statement without parameters. It returns the filled table, so the
    ''' empty table created first is discarded.
    ''' </summary>
    Public Function LoadTeamLookup() As DataTable
        Dim dtTeammebers As New DataTable
        Dim msSQLStatement As String

        msSQLStatement = ResCode.GetSQLStatement("GetTeamLookupList")
        dtTeammebers = DBCode.moKHD.FillDataTableWithoutTransaction(msSQLStatement)
        Return dtTeammebers
    End Function


    Private Sub chkOutStandingOnly_Checked(sender As Object, e As RoutedEventArgs) Handles chkOutStandingOnly.Checked
        ' Skips the reload while the view is still loading, so setting the checkbox during setup
        ' does not query the database.
        If mbLoading Then Return
        ' With no handler selected in the lookup, an empty handler is passed and LoadTasks
        ' decides from the lookup's visibility.
        Dim sHandler As String = If(dxlookupHandler.EditValue Is Nothing, "", dxlookupHandler.EditValue.ToString)
        Dim _events As New BindingList(Of CustomEvent)
        Dim _CurrentType As String = TasksMainLoadTasksSettings.TaskCurrentType
        Dim msWhereClause As String
        ' The query covers only the range the active view currently shows, in the
        ' "CHECKOUTSTANDING" mode.
        Dim ds = LoadTasks(sHandler, True, "CHECKOUTSTANDING", scTasks.ActiveView.GetVisibleIntervals.Start, scTasks.ActiveView.GetVisibleIntervals.End, "")
        If ds IsNot Nothing Then


            For i As Integer = 0 To ds.Rows.Count - 1
                ' The field order here is the contract InsertResources depends on: 0 CaseCode, 2
                ' ACTIONTYPE, 12 FNCODE. DStatus occupies both 3 and 5. A "|" inside any value
                ' shifts every later index, e.g. FNCODE would no longer be at 12.
                msWhereClause = ds.Rows(i)("CaseCode").ToString & "|" & ds.Rows(i)("HANDLER").ToString & "|" & ds.Rows(i)("ACTIONTYPE").ToString & "|" &
                                ds.Rows(i)("DStatus").ToString & "|" &
                                ds.Rows(i)("DelDate").ToString & "|" & ds.Rows(i)("DStatus").ToString & "|" &
                                ds.Rows(i)("ASSIGNNO").ToString & "|" &
                                ds.Rows(i)("DelegatedFE").ToString & "|" &
                                ds.Rows(i)("DueDate").ToString & "|" & ds.Rows(i)("From").ToString & "|" &
                                ds.Rows(i)("Arrangement").ToString & "|" &
                               ds.Rows(i)("ChargeArrangement").ToString & "|" &
                               ds.Rows(i)("FNCODE").ToString & "|" &
                               ds.Rows(i)("COMPELETEORGENERATEDD").ToString


                ' The start comes from Date1. The end is DueDate's date joined with DYENDTIME. An
                ' end time of exactly "00:00:00" is replaced by "00:01:00", so such a task ends
                ' one minute after midnight rather than at midnight.
                _events.Add(CreateEvent(ds.Rows(i)("Action").ToString,
                                            ds.rows(i)("DELEGATIONSTATUS"), GetColorBasedOnActionWorkType(ds.Rows(i)("ACTIONTYPE").ToString),
                                                                         CDate(ds.Rows(i)("Date1")), CDate(DateTime.Parse(ds.Rows(i)("DueDate").ToString) & " " & If(ds.Rows(i)("DYENDTIME").ToString <> "00:00:00", ds.rows(i)("DYENDTIME").ToString, "00:01:00")), Integer.Parse(ds.Rows(i)("ActionId").ToString), msWhereClause))

            Next

            ' Assigning a new list replaces all appointments the scheduler showed. If LoadTasks
            ' returns Nothing, the previous appointments stay.
            scTasks.Storage.AppointmentStorage.DataSource = _events
        End If
    End Sub

End Class
