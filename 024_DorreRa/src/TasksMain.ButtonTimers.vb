' Menu actions on the selected diary task rows, each run from a timer Tick handler that calls
' KillMyTimers(True) before doing anything else. Most handlers read the focused row's ACTIONID
' from the dxgDiary grid. They then open a DiaryActionWindow or an alarm dialog, run a database
' query through DBCode.moKHD, or hand work to helpers such as Globals.GenerateDoc and
' DocumentProcessor. The action windows all share one lazily created oTasksAddActionResult, which
' is passed in through a fresh TaskAddActionData. Every handler catches its own exceptions and
' logs them with Application.LogHandledError instead of letting them reach the UI.
Imports System.Windows
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports EvlavelData.clsActionsDocData
Imports DevExpress.Xpf.Grid
Imports BelnoRen.BelnoRen
Imports KHSkins
Imports KHNetworkSecurity

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Holds the attachment path that dtPrintDoc_Tick sets and GraphicPrint reads. It must be
    ''' assigned before PrintDocument.Print raises PrintPage, because the handler gets no path by
    ''' any other means.
    ''' </summary>
    Dim _PrintFilePath As String

#Region "Contextual Menu Handlers"

#Region "dtShowAssignments_Tick"
    ''' <summary>
    ''' Opens the focused action in a modeless DiaryActionWindow in ShowAssignment mode. It tags the
    ''' request as "TasksMainShowAssignments" so the window can tell which menu item opened it.
    ''' </summary>
    Private Sub dtShowAssignments_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtShowAssignments.Tick
        Try
            KillMyTimers(True)
            status = "Modify"
            Dim selectedId As String
            selectedId = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            ' With no focused row, or an empty ACTIONID, the handler leaves quietly without a
            ' message.
            If String.IsNullOrEmpty(selectedId) Then Exit Try
            Dim DiaryId As Int32 = Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID"))
            Dim fAddAction As New DiaryActionWindow(status, DiaryId, StatusUpdateType.ShowAssignment, 0, "", "", "", "", "", "", "", False) With {
                .Owner = Window.GetWindow(Me)
            }
            Dim addData As New TaskAddActionData()
            ' The result object is created only once and then reused by every action window opened
            ' from this control, so all of them write into the same instance.
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If

            addData.FromAction = "TasksMainShowAssignments"
            addData.OriginalActionID = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            addData.oTaskAddActionResult = oTasksAddActionResult
            fAddAction.oTasksAddActionData = addData
            ' Show is modeless, so this handler returns at once and the window goes on running on
            ' its own.
            fAddAction.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtAssginAction_Tick"
    ''' <summary>
    ''' Assigns actions. With exactly one selected row it opens the assign window for that row. With
    ''' any other count, including zero or several rows, it hands the work to AssignAction.
    ''' </summary>
    Private Sub dtAssginAction_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtAssginAction.Tick
        Try
            KillMyTimers(True)
            ' The count comes from the grid's selected row handles and not from the focused row. A
            ' focused row that is not selected still falls to the AssignAction branch.
            If dxgDiary.GetSelectedRowHandles.Count = 1 Then
                status = "Modify"
                Dim id As String
                id = dxgDiary.GetFocusedRowCellValue("ACTIONID")
                If String.IsNullOrEmpty(id) Then
                    Exit Try
                End If
                Dim diaryId As Integer = Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID"))
                Dim fAddAction As New DiaryActionWindow(status, Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID")), StatusUpdateType.AssignAction, 0, "", "", "Tasks", "", "", "", "", False) With {
                    .Owner = Window.GetWindow(Me)
                }
                Dim addData As New TaskAddActionData()
                If oTasksAddActionResult Is Nothing Then
                    oTasksAddActionResult = New TaskAddActionResult()
                End If
                addData.FromAction = "TasksMainAssignAction"
                addData.OriginalActionID = dxgDiary.GetFocusedRowCellValue("ACTIONID")
                addData.oTaskAddActionResult = oTasksAddActionResult
                fAddAction.oTasksAddActionData = addData
                fAddAction.Show()
            Else
                ' Handles the zero-row and multi-row cases; no window is opened here.
                AssignAction()
            End If

        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
#End Region
#Region "dtNewAction_Tick"
    ''' <summary>
    ''' Opens a DiaryActionWindow in "ADD" mode, using the focused row's ACTIONID as the related
    ''' action.
    ''' </summary>
    Private Sub dtNewAction_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtNewAction.Tick
        Try
            KillMyTimers(True)
            status = "ADD"
            Dim selectedId As Object
            selectedId = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            ' Unlike the other handlers, this one has no empty-ID guard. A Nothing cell value
            ' converts to 0 through Convert.ToInt64(Object), so the window opens with ID 0 instead
            ' of exiting.
            Dim fAddAction As New DiaryActionWindow(status, Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID")), StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False) With {
                .Owner = Window.GetWindow(Me)
            }
            Dim addData As New TaskAddActionData()
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            addData.FromAction = "TasksMainNewAction"
            addData.OriginalActionID = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            addData.oTaskAddActionResult = oTasksAddActionResult
            fAddAction.oTasksAddActionData = addData
            fAddAction.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
    '   - Add behaviour to be more like the details screen;

#Region "dtModifyAction_Tick"
    ''' <summary>
    ''' Opens the focused action for editing, passing extra columns from the row so the window
    ''' starts with the delegation, FN code and completion state already set.
    ''' </summary>
    Private Sub dtModifyAction_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtModifyAction.Tick
        Try
            KillMyTimers(True)
            status = "Modify"
            Dim id As String
            id = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            If String.IsNullOrEmpty(id) Then
                Exit Try
            End If
            Dim diaryId As Integer = Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID"))
            ' The column keys must match the grid's field names exactly, including the spelling
            ' "COMPELETEORGENERATE". A key that does not match gives no value from the grid for
            ' that argument.
            Dim delegatedToFeCode As String = dxgDiary.GetFocusedRowCellValue("DelegatedFE")
            Dim fnCode As String = dxgDiary.GetFocusedRowCellValue("FNCODE")
            Dim completedOrGenerated As String = dxgDiary.GetFocusedRowCellValue("COMPELETEORGENERATE")
            Dim fAddAction As New DiaryActionWindow(status, Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID")), _
                                             StatusUpdateType.Action, 0, delegatedToFeCode, fnCode, "", completedOrGenerated, "", "", "", False) With {
                .Owner = Window.GetWindow(Me)
            }
            Dim addData As New TaskAddActionData()
            If oTasksAddActionResult Is Nothing Then
                oTasksAddActionResult = New TaskAddActionResult()
            End If
            addData.FromAction = "TasksMainModifyAction"
            addData.OriginalActionID = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            addData.oTaskAddActionResult = oTasksAddActionResult
            fAddAction.oTasksAddActionData = addData
            fAddAction.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtAlarmAction_Tick"
    ''' <summary>
    ''' Sets an alarm on the focused action, but only when its DStatus cell is 0. Any other value
    ''' shows the TakeAlarm message instead of opening the dialog.
    ''' </summary>
    Private Sub dtAlarmAction_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtAlarmAction.Tick
        Try
            KillMyTimers(True)
            If dxgDiary.GetCellValue(dxgTaskView.FocusedRowHandle, "DStatus") <> 0 Then
                Dim lButtonLabels As New List(Of String) From {KHSkin.GetResourceString("OkButton", New String() {})}
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TakeAlarm"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Information, lButtonLabels, Nothing, 1)
            Else
                Dim oAF As New RMSetAlarmDialog(dxgDiary.GetFocusedRowCellValue("ACTIONID"), "Action") With {
                    .Owner = Window.GetWindow(Me)
                }
                ' ShowDialog is modal, so the handler waits here until the alarm dialog closes.
                oAF.ShowDialog()
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtAlarmCase_Tick"
    ''' <summary>
    ''' Opens the alarm dialog in "Case" mode for the focused row's ACTIONID. This handler has
    ''' neither a status check nor an empty-ID check.
    ''' </summary>
    Private Sub dtAlarmCase_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtAlarmCase.Tick
        Try
            KillMyTimers(True)
            Dim oAF As New RMSetAlarmDialog(dxgDiary.GetFocusedRowCellValue("ACTIONID"), "Case") With {
                .Owner = Window.GetWindow(Me)
            }
            oAF.ShowDialog()
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtOutlook_Tick"
    ''' <summary>
    ''' Builds an Outlook task from the focused action. It loads the diary details, gets an Outlook
    ''' instance through COM by attaching, binding or creating it, fills in a new item and shows it
    ''' to the user. Every call on oApp and oItem is late-bound, so member names are resolved only
    ''' at run time.
    ''' </summary>
    Private Sub dtOutlook_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtOutlook.Tick
        Try
            KillMyTimers(True)
            Dim selectedId As String = dxgDiary.GetFocusedRowCellValue("ACTIONID")
            If String.IsNullOrEmpty(selectedId) Then
                Exit Try
            End If
            Dim lActionId As Integer = Convert.ToInt64(dxgDiary.GetFocusedRowCellValue("ACTIONID"))
            Dim oParamArray(0) As System.Data.OleDb.OleDbParameter
            oParamArray(0) = New System.Data.OleDb.OleDbParameter("@ACTIONID", lActionId)
            ' The query takes @ACTIONID as its only parameter. When no rows come back, the handler
            ' does nothing and shows no message.
            Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetDairyInfoForOutLookTask"), oParamArray)
            If oDt IsNot Nothing AndAlso oDt.Rows.Count > 0 Then
                Dim oApp As Object = Nothing
                Try
                    ' Tries three routes in turn: attach to a running instance, then GetObject,
                    ' then CreateObject. Each route is tried only if the one before it threw, and
                    ' failures are swallowed.
                    oApp = System.Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                Catch oExc As Exception
                    If oApp Is Nothing Then
                        Try
                            oApp = GetObject("", "Outlook.Application")
                        Catch oExc2 As Exception
                            Try
                                oApp = CreateObject("Outlook.Application", "")
                            Catch oExc3 As Exception

                            End Try
                        End Try
                    End If
                End Try
                ' If every COM route failed, starts the Outlook executable directly and then polls
                ' for an instance.
                If oApp Is Nothing Then
                    Try
                        System.Diagnostics.Process.Start("OUTLOOK.EXE")
                        ' Polls every half second while Outlook starts, until one of the three
                        ' calls yields an instance or 30 seconds have passed.
                        Dim nWait As Integer = 60
                        Do Until oApp IsNot Nothing OrElse nWait = 0
                            System.Threading.Thread.Sleep(500)
                            nWait -= 1
                            Try
                                oApp = System.Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
                            Catch oExc As Exception
                                If oApp Is Nothing Then
                                    Try
                                        oApp = GetObject("", "Outlook.Application")
                                    Catch oExc2 As Exception
                                        Try
                                            oApp = CreateObject("Outlook.Application", "")
                                        Catch oExc3 As Exception

                                        End Try
                                    End Try
                                End If
                            End Try

                        Loop
                    Catch oExc As Exception
                        Exit Try
                    End Try
                    ' If polling timed out, or starting the process threw, the handler gives up
                    ' silently with nothing created.
                    If oApp Is Nothing Then Exit Try
                End If
                ' Create TaskItem object.
                Dim oItem As Object = oApp.CreateItem(3)
                ' Assign is called before any recipient or field is set; the values below are
                ' written into the item afterwards.
                oItem.Assign()
                ' Only row 0 of the query result is used. An empty ADDRESSTO gives the placeholder
                ' recipient "~" and makes the subject fall back to TEXT1. The body is CASECODE,
                ' Name, MatterDescription, an "EvlavelID" line and Text1, each on its own line.
                If String.IsNullOrEmpty(dxgDiary.GetFocusedRowCellValue("ACTIONID")) Then
                    Exit Try
                End If

                ' Add better handling of null emails for outlook task;
                '   - v3120
                oItem.Recipients.Add(IIf(oDt.Rows(0)("ADDRESSTO").ToString.Trim.Length > 0, oDt.Rows(0)("ADDRESSTO").ToString.Trim, "~"))

                ' Update to display the address in subject line if no detail;
                '   - v3104

                oItem.Subject = IIf(oDt.Rows(0)("ADDRESSTO").ToString.Trim.Length > 0, oDt.Rows(0)("ADDRESSTO").ToString, oDt.Rows(0)("TEXT1").ToString)

                ' Update to display the text1 in body;
                '   - v3105
                ' - and move details on own lines;
                '   - v3111
                oItem.Body = oDt.Rows(0)("CASECODE").ToString + System.Environment.NewLine + _
                    oDt.Rows(0)("Name").ToString + System.Environment.NewLine + _
                    oDt.Rows(0)("MatterDescription").ToString + System.Environment.NewLine + _
                    "EvlavelID : " + lActionId.ToString + System.Environment.NewLine + _
                    oDt.Rows(0)("Text1").ToString

                ' The date arrives as a string and is converted by the late-bound COM property, so
                ' its format must be one Outlook can parse.
                oItem.DueDate = oDt.Rows(0)("DUEDATE").ToString

                ' The reminder is set to fire at the due date itself, not ahead of it.
                oItem.ReminderTime = oItem.DueDate

                ' Add the priority;
                '   - v3113
                oItem.Importance = oDt.Rows(0)("PRIORITY").ToString

                ' Save comes before Display, so the task is stored even if the user then closes
                ' the window without saving.
                oItem.Save()
                oItem.Display()
            End If


        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtGenerateDoc_Tick"
    ''' <summary>
    ''' Generates documents for every selected row. It first reloads the task list with the current
    ''' filters, then runs Globals.GenerateDoc on each selected TaskItem, and finally reloads the
    ''' list once using the settings captured before the loop.
    ''' </summary>
    Private Sub dtGenerateDoc_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtGenerateDoc.Tick
        Try
            KillMyTimers(True)

            ' If the document generator is missing, the user is told through DocGenMissing and
            ' nothing else runs.
            If Not Globals.DocGenExists() Then
                Globals.DocGenMissing(OwnerWindow)
                Exit Try
            End If

            ' We need the selected row handles instead;
            '   - v3098

            Dim oInitialTasksMainLoadTasksSettings As TasksMainLoadTasksSettings = Nothing

            Dim sFeCode As String
            Dim sOrganisationId As String
            ' Personal view filters by the handler lookup and team view by the team lookup. Each
            ' branch passes the value the other leaves empty, and either branch stops here if
            ' SetTaskControls returns False.
            If Me.IsTeamView = False Then
                sFeCode = dxlookupHandler.EditValue.ToString
                If Not SetTaskControls(sFeCode, True, _
                                       TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, _
                                       dtToDate.DateTime, "", 0, 5000) Then
                    Exit Try
                End If
                ' The settings are captured right after SetTaskControls. This same object is later
                ' used to select rows and to reload the list in LoadTasks.
                oInitialTasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings()
            Else
                sOrganisationId = dxlookupTeam.EditValue.ToString
                If Not SetTaskControls("", False, _
                                       TasksMainLoadTasksSettings.TaskCurrentType, dtFromDate.DateTime, _
                                       dtToDate.DateTime, sOrganisationId, 0, 5000) Then
                    Exit Try
                End If
                oInitialTasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings()
            End If

            ' dxgDiary.GetSelectedRowHandles doesn't return correctly;
            '   - v2140

            If dxgDiary Is Nothing Then Exit Try
            If dxgDiary.SelectedItems Is Nothing Then Exit Try
            ' An empty selection ends the handler before any document work starts and skips the
            ' final reload.
            If dxgDiary.SelectedItems.Count < 1 Then Exit Try

            For Each rowHandle As Integer In dxgDiary.GetSelectedRowHandles
                Dim oFile As TaskItem = Nothing
                Try
                    ' Rows that are not TaskItem objects, or that throw while being read, leave
                    ' oFile as Nothing and are skipped.
                    oFile = TryCast(dxgDiary.GetRow(rowHandle), TaskItem)
                Catch ex As Exception

                End Try
                If oFile IsNot Nothing Then
                    ' Get the last track reference;
                    '   - v5179
                    Dim oParamArray(0) As System.Data.OleDb.OleDbParameter
                    oParamArray(0) = New System.Data.OleDb.OleDbParameter("@ActionID", oFile.ACTIONID)
                    ' The last track reference is read before GenerateDoc runs, and that value is
                    ' what Generate_OpenDoc receives.
                    Dim iActionCodeId As Integer = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetLastTrackReferenceNoForAction"), oParamArray, True)

                    If Globals.GenerateDoc(oFile.ACTIONID, CurrentUser.msCurrentHandler, Globals.oMainWindow) Then

                        ' Only rows whose generation succeeded are selected again and have their
                        ' delegation updated.
                        oInitialTasksMainLoadTasksSettings.SelectDiaryRow(rowHandle)

                        Updatedelegation(oFile.ACTIONID)

                        ' An extra check to see whether we respect the option to leave it open;
                        '   - v5179
                        If Not Globals.DotNetDocumentGeneratorActive AndAlso Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then
                            ' The document is opened only when the .NET generator is inactive and
                            ' the LeaveDocumentsOpenOnGenerate setting is False. The setting
                            ' defaults to False when it is absent.
                            Generate_OpenDoc(oFile.ACTIONID, iActionCodeId)
                        End If
                    End If
                End If
            Next
            ' The reload runs once after all rows are processed, even when some or all of the
            ' generations failed.
            LoadTasks(oInitialTasksMainLoadTasksSettings)

        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtPlayDication_Tick"
    ''' <summary>
    ''' Opens the focused action's dictation files. Each row of the query becomes an NSDocItem if
    ''' its file exists, and the files that pass are handed together to DocumentProcessor.
    ''' </summary>
    Private Sub dtPlayDication_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtPlayDication.Tick
        KillMyTimers(True)
        Try
            Dim oParamArray(0) As System.Data.OleDb.OleDbParameter
            oParamArray(0) = New System.Data.OleDb.OleDbParameter("@Actionid", dxgDiary.GetFocusedRowCellValue("ACTIONID"))
            Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetDictationFile"), oParamArray)
            ' No rows at all gives one message and an exit. Missing files are reported further
            ' down, one message for each row.
            If oDt.Rows.Count = 0 Then
                Dim lButtonLabels As New List(Of String) From {KHSkin.GetResourceString("OkButton", New String() {})}
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DictationFileFoundorNot"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, lButtonLabels, Nothing, 1)
                Exit Try
            End If
            Dim alDocs As New List(Of NSDocItem)()

            For iCount As Integer = 0 To oDt.Rows.Count - 1
                ' A file that is missing shows its own message, and the loop goes on. If every
                ' file is missing, alDocs stays empty and nothing opens.
                If NetworkSecurity.FileExists(CStr(oDt.Rows(iCount)("Filepath"))) Then
                    Dim oNSDoc As New NSDocItem()
                    oNSDoc.IMDocID = CStr(oDt.Rows(iCount)("IMDocID"))
                    oNSDoc.FilePath = CStr(oDt.Rows(iCount)("Filepath"))
                    oNSDoc.Type = CStr(oDt.Rows(iCount)("TYPE"))
                    oNSDoc.DocumentName = CStr(oDt.Rows(iCount)("DocumentName"))
                    ' A DBNull TrackReference makes CInt throw, which abandons the whole list;
                    ' the error is logged.
                    oNSDoc.TrackReference = CInt(oDt.Rows(iCount)("TrackReference"))
                    alDocs.Add(oNSDoc)
                Else
                    Dim lButtonLabels As New List(Of String) From {KHSkin.GetResourceString("OkButton", New String() {})}
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, lButtonLabels, Nothing, 1)
                End If
            Next
            If alDocs.Count > 0 Then
                ' The processor is created once and kept in moDocumentProcessor, so its owner
                ' window and temp folder are set only on the first use.
                If moDocumentProcessor Is Nothing Then
                    moDocumentProcessor = New DocumentProcessor()
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                    moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                End If
                ' The matter code and document list are replaced on every call, so each run opens
                ' only the files found this time.
                moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.Documents = alDocs
                moDocumentProcessor.DocumentOpen()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "dtPrintDoc_Tick"
    ''' <summary>
    ''' Prints every attachment of the focused action whose file exists. Image files go through a
    ''' PrintDocument that draws them in GraphicPrint. All other files are passed to the shell's
    ''' "print" verb, and the handler waits for that process.
    ''' </summary>
    Private Sub dtPrintDoc_Tick(sender As Object, e As EventArgs) Handles dtPrintDoc.Tick
        Try
            KillMyTimers(True)
            BusyOrNot.SetBusy()

            ' When the document is to be printed;
            If dxgDiary.GetFocusedRowCellValue("ACTIONID") IsNot Nothing Then
                Dim oParamArray(0) As System.Data.OleDb.OleDbParameter
                ' The parameter uses the view's FocusedRowHandle, while the Nothing check above
                ' uses GetFocusedRowCellValue. Both read ACTIONID from the focused row.
                oParamArray(0) = New System.Data.OleDb.OleDbParameter("@ACTIONID", dxgDiary.GetCellValue(dxgDiary.View.FocusedRowHandle, "ACTIONID"))

                Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oParamArray)
                If oDt IsNot Nothing Then
                    If oDt.Rows.Count > 0 Then
                        For Each oDr As DataRow In oDt.Rows
                            ' Rows whose file does not exist are skipped without a message.
                            If KHNetworkSecurity.NetworkSecurity.FileExists(oDr("FILEPATH")) Then


                                ' Must be set before Print is called, because GraphicPrint reads
                                ' this field while PrintPage is being raised.
                                Me._PrintFilePath = oDr("FILEPATH").ToString().Trim()
                                Dim printDocument1 As PrintDocument = New PrintDocument()
                                ' Takes the text after the last backslash as the file name. For
                                ' example, "C:\Docs\scan.Jpg" gives sFile "scan.Jpg", and a path
                                ' with no backslash is used as it is.
                                Dim iDotPos As Integer = _PrintFilePath.LastIndexOf("\")
                                Dim sFile As String
                                If (iDotPos > -1) Then
                                    sFile = _PrintFilePath.Substring(iDotPos + 1)
                                Else
                                    sFile = _PrintFilePath
                                End If

                                ' Takes the text after the last dot and upper-cases it, so
                                ' "scan.Jpg" gives "JPG". A name with no dot, such as "report",
                                ' gives "" and falls to Case Else.
                                iDotPos = sFile.LastIndexOf(".")
                                Dim sExt As Object
                                If (iDotPos > -1) Then
                                    sExt = sFile.Substring(iDotPos + 1).ToUpper()
                                Else
                                    sExt = ""
                                End If
                                ' The match ignores case because of ToUpper. Any extension not in
                                ' the image list is printed through the shell.
                                Select Case sExt
                                    Case "JPG", "JPEG", "GIF", "PNG", "BMP", "ICO"
                                        AddHandler printDocument1.PrintPage, AddressOf Me.GraphicPrint
                                        ' Print raises PrintPage before it returns, so
                                        ' _PrintFilePath still holds this row's path when
                                        ' GraphicPrint runs.
                                        printDocument1.Print()
                                    Case Else

                                        Me._PrintFilePath = oDr("FILEPATH").ToString().Trim()
                                        Dim p As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
                                        Dim Proc As System.Diagnostics.Process = Nothing
                                        BusyOrNot.SetBusy()

                                        Try
                                            ' UseShellExecute must be True for Verb to apply. The
                                            ' file type's registered print command does the
                                            ' printing.
                                            p.UseShellExecute = True
                                            p.Verb = "print"
                                            p.WindowStyle = ProcessWindowStyle.Hidden
                                            p.FileName = _PrintFilePath
                                            Proc = Process.Start(p)
                                            ' Blocks this loop until the print process exits, so
                                            ' shell prints run one after another, in row order.
                                            WaitForProcessToExit.DoWaitForProcessToExit(Proc, Window.GetWindow(Me))
                                        Catch ex As Exception
                                            ' Assume the process is running;
                                            If Proc IsNot Nothing Then
                                                Try
                                                    Proc.Close()
                                                Catch ex2 As Exception

                                                End Try
                                                Try
                                                    Proc.Dispose()
                                                Catch ex2 As Exception

                                                End Try
                                                Proc = Nothing
                                            End If
                                            ' Raise a message because we cannot open this doc;
                                            Dim lButtonLabels As New List(Of String) From {KHSkin.GetResourceString("OkButton", New String() {})}
                                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotPrintAttachment"), ResCode.GetResourceString("CannotPrintAttachmentHeader"), MessageDialog.IconType.Information, lButtonLabels, Nothing, 1)
                                        End Try
                                        ' Releases the Process handle after the wait, or after the
                                        ' catch above has already done so and set Proc to Nothing.
                                        ' Errors while closing or disposing are swallowed.
                                        If Proc IsNot Nothing Then
                                            Try
                                                Proc.Close()
                                            Catch ex As Exception

                                            End Try
                                            Try
                                                Proc.Dispose()
                                            Catch ex As Exception

                                            End Try
                                            Proc = Nothing
                                        End If
                                        p = Nothing
                                End Select

                            End If
                        Next

                    End If

                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' PrintPage handler for image attachments. It loads the file named by _PrintFilePath and
    ''' prints it on a single page.
    ''' </summary>
    Private Sub GraphicPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Using oImage As System.Drawing.Image = System.Drawing.Image.FromFile(_PrintFilePath)
            ' DrawImage with a rectangle scales the image to the page's visible clip bounds. The
            ' printed shape follows that rectangle, not the image's own width-to-height ratio.
            e.Graphics.DrawImage(oImage, e.Graphics.VisibleClipBounds)
        End Using
        ' Ends the job after this page; every image prints on exactly one page.
        e.HasMorePages = False
    End Sub
#End Region

End Class
