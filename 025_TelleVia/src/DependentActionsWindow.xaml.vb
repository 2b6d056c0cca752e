''' <summary>The actions that a diary action depends on, when some are not done yet.</summary>
Friend Class DependentActionsWindow

    Public Sub New(ByVal oActions As List(Of DependentAction))
        InitializeComponent()
        lvActions.ItemsSource = oActions
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

End Class
