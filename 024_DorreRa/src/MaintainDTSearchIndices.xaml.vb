Imports System.Collections.ObjectModel

''' <summary>
''' The search indices (the Home ribbon's Maintain Indices): the list that Globals.LoadDTSearchIndices
''' reads (ListDTIndices) edited in the grid; OK saves each changed or added index (ChangeDTIndex, by
''' its original name) and removes the deleted ones (DeleteDTIndex), then reloads the program's list.
''' </summary>
Public Class MaintainDTSearchIndicesWindow
    Implements IDisposable

    Private moIndices As ObservableCollection(Of DTSearchIndex)
    Private moDeleted As New List(Of DTSearchIndex)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        cbIndexTypes.ItemsSource = DTSearchIndex.DTIndexTypes
        Globals.LoadDTSearchIndices()
        moIndices = New ObservableCollection(Of DTSearchIndex)(Globals.EvlavelDTSearchIndices)
        IndexGrid.ItemsSource = moIndices
    End Sub

    Private Sub btn_insert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_insert.Click
        Dim oIndex As New DTSearchIndex With {.IndexName = String.Empty, .IndexPath = String.Empty, .IndexType = "Evlavel",
                                              .LocalIndexPath = String.Empty, .LocalDTSearch = String.Empty}
        moIndices.Add(oIndex)
        IndexGrid.SelectedItem = oIndex
    End Sub

    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_delete.Click
        Dim oIndex As DTSearchIndex = TryCast(IndexGrid.SelectedItem, DTSearchIndex)
        If oIndex Is Nothing Then Exit Sub
        If Not String.IsNullOrEmpty(oIndex.msOriginalName) Then moDeleted.Add(oIndex)
        moIndices.Remove(oIndex)
    End Sub

    Private Sub btn_ok_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_ok.Click
        Try
            For Each oIndex As DTSearchIndex In moDeleted
                DBCode.ExecuteNonQueryStayConnected("DeleteDTIndex", oIndex.msOriginalName)
            Next
            For Each oIndex As DTSearchIndex In moIndices
                If String.IsNullOrWhiteSpace(oIndex.IndexName) Then Continue For
                DBCode.ExecuteNonQueryStayConnected("ChangeDTIndex", If(oIndex.msOriginalName, String.Empty), oIndex.IndexName.Trim,
                                                    If(oIndex.IndexPath, String.Empty).Trim, If(oIndex.IndexType, String.Empty),
                                                    CStr(oIndex.IncludeByDefault), If(oIndex.LocalIndexPath, String.Empty).Trim,
                                                    If(oIndex.LocalDTSearch, String.Empty).Trim)
            Next
            Globals.LoadDTSearchIndices()
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_cancel.Click
        DialogResult = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IndexGrid.ItemsSource = Nothing
        moIndices = Nothing
        moDeleted = Nothing
    End Sub

End Class
