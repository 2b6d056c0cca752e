' Shows the outcome of a script run. Callers set the public fields, then AfterLoad copies them
' into the view and reveals the message and button panels only when needed. Two separate cancel
' flags exist: Cancelled is set by the IDialog methods, and bCancelled is set by the buttons, so a
' caller must read the one matching how the dialog was closed.
Imports System.Windows

Public Class ScriptOutputDialog
    Inherits Window
    Implements IDialog

    Public sScriptName As String
    Public sLogFile As String
    Public sOutput As String
    Public bError As Boolean
    Public sMessage As String
    Public sMessageDetails As String
    Public bShowButtons As Boolean
    ''' <summary>
    ''' Defaults to True, so closing the window without pressing OK reads as cancelled.
    ''' </summary>
    Public bCancelled As Boolean = True

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        tbScriptFileTB.Text = sScriptName
        tbLogFileTB.Text = sLogFile
        txtOutput.Text = sOutput
        ' With an empty message the whole message panel stays hidden, details included. bError
        ' chooses tbError over tbMessage.
        If Not String.IsNullOrEmpty(sMessage) Then
            gMsg.Visibility = Windows.Visibility.Visible
            If bError Then
                tbError.Text = sMessage
                tbError.Visibility = Windows.Visibility.Visible
            Else
                tbMessage.Text = sMessage
                tbMessage.Visibility = Windows.Visibility.Visible
            End If
            tbMessageDetails.Text = sMessageDetails
            ' Details are shown only alongside a message and only when non-empty.
            If Not String.IsNullOrEmpty(sMessageDetails) Then
                tbMessageDetails.Visibility = Windows.Visibility.Visible
            End If
        End If

        ' Without bShowButtons the OK/Cancel row stays hidden, so bCancelled keeps its default
        ' True.
        If bShowButtons Then
            gButtons.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private _Cancelled As Boolean
    Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(val As Boolean)
            _Cancelled = val
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        bCancelled = False
        ' Me is already a Window, so GetWindow returns this dialog.
        System.Windows.Window.GetWindow(Me).Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        bCancelled = True
        System.Windows.Window.GetWindow(Me).Close()
    End Sub
End Class
