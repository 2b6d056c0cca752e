' Shows a read-only cheque payment batch passed in as a DataSet. The grid binds to the whole first
' table, and the header labels are filled from that table's first row. The row double-click
' handler opens a payment detail dialog built from the header labels plus the focused row's
' columns. Escape closes the window, and closing calls KillMyTimers, which is empty here like most
' IDialog members.
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid

Public Class ChequePaymentWindow
    Inherits Window
    Implements IDialog

    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
    Public Sub New(ds As DataSet)
        InitializeComponent()
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 700, 500)
        PopulateValues(ds)
    End Sub
    ''' <summary>
    ''' If ds is Nothing or has no tables or rows, nothing is bound and the labels keep their XAML
    ''' values. A missing column or a DBNull value throws, and the exception is logged and
    ''' swallowed. Labels set before the failing one stay filled.
    ''' </summary>
    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgCheque.ItemsSource = ds.Tables(0)
                lBank.Text = ds.Tables(0).Rows(0)("BankAccount")
                ' ToShortDateString uses the current culture, so the dialog opened from a grid row
                ' receives this formatted text rather than the raw value.
                lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("DATE")).ToShortDateString
                lTotal.Text = ds.Tables(0).Rows(0)("TOTAL")
                lBatchNo.Text = ds.Tables(0).Rows(0)("BATCHNO")
                lPostingPref.Text = ds.Tables(0).Rows(0)("PREF")
                lNarrative.Text = ds.Tables(0).Rows(0)("NARR")
                lPer.Text = ds.Tables(0).Rows(0)("PERNO")
                lYear.Text = ds.Tables(0).Rows(0)("YEAR")
                lEnteredBy.Text = ds.Tables(0).Rows(0)("USERCODE")
                lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("ENTRYDATE")).ToShortDateString
                lChequeNo.Text = ds.Tables(0).Rows(0)("REF")
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub dxgInvoiceCreditView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        Try
            ' The row comes from the focused handle, not from the event arguments. If no row is
            ' focused, oRow is Nothing and the resulting exception is only logged.
            Dim oRow As DataRowView = dxgCheque.GetRow(dxgChequeView.FocusedRowHandle)
            Dim pf As New MaintainACLedgerPaymentDetailDialog(lPostingPref.Text, lDate.Text, lChequeNo.Text, oRow.Item("OUTLAY").ToString, String.Empty, oRow.Item("MATTER").ToString, String.Empty, oRow.Item("VatCode").ToString, oRow.Item("VALUE").ToString, oRow.Item("VATVAL").ToString, oRow.Item("NARR").ToString)
            pf.Owner = Window.GetWindow(Me)
            pf.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub MaintainACLedgerChequePayment_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Close raises Closing, which runs KillMyTimers(True).
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
