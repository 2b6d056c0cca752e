''' <summary>
''' The Case ribbon's document search: the text is searched in the documents the handler may see
''' (DocumentListItem.DocumentSearch, as the search and open section's page does) and a double click
''' opens the document found.
''' </summary>
Public Class MaintainDocumentSearchWindow

    Private moDocumentProcessor As DocumentProcessor

    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSearch.Click
        Dim sSearch As String = txtSearch.Text.Trim
        If sSearch = String.Empty Then Exit Sub
        BusyOrNot.SetBusy()
        Dim bTimedOut As Boolean = False
        Dim oDocs As List(Of DocumentListItem) = DocumentListItem.DocumentSearch(sSearch, bTimedOut)
        grdResults.ItemsSource = oDocs
        If oDocs Is Nothing OrElse oDocs.Count = 0 Then
            tbMessage.Text = If(bTimedOut, ResCode.GetResourceString("QueryTooLong"), ResCode.GetResourceString("NoResults"))
        Else
            tbMessage.Text = String.Empty
        End If
    End Sub

    Private Sub grdResultsView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles grdResultsView.RowDoubleClick
        Dim oItem As DocumentListItem = TryCast(grdResults.SelectedItem, DocumentListItem)
        If oItem Is Nothing Then Exit Sub
        Dim oDoc As New NSDocItem
        oDoc.IMDocID = oItem.RowIMDocID
        oDoc.FilePath = oItem.FilePath
        oDoc.Type = oItem.RowFileType
        oDoc.DocumentName = oItem.DocumentName
        oDoc.TrackReference = oItem.TrackReference
        oDoc.MatterCode = oItem.MatterCode
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Me
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        moDocumentProcessor.Documents = New List(Of NSDocItem) From {oDoc}
        moDocumentProcessor.DocumentOpen()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        If moDocumentProcessor IsNot Nothing Then moDocumentProcessor.Dispose()
        moDocumentProcessor = Nothing
    End Sub

End Class
