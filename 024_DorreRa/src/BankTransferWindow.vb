' Shows one bank transfer batch in a WPF window: the first table of the given DataSet fills the
' grid, and that table's first row fills the header labels. Double-clicking a grid row opens a
' detail dialog built from those header labels plus the row's own columns. Escape closes the
' window, and closing calls the empty timer hook.
Imports DevExpress.Xpf.Grid
Imports System.Windows.Markup
Imports DevExpress.Xpf.Editors

Public Class BankTransferWindow
    Implements IDialog

#Region "IDialog Implementation"
    Public Property Cancelled As Boolean _
            Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel


    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

#End Region

    Sub New(ds As DataSet)
        InitializeComponent()
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 730, 500)
        ' Called after InitializeComponent so the grid and labels already exist when values are
        ' assigned.
        Me.PopulateValues(ds)
    End Sub

    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' A Nothing set, a set with no tables or an empty first table binds nothing and leaves
            ' the labels untouched.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then

                dxgBankTransfer.ItemsSource = ds.Tables(0)

                'Date, Ref, Total, p/f A/c, Bank A/c, Batch No, Narrative, Pif Ref, User Pernnr
                lBank.Text = ds.Tables(0).Rows(0)("BankAccount")
                ' Every header value comes from row 0. A missing column or a DBNull field throws,
                ' the catch logs it, and the remaining labels stay unset while the grid stays
                ' bound.
                lPayFromAc.Text = ds.Tables(0).Rows(0)("ClientBank")
                ' ToShortDateString formats with the current culture, so the label text depends on
                ' regional settings.
                lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("DATE")).ToShortDateString
                lRef.Text = ds.Tables(0).Rows(0)("REF")
                lTotal.Text = ds.Tables(0).Rows(0)("TOTAL")
                lBatchNo.Text = ds.Tables(0).Rows(0)("BATCHNO")
                lPostingPref.Text = ds.Tables(0).Rows(0)("HeadPostRef")
                lNarrative.Text = ds.Tables(0).Rows(0)("NARR")
                lPer.Text = ds.Tables(0).Rows(0)("PERNO")
                lYear.Text = ds.Tables(0).Rows(0)("YEAR")
                lEnteredBy.Text = ds.Tables(0).Rows(0)("USERCODE")
                lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0)("ENTRYDATE")).ToShortDateString

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    Private Sub dxgBankTransferView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        ' The focused row stands in for the clicked row, and its DataRowView columns supply the
        ' line values.
        Dim targetRow As DataRowView = dxgBankTransfer.GetRow(dxgBankTransferView.FocusedRowHandle)
        ' Posting reference, date and reference come from the header labels, not the row, and
        ' String.Empty fills the fifth and seventh arguments.
        Dim s = New BankTransferDetailDialog(lPostingPref.Text, lDate.Text, lRef.Text, targetRow("OUTLAY").ToString, String.Empty, targetRow("MATTER").ToString, String.Empty, targetRow("LineTotal").ToString, targetRow("NARR").ToString, targetRow("VATVAL").ToString, targetRow("FEE").ToString) With {.Owner = Window.GetWindow(Me)}
        s.ShowDialog()
    End Sub

    Private Sub MaintainACLedgerBankTransferSAM4_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If

    End Sub

End Class
