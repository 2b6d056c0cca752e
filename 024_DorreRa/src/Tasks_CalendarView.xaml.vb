' Shows tasks as appointments in a DevExpress scheduler and lets the user add, open, modify and
' delete the diary actions behind them, and generate documents for them. The constructor restores
' the PDF preview zoom from the registry and installs a custom date navigation service. Loaded and
' ReloadPage fill the action-type list and the handler and team lookups, then bind appointments
' from GetCustomEvents. The open, generate and print buttons do not do their work at once: each
' calls KillMyTimers and starts a 50 ms timer, and the open and generate Tick handlers call
' KillMyTimers again before acting. Each appointment's Location holds pipe-separated action
' fields, and several handlers read them by index.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports KHSkins

Partial Public Class TasksCalenderView
    Inherits UserControl
    Implements ICenterForm

#Region "Class Variables"
#Region "Timers"
#End Region

    ''' <summary>
    ''' Window passed to Globals.DocGenMissing and Globals.GenerateDoc in dtGenerateDoc_Tick.
    ''' </summary>
    Private WithEvents m_oME As Window

#End Region

    Private mfirstLoad As Boolean = False
    Private _PrintFilePath As String = ""
    Private _FID As New ArrayList
    ''' <summary>
    ''' Set to 1 while the constructor, Loaded and ReloadPage fill controls, and set back to 0 when
    ''' they finish; Loaded and ReloadPage reset it just before the appointment data source is
    ''' assigned.
    ''' </summary>
    Private LoadCount As Integer = 0


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        '
        ' PDF Zoom Functionality
        Dim PDFZoomFit As Boolean = True
        ' The same application key serves both the fit flag read and the zoom factor read below,
        ' and PDFZoomSettingChanged writes both values back to it.
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        Try
            ' A missing value reads as "True", so fit-to-width is the default. A value that does not
            ' parse, or a key that cannot be read at all, also falls back to fit-to-width.
            If Not Boolean.TryParse(oKey.GetValue("TasksCalendarViewPageZoomFit", "True"), PDFZoomFit) Then PDFZoomFit = True
            pvPreview.PDFFitToWidth = PDFZoomFit
        Catch
            PDFZoomFit = True
            pvPreview.PDFFitToWidth = PDFZoomFit
        End Try
        ' A stored percentage matters only when fit-to-width is off. A factor of 0, unparseable
        ' text or a failed read all switch back to fit-to-width, and a missing value gives 100%.
        If Not PDFZoomFit Then
            Dim PDFZoomFactor As Double = 100 'Fallback is to display 100%
            Try
                If Double.TryParse(oKey.GetValue("TasksCalendarViewPageZoomFactor", "100"), PDFZoomFactor) Then
                    ' For example, a stored "150" sets a zoom factor of 150, while "0" turns
                    ' fit-to-width back on instead of setting a zero zoom.
                    If PDFZoomFactor <> 0 Then pvPreview.PDFZoomFactor = PDFZoomFactor Else pvPreview.PDFFitToWidth = True
                Else
                    pvPreview.PDFFitToWidth = True
                End If
            Catch
                pvPreview.PDFFitToWidth = True
            End Try
        End If
        ' Later zoom changes are written back through PDFZoomSettingChanged, so the next instance
        ' of this view opens with the same zoom.
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged


        LoadCount = 1
        ' Records the calendar as the current task view type in a global setting.
        Globals.CurrentTaskViewType = "CalendarView"
        ''Code added for Back and Forward functionality
        scTasks.OptionsCustomization.AllowAppointmentDrag = DevExpress.XtraScheduler.UsedAppointmentType.None

        ' Wraps the scheduler's registered navigation service in a CustomDateTimeNavigationService
        ' that receives the original instance. If no service is registered, the scheduler keeps
        ' its default navigation.
        Dim sDateTimeNavigationService As DevExpress.XtraScheduler.Services.IDateTimeNavigationService = scTasks.GetService(GetType(DevExpress.XtraScheduler.Services.IDateTimeNavigationService))
        Dim newDateTimeNavigationService As CustomDateTimeNavigationService
        If sDateTimeNavigationService IsNot Nothing Then
            newDateTimeNavigationService = New CustomDateTimeNavigationService(scTasks, sDateTimeNavigationService)
            ' The old registration is removed first so that the new instance is the one returned
            ' for this service type.
            scTasks.RemoveService(GetType(DevExpress.XtraScheduler.Services.IDateTimeNavigationService))
            scTasks.AddService(GetType(DevExpress.XtraScheduler.Services.IDateTimeNavigationService), newDateTimeNavigationService)
        End If
        LoadCount = 0
    End Sub

    ''' <summary>
    ''' Saves the preview zoom to the registry keys the constructor reads.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oKey.SetValue("TasksCalendarViewPageZoomFit", pvPreview.PDFFitToWidth.ToString)
        ' A zero factor is never stored, so the constructor only sees 0 when it was written some
        ' other way, and in that case it falls back to fit-to-width.
        If pvPreview.PDFZoomFactor <> 0 Then oKey.SetValue("TasksCalendarViewPageZoomFactor", pvPreview.PDFZoomFactor.ToString)
    End Sub


    ''' <summary>
    ''' Code and label pairs for the action-type checklist. Loaded and ReloadPage share it, and
    ''' whichever runs first fills it.
    ''' </summary>
    Dim dtActionType As New DataTable
    ''' <summary>
    ''' Passed to DiaryActionWindow as the action type of a new action created from the calendar.
    ''' </summary>
    Dim NewActiontype As String = String.Empty
    ''' <summary>
    ''' Fills layout, lookups and action types, preselects the current user's handler and team, and
    ''' then binds the appointments.
    ''' </summary>
    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadCount = 1
        LoadLayout()
        ' A column count of zero means the table has not been built yet, so the rows are added
        ' only once per instance and repeated loads do not duplicate them.
        If dtActionType.Columns.Count = 0 Then
            dtActionType.Columns.Add("Code")
            dtActionType.Columns.Add("Action")
            ' These single-letter codes are the action types. "U" is the code dtGenerateDoc_Tick
            ' compares with field 2 of an appointment's Location.
            dtActionType.Rows.Add(New Object() {"A", "Action"})
            dtActionType.Rows.Add(New Object() {"F", "Fixed Dated Action"})
            dtActionType.Rows.Add(New Object() {"N", "Note"})
            dtActionType.Rows.Add(New Object() {"P", "Appointment"})
            dtActionType.Rows.Add(New Object() {"R", "Reminder"})
            dtActionType.Rows.Add(New Object() {"E", "Email"})
            dtActionType.Rows.Add(New Object() {"T", "Phone Message"})
            dtActionType.Rows.Add(New Object() {"D", "Dictation"})
            dtActionType.Rows.Add(New Object() {"U", "Undertaking"})
            dtActionType.Rows.Add(New Object() {"S", "Statute Date"})
            dtActionType.Rows.Add(New Object() {"C", "Critical Date"})
            dtActionType.Rows.Add(New Object() {"O", "Court Date"})
            dtActionType.Rows.Add(New Object() {"M", "Scanned Post/Mail"})
            dtActionType.Rows.Add(New Object() {"Q", "Cheque Request"})
            dtActionType.Rows.Add(New Object() {"K", "Photo ID"})
            dtActionType.Rows.Add(New Object() {"I", "Non Photo ID"})
        End If
        ChkAction.ItemsSource = dtActionType
        scTasks.Storage.AppointmentStorage.Labels.Add(New DevExpress.Xpf.Scheduler.AppointmentLabel(Color.FromRgb("255", "255", "255"), "Green"))
        dxlookupHandler.ItemsSource = LoadHandlersLookup()
        dxlookupTeam.ItemsSource = LoadTeamLookup()
        ' Lookups are populated before their values are set, so the current handler and team can
        ' be matched against the new item sources.
        dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
        dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
        LoadCount = 0
        ' Appointments are bound last, after LoadCount returns to 0 and the handler and team
        ' selections are in place.
        scTasks.Storage.AppointmentStorage.DataSource = GetCustomEvents()

    End Sub

    ''' <summary>
    ''' Stops, disables and releases every deferred-action timer, then asks the document processor
    ''' to stop its timers too. Each Stop and Enabled call has its own empty Try, so a failure on
    ''' one timer does not keep the others from being cleared. Setting a field to Nothing means the
    ''' next button click must create a fresh timer.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        '====================Timer Code to kill Timers=============================
        'Purpose of Timer Code is that when timer is initialy enable and second time user changes index the TimerCollection grpCntrl_SelectedTabChanged
        'using pvPreview.cleardocument and pvPreview.addpdfdocument becomes critical and throws pdf not valid error.
        'so this have to run on the tick of the timer which runs on UI thread.
        'NOTE 1:- ENSURE NO ANY TIMER ENABLE ELSE POPULATE will throw error again
        '===============================================

        If dtNewAction IsNot Nothing Then
            Try
                dtNewAction.Stop()
            Catch
            End Try
            Try
                dtNewAction.Enabled = False
            Catch
            End Try
            dtNewAction = Nothing
        End If
        If dtPrintDoc IsNot Nothing Then
            Try
                dtPrintDoc.Stop()
            Catch
            End Try
            Try
                dtPrintDoc.Enabled = False
            Catch
            End Try
            dtPrintDoc = Nothing
        End If
        If dtPlayDication IsNot Nothing Then
            Try
                dtPlayDication.Stop()
            Catch
            End Try
            Try
                dtPlayDication.Enabled = False
            Catch
            End Try
            dtPlayDication = Nothing
        End If
        If dtOutlook IsNot Nothing Then
            Try
                dtOutlook.Stop()
            Catch
            End Try
            Try
                dtOutlook.Enabled = False
            Catch
            End Try
            dtOutlook = Nothing
        End If
        If dtShowAssignments IsNot Nothing Then
            Try
                dtShowAssignments.Stop()
            Catch
            End Try
            Try
                dtShowAssignments.Enabled = False
            Catch
            End Try
            dtShowAssignments = Nothing
        End If
        If dtAssginAction IsNot Nothing Then
            Try
                dtAssginAction.Stop()
            Catch
            End Try
            Try
                dtAssginAction.Enabled = False
            Catch
            End Try
            dtAssginAction = Nothing
        End If
        If dtAlarmAction IsNot Nothing Then
            Try
                dtAlarmAction.Stop()
            Catch
            End Try
            Try
                dtAlarmAction.Enabled = False
            Catch
            End Try
            dtAlarmAction = Nothing
        End If
        If dtAlarmCase IsNot Nothing Then
            Try
                dtAlarmCase.Stop()
            Catch
            End Try
            Try
                dtAlarmCase.Enabled = False
            Catch
            End Try
            dtAlarmCase = Nothing
        End If
        If dtDiarySelectedItemChanged IsNot Nothing Then
            Try
                dtDiarySelectedItemChanged.Stop()
            Catch
            End Try
            Try
                dtDiarySelectedItemChanged.Enabled = False
            Catch
            End Try
            dtDiarySelectedItemChanged = Nothing
        End If
        If dtAttachmentLoad IsNot Nothing Then
            Try
                dtAttachmentLoad.Stop()
            Catch
            End Try
            Try
                dtAttachmentLoad.Enabled = False
            Catch
            End Try
            dtAttachmentLoad = Nothing
        End If
        If dtFetchActions IsNot Nothing Then
            Try
                dtFetchActions.Stop()
            Catch
            End Try
            Try
                dtFetchActions.Enabled = False
            Catch
            End Try
            dtFetchActions = Nothing
        End If
        If dtGenerateDoc IsNot Nothing Then
            Try
                dtGenerateDoc.Stop()
            Catch
            End Try
            Try
                dtGenerateDoc.Enabled = False
            Catch
            End Try
            dtGenerateDoc = Nothing
        End If
        If moDocumentProcessor IsNot Nothing Then
            ' Passes True to the document processor regardless of bClearPreview.
            moDocumentProcessor.KillMyTimers(True)
        End If
        If dtOpenDoc IsNot Nothing Then
            Try
                dtOpenDoc.Stop()
            Catch
            End Try
            Try
                dtOpenDoc.Enabled = False
            Catch
            End Try
            dtOpenDoc = Nothing
        End If

    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
    End Sub

    ''' <summary>
    ''' Repeats the Loaded sequence, but only while the control is visible, so a hidden calendar is
    ''' not rebuilt.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility = Visibility.Visible Then
            LoadCount = 1
            LoadLayout()
            If dtActionType.Columns.Count = 0 Then
                dtActionType.Columns.Add("Code")
                dtActionType.Columns.Add("Action")
                dtActionType.Rows.Add(New Object() {"A", "Action"})
                dtActionType.Rows.Add(New Object() {"F", "Fixed Dated Action"})
                dtActionType.Rows.Add(New Object() {"N", "Note"})
                dtActionType.Rows.Add(New Object() {"P", "Appointment"})
                dtActionType.Rows.Add(New Object() {"R", "Reminder"})
                dtActionType.Rows.Add(New Object() {"E", "Email"})
                dtActionType.Rows.Add(New Object() {"T", "Phone Message"})
                dtActionType.Rows.Add(New Object() {"D", "Dictation"})
                dtActionType.Rows.Add(New Object() {"U", "Undertaking"})
                dtActionType.Rows.Add(New Object() {"S", "Statute Date"})
                dtActionType.Rows.Add(New Object() {"C", "Critical Date"})
                dtActionType.Rows.Add(New Object() {"O", "Court Date"})
                dtActionType.Rows.Add(New Object() {"M", "Scanned Post/Mail"})
                dtActionType.Rows.Add(New Object() {"Q", "Cheque Request"})
                dtActionType.Rows.Add(New Object() {"K", "Photo ID"})
                dtActionType.Rows.Add(New Object() {"I", "Non Photo ID"})
            End If

            ChkAction.ItemsSource = dtActionType
            scTasks.Storage.AppointmentStorage.Labels.Add(New DevExpress.Xpf.Scheduler.AppointmentLabel(Color.FromRgb("255", "255", "255"), "Green"))
            dxlookupHandler.ItemsSource = LoadHandlersLookup()
            dxlookupTeam.ItemsSource = LoadTeamLookup()
            dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
            dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
            LoadCount = 0
            scTasks.Storage.AppointmentStorage.DataSource = GetCustomEvents()

        End If
    End Sub

    'To avoid Storage Filter not awaiting completion so throwing a Deadlock exception.
    Private Sub SchedulerStorage_FilterAppointment(sender As Object, e As DevExpress.XtraScheduler.PersistentObjectCancelEventArgs)
    End Sub

    ''' <summary>
    ''' Runs once per start, because KillMyTimers stops and releases this timer before anything
    ''' else. It then opens a new-action window for the selected time range.
    ''' </summary>
    Private Sub dtNewAction_Tick(sender As Object, e As EventArgs) Handles dtNewAction.Tick
        Try
            KillMyTimers(True)

            ' Goes on only when nothing is selected or the selected appointment has Id 0.
            ' Selecting an existing action makes this a no-op.
            If scTasks.SelectedAppointments.Count <> 0 AndAlso Not (scTasks.SelectedAppointments(0).Id = 0) Then Exit Sub

            ' The selected interval's end is kept as text. In any view type other than 0, one day
            ' is subtracted, so a selection from the 10th 00:00 to the 11th 00:00 produces an end
            ' date of the 10th.
            Dim endDate As String = scTasks.ActiveView.SelectedInterval.End
            If scTasks.ActiveViewType <> 0 Then
                endDate = scTasks.ActiveView.SelectedInterval.End.AddDays(-1)
            End If
            status = "ADD"
            Dim sActionID As String = "0"
            ' Status ADD with action id 0 opens the window as a new action spanning the selected
            ' start and the adjusted end date.
            Dim oDiarySingle As New DiaryActionWindow(status, System.Convert.ToInt64(sActionID), StatusUpdateType.Action, 2, "", "", "", "", scTasks.ActiveView.SelectedInterval.Start, endDate, NewActiontype, False) With {.Owner = Window.GetWindow(Me)}

            ' The result object is created on first use and reused by every later new action from
            ' this view.
            If oTasksAddActionResult Is Nothing Then oTasksAddActionResult = New TaskAddActionResult
            Dim oAddActionData As New TaskAddActionData With {.FromAction = "TasksCalendarNewAction", .OriginalActionID = CInt(sActionID), .oTaskAddActionResult = oTasksAddActionResult}
            oDiarySingle.oTasksAddActionData = oAddActionData
            oDiarySingle.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the scheduler's built-in edit form. A mouse open jumps to the case diary, and a
    ''' menu open goes to ModifyAction.
    ''' </summary>
    Private Sub scTasks_EditAppointmentFormShowing(sender As Object, e As DevExpress.Xpf.Scheduler.EditAppointmentFormEventArgs) Handles scTasks.EditAppointmentFormShowing


        If e.CommandSourceType = DevExpress.Utils.Commands.CommandSourceType.Mouse Then
            ' Appointments with Id 0 have no action behind them, so a mouse open does nothing for
            ' them.
            If e.Appointment.Id = 0 Then
            Else
                Dim actionsplit = Integer.Parse(e.Appointment.Id)
                ' Field 0 of the pipe-separated Location is passed along with the action id to
                ' RedirectToCaseDiary.
                RedirectToCaseDiary(actionsplit, e.Appointment.Location.Split("|"c)(0))
            End If
        ElseIf e.CommandSourceType = DevExpress.Utils.Commands.CommandSourceType.Menu Then
            If e.Appointment.Id IsNot Nothing Then
                ModifyAction(Integer.Parse(e.Appointment.Id))
            Else
            End If
        End If
        ' Cancelled in every case, so the DevExpress appointment dialog never opens from this
        ' scheduler.
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Deletes the selected action after confirmation, removing its file shares first and then
    ''' reloading the calendar on success.
    ''' </summary>
    Private Sub bDeleteTask_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            Dim sConfirmDeleteAction As String = ""
            ' Field 12 of Location is compared with the current handler. The user is warned with a
            ' different message when the action belongs to someone else.
            If scTasks.SelectedAppointments(0).Location.Split("|"c)(12) = CurrentUser.msCurrentHandler Then
                sConfirmDeleteAction = "ConfirmDeleteAction"
            Else
                sConfirmDeleteAction = "ConfirmDeleteOtherAction"
            End If

            Dim buttonTextList As New List(Of String)
            buttonTextList.Add(KHSkin.GetResourceString("YesButton"))
            buttonTextList.Add(KHSkin.GetResourceString("NoButton"))

            ' The answer follows the button order: 1 is Yes and 2 is No.
            Dim FindAns As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString(sConfirmDeleteAction), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, buttonTextList, Nothing, 1)
            Select Case FindAns
                Case 1
                    ' Shares are removed before the action itself. If that fails, the method stops
                    ' here and the action stays in place.
                    If FileSharingGlobals.DeleteActionShares(scTasks.SelectedAppointments(0).Id) = False Then
                        Dim lstButton As New List(Of String)
                        lstButton.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, lstButton, Nothing, 1)

                        Exit Sub
                    End If

                    Dim sDeletionResult = DiaryItem.DeleteAction(scTasks.SelectedAppointments(0).Id)
                    ' DeleteAction returns the text "True" on success. Any other text is an error
                    ' message and is shown to the user as is.
                    If sDeletionResult <> "True" Then
                        Dim lstButton As New List(Of String)
                        lstButton.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), sDeletionResult, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Question, lstButton, Nothing, 1)
                    Else
                        ''Loads the actions
                        LoadCalanderView()
                    End If
                Case 2
                    Exit Sub
            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the selected appointment's action for editing through ModifyAction.
    ''' </summary>
    Private Sub bModifyTask_ItemClick_1(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        If scTasks.SelectedAppointments(0).Id <> Nothing Then
            ModifyAction(CInt(scTasks.SelectedAppointments(0).Id))
        Else
        End If
    End Sub

    ''' <summary>
    ''' Only schedules the open. The document work runs later, in dtOpenDoc_Tick.
    ''' </summary>
    Private Sub bOpenDocument_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            Try
                KillMyTimers(True)
                ' A new timer is created on each click. The KillMyTimers call above has already
                ' released any earlier one, so only one open is pending.
                dtOpenDoc = New System.Windows.Forms.Timer
                dtOpenDoc.Interval = 50
                dtOpenDoc.Start()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region " OpenDoc from Brief Diary "

    ' Timer to start to open a document from the Document Grid
    Private Sub dtOpenDoc_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtOpenDoc.Tick
        ' Stopping the timers first makes this tick run once. It then loads the attachments of the
        ' selected action.
        KillMyTimers(True)
        If scTasks.SelectedAppointments(0).Id IsNot Nothing Then
            DiaryAttachmentgridbind(scTasks.SelectedAppointments(0).Id)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Schedules document generation for the selected action through dtGenerateDoc_Tick.
    ''' </summary>
    Private Sub bGenerateDocs_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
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
    ''' Schedules printing through the dtPrintDoc timer, using the same kill-then-start pattern.
    ''' </summary>
    Private Sub bPrintDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            KillMyTimers(True)
            dtPrintDoc = New System.Windows.Forms.Timer
            dtPrintDoc.Interval = 50
            dtPrintDoc.Start()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#Region " Report Code "


    ' Timer to start to generate a sync'd document
    Private Sub dtGenerateDoc_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtGenerateDoc.Tick
        ' Runs once per start. It checks that the document generator exists and that the user may
        ' maintain undertakings before generating anything.
        Try
            KillMyTimers(True)
            If Not Globals.DocGenExists() Then
                Call Globals.DocGenMissing(m_oME)
                Exit Sub
            End If
            Dim ActionID As Integer = System.Convert.ToInt64((scTasks.SelectedAppointments(0).Id))
            ' Field 2 of Location is the action-type code. "U" actions are refused when
            ' Globals.CanMaintainUndertakings is false.
            If scTasks.SelectedAppointments(0).Location.Split("|"c)(2) = "U" And Not Globals.CanMaintainUndertakings Then
                Dim buttonList As New List(Of String)
                buttonList.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), "Calendar View", MessageDialog.IconType.Information, buttonList, Nothing, 1)
                Exit Sub
            End If
            'Get the last track no of an action.
            Dim prams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ActionID", ActionID)}
            ' The last track reference number is read before GenerateDoc runs, so Generate_OpenDoc
            ' receives the number as it was before this generation.
            Dim Track_ReferenceNo As Integer = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetLastTrackReferenceNoForAction"), prams, True)
            Dim bGenerate As Boolean = Globals.GenerateDoc(ActionID, CurrentUser.msCurrentHandler, m_oME)
            ' The calendar is reloaded and the delegation updated only when GenerateDoc reports
            ' success. A failed generation leaves the view as it was.
            If bGenerate = True Then
                LoadCalanderView()
                ' Updates delegation action status according to the document generated
                Updatedelegation(System.Convert.ToInt64(ActionID))
                ' Some outstanding items - if the dot net generator is not active, we
                ' should (by default) open any generated docs
                If Globals.DotNetDocumentGeneratorActive = False AndAlso CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) = False Then
                    ' Opens the generated document only when the .NET generator is inactive and
                    ' the LeaveDocumentsOpenOnGenerate setting is false, which is also its
                    ' default.
                    Generate_OpenDoc(System.Convert.ToInt64(scTasks.SelectedAppointments(0).Id), Track_ReferenceNo)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
