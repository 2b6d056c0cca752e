' Shows a read-only summary of one posted invoice or credit note, taken from a DataSet given to
' the constructor, and offers line drill-down and draft bill printing. The constructor fills the
' window from up to three result tables: header and line rows in the first, account amounts in the
' second and fee, outlay and VAT totals in the third. The draft number saved while populating is
' reused by the print button for both report parameter windows. Double-clicking a line opens a
' detail dialog built from that row plus header labels.
Imports System.Windows
Imports System.Windows.Input

Public Class InvoiceCreditNoteDialog
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Filled from DRAFTNO of the first row of the first table; it stays an empty string when that
    ''' table has no rows.
    ''' </summary>
    Private _draftNo As String = ""
    ''' <summary>
    ''' This and the other empty IDialog members exist only to satisfy the interface; none of them
    ''' does any work here.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub New(ds As DataSet)

        ' This call is required by the designer.
        InitializeComponent()
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 750, 655)
        PopulateValues(ds)

    End Sub

    ''' <summary>
    ''' Reads only row 0 of each table. A missing column or a DBNull in a field converted directly
    ''' throws; the Catch logs it, keeps the labels already set and skips filling the report picker
    ''' below.
    ''' </summary>
    Public Sub PopulateValues(ByRef ds As DataSet)
        Try

            If ds Is Nothing = False Then
                ' Two decimals with no grouping and negatives shown in brackets, so 1234.5 becomes
                ' "1234.50" and -12.5 becomes "(12.50)".
                Dim sFormat = "########0.00;(########0.00)"

                If ds.Tables.Count > 0 Then

                    If ds.Tables(0).Rows.Count > 0 Then
                        ' A RecordType of 0 binds the grid to the first table and shows TOTAL. Any
                        ' other value leaves the grid unbound and shows VALUE.
                        If ds.Tables(0).Rows(0).Item("RecordType") = 0 Then

                            dxgInvoiceCredit.ItemsSource = ds.Tables(0)
                            lTotal.Text = ds.Tables(0).Rows(0).Item("TOTAL")
                        Else
                            lTotal.Text = ds.Tables(0).Rows(0).Item("VALUE")
                        End If

                        lMatter.Text = ds.Tables(0).Rows(0).Item("MATTER")
                        ' WRITEDOWN is the only date here guarded against DBNull; the label keeps
                        ' its XAML text when it is null.
                        If IsDBNull(ds.Tables(0).Rows(0).Item("WRITEDOWN")) = False Then
                            lWriteDown.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("WRITEDOWN")).ToShortDateString
                        End If

                        lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE")).ToShortDateString
                        lBillNo.Text = ds.Tables(0).Rows(0).Item("REF")
                        lBatchNo.Text = ds.Tables(0).Rows(0).Item("BATCHNO")
                        lPostingPref.Text = ds.Tables(0).Rows(0).Item("HeadPostRef")
                        lPer.Text = ds.Tables(0).Rows(0).Item("PERNO")
                        lYear.Text = ds.Tables(0).Rows(0).Item("YEAR")
                        lEnteredBy.Text = ds.Tables(0).Rows(0).Item("USERCODE")
                        lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString

                        _draftNo = ds.Tables(0).Rows(0).Item("DRAFTNO").ToString
                        ' These flag columns may be absent from the table; each checkbox is then
                        ' left at its XAML default.
                        If ds.Tables(0).Columns.Contains("InvCr") Then
                            chkIsCreditNote.IsChecked = (ds.Tables(0).Rows(0).Item("InvCr") = "C")
                        End If
                        If ds.Tables(0).Columns.Contains("OpenInvoice") Then
                            chkIsOpenInvoice.IsChecked = ds.Tables(0).Rows(0).Item("OpenInvoice") = "Y"
                        End If
                        If ds.Tables(0).Columns.Contains("TransferCosts") Then
                            lTransfer.IsChecked = ds.Tables(0).Rows(0).Item("TransferCosts") = "Y"
                        End If
                        ' Both address labels are set only when all three bill columns exist.
                        If ds.Tables(0).Columns.Contains("BillAddress") And ds.Tables(0).Columns.Contains("BillAddressee") And ds.Tables(0).Columns.Contains("BillDescription") Then
                            lBillTo.Text = ds.Tables(0).Rows(0).Item("BillAddressee") + Environment.NewLine + ds.Tables(0).Rows(0).Item("BillAddress")
                            lMatterInfo.Text = ds.Tables(0).Rows(0).Item("BillAddressee") + Environment.NewLine + ds.Tables(0).Rows(0).Item("BillDescription")
                        End If
                    End If

                    If ds.Tables.Count > 1 Then
                        If ds.Tables(1).Rows.Count > 0 Then
                            tbBilling1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("BillingAc")).ToString(sFormat)
                            tbClientAC1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("ClientAc")).ToString(sFormat)
                            tbOutlay1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("OutLayAc")).ToString(sFormat)
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ' The four amounts are summed as Double without sFormat, so 100 +
                                ' 20 + 30 + 24 shows as "174".
                                tbOverAllTotal.Text = Convert.ToDouble(ds.Tables(2).Rows(0).Item("Fees")) + Convert.ToDouble(ds.Tables(2).Rows(0).Item("OutlayNonVAT")) + Convert.ToDouble(ds.Tables(2).Rows(0).Item("OutlayVAT")) + Convert.ToDouble(ds.Tables(2).Rows(0).Item("VAT"))
                                tbFeesTotal.Text = ds.Tables(2).Rows(0).Item("Fees")
                                tbOutlayNVATTotal.Text = ds.Tables(2).Rows(0).Item("OutlayNonVAT")
                                tbOutlayVATTotal.Text = ds.Tables(2).Rows(0).Item("OutlayVAT")
                                tbVatTotal.Text = ds.Tables(2).Rows(0).Item("VAT")
                            End If
                        End If
                    End If
                End If

            End If

            ' The first listed layout is preselected; "If oList.Count" treats any non-zero count
            ' as True.
            Dim oList As List(Of ReportListItem) = ReportListItem.BillLayoutReports
            cboPickReport.ItemsSource = oList
            If oList.Count Then
                cboPickReport.EditValue = oList(0).reportid
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub dxgInvoiceCreditView_RowDoubleClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try

            Dim sVatRate As String = "0.00%"
            ' The focused row is read instead of the event arguments. It is a DataRowView because
            ' the grid is bound to a DataTable.
            Dim drv As DataRowView = DirectCast(dxgInvoiceCredit.GetRow(dxgInvoiceCreditView.FocusedRowHandle), DataRowView)
            ' The rate is rounded half-to-even, so 20.125 becomes "20.12%".
            sVatRate = Decimal.Round(CDec(drv("VATRate")), 2).ToString & "%"
            Dim opop As New InvoiceDetailDialog(lPostingPref.Text, lDate.Text, lBillNo.Text, drv("FEE").ToString, drv("VATCODE").ToString, sVatRate,
                                                      drv("VALUE").ToString, drv("CODE").ToString, drv("OUTLAY").ToString, drv("VATVAL").ToString, drv("NARR").ToString,
                                                      lMatter.Text, drv("PreBilledOutlays").ToString) With {.Owner = Window.GetWindow(Me)}
            opop.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Escape closes the dialog.
    ''' </summary>
    Private Sub MaintainACLedgerInvoiceCreditNoteSAM4_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Prints in two steps, each keyed on the saved draft number: first the layout chosen in the
    ''' picker, then the report looked up by the name "Bill Breakdown". Nothing happens when no
    ''' layout is picked.
    ''' </summary>
    Private Sub btnPrintDraft_Click(sender As Object, e As RoutedEventArgs) Handles btnPrintDraft.Click
        BusyOrNot.SetBusy()
        If String.IsNullOrEmpty(cboPickReport.EditValue) = False Then
            Dim iRepoID As Integer = cboPickReport.EditValue
            Dim dp As Window
            ' IIf passes 0 unchanged and widens any other id to Int64. ShowDialog blocks, so the
            ' second window opens only after this one closes.
            dp = New obdanor.DynamicParameter(IIf(iRepoID = 0, 0, Convert.ToInt64(iRepoID)), Nothing, Nothing, Nothing, "BillingID;" + _draftNo.ToString, CStr(True), "", True) With {.Owner = Window.GetWindow(Me)}
            dp.ShowDialog()
            BusyOrNot.SetBusy()

            Dim param() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@reportname", "Bill Breakdown")}
            ' The scalar result, an id found by report name, is narrowed into the same Integer
            ' variable and reused for the second window.
            iRepoID = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), param, True)

            dp = New obdanor.DynamicParameter(IIf(iRepoID = 0, 0, Convert.ToInt64(iRepoID)), Nothing, Nothing, Nothing, "BillingID;" + _draftNo.ToString, CStr(True), "", True) With {.Owner = Window.GetWindow(Me)}
            dp.ShowDialog()
        End If
    End Sub

End Class
