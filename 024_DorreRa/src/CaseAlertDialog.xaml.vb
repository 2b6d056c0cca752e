' Code-behind for a WPF alert window that meets the IDialog contract and exposes a cancellation
' flag that callers can set and read.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid

Partial Public Class CaseAlertDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Backing store for Cancelled; it starts as False until something sets it.
    ''' </summary>
    Private _Cancelled As Boolean


    ''' <summary>
    ''' Reads and writes _Cancelled directly with no checks.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
End Class
