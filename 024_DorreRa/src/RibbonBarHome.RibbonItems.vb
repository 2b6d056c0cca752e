' Routes the Home ribbon's commands to whichever centre page is showing, and shows only the ribbon
' groups that suit that page. SetView picks the groups from a view name. ClickRibbonBarItem stores
' the clicked item's name in msName and starts a 100 ms timer, and the timer's tick dispatches on
' that name. Most commands reach their page through VisiblePage, which finds a page of a given
' type in the main window's centre grid only while it is visible. The popups keep their owner
' window in WithEvents fields, together with "have been over" flags, so that they close when the
' pointer leaves them for the window or the window moves or resizes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

#Region "Ribbon Bar Items"

    ''' <summary>
    ''' Shows the groups of the Home tab that act on the page of the view named, as the bottom
    ''' menu, the side menus and the centre pages name it; every other group is hidden.
    ''' </summary>
    Public Sub SetView(sName As String)
        ' Every Border child of the group panel is collapsed first, so an unknown view name leaves
        ' no group showing; children that are not Borders are left as they are.
        For Each oChild As Object In dpRBHome.Children
            Dim oGroup As Border = TryCast(oChild, Border)
            If oGroup IsNot Nothing Then oGroup.Visibility = Visibility.Collapsed
        Next

        ' Starts empty so that a name matching no case shows nothing in the loop below; sName must
        ' not be Nothing, because IndexOf is called on it.
        Dim aoGroups As Border() = {}
        ' Select Case True takes the first case whose condition is True, so order matters: a name
        ' starting with "Tasks" never reaches a later case, and IndexOf(...) = 0 tests for a
        ' prefix, e.g. "TasksCalendar" matches the first case.
        Select Case True
            Case sName.IndexOf("Tasks") = 0
                aoGroups = {bdrActions, bdrPrint, bdrDocuments, bdrSetup, bdrTimeRecording, bdrDictation, bdrTaskCalendarView}
            ' A prefix test and an exact name share one case: "ClientCaseDiary" matches by prefix,
            ' and "CaseSummary" by equality.
            Case sName.IndexOf("ClientCase") = 0, sName = "CaseSummary"
                aoGroups = {bdrActions, bdrPrint, bdrDocuments, bdrSetup, bdrTimeRecording, bdrDictation}
            Case sName = "CaseDocumentsBrief"
                aoGroups = {bdrDocumentManagerBriefSections, bdrDocumentManagerBriefMove, bdrDocumentManagerBriefTemplates, bdrDocumentManagerBriefMaintenance, bdrDocumentManagerBriefStay, bdrDocumentManagerDocument, bdrDocumentManagerPreview}
            Case sName = "CaseDocuments"
                aoGroups = {bdrDocumentManagerDocument, bdrDocumentManagerBrief, bdrDocumentManagerPreview, bdrCompare, bdrDTSearch, bdrPrint}
            Case sName = "Undertakings"
                aoGroups = {bdrUndertakings, bdrPrint}
            Case sName = "MyOverview"
                aoGroups = {bdrResetPanels, bdrPrint}
            Case sName = "ClientCategory"
                aoGroups = {bdrClientCategory}
            Case sName = "KYC"
                aoGroups = {bdrClientCategory, bdrClientContacts, bdrMoneyLaundering, bdrPrint}
            Case sName = "ClientContacts"
                aoGroups = {bdrClientContacts}
            Case sName = "MoneyLaundering"
                aoGroups = {bdrMoneyLaundering}
            Case sName = "KYCOtherCase", sName = "OtherCase"
                aoGroups = {bdrOtherCaseDetails}
            Case sName = "CaseAssociates"
                aoGroups = {bdrAssociates}
            Case sName = "ACLedger"
                aoGroups = {bdrACLedger, bdrFNL, bdrTimeRecording, bdrPrint}
            Case sName = "TimeLedger"
                aoGroups = {bdrTimeLedger, bdrPrint}
            ' These ledgers only print from the ribbon; the debtors' ledger command in the tick
            ' handler relies on this case when it calls SetView("DebtLedger").
            Case sName = "DebtLedger", sName = "ReserveLedger", sName = "PrintLedger"
                aoGroups = {bdrPrint}
            Case sName = "SearchOpenStrongRoomItemEnquiry", sName = "ClientStrongRoomItemEnquiry"
                aoGroups = {bdrMaintainItems, bdrItemEnquiry, bdrItemHistory, bdrPrint}
            Case sName = "SearchOpenProfessionalAssociates"
                aoGroups = {bdrAssociate, bdrContact}
            Case sName = "SearchOpenBills"
                aoGroups = {bdrBills}
            Case sName = "SearchOpenCheques"
                aoGroups = {bdrCheques}
            ' Tested last, so any name caught by an earlier case never gets the time costing
            ' groups even if it also starts with "TimeCosting".
            Case sName.IndexOf("TimeCosting") = 0
                aoGroups = {bdrTimeCosting, bdrPrint}
        End Select

        ' Each Border listed for the view is made visible; a group listed twice is simply set
        ' twice.
        For Each oGroup As Border In aoGroups
            oGroup.Visibility = Visibility.Visible
        Next
    End Sub

    ''' <summary>
    ''' Every ribbon item without a handler of its own comes here. Its name is kept and the command
    ''' runs on the next tick of tmrClickedRibbonBarItem, once the click and any popup have closed.
    ''' </summary>
    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        ' Items that are not FrameworkElements have no Name to dispatch on, so they are ignored.
        Dim oItem As FrameworkElement = TryCast(sender, FrameworkElement)
        If oItem Is Nothing Then Exit Sub
        ' The Name is the dispatch key for the tick handler, so renaming an item in markup
        ' silently drops its command into the Case Else branch.
        msName = oItem.Name

        ' These popups are closed before the command runs, so a dialog the command opens is not
        ' left beside an open list.
        poNewItem.IsOpen = False
        poNewAML.IsOpen = False
        poPrintUndertakings.IsOpen = False
        poPrintTimeLedgers.IsOpen = False
        poPrintFirmUndertakings.IsOpen = False
        poPrintCase.IsOpen = False

        ' Created on first use; because the field is hooked by the Handles clause on the tick
        ' handler, assigning the new timer connects its Tick.
        If tmrClickedRibbonBarItem Is Nothing Then
            tmrClickedRibbonBarItem = New System.Windows.Forms.Timer With {.Interval = 100}
        End If
        ' Start on a timer that is already running does not restart it, so a second click within
        ' the 100 ms only replaces msName and the later item's command runs once.
        tmrClickedRibbonBarItem.Start()
    End Sub

    Private Sub tmrClickedRibbonBarItem_Tick(sender As Object, e As EventArgs) Handles tmrClickedRibbonBarItem.Tick
        ' Stopped first so each click dispatches one command, even if the command shows a modal
        ' dialog and messages keep pumping.
        tmrClickedRibbonBarItem.Stop()
        ' The main window is needed by VisiblePage and by most commands below, so nothing runs
        ' without it.
        If Globals.oMainWindow Is Nothing Then Exit Sub

        Select Case msName
            ' Actions
            Case "dpActions_NewAction"
                AddNewAction()
            Case "dpActions_NewNote"
                AddNewNote()
            Case "dpActions_PhoneMessage"
                AddPhoneMessage()
            Case "dpActions_Dictation"
                AddDictation()
            Case "dpActions_DraftInvoice", "dpTimeRecording_DraftInvoice"
                ' The two items of the actions and time recording groups share one command, keyed
                ' by both names in the same case.
                Globals.DraftBill(Window.GetWindow(Me), False)
            Case "dpActions_RequestCheque", "dpTimeRecording_RequestCheque"
                Dim sResult As String = String.Empty
                ' sResult is passed to receive any result of the system function; this case does
                ' not read it.
                Globals.DoSysFunction(Window.GetWindow(Me), "sys:requestnewcheque", sResult)
            Case "dpTimeRecording_PaymentReceipt"
                Dim oReceipt As New PaymentReceiptDialog With {.Owner = Window.GetWindow(Me)}
                oReceipt.ShowDialog()
            Case "dpConflictSearch_Search"
                Dim oConflictSearch As New ConflictSearchWindow With {.Owner = Window.GetWindow(Me)}
                ' Shown without waiting, unlike the receipt dialog above.
                oConflictSearch.Show()

            Case "dp_PrintLabel"
                ' The label list of the client on the know your client page, else of the matter.
                moWhichPopup = If(VisiblePage(Of KnowYourClientTab)() IsNot Nothing, WhichPopup.Clientlabel, WhichPopup.Matterlabel)
                ' A new one-shot timer is made on each click rather than reusing an earlier one.
                dtShowPopup = New System.Windows.Forms.Timer With {.Interval = 100}
                dtShowPopup.Start()
            Case "dpPrintCase_ActivityReport"
                CasePrintHelper.PrintCaseActivityReport(Window.GetWindow(Me))
            Case "dpPrintCase_SummaryReport"
                CasePrintHelper.PrintCaseSummary(Window.GetWindow(Me))
            Case "dpPrintTimeLedgers_Full", "dpPrintTimeLedgers_FullNoMoney", "dpPrintTimeLedgers_WIP", "dpPrintTimeLedgers_WIPNoMoney", "gPrintTimeLedgers_WIPActivity"
                ' Each print goes to the visible time ledger page; if that page is not showing,
                ' the item does nothing.
                Dim oTimeLedger As TimeLedgerPage = VisiblePage(Of TimeLedgerPage)()
                If oTimeLedger IsNot Nothing Then
                    Select Case msName
                        Case "dpPrintTimeLedgers_Full" : oTimeLedger.PrintFullLedger()
                        Case "dpPrintTimeLedgers_FullNoMoney" : oTimeLedger.PrintFullLedgerNoMoney()
                        Case "dpPrintTimeLedgers_WIP" : oTimeLedger.PrintWIPLedger()
                        Case "dpPrintTimeLedgers_WIPNoMoney" : oTimeLedger.PrintWIPLedgerNoMoney()
                        Case "gPrintTimeLedgers_WIPActivity" : oTimeLedger.PrintWIPActivity()
                    End Select
                End If

            ' Documents and set-up
            Case "dpDocuments_Capture"
                CaptureDocuments()
            Case "dpDocuments_Generate"
                GenerateDocuments()
            Case "dpDocuments_CompleteAction"
                CompleteAction()
            Case "gCase_CaseWorkFlowSetup"
                CaseActionFlowSetUp()
            Case "gCase_DocumentAssists"
                DocumentAssist()

            ' Time recording and the day book
            Case "dpTimeRecording_StartTimer"
                StartTimer()
            Case "dpTimeRecording_StartBlankTimer", "dpDaybook_StartBlankTimer"
                ' Read before ShowTimerPopup so the day book grid is reloaded only when the popup
                ' had not been loaded before this click; a popup already loaded keeps its grid.
                Dim bPopupLoaded As Boolean = NewTimerPopup.PopupLoaded
                NewTimerPopup.ShowTimerPopup(Nothing)
                If Not bPopupLoaded Then NewTimerPopup.ReloadDaybookGrid(False)
                ' The timer is added after the popup is shown and, on first use, after its grid is
                ' loaded.
                NewTimerPopup.AddTimer("", False)
            Case "dpTimeRecording_PostTime"
                PostTime(Me, "P")
            Case "dpDaybook_Add"
                Dim oDayBook As MyDayBookPage = VisiblePage(Of MyDayBookPage)()
                If oDayBook IsNot Nothing Then oDayBook.AddDaybook()
            Case "dpDaybook_Post"
                Dim oDayBook As MyDayBookPage = VisiblePage(Of MyDayBookPage)()
                If oDayBook IsNot Nothing Then oDayBook.PostDaybook(MyDayBookPage.UpdateRestrictions.SelectedOnly)

            ' Ledgers, bills and cheques
            Case "dpACLedger_AddComment", "dpCreateFNL"
                ' Both ledger page types are looked up, and each one found showing gets the call;
                ' when neither is visible the item does nothing.
                Dim oLedger As ACLedgerPage = VisiblePage(Of ACLedgerPage)()
                Dim oLedgerSAM4 As ACLedgerPageSAM4 = VisiblePage(Of ACLedgerPageSAM4)()
                If msName = "dpCreateFNL" Then
                    If oLedger IsNot Nothing Then oLedger.CreateFNL()
                    If oLedgerSAM4 IsNot Nothing Then oLedgerSAM4.CreateFNL()
                Else
                    If oLedger IsNot Nothing Then oLedger.AddComment()
                    If oLedgerSAM4 IsNot Nothing Then oLedgerSAM4.AddComment()
                End If
            Case "dpACLedger_SetClientReserve"
                ' The reserve dialog always opens for the current matter, whichever page is
                ' showing.
                Globals.ShowACLedgerDialog(Window.GetWindow(Me), Globals.oMainWindow.moCurrentMatter.MatterCode)
            Case "dpShowAccountLedgerFromCheques", "dpShowAccountLedgerFromBills"
                ' The lists span many matters: the ledger is the selected row's matter's.
                Dim oCheques As MyChequesPage = VisiblePage(Of MyChequesPage)()
                Dim oBills As MyBillsPage = VisiblePage(Of MyBillsPage)()
                Dim oBillsSAM4 As MyBillsPageSAM4 = VisiblePage(Of MyBillsPageSAM4)()
                ' The TypeOf test also fails when no row is selected (SelectedItem is Nothing), so
                ' no dialog opens without a selection.
                If oCheques IsNot Nothing AndAlso TypeOf oCheques.gCheques.SelectedItem Is ChequeListItem Then Globals.ShowACLedgerDialog(Window.GetWindow(Me), CType(oCheques.gCheques.SelectedItem, ChequeListItem).MatterCode)
                If oBills IsNot Nothing AndAlso TypeOf oBills.gBills.SelectedItem Is BillListItem Then Globals.ShowACLedgerDialog(Window.GetWindow(Me), CType(oBills.gBills.SelectedItem, BillListItem).Matter)
                If oBillsSAM4 IsNot Nothing AndAlso TypeOf oBillsSAM4.gBills.SelectedItem Is BillListItemSAM4 Then Globals.ShowACLedgerDialog(Window.GetWindow(Me), CType(oBillsSAM4.gBills.SelectedItem, BillListItemSAM4).Matter)
            Case "dpACLedger_DebtorsLedger"
                With Globals.oMainWindow
                    ' The order matters: the debtors' ledger page is loaded first, then the ribbon
                    ' is switched to its groups and to the Home tab and made visible, and only
                    ' then is the window's data context refreshed for the new page.
                    .MainCenterForm.GetDebtLedgerPage()
                    .MainRibbonBar.grbHome.SetView("DebtLedger")
                    .MainRibbonBar.SetCurrentTab("Home")
                    .MainRibbonBar.Visibility = Visibility.Visible
                    .RefreshDataContext()
                End With
            Case "dpACLedger_BillingGuide", "dpTimeLedger_BillingGuide"
                ' The current matter's billing guide, started as the ledgers start it.
                Try
                    ' The folder "WinDevPrograms" sits beside this assembly, with the assembly's
                    ' location first turned into a UNC path by Globals.GetUNCPath.
                    Dim sBillingGuide As String = IO.Path.Combine(IO.Path.GetDirectoryName(Globals.GetUNCPath(Reflection.Assembly.GetExecutingAssembly.Location)), "WinDevPrograms")
                    ' The local copy is brought up to date before the program in that folder is
                    ' started.
                    Globals.BringLocalSamUpToDate(sBillingGuide)
                    ' Process.Start may return Nothing, which the next line allows for; Using
                    ' disposes the Process handle once the wait ends.
                    Using oProcess As Process = Process.Start(New ProcessStartInfo(IO.Path.Combine(sBillingGuide, "BillingGuidePaid.exe"), "/MatterCode=" & Globals.oMainWindow.moCurrentMatter.MatterCode) With {.WindowStyle = ProcessWindowStyle.Normal})
                        If oProcess IsNot Nothing Then WaitForProcessToExit.DoWaitForProcessToExit(oProcess, Window.GetWindow(Me))
                    End Using
                Catch ex As Exception
                    ' Any failure in finding, updating, starting or waiting for the program is
                    ' logged and swallowed, so the ribbon stays usable.
                    Application.LogHandledError(ex)
                End Try
            Case "dpTimeLedger_WriteOff"
                Dim oWriteOff As New TimeWriteOffWindow With {.Owner = Window.GetWindow(Me)}
                ' ShowDialog blocks, so the ledger is reloaded only after the write-off window
                ' closes, whatever its result.
                oWriteOff.ShowDialog()
                Dim oTimeLedger As TimeLedgerPage = VisiblePage(Of TimeLedgerPage)()
                If oTimeLedger IsNot Nothing Then oTimeLedger.ReloadPage()
            Case "dpAddBill", "dpEditBill", "dpDeleteBill"
                ' Two bills page types are looked up and each visible one gets the command; with
                ' neither showing nothing happens.
                Dim oBills As MyBillsPage = VisiblePage(Of MyBillsPage)()
                Dim oBillsSAM4 As MyBillsPageSAM4 = VisiblePage(Of MyBillsPageSAM4)()
                Select Case msName
                    Case "dpAddBill"
                        If oBills IsNot Nothing Then oBills.AddBill()
                        If oBillsSAM4 IsNot Nothing Then oBillsSAM4.AddBill()
                    Case "dpEditBill"
                        If oBills IsNot Nothing Then oBills.EditBill()
                        If oBillsSAM4 IsNot Nothing Then oBillsSAM4.EditBill()
                    Case "dpDeleteBill"
                        If oBills IsNot Nothing Then oBills.DeleteBill()
                        If oBillsSAM4 IsNot Nothing Then oBillsSAM4.DeleteBill()
                End Select
            Case "dpAddCheque", "dpEditCheque", "dpDeleteCheque"
                Dim oCheques As MyChequesPage = VisiblePage(Of MyChequesPage)()
                If oCheques IsNot Nothing Then
                    Select Case msName
                        Case "dpAddCheque" : oCheques.AddCheque()
                        Case "dpEditCheque" : oCheques.EditCheque()
                        Case "dpDeleteCheque" : oCheques.DeleteCheque()
                    End Select
                End If

            ' Undertakings
            Case "dpUndertakings_Add", "dpUndertakings_Edit", "dpUndertakings_Delete", "dpUndertakings_Discharge"
                Dim oUndertakings As UndertakingsPage = VisiblePage(Of UndertakingsPage)()
                Dim oFirmUndertakings As FirmUndertakings = VisiblePage(Of FirmUndertakings)()
                Select Case msName
                    Case "dpUndertakings_Add"
                        If oUndertakings IsNot Nothing Then oUndertakings.AddUndertakings()
                        ' The firm undertakings page adds by raising its add menu item's Click
                        ' event, so whatever handles that menu item runs exactly as for a real
                        ' click.
                        If oFirmUndertakings IsNot Nothing Then oFirmUndertakings.bAddMenu.RaiseEvent(New RoutedEventArgs(MenuItem.ClickEvent))
                    Case "dpUndertakings_Edit"
                        If oUndertakings IsNot Nothing Then oUndertakings.EditUndertakings()
                        If oFirmUndertakings IsNot Nothing Then oFirmUndertakings.EditUndertakings()
                    Case "dpUndertakings_Delete"
                        If oUndertakings IsNot Nothing Then oUndertakings.DeleteUndertakings()
                        If oFirmUndertakings IsNot Nothing Then oFirmUndertakings.DeleteUndertakings()
                    Case "dpUndertakings_Discharge"
                        If oUndertakings IsNot Nothing Then oUndertakings.DischargeUndertakings()
                        If oFirmUndertakings IsNot Nothing Then oFirmUndertakings.DischargeUndertakings()
                End Select
            Case "dpPrintUndertakings_ByMatter", "gPrintUndertakings_ByClient"
                ' Printing by matter or by client works only on the matter undertakings page; the
                ' firm page is printed from its own popup list.
                Dim oUndertakings As UndertakingsPage = VisiblePage(Of UndertakingsPage)()
                If oUndertakings IsNot Nothing Then
                    If msName = "dpPrintUndertakings_ByMatter" Then
                        oUndertakings.PrintUndertakingsByMatter()
                    Else
                        oUndertakings.PrintUndertakingsByClient()
                    End If
                End If

            ' The case's associates
            Case "dpAssociates_Add", "dpAssociates_AddAssociates"
                ' The dialog is told the matter exists and gets the current matter's code; the
                ' associates page is reloaded after it closes, whether or not anything was added.
                Dim oAdd As New CaseAssociatesDialog(Globals.oMainWindow.moCurrentMatter.MatterCode, CaseAssociatesDialog.MatterStatus.MatterExists) With {.Owner = Window.GetWindow(Me)}
                oAdd.ShowDialog()
                Dim oCaseAssociates As CaseAssociatesPage = VisiblePage(Of CaseAssociatesPage)()
                If oCaseAssociates IsNot Nothing Then oCaseAssociates.ReloadPage()
            Case "dpAssociates_AddProfessional"
                ' The shared professional contacts table in CACommon is cleared before the window
                ' opens.
                CACommon.dtCaseAssociateContactsPro = Nothing
                Dim oProfessional As New CaseAssociateWindow(False) With {.Owner = Window.GetWindow(Me)}
                oProfessional.ShowDialog()

            ' The strong room's items
            Case "dpStrongroomFileAddNew", "dpStrongroomFileChange", "dpStrongroomFileView", "dpStrongroomFileDelete", "dpStrongroomHistory", "dpStrongroomDiary"
                Dim oStrongRoom As StrongRoomFileManager = VisiblePage(Of StrongRoomFileManager)()
                ' The strong room page receives the ribbon item's own name and chooses its action
                ' from it.
                If oStrongRoom IsNot Nothing Then oStrongRoom.ProcessPage(msName)

            ' Professional associates and the associates' import and export
            Case "dpAddAssociate", "dpEditAssociate", "dpDeleteAssociate", "dpImportAssociate", "dpExportAssociate"
                Dim oProfessionals As CaseAssociatesProfessionalPage = VisiblePage(Of CaseAssociatesProfessionalPage)()
                If oProfessionals IsNot Nothing Then
                    Select Case msName
                        Case "dpAddAssociate" : oProfessionals.AddCaseAssociate()
                        ' Edit opens the associate in maintenance mode.
                        Case "dpEditAssociate" : oProfessionals.OnEditCaseAssociate(CaseAssociatesProfessionalPage.CAPModes.MaintenanceMode)
                        Case "dpDeleteAssociate" : oProfessionals.DeleteProfessional()
                        Case "dpImportAssociate" : oProfessionals.AssociteImport()
                        Case "dpExportAssociate" : oProfessionals.AssociteExport()
                    End Select
                End If

            ' Know your client: new money-laundering checks, other details
            Case "dpPhotoID", "dpNonPhotoID"
                Dim oKYC As KnowYourClientTab = VisiblePage(Of KnowYourClientTab)()
                If oKYC IsNot Nothing Then
                    ' The action type ("K" for photo ID, "I" for non-photo ID) must be set on the
                    ' page before Add, which runs with whatever type is set.
                    oKYC._ActionType = If(msName = "dpPhotoID", "K", "I")
                    oKYC.Add()
                End If
            Case "dpOtherCaseDetails_Add"
                OtherCaseDetailsOption("ADD")

            ' The tasks calendar
            Case "dpCalanderView"
                ' The view type is stored in Globals before the Tasks entry is made active again,
                ' so anything reading it on activation sees the new value; each view's button is
                ' given the other view's name.
                Globals.CurrentTaskViewType = "CalendarView"
                SetCalendarViewButton("Tasks")
                Globals.oMainWindow.MainBottomMenu.SetActive("Tasks")
            Case "dpCalanderViewTasks"
                Globals.CurrentTaskViewType = "GridView"
                SetCalendarViewButton("Calendar")
                Globals.oMainWindow.MainBottomMenu.SetActive("Tasks")
            Case "dpDayView", "dpWeekView", "dpWorkWeekView", "dpMonthView", "dpTimelineView"
                Dim oCalendar As TasksCalenderView = VisiblePage(Of TasksCalenderView)()
                ' The view name is cut out of the item's name by dropping the two-letter prefix
                ' and the four-letter "View" suffix: "dpDayView" (9 chars) gives Substring(2, 3) =
                ' "Day", and "dpWorkWeekView" (14) gives Substring(2, 8) = "WorkWeek".
                If oCalendar IsNot Nothing Then oCalendar.ChangeCalenderViewType(msName.Substring(2, msName.Length - 6))

            ' The document manager and its briefs
            Case "dpDocuments_Capture2"
                Dim oDocuments As CaseDocumentsPage = VisiblePage(Of CaseDocumentsPage)()
                If oDocuments IsNot Nothing Then oDocuments.CaptureDocuments()
            Case "dpDocumentManager_EditBriefs"
                Dim oDocuments As CaseDocumentsPage = VisiblePage(Of CaseDocumentsPage)()
                If oDocuments IsNot Nothing Then oDocuments.SelectBrief()
            Case "dpDocumentManager_Properties", "dpDocumentManager_Classify", "dpDocumentManager_Email"
                Dim oBriefPage As CaseDocumentsBriefPage = VisiblePage(Of CaseDocumentsBriefPage)()
                ' The brief page gets the item name itself, while the documents page below is
                ' driven through its context menu; either page, or both, may act.
                If oBriefPage IsNot Nothing Then oBriefPage.ProcessPage(msName)
                ' The documents page's own Properties, Classify and Email items.
                Dim oDocuments As CaseDocumentsPage = VisiblePage(Of CaseDocumentsPage)()
                If oDocuments IsNot Nothing Then
                    ' The nested If picks the documents page's context menu item that matches the
                    ' ribbon item; any name other than Properties or Classify falls to Email.
                    Dim oMenuItem As MenuItem = If(msName = "dpDocumentManager_Properties", oDocuments.cmProperties, If(msName = "dpDocumentManager_Classify", oDocuments.cmClassify, oDocuments.cmEmail))
                    ' Raising Click runs the menu item's own handler, just as a right-click choice
                    ' on the page would.
                    oMenuItem.RaiseEvent(New RoutedEventArgs(MenuItem.ClickEvent))
                End If
            Case "dpCompareWithWord", "dpCompareWithWorkshare", "dpCompareWithLitera"
                Dim oDocuments As CaseDocumentsPage = VisiblePage(Of CaseDocumentsPage)()
                If oDocuments IsNot Nothing Then
                    Select Case msName
                        Case "dpCompareWithWord" : oDocuments.CompareWithWord()
                        Case "dpCompareWithWorkshare" : oDocuments.CompareWithWorkshare()
                        Case "dpCompareWithLitera" : oDocuments.CompareWithLitera()
                    End Select
                End If
            Case Else
                ' The brief builder's items carry the action that the brief page's ProcessPage runs.
                Dim sBriefAction As String = BriefAction(msName)
                ' An empty string from BriefAction means the item is not a brief item, so unknown
                ' names end here without effect.
                If sBriefAction <> "" Then
                    Dim oBriefPage As CaseDocumentsBriefPage = VisiblePage(Of CaseDocumentsBriefPage)()
                    If oBriefPage IsNot Nothing Then oBriefPage.ProcessPage(sBriefAction)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Maps each brief ribbon item, whose name starts with either "dp" or "g", to the action name
    ''' the brief page understands; any other name gives "", which callers treat as "no action".
    ''' </summary>
    Private Shared Function BriefAction(sItem As String) As String
        Select Case sItem
            Case "dpDocumentManager_BriefSectionAdd" : Return "AddBriefSection"
            Case "dpDocumentManager_BriefSectionName" : Return "NameBriefSection"
            Case "dpDocumentManager_BriefSectionDelete" : Return "DeleteBriefSection"
            Case "dpDocumentManager_BriefSectionToggle" : Return "ToggleBriefSection"
            Case "gDocumentManagerBriefMoveTop" : Return "MoveTop"
            Case "gDocumentManagerBriefMoveUp" : Return "MoveUp"
            Case "gDocumentManagerBriefMoveDown" : Return "MoveDown"
            Case "gDocumentManagerBriefMoveBottom" : Return "MoveBottom"
            Case "dpDocumentManager_BriefTemplateSave" : Return "SaveBriefTemplate"
            Case "dpDocumentManager_BriefTemplateList" : Return "ListBriefTemplates"
            Case "dpDocumentManager_BriefMaintenanceRegenerate" : Return "RegenerateBrief"
            Case "gDocumentManagerBriefOpenWord" : Return "OpenBriefWord"
            Case "gDocumentManagerBriefOpenPDF" : Return "OpenBriefPDF"
            Case "dpDocumentManager_BriefMaintenanceFinalise" : Return "FinaliseBrief"
            Case "dpDocumentManager_BriefMaintenanceUnlock" : Return "ReopenBrief"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The first centre page of the type asked for, when it is the one showing; otherwise Nothing.
    ''' </summary>
    Private Shared Function VisiblePage(Of T As UIElement)() As T
        ' TryCast needs T to be a reference type, which the UIElement constraint ensures.
        Dim oPage As T = Nothing
        ' Globals.oMainWindow must be set before this runs; every caller in this class checks it
        ' first.
        For Each oChild As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            ' The whole list is walked, but only the first child of type T is kept; a later page
            ' of the same type is never returned.
            If oPage Is Nothing Then oPage = TryCast(oChild, T)
        Next
        ' Hidden and Collapsed both count as not showing, so the first page of the type found is
        ' returned only if it is Visible.
        If oPage IsNot Nothing AndAlso oPage.Visibility = Visibility.Visible Then Return oPage
        Return Nothing
    End Function

#End Region

#Region "Print Label/Export to PDF"

    ''' <summary>
    ''' Print opens the list of reports of the page showing where it has one (undertakings, time
    ''' ledger, firm undertakings, case diary); any other page prints itself.
    ''' </summary>
    Private Sub dpPrint_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles dpPrint.MouseUp
        ' VisiblePage below reads the main window, so nothing is done without it.
        If Globals.oMainWindow Is Nothing Then Exit Sub
        ' Only the print button and its arrow; the group's other items have commands of their own.
        Dim oSource As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        ' A MouseUp anywhere else in the print group bubbles here too, so it is ignored unless it
        ' started on the arrow image or inside the print button.
        If oSource Is Nothing OrElse Not (oSource Is img_PrintExpandable OrElse dp_Print.IsAncestorOf(oSource)) Then Exit Sub
        ' The page types are tested in this order, and the first one showing decides; with none of
        ' them visible the page itself is printed.
        If VisiblePage(Of UndertakingsPage)() IsNot Nothing Then
            poPrintUndertakings.IsOpen = True
            ' Setting the owner hooks its mouse, move and resize events; clearing the flag means
            ' the popup closes on leaving only after the pointer has first been over it.
            m_oPopupUndertakingsOwner = Window.GetWindow(Me)
            mbHaveBeenOverPopupUndertakings = False
        ElseIf VisiblePage(Of TimeLedgerPage)() IsNot Nothing Then
            poPrintTimeLedgers.IsOpen = True
            m_oPopupPrintTimeLedgerOwner = Window.GetWindow(Me)
            mbHaveBeenOverPopupPrintTimeLedger = False
        ElseIf VisiblePage(Of FirmUndertakings)() IsNot Nothing Then
            ' The firm undertakings and case lists get no owner tracking, so the owner window's
            ' move, resize and mouse handlers below do not close them.
            poPrintFirmUndertakings.IsOpen = True
        ElseIf VisiblePage(Of CaseDiaryPage)() IsNot Nothing Then
            poPrintCase.IsOpen = True
        Else
            PrintPage()
        End If
    End Sub

    ''' <summary>
    ''' Runs once, 100 ms after a label was picked in the case print list, and prints that label
    ''' of the current matter or client on the label printer.
    ''' </summary>
    Private Sub dtProcessLabelButton_Tick(sender As Object, e As EventArgs) Handles dtProcessLabelButton.Tick
        ' Stopped and released so the tick runs once per label pick; setting the WithEvents field
        ' to Nothing also unhooks this handler.
        dtProcessLabelButton.Stop()
        dtProcessLabelButton = Nothing
        ' Closing the list before the report runs also collapses its label lists, through
        ' poPrintCase_Closed.
        poPrintCase.IsOpen = False

        ' Without a chosen label or a main window there is nothing to print.
        If String.IsNullOrEmpty(msWhatLabel) OrElse Globals.oMainWindow Is Nothing Then Exit Sub
        Dim sCode As String
        ' A label name starting with "Matter" is printed for the current matter's code; any other
        ' label is printed for the current client's code.
        If msWhatLabel.StartsWith("Matter") Then
            sCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        Else
            sCode = Globals.oMainWindow.moCurrentMatter.ClientCode
        End If
        ' The parameter string pairs the key with the code: matter code "M001" gives
        ' "MatterCode;M001".
        RunReport(Window.GetWindow(Me), msWhatLabel, If(msWhatLabel.StartsWith("Matter"), "MatterCode;", "ClientCode;") & sCode, False, True)
        ' Cleared after printing so that a later tick with no new pick exits at the check above.
        msWhatLabel = String.Empty
    End Sub

#End Region

#Region "Documents Tab Controls"

    ''' <summary>
    ''' The preview check box shows or hides the preview of the documents page or brief page
    ''' showing.
    ''' </summary>
    Private Sub chkShowPreview_Checked(sender As Object, e As RoutedEventArgs) Handles chkShowPreview.Checked, chkShowPreview.Unchecked
        If Globals.oMainWindow Is Nothing Then Exit Sub
        ' The handler serves both Checked and Unchecked; an indeterminate state (Nothing) counts
        ' as unchecked.
        Dim bShow As Boolean = chkShowPreview.IsChecked.GetValueOrDefault()
        Dim oDocuments As CaseDocumentsPage = VisiblePage(Of CaseDocumentsPage)()
        ' Each of the two page types is handled on its own, and a page that is not showing is left
        ' alone.
        If oDocuments IsNot Nothing Then
            If bShow Then oDocuments.ShowPreview() Else oDocuments.HidePreview()
        End If
        Dim oBriefPage As CaseDocumentsBriefPage = VisiblePage(Of CaseDocumentsBriefPage)()
        If oBriefPage IsNot Nothing Then
            If bShow Then oBriefPage.ShowPreview() Else oBriefPage.HidePreview()
        End If
    End Sub

#End Region

#Region "Setup Tab Controls"

#End Region

#Region "Time Recording Tab Controls"

    ''' <summary>
    ''' An action, note, phone message or appointment added from this tab reloads the page it was
    ''' added on.
    ''' </summary>
    Private Sub oTasksAddActionResult_ResultReturned(oResult As TaskAddActionData) Handles oTasksAddActionResult.ResultReturned
        ' Results that were cancelled (DialogResult False) change nothing, so nothing is reloaded
        ' for them.
        If oResult Is Nothing OrElse Not oResult.DialogResult OrElse Globals.oMainWindow Is Nothing Then Exit Sub
        ' Each of the three task pages found showing is reloaded; a hidden page is left to load
        ' its data when it is shown.
        Dim oTasksMain As TasksMain = VisiblePage(Of TasksMain)()
        If oTasksMain IsNot Nothing Then oTasksMain.ReloadPage()
        Dim oCaseDiaryPage As CaseDiaryPage = VisiblePage(Of CaseDiaryPage)()
        If oCaseDiaryPage IsNot Nothing Then oCaseDiaryPage.ReloadPage()
        Dim oCalendarView As TasksCalenderView = VisiblePage(Of TasksCalenderView)()
        If oCalendarView IsNot Nothing Then oCalendarView.ReloadPage()
    End Sub

#End Region

#Region "Accounts & Finances Ledger Controls"

    ''' <summary>
    ''' Lists the current balances of the current client's matters.
    ''' </summary>
    Private Sub dpACLedger_ClientBalances_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles dpACLedger_ClientBalances.MouseUp
        If Globals.oMainWindow Is Nothing Then Exit Sub
        ' The balances dialog is opened without waiting, for the current matter's client code, and
        ' is owned by this control's window.
        Dim frmCurrentBalance As New CaseAlertDialog("CurrentBalance", "KnowYourClient", Globals.oMainWindow.moCurrentMatter.ClientCode) With {.Owner = Window.GetWindow(Me)}
        frmCurrentBalance.Show()
    End Sub

#End Region

#Region "Time Ledger Controls"

#End Region

#Region "Undertakings Tab Controls"

#End Region

#Region "Document Manager: Documents Ribbon Bar Tab Controls"

    ''' <summary>
    ''' Client categories, client contacts and money-laundering checks are kept on the know your
    ''' client page showing.
    ''' </summary>
    Private Sub ClientPageItem_Click(sender As Object, e As RoutedEventArgs) Handles dpAddClientCategory.Click, dpEditClientCategory.Click, dpDeleteClientCategory.Click,
        dpAddClientContact.Click, dpEditClientContact.Click, dpDeleteClientContact.Click, dpEditAML.Click, dpDeleteAML.Click
        ' VisiblePage reads the main window, so nothing is done without it.
        If Globals.oMainWindow Is Nothing Then Exit Sub
        Dim oKYC As KnowYourClientTab = VisiblePage(Of KnowYourClientTab)()
        If oKYC Is Nothing Then Exit Sub
        ' The sender's Name picks the action, so each item's name in markup must match its case
        ' exactly.
        Select Case CType(sender, FrameworkElement).Name
            Case "dpAddClientCategory" : oKYC.Insertcategory()
            Case "dpEditClientCategory" : oKYC.ChangeCategory()
            Case "dpDeleteClientCategory" : oKYC.DeleteCategory()
            Case "dpAddClientContact"
                Dim oWin As New MaintainContactOtherContactWindow(Globals.oMainWindow.moCurrentMatter.ClientCode) With {.Owner = Window.GetWindow(Me)}
                ' ShowDialog returns a nullable Boolean, and only True refreshes the page's other
                ' contacts; a cancel or Nothing leaves them as they were.
                If oWin.ShowDialog Then oKYC.FetchLatestOtherContactDetails()
            Case "dpEditClientContact" : oKYC.ChangeClientContact()
            Case "dpDeleteClientContact" : oKYC.DeleteClientContact()
            Case "dpEditAML" : oKYC.ModifyAction()
            Case "dpDeleteAML" : oKYC.DeleteAction()
        End Select
    End Sub

#End Region

#Region "Document Manager: Briefs Ribbon Bar Tab Controls"

    ''' <summary>
    ''' The stay choice is kept for the user and read back when the tab loads; the brief page reads
    ''' the check box itself when it moves documents.
    ''' </summary>
    Private Sub chkBriefStay_Checked(sender As Object, e As RoutedEventArgs) Handles chkBriefStay.Checked, chkBriefStay.Unchecked
        ' The value is stored as the text "True" or "False" under "BriefStay"; an indeterminate
        ' box is stored as "False".
        RegCode.GetAppRegistryKey().SetValue("BriefStay", chkBriefStay.IsChecked.GetValueOrDefault().ToString())
    End Sub

#End Region

#Region "Print Case Properties"

    ''' <summary>
    ''' The case print list opens folded each time: the label lists are collapsed when it closes.
    ''' </summary>
    Private Sub poPrintCase_Closed(sender As Object, e As EventArgs) Handles poPrintCase.Closed
        ' Both label lists are collapsed whichever way the popup closed, including when the label
        ' timer closes it after printing.
        poPrintCaseMatter.Visibility = Visibility.Collapsed
        poPrintCaseClient.Visibility = Visibility.Collapsed
    End Sub

#End Region

#Region "Print Firm Undertakings"

#End Region

#Region "Popups"

    ''' <summary>
    ''' The pointer has been over a popup; leaving it for the window then closes it.
    ''' </summary>
    Private Sub poNewItem_MouseMove(sender As Object, e As MouseEventArgs) Handles poNewItem.MouseMove
        ' Marked handled so the move does not bubble on to the owner window's MouseMove, which
        ' would close the popup while the pointer is still on it.
        mbHaveBeenOverPopupNewItem = True
        e.Handled = True
    End Sub

    Private Sub poNewAML_MouseMove(sender As Object, e As MouseEventArgs) Handles poNewAML.MouseMove
        mbHaveBeenOverPopupNewAML = True
        e.Handled = True
    End Sub

    Private Sub poPrintUndertakings_MouseMove(sender As Object, e As MouseEventArgs) Handles poPrintUndertakings.MouseMove
        mbHaveBeenOverPopupUndertakings = True
        e.Handled = True
    End Sub

    Private Sub poPrintTimeLedgers_MouseMove(sender As Object, e As MouseEventArgs) Handles poPrintTimeLedgers.MouseMove
        mbHaveBeenOverPopupPrintTimeLedger = True
        e.Handled = True
    End Sub

    Private Sub poSearchSelect_MouseMove(sender As Object, e As MouseEventArgs) Handles poSearchSelect.MouseMove
        mbHaveBeenOverPopupSearchSelect = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moving over the window once the pointer has left a popup it had been over closes that
    ''' popup.
    ''' </summary>
    Private Sub PopupOwner_MouseMove(sender As Object, e As MouseEventArgs) Handles m_oPopupNewItemOwner.MouseMove, m_oPopupNewAMLOwner.MouseMove,
        m_oPopupUndertakingsOwner.MouseMove, m_oPopupPrintTimeLedgerOwner.MouseMove, m_oPopupSearchSelectOwner.MouseMove
        ' Each popup is closed only if it is open and the pointer has been over it, so a popup
        ' just opened beneath a still pointer stays open.
        If mbHaveBeenOverPopupNewItem AndAlso poNewItem.IsOpen Then
            poNewItem.IsOpen = False
            ' Clearing the WithEvents owner unhooks its window events until a popup's owner is set
            ' again.
            m_oPopupNewItemOwner = Nothing
        End If
        If mbHaveBeenOverPopupNewAML AndAlso poNewAML.IsOpen Then
            poNewAML.IsOpen = False
            m_oPopupNewAMLOwner = Nothing
        End If
        If mbHaveBeenOverPopupUndertakings AndAlso poPrintUndertakings.IsOpen Then
            poPrintUndertakings.IsOpen = False
            m_oPopupUndertakingsOwner = Nothing
        End If
        If mbHaveBeenOverPopupPrintTimeLedger AndAlso poPrintTimeLedgers.IsOpen Then
            poPrintTimeLedgers.IsOpen = False
            m_oPopupPrintTimeLedgerOwner = Nothing
        End If
        If mbHaveBeenOverPopupSearchSelect AndAlso poSearchSelect.IsOpen Then
            poSearchSelect.IsOpen = False
            m_oPopupSearchSelectOwner = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The popups do not follow the window when it moves or is resized, so they close instead.
    ''' </summary>
    Private Sub PopupOwner_LocationChanged(sender As Object, e As EventArgs) Handles m_oPopupNewItemOwner.LocationChanged, m_oPopupNewItemOwner.SizeChanged,
        m_oPopupNewAMLOwner.LocationChanged, m_oPopupNewAMLOwner.SizeChanged,
        m_oPopupUndertakingsOwner.LocationChanged, m_oPopupUndertakingsOwner.SizeChanged,
        m_oPopupPrintTimeLedgerOwner.LocationChanged, m_oPopupPrintTimeLedgerOwner.SizeChanged,
        m_oPopupSearchSelectOwner.LocationChanged, m_oPopupSearchSelectOwner.SizeChanged
        ' All five owners are cleared, which unhooks their events; the firm undertakings and case
        ' print lists are not closed here.
        m_oPopupNewItemOwner = Nothing
        m_oPopupNewAMLOwner = Nothing
        m_oPopupUndertakingsOwner = Nothing
        m_oPopupPrintTimeLedgerOwner = Nothing
        m_oPopupSearchSelectOwner = Nothing
        ' Every tracked popup is closed, not only the one whose owner raised the event.
        poNewItem.IsOpen = False
        poNewAML.IsOpen = False
        poPrintUndertakings.IsOpen = False
        poPrintTimeLedgers.IsOpen = False
        poSearchSelect.IsOpen = False
    End Sub

#End Region
End Class
