' Shows one ledger lodgement read-only. The constructor passes a DataSet to PopulateValues, which
' binds its first table to the grid and copies header fields from that table's first row into
' labels. Double-clicking a grid row opens a detail dialog that combines those header labels with
' the clicked row's columns. The IDialog members have empty bodies, and Escape closes the window.
Imports System.Data
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Public Class LedgerLodgementWindow
    Implements IDialog




    Public Property Cancelled As Boolean Implements IDialog.Cancelled

   
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

  
    Private Sub AfterLoad() Implements IDialog.AfterLoad
       
    End Sub
    Public Sub New(ByVal ds As System.Data.DataSet)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        PopulateValues(ds)
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 730, 500)
    End Sub

    Public Sub PopulateValues(ByRef ds As System.Data.DataSet)
        Try
            ' Header values come from row 0 only. A missing or empty DataSet leaves the grid
            ' unbound and the labels at their designer defaults, and nothing is logged.
            If Not (ds Is Nothing) AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgLodgement.ItemsSource = ds.Tables(0)

                lBank.Content = ds.Tables(0).Rows(0)("BankAccount")
                ' A DBNull or unconvertible DATE throws here and is logged, so every label after
                ' this line keeps its default.
                lDate.Content = Convert.ToDateTime(ds.Tables(0).Rows(0)("DATE")).ToShortDateString
                
                lRef.Content = ds.Tables(0).Rows(0)("REF")
                ' The total goes into a text control whose trimmed text is later handed to the
                ' detail dialog.
                lTotal.Text = ds.Tables(0).Rows(0)("TOTAL")
                lBatchNo.Content = ds.Tables(0).Rows(0)("BATCHNO")
                lPostingPref.Content = ds.Tables(0).Rows(0)("PREF")
                lNarrative.Text = ds.Tables(0).Rows(0)("NARR")
                PeriodLabel.Content = ds.Tables(0).Rows(0)("PERNO")
                lYear.Content = ds.Tables(0).Rows(0)("YEAR")
                lEnteredBy.Content = ds.Tables(0).Rows(0)("USERCODE")
                lEnteredOn.Content = Convert.ToDateTime(ds.Tables(0).Rows(0)("ENTRYDATE")).ToShortDateString
            End If
           
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
       
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub dxgLodgementView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try
            ' If GetRow yields no row, the indexing below throws and is logged, and no dialog
            ' opens.
            Dim row As System.Data.DataRowView = dxgLodgement.GetRow(dxgLodgementView.FocusedRowHandle)
            ' The header fields are read back from the labels rather than the DataSet, and two
            ' arguments are passed as empty strings.
            Dim detailDialog As LedgerLodgementDetailDialog = New LedgerLodgementDetailDialog(lPostingPref.Content, lDate.Content, lRef.Content, row("OUTLAY").ToString, String.Empty, row("MATTER").ToString, String.Empty, lTotal.Text.Trim, row("NARR").ToString, row("VATVAL").ToString) With {.Owner = Window.GetWindow(Me)}
            detailDialog.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainACLedgerLodgement_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    
End Class
