Imports System.Windows

''' <summary>
''' Picks an action: the actions (statement FetchAllActions: CODE, DESCRIPTION) whose code or
''' description holds the text typed, starting from the code given. OK or a double click closes
''' the window with DialogResult True and the choice in the shared code and Description.
''' </summary>
Partial Public Class frmActionSearch

    Public Shared Property code As String = String.Empty
    Public Shared Property Description As String = String.Empty

    Private ReadOnly moActions As New List(Of DataRowView)

    Public Sub New(ByVal sCode As String)
        InitializeComponent()
        Try
            moActions.AddRange(DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchAllActions")).DefaultView.Cast(Of DataRowView))
        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
        lvActions.ItemsSource = moActions
        txtSearch.Text = sCode
        txtSearch.Focus()
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As Controls.TextChangedEventArgs) Handles txtSearch.TextChanged
        Dim sText As String = txtSearch.Text.Trim
        lvActions.ItemsSource = moActions.Where(Function(r) r("CODE").ToString.IndexOf(sText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                            r("DESCRIPTION").ToString.IndexOf(sText, StringComparison.OrdinalIgnoreCase) >= 0).ToList
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        Dim oRow As DataRowView = TryCast(lvActions.SelectedItem, DataRowView)
        If oRow Is Nothing Then Exit Sub
        code = oRow("CODE").ToString.Trim
        Description = oRow("DESCRIPTION").ToString.Trim
        DialogResult = True
    End Sub

    Private Sub lvActions_MouseDoubleClick(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles lvActions.MouseDoubleClick
        btnOk_Click(sender, e)
    End Sub

End Class
