Imports KHSkins

''' <summary>
''' The document paragraphs that documents pop up (the Maintenance ribbon's popup paragraphs and the
''' document generator's MaintainPopupParagraphs): listed, added and changed through
''' DocumentParagraphDialog, deleted here.
''' </summary>
Public Class MaintainDocumentParagraphWindow

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        Try
            ParagraphGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDocumentParagraphs"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the paragraph dialog (key 0 adds one) and reloads the list when it was saved.
    ''' </summary>
    Private Sub EditParagraph(ByVal oDialog As DocumentParagraphDialog)
        oDialog.Owner = Me
        If oDialog.ShowDialog() = True Then LoadGrid()
    End Sub

    Private Sub btn_insert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_insert.Click
        EditParagraph(New DocumentParagraphDialog())
    End Sub

    Private Sub btn_change_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_change.Click
        If ParagraphGrid.VisibleRowCount = 0 Then Exit Sub
        EditParagraph(New DocumentParagraphDialog(CInt(ParagraphGrid.GetFocusedRowCellValue("KEYFIELD")),
                                                  ParagraphGrid.GetFocusedRowCellValue("CATEGORY").ToString.Trim,
                                                  ParagraphGrid.GetFocusedRowCellValue("TEXTVALUE").ToString,
                                                  ParagraphGrid.GetFocusedRowCellValue("TITLE").ToString.Trim))
    End Sub

    Private Sub ParagraphView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles ParagraphView.RowDoubleClick
        btn_change_Click(sender, Nothing)
    End Sub

    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_delete.Click
        If ParagraphGrid.VisibleRowCount = 0 Then Exit Sub
        Try
            Dim slButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
            If ShowMessage(Me, ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, slButtons, Nothing, 2) <> 1 Then Exit Sub
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@KEYFIELD", CInt(ParagraphGrid.GetFocusedRowCellValue("KEYFIELD")))}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteDocumentParagraph"), oParams, True)
            LoadGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_close.Click
        Close()
    End Sub

End Class
