' Shows a read-only bank transfer batch. The constructor sizes the window and calls
' PopulateValues, which binds the first table of the DataSet to the grid and fills the header
' labels from that table's first row. Double-clicking a grid row opens a modal detail dialog built
' from the header labels and the focused row's columns. Pressing Escape closes the window, which
' runs the Closing handler.
Imports System.Windows.Input

Public Class BankTransferWindow2
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub


    ''' <summary>
    ''' Constructor class to load the window
    ''' </summary>
    Public Sub New(ByVal ds As DataSet)
        InitializeComponent()

        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 730, 500)

        ' Runs after InitializeComponent because it writes to named controls that only exist once
        ' the XAML is loaded.
        PopulateValues(ds)

    End Sub

    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' Every header label reads row 0, so batch-level columns must be present on the first
            ' row. A null DataSet, no tables or no rows leave the window blank.
            If (Not ds Is Nothing) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgBankTransfer.ItemsSource = ds.Tables(0)
                lBank.Content = ds.Tables(0).Rows(0).Item("BankAccount")
                lPayFromAc.Content = ds.Tables(0).Rows(0).Item("ClientBank")
                lDate.Content = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE")).ToShortDateString
                lRef.Content = ds.Tables(0).Rows(0).Item("REF")
                lTotal.Text = ds.Tables(0).Rows(0).Item("TOTAL")
                lBatchNo.Content = ds.Tables(0).Rows(0).Item("BATCHNO")
                lPostingPref.Content = ds.Tables(0).Rows(0).Item("PREF")
                lNarrative.Text = ds.Tables(0).Rows(0).Item("NARR")
                lPer.Content = ds.Tables(0).Rows(0).Item("PERNO")
                lYear.Content = ds.Tables(0).Rows(0).Item("YEAR")
                lEnteredBy.Content = ds.Tables(0).Rows(0).Item("USERCODE")
                lEnteredOn.Content = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString
            End If

        Catch ex As Exception
            ' A missing column or an unconvertible date is logged here rather than rethrown.
            ' Labels set before the failure keep their values, and the window still opens.
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Stops any timers
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub

    ''' <summary>
    ''' Kills timers and saves the state
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


    Private Sub dxgBankTransferView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        ' Reads the focused row, not a row from the event arguments, and casts it to DataRowView
        ' because the grid is bound to a DataTable.
        Dim oRow As DataRowView = dxgBankTransfer.GetRow(dxgBankTransferView.FocusedRowHandle)
        ' Posting preference, date, reference and total are taken from the label text, so the date
        ' arrives already in short-date form.
        Dim oEntryDialog As New BankTransferDetailDialog2(lPostingPref.Content, lDate.Content, lRef.Content, oRow.Item("OUTLAY").ToString, String.Empty, oRow.Item("MATTER").ToString, String.Empty,
                                                     lTotal.Text.Trim, oRow.Item("NARR").ToString, oRow.Item("VATVAL").ToString, oRow.Item("FEE").ToString)
        oEntryDialog.Owner = GetWindow(Me)
        oEntryDialog.ShowDialog()
    End Sub

    Private Sub MaintainACLedgerBankTransfer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Close raises Closing, so Escape also reaches KillMyTimers.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
