' Ribbon handlers for the tasks calendar that act on the first selected appointment, whose Id is
' the action ID used in each database query. Several buttons call KillMyTimers(True) and start a
' fresh 50 ms Windows Forms timer. The matching Tick handler calls KillMyTimers(True) again and
' then does the work: printing attachments, opening dictation files, building an Outlook task, or
' opening a DiaryActionWindow. Other buttons, such as Take Action and Milestone, do their work at
' once. Shared state includes the scTasks selection, the timer fields, _PrintFilePath, the reused
' moDocumentProcessor and oTasksAddActionResult, whose ResultReturned event feeds ActionReminder
' and reloads the calendar.
Imports System.Windows
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler
Imports BelnoRen
Imports KHNetworkSecurity
Imports KHSkins

Imports DevExpress.Xpf.Printing

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl

#Region "Properties"

    'Global status for add/modify/delete appointment
#End Region

#Region "Tick Events"

    ''' <summary>
    ''' Fetches the attachment rows for the selected action and prints each one whose file still
    ''' exists, choosing the print route from the file extension. Exceptions are logged through
    ''' Application.LogHandledError and are not shown to the user. A failure on one row ends the
    ''' loop, so the rows after it are not printed.
    ''' </summary>
    Private Sub dtPrintDoc_Tick(sender As Object, e As EventArgs) Handles dtPrintDoc.Tick

        Dim oRows As DataTable
        Dim oParms As OleDb.OleDbParameter()
        Try
            KillMyTimers(True)
            BusyOrNot.SetBusy()
            ' Only the first selected appointment is used. If nothing is selected, index 0 throws,
            ' and the Catch below only logs the exception.
            If scTasks.SelectedAppointments(0).Id IsNot Nothing Then
                oParms = {New OleDb.OleDbParameter("@ACTIONID", scTasks.SelectedAppointments(0).Id)}
                oRows = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oParms)
                ' A Nothing or empty result prints nothing and shows no message.
                If oRows IsNot Nothing AndAlso oRows.Rows.Count > 0 Then
                    For Each oRow As DataRow In oRows.Rows
                        'check that file is present
                        If NetworkSecurity.FileExists(oRow("FILEPATH")) = True Then
                            ' A new PrintDocument is built for each row, so the PrintPage handler
                            ' added below is attached only once to each document.
                            Dim MyFileToPrint As System.Drawing.Printing.PrintDocument = New System.Drawing.Printing.PrintDocument

                            ' _PrintFilePath is a class field that each row overwrites before that
                            ' row is printed.
                            _PrintFilePath = oRow("FILEPATH").ToString()
                            ' dotIndex first holds the position of the last backslash and is then
                            ' reused for the last dot. For example, "C:\Docs\scan.final.PNG" gives
                            ' 7, so the file name is "scan.final.PNG". Its last dot is at 10,
                            ' which gives the extension "PNG".
                            Dim dotIndex As Integer = _PrintFilePath.LastIndexOf("\")
                            Dim filename As String
                            If dotIndex > -1 Then
                                filename = _PrintFilePath.Substring(dotIndex + 1)
                            Else
                                filename = _PrintFilePath
                            End If

                            dotIndex = filename.LastIndexOf(".")
                            Dim ext
                            If dotIndex > -1 Then
                                ' The extension is upper-cased, so "png" and "PNG" take the same
                                ' case. A name with no dot gives "", which falls through to the
                                ' shell print route.
                                ext = filename.Substring(dotIndex + 1).ToUpper()
                            Else
                                ext = ""
                            End If

                            Select Case ext
                                Case "JPG", "JPEG", "GIF", "PNG", "BMP", "ICO"
                                    ' PrintDocument.Print raises PrintPage synchronously, so
                                    ' GraphicPrint runs before the loop moves to the next row.
                                    AddHandler MyFileToPrint.PrintPage, AddressOf GraphicPrint
                                    MyFileToPrint.Print()
                                ' Every other type is sent to the shell "print" verb, so printing
                                ' depends on the application registered for that extension. A file
                                ' type with no print handler makes Process.Start throw, and the
                                ' Catch ends the loop.
                                Case Else ' We deal with doc, docx,.. rtf, pdf, ... 
                                    _PrintFilePath = oRow("FILEPATH").ToString()

                                    'sleep 5 seconds to allow other apps to finish printing...
                                    System.Diagnostics.Process.Start(New ProcessStartInfo() With {.UseShellExecute = True, .Verb = "print", .WindowStyle = ProcessWindowStyle.Hidden, _
                                                                                                     .FileName = _PrintFilePath})
                                    BusyOrNot.SetBusy()
                                    ' The Tick of a Windows Forms timer runs on the UI thread, so
                                    ' this sleep freezes the view. Three non-image attachments
                                    ' block it for about 15 seconds.
                                    System.Threading.Thread.Sleep(5000)

                            End Select
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
#End Region


    Private Sub bPlayDictation_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' timer is started as a quick way to exit ribbon popups
        Try
            KillMyTimers(True)

            ' Assigning a new timer to the WithEvents field links its Tick to the handler named in
            ' the Handles clause. Each click therefore creates a new timer instance.
            dtPlayDication = New System.Windows.Forms.Timer() With {.Interval = 50}
            dtPlayDication.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the dictation files for the selected action and opens those that exist through a
    ''' shared DocumentProcessor.
    ''' </summary>
    Private Sub dtPlayDication_Tick(sender As Object, e As EventArgs) Handles dtPlayDication.Tick
        KillMyTimers(True)
        Try
            Dim oParms As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@Actionid", scTasks.SelectedAppointments(0).Id)}
            Dim datatable As DataTable
            Dim oFilePaths As List(Of NSDocItem)
            datatable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetDictationFile"), oParms)
            ' If the query returns no rows, the user sees an information dialog with a single OK
            ' button and the method stops.
            If datatable.Rows.Count = 0 Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DictationFileFoundorNot"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, asButtons, Nothing, 1)
                Return
            End If
            oFilePaths = New List(Of NSDocItem)
            For i As Integer = 0 To datatable.Rows.Count - 1
                ' Each missing file shows its own error dialog but does not stop the loop. Two
                ' missing paths give two dialogs, and any files that exist are still opened
                ' afterwards.
                If NetworkSecurity.FileExists(datatable.Rows(i)("Filepath")) Then
                    Dim oNSDoc As New NSDocItem
                    oNSDoc.IMDocID = datatable.Rows(i)("IMDocID")
                    oNSDoc.FilePath = datatable.Rows(i)("Filepath")
                    oNSDoc.Type = datatable.Rows(i)("TYPE")
                    oNSDoc.DocumentName = datatable.Rows(i)("DocumentName")
                    oNSDoc.TrackReference = datatable.Rows(i)("TrackReference")
                    oFilePaths.Add(oNSDoc)
                Else
                    Dim asButtons As New List(Of String)
                    asButtons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, asButtons, Nothing, 1)
                End If
            Next
            If oFilePaths.Count > 0 Then
                ' The processor is created only once, with its owner window and temp folder, and
                ' then reused. The matter code and document list are set again on every call, so
                ' each open reflects the current matter.
                If moDocumentProcessor Is Nothing Then
                    moDocumentProcessor = New DocumentProcessor
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                    moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                End If
                moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.Documents = oFilePaths
                moDocumentProcessor.DocumentOpen()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bMarkAsComplete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        CompleteAction(False)
    End Sub

    Private Sub bHoldCompleteActionDate_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        CompleteAction(True)
    End Sub

    Private Sub bCreateOutlookTask_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)

        Try
            KillMyTimers(True)

            dtOutlook = New System.Windows.Forms.Timer() With {.Interval = 50}
            dtOutlook.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an Outlook task request from the selected diary action, reaching Outlook through
    ''' late-bound COM.
    ''' </summary>
    Private Sub dtOutlook_Tick(sender As Object, e As EventArgs) Handles dtOutlook.Tick

        Try
            KillMyTimers(True)
            If String.IsNullOrEmpty(scTasks.SelectedAppointments(0).Id) Then
                Return
            End If
            ' The Id is converted to Int64 and then narrowed with CInt. For example, "42" gives
            ' 42. A value outside the Int32 range throws OverflowException, which the outer Catch
            ' logs.
            Dim nID As Int32 = CInt(Convert.ToInt64(scTasks.SelectedAppointments(0).Id))
            Dim oParams As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@ACTIONID", nID)}

            Dim drhData As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetDairyInfoForOutLookTask"), oParams)
            If drhData IsNot Nothing Then
                If drhData.Rows.Count > 0 Then
                    Dim oApp As Object = Nothing
                    Try
                        ' Three lookups are tried in turn: a running instance, then GetObject with
                        ' an empty path, then CreateObject. Every failure is swallowed, so oApp
                        ' stays Nothing if all three fail.
                        oApp = Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                    Catch

                        If oApp Is Nothing Then
                            Try
                                oApp = GetObject("", "Outlook.Application")
                            Catch ex2 As Exception
                                Try
                                    oApp = CreateObject("Outlook.Application")
                                Catch

                                End Try
                            End Try
                        End If
                    End Try

                    If oApp Is Nothing Then

                        ' This wait also runs on the UI thread, so the window can stop responding
                        ' for up to 30 seconds while Outlook starts.
                        Try
                            ' Outlook.exe is started, and the same three lookups repeat every half
                            ' second until one returns an object or 30 seconds have passed. The
                            ' method returns without creating a task if Process.Start throws or no
                            ' object is found in that time, because every lookup error inside the
                            ' loop is swallowed.
                            Process.Start("OUTLOOK.EXE")
                            Dim nWait As Integer = 60
                            While (oApp Is Nothing AndAlso nWait > 0)
                                System.Threading.Thread.Sleep(500)
                                nWait -= 1
                                Try
                                    oApp = Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                                Catch
                                    If oApp Is Nothing Then
                                        Try
                                            oApp = GetObject("", "Outlook.Application")
                                        Catch ex2 As Exception
                                            Try
                                                oApp = CreateObject("Outlook.Application")
                                            Catch

                                            End Try
                                        End Try
                                    End If
                                End Try
                            End While
                        Catch ex As Exception
                            Return
                        End Try

                        If oApp Is Nothing Then

                            Return
                        End If
                    End If

                    Dim oTask As Object
                    ' oApp is typed Object, so CreateItem and every member used below are resolved
                    ' at run time. An unknown member therefore surfaces only as a runtime
                    ' exception, which the outer Catch logs.
                    oTask = oApp.CreateItem(3)
                    ' Assign turns the item into a task request, which is why a recipient is added
                    ' next.
                    oTask.Assign()
                    If String.IsNullOrEmpty(scTasks.SelectedAppointments(0).Id) Then
                        Return

                    End If
                    ' The recipient is the trimmed ADDRESSTO value, or "~" when ADDRESSTO is blank
                    ' or whitespace.
                    oTask.Recipients.Add(IIf(drhData.Rows(0).Item("ADDRESSTO").ToString.Trim.Length > 0, drhData.Rows(0).Item("ADDRESSTO").ToString.Trim, "~"))
                    ' The subject is the untrimmed ADDRESSTO value when ADDRESSTO is not blank,
                    ' and TEXT1 otherwise.
                    oTask.Subject = IIf(drhData.Rows(0).Item("ADDRESSTO").ToString.Trim.Length > 0, drhData.Rows(0).Item("ADDRESSTO").ToString, drhData.Rows(0).Item("TEXT1").ToString)
                    ' The body is five lines: case code, name, matter description, the numeric
                    ' action ID, and Text1.
                    oTask.Body = drhData.Rows(0).Item("CASECODE").ToString & Environment.NewLine & drhData.Rows(0).Item("Name").ToString & Environment.NewLine & drhData.Rows(0).Item("MatterDescription").ToString & Environment.NewLine & "NorvaleID : " & nID.ToString & Environment.NewLine & drhData.Rows(0).Item("Text1").ToString
                    ' The due date and importance are passed as strings and converted by the COM
                    ' call. The reminder is set to the same moment as the due date.
                    oTask.DueDate = drhData.Rows(0).Item("DUEDATE").ToString
                    oTask.ReminderTime = oTask.DueDate
                    oTask.Importance = drhData.Rows(0).Item("PRIORITY").ToString
                    ' The task is saved before Display, so it stays stored in Outlook even if the
                    ' user closes the window without sending it.
                    oTask.Save()
                    oTask.Display()

                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bShowAssignments_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)

        Try
            KillMyTimers(True)

            dtShowAssignments = New System.Windows.Forms.Timer() With {.Interval = 50}
            dtShowAssignments.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Completion callback for DiaryActionWindow instances opened from this view. It passes on the
    ''' original action ID and the tag naming which menu action opened the window.
    ''' </summary>
    Private Sub oTasksAddActionResult_ResultReturned(oResult As TaskAddActionData) Handles oTasksAddActionResult.ResultReturned
        ActionReminder(oResult.OriginalActionID, oResult.FromAction)
    End Sub

    ''' <summary>
    ''' Reloads the calendar after a diary action window reports back. For a new appointment it also
    ''' sends the appointment out by mail. There is no Try block, so an error here reaches the
    ''' caller, including the ResultReturned handler.
    ''' </summary>
    Public Sub ActionReminder(ByVal OriginalID As Integer, Optional ByVal FromAction As String = "")

        Dim oParams As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@ACTIONID", OriginalID)}
        ' The diary row is read before the calendar reload. Its SUBJECT, TEXT1, DATE and time
        ' columns feed DoApptOut below, and an empty result makes Rows(0) throw.
        Dim drhData As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), oParams)

        LoadCalanderView()

        ' Only the new-appointment tag reaches the mail step. The tags
        ' "TasksCalendarShowAssignments" and "TasksCalendarAssignAction" only reload the calendar.
        If FromAction = "TasksCalendarNewAppointment" Then
            Dim sConvoID As String = ""
            Dim dCreationTime As Date
            Dim sOrganiser As String = ""
            Dim oRows As DataTable = Nothing
            Dim oParms As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@ACTIONIDV", OriginalID)}
            Try
                ' A failed conversation lookup is ignored. DoApptOut then gets empty strings and
                ' the default Date value for the conversation, creation time and organiser.
                oRows = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetConversationIndex"), oParms)
            Catch ex As Exception
            End Try
            If oRows IsNot Nothing AndAlso oRows.Rows.Count > 0 Then
                sConvoID = oRows.Rows(0).Item("ConversationIndex").ToString
                dCreationTime = oRows.Rows(0).Item("CreationTime")
                sOrganiser = oRows.Rows(0).Item("Organiser").ToString
                oRows.Dispose()
                oRows = Nothing
            End If


            ' When DoApptOut returns 3, a warning about the Outlook configuration is shown. Any
            ' other return value is not acted on.
            If MailOut.DoApptOut(sConvoID, dCreationTime, sOrganiser, Globals.oMainWindow.moCurrentMatter.MatterCode, OriginalID, drhData.Rows(0)("SUBJECT"), drhData.Rows(0)("TEXT1"), drhData.Rows(0)("DATE"),
                                 drhData.Rows(0)("DYSTARTTIME1"), drhData.Rows(0)("DYENDTIME1"), False) = 3 Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("OutlookConfiguration"),
                                ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, asButtons, Nothing, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the action window in show-assignment mode for the selected action.
    ''' </summary>
    Private Sub dtShowAssignments_Tick(sender As Object, e As EventArgs) Handles dtShowAssignments.Tick
        Try
            KillMyTimers(True)
            ' status is set to "Modify" before the Id check, so the field changes even when the
            ' method returns early.
            status = "Modify"
            If String.IsNullOrEmpty(scTasks.SelectedAppointments(0).Id) Then
                Return
            End If
            Dim nID As Int32 = CInt(Convert.ToInt64(scTasks.SelectedAppointments(0).Id))

            ' call add     
            ' get as is, so we don't lose it, and we are not relying on the users skill of navigating pages
            Dim oAddAction As New DiaryActionWindow(status, nID, StatusUpdateType.ShowAssignment, 2, "", "", "", "", "", "", "", False) With {.Owner = Window.GetWindow(Me)}

            ' One TaskAddActionResult is created lazily and shared by every window opened here, so
            ' all of their results arrive through the same ResultReturned handler.
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult
            End If

            Dim oDataIn As New TaskAddActionData
            oDataIn.FromAction = "TasksCalendarShowAssignments"
            oDataIn.OriginalActionID = scTasks.SelectedAppointments(0).Id
            oDataIn.oTaskAddActionResult = oTasksAddActionResult

            oAddAction.oTasksAddActionData = oDataIn
            ' Show is modeless, so this method returns at once and the outcome arrives later
            ' through oTasksAddActionResult.
            oAddAction.Show()
            ' create assignment entry in standard way, this is done by the add-action system  
            ' add a red from entry in normal way  
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bAssignAction_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            KillMyTimers(True)

            dtAssginAction = New System.Windows.Forms.Timer() With {.Interval = 50}
            dtAssginAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With exactly one appointment selected, this opens the action window in assign-action mode,
    ''' set up the same way as show-assignments. Zero or several selected appointments go to
    ''' AssignAction instead.
    ''' </summary>
    Private Sub dtAssginAction_Tick(sender As Object, e As EventArgs) Handles dtAssginAction.Tick
        Try
            KillMyTimers(True)

            If scTasks.SelectedAppointments.Count = 1 Then
                status = "Modify"
                If String.IsNullOrEmpty(scTasks.SelectedAppointments(0).Id) Then
                    Return
                End If
                Dim nID As Int32 = CInt(Convert.ToInt64(scTasks.SelectedAppointments(0).Id))

                ' call add     
                ' get as is, so we don't lose it, and we are not relying on the users skill of navigating pages
                Dim oAddAction As New DiaryActionWindow(status, CInt(Convert.ToInt64(scTasks.SelectedAppointments(0).Id)), StatusUpdateType.AssignAction, 2, "", "", "", "", "", "", "", False) With {.Owner = Window.GetWindow(Me)}

                If oTasksAddActionResult Is Nothing Then
                    oTasksAddActionResult = New TaskAddActionResult
                End If

                Dim oDataIn As New TaskAddActionData
                oDataIn.FromAction = "TasksCalendarAssignAction"
                oDataIn.OriginalActionID = scTasks.SelectedAppointments(0).Id
                oDataIn.oTaskAddActionResult = oTasksAddActionResult

                oAddAction.oTasksAddActionData = oDataIn
                oAddAction.Show()
                ' create assignment entry in standard way, this is done by the add-action system  
                ' add a red from entry in normal way  
            Else
                AssignAction()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs directly without a timer. Location is split on "|" and read by position: field 2 "U"
    ''' needs CanMaintainUndertakings, field 12 is compared with the current handler, and a nonzero
    ''' field 3 marks the action as completed.
    ''' </summary>
    Private Sub bTakeAction_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            Dim nID As Int32
            Dim nError As Integer = 0
            If scTasks.SelectedAppointments(0).Id = 0 Then
                Exit Sub
            End If
            nID = CInt(Convert.ToInt64(scTasks.SelectedAppointments(0).Id))
            ' All three checks run, and each failure shows its own dialog. For example, an
            ' undertaking the user may not maintain whose field 3 is "1" gives two dialogs and no
            ' update. A Location with fewer than 13 fields throws, and the Catch logs it.
            If scTasks.SelectedAppointments(0).Location.Split("|")(2) = "U" And (CanMaintainUndertakings = False) Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"),
                    ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, asButtons, Nothing, 1)
                nError = 1
            End If
            If scTasks.SelectedAppointments(0).Location.Split("|")(12) = CurrentUser.msCurrentHandler Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ActionAlreadyBelongs"),
                                        ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, asButtons, Nothing, 1)
                nError = 1
            End If
            If CDbl(scTasks.SelectedAppointments(0).Location.Split("|")(3)) <> 0 Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotTakeCompletedAction"),
                                        ResCode.GetResourceString("CannotTakeActionHeader"), MessageDialog.IconType.Information, asButtons, Nothing, 1)
                nError = 1
            End If

            ' TakeAction runs only if every check passed. The calendar reloads either way.
            If nError = 0 Then
                DBCode.ExecuteNonQueryStayConnected("TakeAction", {CurrentUser.msCurrentHandler, nID.ToString})
            End If

            LoadCalanderView()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs without a Try block, so an error reaches the caller. The returned table is not kept,
    ''' and ReloadPage refreshes the view afterwards.
    ''' </summary>
    Private Sub bMileStoneAction_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim nID = scTasks.SelectedAppointments(0).Id
        Dim oParams As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@ACTIONID", nID)}
        DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MileStoneAction"), oParams, True)
        ReloadPage()
    End Sub

    Private Sub bAlarmAction_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            KillMyTimers(True)

            ' Uses the same timer pattern as the other buttons: earlier timers go through
            ' KillMyTimers and a new 50 ms timer is started.
            dtAlarmAction = New System.Windows.Forms.Timer() With {.Interval = 50}
            dtAlarmAction.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
