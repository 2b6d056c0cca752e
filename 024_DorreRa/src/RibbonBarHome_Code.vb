' Code-behind for a ribbon control: its handlers either act on the main window's center area or
' open popups and dialogs. Several handlers search oMainWindow.MainCenterForm.gCenterPage.Children
' for known page types and act only on the ones that are currently visible. Options, brief
' commands, appointments and printing are routed by that check. Popups keep shared state: opening
' one records its owner window and resets its "have been over" flag. The print-label flow is
' driven by Windows Forms timers, with moWhichPopup and msWhatLabel carrying the choice between
' the click and the timer tick.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

    ''' <summary>
    ''' Binds the index list before opening the popup, so the popup shows current indices when it
    ''' first renders. It then records the owner window and clears the hover flag, so each opening
    ''' starts in a not-yet-hovered state.
    ''' </summary>
    Private Sub DTSearchSelectIndices(sender As Object, e As RoutedEventArgs)

        lvIndices.ItemsSource = EvlavelDTSearchIndices
        poSearchSelect.IsOpen = True
        m_oPopupSearchSelectOwner = Window.GetWindow(Me)
        mbHaveBeenOverPopupSearchSelect = False

    End Sub

    Private Sub DTSearchMaintainIndices(sender As Object, e As RoutedEventArgs)
        ' Owner is set so the dialog stays centred over, and modal to, the window that hosts this
        ' ribbon.
        Dim oPopup As New MaintainDTSearchIndicesWindow With {.Owner = Window.GetWindow(Me)}

        oPopup.ShowDialog()
        ' ShowDialog blocks until the dialog closes, so Dispose runs only after the user is
        ' finished with it.
        oPopup.Dispose()
    End Sub

    Private Sub DTSearchRebuild(sender As Object, e As RoutedEventArgs)
        ' Button order matters: the Delete text is first, and the code below treats a result of 1
        ' as that first button.
        Dim aoButtons As New List(Of String)
        aoButtons.Add(ResCode.GetResourceString("IndexRebuildDelete"))
        aoButtons.Add(ResCode.GetResourceString("IndexRebuildCancel"))

        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("IndexRebuild"), ResCode.GetResourceString("IndexRebuildHeader"), MessageDialog.IconType.Question, aoButtons, Nothing, 2)

        ' Any result other than the first button leaves without touching the index.
        If Not iButton = 1 Then
            Exit Sub
        End If

        ' Runs the "RebuildIndex" command by name; no result is checked and the user gets no
        ' confirmation afterwards.
        ExecuteNonQueryStayConnected("RebuildIndex")
    End Sub

    ''' <summary>
    ''' Two overloads share one toggle, so the popup can be wired both to a routed click and to a
    ''' mouse-button event.
    ''' </summary>
    Private Sub ShowNewItemPopup(sender As Object, e As RoutedEventArgs)
        ShowNewItemPopup()
    End Sub

    Private Sub ShowNewItemPopup(sender As Object, e As Input.MouseButtonEventArgs)
        ShowNewItemPopup()
    End Sub

    ''' <summary>
    ''' Toggles the popup. The owner window and the hover flag are reset only on opening; closing
    ''' leaves them as they were.
    ''' </summary>
    Private Sub ShowNewItemPopup()
        If poNewItem.IsOpen Then
            poNewItem.IsOpen = False
        Else
            poNewItem.IsOpen = True
            m_oPopupNewItemOwner = Window.GetWindow(Me)
            mbHaveBeenOverPopupNewItem = False
        End If
    End Sub

    ''' <summary>
    ''' Same overload pair as the new-item popup, here for the AML popup.
    ''' </summary>
    Private Sub ShowNewAMLPopup(sender As Object, e As RoutedEventArgs)
        ShowNewAMLPopup()
    End Sub

    Private Sub ShowNewAMLPopup(sender As Object, e As Input.MouseButtonEventArgs)
        ShowNewAMLPopup()
    End Sub

    ''' <summary>
    ''' Toggles the AML popup; owner and hover flag are reset only when it opens.
    ''' </summary>
    Private Sub ShowNewAMLPopup()
        If poNewAML.IsOpen Then
            poNewAML.IsOpen = False
        Else
            poNewAML.IsOpen = True
            m_oPopupNewAMLOwner = Window.GetWindow(Me)
            mbHaveBeenOverPopupNewAML = False
        End If
    End Sub

    Private Sub OtherCaseDetailsOption(options As String)
        Try

            Dim gOtherCase As OtherCaseDetailsPage = Nothing
            Dim gClientDetails As KnowYourClientTab = Nothing

            For Each child As Object In oMainWindow.MainCenterForm.gCenterPage.Children
                ' Keeps the first child of each type found; later children of the same type are
                ' ignored.
                If gOtherCase Is Nothing Then gOtherCase = TryCast(child, OtherCaseDetailsPage)
                If gClientDetails Is Nothing Then gClientDetails = TryCast(child, KnowYourClientTab)
            Next child

            ' A page that exists but is hidden is left alone.
            If gOtherCase IsNot Nothing AndAlso gOtherCase.Visibility = Windows.Visibility.Visible Then

                Select Case UCase(options)
                    Case "ADD"
                        ' Add goes straight to the page with no confirmation prompt.
                        gOtherCase.OtherCaseAdd()
                    Case "DELETE"
                        ' check whether there is anything to Delete
                        If gOtherCase.gvOtherCaseDetails.VisibleRowCount = 0 Then
                            ' Exit Sub leaves the whole method, so an empty grid here also skips
                            ' the client-tab block below.
                            Exit Sub
                        End If

                        Dim aoButtons As New List(Of String)
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                        ' The header resource is formatted with Globals.CaseLabel. A result of 1
                        ' means the first button, Yes.
                        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseDelete"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, aoButtons, Nothing, 1)

                        If iButton = 1 Then
                            ' Dim oParams(1) creates two elements, indices 0 and 1. Keep the case
                            ' code first and the function second, in step with the statement text.
                            Dim oParams(1) As OleDb.OleDbParameter
                            oParams(0) = New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode)
                            oParams(1) = New OleDb.OleDbParameter("@Function", options)
                            ' Delete and Clear both run "OtherCaseDetailsDeleteAll"; they differ
                            ' only in the prompt text and the @Function value passed.
                            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsDeleteAll"), oParams, True)
                            ' The grid is reloaded so it reflects what the statement removed.
                            gOtherCase.PageLoadData()
                        End If
                    Case "CLEAR"
                        ' check whether there is anything to clear
                        If gOtherCase.gvOtherCaseDetails.VisibleRowCount = 0 Then
                            Exit Sub
                        End If

                        Dim aoButtons As New List(Of String)
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseClear"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, aoButtons, Nothing, 1)

                        If iButton = 1 Then
                            Dim oParams(1) As OleDb.OleDbParameter
                            oParams(0) = New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode)
                            oParams(1) = New OleDb.OleDbParameter("@Function", options)
                            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsDeleteAll"), oParams, True)
                            gOtherCase.PageLoadData()
                        End If
                    ' Unlike Delete and Clear, Import has no empty-grid check, so it is offered
                    ' even when no rows are shown.
                    Case "IMPORT"
                        Dim aoButtons As New List(Of String)
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseImport"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, aoButtons, Nothing, 1)

                        If iButton = 1 Then
                            ' Dim oParams(0) creates a single element, holding the matter code.
                            Dim oParams(0) As OleDb.OleDbParameter
                            oParams(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
                            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ImportCaseUDF"), oParams, True)
                            gOtherCase.PageLoadData()
                        End If
                End Select
            End If

            ' The client tab keys its statements by ClientCode instead of MatterCode, so its
            ' changes apply at client level.
            If gClientDetails IsNot Nothing AndAlso gClientDetails.Visibility = Windows.Visibility.Visible Then

                Select Case UCase(options)
                    Case "ADD"
                        gClientDetails.OtherCaseAdd()
                    Case "DELETE"
                        ' check whether there is anything to Delete
                        If gClientDetails.gvOtherCaseDetails.VisibleRowCount = 0 Then
                            Exit Sub
                        End If

                        Dim aoButtons As New List(Of String)
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseDelete"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, aoButtons, Nothing, 1)

                        ' Uses an early exit on anything but the first button. The effect is the
                        ' same as the If iButton = 1 form used in the other branches.
                        If Not iButton = 1 Then
                            Exit Sub
                        End If

                        Dim oParams(1) As OleDb.OleDbParameter
                        oParams(0) = New OleDb.OleDbParameter("@ClientCode", oMainWindow.moCurrentMatter.ClientCode)
                        oParams(1) = New OleDb.OleDbParameter("@Function", options)
                        ' Uses the client-level statement "ClientOtherDetailsDeleteAll" and then
                        ' reloads the tab's grid.
                        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientOtherDetailsDeleteAll"), oParams, True)
                        gClientDetails.PageLoadData()
                    Case "CLEAR"
                        ' check whether there is anything to Clear
                        If gClientDetails.gvOtherCaseDetails.VisibleRowCount = 0 Then
                            Exit Sub
                        End If

                        Dim aoButtons As New List(Of String)
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        aoButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                        Dim iButton As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseClear"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, aoButtons, Nothing, 1)

                        ' Only Yes runs the clear; the reload follows the statement so the grid
                        ' matches the database.
                        If iButton = 1 Then
                            Dim oParams(1) As OleDb.OleDbParameter
                            oParams(0) = New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.ClientCode)
                            oParams(1) = New OleDb.OleDbParameter("@Function", options)
                            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientOtherDetailsDeleteAll"), oParams, True)
                            gClientDetails.PageLoadData()
                        End If
                    Case "IMPORT"

                End Select
            End If
        Catch ex As Exception
            ' If the database call throws, PageLoadData is never reached, so the grid keeps
            ' showing its previous rows.
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub dpOtherCaseDetails_ClearAll_Click(sender As Object, e As RoutedEventArgs) Handles dpOtherCaseDetails_ClearAll.Click
        OtherCaseDetailsOption("CLEAR")
    End Sub

    Private Sub dpOtherCaseDetails_DeleteAll_Click(sender As Object, e As RoutedEventArgs) Handles dpOtherCaseDetails_DeleteAll.Click
        OtherCaseDetailsOption("DELETE")
    End Sub

    Private Sub dpOtherCaseDetails_Import_Click(sender As Object, e As RoutedEventArgs) Handles dpOtherCaseDetails_Import.Click
        OtherCaseDetailsOption("IMPORT")
    End Sub

    ''' <summary>
    ''' Forwards a command name to the brief page's ProcessPage; the brief-maintenance buttons below
    ''' follow the same pattern.
    ''' </summary>
    Private Sub dpDocumentManager_BriefMaintenanceReorder_Click(sender As Object, e As RoutedEventArgs) Handles dpDocumentManager_BriefMaintenanceReorder.Click
        oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove.ProcessPage("ReorderBrief")
    End Sub

    Private Sub dpDocumentManager_BriefMaintenanceProperties_Click(sender As Object, e As RoutedEventArgs) Handles dpDocumentManager_BriefMaintenanceProperties.Click
        oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove.ProcessPage("BriefProperties")

    End Sub

    Private Sub dpDocumentManager_BriefMaintenanceVerifyDocuments_Click(sender As Object, e As RoutedEventArgs) Handles dpDocumentManager_BriefMaintenanceVerifyDocuments.Click
        oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove.ProcessPage("VerifyDocuments")
    End Sub

    ''' <summary>
    ''' Flow of the brief-selection handler. If NewBrief is already set when the dialog is built, it
    ''' goes straight to a new brief without showing the dialog. After the dialog closes, the order
    ''' of checks is Cancelled, then NewBrief, then BriefOpen, then Regenerate. The last two open
    ''' the selected brief with OpenBrief(False, …) or OpenBrief(True, …). Every path disposes the
    ''' dialog.
    ''' </summary>
    Private Sub dpDocumentManager_BriefMaintenanceSelectBrief_Click(sender As Object, e As RoutedEventArgs) Handles dpDocumentManager_BriefMaintenanceSelectBrief.Click
        Dim oBriefOptions As New BriefSelectionDialog
        Dim nSelectedBrief As BriefInfo

        If oBriefOptions.NewBrief Then
            oBriefOptions.Dispose()
            oBriefOptions = Nothing
            Dim page As CaseDocumentsPage = Nothing
            ' The page is fetched first; the ribbon is then switched to the CaseDocuments view on
            ' the Home tab and made visible. NewBrief is called only if a page came back.
            With oMainWindow
                page = .MainCenterForm.GetCaseDocumentsPage()
                .MainRibbonBar.grbHome.SetView("CaseDocuments")
                .MainRibbonBar.SetCurrentTab("Home")
                .MainRibbonBar.Visibility = Windows.Visibility.Visible
                If Not page Is Nothing Then page.NewBrief()
            End With
        Else
            oBriefOptions.Owner = Window.GetWindow(Me)
            ' The dialog is shown modally, so its result flags are final once ShowDialog returns.
            oBriefOptions.ShowDialog()

            If oBriefOptions.Cancelled Then
                oBriefOptions.Dispose()
                oBriefOptions = Nothing
            Else
                If oBriefOptions.NewBrief Then
                    oBriefOptions.Dispose()
                    oBriefOptions = Nothing
                    Dim page As CaseDocumentsPage = Nothing
                    With oMainWindow
                        page = .MainCenterForm.GetCaseDocumentsPage()
                        .MainRibbonBar.grbHome.SetView("CaseDocuments")
                        .MainRibbonBar.SetCurrentTab("Home")
                        .MainRibbonBar.Visibility = Windows.Visibility.Visible
                        If Not page Is Nothing Then page.NewBrief()
                    End With
                Else
                    ' SelectedBrief is read before any Dispose, because the dialog is released
                    ' before the brief is opened.
                    nSelectedBrief = oBriefOptions.SelectedBrief

                    If oBriefOptions.BriefOpen Then
                        oBriefOptions.Dispose()
                        oBriefOptions = Nothing
                        Dim page As CaseDocumentsPage = Nothing
                        With oMainWindow
                            page = .MainCenterForm.GetCaseDocumentsPage()
                            .MainRibbonBar.grbHome.SetView("CaseDocuments")
                            .MainRibbonBar.SetCurrentTab("Home")
                            .MainRibbonBar.Visibility = Windows.Visibility.Visible
                            ' Passing False opens the existing brief as is; the Regenerate branch
                            ' below passes True for the same brief.
                            If Not page Is Nothing Then page.OpenBrief(False, nSelectedBrief)
                        End With
                    Else
                        If oBriefOptions.Regenerate Then
                            oBriefOptions.Dispose()
                            oBriefOptions = Nothing
                            Dim page As CaseDocumentsPage = Nothing
                            With oMainWindow
                                page = .MainCenterForm.GetCaseDocumentsPage()
                                .MainRibbonBar.grbHome.SetView("CaseDocuments")
                                .MainRibbonBar.SetCurrentTab("Home")
                                .MainRibbonBar.Visibility = Windows.Visibility.Visible
                                If Not page Is Nothing Then page.OpenBrief(True, nSelectedBrief)
                            End With
                        Else
                            ' Closed without cancelling and with no action chosen: the dialog is
                            ' just released.
                            oBriefOptions.Dispose()
                            oBriefOptions = Nothing
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same ribbon and page sequence as the new-brief branches above, without asking through the
    ''' selection dialog.
    ''' </summary>
    Private Sub dpDocumentManager_BriefMaintenanceNewBrief_Click(sender As Object, e As RoutedEventArgs) Handles dpDocumentManager_BriefMaintenanceNewBrief.Click
        Dim page As CaseDocumentsPage = Nothing
        With oMainWindow
            page = .MainCenterForm.GetCaseDocumentsPage()
            .MainRibbonBar.grbHome.SetView("CaseDocuments")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            If Not page Is Nothing Then page.NewBrief()
        End With
    End Sub

    ''' <summary>
    ''' Adds an appointment in context. A visible case diary takes priority, then a visible
    ''' calendar; otherwise it falls back to ActionAddSub. Each loop keeps the first child of its
    ''' type. The window opens modelessly with Show, so this handler returns immediately.
    ''' </summary>
    Private Sub dpActions_Appointment_Click(sender As Object, e As RoutedEventArgs) Handles dpActions_Appointment.Click

        Dim oMyDayPage As TasksMain = Nothing
        Dim oCaseDiaryPage As CaseDiaryPage = Nothing
        Dim oTasksCalender As TasksCalenderView = Nothing

        For Each child As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oMyDayPage Is Nothing Then oMyDayPage = TryCast(child, TasksMain)
        Next child

        For Each child As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oCaseDiaryPage Is Nothing Then oCaseDiaryPage = TryCast(child, CaseDiaryPage)
        Next child

        For Each child As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oTasksCalender Is Nothing Then oTasksCalender = TryCast(child, TasksCalenderView)
        Next child

        Dim bCaseTabFound As Boolean = False
        Dim bCalendarTabFound As Boolean = False

        If Not oCaseDiaryPage Is Nothing Then
            If oCaseDiaryPage.Visibility = Windows.Visibility.Visible Then
                bCaseTabFound = True
            End If
        End If

        If Not oTasksCalender Is Nothing Then
            If oTasksCalender.Visibility = Windows.Visibility.Visible Then
                bCalendarTabFound = True
            End If
        End If

        If bCaseTabFound Then
            Dim sFunction As String = "ADD"
            ' "ADD" with an action ID of 0 and empty strings sets the window up to create a new
            ' appointment rather than edit one.
            Dim oTaskWindow As New DiaryActionWindow(sFunction, 0, StatusUpdateType.Appointment, 0, "", "", "", "", "", "", "", False) With {.Owner = Window.GetWindow(Me)}

            ' The result holder is created on the page only when missing, so an existing one is
            ' reused across appointments.
            If oCaseDiaryPage.oTasksAddActionResult Is Nothing Then
                oCaseDiaryPage.oTasksAddActionResult = New TaskAddActionResult
            End If

            Dim oTasksAddActionData As New TaskAddActionData
            ' FromAction records which screen started the add; OriginalActionID is 0 because no
            ' earlier action exists.
            oTasksAddActionData.FromAction = "CaseDiaryNewAppointment"
            oTasksAddActionData.OriginalActionID = 0
            oTasksAddActionData.oTaskAddActionResult = oCaseDiaryPage.oTasksAddActionResult

            oTaskWindow.oTasksAddActionData = oTasksAddActionData
            ' Only the case-diary path gives the window the diary's items source; the calendar
            ' path does not set it.
            oTaskWindow.oCaseDiaryItemSource = oCaseDiaryPage.moDiaryItemsSource
            oTaskWindow.Show()
        ElseIf bCalendarTabFound Then
            Dim sFunction As String = "ADD"
            Dim oTaskWindow As New DiaryActionWindow(sFunction, 0, StatusUpdateType.Appointment, 0, "", "", "", "", "", "", "", False) With {.Owner = Window.GetWindow(Me)}

            If oTasksCalender.oTasksAddActionResult Is Nothing Then
                oTasksCalender.oTasksAddActionResult = New TaskAddActionResult
            End If

            Dim oTasksAddActionData As New TaskAddActionData
            oTasksAddActionData.FromAction = "TasksCalendarNewAppointment"
            oTasksAddActionData.OriginalActionID = 0
            oTasksAddActionData.oTaskAddActionResult = oTasksCalender.oTasksAddActionResult

            oTaskWindow.oTasksAddActionData = oTasksAddActionData
            oTaskWindow.Show()
        Else
            ' Neither page is visible, so the general add-action path handles the appointment.
            ActionAddSub(StatusUpdateType.Appointment)
        End If
    End Sub


    ''' <summary>
    ''' Prints for whichever known page is visible. Each page type is checked on its own, so more
    ''' than one report could run in one call. Report filters are "Name;Value" pairs joined by
    ''' semicolons. For example, a fee earner of ABC gives "mHandler;ABC", and the reserve ledger
    ''' gives "Matter;&lt;matter&gt;;ClientCode;&lt;client&gt;".
    ''' </summary>
    Private Sub PrintPage()

        Try

            Dim oMyDayPage As MyDayBookPage = Nothing
            Dim oStrongRoomPage As StrongRoomFileManager = Nothing
            Dim oCaseDocumentsPage As CaseDocumentsPage = Nothing
            Dim oMyOverviewLinkPage As MyOverviewLink = Nothing
            Dim oReserveLedgerPage As ReserveLedgerPage = Nothing
            Dim oPrintLedgerPage As PrintLedgerPage = Nothing

            For Each child As Object In oMainWindow.MainCenterForm.gCenterPage.Children
                If oMyDayPage Is Nothing Then oMyDayPage = TryCast(child, MyDayBookPage)
                If oStrongRoomPage Is Nothing Then oStrongRoomPage = TryCast(child, StrongRoomFileManager)
                If oCaseDocumentsPage Is Nothing Then oCaseDocumentsPage = TryCast(child, CaseDocumentsPage)
                If oMyOverviewLinkPage Is Nothing Then oMyOverviewLinkPage = TryCast(child, MyOverviewLink)
                If oReserveLedgerPage Is Nothing Then oReserveLedgerPage = TryCast(child, ReserveLedgerPage)
                If oPrintLedgerPage Is Nothing Then oPrintLedgerPage = TryCast(child, PrintLedgerPage)
            Next child

            If Not oMyDayPage Is Nothing Then
                If oMyDayPage.Visibility = Windows.Visibility.Visible Then
                    ' The day book report runs only once a fee earner is selected in the lookup.
                    If Not oMyDayPage.lkFeeEarner.EditValue Is Nothing Then
                        Dim bCanViewAll As Boolean = False
                        ' View-all is granted if any one holds: supervisor visibility, or either
                        ' of the two permissions. Because Or is used, all three are always
                        ' evaluated.
                        If KHSkins.KHSkin.IsSupervisor = Windows.Visibility.Visible Or CanChangeOtherHandlerDaybook = True Or CanMaintainOtherHandlerTimeEntries = True Then
                            bCanViewAll = True
                        End If
                        RunReport(Window.GetWindow(Me), "Time Day Book", "mHandler;" + oMyDayPage.lkFeeEarner.EditValue, False, bCanViewAll)
                    End If
                End If
            End If

            If Not oStrongRoomPage Is Nothing Then
                If oStrongRoomPage.Visibility = Windows.Visibility.Visible Then
                    ' In FileManager mode the report is filtered to the current matter; otherwise
                    ' an empty filter is passed.
                    If oStrongRoomPage._AccessType = "FileManager" Then
                        RunReport(Window.GetWindow(Me), "Strong Room Report", "MatterCode;" + oMainWindow.moCurrentMatter.MatterCode, False, True)
                    Else
                        RunReport(Window.GetWindow(Me), "Strong Room Report", "", False, True)
                    End If
                End If
            End If

            If Not oMyOverviewLinkPage Is Nothing Then
                If oMyOverviewLinkPage.Visibility = Windows.Visibility.Visible Then
                    RunReport(Window.GetWindow(Me), "My Overview Report", "Handler;" + CurrentUser.msCurrentHandler, False, True)
                End If
            End If

            If Not oReserveLedgerPage Is Nothing Then
                If oReserveLedgerPage.Visibility = Windows.Visibility.Visible Then
                    RunReport(Window.GetWindow(Me), "Reserve Ledger", "Matter;" + oMainWindow.moCurrentMatter.MatterCode + ";ClientCode;" + oMainWindow.moCurrentMatter.ClientCode, False, True)
                End If
            End If

            If Not oCaseDocumentsPage Is Nothing Then
                If oCaseDocumentsPage.Visibility = Windows.Visibility.Visible Then
                    ' Case documents print through the page itself rather than through RunReport.
                    oCaseDocumentsPage.printDocument()
                End If
            End If

            If Not oPrintLedgerPage Is Nothing Then
                If oPrintLedgerPage.Visibility = Windows.Visibility.Visible Then
                    RunReport(Window.GetWindow(Me), "Document Reproduction Ledger", "Matter;" + oMainWindow.moCurrentMatter.MatterCode, False, True)
                End If
            End If

        Catch Ex As Exception
            Application.LogHandledError(Ex)
        End Try

    End Sub

    Private Sub DocumentAssist()
        StartDocAssist()
    End Sub

    ''' <summary>
    ''' Opened modelessly with Show, so the user can keep working in the owner window while setting
    ''' up.
    ''' </summary>
    Private Sub CaseActionFlowSetUp()
        Dim oActionFlowSetup As New CaseWorkflowSetupDialog

        oActionFlowSetup.Owner = Window.GetWindow(Me)
        oActionFlowSetup.Show()

    End Sub

    ''' <summary>
    ''' Toggles the matter-label panel, hiding the client panel when showing it, so at most one of
    ''' the two is visible. e.Handled stops the click from bubbling further.
    ''' </summary>
    Private Sub ShowpoPrintCaseMatter(sender As Object, e As Input.MouseButtonEventArgs)
        If poPrintCaseMatter.Visibility = Windows.Visibility.Visible Then
            poPrintCaseMatter.Visibility = Windows.Visibility.Collapsed
        Else
            poPrintCaseClient.Visibility = Windows.Visibility.Collapsed
            poPrintCaseMatter.Visibility = Windows.Visibility.Visible
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Mirror of the matter toggle: showing the client panel hides the matter panel first.
    ''' </summary>
    Private Sub ShowpoPrintCaseClient(sender As Object, e As Input.MouseButtonEventArgs)
        If poPrintCaseClient.Visibility = Windows.Visibility.Visible Then
            poPrintCaseClient.Visibility = Windows.Visibility.Collapsed
        Else
            poPrintCaseMatter.Visibility = Windows.Visibility.Collapsed
            poPrintCaseClient.Visibility = Windows.Visibility.Visible
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The timer is disabled and then set to Nothing. Because the field is handled with Handles,
    ''' this detaches the tick, so the handler fires once per timer instance.
    ''' </summary>
    Private Sub dtShowPopup_Tick(sender As Object, e As System.EventArgs) Handles dtShowPopup.Tick
        dtShowPopup.Enabled = False
        dtShowPopup = Nothing

        ' Opens poPrintCase with the panel chosen by moWhichPopup; any other value leaves the
        ' popup closed.
        If moWhichPopup = WhichPopup.Matterlabel Then
            poPrintCase.IsOpen = True
            poPrintCaseMatter.Visibility = Windows.Visibility.Visible
        ElseIf moWhichPopup = WhichPopup.Clientlabel Then
            poPrintCase.IsOpen = True
            poPrintCaseClient.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Stores which label was chosen in msWhatLabel, then starts a new 100 ms Windows Forms timer.
    ''' Each click replaces the timer held in dtProcessLabelButton.
    ''' </summary>
    Private Sub btnMatterLabel1Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "MatterLabel1"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub
    ''' <summary>
    ''' Same as the first matter label, with "MatterLabel2".
    ''' </summary>
    Private Sub btnMatterLabel2Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "MatterLabel2"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub
    ''' <summary>
    ''' Same pattern, with "MatterLabel3".
    ''' </summary>
    Private Sub btnMatterLabel3Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "MatterLabel3"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub
    ''' <summary>
    ''' Same pattern for client labels, starting with "ClientLabel1".
    ''' </summary>
    Private Sub btnClientLabel1Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "ClientLabel1"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub
    ''' <summary>
    ''' Same pattern, with "ClientLabel2".
    ''' </summary>
    Private Sub btnClientLabel2Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "ClientLabel2"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub
    ''' <summary>
    ''' Same pattern, with "ClientLabel3".
    ''' </summary>
    Private Sub btnClientLabel3Click(sender As Object, e As Input.MouseButtonEventArgs)
        msWhatLabel = "ClientLabel3"
        dtProcessLabelButton = New System.Windows.Forms.Timer()
        dtProcessLabelButton.Interval = 100
        dtProcessLabelButton.Start()
    End Sub

End Class
