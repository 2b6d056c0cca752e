Partial Public Class DatabaseWindow

    ''' <summary>
    ''' The document generator's requests reach the program's handlers from the start (Globals.GeneratorEvents.vb).
    ''' </summary>
    Private Sub DatabaseWindow_JoinDocumentGenerator(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Globals.JoinDocumentGeneratorEvents()
    End Sub

End Class
