' Loads tasks into a scheduler for a date range and for either a handler or a team, filtered by
' the checked action types. Each task row is packed into a pipe-delimited Location string on its
' appointment, and that string is read back by position when due dates are pushed or a preview is
' shown. A shared row index, nPreviewRow, steps through the dtPreviewAttachment table for the
' preview pane. Documents open through a document processor that is created on first use and kept
' until Dispose. The action filter, view type and preview-pane layout are saved as user settings
' and XML, both on Dispose and when the control is collapsed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Scheduler.UI
Imports DevExpress.XtraScheduler
Imports KHFileShare
Imports KHNetworkSecurity
Imports KHSkins

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Runs TaskPushDate for the first selected appointment, so at least one appointment must be
    ''' selected. Fields 4 and 8 of Location are DelDate and DueDate, as built in LoadCalender. If
    ''' they fall on different days and DelDate plus days reaches DueDate, the user is asked first.
    ''' For example, DelDate on the 1st, DueDate on the 10th and days 14 gives the 15th, so the
    ''' prompt appears. With days 7 it gives the 8th, and the update runs directly.
    ''' </summary>
    Public Sub PushTo7or14or30days(days As Integer, _Actionid As Integer, _AssignNumber As Integer)
        Dim _days As OleDb.OleDbParameter
        _days = New OleDb.OleDbParameter("@days", OleDb.OleDbType.Integer)

        Dim _pushdate As OleDb.OleDbParameter
        _pushdate = New OleDb.OleDbParameter("@date", OleDb.OleDbType.Date)

        Dim _assigno As OleDb.OleDbParameter
        _assigno = New OleDb.OleDbParameter("@AssignNo", OleDb.OleDbType.Integer)

        Dim _ActionType As OleDb.OleDbParameter
        _ActionType = New OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer)

        Dim _dotyped As OleDb.OleDbParameter
        _dotyped = New OleDb.OleDbParameter("@Delegated", OleDb.OleDbType.Integer)

        Dim oParam As OleDb.OleDbParameter() = Nothing

        ' Each CDate parses text taken from the Location string, so a field that is empty or not a
        ' date throws here.
        If CDate(scTasks.SelectedAppointments(0).Location.Split("|")(4)).Date <> CDate(scTasks.SelectedAppointments(0).Location.Split("|")(8)).Date Then
            ' DelDate keeps its time part while DueDate is cut to midnight, so a push landing on
            ' the due day itself still counts as reaching it.
            If CDate(scTasks.SelectedAppointments(0).Location.Split("|")(4)).AddDays(days) >= CDate(scTasks.SelectedAppointments(0).Location.Split("|")(8)).Date Then
                Dim result As Integer
                Dim Choices As List(Of String) = New List(Of String)()
                Choices.Add(KHSkin.GetResourceString("YesButton"))
                Choices.Add(KHSkin.GetResourceString("NoButton"))
                ' Only a result of 1 runs the update; any other answer leaves the task as it is.
                result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SetNewDueDate", {}), ResCode.GetResourceString("SetNewDueDateTitle", {}), MessageDialog.IconType.Question, Choices, Nothing, 1)
                Dim sSQL As String
                Select Case result
                    Case 1
                        _days.Value = days
                        _pushdate.Value = DBNull.Value
                        _assigno.Value = 0
                        _ActionType.Value = _Actionid
                        _dotyped.Value = 1
                        ' OleDb binds parameters by position, so this array order must match the
                        ' placeholders in the TaskPushDate statement.
                        oParam = {_days, _pushdate, _assigno, _ActionType, _dotyped}
                        sSQL = ResCode.GetSQLStatement("TaskPushDate")
                        DBCode.moKHD.ExecuteNonQuery(sSQL, oParam, True)

                End Select
            Else
                ' The push still ends before the due date, so no confirmation is needed.
                _days.Value = days
                _pushdate.Value = DBNull.Value
                _assigno.Value = 0
                _ActionType.Value = _Actionid
                _dotyped.Value = 1
                oParam = {_days, _pushdate, _assigno, _ActionType, _dotyped}
                Dim sSQL As String
                sSQL = ResCode.GetSQLStatement("TaskPushDate")
                DBCode.moKHD.ExecuteNonQuery(sSQL, oParam, True)
            End If


        Else
            ' DelDate and DueDate are on the same day, so the push runs without comparing against
            ' the due date.
            _days.Value = days
            _pushdate.Value = DBNull.Value
            _assigno.Value = 0
            _ActionType.Value = _Actionid
            _dotyped.Value = 1
            oParam = {_days, _pushdate, _assigno, _ActionType, _dotyped}
            Dim sSQL As String
            sSQL = ResCode.GetSQLStatement("TaskPushDate")
            DBCode.moKHD.ExecuteNonQuery(sSQL, oParam, True)
        End If

    End Sub
    ''' <summary>
    ''' Sends the same TaskPushDate update and parameter values as PushTo7or14or30days, but with no
    ''' date check, no prompt and no need for a selected appointment.
    ''' </summary>
    Public Sub DelegatedFE7or14or30(days As Integer, _Actionid As Integer, _AssignNumber As Integer)

        Dim _days As OleDb.OleDbParameter
        _days = New OleDb.OleDbParameter("@days", OleDb.OleDbType.Integer)

        Dim _pushdate As OleDb.OleDbParameter
        _pushdate = New OleDb.OleDbParameter("@date", OleDb.OleDbType.Date)

        Dim _assigno As OleDb.OleDbParameter
        _assigno = New OleDb.OleDbParameter("@AssignNo", OleDb.OleDbType.Integer)

        Dim _ActionType As OleDb.OleDbParameter
        _ActionType = New OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer)

        Dim _dotyped As OleDb.OleDbParameter
        _dotyped = New OleDb.OleDbParameter("@Delegated", OleDb.OleDbType.Integer)

        Dim oParam As OleDb.OleDbParameter() = Nothing

        _days.Value = days
        _pushdate.Value = DBNull.Value
        _assigno.Value = 0
        _ActionType.Value = _Actionid
        _dotyped.Value = 1
        oParam = {_days, _pushdate, _assigno, _ActionType, _dotyped}
        Dim sSQL As String
        sSQL = ResCode.GetSQLStatement("TaskPushDate")
        DBCode.moKHD.ExecuteNonQuery(sSQL, oParam, True)

    End Sub
    ''' <summary>
    ''' Acts only in auto-hide mode, where the toggle strip is visible. It collapses the preview
    ''' border and greys the toggle to show the pane is closed.
    ''' </summary>
    Private Sub HidePreviewToggle()
        ' Added a check to prevent the preview from being hidden if a context menu is open.
        If gPreviewToggle.Visibility = Visibility.Visible AndAlso Not pvPreview.IsShowingContextMenu Then
            bdrPreview.Visibility = Visibility.Collapsed

            gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If

    End Sub
    ''' <summary>
    ''' Rebinds the appointments only when nothing is selected, so an existing selection is not
    ''' replaced. The busy indicator is set in both cases.
    ''' </summary>
    Public Sub LoadCalendarTask()
        BusyOrNot.SetBusy()
        If scTasks.SelectedAppointments.Count = 0 Then
            scTasks.Storage.AppointmentStorage.DataSource = GetCustomEvents()
        End If
    End Sub
    ''' <summary>
    ''' LoadCount stays 1 while rows are read and is reset to 0 only after they are built. An
    ''' exception in between leaves it at 1.
    ''' </summary>
    Public Sub LoadCalender(Optional _fromdate As String = "", Optional _todate As String = "")
        LoadCount = 1
        BusyOrNot.SetBusy()
        Dim collection As New BindingList(Of CustomEvent)()

        ' For Calendar Task 
        Dim fromDate As String = Date.MinValue.AddYears(1800)
        Dim toDate As String = Date.Now.ToString()
        Dim dtStartDate As New TimeInterval()
        Dim nTeamid As String = ""
        Dim nhandlerId As String = ""
        Dim dtInterval As TimeIntervalCollection
        ' The starting interval runs from the year 1801 to ten years ahead. It becomes the
        ' scheduler's LimitInterval before the visible range is narrowed below.
        dtStartDate.Start = Date.MinValue.AddYears(1800)
        dtStartDate.End = Date.Now.AddYears(10)
        ' TEAMTASK shows the team lookup and every other type shows the handler lookup. That
        ' visibility later decides _LitstMode and which ID reaches the query.
        Select Case TasksMainLoadTasksSettings.TaskCurrentType
            Case "TEAMTASK"

                scTasks.LimitInterval = dtStartDate
                dxlookupHandler.Visibility = Visibility.Collapsed
                dxlookupTeam.Visibility = Visibility.Visible
                lblTeamMode.Visibility = Visibility.Visible
                lblTaskMode.Visibility = Visibility.Collapsed
                If dxlookupTeam.EditValue Is Nothing Then
                    nTeamid = CStr(dxlookupTeam.EditValue)
                End If
                fromDate = Date.Now
                toDate = Date.Now.AddMonths(1)
                ' The Day Calendar view gets a zero-length interval at the current moment; every
                ' other view gets one month from now.
                If scTasks.ActiveView.DisplayName = "Day Calendar" Then
                    dtStartDate.Start = Date.Now
                    dtStartDate.End = Date.Now
                Else
                    dtStartDate.Start = Date.Now
                    dtStartDate.End = Date.Now.AddMonths(1)
                End If


            Case Else
                scTasks.LimitInterval = dtStartDate
                dxlookupHandler.Visibility = Visibility.Visible
                dxlookupTeam.Visibility = Visibility.Collapsed
                lblTeamMode.Visibility = Visibility.Collapsed
                lblTaskMode.Visibility = Visibility.Visible
                If dxlookupHandler.EditValue IsNot Nothing Then
                    nhandlerId = dxlookupHandler.EditValue
                End If
                fromDate = Date.Now
                toDate = Date.Now.AddMonths(1)
                If scTasks.ActiveView.DisplayName = "Day Calendar" Then
                    dtStartDate.Start = Date.Now
                    dtStartDate.End = Date.Now
                Else
                    dtStartDate.Start = Date.Now
                    dtStartDate.End = Date.Now.AddMonths(1)
                End If


        End Select
        ' A caller-supplied range replaces the query dates, the visible interval and the limit
        ' interval. Only _fromdate is tested, so a caller passing it must also pass a _todate that
        ' parses as a date.
        If _fromdate <> "" Then
            fromDate = _fromdate
            toDate = _todate
            dtStartDate.Start = _fromdate
            dtStartDate.End = _todate
            scTasks.LimitInterval = dtStartDate

        End If

        ' Joins the checked actions with commas, for example A and B become "A,B". When nothing is
        ' checked, "P" is sent as @ActionType.
        Dim strAction As String = ""
        If ChkAction.EditValue IsNot Nothing Then
            For Each selectedItem As Object In CType(ChkAction.EditValue, System.Collections.IEnumerable)
                If strAction = "" Then
                    strAction = selectedItem
                Else
                    strAction = strAction + "," + selectedItem
                End If
            Next
        End If

        dtInterval = New TimeIntervalCollection()
        dtInterval.Add(dtStartDate)
        scTasks.TimelineView.GotoTimeInterval(dtStartDate)
        ' The query reads its dates back from these editors, so the editors, not the local
        ' strings, are the source for @FromDate and @ToDate.
        dtFromDate.EditValue = Convert.ToDateTime(fromDate)
        dtToDate.EditValue = Convert.ToDateTime(toDate)
        Dim _LitstMode As Boolean = True


        If dxlookupHandler.Visibility = Visibility.Visible Then
            _LitstMode = True
        Else
            _LitstMode = False
        End If
        '' TaskListMode = 1 (Selected List Mode)
        '' TaskListMode = 0 (All User Task List Mode)
        If nhandlerId = "" Then

            ' Picks up an ID from whichever lookup is visible if the mode branch above left it
            ' empty.
            If dxlookupHandler.Visibility = Visibility.Visible Then
                If dxlookupHandler.EditValue IsNot Nothing Then
                    nhandlerId = dxlookupHandler.EditValue.ToString
                End If
            End If
        End If

        If nTeamid = "" Then
            If dxlookupTeam.Visibility = Visibility.Visible Then
                If dxlookupTeam.EditValue IsNot Nothing Then
                    nTeamid = dxlookupTeam.EditValue.ToString
                End If
            End If
        End If
        scTasks.ActiveView.SetVisibleIntervals(dtInterval)
        ' OleDb binds by position, so this order must match the placeholders in
        ' GetCalenderTaskList. @BitWiseID passes the current user's handler privileges.
        Dim taskPara As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@HandlerID", nhandlerId),
                                                    New OleDb.OleDbParameter("@FromDate", CDate(dtFromDate.EditValue)),
                                                    New OleDb.OleDbParameter("@ToDate", CDate(dtToDate.EditValue)),
                                                    New OleDb.OleDbParameter("@TaskListMode", _LitstMode),
                                                    New OleDb.OleDbParameter("@TeamID", nTeamid),
                                                    New OleDb.OleDbParameter("@IsOutstandingOnly", CBool(chkOutStandingOnly.IsChecked)),
                                                    New OleDb.OleDbParameter("@BitWiseID", CurrentUser.mnCurrentHandlerPrivileges),
                                                    New OleDb.OleDbParameter("@ActionType", IIf(strAction = String.Empty, "P", strAction))}

        Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCalenderTaskList"), taskPara)

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Builds a 14-field Location string. Field 0 is CaseCode, 4 is DelDate, 6 is ASSIGNNO
            ' and 8 is DueDate; DStatus appears at both 3 and 5. Other methods read these fields
            ' by index, so reordering the fields, or a pipe inside a value, shifts every later
            ' field.
            Dim str As String = dt.Rows(i)("CaseCode").ToString() + "|" + dt.Rows(i)("HANDLER").ToString() + "|" + dt.Rows(i)("ACTIONTYPE").ToString() + "|" + dt.Rows(i)("DStatus").ToString() + "|" + dt.Rows(i)("DelDate").ToString() + "|" + dt.Rows(i)("DStatus").ToString() + "|" + dt.Rows(i)("ASSIGNNO").ToString() + "|" + dt.Rows(i)("DelegatedFE").ToString() + "|" + dt.Rows(i)("DueDate").ToString() + "|" + dt.Rows(i)("From").ToString() + "|" + dt.Rows(i)("Arrangement").ToString() + "|" + dt.Rows(i)("ChargeArrangement").ToString() + "|" + dt.Rows(i)("FNCODE").ToString() + "|" + dt.Rows(i)("COMPELETEORGENERATEDD").ToString()
            ' The end time is the DueDate's date joined to DYENDTIME, and a midnight end time
            ' becomes 00:01. The start comes from Date1, and the colour comes from ACTIONTYPE.
            ' CInt on DELEGATIONSTATUS throws if that column is null.
            collection.Add(CreateEvent(dt.Rows(i)("Action").ToString(), CInt(dt.Rows(i)("DELEGATIONSTATUS")), GetColorBasedOnActionWorkType((dt.Rows(i)("ACTIONTYPE")).ToString), CDate(dt.Rows(i)("Date1")), CDate(Date.Parse(dt.Rows(i)("DueDate").ToString) & " " & If(dt.Rows(i)("DYENDTIME").ToString = "00:00:00", "00:01:00", dt.Rows(i)("DYENDTIME").ToString)), Integer.Parse(dt.Rows(i)("ActionId").ToString), str))

        Next

        LoadCount = 0

        ' The whole collection is assigned in one step after every row has been converted.
        scTasks.Storage.AppointmentStorage.DataSource = collection

    End Sub
#Region "Preview pane"

    ''' <summary>
    ''' Wraps the document in a one-item list, with its MatterCode looked up from the track
    ''' reference. The processor and its temp folder are created on first use, reused for later
    ''' documents and released in Dispose.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvPreview.OpenDocument
        Dim docs As New List(Of NSDocItem)
        Dim res As Integer = 0
        Dim MatterCode As String = String.Empty

        'get the impliedID and MatterCode
        NSDocItem.GetDocumentContext(nTrackReference, MatterCode, res)


        Dim doc As New NSDocItem
        doc.IMDocID = sIMDocID
        doc.FilePath = sFilePath
        doc.Type = sType
        doc.DocumentName = sDocName
        doc.TrackReference = nTrackReference
        doc.MatterCode = MatterCode
        docs.Add(doc)

        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = MainWindow
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If

        moDocumentProcessor.Documents = docs
        moDocumentProcessor.DocumentOpen()
    End Sub
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        If Not scTasks.IsFocused Then
            Dim nSelectedCount As Integer = scTasks.SelectedAppointments.Count
        End If

    End Sub
    ''' <summary>
    ''' The index advances only while a later row exists. At the last row, or with an empty table,
    ''' the same row is shown again, for example row 2 of 3 stays at 2.
    ''' </summary>
    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        If Not dtPreviewAttachment Is Nothing Then
            If dtPreviewAttachment.Rows.Count - 1 > nPreviewRow Then
                nPreviewRow = nPreviewRow + 1
            End If
            ShowNextDocument(nPreviewRow)
        End If
    End Sub
    ''' <summary>
    ''' Reads the first selected appointment before checking the table, so it throws when no
    ''' appointment is selected. Any exception is logged rather than raised.
    ''' </summary>
    Private Sub ShowNextDocument(_ID As Integer)
        Try

            BusyOrNot.SetBusy()
            Dim sLocationStr As String = scTasks.SelectedAppointments(0).Location

            Dim casecode As String = sLocationStr.Split("|")(6)


            If dtPreviewAttachment Is Nothing Then
                Exit Sub
            End If

            If (dtPreviewAttachment.Rows.Count > 0) And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"
                ' Rows with a track reference of 0 are previewed without logging an access.
                If dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE")), "Preview")
                End If
                pvPreview.PreviewFile(
                   dtPreviewAttachment.Rows(_ID)("DOCUMENT").ToString.Trim,
                   dtPreviewAttachment.Rows(_ID)("FILEPATH").ToString.Trim,
                   dtPreviewAttachment.Rows(_ID)("TYPE").ToString.Trim,
                   dtPreviewAttachment.Rows(_ID)("IMDOCID").ToString.Trim,
                   dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE"))

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the shared nPreviewRow instead of its argument; its only caller passes that same
    ''' value.
    ''' </summary>
    Private Sub ShowPreviousDocument(_ID As Integer)
        Try

            BusyOrNot.SetBusy()
            Dim sLocationStr As String = scTasks.SelectedAppointments(0).Location

            Dim casecode As String = sLocationStr.Split("|")(6)

            If dtPreviewAttachment Is Nothing Then
                Exit Sub
            End If

            If (dtPreviewAttachment.Rows.Count > 0) And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"
                If dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE")), "Preview")
                End If
                pvPreview.PreviewFile(
                   dtPreviewAttachment.Rows(nPreviewRow)("DOCUMENT").ToString.Trim,
                   dtPreviewAttachment.Rows(nPreviewRow)("FILEPATH").ToString.Trim,
                   dtPreviewAttachment.Rows(nPreviewRow)("TYPE").ToString.Trim,
                   dtPreviewAttachment.Rows(nPreviewRow)("IMDOCID").ToString.Trim,
                   dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE"))

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The index stops at 0, so stepping back from the first row shows row 0 again.
    ''' </summary>
    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        If Not dtPreviewAttachment Is Nothing Then
            If nPreviewRow <> 0 Then
                nPreviewRow = nPreviewRow - 1
            End If
            ShowPreviousDocument(nPreviewRow)
        End If

    End Sub

#End Region

    Public Sub StoreCurrentView()
    End Sub

#Region "IDisposable Support"
    ' To detect redundant calls


    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated calls do nothing. The processor's timers are stopped before
        ' it is disposed, and the layout is saved before MainWindow is cleared.
        If Not disposedValue Then
            If disposing Then
                If moDocumentProcessor IsNot Nothing Then
                    moDocumentProcessor.KillMyTimers(True)
                    moDocumentProcessor.Dispose()
                    moDocumentProcessor = Nothing
                End If
                StoreCasediaryLayout()
                MainWindow = Nothing
            End If

        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Tests the control's own Visibility, not the event value. Becoming invisible because a parent
    ''' is hidden therefore does not save the layout.
    ''' </summary>
    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Me.Visibility = Visibility.Collapsed Then
            StoreCasediaryLayout()
            MainWindow = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Saves in two steps. First, a user setting of checked values, filter text and view type, such
    ''' as "A,B|&lt;text&gt;|Month". Second, an XML layout written through CaseDiarySetSettings for
    ''' control scTasks. Any failure is logged.
    ''' </summary>
    Public Sub StoreCasediaryLayout()
        Try

            Dim _checkedList As String = ""
            If ChkAction.EditValue IsNot Nothing Then
                For Each selectedItem As Object In CType(ChkAction.EditValue, System.Collections.IEnumerable)
                    If _checkedList = "" Then
                        _checkedList = selectedItem
                    Else
                        _checkedList = _checkedList + "," + selectedItem
                    End If

                Next
            End If
            CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "TaskCalendarViewFilterString", _checkedList + "|" + ChkAction.Text + "|" + scTasks.ActiveViewType.ToString)
            Dim sXmlString As String = ""
            Dim oDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            Dim oRoot As System.Xml.XmlElement = oDoc.CreateElement("XtraSerializer")
            Dim oPreviewCopy As Xml.XmlElement
            Dim oPreviewCopyState As Xml.XmlElement
            Dim oPreviewWidth As Xml.XmlElement

            Dim oActionCopy As Xml.XmlElement
            Dim oActionCopyState As Xml.XmlElement
            Dim oActionWidth As Xml.XmlElement

            Dim oAttachCopy As Xml.XmlElement
            Dim oAttachCopyState As Xml.XmlElement

            oDoc.AppendChild(oRoot)
            If Not oRoot Is Nothing Then

                oPreviewCopy = oDoc.CreateElement("PreviewSettings")
                oRoot.AppendChild(oPreviewCopy)
                oPreviewCopyState = oDoc.CreateElement("PreviewState")
                oPreviewCopy.AppendChild(oPreviewCopyState)
                ' "AutoHide" matches the state HidePreviewToggle acts on; "Docked" is stored when
                ' the toggle strip is hidden.
                If gPreviewToggle.Visibility = Visibility.Visible Then
                    oPreviewCopyState.InnerText = "AutoHide"
                Else
                    oPreviewCopyState.InnerText = "Docked"
                End If

                oPreviewWidth = oDoc.CreateElement("PreviewWidth")
                oPreviewCopy.AppendChild(oPreviewWidth)
                Try

                    ' The width has a floor of 300: 250 is stored as "300" and 420.5 as "420.5".
                    ' Failing to read the width also stores 300.
                    If gPreview.ActualWidth < 300 Then
                        oPreviewWidth.InnerText = "300"
                    Else
                        oPreviewWidth.InnerText = gPreview.ActualWidth.ToString
                    End If
                Catch
                    oPreviewWidth.InnerText = "300"
                End Try

                ' The action and attachment elements are written with no content; only the preview
                ' settings carry values.
                oActionCopy = oDoc.CreateElement("ActionSettings")
                oRoot.AppendChild(oActionCopy)
                oActionCopyState = oDoc.CreateElement("ActionState")
                oActionCopy.AppendChild(oActionCopyState)

                oActionWidth = oDoc.CreateElement("ActionWidth")
                oActionCopy.AppendChild(oActionWidth)

                oAttachCopy = oDoc.CreateElement("AttachSettings")
                oRoot.AppendChild(oAttachCopy)
                oAttachCopyState = oDoc.CreateElement("AttachState")
                oAttachCopy.AppendChild(oAttachCopyState)

                sXmlString = oDoc.InnerXml
            End If

            ' Settings are stored per handler, control name and owner name, in the parameter order
            ' the statement expects.
            Dim oParam As OleDb.OleDbParameter() = {
                    New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                    New OleDb.OleDbParameter("@ControlName", "scTasks"),
                     New OleDb.OleDbParameter("@OwnerName", "TaskCalendarView"),
                    New OleDb.OleDbParameter("@ControlSettings", sXmlString)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), oParam, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
