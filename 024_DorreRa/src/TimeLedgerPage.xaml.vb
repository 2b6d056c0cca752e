' Shows the current matter's time entries in a DevExpress grid, with totals for WIP, recorded,
' chargeable, non-chargeable, billed and written-off time and money, and lets the user move,
' delete, change, mark as billed or unbilled, and export the entries. LoadTimeLedger is the
' central refresh. It queries by the current matter code, binds the first result table to the grid
' and fills the total labels from the next three, then clears the selection and recomputes which
' buttons are allowed. ReloadPage and the matter-change handlers call it, and each maintenance
' action calls it again after writing to the database, with SelectDiaryItem then reselecting the
' row that was touched. SetMenuItems derives CanDelete, CanMoveEtc and CanChange from the selected
' rows, and the change paths read CanChange. The saved grid view name and the first-load flag are
' Shared, so they carry from one instance of the page to the next.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Data
Imports DevExpress.Xpf.Grid
Imports DevExpress.DXperience
Imports DevExpress.Xpf.Printing
Imports KHNetworkSecurity.NetworkSecurity
Imports DevExpress.XtraPrinting
Imports System.Security.Principal
Imports DevExpress.Data.Mask
Imports KHSkins

''' <summary>
''' ReloadPage, RefreshDataContext and KillMyTimers are its ICenterForm members. Dispose must run to
''' remove the handler the constructor adds to the current matter's CurrentMatterChanged event;
''' until then that event keeps this page reachable.
''' </summary>
Public Class TimeLedgerPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable

    Private WithEvents m_oME As System.Windows.Window
    ''' <summary>
    ''' Top-bar matter selector, held only while the page is visible so its NewMatterSelected
    ''' handler can be removed when the page is hidden or disposed.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector
    ''' <summary>
    ''' Set to the current matter code each time ReloadPage runs while the page is visible.
    ''' </summary>
    Private msCurrentMatterCode As String
    ''' <summary>
    ''' Shared across instances: true once any ReloadPage has completed, which lets later loads
    ''' restore the saved view instead of the default one.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Shared view name saved by CurrentMatterChanged and Dispose, and reapplied by ReloadPage when
    ''' the search panel is pinned.
    ''' </summary>
    Private Shared msCurrentView As String = String.Empty
    ''' <summary>
    ''' All three are recomputed by SetMenuItems from the current selection. Each later flag
    ''' requires the one before it, so CanChange implies CanMoveEtc, which implies CanDelete.
    ''' </summary>
    Public Property CanDelete As Boolean = False
    Public Property CanMoveEtc As Boolean = False
    Public Property CanChange As Boolean = False

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Only reapplies the current user's control access to this page; no data is reloaded.
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' When visible, the page rebinds to the top-bar selector and reloads. When hidden, it only
        ' detaches the selector, so matter changes stop reloading a page that is not shown.
        If Me.Visibility = Windows.Visibility.Visible Then
            Me.msCurrentMatterCode = oMainWindow.moCurrentMatter.MatterCode
            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector

            Try
                If m_oMatterSelector IsNot Nothing Then
                    ' Removing before adding keeps exactly one subscription however many times
                    ' ReloadPage runs; RemoveHandler for a handler that was never added does
                    ' nothing.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            LoadTimeLedger()

            ' VB's And binds tighter than Or. The buttons are therefore hidden when the matter is
            ' closed, or when the user lacks time ledger maintenance rights and is a supervisor. A
            ' closed matter hides them whatever the user's rights.
            If oMainWindow.moCurrentMatter.Closed = True _
                Or CanMaintainTimeLedger = False _
                And KHSkin.IsSupervisor = True Then
                bChange.IsEnabled = False
                bChange.IsVisible = False

                bDelete.IsEnabled = False
                bDelete.IsVisible = False

                bMove.IsEnabled = False
                bMove.IsVisible = False
            Else
                bChange.IsEnabled = True
                bChange.IsVisible = True

                bDelete.IsEnabled = True
                bDelete.IsVisible = True

                bMove.IsEnabled = True
                bMove.IsVisible = True
            End If
        Else
            Try
                If m_oMatterSelector IsNot Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            m_oMatterSelector = Nothing
        End If

        'Force reselection of column so its index updates (otherwise will get error when trying to set focus)
        dxgTimeLedger.CurrentColumn = dxgTimeLedger.Columns(0)
        dxgTimeLedger.CurrentColumn = Nothing

        ' Every column is made unfocusable and given a name built from its field name. A failure
        ' on one column is ignored so the remaining columns are still processed.
        For Each oColumn As GridColumn In dxgTimeLedger.Columns
            Try
                oColumn.AllowFocus = False
                oColumn.Name = MakeFieldNameValid(oColumn.FieldName)
            Catch
            End Try
        Next

        ' The first load, or an unpinned search panel, falls back to the default view. Otherwise
        ' the shared view name saved before the last matter change or disposal is reapplied.
        If bLoadedBefore And dxgTimeLedger_Search.Pinned Then
            dxgTimeLedger_Search.SetView(msCurrentView)
        Else
            Me.dxgTimeLedger_Search.SetDefaultView()
        End If

        ' Set to 1 when a CHARGE total summary already exists, so repeated reloads add the custom
        ' CHARGE summary at most once.
        Dim iTotalSummaryCharge As Integer = 0

        If dxgTimeLedger.TotalSummary.Count = 0 Then
            Dim oTotalSummaryCharge As New DevExpress.Xpf.Grid.GridSummaryItem
            oTotalSummaryCharge.DisplayFormat = "Charge = {0:N}"
            ' Custom type means grid_CustomSummary supplies the value, which is the sum of CHARGE
            ' over the selected rows only, not over the whole grid.
            oTotalSummaryCharge.SummaryType = DevExpress.Data.SummaryItemType.Custom
            oTotalSummaryCharge.ShowInColumn = "CHARGE"
            oTotalSummaryCharge.FieldName = "CHARGE"
            dxgTimeLedger.TotalSummary.Add(oTotalSummaryCharge)
        Else
            For Each oSummaryItem In dxgTimeLedger.TotalSummary
                If oSummaryItem.FieldName = "CHARGE" Then
                    iTotalSummaryCharge = 1
                End If
            Next

            If iTotalSummaryCharge = 0 Then
                Dim oTotalSummaryCharge As New DevExpress.Xpf.Grid.GridSummaryItem
                oTotalSummaryCharge.DisplayFormat = "Charge = {0:N}"
                oTotalSummaryCharge.SummaryType = DevExpress.Data.SummaryItemType.Custom
                oTotalSummaryCharge.ShowInColumn = "CHARGE"
                oTotalSummaryCharge.FieldName = "CHARGE"
                dxgTimeLedger.TotalSummary.Add(oTotalSummaryCharge)
            End If
        End If

        ' Turns on the total summary row so the CHARGE total added above is displayed.
        dxgTimeLedger.View.ShowTotalSummary = True

        ' Clears the current item so no row starts out focused after a reload.
        dxgTimeLedger.CurrentItem = Nothing

        bLoadedBefore = True

        'Make our BilledAmount column invisible if using a SAM4 client and vice versa
        If Globals.IsSAM4 Then
            BilledAmount.Visible = False
        Else
            BilledAmount.Visible = True
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Supervisors start with delete, move and mark disabled, and users without maintenance
        ' rights also lose change. SetMenuItems can enable these buttons again once rows are
        ' selected and its own rules allow it.
        If KHSkin.IsSupervisor = True Then
            bDelete.IsEnabled = False
            bMove.IsEnabled = False
            bMarkAsBilled.IsEnabled = False
            bMarkAsUnBilled.IsEnabled = False
        End If

        ' Gives the search panel the grid to filter and this page as its owner before anything is
        ' loaded.
        dxgTimeLedger_Search.oGrid = dxgTimeLedger
        dxgTimeLedger_Search.oOwner = Me

        ' Removed again in Dispose. The handler stores the current view and reloads for the new
        ' matter.
        AddHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf Me.CurrentMatterChanged

        If CanMaintainTimeLedger = False Then
            bChange.IsEnabled = False
            bDelete.IsEnabled = False
            bMove.IsEnabled = False
            bMarkAsBilled.IsEnabled = False
            bMarkAsUnBilled.IsEnabled = False
        End If
    End Sub

    Private Sub CurrentMatterChanged()
        ' Clears both the search box and the grid's search string. It then records the view name
        ' in the shared field so a later ReloadPage can restore it.
        dxgTimeLedger_Search.txtSearch.Text = ""
        dxgTimeLedger.View.SearchString = ""

        msCurrentView = dxgTimeLedger_Search.GetViewName()
        dxgTimeLedger_Search.StoreCurrentView()

        If Me.Visibility = Windows.Visibility.Visible Then
            ' The reload goes through the selector handler and only runs while a selector is
            ' attached, which is only while the page is visible.
            If m_oMatterSelector IsNot Nothing Then
                m_oMatterSelector_NewMatterSelected(oMainWindow.moCurrentMatter.MatterCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the top-bar selector picks a matter, and from CurrentMatterChanged. sMatterCode is
    ''' never read, because LoadTimeLedger takes the code from oMainWindow.moCurrentMatter.
    ''' NewMatterSelected runs before loading, and the same closed/rights rule as in ReloadPage is
    ''' then applied to the change, delete and move buttons.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)
        If Not m_oMatterSelector Is Nothing Then
            If Me.Visibility = Windows.Visibility.Visible Then
                NewMatterSelected()

                LoadTimeLedger()

                If oMainWindow.moCurrentMatter.Closed = True _
                    Or CanMaintainTimeLedger = False _
                    And KHSkin.IsSupervisor = True Then
                    bChange.IsEnabled = False
                    bChange.IsVisible = False

                    bDelete.IsEnabled = False
                    bDelete.IsVisible = False

                    bMove.IsEnabled = False
                    bMove.IsVisible = False
                Else
                    bChange.IsEnabled = True
                    bChange.IsVisible = True

                    bDelete.IsEnabled = True
                    bDelete.IsVisible = True

                    bMove.IsEnabled = True
                    bMove.IsVisible = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' SaveFile takes these format codes: 0 is PDF, 1 is text, 2 is RTF and 3 is Excel.
    ''' </summary>
    Private Sub bExportPDF_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportPDF.ItemClick
        Dim iFileFormat As Integer = 0
        Me.SaveFile(iFileFormat)
    End Sub

    Private Sub bExportExcel_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportExcel.ItemClick
        Me.SaveFile(3)
    End Sub

    Private Sub bExportTxt_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportTxt.ItemClick
        Me.SaveFile(1)
    End Sub

    Private Sub bExportRTF_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportRTF.ItemClick
        Me.SaveFile(2)
    End Sub

    Private Sub bChange_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bChange.ItemClick
        ' CanChange is true only when exactly one editable row is selected, as computed in
        ' SetMenuItems.
        If CanChange = True Then
            Me.ChangeTimeEntry()
        End If
    End Sub

    Private Sub bMove_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMove.ItemClick
        ' Comparing Count to Nothing compares it to 0, so the move stops when nothing is selected.
        If dxgTimeLedger.GetSelectedRowHandles.Count = Nothing Then Exit Sub

        ' Stops the whole move, after showing a message, if any selected row belongs to another
        ' handler and the user lacks that right.
        If IsAuthorisedOtherHandlers() = False Then Exit Sub

        Try
            Dim oMatterEntry As KHWPFMatSearch.MatterListEntry = Nothing

            ' DoMatterSearch fills oMatterEntry by reference. A cancelled search leaves it
            ' Nothing, and nothing is moved.
            Call DoMatterSearch(System.Windows.Window.GetWindow(Me), oMatterEntry)

            If Not oMatterEntry Is Nothing Then
                If oMatterEntry.Matter.Length > 0 Then
                    Dim sOKButton As List(Of String) = New List(Of String)
                    sOKButton.Add(KHSkin.GetResourceString("YesButton"))
                    sOKButton.Add(KHSkin.GetResourceString("NoButton"))
                    Dim iMsgBoxResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("MoveTimeEntry",
                                                                                                {dxgTimeLedger.GetSelectedRowHandles.Count.ToString, oMatterEntry.Matter, Globals.MatterLabel}), ResCode.GetResourceString("TimeLedger"),
                                                                                                MessageDialog.IconType.Question, sOKButton, Nothing, 1)

                    ' A result of 1 is taken as confirmation.
                    If iMsgBoxResult = 1 Then
                        Dim iUnChangedChargeOTHER As Integer = 0

                        ' Only rows with a BILLEDAMOUNT of 0 are moved. Each is written separately
                        ' with its record ID, the target matter, the current handler and the
                        ' Windows account name. For example, 5 selected rows with 2 billed move 3
                        ' rows and then report 2 unchanged.
                        For Each iRow As Integer In dxgTimeLedger.GetSelectedRowHandles

                            If dxgTimeLedger.GetCellValue(iRow, "BILLEDAMOUNT") = 0 Then
                                DBCode.ExecuteNonQueryStayConnected("MoveTimeEntry",
                                        {dxgTimeLedger.GetCellValue(iRow, "RecordID").ToString, oMatterEntry.Matter, CurrentUser.msCurrentHandler,
                                        WindowsIdentity.GetCurrent.Name})
                            Else
                                iUnChangedChargeOTHER = iUnChangedChargeOTHER + 1
                            End If
                        Next

                        If iUnChangedChargeOTHER > 0 Then
                            Dim sOKButtonM As List(Of String) = New List(Of String)
                            sOKButtonM.Add(KHSkin.GetResourceString("OkButton"))
                            Dim iMsgBoxResultM As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("UnChangedTimeEntries", {iUnChangedChargeOTHER.ToString}),
                                                                                ResCode.GetResourceString("TimeLedger"), MessageDialog.IconType.Question, sOKButtonM, Nothing, 1)
                            sOKButtonM = Nothing
                        End If

                        ' Reloads only after a confirmed move; the reload also clears the
                        ' selection.
                        Me.LoadTimeLedger()
                    End If

                    sOKButton = Nothing
                End If
            End If

            oMatterEntry = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bDelete_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDelete.ItemClick
        ' Comparing Count to Nothing compares it to 0, so deletion stops when nothing is selected.
        If dxgTimeLedger.GetSelectedRowHandles.Count = Nothing Then Exit Sub

        If IsAuthorisedOtherHandlers() = False Then Exit Sub

        Dim sOKButton As List(Of String) = New List(Of String)
        sOKButton.Add(KHSkin.GetResourceString("YesButton"))
        sOKButton.Add(KHSkin.GetResourceString("NoButton"))
        Dim iMsgBoxResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("DeleteTimeEntry",
                                                                    {dxgTimeLedger.GetSelectedRowHandles.Count.ToString}), ResCode.GetResourceString("TimeLedger"),
                                                            MessageDialog.IconType.Question, sOKButton, Nothing, 1)

        If iMsgBoxResult = 1 Then
            Dim iUnDeletedChargeOTHER As Integer = 0

            ' Deletion follows the same rule as moving. A row with a nonzero BILLEDAMOUNT is
            ' skipped and counted, and each other row is deleted with its own statement carrying
            ' the handler and Windows account name.
            For Each iRow As Integer In dxgTimeLedger.GetSelectedRowHandles
                If dxgTimeLedger.GetCellValue(iRow, "BILLEDAMOUNT") = 0 Then
                    DBCode.ExecuteNonQueryStayConnected("DeleteTimeEntry",
                        {dxgTimeLedger.GetCellValue(iRow, "RecordID").ToString, CurrentUser.msCurrentHandler, WindowsIdentity.GetCurrent.Name})
                Else
                    iUnDeletedChargeOTHER = iUnDeletedChargeOTHER + 1
                End If
            Next

            If iUnDeletedChargeOTHER > 0 Then
                Dim sOKButton1 As List(Of String) = New List(Of String)
                sOKButton1.Add(KHSkin.GetResourceString("OkButton"))
                Dim iMsgBoxResult1 As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("UnDeletedTimeEntries", {iUnDeletedChargeOTHER.ToString}),
                                                                    ResCode.GetResourceString("TimeLedger"), MessageDialog.IconType.Question, sOKButton1, Nothing, 1)
                sOKButton1 = Nothing
            End If

            Me.LoadTimeLedger()
        End If

        sOKButton = Nothing
    End Sub

    ''' <summary>
    ''' Opens the time entry log dialog modally; an error is logged rather than shown.
    ''' </summary>
    Private Sub bViewLog_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bViewLog.ItemClick
        Try
            Dim oLogViewer As New ViewTimeEntryLogsDialog
            oLogViewer.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bMarkAsBilled_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMarkAsBilled.ItemClick
        ' MarkTimeEntryStatus takes 1 for billed and 0 for unbilled.
        MarkTimeEntryStatus(1)
    End Sub

    Private Sub bMarkAsUnBilled_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMarkAsUnBilled.ItemClick
        MarkTimeEntryStatus(0)
    End Sub

    Private Sub dxgTimeLedger_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs)
        ' Each selection change recomputes the allowed actions and refreshes the summaries,
        ' because the CHARGE total counts selected rows only.
        Me.SetMenuItems()
        Call UpdateSummary()
    End Sub

    ''' <summary>
    ''' Derives the three permission flags from all selected rows and applies them to the buttons.
    ''' With no selection it returns without touching the buttons, so they keep their previous
    ''' state.
    ''' </summary>
    Private Sub SetMenuItems()
        Dim iChargeOTHER As List(Of Integer), bHasBeenBilled As Boolean, bIsCharged As Boolean, bHasWriteOff As Boolean

        Try
            If dxgTimeLedger Is Nothing Then Exit Sub
            If dxgTimeLedger.GetSelectedRowHandles Is Nothing Then Exit Sub

            iChargeOTHER = dxgTimeLedger.GetSelectedRowHandles.ToList
            If iChargeOTHER Is Nothing Then Exit Sub
            If iChargeOTHER.Count <= 0 Then Exit Sub

            Dim iSelectedRowHandle As Integer = dxgTimeLedger.View.FocusedRowHandle

            bHasBeenBilled = False
            bIsCharged = False
            bHasWriteOff = False

            For Each Ihandle As Integer In iChargeOTHER

                ' A row counts as billed when it has a nonzero invoice number or a nonzero billed
                ' amount.
                If dxgTimeLedger.GetCellValue(Ihandle, "InvoiceNo") <> 0 _
                    Or dxgTimeLedger.GetCellValue(Ihandle, "BILLEDAMOUNT") <> 0 Then
                    bHasBeenBilled = True
                End If

                ' IncludedInInvoice is matched as text, ignoring case and surrounding spaces, so "
                ' Yes " counts as included.
                If dxgTimeLedger.GetCellValue(Ihandle, "IncludedInInvoice").ToString.Trim.ToLower = "yes" Then
                    bIsCharged = True
                End If

                ' Both "0" and an empty string mean no write-off; any other value marks the
                ' selection as written off.
                If dxgTimeLedger.GetCellValue(Ihandle, "WriteOffID") <> "0" And dxgTimeLedger.GetCellValue(Ihandle, "WriteOffID") <> "" Then
                    bHasWriteOff = True
                End If

            Next

            ' The first = is the assignment and the rest are comparisons. Delete needs no billed
            ' or invoiced rows, an open matter, and either maintenance rights or a user who is not
            ' a supervisor.
            Me.CanDelete = _
                bHasBeenBilled = False _
                And bIsCharged = False _
                And oMainWindow.moCurrentMatter.Closed = False _
                And (CanMaintainTimeLedger = True _
                Or KHSkin.IsSupervisor = False)

            ' Moving and marking further require that no selected row has a write-off, and
            ' changing further requires exactly one selected row.
            Me.CanMoveEtc = _
                Me.CanDelete = True _
                And bHasWriteOff = False

            Me.CanChange = _
                Me.CanMoveEtc = True _
                And iChargeOTHER.Count = 1

            bDelete.IsEnabled = CanDelete
            bMove.IsEnabled = CanMoveEtc
            bMarkAsBilled.IsEnabled = CanMoveEtc
            bMarkAsUnBilled.IsEnabled = CanMoveEtc
            bChange.IsEnabled = CanChange
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub TimeLedgerView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles TimeLedgerView.RowDoubleClick
        ' Double-click and Enter open the editor under the same CanChange rule as the toolbar
        ' button.
        If CanChange = True Then
            Me.ChangeTimeEntry()
        End If
    End Sub

    Private Sub TimeLedgerView_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Enter And CanChange = True Then
            Me.ChangeTimeEntry()
        End If
    End Sub

    Private Sub dxgTimeLedger_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles dxgTimeLedger.CustomUnboundColumnData
        ' Unbound column values are worked out by the shared running-balance helper, which is
        ' passed this grid.
        CommonMethods.CalculatingGridRunningBalances(sender, e, dxgTimeLedger)
    End Sub

    ''' <summary>
    ''' Fetches the current matter's ledger with one parameterised statement that returns four
    ''' tables: entries, WIP totals, recorded, chargeable, non-chargeable and billed totals, and
    ''' write-off totals. An empty entries table clears the grid through SetEmpty, but the totals
    ''' are still filled from the other tables. Any exception is logged, and the selection reset at
    ''' the end still runs.
    ''' </summary>
    Sub LoadTimeLedger()
        Try
            Dim oDataset As New DataSet
            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@MATTER", oMainWindow.moCurrentMatter.MatterCode)

            oDataset = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("TLFetchTimeEntry"), oParams, True)

            If oDataset IsNot Nothing Then
                If oDataset.Tables.Count > 0 Then
                    If oDataset.Tables(0).Rows.Count > 0 Then
                        dxgTimeLedger.ItemsSource = oDataset.Tables(0)
                    Else
                        SetEmpty()
                    End If

                    Dim bError As Boolean = False

                    If oDataset.Tables(1).Rows.Count > 0 Then
                        If Not IsDBNull(oDataset.Tables(1).Rows(0).Item("WIPHrs")) And Not IsDBNull(oDataset.Tables(1).Rows(0).Item("WIPMins")) Then
                            ' The sign comes from the minutes, and both parts are shown as
                            ' absolute values. Minutes are padded to two digits by adding 100 and
                            ' keeping the last two characters. Hours 0 and minutes -30 give
                            ' "-0:30"; hours 2 and minutes 5 give "2:05".
                            lblTotalWIP.Text = IIf(oDataset.Tables(1).Rows(0).Item("WIPMins") < 0, "-", "") + Math.Abs(oDataset.Tables(1).Rows(0).Item("WIPHrs")).ToString + ":" + Right(100 + Math.Abs(oDataset.Tables(1).Rows(0).Item("WIPMins")).ToString, 2)
                            lblTotalWipValue.Text = oDataset.Tables(1).Rows(0).Item("WIPAmt").ToString
                        Else
                            bError = True
                        End If
                    Else
                        bError = True
                    End If

                    ' A missing row, or a null hours or minutes value, shows zero WIP instead of
                    ' leaving the previous matter's figures.
                    If bError = True Then
                        lblTotalWIP.Text = "0:00"
                        lblTotalWipValue.Text = "0.00"
                    End If

                    If oDataset.Tables(2).Rows.Count > 0 Then
                        ' Unlike WIP, these hours keep their own sign and only the minutes are
                        ' made absolute. Hours -1 and minutes -15 therefore show as "-1:15".
                        lblTotalRecord.Text = oDataset.Tables(2).Rows(0).Item("RecTotalHrs").ToString & ":" & Right(100 + Math.Abs(oDataset.Tables(2).Rows(0).Item("RecTotalMins")).ToString, 2)
                        lblTotalRecordValue.Text = oDataset.Tables(2).Rows(0).Item("RecTotalAmt").ToString

                        lblTotalChargeable.Text = oDataset.Tables(2).Rows(0).Item("RecChargeableHrs").ToString & ":" & Right(100 + Math.Abs(oDataset.Tables(2).Rows(0).Item("RecChargeableMins")).ToString, 2)
                        lblTotalChgValue.Text = oDataset.Tables(2).Rows(0).Item("RecChargeableAmt").ToString

                        lblTotalNonChargeable.Text = oDataset.Tables(2).Rows(0).Item("RecNonChargeableHrs").ToString & ":" & Right(100 + Math.Abs(oDataset.Tables(2).Rows(0).Item("RecNonChargeableMins")).ToString, 2)
                        lblTotalNChgValue.Text = oDataset.Tables(2).Rows(0).Item("RecNonChargeableAmt").ToString

                        lblTotalBilled.Text = oDataset.Tables(2).Rows(0).Item("TotalBilled").ToString

                        ' Profit or loss is the billed amount minus the recorded amount. Recorded
                        ' 500 and billed 400 give -100, shown in red; billed 600 gives 100, shown
                        ' in black.
                        Dim dTemp As Decimal = oDataset.Tables(2).Rows(0).Item("RecTotalAmt") - oDataset.Tables(2).Rows(0).Item("TotalBilled")
                        Dim dProfitLoss As Decimal = dTemp * -1

                        If dProfitLoss < 0 Then
                            lblProfitLoss.Foreground = Brushes.Red
                        Else
                            lblProfitLoss.Foreground = Brushes.Black
                        End If

                        lblProfitLoss.Text = dProfitLoss.ToString
                    Else
                        ' When there is no totals row, every recorded figure is reset, including
                        ' the profit colour.
                        lblTotalRecord.Text = "0:00"
                        lblTotalRecordValue.Text = "0.00"

                        lblTotalChargeable.Text = "0:00"
                        lblTotalChgValue.Text = "0.00"

                        lblTotalNonChargeable.Text = "0:00"
                        lblTotalNChgValue.Text = "0.00"

                        lblTotalBilled.Text = "0.00"
                        lblProfitLoss.Foreground = Brushes.Black
                        lblProfitLoss.Text = "0.00"
                    End If

                    If oDataset.Tables(3).Rows.Count > 0 Then
                        lblWriteOff.Text = oDataset.Tables(3).Rows(0).Item("WOHrs").ToString & ":" & Right(100 + Math.Abs(oDataset.Tables(3).Rows(0).Item("WOMins")).ToString, 2)
                        lblWriteOffValue.Text = oDataset.Tables(3).Rows(0).Item("WOAmt").ToString
                    Else
                        lblWriteOff.Text = "0:00"
                        lblWriteOffValue.Text = "0.00"
                    End If
                Else
                    SetEmpty()
                End If
            Else
                SetEmpty()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' After clearing the selection, SetMenuItems finds no rows to examine, returns early, and
        ' leaves the buttons as they were.
        dxgTimeLedger.UnselectAll()
        SetMenuItems()
    End Sub

    ''' <summary>
    ''' Finds the first visible data row whose RecordID equals nRecordID, skipping group rows, and
    ''' makes it the only selected and focused row. If no row matches, the selection is left alone;
    ''' any exception is swallowed.
    ''' </summary>
    Sub SelectDiaryItem(ByVal nRecordID As Integer)
        Try
            If dxgTimeLedger.ItemsSource Is Nothing Then Exit Sub
            ' Comparing VisibleRowCount to Nothing tests for zero visible rows.
            If dxgTimeLedger.VisibleRowCount = Nothing Then Exit Sub

            Dim x As Integer = 0
            Dim bSelected As Boolean = False
            Dim nHandle As Integer = 0

            For x = 0 To (dxgTimeLedger.VisibleRowCount - 1)
                nHandle = dxgTimeLedger.GetRowHandleByVisibleIndex(x)
                If Not dxgTimeLedger.IsGroupRowHandle(nHandle) AndAlso dxgTimeLedger.GetCellValue(nHandle, "RecordID") = nRecordID Then
                    bSelected = True
                    Exit For
                End If
            Next

            If bSelected = True Then
                ' Selected items are removed one at a time from the front until none remain, so
                ' the found row ends up as the only selection.
                While dxgTimeLedger.SelectedItems.Count > 0
                    dxgTimeLedger.SelectedItems.Remove(dxgTimeLedger.SelectedItems(0))
                End While

                dxgTimeLedger.SelectItem(nHandle)
                dxgTimeLedger.View.Focus()
                ' Focus moves to the view before the focused row handle is set. SetMenuItems then
                ' recomputes the buttons for the single selection.
                dxgTimeLedger.View.FocusedRowHandle = nHandle
                SetMenuItems()
            End If

            x = 0
            bSelected = False

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks every selected row as billed (iStatus 1) or unbilled (iStatus 0), after an ownership
    ''' check and a confirmation that shows the total charge when billing. The focused RecordID is
    ''' captured first so the same row can be reselected after the reload.
    ''' </summary>
    Private Sub MarkTimeEntryStatus(ByVal iStatus As Integer)
        Dim iRecordID As Object = dxgTimeLedger.GetFocusedRowCellValue("RecordID")

        If IsAuthorisedOtherHandlers() = False Then Exit Sub

        Dim dAmount As Decimal = 0
        Dim sAmount As String = ""
        If iStatus = 1 Then
            ' For billing, the CHARGE values of the selected rows are summed for the prompt.
            ' Charges of 100.50 and 49.50 give 150, formatted as currency by the current culture.
            For Each iRow As Integer In dxgTimeLedger.GetSelectedRowHandles
                dAmount += CDec(dxgTimeLedger.GetCellValue(iRow, "CHARGE"))
            Next
            sAmount = FormatCurrency(dAmount)
        End If

        Dim sOKButton As List(Of String) = New List(Of String)
        sOKButton.Add(KHSkin.GetResourceString("YesButton"))
        sOKButton.Add(KHSkin.GetResourceString("NoButton"))
        Dim iMsgBoxResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me),
                                                                    IIf(iStatus = 1, ResCode.GetResourceString("MarkAsBilled",
                                                                    {dxgTimeLedger.GetSelectedRowHandles.Count.ToString, sAmount}),
                                                                    ResCode.GetResourceString("MarkAsUnBilled",
                                                                    {dxgTimeLedger.GetSelectedRowHandles.Count.ToString})),
                                                                    ResCode.GetResourceString("TimeLedger"),
                                                            MessageDialog.IconType.Question, sOKButton, Nothing, 1)

        If iMsgBoxResult = 1 Then
            Dim iUnMarkedChargeOTHER As Integer = 0

            Dim bOK As Boolean = True

            ' Billing also needs an invoice number. Cancelling that dialog skips every update,
            ' though the ledger is still reloaded below.
            If iStatus = 1 Then
                Dim frmInvoiceDialog As New InvoiceNumberDialog

                frmInvoiceDialog.ShowDialog()

                If frmInvoiceDialog.DialogResult = False Then
                    bOK = False
                End If
            End If

            If bOK = True Then
                For Each iRow As Integer In dxgTimeLedger.GetSelectedRowHandles
                    ' And binds tighter than Or. A row is written when its billed amount differs
                    ' from its charge, when unbilling, or when both values are Nothing. Marking as
                    ' billed a row whose billed amount already equals its charge, say 120 and 120,
                    ' is skipped and counted.
                    If dxgTimeLedger.GetCellValue(iRow, "BILLEDAMOUNT") <> dxgTimeLedger.GetCellValue(iRow, "CHARGE") _
                        Or iStatus = 0 _
                        Or dxgTimeLedger.GetCellValue(iRow, "CHARGE") Is Nothing And dxgTimeLedger.GetCellValue(iRow, "BILLEDAMOUNT") Is Nothing Then

                        ' When billing, the invoice number is read through the dialog type's
                        ' iInvoiceNumber member; when unbilling it is 0.
                        DBCode.ExecuteNonQueryStayConnected("MarkTimeEntryStatus",
                            {dxgTimeLedger.GetCellValue(iRow, "RecordID").ToString, iStatus.ToString, If(iStatus = 1, InvoiceNumberDialog.iInvoiceNumber, 0).ToString, CurrentUser.msCurrentHandler,
                            WindowsIdentity.GetCurrent.Name})
                    Else
                        iUnMarkedChargeOTHER = iUnMarkedChargeOTHER + 1
                    End If
                Next

                If iUnMarkedChargeOTHER > 0 Then
                    Dim sOKButton1 As List(Of String) = New List(Of String)
                    sOKButton1.Add(KHSkin.GetResourceString("OkButton"))
                    Dim iMsgBoxResult1 As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("UnMarkedTimeEntries", {iUnMarkedChargeOTHER.ToString}),
                                                                        ResCode.GetResourceString("TimeLedger"), MessageDialog.IconType.Question, sOKButton1, Nothing, 1)
                    sOKButton1 = Nothing
                End If
            End If

            Me.LoadTimeLedger()
            Me.SelectDiaryItem(iRecordID)
        End If

        sOKButton = Nothing
        RecordID = Nothing
    End Sub

    ''' <summary>
    ''' Time labels get "0:00" and money labels "0.00", matching the fallbacks LoadTimeLedger uses.
    ''' </summary>
    Private Sub SetEmpty()
        dxgTimeLedger.ItemsSource = Nothing

        lblTotalWIP.Text = "0:00"
        lblTotalRecord.Text = "0:00"
        lblTotalChargeable.Text = "0:00"
        lblTotalNonChargeable.Text = "0:00"
        lblWriteOff.Text = "0:00"
        lblTotalWipValue.Text = "0.00"
        lblWriteOffValue.Text = "0.00"
        lblTotalRecordValue.Text = "0.00"
        lblTotalChgValue.Text = "0.00"
        lblTotalNChgValue.Text = "0.00"
        lblTotalBilled.Text = "0.00"
    End Sub

    ''' <summary>
    ''' Asks for a target path filtered by the format code, exports the grid view in that format,
    ''' and opens the written file with the shell. Any failure shows a FileCannotCreate message.
    ''' Best fit is switched on only for the export and switched off again both on success and in
    ''' the Catch.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim saveFileDialog1 As New Forms.SaveFileDialog
            ' For Excel this preselects the second filter entry, *.xlsx.
            saveFileDialog1.FilterIndex = 2
            saveFileDialog1.RestoreDirectory = True

            Select Case FileType
                Case 0
                    saveFileDialog1.Filter = "PDF Files|*.pdf"
                Case 1
                    saveFileDialog1.Filter = "TEXT Files|*.txt"
                Case 2
                    saveFileDialog1.Filter = "RTF Files|*.rtf"
                Case 3
                    saveFileDialog1.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' ShowDialog takes an IWin32Window owner, built here from this page's window.
            If saveFileDialog1.ShowDialog(New Win32Wrapper(System.Windows.Window.GetWindow(Me))) = Windows.Forms.DialogResult.OK Then
                Me.TimeLedgerView.AllowBestFit = True

                Dim sFileName As String = ""
                sFileName = saveFileDialog1.FileName

                Select Case FileType
                    Case 0
                        ' PDF and RTF go through a printable link set to landscape B4 and scaled
                        ' to one page wide, so wide ledgers are not split across pages
                        ' horizontally.
                        Dim link As New PrintableControlLink(Me.TimeLedgerView)
                        link.Landscape = True
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4
                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToPdf(sFileName)

                    Case 1
                        ' Text export writes the view directly, without the page setup used for
                        ' PDF and RTF.
                        Me.TimeLedgerView.ExportToText(sFileName)

                    Case 2
                        Dim link As New PrintableControlLink(Me.TimeLedgerView)
                        link.Landscape = True
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4
                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToRtf(sFileName)

                    Case 3
                        ' The format is chosen from the text after the last dot. "xls" in any
                        ' letter case is exported as xls, anything else as xlsx.
                        Dim arrFileName() As String = sFileName.Split(".")

                        If arrFileName(arrFileName.Length - 1).ToLower = "xls" Then
                            TimeLedgerView.ExportToXls(sFileName)
                        Else
                            TimeLedgerView.ExportToXlsx(sFileName)
                        End If
                End Select

                Dim arrDirectory() As String = sFileName.Split("\")

                ' The file is opened only if it exists after the export.
                If FileExists(sFileName.Trim) = True Then
                    System.Diagnostics.Process.Start(sFileName)
                End If

                Me.TimeLedgerView.AllowBestFit = False
            End If

            saveFileDialog1 = Nothing
        Catch ex As Exception
            Me.TimeLedgerView.AllowBestFit = False
            Dim sOKButton As List(Of String) = New List(Of String)
            sOKButton.Add(KHSkin.GetResourceString("OkButton"))
            Dim iMsgBoxResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"),
                                                               ResCode.GetResourceString("TimeLedger"), MessageDialog.IconType.Question, sOKButton, Nothing, 1)
            sOKButton = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for the single selected row, provided the user may edit it and the
    ''' focused row's BILLEDAMOUNT is 0. A dialog result of True reloads the ledger and reselects
    ''' that record.
    ''' </summary>
    Private Sub ChangeTimeEntry()
        If dxgTimeLedger.GetSelectedRowHandles.Count <> 1 Then Exit Sub

        If IsAuthorisedOtherHandlers() = False Then Exit Sub

        Try
            If dxgTimeLedger.GetSelectedRowHandles.Count > 0 And dxgTimeLedger.GetFocusedRowCellValue("BILLEDAMOUNT") = 0 Then
                Dim iRecordID As Object = dxgTimeLedger.GetFocusedRowCellValue("RecordID")
                Dim oChangeTimeEntry As New ManageTimeEntryDialog(iRecordID)
                oChangeTimeEntry.Owner = Window.GetWindow(Me)
                Dim bSuccess As Boolean? = oChangeTimeEntry.ShowDialog()

                If bSuccess = True Then
                    LoadTimeLedger()
                    SelectDiaryItem(iRecordID)
                End If
                iRecordID = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Sub PrintFullLedger()
    End Sub

    Sub PrintFullLedgerNoMoney()
    End Sub

    Sub PrintWIPLedger()
    End Sub

    Sub PrintWIPLedgerNoMoney()
    End Sub

    Sub PrintWIPActivity()
    End Sub

    ''' <summary>
    ''' Returns False, after showing a message, when gCanChangeOtherPeoplesTimeEntries is disabled
    ''' and any selected row's HandlerCode differs from the current handler. Case is ignored, so
    ''' "abc" and "ABC" match. An exception during the check is swallowed, keeping whatever result
    ''' had been reached.
    ''' </summary>
    Private Function IsAuthorisedOtherHandlers() As Boolean
        Dim bReturnVal As Boolean = True

        Try
            If gCanChangeOtherPeoplesTimeEntries.IsEnabled = False Then
                For Each iRowHandle As Integer In dxgTimeLedger.GetSelectedRowHandles
                    If dxgTimeLedger.GetCellValue(iRowHandle, "HandlerCode").ToString.ToUpper <> CurrentUser.msCurrentHandler.ToUpper Then
                        bReturnVal = False
                    End If
                Next
            End If
        Catch
        End Try

        If bReturnVal = False Then
            Dim sOKButton As List(Of String) = New List(Of String)
            sOKButton.Add(KHSkin.GetResourceString("OkButton"))
            Dim iMsgBoxResult As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me),
                                                                    ResCode.GetResourceString("CannotMaintainOHTIE"),
                                                                    ResCode.GetResourceString("CannotMaintainOHTIEHeader"),
                                                                    MessageDialog.IconType.Exclamation,
                                                                    sOKButton,
                                                                    Nothing, 1)
        End If

        Return bReturnVal
    End Function

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The work runs once. The page is hidden first and its view name saved to the shared field
        ' for the next instance. Then both event subscriptions are removed so neither the selector
        ' nor the current matter keeps calling this page.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try

                msCurrentView = dxgTimeLedger_Search.GetViewName()
                dxgTimeLedger_Search.StoreCurrentView()

                If m_oMatterSelector IsNot Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                    m_oMatterSelector = Nothing
                End If

                ' The null checks let disposal go on even if the main window or its current matter
                ' is no longer set.
                If oMainWindow IsNot Nothing AndAlso oMainWindow.moCurrentMatter IsNot Nothing Then
                    RemoveHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf Me.CurrentMatterChanged
                End If

                m_oME = Nothing

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Running total used by grid_CustomSummary; it is reset at the start of each summary pass.
    ''' </summary>
    Dim sum As Decimal = 0

    ''' <summary>
    ''' Computes the custom CHARGE total. Start resets the sum, Calculate adds the field value of
    ''' each selected row, and Finalize publishes it. With rows charging 10, 20 and 30 and only the
    ''' first two selected, the total shows 30 with N formatting.
    ''' </summary>
    Private Sub grid_CustomSummary(sender As Object, e As DevExpress.Data.CustomSummaryEventArgs)
        If Equals(e.SummaryProcess, CustomSummaryProcess.Start) Then
            sum = 0
        End If
        If e.SummaryProcess = CustomSummaryProcess.Calculate Then
            If dxgTimeLedger IsNot Nothing Then
                If dxgTimeLedger.View IsNot Nothing Then
                    If dxgTimeLedger.View.IsRowSelected(e.RowHandle) Then
                        sum += CDec(e.FieldValue)
                    End If
                End If
            End If
        End If
        If e.SummaryProcess = CustomSummaryProcess.Finalize Then
            e.TotalValue = sum
        End If
    End Sub

    Private Sub grid_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs)
        ' Summaries are recalculated when the current item changes as well as when the selection
        ' changes, since selection membership drives the total.
        UpdateSummary()
    End Sub
    Private Sub UpdateSummary()
        If dxgTimeLedger IsNot Nothing Then
            dxgTimeLedger.UpdateTotalSummary()
            dxgTimeLedger.UpdateGroupSummary()
        End If
    End Sub

    ''' <summary>
    ''' Opens the empty-grid popup at the mouse only when the right click lands on a Border directly
    ''' inside the grid's DataPresenter, not in a column header, and the grid has no DataTable rows.
    ''' A populated grid never shows it.
    ''' </summary>
    Private Sub dxgTimeLedger_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dxgTimeLedger.MouseRightButtonUp
        Dim bCanShowPopup As Boolean = True
        Dim oCheckElement As Object = e.OriginalSource

        If TypeOf oCheckElement Is Border Then
            If TypeOf TryCast(oCheckElement, Border).Parent Is ColumnHeaderDockPanel Then
            Else
                If TypeOf VisualTreeHelper.GetParent(oCheckElement) Is DataPresenter Then
                    If dxgTimeLedger.ItemsSource IsNot Nothing AndAlso
                        TypeOf dxgTimeLedger.ItemsSource Is DataTable AndAlso
                        TryCast(dxgTimeLedger.ItemsSource, DataTable).Rows IsNot Nothing AndAlso
                        TryCast(dxgTimeLedger.ItemsSource, DataTable).Rows.Count > 0 Then
                        bCanShowPopup = False
                    End If

                    If bCanShowPopup = True Then
                        pEmptyGrid.Placement = Controls.Primitives.PlacementMode.Mouse
                        pEmptyGrid.IsOpen = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub gEmptyGrid_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gEmptyGrid.MouseLeave
        ' Leaving the popup's content closes it.
        pEmptyGrid.IsOpen = False
    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuViewLog.Click
        ' Closes the popup and calls FWDoEvents before the modal log dialog opens; an error is
        ' logged rather than shown.
        pEmptyGrid.IsOpen = False
        FWDoEvents()

        Try
            Dim oLogViewer As New ViewTimeEntryLogsDialog
            oLogViewer.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
End Class
