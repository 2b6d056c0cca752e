Partial Public Class DatabaseWindow

    Private Shared mbDialogAccessJoined As Boolean

    ''' <summary>
    ''' The dialogs whose body sits in KHCommonControls' dialog header get the handler's control access
    ''' once loaded, as those with the program's own header do (DialogControl.AfterLoad).
    ''' </summary>
    Private Sub DatabaseWindow_JoinDialogAccess(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If mbDialogAccessJoined Then Exit Sub
        mbDialogAccessJoined = True
        AddHandler KHCommonControls.DialogControl.DialogLoaded, AddressOf CurrentUser.SetControlAccess
    End Sub

End Class
