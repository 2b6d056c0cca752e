' Shows the account ledger for one matter in a DevExpress grid and keeps the main window's ribbon
' in step with that matter. ReloadPage and the matter-selector handler take a matter code and run
' LoadTasks, which fills the grid and the reserve, undertaking and WIP fields. They also fetch the
' fee totals into the ribbon labels. The page works only while visible: it attaches to the top
' bar's matter selector on reload and detaches when hidden or disposed. The grid view name is kept
' in shared fields so it carries over between matter changes and page instances. Double-clicking a
' row opens a batch dialog, a narrative message or the external billing guide, and the export
' buttons write the grid to PDF, text, RTF or Excel.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports KHNetworkSecurity.NetworkSecurity
Imports DevExpress.Xpf.Printing
Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting
Imports KHCommonControls.SharedProc
Imports KHSkins.KHSkin


Public Class ACLedgerPageSAM4
    'IDisposable
    Implements IDisposable, ICenterForm

    ''' <summary>
    ''' Filled by LoadMatters. Dispose treats a non-null table as the cue to save the current grid
    ''' view before releasing it.
    ''' </summary>
    Public dtMatters As New DataTable
    Private WithEvents m_oME As System.Windows.Window
    ''' <summary>
    ''' Set only while the page is visible (ReloadPage). CurrentMatterChanged and the selector
    ''' handler both test it, so a hidden page ignores matter changes.
    ''' </summary>
    Dim m_oMatterSelector As MatterSelector
    ''' <summary>
    ''' When True, ReloadPage keeps a code already placed in msCurrentMatterCode and falls back to
    ''' the main window's current matter only if it is empty. When False, every reload takes the
    ''' current matter.
    ''' </summary>
    Public mbUsePresetMatterCode As Boolean
    Public msCurrentMatterCode As String
    ''' <summary>
    ''' Shared across instances. AddComment and CreateFNL read it after their dialogs close and pass
    ''' it to SelectItem, which highlights the row whose LRef equals it.
    ''' </summary>
    Public Shared oRefNumber As Integer

    ''' <summary>
    ''' When False, ReloadPage leaves the ribbon buttons alone. The matter-selector handler does not
    ''' consult this flag.
    ''' </summary>
    Public ChangeRibbonBar As Boolean = True

    Private ciUSA As New CultureInfo("en-US")
    Private ciEUR As New CultureInfo("fr-FR", False)
    Public listStatus As New List(Of MatterCodes)

    ''' <summary>
    ''' Shared, so only the first LoadTasks of the whole session applies the default grid view.
    ''' Every later load, in this or any new page instance, restores msCurrentView.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Shared view name saved by CurrentMatterChanged and Dispose, and restored by LoadTasks once
    ''' bLoadedBefore is set.
    ''' </summary>
    Private Shared msCurrentView As String = String.Empty

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        SetControlAccess(Me)
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    Public Sub New()

        ' This is a static DevExpress switch, so it affects every grid control. It is set before
        ' InitializeComponent so the grids built here already see it.
        DevExpress.Xpf.Grid.DataControlBase.AllowInfiniteGridSize = True

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        dxgACLedger_Search.oGrid = dxgACLedger
        ' The search bar needs both the grid it filters and this page before it can store or
        ' restore views.
        dxgACLedger_Search.oOwner = Me

        If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
            ' Subscribed once per instance. Dispose removes the same handler so the main window
            ' does not keep this page alive.
            AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
        End If
    End Sub

    ''' <summary>
    ''' Clears any search text so it is not applied to the next matter's rows. It also saves the
    ''' view name into the shared field, so the reload that LoadTasks performs puts the same layout
    ''' back.
    ''' </summary>
    Private Sub CurrentMatterChanged()
        dxgACLedger_Search.txtSearch.Text = ""
        dxgACLedger.View.SearchString = ""
        msCurrentView = dxgACLedger_Search.GetViewName()
        dxgACLedger_Search.StoreCurrentView()

        ' Reloads only when visible and attached to a selector; otherwise the next ReloadPage
        ' picks up the new matter.
        If Me.Visibility = Windows.Visibility.Visible AndAlso Not m_oMatterSelector Is Nothing Then
            m_oMatterSelector_NewMatterSelected(Globals.oMainWindow.moCurrentMatter.MatterCode)
        End If
    End Sub

    Private Sub UserControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Called by the host whenever the page should refresh. A hidden page only detaches from the
    ''' selector, and any error is logged rather than thrown.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        Try
            If Me.Visibility = Windows.Visibility.Visible Then

                If Not mbUsePresetMatterCode Then
                    msCurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                Else
                    If String.IsNullOrEmpty(msCurrentMatterCode) Then
                        msCurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                    End If
                End If

                Try
                    ' The handler is removed before being added so repeated reloads never leave
                    ' two subscriptions on the same selector. The empty Catch keeps a failure here
                    ' from stopping the reload.
                    If Not m_oMatterSelector Is Nothing Then RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                Catch
                End Try

                ' The selector is fetched afresh each time, in case the top bar now holds a
                ' different instance.
                m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
                Try
                    If Not m_oMatterSelector Is Nothing Then AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                Catch
                End Try

                ' The ledger is loaded before the ribbon update and the finance query, so the grid
                ' is filled even if those later steps fail.
                LoadTasks(msCurrentMatterCode)
                LoadMatters()

                ' The codes are compared after trimming and lower-casing, so " ab12 " matches
                ' "AB12". The ribbon buttons are touched only when the page shows the main
                ' window's current matter.
                If msCurrentMatterCode.Trim.ToLower = Globals.oMainWindow.moCurrentMatter.MatterCode.Trim.ToLower And ChangeRibbonBar = True Then
                    ' A closed matter hides time recording, add comment and set client reserve on
                    ' the ribbon, plus the page's own comment buttons; an open matter shows them
                    ' all.
                    If Globals.oMainWindow.moCurrentMatter.Closed Then
                        Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Hidden
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Hidden
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Hidden
                        bAddComment.IsVisible = False
                        bRemoveComment.IsVisible = False

                    Else
                        Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Visible
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Visible
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Visible
                        bAddComment.IsVisible = True
                        bRemoveComment.IsVisible = True
                    End If
                End If

                Dim oParams(0) As System.Data.OleDb.OleDbParameter
                oParams(0) = New System.Data.OleDb.OleDbParameter("@Code", msCurrentMatterCode)
                ' The GetFNLMatters query returns the finance totals. Only its first row is read,
                ' into the ribbon's fee, outlay, VAT and total labels.
                Dim oFinanceData As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetFNLMatters"), oParams)

                'stop if no data retrieved, thus prevent throwing errors
                If oFinanceData Is Nothing Then Exit Sub

                ' With no rows, the labels keep whatever the previous matter left in them.
                If oFinanceData.Rows.Count > 0 Then
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblFees.Content = oFinanceData.AsEnumerable(0)("FNLFees").ToString().Trim()
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblOutlay.Content = oFinanceData.AsEnumerable(0)("FNLOutlay").ToString().Trim()
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblVat.Content = oFinanceData.AsEnumerable(0)("FNLVat").ToString().Trim()
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblTotal.Content = oFinanceData.AsEnumerable(0)("FNLTotal").ToString().Trim()
                End If

                oFinanceData = Nothing
                oParams = Nothing
            Else
                Try
                    ' A hidden page drops its selector so selections made elsewhere do not reload
                    ' it in the background.
                    If Not m_oMatterSelector Is Nothing Then RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                Catch
                End Try

                m_oMatterSelector = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the top bar selects another matter. It reloads the grid and finance labels for
    ''' that code but, unlike ReloadPage, it neither reloads dtMatters nor checks ChangeRibbonBar.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)
        ' Both conditions are needed: ReloadPage attaches the handler only while the page is
        ' visible, but the page may have been hidden since then.
        If Not m_oMatterSelector Is Nothing AndAlso Me.Visibility = Windows.Visibility.Visible Then
            NewMatterSelected()

            ' This overwrites any preset code, so a later ReloadPage with mbUsePresetMatterCode
            ' set keeps the matter picked here.
            msCurrentMatterCode = sMatterCode

            LoadTasks(msCurrentMatterCode)

            If msCurrentMatterCode.Trim.ToLower = Globals.oMainWindow.moCurrentMatter.MatterCode.Trim.ToLower Then
                If Globals.oMainWindow.moCurrentMatter.Closed Then
                    Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Hidden
                    Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Hidden
                    Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Hidden
                    bAddComment.IsVisible = False
                    bRemoveComment.IsVisible = False

                Else
                    Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Visible
                    Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Visible
                    Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Visible
                    bAddComment.IsVisible = True
                    bRemoveComment.IsVisible = True
                End If
            End If

            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@Code", msCurrentMatterCode)
            Dim oFinanceData As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetFNLMatters"), oParams)

            ' This checks for Nothing and for zero rows in one test instead of exiting early as
            ' ReloadPage does, so the handler always reaches its end.
            If Not oFinanceData Is Nothing AndAlso oFinanceData.Rows.Count > 0 Then
                Globals.oMainWindow.MainRibbonBar.grbHome.lblFees.Content = oFinanceData.AsEnumerable(0)("FNLFees").ToString().Trim()
                Globals.oMainWindow.MainRibbonBar.grbHome.lblOutlay.Content = oFinanceData.AsEnumerable(0)("FNLOutlay").ToString().Trim()
                Globals.oMainWindow.MainRibbonBar.grbHome.lblVat.Content = oFinanceData.AsEnumerable(0)("FNLVat").ToString().Trim()
                Globals.oMainWindow.MainRibbonBar.grbHome.lblTotal.Content = oFinanceData.AsEnumerable(0)("FNLTotal").ToString().Trim()
            End If

            oFinanceData = Nothing
            oParams = Nothing
        End If
    End Sub

    Private Sub bAddComment_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddComment()
    End Sub

    Private Sub bRemoveComment_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Removes the comment of the focused row through its LREF, then reloads the page.
        Dim oRow As DataRowView

        Try
            Dim oSelectedRecs As IList = dxgACLedger.SelectedItems
            oRow = dxgACLedger.GetFocusedRow
            ' With nothing selected the handler stops before touching the row. The focused row is
            ' still what decides the action.
            If oSelectedRecs.Count = 0 Then Exit Sub
            Try
                ' Ledger transaction types R, P, I, B, J and T fall through empty cases and are
                ' left unchanged. Only rows of any other type have their comment removed.
                Select Case oRow("Type").ToString()
                    Case "R"
                    Case "P"
                    Case "I"
                    Case "B"
                    Case "J"
                    Case "T"
                    Case Else
                        ' Group Items Dont change type, so only the lref on the individual batch item matters.
                        Dim oPArams As System.Data.OleDb.OleDbParameter() = New System.Data.OleDb.OleDbParameter(0) {}
                        oPArams(0) = New System.Data.OleDb.OleDbParameter("@LREF", oRow("LREF").ToString)
                        moKHD.ExecuteNonQuery(GetSQLStatement("RemoveMatterLedgerComment"), oPArams, True)
                        oPArams = Nothing

                End Select
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            ' Reloading is the only refresh here; the removed row's comment disappears once
            ' LoadTasks refetches the ledger.
            ReloadPage()
            oRow = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bExportPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportPDF.ItemClick

        Dim oFileType As Integer
        oFileType = 0
        SaveFile(oFileType)

    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportExcel.ItemClick

        SaveFile(3)

    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportTxt.ItemClick

        SaveFile(1)

    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExportRTF.ItemClick

        SaveFile(2)

    End Sub

    ''' <summary>
    ''' Export codes are 0 PDF, 1 text, 2 RTF and 3 Excel, matching the four export buttons. A
    ''' cancelled dialog writes nothing, and any failure shows the "cannot create file" message
    ''' instead of being logged.
    ''' </summary>
    Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim saveFileDialog = New SaveFileDialog()
            ' Only the Excel filter has a second entry, so for Excel this preselects the .xlsx
            ' choice.
            saveFileDialog.FilterIndex = 2
            saveFileDialog.RestoreDirectory = True
            Select Case FileType
                Case 0
                    saveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1
                    saveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2
                    saveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3
                    saveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' Win32Wrapper lets the WinForms dialog take this WPF page's window as its owner.
            If saveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = DialogResult.OK Then
                Me.dxgACLedgerView.AllowBestFit = True
                Dim sPath As String = ""
                sPath = saveFileDialog.FileName

                Select Case FileType
                    Case 0
                        'PDF
                        Dim p_oPrintableControlLink As New PrintableControlLink(Me.dxgACLedgerView)
                        p_oPrintableControlLink.Landscape = True
                        p_oPrintableControlLink.PaperKind = PaperKind.B4
                        p_oPrintableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        p_oPrintableControlLink.CreateDocument()
                        p_oPrintableControlLink.ExportToPdf(sPath)

                    Case 1
                        'text file
                        Me.dxgACLedgerView.ExportToText(sPath)


                    Case 2
                        'rtf file
                        Dim p_oPrintableControlLink As New PrintableControlLink(Me.dxgACLedgerView)
                        p_oPrintableControlLink.Landscape = True
                        p_oPrintableControlLink.PaperKind = PaperKind.B4
                        p_oPrintableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        p_oPrintableControlLink.CreateDocument()
                        p_oPrintableControlLink.ExportToRtf(sPath)

                    Case 3
                        'excel file
                        Dim stringSplit As String()
                        ' The format is chosen from the text after the last dot. "Ledger.XLS"
                        ' splits into {"Ledger","XLS"} and is written as XLS; "Ledger.xlsx", or a
                        ' name with no dot, is written as XLSX.
                        stringSplit = sPath.Split(".")
                        If stringSplit(stringSplit.Length - 1).ToLower = "xls" Then
                            Me.dxgACLedgerView.ExportToXls(sPath)
                        Else
                            Me.dxgACLedgerView.ExportToXlsx(sPath)
                        End If
                End Select


                Dim np As String = sPath.Trim
                ' After export the file is handed to Process.Start to be opened, but only if it
                ' exists on disk.
                If FileExists(np) Then System.Diagnostics.Process.Start(sPath)

                Me.dxgACLedgerView.AllowBestFit = True

                sPath = Nothing

            End If

            saveFileDialog = Nothing

        Catch ex As Exception
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("FileCannotCreate"), GetResourceString("AccountLedger"), MessageDialog.IconType.Question, oButtons)
        End Try

    End Sub

    Private Sub dxgACLedgerView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgACLedgerView.RowDoubleClick
        OpenLedgerForm()
    End Sub

    ''' <summary>
    ''' The grid's unbound columns get their values, such as running balances, from
    ''' CalculatingGridRunningBalances, which receives this grid as context.
    ''' </summary>
    Private Sub dxgACLedger_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs) Handles dxgACLedger.CustomUnboundColumnData
        CalculatingGridRunningBalances(sender, e, dxgACLedger)
    End Sub

    ''' <summary>
    ''' Fetches the ledger for one matter with GetMatterLedger. Table 0 is bound to the grid, and
    ''' the first row of table 1 feeds the reserve, undertaking and WIP fields.
    ''' </summary>
    Private Sub LoadTasks(Optional MatterCode As String = "")
        Try

            Dim oDataSet As New DataSet
            Dim oParams() As System.Data.OleDb.OleDbParameter
            oParams = New System.Data.OleDb.OleDbParameter() {
                New System.Data.OleDb.OleDbParameter("@MatterCode", MatterCode)}
            oDataSet = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetMatterLedger"), oParams, True)

            If Not oDataSet Is Nothing Then
                If oDataSet.Tables.Count > 0 Then
                    Me.dxgACLedger.ItemsSource = oDataSet.Tables(0)

                    If oDataSet.Tables(1).Rows.Count > 0 Then
                        ' An empty ClientMin shows as "0.00"; otherwise the raw value is shown.
                        lClientACReserved.Text = If(String.IsNullOrEmpty(oDataSet.Tables(1).Rows(0)("ClientMin").ToString), "0.00", oDataSet.Tables(1).Rows(0)("ClientMin"))
                        Dim iUnder As Integer = Convert.ToInt32(oDataSet.Tables(1).Rows(0)("Undertakings"))
                        ' For example, Undertakings = 3 shows "3 Undertaking(s)". Zero or less
                        ' hides the text, but Hidden keeps its layout space.
                        If iUnder > 0 Then
                            tbUndertakings.Visibility = Windows.Visibility.Visible
                            tbUndertakings.Text = iUnder.ToString + " Undertaking(s)"
                        Else
                            tbUndertakings.Visibility = Windows.Visibility.Hidden
                        End If

                        ' WIP is written only when ColumnSafeToUse returns 0 for that column in
                        ' table 1, row 0. Otherwise the box keeps its previous text.
                        If ColumnSafeToUse(oDataSet, "WIP", 1, 0) = 0 Then
                            teMatterWIP.Text = oDataSet.Tables(1).Rows(0)("WIP").ToString
                        End If
                    End If
                End If
            End If

            oDataSet = Nothing
            oParams = Nothing

            Dim oCols As DevExpress.Xpf.Grid.GridColumn
            ' Each column is made unfocusable and given a name derived from its field name. A
            ' column that rejects either step is skipped without stopping the loop.
            For Each oCols In Me.dxgACLedger.Columns
                Try
                    oCols.AllowFocus = False
                    oCols.Name = MakeFieldNameValid(oCols.FieldName)
                Catch
                End Try
            Next

            ' Focus and selection are reset so no row or cell from the previous load stays
            ' current. Setting column 0 and then Nothing is how the current column is cleared.
            Me.dxgACLedger.CurrentItem = Nothing
            Me.dxgACLedger.CurrentColumn = dxgACLedger.Columns.Item(0)
            Me.dxgACLedger.CurrentColumn = Nothing
            Me.dxgACLedger.SelectedItem = Nothing

            ' The view is restored after the columns are renamed, since saved views refer to the
            ' grid's columns.
            If bLoadedBefore = True Then
                dxgACLedger_Search.SetView(msCurrentView)
            Else
                dxgACLedger_Search.SetDefaultView()
            End If

            bLoadedBefore = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the GetMatters result, or Nothing after logging if the query throws.
    ''' </summary>
    Function GetMatters() As DataTable
        Try
            Return moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetMatters"))
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    Sub LoadMatters()
        Try
            dtMatters = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetMatters"))
            Dim oMatterDetailData As New MatterDetailData
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the batch data set for the given batch number (0 if omitted), or Nothing after
    ''' logging on error. OpenLedgerForm uses Nothing to choose its comment path.
    ''' </summary>
    Function GetBatchDetails(Optional iBatchNo As Integer = 0) As DataSet
        Try
            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            Dim oDatset As DataSet
            oParams = New System.Data.OleDb.OleDbParameter() {
                New System.Data.OleDb.OleDbParameter("@BatchNo", iBatchNo)}
            oDatset = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBatchDetails"), oParams, True)
            Return oDatset
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shows the add-comment dialog for the current matter, reloads the page whatever the dialog
    ''' result, then tries to select the row whose LRef is in oRefNumber.
    ''' </summary>
    Sub AddComment()
        Try

            Dim oForm As New MaintenanceNotificationDialog(1, "Add Comment", msCurrentMatterCode, "")
            oForm.Owner = Window.GetWindow(Me)
            oForm.ShowDialog()
            ReloadPage()
            SelectItem(oRefNumber)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The grid is reloaded and a row reselected only when the dialog returns True; a cancelled
    ''' dialog leaves the page as it was.
    ''' </summary>
    Sub CreateFNL()
        Try

            Dim oForm As New CreateFNL(0, "", "", "", Decimal.Zero, Decimal.Zero, Decimal.Zero, "", "", "")
            oForm.Owner = Window.GetWindow(Me)
            oForm.ShowDialog()

            If oForm.DialogResult = True Then
                ReloadPage()
                SelectItem(oRefNumber)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans visible rows in display order and stops at the first data row whose LRef equals nLRef.
    ''' Group rows are skipped because they have no LRef. If no row matches, the current selection
    ''' is left as it was.
    ''' </summary>
    Sub SelectItem(ByVal nLRef As Integer)
        ' Select an Item in the Grid by LRef
        If Not Me.dxgACLedger.ItemsSource Is Nothing Then
            If dxgACLedger.VisibleRowCount <> 0 Then

                Dim i As Integer = 0
                Dim bFound As Boolean = False
                Dim nHandle As Integer = 0
                For i = 0 To dxgACLedger.VisibleRowCount - 1
                    nHandle = dxgACLedger.GetRowHandleByVisibleIndex(i)
                    If Not dxgACLedger.IsGroupRowHandle(nHandle) AndAlso dxgACLedger.GetCellValue(nHandle, "LRef") = nLRef Then
                        bFound = True
                        Exit For
                    End If
                Next

                If bFound Then
                    ' The old selection is cleared one item at a time before the match is
                    ' selected, so exactly one row ends up selected.
                    While dxgACLedger.SelectedItems.Count > 0
                        dxgACLedger.SelectedItems.Remove(dxgACLedger.SelectedItems(0))
                    End While
                    dxgACLedger.SelectItem(nHandle)
                    dxgACLedger.View.Focus()
                    ' The view is focused first and then the focused row is set, so keyboard focus
                    ' lands on the matched row.
                    dxgACLedger.View.FocusedRowHandle = nHandle
                End If
                i = 0
                bFound = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chooses what a double-click opens. A row of type R, P, I, B, J or T with a non-zero BatchNo
    ''' opens its batch dialog. Every other row falls to the narrative message or the billing guide.
    ''' </summary>
    Private Sub OpenLedgerForm()
        Try
            If dxgACLedger.VisibleRowCount = 0 Then Exit Sub 'make sure a row is selected
            Dim oRow As DataRowView
            oRow = dxgACLedger.GetFocusedRow()
            Dim oButtons As New List(Of String)
            oButtons.Add("Close")

            Dim oData As DataSet = Nothing
            Dim Ltype As String = String.Empty

            If Not (IsDBNull(oRow("Type"))) Then
                Ltype = oRow("Type").ToString()
            End If

            If Not (IsDBNull(oRow("BatchNo"))) Then
                Try
                    ' Any conversion error is swallowed here, leaving oData Nothing so the row is
                    ' treated as a plain comment.
                    If Not CInt(oRow("BatchNo").ToString) = 0 Then
                        Select Case Ltype
                            Case "R", "P", "I", "B", "J", "T"
                                oData = GetBatchDetails(CInt(oRow("BatchNo").ToString))
                            Case Else

                        End Select
                    End If
                Catch
                End Try

            End If

            If oData Is Nothing Then
                Dim iFcon As Integer = 0
                Dim sNarrative As String = String.Empty
                Dim sMatter As String = String.Empty
                Dim sReference As String = String.Empty


                If Not (IsDBNull(oRow("Pref"))) Then
                    Try
                        iFcon = CInt(oRow("Pref"))
                    Catch
                    End Try
                End If

                If Not (IsDBNull(oRow("Narrative"))) Then
                    Try
                        sNarrative = oRow("Narrative").ToString()
                    Catch
                    End Try
                End If

                If Not (IsDBNull(oRow("Matter"))) Then
                    Try
                        sMatter = oRow("Matter").ToString()
                    Catch
                    End Try
                End If

                If Not (IsDBNull(oRow("Reference"))) Then
                    Try
                        sReference = oRow("Reference").ToString()
                    Catch
                    End Try
                End If

                'If we have a flag set against a time entry
                'see if we want to run the Billing Guide to bring up NRR
                If Not iFcon = 0 Or sNarrative.IndexOf("See Matter:", 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    ShowMessage(Window.GetWindow(Me), "Narrative: " + oRow("Narrative").ToString(), GetResourceString("CommentsHeader"), MessageDialog.IconType.Information, oButtons)

                Else
                    Dim sBillingGuideProgram As String = ""
                    ' The program lives in a WinDevPrograms folder beside this assembly's UNC
                    ' path. BringLocalSamUpToDate runs on that folder before the executable path
                    ' is built.
                    sBillingGuideProgram = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly.Location)), "WinDevPrograms")
                    BringLocalSamUpToDate(sBillingGuideProgram)
                    sBillingGuideProgram = System.IO.Path.Combine(sBillingGuideProgram, "BillingGuidePaid.exe")

                    Dim oArguments As List(Of String) = New List(Of String)
                    oArguments.Add(GetResourceString("AllOrSingleBillingGuideAll"))
                    oArguments.Add(GetResourceString("AllOrSingleBillingGuideSingle"))

                    Dim sLastBillingGuideOpt As String = GetConfigurationSetting("LastSelectedBillingGuideOption")

                    ' The stored choice is normalised so any value other than "1" becomes "2".
                    ' This keeps CInt from failing and gives the dialog a valid default button.
                    If String.IsNullOrEmpty(sLastBillingGuideOpt) Then
                        sLastBillingGuideOpt = "2"
                    Else
                        If Not sLastBillingGuideOpt = "1" Then sLastBillingGuideOpt = "2"
                    End If
                    Dim iDefaultBillingGuideOpt As Integer = CInt(sLastBillingGuideOpt)
                    Dim iBillingGuideOption As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("AllOrSingleBillingGuide", Globals.MatterLabel), GetResourceString("AllOrSingleBillingGuideHeader"), MessageDialog.IconType.Question, oArguments, , iDefaultBillingGuideOpt)
                    Dim oStartInfo As System.Diagnostics.ProcessStartInfo
                    ' A return of 1 saves "1" and passes only /MatterCode. Any other return saves
                    ' "2" and adds /billno with the row's Reference, so the guide opens at that
                    ' bill.
                    If iBillingGuideOption = 1 Then
                        SetConfigurationSetting("LastSelectedBillingGuideOption", "1")
                        oStartInfo = New System.Diagnostics.ProcessStartInfo(sBillingGuideProgram, "/MatterCode=" & sMatter)
                    Else
                        SetConfigurationSetting("LastSelectedBillingGuideOption", "2")
                        oStartInfo = New System.Diagnostics.ProcessStartInfo(sBillingGuideProgram, "/MatterCode=" & sMatter & " /billno=" & sReference)
                    End If
                    oStartInfo.WindowStyle = ProcessWindowStyle.Normal
                    Dim oProcess As System.Diagnostics.Process = Nothing
                    Try
                        oProcess = New System.Diagnostics.Process()
                        oProcess.StartInfo = oStartInfo
                        If oProcess.Start Then
                            ' This blocks until the billing guide exits, with the ledger's window
                            ' as the owner context, so the user returns to the ledger afterwards.
                            WaitForProcessToExit.DoWaitForProcessToExit(oProcess, Window.GetWindow(dxgACLedger))
                        End If
                        '  the following code is only reached after the process exits.
                        Try
                            oProcess.Close()
                        Catch
                        End Try
                        Try
                            oProcess.Dispose()
                        Catch
                        End Try
                        oProcess = Nothing

                    Catch
                        ' If starting or waiting throws after the process object exists, the code
                        ' still waits for it to exit and releases it before carrying on.
                        If Not oProcess Is Nothing Then
                            Try
                                WaitForProcessToExit.DoWaitForProcessToExit(oProcess, Window.GetWindow(dxgACLedger))
                            Catch
                            End Try
                            Try
                                oProcess.Close()
                            Catch
                            End Try
                            Try
                                oProcess.Dispose()
                            Catch
                            End Try
                            oProcess = Nothing
                        End If
                    End Try
                End If
            Else


                Dim oLedgerForm As Object = Nothing
                ' Globals.IsSAM4 selects between two dialog families for the same type letters.
                ' Any type outside R, P, I, B, J and T opens nothing.
                If Not Globals.IsSAM4 Then
                    Select Case oRow("Type").ToString()
                        Case "R"
                            oLedgerForm = New LedgerLodgementWindow(oData)
                        Case "P"
                            oLedgerForm = New ChequePaymentWindow(oData)
                        Case "I"
                            oLedgerForm = New InvoiceCreditNoteDialog2(oData)
                        Case "B"
                            oLedgerForm = New BankDetailWindow(oData)
                        Case "J"
                            oLedgerForm = New LedgerJournalsDialog(oData)
                        Case "T"
                            oLedgerForm = New BankTransferWindow2(oData)
                        Case Else
                            ' Group Items Dont change type, so only the lref on the individual batch item matters.

                    End Select
                Else
                    Select Case oRow("Type").ToString()
                        Case "R"
                            oLedgerForm = New LedgerLodgementDialog(oData)
                        Case "P"
                            oLedgerForm = New LedgerChequePaymentDialog(oData)
                        Case "I"
                            oLedgerForm = New InvoiceCreditNoteDialog(oData)
                        Case "B"
                            oLedgerForm = New PurchaseBillMaintenanceDialog(oData)
                        Case "J"
                            oLedgerForm = New LedgerJournalDialog(oData)
                        Case "T"
                            oLedgerForm = New BankTransferWindow(oData)
                        Case Else
                            ' Group Items Dont change type, so only the lref on the individual batch item matters.

                    End Select
                End If

                ' The form is late-bound, so Owner and ShowDialog are resolved at run time on
                ' whichever dialog was created.
                If Not oLedgerForm Is Nothing Then
                    oLedgerForm.Owner = Window.GetWindow((Me))
                    oLedgerForm.ShowDialog()
                    oLedgerForm = Nothing
                End If

            End If
            oRow = Nothing
            oButtons = Nothing
            oData = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    'IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated calls harmless. The managed clean-up below runs only on the
        ' first call with disposing True.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' The page is collapsed first, so handlers that check Visibility ignore any
                    ' event that arrives during tear-down.
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try

                If Not dtMatters Is Nothing Then
                    ' The view is saved into the shared fields before the table is released, so
                    ' the next page instance restores the same layout.
                    msCurrentView = dxgACLedger_Search.GetViewName()
                    dxgACLedger_Search.StoreCurrentView()
                    dtMatters.Dispose()
                End If
                dtMatters = Nothing

                Try
                    If Not m_oMatterSelector Is Nothing Then RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                Catch
                End Try

                m_oMatterSelector = Nothing
                m_oME = Nothing

                Try
                    If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
                        ' This detaches the handler added in the constructor, so the main window's
                        ' matter object no longer refers to this page.
                        RemoveHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                    End If
                Catch
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean

    ' Ce code est ajouté par Visual Basic pour implémenter de manière correcte le modèle Supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Ajoutez du code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        ' Finalization is suppressed because clean-up has already run through Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
