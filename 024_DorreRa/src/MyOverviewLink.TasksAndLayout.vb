' Colours the overview's time, fee, invoice and WIP progress bars green or red against a 75
' percent threshold, opens the task list filtered by the summary that was clicked, and saves the
' dock layout for each handler. Layout changes from dockManager1 restart a one-second timer. Only
' when that timer fires does SetView pass the layout through a temporary XML file into the
' database. GetView does the reverse, and ResetView copies the shared "ALLUSERS" layout into the
' handler's record before calling GetView. The timerSave field is shared by the debounce, the tick
' handler and Dispose, each of which stops, disposes and clears it.
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports KHCommonControls.KHCommonControls
Imports EvlavelData.Globals.ServerNamespace
Imports KHSkins.KHSkin
Imports System.Windows.Media.Animation
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.XtraRichEdit.Commands
Imports System.Windows.Forms
Imports TelleVia
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Scheduler
Imports LanneVan.LanneVan
Imports DevExpress.XtraRichEdit
Imports EvlavelData
Imports DevExpress.Xpf.DocumentViewer
Imports MsgReaderKH.MsgReaderKH
Imports OyezHandler.Oyez
Imports obdanor
Imports KHNetworkSecurity.NetworkSecurity


Partial Public Class MyOverviewLink
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Each bar turns green when its value is above 75 percent of a target and red otherwise, with
    ''' both styles looked up from grdMainGrid resources; a target of zero counts as 100 percent and
    ''' shows green, and exactly 75 percent gives red. For the four time bars the target is the time
    ''' expected so far, counted from 9:00 (540 minutes after midnight) and clamped between zero and
    ''' the bar's Maximum; the other bars use their own Maximum as the target.
    ''' </summary>
    Private Sub SetProgressBarColor()
        Dim dMaxWorkingHours As Decimal
        Dim dMaxWorkingHoursPerWeek As Decimal
        Dim dMaxWorkingHoursPerYear As Decimal

        ' Example: at 11:00 TotalMinutes is 660, so 120 minutes are expected; a Value of 100 gives
        ' 83.3 percent and a green bar, while before 9:00 the target clamps to zero and the bar is
        ' green.
        dMaxWorkingHours = Math.Max(0, Math.Min(Now.TimeOfDay.TotalMinutes - 540, pbTimeDayBook.Maximum)) 'assume 9am start for a day

        If CType(IIf(dMaxWorkingHours = 0, 100, pbTimeDayBook.Value / dMaxWorkingHours * 100), Decimal) > 75 Then
            pbTimeDayBook.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbTimeDayBook.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        ' Weekday with vbMonday numbers Monday as 1, so on Wednesday two full days of
        ' pbTimeDayBook.Maximum are counted before the next line adds today's elapsed minutes.
        dMaxWorkingHoursPerWeek = (Weekday(Now, vbMonday) - 1) * pbTimeDayBook.Maximum
        dMaxWorkingHoursPerWeek = Math.Max(0, Math.Min(dMaxWorkingHoursPerWeek + (Now.TimeOfDay.TotalMinutes - 540), pbTimethisWeek.Maximum)) 'assume 9am start for a day
        If CType(IIf(dMaxWorkingHoursPerWeek = 0, 100, pbTimethisWeek.Value / dMaxWorkingHoursPerWeek * 100), Decimal) > 75 Then
            pbTimethisWeek.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbTimethisWeek.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        ' The month target follows the same pattern, with full days counted by WorkingDays between
        ' KPIParameters.PeriodStart and MonthToDate, less one for today; the variable holds the
        ' month figure here and is reused for the year below.
        dMaxWorkingHoursPerYear = (WorkingDays(KPIParameters.PeriodStart, KPIParameters.MonthToDate) - 1) * pbTimeDayBook.Maximum
        dMaxWorkingHoursPerYear = Math.Max(0, Math.Min(dMaxWorkingHoursPerYear + (Now.TimeOfDay.TotalMinutes - 540), pbTimethisMonth.Maximum)) 'assume 9am start for a day
        If CType(IIf(dMaxWorkingHoursPerYear = 0, 100, pbTimethisMonth.Value / dMaxWorkingHoursPerYear * 100), Decimal) > 75 Then
            pbTimethisMonth.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbTimethisMonth.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        ' Year target: timeBudgetYTD less the month bar's Maximum gives the budget before this
        ' month, then this month's elapsed working days and today's minutes are added, and the sum
        ' is clamped to pbTimethisYear.Maximum.
        dMaxWorkingHoursPerYear = timeBudgetYTD - pbTimethisMonth.Maximum
        dMaxWorkingHoursPerYear = dMaxWorkingHoursPerYear + ((WorkingDays(KPIParameters.PeriodStart, KPIParameters.MonthToDate) - 1) * pbTimeDayBook.Maximum)
        dMaxWorkingHoursPerYear = Math.Max(0, Math.Min(dMaxWorkingHoursPerYear + (Now.TimeOfDay.TotalMinutes - 540), pbTimethisYear.Maximum)) 'assume 9am start for a day
        If CType(IIf(dMaxWorkingHoursPerYear = 0, 100, pbTimethisYear.Value / dMaxWorkingHoursPerYear * 100), Decimal) > 75 Then
            pbTimethisYear.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbTimethisYear.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        '---------------------------------------------------------------------------------
        If CType(IIf(pbFeeIssuedCurrentMonth.Maximum = 0, 100, pbFeeIssuedCurrentMonth.Value / pbFeeIssuedCurrentMonth.Maximum * 100), Decimal) > 75 Then
            pbFeeIssuedCurrentMonth.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbFeeIssuedCurrentMonth.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        ' As with the current-month fee bar above, this bar and the remaining ones compare Value
        ' directly with their own Maximum; for example, Value 80 of Maximum 100 is 80 percent and
        ' green.
        If CType(IIf(pbFeesIssuedLastMonth.Maximum = 0, 100, pbFeesIssuedLastMonth.Value / pbFeesIssuedLastMonth.Maximum * 100), Decimal) > 75 Then
            pbFeesIssuedLastMonth.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbFeesIssuedLastMonth.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        If CType(IIf(pbFeesIssuedYTD.Maximum = 0, 100, pbFeesIssuedYTD.Value / pbFeesIssuedYTD.Maximum * 100), Decimal) > 75 Then
            pbFeesIssuedYTD.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbFeesIssuedYTD.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        If CType(IIf(pbFeesIssuedLastYear.Maximum = 0, 100, pbFeesIssuedLastYear.Value / pbFeesIssuedLastYear.Maximum * 100), Decimal) > 75 Then
            pbFeesIssuedLastYear.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbFeesIssuedLastYear.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        If CType(IIf(pbFeesIssuedLastYTD.Maximum = 0, 100, pbFeesIssuedLastYTD.Value / pbFeesIssuedLastYTD.Maximum * 100), Decimal) > 75 Then
            pbFeesIssuedLastYTD.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbFeesIssuedLastYTD.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If
        '----------------------------------------------------------------------------------


        If CType(IIf(pbOInvoice.Maximum = 0, 100, pbOInvoice.Value / pbOInvoice.Maximum * 100), Decimal) > 75 Then
            pbOInvoice.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbOInvoice.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

        If CType(IIf(pbCurrentWIP.Maximum = 0, 100, pbCurrentWIP.Value / pbCurrentWIP.Maximum * 100), Decimal) > 75 Then
            pbCurrentWIP.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbCurrentWIP.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If


        If CType(IIf(pbDraftInvoice.Maximum = 0, 100, pbDraftInvoice.Value / pbDraftInvoice.Maximum * 100), Decimal) > 75 Then
            pbDraftInvoice.Style = TryCast(grdMainGrid.TryFindResource("sGreenStyle"), System.Windows.Style)
        Else
            pbDraftInvoice.Style = TryCast(grdMainGrid.TryFindResource("sRedStyle"), System.Windows.Style)
        End If

    End Sub

    ''' <summary>
    ''' Shows the tasks area in the main window and loads it filtered by Type, which is one of the
    ''' summary labels matched in the Select Case below. When CurrentTaskViewType is "CalendarView"
    ''' the calendar view is shown instead, but loading goes only through a TasksMain found in
    ''' gCenterPage. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub loadTaskPage(ByVal Type As String)

        Try

            With oMainWindow

                ' The centre page is switched before the child search below, which looks only for
                ' the control that matches the same CurrentTaskViewType test.
                If CurrentTaskViewType <> "CalendarView" Then

                    oMainWindow.MainCenterForm.GetTasksMain(False)

                Else

                    oMainWindow.MainCenterForm.GetTasksCalendarView()

                End If

                .MainRibbonBar.grbHome.SetView("Tasks")
                .MainRibbonBar.SetCurrentTab("Home")
                .MainRibbonBar.Visibility = System.Windows.Visibility.Visible
                .RefreshDataContext()

            End With

            Dim oTasksControl As TasksMain = Nothing
            Dim oTasksCalenderView As TasksCalenderView = Nothing
            Dim oChild As Object = Nothing

            ' Only the first child of the wanted type is kept; the Is Nothing checks stop later
            ' matches from replacing it.
            For Each oChild In Globals.oMainWindow.MainCenterForm.gCenterPage.Children

                If CurrentTaskViewType <> "CalendarView" Then

                    If oTasksControl Is Nothing Then

                        oTasksControl = TryCast(oChild, TasksMain)

                    End If

                Else

                    If oTasksCalenderView Is Nothing Then

                        oTasksCalenderView = TryCast(oChild, TasksCalenderView)

                    End If

                End If

            Next

            If CurrentTaskViewType <> "CalendarView" Then

                ' If the first scan finds nothing, Tasks is activated in the bottom menu and the
                ' children are scanned again with the same first-match rule; a second miss leaves
                ' the variable Nothing.
                If oTasksControl Is Nothing Then



                    Globals.oMainWindow.MainBottomMenu.SetActive("Tasks")

                    For Each oChild In Globals.oMainWindow.MainCenterForm.gCenterPage.Children

                        If oTasksControl Is Nothing Then

                            oTasksControl = TryCast(oChild, TasksMain)

                        End If

                    Next

                End If

            Else

                If oTasksCalenderView Is Nothing Then

                    Globals.oMainWindow.MainBottomMenu.SetActive("Tasks")
                    For Each oChild In Globals.oMainWindow.MainCenterForm.gCenterPage.Children

                        If oTasksCalenderView Is Nothing Then

                            oTasksCalenderView = TryCast(oChild, TasksCalenderView)

                        End If

                    Next
                End If

            End If

            ' Nothing here means no TasksMain was found, which includes every calendar-view call,
            ' so no tasks are loaded.
            If oTasksControl Is Nothing Then Exit Sub

            ' When the list is hidden the side menu is brought into line: the first nav group is
            ' made active, and its Overdue item is selected for "Overdue Task" and its Outstanding
            ' item for every other Type.
            If oTasksControl.Visibility <> Windows.Visibility.Visible Then

                With oMainWindow
                    .MainBottomMenu.SetActive("Tasks")
                    .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups(0)

                    If Type = "Overdue Task" Then

                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOverdueTask

                    Else

                        .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbOutstandingTask

                    End If
                End With

            End If

            Dim oTasksMainLoadTaskSettings As TasksMainLoadTasksSettings = Nothing

            ' Each case writes the shared TasksMainLoadTasksSettings.TaskCurrentType through the
            ' type name, prepares the control for the current handler with the arguments 0 and
            ' 5000, and stops without loading if SetTaskControls returns False. The last four
            ' cases all load OUTSTANDING tasks and narrow them with a FilterString on ACTIONTYPE
            ' or PRIORITY.
            Select Case Type
                Case "Overdue Task"

                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
                Case "Outstanding Task"

                    TasksMainLoadTasksSettings.TaskCurrentType = "OUTSTANDING"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)

                Case "Critical Tasks"
                    TasksMainLoadTasksSettings.TaskCurrentType = "OUTSTANDING"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
                    oTasksMainLoadTaskSettings.FilterString = "[ACTIONTYPE]='C'"

                Case "Court Dates"
                    TasksMainLoadTasksSettings.TaskCurrentType = "OUTSTANDING"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
                    oTasksMainLoadTaskSettings.FilterString = "[ACTIONTYPE]='O'"

                Case "High Priority"
                    TasksMainLoadTasksSettings.TaskCurrentType = "OUTSTANDING"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
                    oTasksMainLoadTaskSettings.FilterString = "[PRIORITY]='H'"

                Case "Phone Message"
                    TasksMainLoadTasksSettings.TaskCurrentType = "OUTSTANDING"
                    If Not oTasksControl.SetTaskControls(CurrentUser.msCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) Then Exit Sub
                    oTasksMainLoadTaskSettings = oTasksControl.SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
                    oTasksMainLoadTaskSettings.FilterString = "[ACTIONTYPE]='T'"

            End Select

            ' Loads with the settings object built by the chosen case, including any FilterString
            ' set above.
            oTasksControl.LoadTasks(oTasksMainLoadTaskSettings)

            oTasksControl = Nothing
            oChild = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

#Region "Save Layout"


    ''' <summary>
    ''' Docking, resizing and moving a layout item all go to TrySaveLayout, so several changes in
    ''' quick succession lead to a single save.
    ''' </summary>
    Private Sub dockManager1_DockOperationCompleted(sender As Object, e As DevExpress.Xpf.Docking.Base.DockOperationCompletedEventArgs) Handles dockManager1.DockOperationCompleted
        TrySaveLayout()
    End Sub

    Private Sub dockManager1_LayoutItemSizeChanged(sender As Object, e As DevExpress.Xpf.Docking.Base.LayoutItemSizeChangedEventArgs) Handles dockManager1.LayoutItemSizeChanged
        TrySaveLayout()
    End Sub

    Private Sub dockManager1_LayoutItemMoved(sender As Object, e As DevExpress.Xpf.Docking.Base.LayoutItemMovedEventArgs) Handles dockManager1.LayoutItemMoved
        TrySaveLayout()
    End Sub
    ''' <summary>
    ''' Debounce: any running timer is stopped and dropped, and a fresh one-second timer is started,
    ''' so SetView runs only after one second with no further layout events. Because timerSave_Tick
    ''' is bound with Handles timerSave.Tick, assigning the new instance to the field attaches the
    ''' handler to it; a timer kept in a local variable would never reach timerSave_Tick.
    ''' </summary>
    Private Sub TrySaveLayout()
        If timerSave IsNot Nothing Then
            timerSave.Stop()
            timerSave.Dispose()
            timerSave = Nothing
        End If
        timerSave = New System.Windows.Forms.Timer()
        timerSave.Interval = 1000
        timerSave.Start()
    End Sub
    ''' <summary>
    ''' A Windows Forms timer ticks on the thread that created it, so SetView runs on the UI thread;
    ''' the timer is disposed first so it fires once for each burst of layout changes.
    ''' </summary>
    Private Sub timerSave_Tick(sender As Object, e As EventArgs) Handles timerSave.Tick
        timerSave.Stop()
        timerSave.Dispose()
        timerSave = Nothing


        SetView()
    End Sub
    ''' <summary>
    ''' Saves the current dock layout for CurrentUser.msCurrentHandler. The layout is written to an
    ''' XML file named after the handler in a temporary folder and read back as text. The file is
    ''' then deleted, and the text is stored with SaveHandlerControlSettings under the two
    ''' "MyOverview" keys.
    ''' </summary>
    Public Sub SetView()
        Dim TempFolder As String = ""
        Dim FileName As String = CurrentUser.msCurrentHandler & "_overview_layout.xml"
        If dockManager1 Is Nothing Then Return
        Try


            TempFolder = CreateATempFolder(True)
            If DirectoryExists(TempFolder) Then
                ' Any leftover file is removed first, so the existence check after saving passes
                ' only for a file written by this call.
                If FileExists(TempFolder & "\" & FileName) Then DeleteFileHard(TempFolder & "\" & FileName)
                dockManager1.SaveLayoutToXml(TempFolder & "\" & FileName)

                If FileExists(TempFolder & "\" & FileName) Then
                    Dim CSText As String = FileReadAllText(TempFolder & "\" & FileName)
                    DeleteFileHard(TempFolder & "\" & FileName)
                    ' Empty text is never stored, so the previous database copy stays in place.
                    If Not String.IsNullOrEmpty(CSText) Then
                        ' New String(3) creates four elements, indexes 0 to 3: the handler, the
                        ' two "MyOverview" keys, then the XML text.
                        Dim args As String() = New String(3) {}
                        args(0) = CurrentUser.msCurrentHandler
                        args(1) = "MyOverview"
                        args(2) = "MyOverview"
                        args(3) = CSText
                        DBCode.ExecuteNonQueryStayConnected("SaveHandlerControlSettings", args)

                    End If
                Else
                    ' This message appears only when SaveLayoutToXml produced no file, and nothing
                    ' is written to the database in that case.
                    Dim oButtons As New List(Of String)
                    oButtons.Add(GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotSaveLayoutXML"), ResCode.GetResourceString("CannotSaveLayoutXMLHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Restores the handler's saved layout, mirroring SetView. The first row's ControlSettings from
    ''' GetHandlerControlSettings is written to the temporary XML file and loaded with
    ''' RestoreLayoutFromXml. A missing dataset, no rows or empty text leave the current layout
    ''' unchanged. Failures in the database step are logged by the inner Try, and folder errors by
    ''' the outer one.
    ''' </summary>
    Private Sub GetView()
        Dim TempFolder As String = ""
        Dim FileName As String = CurrentUser.msCurrentHandler & "_overview_layout.xml"

        Dim CSText As String = ""
        If dockManager1 Is Nothing Then Return
        Try

            TempFolder = CreateATempFolder(True)
            If DirectoryExists(TempFolder) Then
                If FileExists(TempFolder & "\" & FileName) Then DeleteFileHard(TempFolder & "\" & FileName)
                Dim oDS As DataSet = Nothing

                Try

                    oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerControlSettings", CurrentUser.msCurrentHandler, "MyOverview", "MyOverview")
                    If oDS IsNot Nothing Then

                        If oDS.Tables.Count > 0 Then

                            ' Only row 0 is read; any further rows returned are ignored.
                            If oDS.Tables(0).Rows.Count > 0 Then
                                CSText = oDS.Tables(0).Rows(0)("ControlSettings").ToString
                                If Not String.IsNullOrEmpty(CSText) Then

                                    'write back to a file
                                    FileWriteAllText(TempFolder & "\" & FileName, CSText)

                                    'load from the file
                                    If FileExists(TempFolder & "\" & FileName) Then
                                        dockManager1.RestoreLayoutFromXml(TempFolder & "\" & FileName)
                                    Else
                                        Dim oButtons As New List(Of String)
                                        oButtons.Add(GetResourceString("OkButton"))
                                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotRestoreLayoutXML"), ResCode.GetResourceString("CannotRestoreLayoutXMLHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                                        Exit Sub
                                    End If

                                End If

                            End If

                            oDS.Dispose()

                            oDS = Nothing

                        End If

                    End If

                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the handler's layout with the shared "ALLUSERS" layout: the shared row's
    ''' ControlSettings are saved under the current handler, and GetView then reloads from that
    ''' record. If no shared row exists, nothing is written and GetView restores the handler's
    ''' existing layout. A DBNull value becomes an empty string through ToString and is still
    ''' stored, after which GetView leaves the on-screen layout unchanged.
    ''' </summary>
    Public Sub ResetView()
        Dim CSText As String = ""
        If dockManager1 Is Nothing Then Return
        Try

            Dim oDS As DataSet = Nothing

            Try

                oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerControlSettings", "ALLUSERS", "MyOverview", "MyOverview")
                If oDS IsNot Nothing Then

                    If oDS.Tables.Count > 0 Then

                        If oDS.Tables(0).Rows.Count > 0 Then

                            CSText = oDS.Tables(0).Rows(0)("ControlSettings").ToString

                            DBCode.ExecuteNonQueryStayConnected("SaveHandlerControlSettings", CurrentUser.msCurrentHandler, "MyOverview", "MyOverview", CSText)

                        End If

                        oDS.Dispose()
                        oDS = Nothing

                    End If

                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' Called outside both Try blocks, so the reload runs even when reading or copying the
        ' shared layout failed.
        GetView()

    End Sub
#End Region

    ''' <summary>
    ''' Disposes the debounce timer and releases _parentWindow only when disposing is True;
    ''' disposedValue makes repeated calls do nothing, and it is set even when disposing is False.
    ''' Stop and Dispose sit in separate Try blocks, so a failure in one still lets the other run
    ''' and the field be cleared.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If Me.disposedValue = False Then
            If disposing Then
                'free managed resources when explicitly called
                'dispose of member variables
                If timerSave IsNot Nothing Then
                    Try
                        timerSave.Stop()
                    Catch

                    End Try
                    Try
                        timerSave.Dispose()
                    Catch

                    End Try
                    timerSave = Nothing
                End If
                _parentWindow = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Public disposal path: runs the managed cleanup, then tells the garbage collector not to call
    ''' a finalizer for this instance.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' free managed resources
        Dispose(True)
        ' suppress finalization
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Reads Globals.MatterLabel on every access, so the value follows the global rather than being
    ''' cached in this control.
    ''' </summary>
    Public ReadOnly Property MatterLabel As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property

End Class
