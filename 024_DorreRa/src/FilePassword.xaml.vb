' Asks the user for a password. On OK, the dialog copies the text from the password box into
' Password and clears Cancelled. On Cancel, it sets Cancelled and leaves Password unchanged.
' Callers should check Cancelled before reading Password after the window closes.
Imports System.Windows

Public Class FilePasswordDialog
    Implements IDialog

#Region "Properties"
    Public Property Password As String

#End Region

#Region "IDIalog"
    Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Password = txtPassword.Password
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'not persised

    End Sub
#End Region

    Public Sub New()
        ' Password is set to empty before the window is built, so a cancelled dialog reports an
        ' empty password.
        Password = String.Empty

        InitializeComponent()
        dcLoad.DoLoaded(Me)
    End Sub

#Region "Events"
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    ''' <summary>
    ''' Puts the caret in the password box each time the window is activated.
    ''' </summary>
    Private Sub FilePassword_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        txtPassword.Focus()
    End Sub
#End Region
End Class
