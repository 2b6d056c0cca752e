' Sets up the task list's filter controls and records delegations for the diary actions picked in
' the grid. SetTaskControls chooses handler or team mode, resolves which handler or team to show,
' and fills the date pickers for the current task type. AssignAction shows the assignment dialog,
' then InsertResources checks each selected row and calls DiaryInsertDelegation, which sends one
' XML request per row. The view is then reloaded through SetTaskControls and LoadTasks, with the
' assigned rows reselected. The dialog's shared fields (CCode, CTeam, ReleaseAction, ActionDate)
' and the shared TaskCurrentType carry state between these steps, so the dialog must be confirmed
' before any delegation is written.
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports LanneVan
Imports System.Xml
Imports KHDocManager
Imports System.Windows
Imports DorreRa.Enums
Imports KHCommonControls


Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable


#Region "Variables"


#End Region

#Region "INIT"

    ''' <summary>
    ''' Returns False only when neither an argument nor the matching picker gives a handler (or a
    ''' team, in team mode). A logged exception still ends in True. The fromDate and toDate strings
    ''' are never parsed: they only decide whether the pickers keep their current values.
    ''' </summary>
    Public Function SetTaskControls(Optional handlerId As String = "", Optional taskMode As Boolean = True, Optional taskType As String = "", Optional fromDate As String = "", Optional toDate As String = "", Optional teamId As String = "", Optional fromLimit As Integer = 0, Optional toLimit As Integer = 5000) As Boolean
        Try
            BusyOrNot.SetBusy()
            Dim WaitingNot As Boolean = chkOutStandingOnly.IsChecked.Value

            ' reformat controls which are shared with Matter Options
            Dim errorList As List(Of String)
            If taskMode Then
                dxlookupHandler.Visibility = Windows.Visibility.Visible
                dxlookupTeam.Visibility = Windows.Visibility.Collapsed
                lblTaskMode.Content = "Handler"
                ' An explicit handlerId wins, then the picker's value. With neither, the user is
                ' told to pick one and the method leaves before the task type, dates or mbLoading
                ' are touched.
                If Not String.IsNullOrEmpty(handlerId) Then
                ElseIf dxlookupHandler.EditValue IsNot Nothing Then
                    handlerId = dxlookupHandler.EditValue.ToString
                Else
                    errorList = New List(Of String)
                    errorList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectHandler"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, errorList, Nothing, 1)
                    Return False
                End If
            Else
                dxlookupTeam.Visibility = Windows.Visibility.Visible
                dxlookupHandler.Visibility = Windows.Visibility.Collapsed
                lblTaskMode.Content = "Team"
                ' Team mode uses the same precedence as handler mode: teamId argument, then the
                ' team picker, else a prompt and False.
                If Not String.IsNullOrEmpty(teamId) Then
                ElseIf dxlookupTeam.EditValue IsNot Nothing Then
                    teamId = dxlookupTeam.EditValue.ToString
                Else
                    errorList = New List(Of String)
                    errorList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectTeam"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, errorList, Nothing, 1)
                    Return False
                End If
            End If

            ' MYTASK always targets the signed-in handler, whatever was passed or picked.
            ' mfirstLoad is raised only while the picker is changed and then cleared, so the
            ' saved-date restore further down never runs for this type.
            If taskType = "MYTASK" Then
                mfirstLoad = True
                handlerId = CurrentUser.msCurrentHandler
                If Not IsTeamView Then dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                mfirstLoad = False
            End If

            ' TaskCurrentType is shared state that AssignAction reads back when it reloads. An
            ' empty type falls back to OVERDUE.
            If Not String.IsNullOrEmpty(taskType) Then
                TasksMainLoadTasksSettings.TaskCurrentType = taskType
            Else
                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"
            End If

            ' Held True while the date pickers are rewritten below, and cleared after the Try
            ' block, including after a logged exception.
            mbLoading = True

            ' Each case follows one rule. If the date argument is empty, the picker is reset to
            ' the type's default. If the argument is given but the picker is empty, the default is
            ' also used. Otherwise the picker keeps its value. Example: LASTWEEK with no dates
            ' gives today minus 7 days to today. Types with no case here, such as MYTASK or
            ' CHECKOUTSTANDING, leave both pickers unchanged.
            Select Case TasksMainLoadTasksSettings.TaskCurrentType
                ' ALL and OUTSTANDING use the same open range: a fixed early floor date up to ten
                ' years ahead of today.
                Case "ALL"
                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today.AddYears(10)
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today.AddYears(10)
                    End If

                ' The last calendar month up to today. For example, AddMonths(-1) keeps the day
                ' number where the earlier month has it.
                Case "LASTMONTH"

                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = Date.Today.AddMonths(-1)
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = Date.Today.AddMonths(-1)
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today
                    End If
                ' The seven days before today, through today.
                Case "LASTWEEK"

                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = Date.Today.AddDays(-7)
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = Date.Today.AddDays(-7)
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today
                    End If

                Case "OUTSTANDING"
                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today.AddYears(10)
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today.AddYears(10)
                    End If

                ' From the early floor date through today, so the range covers every earlier date.
                Case "OVERDUE"
                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = New DateTime(1800, 1, 1)
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today
                    End If

                ' Forward range from today to the same day next month.
                Case "NEXTMONTH"
                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = Date.Today
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = Date.Today
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today.AddMonths(1)
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today.AddMonths(1)
                    End If
                ' Forward range from today to seven days ahead.
                Case "NEXTWEEK"

                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = Date.Today
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = Date.Today
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today.AddDays(7)
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today.AddDays(7)
                    End If

                ' Both ends are today, so only today's entries fall in range.
                Case "DAYTASK"

                    If String.IsNullOrEmpty(fromDate) Then
                        dtFromDate.EditValue = Date.Today
                    ElseIf dtFromDate.EditValue Is Nothing Then
                        dtFromDate.EditValue = Date.Today
                    End If

                    If String.IsNullOrEmpty(toDate) Then
                        dtToDate.EditValue = Date.Today
                    ElseIf dtToDate.EditValue Is Nothing Then
                        dtToDate.EditValue = Date.Today
                    End If
            End Select

            If Not taskMode Then
                If Not IsTeamView Then
                    taskMode = True
                Else
                    taskMode = False
                End If
            End If

            ' mfirstLoad is set outside this method. This restore runs once, and then the flag is
            ' cleared.
            If mfirstLoad Then
                ' Only date-based types take the saved range. The open-ended types OUTSTANDING,
                ' CHECKOUTSTANDING and OVERDUE keep the range set above.
                If (TasksMainLoadTasksSettings.TaskCurrentType <> "OUTSTANDING" And TasksMainLoadTasksSettings.TaskCurrentType <> "CHECKOUTSTANDING" And TasksMainLoadTasksSettings.TaskCurrentType <> "OVERDUE") Then 'For Today's Task based on Date
                    If oMainWindow.moCurrentMatter IsNot Nothing Then
                        ' Comparing a Date with Nothing tests for the default Date value, so an
                        ' unset saved date leaves the picker alone.
                        If TasksMainLoadTasksSettings.TaskCurrentFromDate <> Nothing Then 'Maintains to-date and from-date as that in options page of matter if a matter is selected
                            dtFromDate.EditValue = TasksMainLoadTasksSettings.TaskCurrentFromDate
                        End If
                        If TasksMainLoadTasksSettings.TaskCurrentToDate <> Nothing Then
                            dtToDate.EditValue = TasksMainLoadTasksSettings.TaskCurrentToDate
                        End If
                    End If
                End If
                mfirstLoad = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' Reached on success and after a caught exception alike. Only the two early exits above
        ' return False.
        mbLoading = False
        Return True
    End Function

#End Region

#Region "New Diary Actions"
    ''' <summary>
    ''' Runs only when the dialog is confirmed. In that case the delegations are written first, then
    ''' the view is reloaded, then the same actions are reselected.
    ''' </summary>
    Public Sub AssignAction()
        Try

            Dim frmAssign As New TasksInsertActionAssignmentsDialog(False)
            frmAssign.Owner = Window.GetWindow(Me)
            ' Prefills the dialog with the focused row's DelDate, so the focused row sets the
            ' default even when several rows are selected.
            frmAssign.txtDate.SelectedDate = dxgDiary.GetFocusedRowCellValue("DelDate")
            Dim AssignSel As Boolean? = frmAssign.ShowDialog()
            If AssignSel = True Then
                Dim SelectedIDs As List(Of Integer)
                SelectedIDs = New List(Of Integer)
                ' Writes one delegation per selected row. The returned row handles are the only
                ' record of what was selected, because the reload below replaces the grid's rows.
                SelectedIDs = InsertResources()
                Dim SelectedActionID As Integer = Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID"))

                Dim lTasksMainLoadTasksSettings As TasksMainLoadTasksSettings = Nothing
                ' The picker dates are passed as non-empty strings, so SetTaskControls keeps the
                ' current range instead of resetting it to the type's defaults.
                If Not IsTeamView Then
                    ' If the picker is empty, an empty handler is passed and SetTaskControls asks
                    ' the user to select one.
                    Dim Handlers As String = Convert.ToString(dxlookupHandler.EditValue)
                    'Reload the actions so that assigned diary would be removed from the view of current user
                    If Not SetTaskControls(Handlers, True, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then
                        Return
                    End If
                Else
                    ' Team view reloads by the team picker's value. An empty picker makes
                    ' SetTaskControls prompt and return False, so nothing is reloaded.
                    Dim TeamId As String = Convert.ToString(dxlookupTeam.EditValue)
                    If SetTaskControls(, False, TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, dtToDate.DateTime, TeamId, 0, 5000) = False Then
                        Return
                    End If
                End If
                ' Taken after SetTaskControls so that it reflects the type and dates just applied.
                lTasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings()
                ' These are grid row handles captured before the reload. The grid still holds the
                ' old rows here, so each is turned into its action id; after the reload the first
                ' of them is selected if it is still listed, else the first row.
                For Each i In SelectedIDs  'ReSetting the focused row to the selected rows after assignment
                    lTasksMainLoadTasksSettings.SelectDiaryItem(dxgDiary.GetCellValue(i, "ACTIONID"))
                Next
                ' The actual reload. Until this call the grid still shows the old rows, which is
                ' why the handles above can still be read.
                LoadTasks(lTasksMainLoadTasksSettings)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' _ACTIONID must be numeric text, because it is also assigned to the integer FocusedRowHandle.
    ''' </summary>
    Private Sub MultipleSelection(_ACTIONID As String)
        ' With ReleaseOption.AFTER, an existing selection is kept, and the given item is selected
        ' only when nothing is selected. Other options select it whenever the grid has a source
        ' and visible rows.
        If TasksInsertActionAssignmentsDialog.ReleaseAction = ReleaseOption.AFTER Then
            If dxgDiary.SelectedItems.Count <= 0 Then
                dxgDiary.SelectItem(_ACTIONID)
                dxgDiary.View.Focus()
                dxgDiary.View.FocusedRowHandle = _ACTIONID
            End If
        Else
            If dxgDiary.ItemsSource IsNot Nothing AndAlso dxgDiary.VisibleRowCount <> 0 Then
                dxgDiary.SelectItem(_ACTIONID)
                dxgDiary.View.Focus()
                dxgDiary.View.FocusedRowHandle = _ACTIONID
            End If
        End If

    End Sub

    ''' <summary>
    ''' The handles are returned in the grid's selection order. Each handle is added before its
    ''' database work, so a row whose write fails is still returned and reselected.
    ''' </summary>
    Function InsertResources() As List(Of Integer)

        Dim SelectedList As New List(Of Integer)
        Dim array As Integer() = dxgDiary.GetSelectedRowHandles()

        ' Each row is handled on its own. An exception is passed to ApplicationExceptionHandler
        ' and the loop moves on to the next row.
        For i As Integer = 0 To array.Length - 1
            Dim rowHandle As Integer = array(i)
            SelectedList.Add(rowHandle)
            Dim existFlag As Integer = 0
            Try
                Dim ActionTime As Date = System.DateTime.Now
                Dim TimeString As String = ActionTime.ToString("HH:mm")
                Dim DBActionTime As Date = CDate(TimeString)
                Dim DBActionTimeString As String = DBActionTime.ToShortTimeString()
                ' Looks up the row's existing delegations, with ASSIGNNO 0 and STATUS 2 as the
                ' fixed filter values.
                Dim Params(2) As System.Data.OleDb.OleDbParameter
                Params(0) = New System.Data.OleDb.OleDbParameter("@ACTIONID", dxgDiary.GetCellValue(rowHandle, "ACTIONID"))
                Params(1) = New System.Data.OleDb.OleDbParameter("@ASSIGNNO", 0)
                Params(2) = New System.Data.OleDb.OleDbParameter("@STATUS", 2)
                Dim rsDelegation As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations") _
                                                     , Params)
                For Each row As DataRow In rsDelegation.Rows
                    ' A delegation already released to the dialog's chosen handler, with status 0,
                    ' blocks a new one. One message is shown for each matching row, so duplicates
                    ' give repeated messages.
                    If (row("HANDLER").ToString.Trim = TasksInsertActionAssignmentsDialog.CCode) And (row("STATUS") = 0) And (row("DELTYPE") = "Released") Then
                        existFlag = 1
                        Dim errorList1 As New List(Of String)
                        errorList1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AlreadyHandlerAssignArgs", dxgDiary.GetCellValue(rowHandle, "CASECODE")), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, errorList1, Nothing, 1)

                    End If
                Next
                ' Only rows with no matching released delegation are written. A blocked row is
                ' still returned in the list.
                If (existFlag = 0) Then 'Not released to me
                    If (TasksInsertActionAssignmentsDialog.ReleaseAction = ReleaseOption.BEFORE) Then 'Annotation-during assignment
                        ' BEFORE writes owner N with type Delegated. Any other option writes owner
                        ' Y with type Released. The row's own HANDLER goes in as the delegate.
                        DiaryInsertDelegation("N", "Delegated", 0, 0, dxgDiary.GetCellValue(rowHandle, "HANDLER"), dxgDiary.GetCellValue(rowHandle, "ACTIONTYPE"), dxgDiary.GetCellValue(rowHandle, "ACTIONID"),
                                          dxgDiary.GetCellValue(rowHandle, "CASECODE"))
                    Else
                        DiaryInsertDelegation("Y", "Released", 0, 0, dxgDiary.GetCellValue(rowHandle, "HANDLER"), dxgDiary.GetCellValue(rowHandle, "ACTIONTYPE"), dxgDiary.GetCellValue(rowHandle, "ACTIONID"),
                                          dxgDiary.GetCellValue(rowHandle, "CASECODE"))
                    End If
                End If
            Catch ex As Exception
                Application.ApplicationExceptionHandler(Me, ex)
            End Try
        Next

        Return SelectedList

    End Function

    ''' <summary>
    ''' Sends one delegation as a single del element to XMLDiaryDelegation. The target handler and
    ''' team come from the dialog's shared fields, so the dialog must have been confirmed first.
    ''' Failures are shown, never thrown.
    ''' </summary>
    Public Sub DiaryInsertDelegation(ByVal diaryowner As String, ByVal DelType As String, Optional diarystatus As Integer = 0, Optional DELEGATESTATUS As Integer = 0, Optional Handler1 As String = "", Optional category As String = "", Optional actionid1 As Integer = 0, Optional CaseCode As String = "")

        Dim lCPCode As String = ""
        Dim lCPTeam As String = ""

        Try
            ' Read from the dialog's shared fields, so these hold whatever the last confirmed
            ' dialog set.
            lCPCode = TasksInsertActionAssignmentsDialog.CCode
            lCPTeam = TasksInsertActionAssignmentsDialog.CTeam

            Dim lActionDate As Date = TasksInsertActionAssignmentsDialog.ActionDate
            Dim lActionTime As Date = TasksInsertActionAssignmentsDialog.ActionTime
            Dim xmlDoc As New Xml.XmlDocument
            Dim xDiary As XmlElement
            Dim xAttr As XmlAttribute

            ' A single root element with no children. The request is fully described by its
            ' attributes.
            xDiary = xmlDoc.CreateElement("del") '<- That mean we call proc = DiaryInsertDelegation
            xmlDoc.AppendChild(xDiary)

            xAttr = xmlDoc.CreateAttribute("actionid")
            xAttr.Value = actionid1.ToString
            xDiary.Attributes.SetNamedItem(xAttr)

            xAttr = xmlDoc.CreateAttribute("handler")
            xAttr.Value = lCPCode.ToString
            xDiary.Attributes.SetNamedItem(xAttr)

            ' The team attribute is left out entirely when no team was chosen, rather than sent
            ' empty.
            If Not String.IsNullOrEmpty(lCPTeam) Then
                xAttr = xmlDoc.CreateAttribute("team")
                xAttr.Value = lCPTeam
                xDiary.Attributes.SetNamedItem(xAttr)
            End If
            ' The Integer is turned into text on assignment. Status and delegatestatus are both 0
            ' from InsertResources.
            xAttr = xmlDoc.CreateAttribute("status")
            xAttr.Value = diarystatus
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("owner")
            xAttr.Value = diaryowner
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("delegate")
            xAttr.Value = Handler1
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("delegatestatus")
            xAttr.Value = DELEGATESTATUS.ToString
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("actiontype")
            xAttr.Value = category
            xDiary.Attributes.SetNamedItem(xAttr)
            ' The signed-in handler is recorded both as the sender and as the requesting user.
            xAttr = xmlDoc.CreateAttribute("fromhandler")
            xAttr.Value = CurrentUser.msCurrentHandler
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("deltype")
            xAttr.Value = DelType
            xDiary.Attributes.SetNamedItem(xAttr)
            xAttr = xmlDoc.CreateAttribute("crruser")
            xAttr.Value = CurrentUser.msCurrentHandler
            xDiary.Attributes.SetNamedItem(xAttr)
            ' The whole element is sent as one string argument. The scalar result is read as text,
            ' and 0 means success.
            Dim Result As String = DBCode.ExecuteScalarStayConnected("XMLDiaryDelegation", New String() {xmlDoc.OuterXml}).ToString
            If Result <> "0" Then
                ' The known codes -1, -2 and -3 become resource messages. Any other code is shown
                ' as returned.
                Select Case Result
                    Case "-1"
                        Result = ResCode.GetResourceString("DelegateErrorActionNotFound")
                    Case "-2"
                        Result = ResCode.GetResourceString("DelegateErrorNotAuthorised")
                    Case "-3"
                        Result = ResCode.GetResourceString("DelegateErrorUnknownRequest", DelType)
                End Select
                Dim errorList As New List(Of String)
                errorList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ' The case code is added in brackets, so the user can tell which row failed when
                ' several rows are delegated in one pass.
                ShowMessage(Window.GetWindow(Me), Result & " ( " & CaseCode & " )", ResCode.GetResourceString("DelegateError"), MessageDialog.IconType.Question, errorList, Nothing, 1)
            End If
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds an absolute pack URI under Images/Tasks in the application's resources. resourceName
    ''' must be a file name relative to that folder.
    ''' </summary>
    Private Function GetImage(ByVal resourceName As String) As BitmapFrame
        Dim resourcesURI As New Uri("pack://application:,,,/Images/Tasks/" & resourceName, UriKind.Absolute)
        Return System.Windows.Media.Imaging.BitmapFrame.Create(resourcesURI)
    End Function


End Class
