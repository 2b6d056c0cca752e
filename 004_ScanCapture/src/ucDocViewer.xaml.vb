''' <summary>
''' Shows a document viewer that loads the given file when constructed.
''' </summary>
Public Class ucDocViewer
    Public Sub New(fileName As String)
        InitializeComponent()
        dvDocViewer.LoadDocument(fileName)
    End Sub

    Private Sub dvDocViewer_ZoomChanged(sender As Object, e As EventArgs) Handles dvDocViewer.ZoomChanged

    End Sub
End Class
