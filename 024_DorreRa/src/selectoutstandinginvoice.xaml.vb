' Lists the current matter's outstanding invoices in a grid and lets the user pick one. The
' constructor fetches the list, AfterLoad binds it to the grid, and Dispose drops it. A
' double-click or OK sets SelectedInvoice with Cancelled False, while Cancel or Escape sets
' Cancelled True and clears the selection. Each path then closes the window, and the caller reads
' both properties afterwards.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports DevExpress.Xpf.Grid

''' <summary>
''' Interaction logic for SelectOutstandingInvoice.xaml
''' </summary>
Partial Public Class SelectOutstandingInvoiceDialog2
    Implements IDisposable, IDialog

    ''' <summary>
    ''' Filled in the constructor, bound to the grid in AfterLoad and set to Nothing in Dispose.
    ''' </summary>
    Private oInvoices As List(Of DebtLedgerListItem)

    Public Property SelectedInvoice As DebtLedgerListItem

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Binding happens here rather than in the constructor, so the grid shows nothing until
    ''' AfterLoad runs.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        gSelectInvoices.ItemsSource = oInvoices
        gSelectInvoicesView.AutoWidth = True
    End Sub

    Public Sub New()
        InitializeComponent()

        Cancelled = False
        ' Depends on the main window having a current matter; if moCurrentMatter is Nothing,
        ' construction throws.
        oInvoices = DebtLedgerListItem.GetOutstandingInvoices(Globals.oMainWindow.moCurrentMatter.MatterCode)

    End Sub



    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)

        ' The flag makes repeated Dispose calls do nothing after the first; the disposing argument
        ' is not consulted.
        If Not Me.disposedValue Then
            oInvoices = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub gSelectInvoices_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gSelectInvoices.MouseDoubleClick
        If e.ChangedButton = MouseButton.Left Then
            ' Ignores double-clicks that land on borders, repeat buttons, rectangles or grid
            ' panels, so only clicks on row content choose an invoice.
            If Not TypeOf e.OriginalSource Is Border AndAlso Not TypeOf e.OriginalSource Is Primitives.RepeatButton AndAlso Not TypeOf e.OriginalSource Is Rectangle AndAlso Not TypeOf e.OriginalSource Is Grid Then
                Dim tb As GridControl = TryCast(e.Source, GridControl)

                If tb IsNot Nothing Then
                    ' CurrentItem is the focused row; any other item type yields Nothing and the
                    ' dialog stays open.
                    Dim invoice As DebtLedgerListItem = TryCast(tb.CurrentItem, DebtLedgerListItem)

                    If invoice IsNot Nothing Then
                        SelectedInvoice = invoice
                        Cancelled = False
                        Me.Close()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        SelectedInvoice = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Zero or several selected rows leave the dialog open with no message; DirectCast throws
        ' if the row is not a DebtLedgerListItem.
        If gSelectInvoices.SelectedItems.Count = 1 Then
            SelectedInvoice = DirectCast(gSelectInvoices.SelectedItems(0), DebtLedgerListItem)
            Cancelled = False
            Me.Close()
        End If
    End Sub

    Private Sub SelectOutstandingInvoice_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape gives the same result as the Cancel button.
        If e.Key = Key.Escape Then
            Cancelled = True
            SelectedInvoice = Nothing
            Me.Close()
        End If
    End Sub
End Class
