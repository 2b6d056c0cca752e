' Shows a read-only view of one ledger cheque payment. The constructor sizes the window and then
' fills the header labels from the first row of the first table in the supplied DataSet, while the
' grid lists every row of that table. Double-clicking a grid line opens a detail dialog that
' combines header label text with that row's columns. Escape closes the window. The IDialog
' members other than Cancelled have empty bodies.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Partial Public Class LedgerChequePaymentDialog
    Implements IDialog
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Sub New(ByVal ds As DataSet)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 700, 500)
        PopulateValues(ds)
    End Sub

    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' Header values come only from row 0. A null DataSet, a missing table or an empty
            ' table leaves the grid and every label unchanged.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgCheque.ItemsSource = ds.Tables(0)
                ' These columns are read without a Contains check, so each must exist. If one is
                ' missing, the indexer throws, the Catch logs the error, and the labels after it
                ' stay unset.
                lBank.Text = ds.Tables(0).Rows(0)("BankAccount")
                lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("DATE")).ToShortDateString
                lTotal.Text = ds.Tables(0).Rows(0)("TOTAL")
                lBatchNo.Text = ds.Tables(0).Rows(0)("BATCHNO")
                lPostingPref.Text = ds.Tables(0).Rows(0)("HeadPostRef")
                lNarrative.Text = ds.Tables(0).Rows(0)("NARR")
                lPer.Text = ds.Tables(0).Rows(0)("PERNO")
                lYear.Text = ds.Tables(0).Rows(0)("YEAR")
                lEnteredBy.Text = ds.Tables(0).Rows(0)("USERCODE")
                lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("ENTRYDATE")).ToShortDateString
                lChequeNo.Text = ds.Tables(0).Rows(0)("REF")
                ' The columns from here on are optional. A checkbox is ticked only when its column
                ' holds "Y".
                If ds.Tables(0).Columns.Contains("PrintCheque") Then
                    chkIsPrintCheque.IsChecked = ds.Tables(0).Rows(0)("PrintCheque") = "Y"
                End If
                If ds.Tables(0).Columns.Contains("THIRDPARTY") Then
                    chkIsThirdParty.IsChecked = ds.Tables(0).Rows(0)("THIRDPARTY") = "Y"
                End If
                If ds.Tables(0).Columns.Contains("PAYEE") Then
                    lPayee.Text = ds.Tables(0).Rows(0)("PAYEE")
                End If
                If ds.Tables(0).Columns.Contains("UserBatch") Then
                    tbUserBatch.Text = ds.Tables(0).Rows(0)("UserBatch")
                End If
                If ds.Tables(0).Columns.Contains("BRANCH") Then
                    tbBranch.Text = ds.Tables(0).Rows(0)("BRANCH")
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' KillMyTimers has an empty body here, so closing runs no cleanup.
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub dxgInvoiceCreditView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        Try
            ' The line is read from the view's focused row handle. OUTLAY, MATTER, VATCODE,
            ' LineTotal, VATVAL and NARR must all be columns of the bound table.
            Dim oData As DataRowView = dxgCheque.GetRow(dxgChequeView.FocusedRowHandle)
            ' The posting reference, date and cheque number are taken from the header labels as
            ' displayed. The fifth and seventh arguments are always empty strings.
            Dim dlg As New LedgerPaymentDetailDialog(lPostingPref.Text, lDate.Text, lChequeNo.Text, oData("OUTLAY").ToString, String.Empty, oData("MATTER").ToString, String.Empty, oData("VATCODE").ToString, oData("LineTotal").ToString, oData("VATVAL").ToString, oData("NARR").ToString)
            ' Setting the owner keeps the modal detail dialog tied to this window.
            dlg.Owner = Window.GetWindow(Me)
            dlg.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainACLedgerChequePaymentSAM4_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape calls Close, which raises Closing and so runs Window_Closing.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
