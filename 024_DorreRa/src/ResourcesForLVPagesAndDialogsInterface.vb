''' <summary>
''' A window whose list views hand their double clicks and column resizes to it, through the shared
''' handlers of ResourcesForLVPagesAndDialogs.
''' </summary>
Public Interface ResourcesForLVPagesAndDialogsInterface
    Sub ListViewItemDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    Sub GridColumnSizeChanged(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
End Interface
