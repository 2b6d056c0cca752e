' Runs the home ribbon's document and dictation actions for the current matter. These send the
' matter code to a dictation program over DDE, generate documents for the selected task, diary or
' calendar entry, open scan-capture windows, play stored dictation files, refresh the top bar and
' start a timer. Most actions find the visible page by scanning
' oMainWindow.MainCenterForm.gCenterPage.Children by type, act on that page's selection, then
' reload or reselect so its grid shows the result. Scan-capture windows are either created per
' call or shared through goScanCaptureMain, and their close event calls ScanCaptureWindow_Closed,
' which unhooks, disposes and refreshes the visible page.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports KHCommonControls
Imports TelleVia
Imports KHNetworkSecurity
Imports LanneVan
Imports KHSkins
Imports KHWPFMatSearch
Imports ScanCapture
Imports System.Globalization
Imports System.Windows.Threading

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar


    ''' <summary>
    ''' Connects to the DDE service "KeyDictation" on topic "Dictation" and sends the current matter
    ''' code as an execute command. If the connection fails, the client is disposed and the method
    ''' returns silently, so no diary reload happens in that case.
    ''' </summary>
    Public Sub AddDictation()
        Dim DdeClientCall As NDde.Client.DdeClient = Nothing
        Try
            DdeClientCall = New NDde.Client.DdeClient("KeyDictation", "Dictation")
            DdeClientCall.Connect
        Catch
            If DdeClientCall IsNot Nothing Then
                DdeClientCall.Dispose
            End If

            DdeClientCall = Nothing
            Exit Sub
        End Try

        If DdeClientCall IsNot Nothing Then
            ' TryExecute waits up to 5000 ms and its result is not checked, so a refused or
            ' timed-out command still goes on to the disconnect and the reload.
            DdeClientCall.TryExecute(oMainWindow.moCurrentMatter.MatterCode, 5000)
        End If

        ' Disconnect and Dispose each have their own Try, so a failure in one still lets the other
        ' run and the diary refresh below still happens.
        Try
            DdeClientCall.Disconnect
        Catch
        End Try

        Try
            DdeClientCall.Dispose
        Catch
        End Try

        Dim casediarypag As CaseDiaryPage = Nothing
        ' Only the first CaseDiaryPage among the children is kept; any later ones are ignored.
        For Each curchild In oMainWindow.MainCenterForm.gCenterPage.Children
            If casediarypag Is Nothing Then
                casediarypag = TryCast(curchild, CaseDiaryPage)
            End If
        Next

        Try
            ' The visibility enum values are compared as numbers, and the diary reloads only while
            ' it is the page on show.
            If casediarypag IsNot Nothing AndAlso CDbl(casediarypag.Visibility) = CDbl(Visibility.Visible) Then
                casediarypag.ReloadPage
            End If
        Catch ex As Exception
        End Try

        DdeClientCall = Nothing
    End Sub

    ''' <summary>
    ''' Generates documents for the selection on whichever page is visible. At most one of the
    ''' Tasks, Case Diary or Calendar branches runs, and each normal return stamps
    ''' dGenerateOrLaunchFinished with the current time.
    ''' </summary>
    Sub GenerateDocuments()

        ' Open scan-capture windows are closed and pending UI messages are pumped before the busy
        ' state is set.
        CloseScanCaptures()
        FWDoEvents()
        BusyOrNot.SetBusy()

        Dim oItem As Object
        Dim oTasks As TasksMain = Nothing
        Dim oDiary As CaseDiaryPage = Nothing
        Dim oCalendarView As TasksCalenderView = Nothing

        ' Three separate passes each keep the first child of their type, so duplicates of a page
        ' type are ignored.
        For Each oItem In oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasks Is Nothing Then
                oTasks = TryCast(oItem, TasksMain)
            End If
        Next

        For Each oItem In oMainWindow.MainCenterForm.gCenterPage.Children
            If oDiary Is Nothing Then
                oDiary = TryCast(oItem, CaseDiaryPage)
            End If
        Next

        For Each oItem In oMainWindow.MainCenterForm.gCenterPage.Children
            If oCalendarView Is Nothing Then
                oCalendarView = TryCast(oItem, TasksCalenderView)
            End If
        Next

        ' When more than one page is visible, Tasks wins over Case Diary, which wins over
        ' Calendar, because of the ElseIf order below.
        Dim bTasks As Boolean = False, bDiary As Boolean = False, bCalendar As Boolean = False
        If oTasks IsNot Nothing AndAlso oTasks.Visibility = Visibility.Visible Then
            bTasks = True
        End If
        If oDiary IsNot Nothing AndAlso oDiary.Visibility = Visibility.Visible Then
            bDiary = True
        End If
        If oCalendarView IsNot Nothing AndAlso oCalendarView.Visibility = Visibility.Visible Then
            bCalendar = True
        End If

        Dim sSelectedActionID As String, iReturnToAction As Integer

        If bTasks Then
            '================================================TASKS=============================================
            If DocGenExists() Then
                ' An empty grid or a grid with no selection returns without generating anything,
                ' but still records the finish time.
                If oTasks.dxgDiary.VisibleRowCount = 0 Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If
                If oTasks.dxgDiary.SelectedItem Is Nothing Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If

                ' Each selected row is handled in turn. A row of type "U" is refused with a
                ' message when the user cannot maintain undertakings, and the remaining rows still
                ' go ahead.
                For Each rowHandle As Integer In oTasks.dxgDiary.GetSelectedRowHandles
                    sSelectedActionID = CStr(oTasks.dxgDiary.GetCellValue(rowHandle, "ACTIONID"))

                    If oTasks.dxgDiary.GetCellValue(rowHandle, "ACTIONTYPE") = "U" And
                        Not CanMaintainUndertakings = True Then
                        Dim oMessageButtons As New List(Of String)
                        oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), ResCode.GetResourceString("CaseDiary", {CaseLabel}), MessageDialog.IconType.Information, oMessageButtons, , 1)
                    Else
                        Dim oParam As OleDbParameter() = {New OleDbParameter("@ActionID", Convert.ToInt64(oTasks.dxgDiary.GetCellValue(rowHandle, "ACTIONID")))}
                        ' The track reference is read before GenerateDoc runs, and that earlier
                        ' value is what Generate_OpenDoc receives afterwards.
                        Dim iTrackReference As Integer = moKHD.ExecuteScalar(GetSQLStatement("GetLastTrackReferenceNoForAction"), oParam, True)

                        If GenerateDoc(CInt(sSelectedActionID), CurrentUser.msCurrentHandler, oMainWindow) = True Then
                            oTasks.Updatedelegation(CInt(sSelectedActionID))
                            ' The generated document is opened only when the .NET generator is
                            ' inactive and the LeaveDocumentsOpenOnGenerate setting is False,
                            ' which is its default.
                            If Not DotNetDocumentGeneratorActive Then
                                If Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then
                                    oTasks.Generate_OpenDoc(Convert.ToInt64(oTasks.dxgDiary.GetCellValue(rowHandle, "ACTIONID")), iTrackReference)
                                End If
                            End If
                            ' Holds the last action that generated successfully. For example, if
                            ' rows 101 and 102 are selected and 102 is refused, the page returns
                            ' to 101. If none succeed, the value stays 0.
                            iReturnToAction = Convert.ToInt64(sSelectedActionID)
                        End If
                    End If
                Next


                ' The reload and reselect happen once, after the whole selection has been
                ' processed.
                oTasks.ReloadPage
                oTasks.SelectDiaryItem(iReturnToAction)
            Else
                ' Without a document generator, the user is told it is missing and nothing is
                ' generated.
                DocGenMissing(Me.m_oME)
                dGenerateOrLaunchFinished = Date.Now
                Exit Sub
            End If

        ElseIf bDiary Then
            ''================================================CASE DIARY========================================

            If DocGenExists() Then
                If oDiary.grdDiary58.VisibleRowCount = 0 Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If

                If oDiary.grdDiary58.SelectedItem Is Nothing Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If

                Dim icount As Integer = oDiary.dxgAttachments.VisibleRowCount
                Dim iActionId As Integer = 0
                Dim sActionType As String = String.Empty
                ' Each selected row overwrites iActionId, sActionType and
                ' moCurrentAction.ActionID, so only the last selected row is used. For example,
                ' with rows for actions 7 and 9 selected, only action 9 is generated.
                For Each rowHandle As Integer In oDiary.grdDiary58.GetSelectedRowHandles
                    iActionId = CInt(oDiary.grdDiary58.GetCellValue(rowHandle, "ACTIONID"))
                    sActionType = CStr(oDiary.grdDiary58.GetCellValue(rowHandle, "ACTIONTYPE"))
                    oMainWindow.moCurrentAction.ActionID = CStr(iActionId)
                Next

                ' An action ID of 0 counts as no record. The message only shows when the grid also
                ' has no selected item; otherwise nothing is generated.
                If iActionId = 0 Then
                    If oDiary.grdDiary58.SelectedItem Is Nothing Then
                        Dim oMessageButtons As New List(Of String)
                        oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordFound"), CaseLabel + " Diary", MessageDialog.IconType.Exclamation, oMessageButtons, , 1)
                        dGenerateOrLaunchFinished = Date.Now
                        Exit Sub
                    End If
                ElseIf sActionType = "U" And CanMaintainUndertakings = False Then
                    'check that the user is allowed to create this document
                    Dim oMessageButtons As New List(Of String)
                    oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), ResCode.GetResourceString("CaseDiary", {CaseLabel}), MessageDialog.IconType.Information, oMessageButtons, , 1)
                Else
                    Dim selItem As CaseDiaryItem = TryCast(oDiary.grdDiary58.SelectedItem, CaseDiaryItem)

                    If GenerateDoc(iActionId, CurrentUser.msCurrentHandler, Window.GetWindow(Me)) = True Then
                        oDiary.Updatedelegation(iActionId)

                        ' The whole page is reloaded when the selected item is not a CaseDiaryItem
                        ' or DoNotReloadGrids is False. Otherwise only that item reloads itself
                        ' and is reselected, which leaves the rest of the grid untouched.
                        If selItem Is Nothing Or Not DoNotReloadGrids Then
                            ' The grid layout is stored before the reload, and the generated
                            ' action is reselected afterwards.
                            oDiary.StoreCasediaryLayout
                            oDiary.ReloadPage
                            oDiary.SelectDiaryItem(iActionId)
                        Else
                            selItem.Reload
                            oDiary.SelectDiaryItem(selItem.ACTIONID)
                        End If
                        If Not DotNetDocumentGeneratorActive Then
                            If Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then
                                ' The attachment grid is rebound for the generated action under
                                ' the same generator and setting conditions that the Tasks branch
                                ' uses for opening the document.
                                oDiary.DoDiaryAttachmentGridBindAfterLoad(iActionId)
                            End If
                        End If

                    End If
                End If
            Else
                DocGenMissing(Me.m_oME)
                dGenerateOrLaunchFinished = Date.Now
                Exit Sub
            End If

        ElseIf bCalendar Then
            'generate/launch for calendarview
            If DocGenExists() Then

                ' Only the first selected appointment is used. An empty selection, or an
                ' appointment whose Id is 0, ends the method without generating anything.
                If oCalendarView.scTasks.SelectedAppointments.Count = 0 Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If
                If oCalendarView.scTasks.SelectedAppointments(0).Id = 0 Then
                    dGenerateOrLaunchFinished = Date.Now
                    Exit Sub
                End If
                Dim sActionID As String = CStr(oCalendarView.scTasks.SelectedAppointments(0).Id)
                ' Location holds pipe-separated fields, and the third field (index 2) is the
                ' action type. For example, "x|y|U" yields "U", which needs undertaking rights. A
                ' Location with fewer than three fields throws here.
                If oCalendarView.scTasks.SelectedAppointments(0).Location.Split("|"c)(2) = "U" And CanMaintainUndertakings = False Then
                    Dim oMessageButtons As New List(Of String)
                    oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NotAuthorisedToMaintainUndertakings"), "Calendar View", MessageDialog.IconType.Information, oMessageButtons, , 1)
                Else

                    Dim oParam As OleDbParameter() = {New OleDbParameter("@ActionID", sActionID)}
                    Dim iTrackReference As Integer = moKHD.ExecuteScalar(GetSQLStatement("GetLastTrackReferenceNoForAction"), oParam, True)

                    If GenerateDoc(CInt(sActionID), CurrentUser.msCurrentHandler, oMainWindow) = True Then
                        oCalendarView.Updatedelegation(CInt(sActionID))
                        If Not DotNetDocumentGeneratorActive Then
                            If Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then
                                oCalendarView.Generate_OpenDoc(Convert.ToInt64(sActionID), iTrackReference)
                            End If
                        End If
                    End If

                End If
            Else
                DocGenMissing(Me.m_oME)
                dGenerateOrLaunchFinished = Date.Now
                Exit Sub
            End If

        End If
        dGenerateOrLaunchFinished = Date.Now
    End Sub

    ''' <summary>
    ''' Handles the close event of a scan-capture window. It unhooks itself from the window that
    ''' raised the event in multi-window mode, or from the shared window otherwise, then disposes
    ''' the window and refreshes the page on show.
    ''' </summary>
    Public Shared Sub ScanCaptureWindow_Closed(oMe As ScanCapture.MainWindow)
        Try
            If AllowMultipleCaptureWindows = True Then
                RemoveHandler oMe.RaiseOnScanCaptureWindowCloseEvent, AddressOf ScanCaptureWindow_Closed
            Else
                RemoveHandler goScanCaptureMain.RaiseOnScanCaptureWindowCloseEvent, AddressOf ScanCaptureWindow_Closed
            End If
        Catch
        End Try
        ' goScanCaptureMain is cleared in both modes. In single-window mode this makes the next
        ' CaptureDocuments call build a new window instead of reusing the disposed one.
        Try : oMe.Dispose : Catch : End Try
        Try : goScanCaptureMain = Nothing : Catch : End Try
        FWDoEvents()
        BusyOrNot.SetBusy()

        With oMainWindow
            Dim oItem As Object
            Dim oTasksMain As TasksMain = Nothing
            Dim oCaseDiaryPage As CaseDiaryPage = Nothing
            Dim oCaseDocumentsPage As CaseDocumentsPage = Nothing

            ' A single pass keeps the first child of each of the three page types.
            For Each oItem In .MainCenterForm.gCenterPage.Children
                If oTasksMain Is Nothing Then
                    oTasksMain = TryCast(oItem, TasksMain)
                End If

                If oCaseDiaryPage Is Nothing Then
                    oCaseDiaryPage = TryCast(oItem, CaseDiaryPage)
                End If

                If oCaseDocumentsPage Is Nothing Then
                    oCaseDocumentsPage = TryCast(oItem, CaseDocumentsPage)
                End If
            Next

            Dim bTasksMainLoaded As Boolean = False
            Dim bCaseDiaryLoaded As Boolean = False
            Dim bCaseDocumentsLoaded As Boolean = False

            If oTasksMain IsNot Nothing AndAlso oTasksMain.Visibility = Visibility.Visible Then
                bTasksMainLoaded = True
            End If

            If oCaseDiaryPage IsNot Nothing AndAlso oCaseDiaryPage.Visibility = Visibility.Visible Then
                bCaseDiaryLoaded = True
            End If

            If oCaseDocumentsPage IsNot Nothing AndAlso oCaseDocumentsPage.Visibility = Visibility.Visible Then
                bCaseDocumentsLoaded = True
            End If

            ' Only one page is reloaded, with Tasks first, then Case Diary, then Case Documents.
            ' If none is visible, nothing reloads.
            If bTasksMainLoaded = True Then
                oTasksMain.ReloadPage
            ElseIf bCaseDiaryLoaded = True Then
                oCaseDiaryPage.ReloadPage
            ElseIf bCaseDocumentsLoaded = True Then
                oCaseDocumentsPage.ReloadPage
            End If
        End With
    End Sub

    ''' <summary>
    ''' Opens scan capture for the current matter. In multi-window mode every call creates a new
    ''' window owned by this control's window. In single-window mode the shared window is created
    ''' once and then switched to the current matter on later calls.
    ''' </summary>
    Sub CaptureDocuments()
        FWDoEvents()

        If AllowMultipleCaptureWindows Then
            Dim oScanCaptureWindow As New ScanCapture.MainWindow(oMainWindow.moCurrentMatter.MatterCode)
            AddHandler oScanCaptureWindow.RaiseOnScanCaptureWindowCloseEvent, AddressOf ScanCaptureWindow_Closed
            oScanCaptureWindow.Owner = Window.GetWindow(Me)
            oScanCaptureWindow.Show
        Else

            If goScanCaptureMain Is Nothing Then
                goScanCaptureMain = New ScanCapture.MainWindow(oMainWindow.moCurrentMatter.MatterCode)
                AddHandler goScanCaptureMain.RaiseOnScanCaptureWindowCloseEvent, AddressOf ScanCaptureWindow_Closed
                goScanCaptureMain.Owner = Window.GetWindow(Me)
            Else
                goScanCaptureMain.ChangeMatter(oMainWindow.moCurrentMatter.MatterCode)
            End If

            ' A minimised shared window is restored and a hidden one is shown. Each step is
            ' guarded separately so that one failing does not stop the other.
            Try
                If goScanCaptureMain.WindowState = WindowState.Minimized Then
                    goScanCaptureMain.WindowState = WindowState.Normal
                End If
            Catch
            End Try
            Try
                If goScanCaptureMain.Visibility <> Visibility.Visible Then
                    goScanCaptureMain.Show
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the dictation files recorded for the focused case-diary row.
    ''' </summary>
    Sub PlayDictation()
        Try
            Dim casediarypag As CaseDiaryPage = Nothing
            For Each curchild In oMainWindow.MainCenterForm.gCenterPage.Children
                If casediarypag Is Nothing Then
                    casediarypag = TryCast(curchild, CaseDiaryPage)
                End If
            Next

            ' If no CaseDiaryPage exists, casediarypag is Nothing here. The resulting
            ' NullReferenceException is caught and ignored, so the method does nothing.
            If CDbl(casediarypag.Visibility) = CDbl(Visibility.Visible) Then
                Dim oParams(0) As OleDbParameter
                ' The focused row's ACTIONID is used, not the grid's selection.
                oParams(0) = New OleDb.OleDbParameter("@Actionid", casediarypag.grdDiary58.GetFocusedRowCellValue("ACTIONID"))
                Dim returntbl As DataTable
                returntbl = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("TaskGetDictationFile"), oParams)
                ' When no dictation rows are found, the user gets a message and nothing is opened.
                If returntbl.Rows.Count = 0 Then
                    Dim oMessageButtons As New List(Of String)
                    oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DictationFileFoundorNot"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Question, oMessageButtons, , 1)
                    Exit Sub
                End If
                Dim oArr As New List(Of NSDocItem)
                ' Each row whose Filepath exists becomes an NSDocItem. Each missing file raises
                ' its own message, and the files that were found are still opened.
                For temp As Integer = 0 To returntbl.Rows.Count - 1
                    Dim bfilepresent As Boolean = NetworkSecurity.FileExists(CStr(returntbl.Rows(temp)("Filepath")))
                    If bfilepresent = True Then
                        Dim docitem As NSDocItem = New NSDocItem
                        docitem.IMDocID = CStr(returntbl.Rows(temp)("IMDocID"))
                        docitem.FilePath = CStr(returntbl.Rows(temp)("Filepath"))
                        docitem.Type = CStr(returntbl.Rows(temp)("TYPE"))
                        docitem.DocumentName = CStr(returntbl.Rows(temp)("DocumentName"))
                        docitem.TrackReference = CInt(returntbl.Rows(temp)("TrackReference"))
                        oArr.Add(docitem)
                    Else
                        Dim oMessageButtons As New List(Of String)
                        oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oMessageButtons, , 1)
                    End If
                Next
                If oArr.Count > 0 Then
                    ' The DocumentProcessor is created once, with its owner window and temp
                    ' folder. Later calls reuse it and only replace the matter code and the
                    ' document list before opening.
                    If moDocumentProcessor Is Nothing Then
                        moDocumentProcessor = New DocumentProcessor
                        moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
                    End If
                    moDocumentProcessor.MatterCode = oMainWindow.moCurrentMatter.MatterCode
                    moDocumentProcessor.Documents = oArr
                    moDocumentProcessor.DocumentOpen()
                End If
            End If
        Catch ex As NullReferenceException
        Catch ex As Exception
            ' Any exception other than a null reference is shown to the user as an error message.
            Dim oMessageButtons As New List(Of String)
            oMessageButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oMessageButtons, , 1)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the current matter's code, client name, description, phone number and fee-earner
    ''' details into the top bar. It then switches the bottom menu to ClientCaseMain and rebinds the
    ''' top bar.
    ''' </summary>
    Public Sub NewAction()
        FWDoEvents()
        BusyOrNot.SetBusy()

        With oMainWindow
            .ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = .moCurrentMatter.MatterCode
            .ctrTopBar.ctrTopBarClientCase.lblClientName.Text = .moCurrentMatter.ClientName
            .ctrTopBar.ctrTopBarClientCase.lblMatterDescription.Text = .moCurrentMatter.TopBarMatterDescription
            .ctrTopBar.ctrTopBarClientCase.lblPhoneNo.Text = .moCurrentMatter.ClientTelNo
            .ctrTopBar.ctrTopBarClientCase.lblPhoneNo.ToolTip = .moCurrentMatter.ClientTelNoTooltip
            .ctrTopBar.ctrTopBarClientCase.lblFe.Text = .moCurrentMatter.FeeEarner
            .ctrTopBar.ctrTopBarClientCase.lblFe.ToolTip = .moCurrentMatter.FeeEarnerName
            oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
            TopBarBinding()
        End With
    End Sub

    ''' <summary>
    ''' PopupLoaded is captured before ShowTimerPopup, so the daybook grid reload runs only when the
    ''' popup was not already loaded before this call. A timer for the current matter is then added.
    ''' </summary>
    Public Sub StartTimer()
        Dim bPopupLoaded As Boolean = NewTimerPopup.PopupLoaded
        NewTimerPopup.ShowTimerPopup(Nothing)
        If Not bPopupLoaded Then
            NewTimerPopup.ReloadDaybookGrid(False)
        End If
        NewTimerPopup.AddTimer(oMainWindow.moCurrentMatter.MatterCode, False)
    End Sub

End Class
