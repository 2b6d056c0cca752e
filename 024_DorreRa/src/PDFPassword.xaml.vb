''' <summary>
''' Asks for the password that e-mailed PDF copies are encrypted with (Email as Encrypted PDF).
''' </summary>
Public Class PDFPassword
    Implements IDialog

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    ''' <summary>
    ''' The password entered; empty when cancelled.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            If Cancelled Then Return String.Empty
            Return pbPassword.Password
        End Get
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If pbPassword.Password = String.Empty OrElse pbPassword.Password <> pbConfirm.Password Then
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Me, ResCode.GetResourceString("PDFPasswordsDoNotMatch"), Me.Title, MessageDialog.IconType.Warning, oButtons, Nothing, 1)
            Exit Sub
        End If
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        pbPassword.Focus()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub PDFPassword_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

End Class
