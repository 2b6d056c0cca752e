' Shows the account ledger for one matter in a DevExpress grid, with summary totals, ribbon-button
' visibility, adding and removing comments, export to file, and drill-down from a row into a batch
' dialog or an external billing guide program. ReloadPage, called through ICenterForm, chooses the
' matter code, subscribes to the top bar's matter selector, loads the ledger through LoadTasks and
' the matter list through LoadMatters, then sets the ribbon controls from the matter's closed
' state and fills the FNL totals. Later matter changes arrive either from the main window's
' current matter (CurrentMatterChanged) or from the selector
' (m_oMatterSelector_NewMatterSelected), and both reload the grid for the new code. The Shared
' fields bLoadedBefore and msCurrentView are common to every instance of the page, so a newly
' created page restores the last grid view instead of the default one. Dispose saves the current
' view and removes both event subscriptions.
Imports System.Reflection
Imports System.IO
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Printing


Partial Public Class ACLedgerPage
    Implements System.IDisposable
    Implements ICenterForm

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Only reapplies per-user access rules to this page's controls; no data is reloaded.
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Left empty; the bClearPreview flag has no effect on this page.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub


    ''' <summary>
    ''' Filled by LoadMatters. Dispose uses its non-Nothing state to decide whether to save the
    ''' current grid view name.
    ''' </summary>
    Public dtMatters As New DataTable
    ''' <summary>
    ''' Shared by all instances. It stays False until LoadTasks first succeeds; after that, every
    ''' load restores msCurrentView instead of applying the default view.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Shared name of the last grid view. It is captured when the current matter changes and when a
    ''' page is disposed, and LoadTasks reapplies it.
    ''' </summary>
    Private Shared msCurrentView As String = String.Empty
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Selector taken from the main window's top bar. It is held only while the page is visible
    ''' after ReloadPage, so its handler can be removed later; it is Nothing when the page is
    ''' hidden.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector

    ''' <summary>
    ''' When True, ReloadPage keeps an existing msCurrentMatterCode instead of following the main
    ''' window's current matter.
    ''' </summary>
    Public mbUsePresetMatterCode As Boolean
    Public msCurrentMatterCode As String

    ''' <summary>
    ''' Shared LRef value that AddComment and CreateFNL pass to SelectItem after their dialog closes
    ''' and the page reloads.
    ''' </summary>
    Public Shared oRefNumber As Integer

    ''' <summary>
    ''' When False, ReloadPage leaves the ribbon buttons alone. The selector handler ignores this
    ''' flag.
    ''' </summary>
    Public ChangeRibbonBar As Boolean = True

    Public listStatus As List(Of MatterCodes) = New List(Of MatterCodes)
    Private ciUSA As New Globalization.CultureInfo("en-US")
    Private ciEUR As New Globalization.CultureInfo("fr-FR", False)
    Sub New()
        ' This is a static grid setting, so it is set before InitializeComponent creates the grid.
        DataControlBase.AllowInfiniteGridSize = True

        ' This call is required by the designer.
        InitializeComponent()
        ' Gives the search control the grid it filters and this page as its owner.
        dxgACLedger_Search.oGrid = dxgACLedger
        dxgACLedger_Search.oOwner = Me


        ' Subscribes to changes of the main window's current matter only when both objects already
        ' exist. Dispose removes this handler.
        If Not Globals.oMainWindow Is Nothing Then
            If Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
                AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clears the search text and saves the current view name so that the reload triggered here
    ''' restores the same view.
    ''' </summary>
    Private Sub CurrentMatterChanged()

        dxgACLedger_Search.txtSearch.Text = ""
        dxgACLedger.View.SearchString = ""
        ' Must run before the reload below, because LoadTasks reads msCurrentView through SetView.
        msCurrentView = dxgACLedger_Search.GetViewName()
        dxgACLedger_Search.StoreCurrentView()

        'always reload if I'm visible
        If Visibility = Windows.Visibility.Visible Then
            ' m_oMatterSelector is set only by ReloadPage while the page is visible. A page that
            ' was never reloaded while visible therefore ignores matter changes.
            If Not m_oMatterSelector Is Nothing Then
                ' Reuses the selector handler so the new matter follows the same reload path as a
                ' selection made in the top bar.
                m_oMatterSelector_NewMatterSelected(Globals.oMainWindow.moCurrentMatter.MatterCode)
            End If
        End If

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Reloads only while visible. When hidden, it unsubscribes from the selector so selector
    ''' events cannot trigger loads for a page nobody sees. All errors are logged, not rethrown.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

        Try
            If Visibility = Windows.Visibility.Visible Then
                ' Normally follows the main window's matter. With a preset code, the main window's
                ' matter is used only when no code has been set yet.
                If mbUsePresetMatterCode = False Then
                    msCurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                Else
                    If String.IsNullOrEmpty(msCurrentMatterCode) = True Then msCurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                End If

                ' Removes the handler before adding it again, so repeated reloads never attach the
                ' same handler twice to the selector.
                Try
                    If Not m_oMatterSelector Is Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try

                m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
                Try
                    If Not m_oMatterSelector Is Nothing Then
                        AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try

                LoadTasks(msCurrentMatterCode)
                LoadMatters()
                ' Ribbon buttons are toggled only when this page shows the main window's matter.
                ' Both codes are trimmed and lower-cased, so " ab12 " matches "AB12".
                If msCurrentMatterCode.Trim.ToLower = Globals.oMainWindow.moCurrentMatter.MatterCode.Trim.ToLower And ChangeRibbonBar = True Then

                    ' On a closed matter, time recording, add-comment and client-reserve ribbon
                    ' items are hidden, together with the page's own comment buttons.
                    If Globals.oMainWindow.moCurrentMatter.Closed = True Then
                        Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Collapsed
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Collapsed
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Collapsed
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

                ' Loads the FNL fee, outlay, VAT and total figures for the ribbon labels. If the
                ' query returns Nothing the method stops here; if it returns no rows the labels
                ' keep their previous values.
                Dim pFNL() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", msCurrentMatterCode)}
                Dim dtFNL As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetFNLMatters"), pFNL)
                If dtFNL Is Nothing Then Exit Sub
                If dtFNL.Rows.Count > 0 Then
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblFees.Content = dtFNL(0)("FNLFees").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblOutlay.Content = dtFNL(0)("FNLOutlay").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblVat.Content = dtFNL(0)("FNLVat").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblTotal.Content = dtFNL(0)("FNLTotal").ToString.Trim
                End If
                dtFNL = Nothing
                pFNL = Nothing
            Else
                ' Page is hidden: drop the selector subscription so this page no longer reacts to
                ' selections.
                Try
                    If Not m_oMatterSelector Is Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try
                m_oMatterSelector = Nothing

            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a selection made in the top bar, but only while subscribed and visible. Unlike
    ''' ReloadPage, it does not reload dtMatters, ignores ChangeRibbonBar, and does not stop early
    ''' when the FNL query returns Nothing.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(sMatterCode As String)
        If Not m_oMatterSelector Is Nothing Then
            If Visibility = Windows.Visibility.Visible Then

                Globals.NewMatterSelected()
                msCurrentMatterCode = sMatterCode

                LoadTasks(msCurrentMatterCode)

                ' Same trimmed, case-insensitive comparison as in ReloadPage, so ribbon buttons
                ' change only for the main window's matter.
                If msCurrentMatterCode.Trim.ToLower = Globals.oMainWindow.moCurrentMatter.MatterCode.Trim.ToLower Then

                    If Globals.oMainWindow.moCurrentMatter.Closed = True Then
                        Globals.oMainWindow.MainRibbonBar.grbHome.bdrTimeRecording.Visibility = Windows.Visibility.Collapsed
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_AddComment.Visibility = Windows.Visibility.Collapsed
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpACLedger_SetClientReserve.Visibility = Windows.Visibility.Collapsed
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
                Dim pFNL() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", msCurrentMatterCode)}
                Dim dtFNL As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetFNLMatters"), pFNL)
                If Not dtFNL Is Nothing AndAlso dtFNL.Rows.Count > 0 Then
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblFees.Content = dtFNL(0)("FNLFees").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblOutlay.Content = dtFNL(0)("FNLOutlay").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblVat.Content = dtFNL(0)("FNLVat").ToString.Trim
                    Globals.oMainWindow.MainRibbonBar.grbHome.lblTotal.Content = dtFNL(0)("FNLTotal").ToString.Trim
                End If
                dtFNL = Nothing
                pFNL = Nothing
            End If
        End If
    End Sub

    Private Sub bAddComment_ItemClick_Change(sender As Object, e As ItemClickEventArgs)
        AddComment() 'defined below
    End Sub

    ''' <summary>
    ''' Requires at least one selected row but acts on the focused row. Rows whose Type is one of
    ''' the six batch types R, P, I, B, J or T are not deleted; any other row is removed by its
    ''' LREF. The page reloads afterwards whether or not a row was removed.
    ''' </summary>
    Private Sub bRemoveComment_ItemClick_Change(sender As Object, e As ItemClickEventArgs)

        Try
            Dim selectedRowCollection As System.Collections.IList = dxgACLedger.SelectedItems
            Dim drv As DataRowView = dxgACLedger.GetFocusedRow()
            If selectedRowCollection.Count = 0 Then
                Exit Sub
            Else
                Try
                    ' An error here, for example with no focused row, is logged by the inner
                    ' handler so that ReloadPage below still runs.
                    If Not drv("Type").ToString = "R" And Not drv("Type").ToString = "P" And
                                Not drv("Type").ToString = "I" And Not drv("Type").ToString = "B" And
                                Not drv("Type").ToString = "J" And Not drv("Type").ToString = "T" Then

                        Dim p() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@LREF", drv("LREF").ToString)}
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("RemoveMatterLedgerComment"), p, True)
                        p = Nothing
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                ReloadPage()
            End If
            drv = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Export codes passed to SaveFile: 0 PDF, 1 text, 2 RTF, 3 Excel.
    ''' </summary>
    Private Sub bExportPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportPDF.ItemClick
        SaveFile(0)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportExcel.ItemClick
        SaveFile(3)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportTxt.ItemClick
        SaveFile(1)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportRTF.ItemClick
        SaveFile(2)
    End Sub

    ''' <summary>
    ''' Asks for a target file, exports the grid view in the chosen format, then opens the file if
    ''' it now exists. A cancelled dialog does nothing.
    ''' </summary>
    Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim oSaveFileDialog As New System.Windows.Forms.SaveFileDialog
            ' The second filter entry exists only in the Excel case, where it makes .xlsx the
            ' preselected type.
            oSaveFileDialog.FilterIndex = 2
            oSaveFileDialog.RestoreDirectory = True
            Select Case FileType
                Case 0 'PDF
                    oSaveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1 'TEXT
                    oSaveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2 'RTF
                    oSaveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3 'Excel
                    oSaveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select
            ' Win32Wrapper lets the WinForms dialog take the WPF window as its owner, so the
            ' dialog stays modal to it.
            If oSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Windows.Forms.DialogResult.OK Then
                dxgACLedgerView.AllowBestFit = True
                Dim SaveFileName As String = ""
                SaveFileName = oSaveFileDialog.FileName
                Select Case FileType
                    Case 0 'PDF
                        ' PDF and RTF are printed through a link so they can be landscape B4 with
                        ' all columns scaled to one page width. Text and Excel are exported
                        ' straight from the view.
                        Dim pl As PrintableControlLink = New PrintableControlLink(dxgACLedgerView)
                        pl.Landscape = True
                        pl.PaperKind = System.Drawing.Printing.PaperKind.B4
                        pl.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        pl.CreateDocument()
                        pl.ExportToPdf(SaveFileName)
                    Case 1 'TEXT
                        dxgACLedgerView.ExportToText((SaveFileName))
                    Case 2 'RTF
                        Dim pl As PrintableControlLink = New PrintableControlLink(dxgACLedgerView)
                        pl.Landscape = True
                        pl.PaperKind = System.Drawing.Printing.PaperKind.B4
                        pl.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        pl.CreateDocument()
                        pl.ExportToRtf((SaveFileName))
                    Case 3 'Excel
                        ' The format is chosen from the text after the last dot: "ledger.xls"
                        ' gives XLS. Any other ending, including a name with no dot such as
                        ' "ledger", gives XLSX.
                        Dim ext As String() = SaveFileName.Split(".")
                        If ext(ext.Length - 1).ToLower = "xls" Then
                            dxgACLedgerView.ExportToXls((SaveFileName))
                        Else
                            dxgACLedgerView.ExportToXlsx((SaveFileName))
                        End If
                End Select
                ' Opens the exported file with the program registered for its extension.
                If KHNetworkSecurity.NetworkSecurity.FileExists(SaveFileName.ToString.Trim) Then
                    Process.Start(SaveFileName)
                End If
                dxgACLedgerView.AllowBestFit = True
                SaveFileName = Nothing
            End If
            oSaveFileDialog = Nothing
        Catch ex As Exception
            ' Any failure in choosing, exporting or opening the file shows a single "cannot create
            ' file" message; the exception itself is not logged.
            Dim RepLink As New List(Of String)
            RepLink.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), ResCode.GetResourceString("AccountLedger"), MessageDialog.IconType.Question, RepLink, Nothing, 1)
        End Try
    End Sub

    Private Sub dxgACLedgerView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgACLedgerView.RowDoubleClick
        OpenLedgerForm()
    End Sub

    ''' <summary>
    ''' Values for unbound grid columns, used for the running balances, come from the shared
    ''' calculation in CommonMethods.
    ''' </summary>
    Private Sub dxgACLedger_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles dxgACLedger.CustomUnboundColumnData
        CommonMethods.CalculatingGridRunningBalances(sender, e, dxgACLedger)
    End Sub

    ''' <summary>
    ''' Loads the ledger dataset for a matter. Table 0 becomes the grid rows and the first row of
    ''' table 1 supplies the summary labels. An empty or null summary value is shown as "0.00";
    ''' otherwise the raw value is shown. Errors are logged, and the grid then keeps what it showed
    ''' before.
    ''' </summary>
    Private Sub LoadTasks(Optional ByVal MatterCode As String = "")
        Try

            Dim dsLedger As New DataSet
            Dim pLedger() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", MatterCode)}
            dsLedger = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMatterLedger"), pLedger, True)
            If Not dsLedger Is Nothing Then
                If dsLedger.Tables.Count > 0 Then
                    dxgACLedger.ItemsSource = dsLedger.Tables(0)
                    If dsLedger.Tables(1).Rows.Count > 0 Then
                        ' Because of the If operator, a DBNull value, whose text is empty, is
                        ' shown as "0.00"; any other value is shown unchanged.
                        lClientACReserved.Text = If(String.IsNullOrEmpty(dsLedger.Tables(1).Rows(0)("ClientMin").ToString), "0.00", dsLedger.Tables(1).Rows(0)("ClientMin"))
                        lBillingSum.Text = If(String.IsNullOrEmpty(dsLedger.Tables(1).Rows(0)("BillingSum").ToString), "0.00", dsLedger.Tables(1).Rows(0)("BillingSum"))
                        lOutlaySum.Text = If(String.IsNullOrEmpty(dsLedger.Tables(1).Rows(0)("OutlaySum").ToString), "0.00", dsLedger.Tables(1).Rows(0)("OutlaySum"))
                        lCurrentSum.Text = If(String.IsNullOrEmpty(dsLedger.Tables(1).Rows(0)("CurrentSum").ToString), "0.00", dsLedger.Tables(1).Rows(0)("CurrentSum"))
                        lDepositSum.Text = If(String.IsNullOrEmpty(dsLedger.Tables(1).Rows(0)("DepositSum").ToString), "0.00", dsLedger.Tables(1).Rows(0)("DepositSum"))
                    Else
                        lClientACReserved.Text = "0.00"
                        lBillingSum.Text = "0.00"
                        lOutlaySum.Text = "0.00"
                        lCurrentSum.Text = "0.00"
                        lDepositSum.Text = "0.00"
                    End If
                End If
            End If
            dsLedger = Nothing
            pLedger = Nothing

            ' After a rebind, every column is made non-focusable and given a Name derived from its
            ' field name. A failure on one column is ignored so the remaining columns are still
            ' processed.
            For Each gCol As GridColumn In dxgACLedger.Columns
                Try
                    gCol.AllowFocus = False
                    gCol.Name = Globals.MakeFieldNameValid(gCol.FieldName)
                Catch

                End Try
            Next

            ' Resets the current row, column and selection so that no row looks chosen after a
            ' reload.
            dxgACLedger.CurrentItem = Nothing
            dxgACLedger.CurrentColumn = dxgACLedger.Columns(0)
            dxgACLedger.CurrentColumn = Nothing
            dxgACLedger.SelectedItem = Nothing

            ' The first load in the application applies the default view; every later load, in any
            ' instance, restores the saved view name.
            If bLoadedBefore Then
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
    ''' Returns the full matter list, or Nothing after logging an error.
    ''' </summary>
    Function GetMatters() As DataTable
        Try
            Return DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetMatters"))
        Catch ex As Exception
            Application.LogHandledError(ex)
            GetMatters = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces dtMatters with a fresh matter list. If the query fails, the error is logged and the
    ''' old table is kept.
    ''' </summary>
    Sub LoadMatters()
        Try
            dtMatters = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetMatters"))
            Dim oMatterData As New MatterDetailData
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dataset for one batch number, or Nothing after logging an error. The result is
    ''' what the batch dialogs in OpenLedgerForm are built from.
    ''' </summary>
    Function GetBatchDetails(Optional ByVal iBatchNo As Integer = 0) As DataSet
        Try
            Dim pBatchNo() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@BatchNo", iBatchNo)}
            Return DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetBatchDetails"), pBatchNo, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens the comment dialog in mode 1 for the current matter. The page always reloads
    ''' afterwards, even if the dialog was cancelled, and then tries to select the row whose LRef
    ''' equals oRefNumber.
    ''' </summary>
    Public Sub AddComment()
        Try
            Dim oComments As New MaintenanceNotificationDialog(1, "Add Comment", msCurrentMatterCode, "")
            oComments.Owner = Window.GetWindow(Me)
            oComments.ShowDialog()
            ReloadPage()
            SelectItem(oRefNumber)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike AddComment, this reloads only when the dialog result is True; a cancelled or closed
    ''' dialog leaves the grid as it is.
    ''' </summary>
    Sub CreateFNL()
        Try
            Dim oBatch As New CreateFNL(0, "", "", "", 0, 0, 0, "", "", "")
            oBatch.Owner = Window.GetWindow(Me)
            oBatch.ShowDialog()
            If oBatch.DialogResult Then
                ReloadPage()
                SelectItem(oRefNumber)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Searches visible rows one by one for the LRef value, skipping group rows. If the value is
    ''' found, the existing selection is cleared and that row is selected and focused. If it is not
    ''' found, or the grid is empty, the selection stays unchanged.
    ''' </summary>
    Sub SelectItem(ByVal nLRef As Integer)

        ' VisibleRowCount is used as a condition here, so any non-zero count counts as True.
        If Not dxgACLedger.ItemsSource Is Nothing _
            AndAlso dxgACLedger.VisibleRowCount Then

            Dim nIndex As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            For nIndex = 0 To dxgACLedger.VisibleRowCount - 1
                nHandle = dxgACLedger.GetRowHandleByVisibleIndex(nIndex)
                If Not dxgACLedger.IsGroupRowHandle(nHandle) AndAlso dxgACLedger.GetCellValue(nHandle, "LRef") = nLRef Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound = True Then
                ' Removes items one at a time until none are left, so that exactly one row is
                ' selected afterwards.
                Do Until dxgACLedger.SelectedItems.Count = 0
                    dxgACLedger.SelectedItems.Remove(dxgACLedger.SelectedItems(0))
                Loop
                dxgACLedger.SelectItem(nHandle)
                dxgACLedger.View.Focus()
                dxgACLedger.View.FocusedRowHandle = nHandle
            End If
            nIndex = 0
            bFound = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the detail of the focused row. Batch rows open the dialog that matches their Type.
    ''' Other rows either show their narrative or start the external billing guide program.
    ''' </summary>
    Private Sub OpenLedgerForm()
        Try

            If dxgACLedger.VisibleRowCount = 0 Then
                Exit Sub
            Else
                Dim drv As DataRowView = dxgACLedger.GetFocusedRow()
                Dim RepLink As New List(Of String)
                RepLink.Add("Close")

                Dim dsBatchDetails As DataSet = Nothing
                Dim LrefType As String = String.Empty
                If Not IsDBNull(drv("Type")) Then LrefType = drv("Type").ToString

                ' Batch details are loaded only when BatchNo converts to a non-zero integer and
                ' Type is one of R, P, I, B, J or T. A BatchNo that cannot be converted throws;
                ' the error is swallowed and the row is then handled as a non-batch row.
                If Not IsDBNull(drv("BatchNo")) Then
                    Try
                        If CInt(drv("BatchNo").ToString) Then
                            If LrefType = "R" Or LrefType = "P" Or LrefType = "I" _
                            Or LrefType = "B" Or LrefType = "J" Or LrefType = "T" Then
                                dsBatchDetails = GetBatchDetails(CInt(drv("BatchNo").ToString))
                            End If

                        End If

                    Catch

                    End Try
                End If

                ' Each batch type opens its own dialog, built from the same batch dataset and
                ' shown modally over this page's window.
                If Not dsBatchDetails Is Nothing Then
                    Select Case drv("Type").ToString
                        Case "R"
                            Dim oBatch As New LedgerLodgementWindow(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                        Case "P"
                            Dim oBatch As New ChequePaymentWindow(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                        Case "I"
                            Dim oBatch As New InvoiceCreditNoteDialog2(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                        Case "B"
                            Dim oBatch As New BankDetailWindow(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                        Case "J"
                            Dim oBatch As New LedgerJournalsDialog(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                        Case "T"
                            Dim oBatch As New BankTransferWindow2(dsBatchDetails)
                            oBatch.Owner = Window.GetWindow(Me)
                            oBatch.ShowDialog()
                    End Select
                Else
                    ' Each field is read separately, and a field that cannot be read keeps its
                    ' default value, so one bad column does not stop the row from opening.
                    Dim nPref As Integer = 0
                    Dim sNarrative As String = String.Empty
                    Dim sMatter As String = String.Empty
                    Dim sReference As String = String.Empty
                    If Not IsDBNull(drv("Pref")) Then
                        Try
                            nPref = drv("Pref")
                        Catch
                        End Try
                    End If
                    If Not IsDBNull(drv("Narrative")) Then
                        Try
                            sNarrative = drv("Narrative").ToString()
                        Catch
                        End Try
                    End If
                    If Not IsDBNull(drv("Matter")) Then
                        Try
                            sMatter = drv("Matter").ToString
                        Catch
                        End Try
                    End If
                    If Not IsDBNull(drv("Reference")) Then
                        Try
                            sReference = drv("Reference").ToString
                        Catch
                        End Try
                    End If
                    ' The billing guide starts only when Pref is 0 and the narrative contains "See
                    ' Matter:" in any case. For example, Pref 0 with "see matter: AB12" starts the
                    ' guide, while Pref 5 just shows the narrative.
                    If nPref <> 0 Or sNarrative.IndexOf("See Matter:", 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then

                        Globals.ShowMessage(Window.GetWindow(Me),
                                    "Narrative: " & drv("Narrative").ToString,
                                    ResCode.GetResourceString("CommentsHeader"),
                                    MessageDialog.IconType.Information,
                                    RepLink, Nothing, 1)
                    Else

                        Dim strApp As String = ""
                        ' The program folder is WinDevPrograms, next to the executing assembly's
                        ' UNC location. BringLocalSamUpToDate runs on that folder before the
                        ' executable path is built.
                        strApp = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Globals.GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly.Location)), "WinDevPrograms")
                        Globals.BringLocalSamUpToDate(strApp)
                        strApp = Path.Combine(strApp, "BillingGuidePaid.exe")

                        Dim procStartInfo As ProcessStartInfo
                        Dim btList As New List(Of String)
                        btList.Add(ResCode.GetResourceString("AllOrSingleBillingGuideAll"))
                        btList.Add(ResCode.GetResourceString("AllOrSingleBillingGuideSingle"))
                        ' The last choice is remembered in configuration. Any stored value other
                        ' than "1", including none at all, becomes "2", and that number is the
                        ' dialog's default button.
                        Dim sValue As String = KHCommonControls.SharedProc.GetConfigurationSetting("LastSelectedBillingGuideOption")
                        If String.IsNullOrEmpty(sValue) Then
                            sValue = "2"

                        Else
                            If sValue <> "1" Then
                                sValue = "2"
                            End If
                        End If

                        Dim nDefaultButton As Integer = CInt(sValue)

                        Dim nMsg As Integer
                        nMsg = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AllOrSingleBillingGuide", Globals.MatterLabel),
                                           ResCode.GetResourceString("AllOrSingleBillingGuideHeader"),
                                           MessageDialog.IconType.Question, btList,
                                           Nothing, nDefaultButton)
                        ' Button 1 opens all bills for the matter. Any other result opens the
                        ' single bill given by the row's Reference. Either choice is saved as the
                        ' new default.
                        If nMsg = 1 Then
                            KHCommonControls.SharedProc.SetConfigurationSetting("LastSelectedBillingGuideOption", "1")
                            procStartInfo = New ProcessStartInfo(strApp, "/MatterCode=" & sMatter)
                        Else
                            KHCommonControls.SharedProc.SetConfigurationSetting("LastSelectedBillingGuideOption", "2")
                            procStartInfo = New ProcessStartInfo(strApp, "/MatterCode=" & sMatter & " /billno=" & sReference)
                        End If

                        procStartInfo.WindowStyle = ProcessWindowStyle.Normal
                        Dim procMatterL As Process = Nothing
                        Try
                            procMatterL = New Process()
                            procMatterL.StartInfo = procStartInfo

                            ' Waits for the program to exit, with the ledger's window as owner.
                            ' Close and Dispose each run in their own Try block, so a failure in
                            ' one does not skip the other.
                            If procMatterL.Start Then
                                WaitForProcessToExit.DoWaitForProcessToExit(procMatterL, Window.GetWindow(dxgACLedger))
                            End If
                            Try
                                procMatterL.Close()
                            Catch
                            End Try
                            Try
                                procMatterL.Dispose()
                            Catch
                            End Try
                            procMatterL = Nothing
                        Catch
                            ' If starting or waiting failed after the process object was created,
                            ' the same wait, close and dispose steps are still attempted.
                            If procMatterL Is Nothing = False Then
                                Try
                                    WaitForProcessToExit.DoWaitForProcessToExit(procMatterL, Window.GetWindow(dxgACLedger))
                                Catch
                                End Try
                                Try
                                    procMatterL.Close()
                                Catch
                                End Try
                                Try
                                    procMatterL.Dispose()
                                Catch
                                End Try
                                procMatterL = Nothing
                            End If
                        End Try


                    End If
                End If


                drv = Nothing
                RepLink = Nothing
                dsBatchDetails = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Runs its cleanup only once, guarded by disposedValue. It collapses the page, saves the view
    ''' name into the Shared field for the next instance (only while dtMatters is not Nothing),
    ''' disposes the table, and removes both the selector and the current-matter handlers so the
    ''' disposed page gets no more events.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                Try
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try

                If Not dtMatters Is Nothing Then
                    msCurrentView = dxgACLedger_Search.GetViewName()
                    dxgACLedger_Search.StoreCurrentView()
                    dtMatters.Dispose()

                End If
                dtMatters = Nothing

                Try
                    If Not m_oMatterSelector Is Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try

                m_oMatterSelector = Nothing

                Try
                    If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
                        RemoveHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                    End If
                Catch
                End Try

                m_oME = Nothing

            End If
        End If
        disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Does the managed cleanup and then tells the garbage collector not to run a finalizer for
        ' this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    'Do not change or add Overridable to these methods.
    Private disposedValue As Boolean ' To detect redundant calls
#End Region

End Class
