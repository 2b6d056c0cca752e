''' <summary>
''' The search and open section's document search (Search/Open, Document Search): the text is
''' searched in the documents of every matter (DocumentListItem.DocumentSearch) and the hits are
''' shown on the results page, which can come back here.
''' </summary>
Public Class DocumentSearchPage
    Implements ICenterForm

    ''' <summary>
    ''' As many documents as the results page lists.
    ''' </summary>
    Public Const MaxResults As Integer = 500

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility = Visibility.Visible Then
            tbMessage.Text = String.Empty
            txtSearch.Focus()
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Private Sub txtSearch_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then DoSearch()
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)
        DoSearch()
    End Sub

    Private Sub DoSearch()
        Dim sSearch As String = txtSearch.Text.Trim
        If sSearch = String.Empty Then Exit Sub
        BusyOrNot.SetBusy()
        Dim bTimedOut As Boolean = False
        Dim oDocs As List(Of DocumentListItem) = DocumentListItem.DocumentSearch(sSearch, bTimedOut)
        If oDocs Is Nothing OrElse oDocs.Count = 0 Then
            tbMessage.Text = If(bTimedOut, ResCode.GetResourceString("QueryTooLong"), ResCode.GetResourceString("NoResults"))
            Exit Sub
        End If
        Dim oBack As New DocSearchBackHandler
        oBack.SearchString = sSearch
        oBack.oSearch = sSearch
        oBack.bMaxResultsExceeded = bTimedOut OrElse oDocs.Count > MaxResults
        oBack.nMaxResults = MaxResults
        oBack.oSource = If(oDocs.Count > MaxResults, oDocs.GetRange(0, MaxResults), oDocs)
        oBack.GoBackTo = "DocumentSearch"
        Globals.oMainWindow.MainCenterForm.GetDocumentSearchResultsPage(oBack)
    End Sub

End Class
