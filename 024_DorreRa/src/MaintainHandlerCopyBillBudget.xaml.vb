' Shows one handler's earlier budget years in a DevExpress grid and copies the year the user picks
' by running a stored SQL statement. The handler passed to the constructor is the parameter for
' both the grid query and the copy. The grid fills when AfterLoad fires. A grid double-click or OK
' copies the focused year, sets DialogResult to True and closes. Cancel sets it to False.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Grid

Public Class CopyBillBudgetDialog

    Inherits Window
    Implements IDialog

    Private _Cancelled As Boolean
    Private _Handler As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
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

    Private Sub DialogShared_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New(ByVal Handler As String)
        _Handler = Handler
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub dxgHandlerCopyBill_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles dxgHandlerCopyBill.MouseDoubleClick
        Add()
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Ok.Click
        Add()
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_cancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub MaintainHandlerCopyBillBudget_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            ' Escape closes without setting DialogResult, so a modal caller gets False, the same
            ' as Cancel.
            Me.Close()
        End If
    End Sub

    Private Sub LoadGrid()
        Dim prms As OleDbParameter() = New OleDbParameter() {
            New OleDbParameter("@HANDLER", _Handler)
        }

        Dim DS As DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetPreviousYearsHandlerBudgets"), prms, True)

        ' The grid is bound only when the first table has rows. Otherwise it stays empty, and Add
        ' finds no focused Year and does nothing.
        If DS IsNot Nothing AndAlso DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
            dxgHandlerCopyBill.ItemsSource = DS.Tables(0)
            Dim ncol As Integer = 2
            ' Columns from index 2 on get a fixed width of 150, and the first two keep their own
            ' widths. With fewer than three columns the loop does not run.
            For ncol = 2 To dxgHandlerCopyBill.Columns.Count - 1
                dxgHandlerCopyBill.Columns(ncol).Width = 150
                dxgHandlerCopyBill.Columns(ncol).FixedWidth = True
            Next
        End If
    End Sub

    Private Sub Add()
        ' With no focused row, or a row with no Year, nothing is copied and the dialog stays open.
        If dxgHandlerCopyBill.GetFocusedRowCellValue("Year") Is Nothing Then
            Return
        End If

        ' An empty Year string is sent as 0. Any other value goes through unchanged.
        Dim prms As OleDbParameter() = New OleDbParameter() {
            New OleDbParameter("@Handler", _Handler),
            New OleDbParameter("@CopyFromYear", If(String.IsNullOrEmpty(CStr(dxgHandlerCopyBill.GetFocusedRowCellValue("Year"))), Convert.ToInt32(0), dxgHandlerCopyBill.GetFocusedRowCellValue("Year")))
        }

        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyHandlerBudgetYear"), prms, True)

        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
