''' <summary>
''' The documents a search found, across matters: the hits come as the search index's result
''' (oResults), as a list (oResultsFromSearch) or with the way back to the search (DBH). The selected
''' document is previewed; a double click opens its matter's document manager on it.
''' </summary>
Public Class DocumentSearchResultsPage
    Implements ICenterForm

    Public Property SearchString As String = String.Empty
    Public Property oResults As Xml.XmlDocument
    Public Property oResultsFromSearch As List(Of DocumentListItem)
    Public Property DBH As DocSearchBackHandler
    Public Property MaxResultsExceeded As Boolean
    Public Property MaxResults As Integer

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility <> Visibility.Visible Then
            pvPreview.Clear()
            Exit Sub
        End If
        Dim oDocs As List(Of DocumentListItem)
        If DBH IsNot Nothing Then
            oDocs = DBH.oSource
        ElseIf oResultsFromSearch IsNot Nothing Then
            oDocs = oResultsFromSearch
        ElseIf oResults IsNot Nothing Then
            oDocs = DocumentListItem.GetDocumentList(oResults)
        Else
            oDocs = New List(Of DocumentListItem)
        End If
        tbSearch.Text = SearchString
        tbMaxResults.Text = If(MaxResultsExceeded, ResCode.GetResourceString("QueryTooLong"), String.Empty)
        grdResults.ItemsSource = oDocs
        If DBH IsNot Nothing AndAlso DBH.nSelected > 0 AndAlso oDocs IsNot Nothing AndAlso DBH.nSelected < oDocs.Count Then
            grdResults.SelectedItem = oDocs(DBH.nSelected)
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If bClearPreview Then pvPreview.Clear()
    End Sub

    Private Sub grdResults_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs)
        pvPreview.Clear()
        Dim oDoc As DocumentListItem = TryCast(grdResults.SelectedItem, DocumentListItem)
        If oDoc Is Nothing Then Exit Sub
        If DBH IsNot Nothing AndAlso DBH.oSource IsNot Nothing Then DBH.nSelected = DBH.oSource.IndexOf(oDoc)
        If oDoc.TrackReference <> 0 Then DocumentListItem.LogAccess(oDoc.TrackReference, "Preview")
        pvPreview.PreviewTempSubfolder = "KHDocSearchResults"
        pvPreview.PreviewFile(oDoc.DocumentName, oDoc.FilePath, oDoc.RowFileType, oDoc.RowIMDocID, oDoc.TrackReference)
    End Sub

    ''' <summary>
    ''' The document's matter becomes the current one and its document manager selects it.
    ''' </summary>
    Private Sub grdResults_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim oDoc As DocumentListItem = TryCast(grdResults.SelectedItem, DocumentListItem)
        If oDoc Is Nothing OrElse oDoc.TrackReference = 0 OrElse String.IsNullOrEmpty(oDoc.MatterCode) OrElse oDoc.MatterCode = "n/a" Then Exit Sub
        pvPreview.Clear()
        Globals.SetCurrentMatterAndFormFields(oDoc.MatterCode)
        CaseDocumentsPage.SelectTrackReferenceAfterLoad = oDoc.TrackReference
        With Globals.oMainWindow
            .MainBottomMenu.SetItemActive(.MainBottomMenu.btnBottomMenuClientCaseOptions)
            .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuClientCase.navBar.Groups(0)
            .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuClientCase.smDocumentManager
            Dim oCaseDocs As CaseDocumentsPage = .MainCenterForm.GetCaseDocumentsPage()
            If oCaseDocs IsNot Nothing Then oCaseDocs.PreselectTrackReference = oDoc.TrackReference
        End With
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs)
        pvPreview.Clear()
        Globals.oMainWindow.MainCenterForm.GetDocumentSearchPage()
    End Sub

End Class
