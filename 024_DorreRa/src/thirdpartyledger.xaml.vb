' Shows one supplier's third-party ledger in a grid. The constructor stores the supplier, and the
' IDialog AfterLoad hook calls LoadGrid, which runs the named "FetchThirdPartySupplier" statement
' with that supplier as its parameter and binds the returned table to the grid. Escape closes the
' window, and load errors are logged rather than rethrown.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports KHSearch
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Controls
Imports DorreRa.Statements

Public Class ThirdPartyLedgerDialog
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
    ''' <summary>
    ''' Set only in the constructor and used as the query's single parameter, so it holds its value
    ''' before AfterLoad runs.
    ''' </summary>
    Private _Supplier As String

    Public Sub New(ByVal supplier As String)

        ' This call is required by the designer.
        InitializeComponent()

        _Supplier = supplier

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub CreditorsLedger_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Closing on Escape leaves Cancelled unchanged.
        If e.Key = Input.Key.Escape Then
            Close()
        End If
    End Sub

    Private Sub LoadGrid()
        Try
            ' OleDb matches parameters by position rather than by name, so this array's order must
            ' follow the placeholders in the SQL statement.
            Dim params As OleDbParameter() = {
                 New OleDbParameter("@Supplier", _Supplier)}

            Dim data As DataTable = moKHD.FillDataTableWithoutTransaction(
                                        ResCode.GetSQLStatement("FetchThirdPartySupplier"), params)

            gvThirdPartyLedger.ItemsSource = data

        Catch ex As Exception
            ' The exception is swallowed, so the dialog stays open and the grid keeps whatever
            ' ItemsSource it had before, which is none on the first load.
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
