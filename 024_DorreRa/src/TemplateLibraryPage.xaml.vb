Imports System.Data.OleDb

''' <summary>
''' The template library (the precedents the document generator fills): the list with a search, the
''' selected precedent previewed, opened for editing (Precedent.OpenPrecedent), or its properties
''' (AddTemplateLibraryDialog). The path shows only when precedents are not kept in blob storage
''' (TemplateLibraryPageController).
''' </summary>
Public Class TemplateLibraryPage
    Implements ICenterForm

    Private moTemplates As DataView

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility <> Visibility.Visible Then
            pvPreview.Clear()
            Exit Sub
        End If
        Dim oParams() As OleDbParameter = {New OleDbParameter("@CasePlan", String.Empty)}
        Dim oTable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchWorkflowDocuments"), oParams)
        moTemplates = If(oTable Is Nothing, Nothing, oTable.DefaultView)
        dgTemplates.ItemsSource = moTemplates
        txtSearch_TextChanged(Nothing, Nothing)
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If bClearPreview Then pvPreview.Clear()
    End Sub

    ''' <summary>
    ''' The selected precedent's code (first column) and file (FILEPATH).
    ''' </summary>
    Private Function Selected(ByRef sCode As String, ByRef sPath As String) As Boolean
        Dim oRow As DataRowView = TryCast(dgTemplates.SelectedItem, DataRowView)
        If oRow Is Nothing Then Return False
        sCode = oRow.Row(0).ToString.Trim
        sPath = If(oRow.Row.Table.Columns.Contains("FILEPATH"), oRow.Row("FILEPATH").ToString.Trim, String.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Rows whose code or name contains the typed text.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        If moTemplates Is Nothing OrElse moTemplates.Table.Columns.Count < 2 Then Exit Sub
        Dim sText As String = txtSearch.Text.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If sText = String.Empty Then
            moTemplates.RowFilter = String.Empty
        Else
            moTemplates.RowFilter = "[" & moTemplates.Table.Columns(0).ColumnName & "] LIKE '%" & sText & "%' OR [" & moTemplates.Table.Columns(1).ColumnName & "] LIKE '%" & sText & "%'"
        End If
    End Sub

    Private Sub dgTemplates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim sCode As String = String.Empty, sPath As String = String.Empty
        pvPreview.Clear()
        If Not Selected(sCode, sPath) Then Exit Sub
        tbFilePath.Text = sPath
        If sPath <> String.Empty Then
            pvPreview.PreviewTempSubfolder = "KHTemplateLibrary"
            pvPreview.PreviewFile(sCode, sPath, IO.Path.GetExtension(sPath).TrimStart("."c).ToUpper, String.Empty, 0)
        End If
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As RoutedEventArgs)
        Dim sCode As String = String.Empty, sPath As String = String.Empty
        If Selected(sCode, sPath) Then Precedent.OpenPrecedent(sCode, sPath)
    End Sub

    Private Sub dgTemplates_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        btnOpen_Click(sender, Nothing)
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As RoutedEventArgs)
        Dim sCode As String = String.Empty, sPath As String = String.Empty
        If Not Selected(sCode, sPath) Then Exit Sub
        Dim oDialog As New AddTemplateLibraryDialog(sCode)
        oDialog.Owner = Window.GetWindow(Me)
        If oDialog.ShowDialog().GetValueOrDefault() Then ReloadPage()
    End Sub

End Class
