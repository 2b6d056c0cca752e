' Loads the diary task list into the dxgDiary grid and keeps the record-range combobox, the filter
' notes and the row selection in step with it. LoadTasks builds or receives a
' TasksMainLoadTasksSettings, stores it in the Tag of a 100 ms WinForms timer and shows the gWait
' overlay. The timer's Tick handler runs ky_NETGetTaskListXML with the settings' XML, maps each
' returned row to a TaskItem, rebinds the grid and rebuilds the combobox from the total record
' count. SetTasksMainLoadTasksSettings reads that combobox back, with the lookup, date,
' outstanding and search controls, so each load's band choice shapes the next request.
Imports DevExpress.Xpf.Grid
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports DevExpress.XtraScheduler
Imports System.Collections.ObjectModel
Imports System.Windows

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Runs when the control is hidden or collapsed, but not while ClosingDown is set. It stores
    ''' the current handler, or the current team in team view, as shared values on
    ''' TasksMainLoadTasksSettings. This only happens when a matter is open.
    ''' </summary>
    Private Sub TasksMain_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If ClosingDown = False Then
            If Me.Visibility = Windows.Visibility.Collapsed Or Me.Visibility = Windows.Visibility.Hidden Then
                ' With no current matter the stored handler or team is left as it was.
                If oMainWindow.moCurrentMatter IsNot Nothing Then
                    If Me.IsTeamView = False Then
                        TasksMainLoadTasksSettings.TaskCurrentHandler = dxlookupHandler.EditValue
                    Else
                        TasksMainLoadTasksSettings.TaskCurrentTeam = dxlookupTeam.EditValue
                    End If
                End If
            End If
        End If
    End Sub

#Region "Handler Lookup"
    ''' <summary>
    ''' Returns whatever moKHD fills from the named "GetHandlersLookupList" statement. The empty
    ''' DataTable created first is replaced by that result.
    ''' </summary>
    Public Function LoadHandlersLookup() As DataTable
        Dim oDT As New DataTable
        oDT = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetHandlersLookupList"))
        Return oDT
    End Function

    ''' <summary>
    ''' Same pattern as LoadHandlersLookup, using the "GetTeamLookupList" statement.
    ''' </summary>
    Public Function LoadTeamLookup() As DataTable
        Dim oDT As New DataTable
        oDT = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTeamLookupList"))
        Return oDT
    End Function
#End Region


#Region "Load Tasks"
    ''' <summary>
    ''' Defers the actual load by one tick so the wait overlay can be drawn first. The pending
    ''' settings travel in its Tag. At most one such timer exists at a time.
    ''' </summary>
    Private WithEvents mtLoadTasks As System.Windows.Forms.Timer

    ''' <summary>
    ''' Maps a database null to 0 and converts anything else with Convert.ToInt64. For example, a
    ''' DBNull ASSIGNNO becomes 0 and a stored 42 becomes 42. A value that cannot be converted still
    ''' throws.
    ''' </summary>
    Friend Shared Function ToInt64OrZero(ByVal value As Object) As Long
        If IsDBNull(value) Then Return 0
        Return Convert.ToInt64(value)
    End Function

    ''' <summary>
    ''' Loads using settings built from the current state of the controls.
    ''' </summary>
    Public Sub LoadTasks()
        LoadTasks(Nothing)
    End Sub

    ''' <summary>
    ''' Queues a load for the given settings, or for settings built from the controls when oLT is
    ''' Nothing. Any error while building those settings is swallowed and ends the call with nothing
    ''' queued. Settings with an empty ParameterXML also queue nothing, so the wait overlay is not
    ''' shown.
    ''' </summary>
    Public Sub LoadTasks(ByVal oLT As TasksMainLoadTasksSettings)

        If oLT Is Nothing Then
            Try
                oLT = SetTasksMainLoadTasksSettings()
            Catch ex As Exception
            End Try
            If oLT Is Nothing Then Exit Sub
        End If

        If String.IsNullOrEmpty(oLT.ParameterXML) = False Then

            ' Any load still waiting is cancelled, so calls less than 100 ms apart collapse into
            ' the last one.
            If mtLoadTasks IsNot Nothing Then
                Try
                    mtLoadTasks.Stop()
                Catch ex As Exception
                End Try

                Try
                    mtLoadTasks.Dispose()
                Catch ex As Exception
                End Try

                mtLoadTasks = Nothing
            End If


            ' The overlay is shown before the timer starts and is hidden again at the end of
            ' mtLoadTasks_Tick.
            Me.gWait.Visibility = Windows.Visibility.Visible

            mtLoadTasks = New System.Windows.Forms.Timer
            mtLoadTasks.Interval = 100
            mtLoadTasks.Tag = oLT
            mtLoadTasks.Start()

        End If
    End Sub

    ''' <summary>
    ''' Does the deferred load once. The timer is stopped and disposed first so the tick cannot
    ''' repeat, and the settings are taken from its Tag before disposal.
    ''' </summary>
    Private Sub mtLoadTasks_Tick(sender As Object, e As EventArgs) Handles mtLoadTasks.Tick

        BusyOrNot.SetBusy()

        Dim LoadTask As TasksMainLoadTasksSettings = Nothing

        If mtLoadTasks IsNot Nothing Then

            Try
                mtLoadTasks.Stop()
            Catch ex As Exception
            End Try


            Try
                LoadTask = TryCast(mtLoadTasks.Tag, TasksMainLoadTasksSettings)
            Catch ex As Exception
            End Try

            Try
                mtLoadTasks.Dispose()
            Catch ex As Exception
            End Try

            mtLoadTasks = Nothing

        End If


        ' Without settings there is nothing to load, so only the overlay is cleared.
        If LoadTask Is Nothing Then
            Me.gWait.Visibility = Windows.Visibility.Collapsed

        Else

            Dim oDs As DataSet = Nothing
            Dim p_DBQueryParameter As OleDbParameter
            Dim p_TotalRecords As OleDbParameter
            Dim TotalRecords As Integer = 0
            Dim RowToSelect As TaskItem = Nothing
            Dim RowToselectID As Integer = 0
            ' Only the first requested item is matched by ACTIONID. When none is requested the ID
            ' stays 0.
            If LoadTask.ItemsToSelectCount > 0 Then
                RowToselectID = LoadTask.ItemToSelect(0)
            End If

            ' Size -1 lets the XML parameter carry a string of any length.
            p_DBQueryParameter = New OleDbParameter("XML", OleDbType.VarWChar, -1)
            p_DBQueryParameter.Value = LoadTask.ParameterXML

            ' Output parameter; the procedure fills it with the total number of matching records,
            ' which can exceed the rows returned for the chosen band.
            p_TotalRecords = New OleDbParameter("TotalRecords", OleDbType.Integer)
            p_TotalRecords.Direction = ParameterDirection.Output
            p_TotalRecords.Value = 0

            Dim sQueryParameters() As OleDbParameter = {p_DBQueryParameter, p_TotalRecords}

            ' Built in full before the grid sees it, so the grid is rebound once rather than once
            ' per row.
            Dim Tasks As New ObservableCollection(Of TaskItem)

            Try
                Try
                    ' A failed query is logged and shown to the user, and leaves oDs as Nothing.
                    ' The grid then shows an empty list and TotalRecords stays 0.
                    oDs = DBCode.moKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETGetTaskListXML]", sQueryParameters, True)
                Catch ex As Exception
                    Application.LogHandledError(ex)
                    Dim saMsgButton As New List(Of String)
                    saMsgButton.Add(GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Warning, saMsgButton, Nothing, 1)
                End Try

                If oDs IsNot Nothing AndAlso oDs.Tables IsNot Nothing AndAlso oDs.Tables.Count > 0 Then
                    Try
                        With oDs.Tables(0)
                            ' Convert.ToString turns a DBNull into an empty string.
                            ' Null integer columns read as 0, null text columns as an empty
                            ' string, and null date columns are left unset.
                            ' Any other conversion failure ends the loop through the outer Catch.
                            ' In that case the rows read so far are kept and TotalRecords stays 0.
                            For Each r As DataRow In .Rows
                                Dim ti As New TaskItem
                                ti.CASECODE = Convert.ToString(r("CASECODE"))
                                ' DATE1 feeds both the date and an "HH:mm" time string, each
                                ' converted by Globals.GetLocalTime.
                                If Not IsDBNull(r("DATE1")) Then ti.DATE1 = Globals.GetLocalTime(Convert.ToDateTime(r("DATE1")))
                                If Not IsDBNull(r("DATE1")) Then ti.Time = Format(Globals.GetLocalTime(Convert.ToDateTime(r("DATE1"))), "HH:mm")
                                ti.ACTIONTYPE = Convert.ToString(r("ACTIONTYPE"))
                                ti.PROCESSTYPE = Convert.ToString(r("PROCESSTYPE"))
                                ti.FNCODE = Convert.ToString(r("FNCODE"))
                                ti.TEAM = Convert.ToString(r("TEAM"))
                                ti.HIGHLIGHTED = Convert.ToString(r("HIGHLIGHTED"))
                                ti.ClientCase = Convert.ToString(r("ClientCase"))
                                ti.ClientName = Convert.ToString(r("ClientName"))
                                ti.PRIORITY = Convert.ToString(r("PRIORITY"))
                                ti.ASSIGNNO = ToInt64OrZero(r("ASSIGNNO"))
                                ti.ACTIONID = ToInt64OrZero(r("ACTIONID"))
                                ti.DelType = Convert.ToString(r("DelType"))
                                ti.DDStatus = ToInt64OrZero(r("DDStatus"))
                                ti.COMPELETEORGENERATE = Convert.ToString(r("COMPELETEORGENERATE"))
                                ti.DELEGATIONSTATUS = ToInt64OrZero(r("DELEGATIONSTATUS"))
                                If Not IsDBNull(r("DelDate")) Then ti.DelDate = CDate(r("DelDate"))
                                ti.DELEGATESTATUS = ToInt64OrZero(r("DELEGATESTATUS"))
                                ti.Duration = Convert.ToString(r("Duration"))
                                ti.From = Convert.ToString(r("From"))
                                ti.HANDLER = Convert.ToString(r("HANDLER"))
                                ti.WORKPROCESS = ToInt64OrZero(r("WORKPROCESS"))
                                ti.Flag = ToInt64OrZero(r("Flag"))
                                ti.DStatus = ToInt64OrZero(r("DStatus"))
                                ti.PROCESSSTATUS = ToInt64OrZero(r("PROCESSSTATUS"))
                                ti.OWNER = Convert.ToString(r("OWNER"))
                                ti.Action = Convert.ToString(r("Action"))
                                ti.Synopsis = Convert.ToString(r("Synopsis"))
                                ti.User1 = Convert.ToString(r("User1"))
                                ti.User2 = Convert.ToString(r("User2"))
                                ti.User3 = Convert.ToString(r("User3"))
                                ti.YourRef = Convert.ToString(r("YourRef"))
                                If Not IsDBNull(r("DueDate")) Then ti.DueDate = Globals.GetLocalTime(Convert.ToDateTime(r("DueDate")), True)
                                ti.DueTime = Convert.ToString(r("DueTime"))
                                ti.OldRef = Convert.ToString(r("OldRef"))
                                ti.ActionCode = Convert.ToString(r("ActionCode"))
                                ti.ActionStatus = Convert.ToString(r("ActionStatus"))
                                ti.FileColour = Convert.ToString(r("FileColour"))
                                ti.BackgroundColour = Convert.ToString(r("BackgroundColour"))
                                ti.COMPELETEORGENERATEDD = Convert.ToString(r("COMPELETEORGENERATEDD"))
                                ti.DRAFTBILLNO = ToInt64OrZero(r("DRAFTBILLNO"))
                                ti.CaseFe = Convert.ToString(r("CaseFe"))
                                ti.ActionTitle = Convert.ToString(r("ActionTitle"))
                                ti.WorkFlow = Convert.ToString(r("WorkFlow"))
                                ti.DYSTARTTIME = ToInt64OrZero(r("DYSTARTTIME"))
                                ti.DYENDTIME = ToInt64OrZero(r("DYENDTIME"))
                                ti.FeeEarner = Convert.ToString(r("Fee Earner"))
                                ti.Secretary = Convert.ToString(r("Secretary"))
                                ti.Partner = Convert.ToString(r("Partner"))
                                ti.MatterDescription = Convert.ToString(r("MatterDescription"))
                                ' Description is taken from the same "Action" column as Action.
                                ti.Description = Convert.ToString(r("Action"))
                                If Not IsDBNull(r("CreationDate")) Then ti.CreationDate = r("CreationDate")
                                ti.DelegatedFE = Convert.ToString(r("DelegatedFE"))
                                ti.Arrangement = Convert.ToString(r("Arrangement"))
                                ti.ChargeArrangement = Convert.ToString(r("ChargeArrangement"))
                                ' Each item keeps the search text that was current when the list
                                ' was loaded.
                                ti.SearchString = Me.dxgDiary_Search.txtSearch.Text

                                Tasks.Add(ti)

                                ' If several rows share the requested ACTIONID, the last one read
                                ' is the one selected.
                                If ti.ACTIONID = RowToselectID Then
                                    RowToSelect = ti
                                End If

                            Next
                        End With

                        ' Read only after every row is mapped, so a mapping failure leaves
                        ' TotalRecords at 0.
                        TotalRecords = p_TotalRecords.Value

                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception
            Finally
                ' The dataset is disposed whether or not mapping succeeded. The TaskItems already
                ' hold copies of the values they need.
                If oDs IsNot Nothing Then
                    oDs.Dispose()
                End If
            End Try

            ' mbLoading stays true while the grid is rebound and the selection is set, and is
            ' cleared afterwards. Setting ItemsSource to Nothing first makes the grid drop the old
            ' collection before the new one is bound.
            mbLoading = True
            dxgDiary.ItemsSource = Nothing
            dxgDiary.ItemsSource = Tasks

            Me.mnTotalRecords = TotalRecords
            dxgDiary_Search.lblFilterVisible = 0
            ' The previous band choice is kept, so reloading a large list stays on the same range.
            Dim idx As Integer = ComboboxLimit.SelectedIndex


            ' Up to 5000 records fit in one load, so the band combobox is hidden and emptied.
            ' Because it is hidden, the next SetTasksMainLoadTasksSettings uses the default range
            ' of 0 to 5000.
            If Me.mnTotalRecords <= 5000 Then
                'Hide the combobox
                Me.ComboboxLimit.Visibility = Windows.Visibility.Hidden
                dxgDiary_Search.lblFilterVisible = 1
                idx = -1
                Me.ComboboxLimit.Items.Clear()
            ElseIf Me.mnTotalRecords <= 10000 Then
                'Show the combobox - >5000 and format and display data
                Me.ComboboxLimit.Items.Clear()
                Me.ComboboxLimit.Items.Add(AddNewComboItem("All", "Select this to return all the records."))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("0-5K", "Select this to return records range from 1 to 5000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("5K-10K", "Select this to return records range from 5000 to 10000"))
                ' When there was no earlier choice, the "0-5K" band (index 1) is chosen, matching
                ' the default 5000-row load. For example, a total of 12000 gives four items with
                ' index 1 selected.
                If idx = -1 Then idx = 1
                Me.ComboboxLimit.SelectedIndex = idx
                Me.ComboboxLimit.Visibility = Windows.Visibility.Visible

            ElseIf Me.mnTotalRecords <= 20000 Then
                'Show the combobox
                Me.ComboboxLimit.Visibility = Windows.Visibility.Visible
                Me.ComboboxLimit.Items.Clear()
                Me.ComboboxLimit.Items.Add(AddNewComboItem("All", "Select this to return all the records."))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("0-5K", "Select this to return records range from 1 to 5000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("5K-10K", "Select this to return records range from 5000 to 10000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("10K-20K", "Select this to return records range from 10000 to 20000"))
                If idx = -1 Then idx = 1
                Me.ComboboxLimit.SelectedIndex = idx
            ElseIf Me.mnTotalRecords <= 50000 Then
                'Show the combobox
                Me.ComboboxLimit.Visibility = Windows.Visibility.Visible
                Me.ComboboxLimit.Items.Clear()
                Me.ComboboxLimit.Items.Add(AddNewComboItem("All", "Select this to return all the records."))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("0-5K", "Select this to return records range from 1 to 5000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("5K-10K", "Select this to return records range from 5000 to 10000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("10K-20K", "Select this to return records range from 10000 to 20000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("20K-50K", "Select this to return records range from 20000 to 50000"))
                If idx = -1 Then idx = 1
                Me.ComboboxLimit.SelectedIndex = idx
            Else
                'Show the combobox
                Me.ComboboxLimit.Visibility = Windows.Visibility.Visible
                Me.ComboboxLimit.Items.Clear()
                Me.ComboboxLimit.Items.Add(AddNewComboItem("All", "Select this to return all the records."))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("0-5K", "Select this to return records range from 1 to 5000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("5K-10K", "Select this to return records range from 5000 to 10000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("10K-20K", "Select this to return records range from 10000 to 20000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem("20K-50K", "Select this to return records range from 20000 to 50000"))
                Me.ComboboxLimit.Items.Add(AddNewComboItem(">50K", "Select this to return records from 50000"))
                If idx = -1 Then idx = 1
                Me.ComboboxLimit.SelectedIndex = idx
            End If

            ' A filter carried in the settings replaces the grid's filter. Otherwise any filter
            ' already on the grid stays in place.
            If String.IsNullOrEmpty(LoadTask.FilterString) = False Then
                dxgDiary.FilterString = LoadTask.FilterString
            End If

            ' Works out how many rows the chosen band actually fetched, for the tooltip. Index 2
            ' with a total of 8000 gives 8000 - 5000 = 3000. Index 4 with a total of 60000 gives
            ' the full 30000 of that band. "All" or no band gives the whole total. Each trueValue
            ' comparison is simply the condition in brackets.
            If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                Dim NumberOnDatabaseBeforeFilterapplied As String
                Dim trueValue As Boolean = True
                If trueValue = (Me.ComboboxLimit.SelectedIndex = 1) Then
                    NumberOnDatabaseBeforeFilterapplied = "5000"
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 2 And mnTotalRecords < 10000) Then
                    NumberOnDatabaseBeforeFilterapplied = (Me.mnTotalRecords - 5000).ToString
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 2) Then
                    NumberOnDatabaseBeforeFilterapplied = "5000"
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 3 And mnTotalRecords < 20000) Then
                    NumberOnDatabaseBeforeFilterapplied = (Me.mnTotalRecords - 10000).ToString
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 3) Then
                    NumberOnDatabaseBeforeFilterapplied = "10000"
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 4 And mnTotalRecords < 50000) Then
                    NumberOnDatabaseBeforeFilterapplied = (Me.mnTotalRecords - 20000).ToString
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 4) Then
                    NumberOnDatabaseBeforeFilterapplied = "30000"
                ElseIf trueValue = (Me.ComboboxLimit.SelectedIndex = 5) Then
                    NumberOnDatabaseBeforeFilterapplied = (Me.mnTotalRecords - 50000).ToString
                Else
                    NumberOnDatabaseBeforeFilterapplied = Me.mnTotalRecords.ToString
                End If
                dxgDiary_Search.lblTextTooltip = "Please note that the filter is applied after the data are retrieved. There may therefore be less than " & NumberOnDatabaseBeforeFilterapplied & " items shown in the grid."
            Else
                dxgDiary_Search.lblTextTooltip = String.Empty
            End If

            ' Only totals above 5000 have bands, and each band gets a note naming the row range
            ' shown and whether the grid filter narrows it. The upper bound is the total when the
            ' total falls inside the band. For example, index 3 with 15000 records reads "rows
            ' 10001 to 15000".
            If mnTotalRecords > 5000 Then
                If Me.ComboboxLimit.SelectedIndex = 1 Then
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        dxgDiary_Search.lblText = "Note: Filter applied to the first 5000 rows. Please use Search to narrow down your results."
                    Else
                        dxgDiary_Search.lblText = "Note: You are seeing the first 5000 rows. Please use Search to narrow down your results."
                    End If
                ElseIf Me.ComboboxLimit.SelectedIndex = 2 Then
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        If mnTotalRecords < 10000 Then
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 5001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 5001 to 10000. Please use Search to narrow down your results."
                        End If
                    Else
                        If mnTotalRecords < 10000 Then
                            dxgDiary_Search.lblText = "Note: You are seeing rows 5001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: You are seeing rows 5001 to 10000. Please use filter to improve on your search results."
                        End If
                    End If

                ElseIf Me.ComboboxLimit.SelectedIndex = 3 Then
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        If mnTotalRecords < 20000 Then
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 10001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 10001 to 20000. Please use filter to improve on your search results."
                        End If
                    Else
                        If mnTotalRecords < 20000 Then
                            dxgDiary_Search.lblText = "Note: You are seeing rows 10001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: You are seeing rows 10001 to 20000. Please use filter to improve on your search results."
                        End If
                    End If
                ElseIf Me.ComboboxLimit.SelectedIndex = 4 Then
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        If mnTotalRecords < 50000 Then
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 20001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: Filter applied to rows 20001 to 50000. Please use filter to improve on your search results."
                        End If
                    Else
                        If mnTotalRecords < 50000 Then
                            dxgDiary_Search.lblText = "Note: You are seeing rows 20001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                        Else
                            dxgDiary_Search.lblText = "Note: You are seeing rows 20001 to 50000. Please use filter to improve on your search results."
                        End If
                    End If
                ElseIf Me.ComboboxLimit.SelectedIndex = 5 Then
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        dxgDiary_Search.lblText = "Note: Filter applied to rows 50001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                    Else
                        dxgDiary_Search.lblText = "Note: You are seeing rows 50001 to " & Me.mnTotalRecords.ToString & ". Please use Search to narrow down your results."
                    End If
                Else
                    If String.IsNullOrEmpty(dxgDiary.FilterString) = False Then
                        dxgDiary_Search.lblText = "Note: Filter applied to all " & Me.mnTotalRecords.ToString & " rows. Please use filter to improve on your search results."
                    Else
                        dxgDiary_Search.lblText = "Note: You are seeing all " & Me.mnTotalRecords.ToString & " rows. Please use filter to improve on your search results."
                    End If
                End If
            Else
                ' At 5000 records or fewer no range note is set, and the combobox is left empty
                ' with nothing selected.
                Me.ComboboxLimit.SelectedIndex = -1
                Me.ComboboxLimit.Items.Clear()
            End If

            ' The selection is cleared before the new one is applied, so rows from the previous
            ' list are never left selected.
            Me.dxgDiary.UnselectAll()

            Me.dxgDiary.CurrentItem = Nothing

            ' With no requested row found and no multi-row request, the first task is selected by
            ' default. On an empty list nothing is selected.
            If RowToSelect Is Nothing And LoadTask.RowsToSelectCount = 0 Then
                If Tasks.Count > 0 Then
                    Me.dxgDiary.SelectedItem = Tasks(0)
                    Me.dxgDiary.CurrentItem = Tasks(0)
                End If
            Else

                ' A multi-row request takes priority over the single ACTIONID match. Each
                ' requested row is passed to MultipleSelection in order.
                If LoadTask.RowsToSelectCount > 0 Then

                    For counter As Integer = 0 To LoadTask.RowsToSelectCount - 1
                        MultipleSelection(LoadTask.RowToSelect(counter))
                    Next
                Else
                    Me.dxgDiary.SelectedItem = RowToSelect
                    Me.dxgDiary.CurrentItem = RowToSelect
                End If

            End If


            mbLoading = False


            Me.gWait.Visibility = Windows.Visibility.Collapsed

        End If

    End Sub


    ''' <summary>
    ''' Builds settings for the task type currently stored on TasksMainLoadTasksSettings.
    ''' </summary>
    Public Function SetTasksMainLoadTasksSettings() As TasksMainLoadTasksSettings

        Return SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)

    End Function


    ''' <summary>
    ''' Converts the band chosen in the combobox into StartRecord and MaxRecord, then builds the
    ''' settings from the current controls. The combobox counts only while it is visible with an
    ''' item selected; otherwise the range is 0 to 5000. For example, index 2 gives 5001 to 10000,
    ''' while index 0 ("All") gives 0 to 999999.
    ''' </summary>
    Public Function SetTasksMainLoadTasksSettings(ByVal sTaskType As String) As TasksMainLoadTasksSettings

        Dim StartRecord As Integer = 0
        Dim MaxRecord As Integer = 5000

        If Me.ComboboxLimit IsNot Nothing Then
            If Me.ComboboxLimit.Visibility = Windows.Visibility.Visible Then
                If Me.ComboboxLimit.SelectedIndex >= 0 Then
                    If Me.ComboboxLimit.SelectedIndex = 0 Then
                        MaxRecord = 999999
                    ElseIf Me.ComboboxLimit.SelectedIndex = 1 Then
                        'Maxrecord already defined as 5000
                    ElseIf Me.ComboboxLimit.SelectedIndex = 2 Then
                        StartRecord = 5001
                        MaxRecord = 10000
                    ElseIf Me.ComboboxLimit.SelectedIndex = 3 Then
                        StartRecord = 10001
                        MaxRecord = 20000
                    ElseIf Me.ComboboxLimit.SelectedIndex = 4 Then
                        StartRecord = 20001
                        MaxRecord = 50000
                    ElseIf Me.ComboboxLimit.SelectedIndex = 5 Then
                        StartRecord = 50001
                        MaxRecord = 999999
                    End If
                End If
            End If
        End If


        Dim ReturnResult As TasksMainLoadTasksSettings = Nothing


        ' Team view sends an empty handler, False and the team lookup value. Handler view sends
        ' the handler lookup value, True and an empty team. Both pass the same date range,
        ' outstanding-only flag, record range and search text.
        If IsTeamView = True Then
            ReturnResult = TasksMainLoadTasksSettings.GetTaskMainLoadTasksSettings("", False, sTaskType, dtFromDate.DateTime, dtToDate.DateTime, dxlookupTeam.EditValue, chkOutStandingOnly.IsChecked.Value, StartRecord, MaxRecord, dxgDiary_Search.txtSearch.Text)
        Else
            ReturnResult = TasksMainLoadTasksSettings.GetTaskMainLoadTasksSettings(dxlookupHandler.EditValue, True, sTaskType, dtFromDate.DateTime, dtToDate.DateTime, "", chkOutStandingOnly.IsChecked.Value, StartRecord, MaxRecord, dxgDiary_Search.txtSearch.Text)
        End If

        Return ReturnResult

    End Function

#End Region


End Class
