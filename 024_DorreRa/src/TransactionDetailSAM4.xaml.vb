' Shows the details of one transaction, fetched by its ID, as the window's data context, with the
' window title taken from the transaction's type title. When the fetch returns nothing, the window
' closes before any binding happens. Escape closes the window, and the print button runs a report
' for the same transaction ID.
Imports System.ComponentModel
Imports System.Windows
Imports KHSharedControls
Imports KHSharedGlobals

Public Class TransactionDetailSAM4Dialog
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Property tdiTransaction As TransactionDetailItemSAM4

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub MyBase_AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub New(ByVal nXnID As Integer)
        Me.InitializeComponent()

        tdiTransaction = TransactionDetailItemSAM4.FetchTransaction(nXnID)
        ' Closing and leaving here keeps Title and DataContext from being read off a Nothing item.
        If tdiTransaction Is Nothing Then
            Me.Close()
            Exit Sub
        End If
        Me.Title = tdiTransaction.TransTypeTitle
        Me.DataContext = tdiTransaction
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub MyBase_KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = Input.Key.Escape Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' The report parameter is "XNID;" followed by the ID, so ID 42 gives "XNID;42".
        RunReport(Window.GetWindow(Me), "Transaction Detail", "XNID;" & tdiTransaction.XnID.ToString, True, True)
    End Sub


End Class
