' Shows a grid of BankListItem entries and reports the user's choice through SelectedBank and
' Cancelled. The grid is filled in AfterLoad from BankListItem.ListBanksForPostPayment, not in the
' constructor. A left double-click on row content, or OK with exactly one selected row, sets
' SelectedBank, clears Cancelled and closes. The Cancel button and Escape set Cancelled and clear
' SelectedBank before closing.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports DevExpress.Xpf.Grid

Public Class SelectBankDialog
    Implements IDisposable
    Implements IDialog

    'VARIABLES
    Private _SelectedBank As BankListItem
    Public Property SelectedBank As BankListItem
        Get
            Return _SelectedBank
        End Get
        Set(value As BankListItem)
            _SelectedBank = value
        End Set
    End Property

    'DIALOG PARAMETERS
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    'DIALOG METHODS
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    ''' <summary>
    ''' Private, yet callable through IDialog; until it runs the grid has no ItemsSource and shows
    ''' nothing.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Me.gBanks.ItemsSource = BankListItem.ListBanksForPostPayment
        Me.gBanksView.AutoWidth = True
    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Cancelled = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' disposedValue makes repeat calls harmless; neither branch releases anything.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private disposedValue As Boolean        ' To detect redundant calls

    Private Sub gBanks_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gBanks.MouseDoubleClick
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            ' Clicks whose original source is a Border, RepeatButton, Rectangle or Grid are
            ' ignored, so hitting such chrome (for example scroll bar buttons) does not pick a
            ' bank.
            If TypeOf e.OriginalSource Is Border = False And TypeOf e.OriginalSource Is Primitives.RepeatButton = False And TypeOf e.OriginalSource Is Rectangle = False And TypeOf e.OriginalSource Is Grid = False Then

                Dim oGrid As GridControl = TryCast(e.Source, GridControl)
                If oGrid Is Nothing = False Then

                    ' The focused row (CurrentItem) decides here, whereas OK uses SelectedItems.
                    Dim oBank As BankListItem = TryCast(oGrid.CurrentItem, BankListItem)
                    If oBank Is Nothing = False Then

                        Me.SelectedBank = oBank
                        Me.Cancelled = False
                        Me.Close()


                    End If


                End If

            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.SelectedBank = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        ' With zero or several rows selected OK does nothing and the dialog stays open; CType
        ' throws rather than yielding Nothing if the item is not a BankListItem.
        If Me.gBanks.SelectedItems.Count = 1 Then

            Me.SelectedBank = CType(Me.gBanks.SelectedItems(0), BankListItem)
            Me.Cancelled = False
            Me.Close()

        End If

    End Sub

    Private Sub SelectBank_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape mirrors btnCancel_Click.
        If e.Key = Windows.Input.Key.Escape Then
            Me.Cancelled = True
            Me.SelectedBank = Nothing
            Me.Close()
        End If
    End Sub

End Class
