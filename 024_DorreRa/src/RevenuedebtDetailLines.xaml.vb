' Shows the outstanding debt lines for the main window's current matter in a grid, with tax,
' interest and combined totals beneath it. LoadGrid runs the GetDebtBreakDown query keyed by
' matter code: its first result table feeds the grid and its second supplies the initial totals.
' The add and change handlers, from buttons or from the grid menu, open RevenueAddDebtDetailLines
' modally and reload the grid once it closes. When the grid filter changes, the totals are
' recomputed from the rows still visible.
Imports DevExpress.Xpf.Printing
Imports System.Data.OleDb
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Xpf.Editors
Imports System.Windows

Partial Public Class RevenueDebtDetailLinesWindow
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

    ''' <summary>
    ''' The grid is first filled here, after the dialog has loaded, rather than in the constructor.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the editor closes, so the LoadGrid call that follows shows whatever
    ''' the editor saved. The add paths pass 0 instead of a RecordID.
    ''' </summary>
    Private Sub btn_insert_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Dim ols As New RevenueAddDebtDetailLines(0)
        ols.Owner = Window.GetWindow(Me)
        ols.ShowDialog()
        Call LoadGrid()
    End Sub

    Private Sub btn_change_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        ' Both checks must pass before RecordID is read. The ID comes from the focused row, which
        ' is passed to the editor.
        If gvRevenueDebt.VisibleRowCount > 0 AndAlso gvRevenueDebt.SelectedItems.Count > 0 Then
            Dim TID As Integer = gvRevenueDebt.GetCellValue(gvRevenueDebt.View.FocusedRowHandle, "RecordID")
            Dim ols As New RevenueAddDebtDetailLines(TID)
            ols.Owner = Window.GetWindow(Me)
            ols.ShowDialog()
            Call LoadGrid()
        End If

    End Sub

    ''' <summary>
    ''' Grid rows come from the first result table and the summary totals from the second. Any
    ''' exception is logged and not rethrown, so the window stays open.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            Dim oDebtDetailsDataTable As DataTable = Nothing
            Dim oDebtSummaryDataTable As DataTable = Nothing

            Dim oParams(0) As OleDbParameter
            oParams(0) = New OleDbParameter("@MATTERCODE", Globals.oMainWindow.moCurrentMatter.MatterCode)
            Dim ods As DataSet = Nothing
            Try
                ' A failed query is swallowed here, leaving ods as Nothing. The grid then binds to
                ' Nothing and all three totals show 0.
                ods = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDebtBreakDown"), oParams, True)
            Catch
            End Try

            If ods IsNot Nothing AndAlso ods.Tables IsNot Nothing Then
                If ods.Tables.Count > 0 Then
                    oDebtDetailsDataTable = ods.Tables(0)
                End If
                If ods.Tables.Count > 1 Then
                    oDebtSummaryDataTable = ods.Tables(1)
                End If
            End If

            ' Columns are addressed by position, so columns 5 to 10 must remain the amount
            ' columns. The format adds thousands separators and two decimals and puts negatives in
            ' parentheses: -1234.5 displays as (1,234.50).
            gvRevenueDebt.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}
            gvRevenueDebt.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}
            gvRevenueDebt.Columns(7).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}
            gvRevenueDebt.Columns(8).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}
            gvRevenueDebt.Columns(9).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}
            gvRevenueDebt.Columns(10).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings With {.DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"}

            gvRevenueDebt.ItemsSource = oDebtDetailsDataTable

            Dim dTotaltax As Decimal = 0.0
            Dim dTotalInterest As Decimal = 0.0

            ' If the summary table is missing or has no rows, both totals stay at 0.
            If oDebtSummaryDataTable IsNot Nothing _
             AndAlso oDebtSummaryDataTable.Rows IsNot Nothing _
             AndAlso oDebtSummaryDataTable.Rows.Count > 0 Then
                dTotaltax = CDec(oDebtSummaryDataTable.Rows(0)("TotalOSTaxAmount"))
                dTotalInterest = CDec(oDebtSummaryDataTable.Rows(0)("TotalOSInterestAmt"))
            End If

            txtOStax.Text = dTotaltax
            txtOSInterest.Text = dTotalInterest
            ' The total is the sum of the two decimals; for example, tax 100.50 plus interest
            ' 20.25 shows 120.75.
            txtOSTotal.Text = Convert.ToString(dTotaltax + dTotalInterest)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as btn_change_Click, started from the grid's context menu.
    ''' </summary>
    Private Sub gvChangeMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        If gvRevenueDebt.VisibleRowCount > 0 AndAlso gvRevenueDebt.SelectedItems.Count > 0 Then
            Dim TID As Integer = gvRevenueDebt.GetCellValue(gvRevenueDebt.View.FocusedRowHandle, "RecordID")
            Dim ext As New RevenueAddDebtDetailLines(TID)
            ext.Owner = Window.GetWindow(Me)
            ext.ShowDialog()
            Call LoadGrid()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as btn_insert_Click, started from the grid's context menu.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        Dim mext As New RevenueAddDebtDetailLines(0)
        mext.Owner = Window.GetWindow(Me)
        mext.ShowDialog()
        Call LoadGrid()

    End Sub

    ''' <summary>
    ''' Close raises Closing, which is handled by Window_Closing.
    ''' </summary>
    Private Sub btn_Close_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btn_Close.Click
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Totals here are summed from the OSTAXAMOUNT and OSINTERESTAMT cells of the rows that pass
    ''' the filter, not from the summary table. A filter that leaves no rows therefore shows 0 for
    ''' all three totals.
    ''' </summary>
    Private Sub gvRevenueDebt_FilterChanged(sender As Object, e As RoutedEventArgs) Handles gvRevenueDebt.FilterChanged
        Dim dOSTaxTot1 As Decimal = 0.0
        Dim dOSInterestTot1 As Decimal = 0.0
        Try
            For i = 0 To gvRevenueDebt.VisibleRowCount - 1
                dOSTaxTot1 += Convert.ToDecimal(gvRevenueDebt.GetCellValue(i, "OSTAXAMOUNT"))
                dOSInterestTot1 += Convert.ToDecimal(gvRevenueDebt.GetCellValue(i, "OSINTERESTAMT"))
            Next
            txtOStax.Text = dOSTaxTot1
            txtOSInterest.Text = dOSInterestTot1
            txtOSTotal.Text = Convert.ToString(dOSTaxTot1 + dOSInterestTot1)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
