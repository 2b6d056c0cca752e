' Shows one invoice or credit note from a DataSet given to the constructor. Header labels come
' from the first row of table 0, account balances from table 1, and fee, outlay and VAT totals
' from table 2. Double-clicking a grid row opens a detail dialog built from that row plus the
' header labels. The print button shows two report parameter windows in turn, both keyed by the
' matter label and the draft number stored during population. The IDialog members are empty;
' closing only calls KillMyTimers.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins

Public Class InvoiceCreditNoteDialog2
    Implements IDialog

    ''' <summary>
    ''' Set by PopulateValues and read by the print handler; it stays empty when table 0 has no
    ''' rows.
    ''' </summary>
    Private _draftNo As String = ""

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Sub New(ByVal ds As DataSet)
        ' This call is required by the designer.
        InitializeComponent()

        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 750, 655)
        PopulateValues(ds)
    End Sub

    ''' <summary>
    ''' Any error, such as a missing column or a DBNull in an unchecked date, is logged and stops
    ''' filling, so the later labels and the report list stay unset.
    ''' </summary>
    Public Sub PopulateValues(ByRef ds As DataSet)
        Dim rli As List(Of ReportListItem)
        Try
            If ds IsNot Nothing Then
                ' Sample results: 1234.5 gives "1234.50", -1234.5 gives "(1234.50)" and 0.5 gives
                ' "0.50".
                Dim strAmount As String = "########0.00;(########0.00)"

                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Only RecordType 0 binds the grid and shows TOTAL; any other type leaves
                        ' the grid empty and shows VALUE instead.
                        If ds.Tables(0).Rows(0).Item("RecordType") = 0 Then
                            dxgInvoiceCredit.ItemsSource = ds.Tables(0)
                            lTotal.Text = ds.Tables(0).Rows(0).Item("TOTAL")
                        Else
                            lTotal.Text = ds.Tables(0).Rows(0).Item("VALUE")
                        End If
                        lMatter.Content = ds.Tables(0).Rows(0).Item("MATTER")
                        ' Only WRITEDOWN is guarded against DBNull; a null DATE or ENTRYDATE
                        ' throws.
                        If IsDBNull(ds.Tables(0).Rows(0).Item("WRITEDOWN")) = False Then
                            lWriteDown.Content = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("WRITEDOWN")).ToShortDateString
                        End If
                        lDate.Content = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE")).ToShortDateString
                        lBillNo.Content = ds.Tables(0).Rows(0).Item("REF")
                        lBatchNo.Content = ds.Tables(0).Rows(0).Item("BATCHNO")
                        lPostingPref.Content = ds.Tables(0).Rows(0).Item("PREF")
                        lPer.Content = ds.Tables(0).Rows(0).Item("PERNO")
                        lYear.Content = ds.Tables(0).Rows(0).Item("YEAR")
                        lEnteredBy.Content = ds.Tables(0).Rows(0).Item("USERCODE")
                        lEnteredOn.Content = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString

                        ' ToString turns a DBNull draft number into an empty string.
                        _draftNo = ds.Tables(0).Rows(0).Item("DRAFTNO").ToString

                        If ds.Tables(0).Columns.Contains("OpenInvoice") Then
                            ' Only the exact value "Y" ticks the box.
                            chkIsOpenInvoice.IsChecked = (ds.Tables(0).Rows(0).Item("OpenInvoice") = "Y")
                        End If

                        ' Both columns must exist; CStr on a DBNull value throws to the catch.
                        If ds.Tables(0).Columns.Contains("BillAddressee") And ds.Tables(0).Columns.Contains("BillDescription") Then
                            lBillTo.Text = CStr(ds.Tables(0).Rows(0).Item("BillAddressee"))
                            lMatterInfo.Text = CStr(ds.Tables(0).Rows(0).Item("BillDescription"))
                        End If
                    End If

                    ' This check sits outside the row check for table 0, so balances and totals
                    ' are still shown when table 0 is empty.
                    If ds.Tables.Count > 1 Then
                        If ds.Tables(1).Rows.Count > 0 Then
                            tbBilling1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("BillingAc")).ToString(strAmount)
                            tbClientAC1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("ClientAc")).ToString(strAmount)
                            tbOutlay1.Text = Convert.ToDouble(ds.Tables(1).Rows(0).Item("OutLayAc")).ToString(strAmount)
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ' Fee, outlay and VAT are shown as stored; only the overall total
                                ' is formatted. For example, 100, 20 and 24 give "144.00".
                                tbFeesTotal.Text = ds.Tables(2).Rows(0).Item("FeeSUM")
                                tbOutlayTotal.Text = ds.Tables(2).Rows(0).Item("OutlaySum")
                                tbVatTotal.Text = ds.Tables(2).Rows(0).Item("VatSum")
                                tbOverAllTotal.Text = (Convert.ToDouble(ds.Tables(2).Rows(0).Item("FeeSUM")) + Convert.ToDouble(ds.Tables(2).Rows(0).Item("OutlaySum")) + Convert.ToDouble(ds.Tables(2).Rows(0).Item("VatSum"))).ToString(strAmount)
                            End If
                        End If
                    End If
                End If
            End If

            ' The report list is loaded whatever the DataSet held, and its first entry is
            ' preselected.
            rli = ReportListItem.BillLayoutReports()
            cboPickReport.ItemsSource = rli
            If rli.Count <> 0 Then
                cboPickReport.EditValue = rli(0).reportid
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub


    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub


    Private Sub dxgInvoiceCreditView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        Dim dxmFeeNote As InvoiceDetailDialog2
        Dim drv As DataRowView
        Try
            ' Uses the focused row, not the event's row. With a DataTable as the source, the rows
            ' come back as DataRowView.
            drv = dxgInvoiceCredit.GetRow(dxgInvoiceCreditView.FocusedRowHandle)
            dxmFeeNote = New InvoiceDetailDialog2(lPostingPref.Content, lDate.Content, lBillNo.Content, drv("FEE").ToString, drv("VATCODE").ToString, drv("VALUE").ToString, drv("CODE").ToString, drv("OUTLAY").ToString, drv("VATVAL").ToString, drv("NARR").ToString, lMatter.Content)
            dxmFeeNote.Owner = Window.GetWindow(Me)
            dxmFeeNote.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainACLedgerInvoiceCreditNote_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub btnPrintDraft_Click(sender As Object, e As RoutedEventArgs) Handles btnPrintDraft.Click
        Dim dynWin As Window
        Dim irep As Integer
        ' Busy is set before each parameter window.
        BusyOrNot.SetBusy()
        ' With no report chosen, nothing is shown.
        If Not String.IsNullOrEmpty(cboPickReport.EditValue) Then
            irep = cboPickReport.EditValue
            ' The parameters are a semicolon-separated list of name;value pairs. A zero report id
            ' stays 0; any other id is widened to Long.
            dynWin = New obdanor.DynamicParameter(IIf(irep = 0, 0, Convert.ToInt64(irep)), Nothing, Nothing, Nothing, "mMatter;" + lMatter.Content + ";mDraftNo;" + _draftNo.ToString, True, "", True)
            dynWin.Owner = Window.GetWindow(Me)
            dynWin.ShowDialog()
            BusyOrNot.SetBusy()
            Dim dbParams(0) As System.Data.OleDb.OleDbParameter
            dbParams(0) = New System.Data.OleDb.OleDbParameter("@reportname", "Bill Breakdown")
            ' The second report id comes from a lookup by the name "Bill Breakdown". It reuses the
            ' same two parameters in the opposite order.
            irep = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), dbParams, True)
            dynWin = New obdanor.DynamicParameter(IIf(irep = 0, 0, Convert.ToInt64(irep)), Nothing, Nothing, Nothing, "mDraftNo;" + _draftNo.ToString + ";mMatter;" + lMatter.Content, True, "", True)
            dynWin.Owner = Window.GetWindow(Me)
            dynWin.ShowDialog()
        End If
    End Sub

End Class
