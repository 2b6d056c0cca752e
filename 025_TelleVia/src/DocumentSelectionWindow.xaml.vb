''' <summary>
''' The precedents of a diary action, to choose which are generated; OK prepares the ticked ones
''' (DocumentsToGenerate), as the generator does when no choice is needed.
''' </summary>
Friend Class DocumentSelectionWindow

    Private ReadOnly moDocuments As List(Of DocumentToGenerate)

    Public Property Cancelled As Boolean = True
    Public Property DocumentsToGenerate As List(Of DocumentToGenerate)

    Public Sub New(ByVal nActionID As Integer)
        InitializeComponent()
        moDocuments = DocumentToGenerate.ListDocuments(nActionID)
        lbDocuments.ItemsSource = moDocuments
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        DocumentsToGenerate = KHNetDocumentGenerator.PrepareDocuments(Me, moDocuments)
        Cancelled = False
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub

End Class
