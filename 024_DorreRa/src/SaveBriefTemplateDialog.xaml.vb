''' <summary>
''' Saves a bundle's sections as a template (SaveBriefTemplate), which the template list
''' (BriefTemplatesDialog) shows and a new bundle can start from.
''' </summary>
Public Class SaveBriefTemplateDialog
    Implements IDialog, IDisposable

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Public Property SourceBrief As BriefInfo

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        If SourceBrief Is Nothing Then Exit Sub
        txtTitle.Text = SourceBrief.TITLE
        txtDescription.Text = SourceBrief.DESCRIPTION
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If SourceBrief Is Nothing OrElse txtTitle.Text.Trim = String.Empty Then Exit Sub
        If DBCode.ExecuteNonQueryStayConnected("SaveBriefTemplate", SourceBrief.ID.ToString, txtTitle.Text.Trim, txtDescription.Text.Trim, CurrentUser.msCurrentHandler) >= 1 Then
            Cancelled = False
            Close()
        End If
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub SaveBriefTemplateDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
