' Shows one ledger journal: its lines go into the grid and its header fields into labels, read
' from the first table of the data set passed to the constructor. Double-clicking a grid line
' opens a modal detail dialog built from that row plus the header labels' text. Pressing Escape
' closes the window.
Imports System.ComponentModel
Public Class LedgerJournalDialog
    Implements IDialog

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

        ' Add any initialization after the InitializeComponent() call.
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 730, 500)

        ' Population runs after InitializeComponent because it writes to the named grid and
        ' labels, which exist only once the XAML has loaded.
        PopulateValues(ds)

    End Sub


    Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' Header labels are taken only from row 0. If the set is Nothing, or has no table or
            ' no rows, the grid and labels keep their designed state.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgJournals.ItemsSource = ds.Tables(0)
                lBranch.Text = ds.Tables(0).Rows(0).Item("BRANCH")
                lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE")).ToShortDateString
                lRef.Text = ds.Tables(0).Rows(0).Item("REF")
                lBatchNo.Text = ds.Tables(0).Rows(0).Item("BATCHNO")
                lPostingPref.Text = ds.Tables(0).Rows(0).Item("HeadPostRef")
                lNarrative.Text = ds.Tables(0).Rows(0).Item("NARR")
                PeriodTextBox.Text = ds.Tables(0).Rows(0).Item("PERNO")
                lYear.Text = ds.Tables(0).Rows(0).Item("YEAR")
                lEnteredBy.Text = ds.Tables(0).Rows(0).Item("USERCODE")
                lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString
            End If
        Catch ex As Exception
            ' An exception such as a missing column or a DBNull field is logged here, so labels
            ' after the failing line stay unset.
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub dxgJournalsView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try
            ' The focused row is cast to DataRowView because the grid's ItemsSource is a
            ' DataTable.
            Dim row As DataRowView = CType(dxgJournals.GetRow(dxgJournalsView.FocusedRowHandle), DataRowView)

            ' Header values are passed as label text, so the date arrives as the short date string
            ' shown on screen. Two arguments are passed as empty strings.
            Dim editWin As New LedgerJournalDetailDialog(lPostingPref.Text, lDate.Text,
                                    lRef.Text,
                                    row("OUTLAY").ToString,
                                    String.Empty,
                                    row("MATTER").ToString,
                                    String.Empty,
                                    row("LineTotal").ToString,
                                    row("NARR").ToString,
                                    row("VATVAL").ToString,
                                    lBranch.Text.Trim)
            ' Setting Owner ties the detail dialog to this window while ShowDialog blocks.
            editWin.Owner = Window.GetWindow(Me)
            editWin.ShowDialog()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainACLedgerJournalsSAM4_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
