''' <summary>
''' A WPF dialog that lists the outstanding invoices for the matter currently open in oMainWindow.
''' The user's choice is returned through SelectedInvoice and Cancelled. The constructor fetches the
''' invoices once, and AfterLoad binds them to the grid. Double-click or OK with a single selected
''' row accepts the choice, Cancel or Escape clears it, and Dispose releases the list.
''' </summary>
Public Class SelectOutstandingInvoiceDialog
    Implements IDialog, IDisposable

    ''' <summary>
    ''' Filled in the constructor, bound to the grid in AfterLoad and set to Nothing by Dispose.
    ''' </summary>
    Private oInvoices As List(Of DebtLedgerListItemSAM4)

    Public Property SelectedInvoice As DebtLedgerListItemSAM4
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Shadows Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Shadows Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' Until this runs the grid has no source, so it must follow construction.
        gSelectInvoices.ItemsSource = oInvoices
        gSelectInvoicesView.AutoWidth = True
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Cancelled = False

        ' SAM4 LIVE
        oInvoices = DebtLedgerListItemSAM4.GetOutstandingInvoices(oMainWindow.moCurrentMatter.MatterCode)

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        Try

        Catch

        End Try
    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, _
                               ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        Try

        Catch

        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first Dispose clears the list; later calls find the flag already set and do
        ' nothing.
        If Not Me.disposedValue Then
            Me.oInvoices = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub gSelectInvoices_MouseDoubleClick(sender As System.Object, _
                                                e As System.Windows.Input.MouseButtonEventArgs) _
                                                Handles gSelectInvoices.MouseDoubleClick
        ' Only left double-clicks on row content get past this guard; clicks on borders, repeat
        ' buttons, rectangles or grid panels leave the dialog open.
        If Not e.ChangedButton = System.Windows.Input.MouseButton.Left _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Border _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Primitives.RepeatButton _
        OrElse TypeOf e.OriginalSource Is System.Windows.Shapes.Rectangle _
        OrElse TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then
            Exit Sub
        End If

        Dim grid As DevExpress.Xpf.Grid.GridControl = TryCast(e.Source, DevExpress.Xpf.Grid.GridControl)
        If grid IsNot Nothing Then
            ' If the focused row is missing or is not an invoice item, nothing is selected and the
            ' dialog stays open.
            Dim invoice As DebtLedgerListItemSAM4 = TryCast(grid.CurrentItem, DebtLedgerListItemSAM4)
            If invoice IsNot Nothing Then
                Me.SelectedInvoice = invoice
                Me.Cancelled = False
                Me.Close()
            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.SelectedInvoice = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' With zero rows or several rows selected, OK has no effect.
        If Me.gSelectInvoices.SelectedItems.Count = 1 Then
            Me.SelectedInvoice = CType(Me.gSelectInvoices.SelectedItems.Item(0), DebtLedgerListItemSAM4)
            Me.Cancelled = False
            Me.Close()
        End If
    End Sub

    Private Sub SelectOutstandingInvoice_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown

        ' Escape matches Cancel: the choice is cleared and Cancelled is set before closing.
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Cancelled = True
            Me.SelectedInvoice = Nothing
            Me.Close()
        End If

    End Sub


End Class
