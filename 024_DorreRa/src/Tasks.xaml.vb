' Shows diary tasks as appointments in the scTasks scheduler and runs actions on the selected one.
' GetCustomEvents reads the scheduler's visible interval and the handler and team filters, loads
' matching rows through LoadTasks, and turns each row into a CustomEvent. Each event's Location
' holds a pipe-delimited record of row fields. ModifyAction and PushDate split that Location by
' position, so the field order built in GetCustomEvents must stay the same for both. The two
' attachment methods collect existing files for a diary action and pass them to one
' DocumentProcessor, which is created on first use and then reused.
Imports KHDocManager
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf
Imports System.Drawing.Printing
Imports System.Drawing
Imports KHSkins
Imports System.IO
Imports System.Windows.Interactivity
Imports KHWPFMatSearch.AdvancedSearch
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Scheduler.UI
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.Utils
Imports System.ComponentModel

Partial Public Class TasksCalenderView
    Inherits UserControl
    Implements ICenterForm

#Region "Variables"
    ''' <summary>
    ''' Declared WithEvents and created only once in ModifyAction, so every modify window opened
    ''' from this view reports through this same object.
    ''' </summary>
    Public WithEvents oTasksAddActionResult As TaskAddActionResult
    ''' <summary>
    ''' Recreated on each AddNewAction after KillMyTimers; declared WithEvents, so its ticks are
    ''' handled on this control.
    ''' </summary>
    Private WithEvents dtNewAction As System.Windows.Forms.Timer
    ''' <summary>
    ''' Shared by DiaryAttachmentgridbind and Generate_OpenDoc; created on first use and kept, so
    ''' later calls append to its Documents list.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor
    ''' <summary>
    ''' Passed as the OwnerWindow when moDocumentProcessor is first created.
    ''' </summary>
    Private WithEvents MainWindow As System.Windows.Window
    ''' <summary>
    ''' Set from the selected action in ModifyAction.
    ''' </summary>
    Private actionid As Int32


#End Region

#Region "Search & Filter Events"

    ''' <summary>
    ''' Returns Nothing when LoadTasks returns Nothing, otherwise one event per returned row (an
    ''' empty list if there are no rows).
    ''' </summary>
    Public Function GetCustomEvents() As BindingList(Of CustomEvent)
        Dim StrResult As String
        Dim stageData As New BindingList(Of CustomEvent)
        Dim DtTaskResult As New DataTable

        Dim vTasksCurrentTypeVal As String = TasksMainLoadTasksSettings.TaskCurrentType
        Dim HandlerValue As String = ""
        Dim TeamValue As String = ""
        ' A lookup that is hidden or has no value adds an empty string, so LoadTasks receives ""
        ' for that filter.
        If dxlookupHandler.Visibility = Visibility.Visible Then
            If dxlookupHandler.EditValue IsNot Nothing Then
                HandlerValue = dxlookupHandler.EditValue.ToString
            End If
        End If

        If dxlookupTeam.Visibility = Visibility.Visible Then
            If dxlookupTeam.EditValue IsNot Nothing Then
                TeamValue = dxlookupTeam.EditValue.ToString
            End If
        End If

        ' The start and end of the scheduler's currently visible interval are passed as strings,
        ' so only tasks in the displayed range are requested.
        DtTaskResult = LoadTasks(HandlerValue, True, vTasksCurrentTypeVal, CStr(scTasks.ActiveView.GetVisibleIntervals().Start), CStr(scTasks.ActiveView.GetVisibleIntervals().End), TeamValue)
        If DtTaskResult Is Nothing Then
            Return Nothing
        End If
        ' Location field positions: 0 CaseCode, 1 HANDLER, 2 ACTIONTYPE, 3 DStatus, 4 DelDate, 5
        ' DStatus again, 6 ASSIGNNO, 7 DelegatedFE, 8 DueDate, 9 From, 10 Arrangement, 11
        ' ChargeArrangement, 12 FNCODE, 13 COMPELETEORGENERATEDD. Other methods read these by
        ' index.
        For j = 0 To DtTaskResult.Rows.Count - 1
            StrResult = DtTaskResult.Rows(j)("CaseCode").ToString + "|" + DtTaskResult.Rows(j)("HANDLER").ToString + "|" + DtTaskResult.Rows(j)("ACTIONTYPE").ToString + "|" + DtTaskResult.Rows(j)("DStatus").ToString + "|" + DtTaskResult.Rows(j)("DelDate").ToString + "|" + DtTaskResult.Rows(j)("DStatus").ToString + "|" + DtTaskResult.Rows(j)("ASSIGNNO").ToString + "|" + DtTaskResult.Rows(j)("DelegatedFE").ToString + "|" + DtTaskResult.Rows(j)("DueDate").ToString + "|" + DtTaskResult.Rows(j)("From").ToString + "|" + DtTaskResult.Rows(j)("Arrangement").ToString + "|" + (DtTaskResult.Rows(j)("ChargeArrangement").ToString) + "|" + (DtTaskResult.Rows(j)("FNCODE").ToString) + "|" + (DtTaskResult.Rows(j)("COMPELETEORGENERATEDD").ToString)
            ' The end time is the DueDate's date joined to DYENDTIME. An end time of exactly
            ' 00:00:00 is replaced with 00:01:00, so that event ends one minute after midnight on
            ' its due date. The label comes from the ACTIONTYPE letter, and UniqueID holds
            ' ActionId.
            stageData.Add(CreateEvent(DtTaskResult.Rows(j)("Action").ToString, CInt(DtTaskResult.Rows(j)("DELEGATIONSTATUS")), GetColorBasedOnActionWorkType(DtTaskResult.Rows(j)("ACTIONTYPE").ToString), CDate(DtTaskResult.Rows(j)("Date1")), CDate(CStr(DateTime.Parse(DtTaskResult.Rows(j)("DueDate").ToString)) & " " & If(DtTaskResult.Rows(j)("DYENDTIME").ToString = "00:00:00", "00:01:00", DtTaskResult.Rows(j)("DYENDTIME").ToString)), Integer.Parse(DtTaskResult.Rows(j)("ActionId").ToString), StrResult))
        Next
        Return stageData
    End Function

    ''' <summary>
    ''' Maps the one-letter action type to the numeric appointment label used in GetCustomEvents.
    ''' For example, "M" gives 13. Any code not listed, including an empty string, gives 0.
    ''' </summary>
    Public Function GetColorBasedOnActionWorkType(ActionCode As String) As Integer
        Dim iColorCode As Integer = 0
        Select Case ActionCode
            Case "A"
                iColorCode = 1                   'Acrotec Pack
            Case "F"
                iColorCode = 2    'Fee entry
            Case "N"
                iColorCode = 3    'Note
            Case "P"
                iColorCode = 4    'Creation of client care letter from  final notes 
            Case "R"
                iColorCode = 5    'Creation of report from processor
            Case "E"
                iColorCode = 6       'Add - Utility - Expense entry
            Case "T"
                iColorCode = 7                'Diary to Time entry
            Case "D"
                iColorCode = 8    'Defence - Tasks
            Case "U"
                iColorCode = 9    'Emailed
            Case "S"
                iColorCode = 10     'Workflow
            Case "C"
                iColorCode = 11    'Correspondence
            Case "O"
                iColorCode = 12    'Others
            Case "M"
                iColorCode = 13    'Meeting
            Case "Q"
                iColorCode = 14    'Telephone
            Case "K"
                iColorCode = 15    'Doc assist retrun
            Case "I"
                iColorCode = 16    'Generated
        End Select
        Return iColorCode
    End Function

    ''' <summary>
    ''' Copies the values into a new CustomEvent. The scheduler uses Location to carry the packed
    ''' record from GetCustomEvents rather than a place.
    ''' </summary>
    Private Shared Function CreateEvent(subject As String, status As Integer, label As Integer, startTime As Date, EndTime As Date, ActionId As Integer, Location As String) As CustomEvent
        Dim result As New CustomEvent()

        result.Subject = subject
        result.StartTime = startTime
        result.EndTime = EndTime
        result.Status = status
        result.Label = label
        result.UniqueID = ActionId
        result.Location = Location
        Return result
    End Function

#End Region
#Region "Function of Grid Options"
    ''' <summary>
    ''' Makes the action and its case current, switches the bottom menu to ClientCaseMain, then
    ''' looks for a diary page among the center page's children.
    ''' </summary>
    Private Sub RedirectToCaseDiary(ByVal ActionId As Integer, ByVal CaseCode As String)
        Dim iActionId As Integer = 0
        Globals.oMainWindow.moCurrentAction.ActionID = ActionId
        iActionId = ActionId
        Globals.SetCurrentMatterAndFormFields(CaseCode)
        Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
        Dim CdPage As CaseDiaryPage = Nothing
        ' The loop keeps the first CaseDiaryPage it finds and ignores any later ones.
        For Each ocd As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If CdPage Is Nothing Then
                CdPage = TryCast(ocd, CaseDiaryPage)
            End If
        Next
        ' The item is selected only when the diary page is visible.
        If CdPage.Visibility = Visibility.Visible Then
            CdPage.SelectDiaryItem(CType(Convert.ToInt64(iActionId), Int32))
        End If
    End Sub

    ''' <summary>
    ''' Does no work of its own apart from restarting dtNewAction: KillMyTimers(True) runs first,
    ''' then a new 50 ms timer is started.
    ''' </summary>
    Private Sub AddNewAction()
        Try
            KillMyTimers(True)
            dtNewAction = New System.Windows.Forms.Timer
            dtNewAction.Interval = 50
            dtNewAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub ModifyAction(ActionId As Integer)
        Try
            KillMyTimers(True)

            ' status is set to "Modify" before the window is built, because it is passed to the
            ' DiaryActionWindow constructor.
            status = "Modify"
            If String.IsNullOrEmpty(ActionId) Then
                Exit Sub
            Else
                actionid = Convert.ToInt64(ActionId)
            End If
            Dim stAgeLimit As String
            ' Reads fields 7 (DelegatedFE), 10 and 11 of the first selected appointment's
            ' Location, so an appointment must be selected.
            stAgeLimit = Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(7)
            Dim Arrangement As String = Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(10)
            Dim ChargesArragement As String = Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(11)

            ' The window is shown modelessly with this control's window as owner, so this method
            ' returns before the edit ends.
            Dim oAddActions As New DiaryActionWindow(status, CType(Convert.ToInt64(ActionId), Int32), StatusUpdateType.Action, 2, stAgeLimit, Arrangement, "", ChargesArragement, "", "", "", False) With {.Owner = Window.GetWindow(Me)}


            ' Reusing one TaskAddActionResult keeps the WithEvents link to this control for every
            ' modify window.
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult
            End If
            Dim oTasksAddActionData As New TaskAddActionData
            ' FromAction tags the request as coming from this calendar, and OriginalActionID
            ' carries the action being modified.
            oTasksAddActionData.FromAction = "TasksCalendarModifyAction"
            oTasksAddActionData.OriginalActionID = CType(ActionId, Int32)
            oTasksAddActionData.oTaskAddActionResult = oTasksAddActionResult
            oAddActions.oTasksAddActionData = oTasksAddActionData
            oAddActions.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads every attachment of a diary action and opens the ones whose files exist.
    ''' </summary>
    Public Sub DiaryAttachmentgridbind(ByVal id As Integer)
        Try
            Dim Param() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@DIARYID", id)}
            Dim dtActiontable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), Param)
            Dim modocslist As New List(Of NSDocItem)
            For Each odrAttachments As DataRow In dtActiontable.Rows
                Dim path As String = odrAttachments("LFILEPATH").ToString().Trim()
                ' Rows with a blank LFILEPATH are skipped without a message. A non-blank path that
                ' does not exist shows a message built from the FILEPATH column, not LFILEPATH.
                If Not path = Nothing Then
                    If KHNetworkSecurity.NetworkSecurity.FileExists(path.Trim()) Then
                        Dim oIMDoc As New NSDocItem
                        oIMDoc.IMDocID = CType(odrAttachments("IMDocID"), String)
                        oIMDoc.FilePath = odrAttachments("LFILEPATH").ToString().Trim()
                        oIMDoc.DocumentName = odrAttachments("NAME").ToString().Trim()
                        oIMDoc.TrackReference = CType(odrAttachments("TRACKREFERENCE").ToString().Trim(), Int32)
                        modocslist.Add(oIMDoc)
                    Else
                        Dim buttons As New List(Of String)
                        buttons.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFoundWithPath", CType(odrAttachments("FILEPATH"), String)), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, buttons, Nothing, 1)
                    End If
                End If
            Next
            ' The processor and its temp folder are created only on the first call. Later calls
            ' reuse them.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = MainWindow
                moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
            End If
            ' New items are appended to any existing list, so documents from earlier calls stay in
            ' Documents when DocumentOpen runs.
            If moDocumentProcessor.Documents Is Nothing Then
                moDocumentProcessor.Documents = modocslist
            Else
                For Each d In modocslist
                    moDocumentProcessor.Documents.Add(d)
                Next
            End If
            moDocumentProcessor.DocumentOpen()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up delegations for the action with ASSIGNNO 0 and STATUS 2, then stamps a team on the
    ''' processed ones.
    ''' </summary>
    Public Sub Updatedelegation(ByVal actionid As Integer)
        Dim Param() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@ACTIONID", actionid),
                                                                            New OleDb.OleDbParameter("@ASSIGNNO", 0),
                                                                            New OleDb.OleDbParameter("@STATUS", 2)}
        Dim dtActiontable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations"), Param)
        For Each odrAttachments As DataRow In dtActiontable.Rows()
            ' Only rows with DELTYPE "Processed" and a null TEAM are updated. Rows that already
            ' have a team are left unchanged.
            If odrAttachments("DELTYPE").ToString().Trim() = "Processed" Then
                If IsDBNull(odrAttachments("TEAM")) Then
                    ' The update sets the current handler's team and uses the present moment for
                    ' both the date/time and the due date/time: dates as yyyyMMdd, times through
                    ' ConvertToShortTime. Status is set to 2.
                    Dim Parametersnew() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@AssignNo", odrAttachments("ASSIGNNO")),
                    New OleDb.OleDbParameter("@TEAM", CurrentUser.msCurrentHandlerTeam),
                                                                                                New OleDb.OleDbParameter("@DATE", Date.Now().ToString("yyyyMMdd")),
                                                                                                New OleDb.OleDbParameter("@TIME", Globals.ConvertToShortTime(Date.Now())),
                                                                                                New OleDb.OleDbParameter("@DUEDATE", Date.Now().ToString("yyyyMMdd")),
                                                                                                New OleDb.OleDbParameter("@DUETIME", Globals.ConvertToShortTime(Date.Now())),
                                                                                                New OleDb.OleDbParameter("@STATUS", 2)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CCUpdateDiaryDelegations"), Parametersnew, True)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Opens only the attachments added after PreviousTrackNo, plus WAV files. A WAV file is
    ''' skipped if CheckDictation reports it is already open.
    ''' </summary>
    Public Sub Generate_OpenDoc(ByVal Actionid As Integer, ByVal PreviousTrackNo As Integer)
        Try
            Dim Param() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@DIARYID", Actionid)}
            Dim dtActiontable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), Param)
            Dim modocslist As New List(Of NSDocItem)
            For Each odrAttachments As DataRow In dtActiontable.Rows
                Dim bAdd As Boolean
                bAdd = False
                ' With PreviousTrackNo 5, rows with TRACKREFERENCE 6 and 7 are included and 5 is
                ' not, unless its TYPE is "WAV".
                If Convert.ToInt64(odrAttachments("TRACKREFERENCE")) > PreviousTrackNo Then
                    bAdd = True
                End If
                If odrAttachments("TYPE") = "WAV" Then
                    bAdd = True
                End If
                If bAdd = True Then
                    Dim path As String = odrAttachments("LFILEPATH").ToString().Trim()
                    If Not path = Nothing Then
                        If KHNetworkSecurity.NetworkSecurity.FileExists(path.Trim()) Then
                            ' A WAV file is added only when CheckDictation returns False for its
                            ' path, so a file already named on a tnpbuddy command line is not
                            ' opened again.
                            If odrAttachments("TYPE") = "WAV" Then
                                If (CheckDictation(path) = False) Then
                                    Dim oIMDoc As New NSDocItem
                                    oIMDoc.IMDocID = CType(odrAttachments("IMDocID"), String)
                                    oIMDoc.FilePath = odrAttachments("LFILEPATH").ToString().Trim()
                                    oIMDoc.DocumentName = odrAttachments("NAME").ToString().Trim()
                                    oIMDoc.TrackReference = CType(odrAttachments("TRACKREFERENCE").ToString().Trim(), Int32)
                                    modocslist.Add(oIMDoc)
                                End If
                            Else
                                Dim oIMDoc As New NSDocItem
                                oIMDoc.IMDocID = CType(odrAttachments("IMDocID"), String)
                                oIMDoc.FilePath = odrAttachments("LFILEPATH").ToString().Trim()
                                oIMDoc.DocumentName = odrAttachments("NAME").ToString().Trim()
                                oIMDoc.TrackReference = CType(odrAttachments("TRACKREFERENCE").ToString().Trim(), Int32)
                                modocslist.Add(oIMDoc)
                            End If
                        Else
                            Dim buttons As New List(Of String)
                            buttons.Add(KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFoundWithPath", CType(odrAttachments("FILEPATH"), String)), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, buttons, Nothing, 1)
                        End If
                    End If
                End If
            Next
            ' Same lazy setup and append-to-Documents handling as DiaryAttachmentgridbind.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = MainWindow
                moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
            End If
            If moDocumentProcessor.Documents Is Nothing Then
                moDocumentProcessor.Documents = modocslist
            Else
                For Each d In modocslist
                    moDocumentProcessor.Documents.Add(d)
                Next
            End If
            moDocumentProcessor.DocumentOpen()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any process named tnpbuddy has FilePath2 as its quoted file
    ''' argument, and False otherwise.
    ''' </summary>
    Public Shared Function CheckDictation(ByVal FilePath2 As String) As Boolean
        Dim Dict() As Process = Process.GetProcessesByName("tnpbuddy")
        For Each d In Dict
            If d.ProcessName.StartsWith("tnpbuddy") Then
                ' WMI's Win32_Process class is queried by process id because the process's command
                ' line is read from it.
                Dim SearchQuery As String = "SELECT * FROM Win32_Process WHERE ProcessId = " & d.Id.ToString
                Using Searcher As New Management.ManagementObjectSearcher(SearchQuery)
                    For Each ARow As Management.ManagementObject In Searcher.Get()
                        Dim Information As String = TryCast(ARow("CommandLine"), String)
                        If Not Information Is Nothing Then
                            ' Splitting on double quotes puts the second quoted argument at index
                            ' 3. For example, "app.exe" "C:\a.wav" splits into "", app.exe, " ",
                            ' C:\a.wav, "". The comparison that follows is exact and
                            ' case-sensitive.
                            Dim file As String = (Information.Split(ControlChars.Quote)(3).ToString.Trim)
                            If file = FilePath2 Then
                                Return True
                            End If
                        End If
                    Next
                End Using
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' PrintPage handler that prints the image at _PrintFilePath stretched to the page's visible
    ''' clip bounds, as one page only.
    ''' </summary>
    Private Sub GraphicPrint(sender As Object, e As PrintPageEventArgs)
        ' The Using block disposes the image after drawing, which releases the file that
        ' Bitmap.FromFile opened.
        Using img As System.Drawing.Image = Bitmap.FromFile(_PrintFilePath)
            e.Graphics.DrawImage(img, e.Graphics.VisibleClipBounds)
        End Using
        e.HasMorePages = False

    End Sub

    ''' <summary>
    ''' Pushes the selected task's due date by Days, using either the delegated-entry path or the
    ''' normal path, then reloads the calendar.
    ''' </summary>
    Private Sub PushDate(ByVal Days As Integer)
        Try
            ' Blocked with a warning when Location field 3 (DStatus) is "1", or when the
            ' appointment's StatusId is 2 and field 9 (From) is not the current handler.
            If Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(3) = "1" Or (Me.scTasks.SelectedAppointments(0).StatusId = 2 And CurrentUser.msCurrentHandler <> Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(9)) Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CompletedActionCheck"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
                Exit Sub
            End If
            ' The delegated path is taken only when field 7 is non-empty, differs from field 9,
            ' and field 9 is not the current handler. Every other case uses PushTo7or14or30days.
            Dim str As String = Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(7) 'StageLimitStr
            If Not str = String.Empty Then
                If Not str = Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(9) Then

                    If Not Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(9) = CurrentUser.msCurrentHandler Then

                        Dim DueDateToCheck As Date = Convert.ToDateTime(Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(4))
                        ' DelDate (field 4) plus 7 days must not pass DueDate (field 8). With
                        ' DelDate on the 1st and DueDate on the 5th, the check date is the 8th, so
                        ' the push is refused.
                        DueDateToCheck = DueDateToCheck.AddDays(7) 'NO Option To Check More Than 1 Week
                        If DueDateToCheck.Date > Convert.ToDateTime(Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(8)).Date Then
                            Dim buttons As New List(Of String)
                            buttons.Add(KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
                            Exit Sub
                        End If
                        ' Both push methods receive the appointment Id and field 6 (ASSIGNNO).
                        DelegatedFE7or14or30(Days, Me.scTasks.SelectedAppointments(0).Id, Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(6))
                    Else
                        PushTo7or14or30days(Days, Me.scTasks.SelectedAppointments(0).Id, Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(6))
                    End If
                Else
                    PushTo7or14or30days(Days, Me.scTasks.SelectedAppointments(0).Id, Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(6))
                End If
            Else
                PushTo7or14or30days(Days, Me.scTasks.SelectedAppointments(0).Id, Me.scTasks.SelectedAppointments(0).Location.Split("|"c)(6))
            End If
            ' The calendar is reloaded only after a push runs. The early exits above return
            ' without reloading.
            LoadCalanderView()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
