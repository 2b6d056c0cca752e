' WPF dialog that closes itself through an accept or cancel path and records which one was taken
' in Cancelled for the caller to read afterwards. Its constructor builds the designer components
' first, then passes the window to dcLoad.DoLoaded.
Imports System.Windows
Imports System.Windows.Controls

Public Class MaintainWindowTemplateDialog
    Implements IDialog

#Region "Properties"
    Private _Cancelled As Boolean
    Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

#End Region

#Region "Accept/Cancel/Close"
    ''' <summary>
    ''' Cancelled is set before Close, so its value is already final when the window closes.
    ''' </summary>
    Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

#End Region

#Region "Functions"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        dcLoad.DoLoaded(Me)
    End Sub
    Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

#End Region

End Class
