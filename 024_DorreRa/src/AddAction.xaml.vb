' A WPF dialog window that satisfies the IDialog contract so it can be driven like the program's
' other dialogs. The constructor stores an access status, an id and an optional action text in
' fields. It then builds the controls and disables a set of email, document and action controls
' when the global precedents permission is off. Finally it loads the grid, and closing the window
' calls KillMyTimers.
Partial Public Class CaseActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    Dim _Cancelled As Boolean
    Private dsAction As DataSet
    Dim Category As String
    Dim AccessStatus As String
    Dim ActionID As String
    Dim CasePlan As String

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

#Region "Timers"

    Private WithEvents tModifyAssociate As System.Windows.Threading.DispatcherTimer

#End Region

#Region "Controls"


#End Region

#Region "Dialog Handling"
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub


#End Region

#Region "Basic Sub/Functions"

    ''' <summary>
    ''' Action defaults to an empty string, so CasePlan is never Nothing when the argument is
    ''' omitted.
    ''' </summary>
    Public Sub New(status As String, id As String, Optional Action As String = "")
        AccessStatus = status
        ActionID = id
        CasePlan = Action

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not Globals.CanDoPrecedents Then
            ' This must follow InitializeComponent, because the named controls are created there.
            bAddEmail.IsEnabled = False
            barAddEmail.IsEnabled = False
            bModifyEmail.IsEnabled = False
            barModifyEmail.IsEnabled = False
            barWord.IsEnabled = False
            bDocumentProperty.IsEnabled = False
            barOpenDocument.IsEnabled = False
            barSelectAction.IsEnabled = False
            barEditAction.IsEnabled = False

        End If

        ' This runs last, after the fields are assigned and the controls are enabled or disabled.
        LoadGrid()


    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    'Close the timer on close of the window.
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' True is passed for bClearPreview on every close.
        KillMyTimers(True)
    End Sub

#End Region


End Class
