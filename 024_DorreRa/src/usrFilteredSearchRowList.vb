Imports DevExpress.Xpf.Editors

''' <summary>
''' The rows of the lookup whose popup holds it (the task list's user filter), filtered by the text
''' typed above them: a row picked becomes the lookup's choice and the popup closes.
''' </summary>
Public Class usrFilteredSearchRowList
    Inherits UserControl

    Private ReadOnly txtSearch As New TextBox With {.Margin = New Thickness(0, 0, 0, 5)}
    Private ReadOnly lbRows As New ListBox With {.MaxHeight = 300}
    Private moLookup As LookUpEditBase

    Public Sub New()
        Dim oPanel As New DockPanel
        DockPanel.SetDock(txtSearch, Dock.Top)
        oPanel.Children.Add(txtSearch)
        oPanel.Children.Add(lbRows)
        Content = oPanel
        AddHandler Loaded, AddressOf RowList_Loaded
        AddHandler txtSearch.TextChanged, Sub() FillRows()
        AddHandler lbRows.MouseDoubleClick, AddressOf RowPicked
        AddHandler lbRows.KeyDown, Sub(sender, e) If e.Key = Key.Enter Then RowPicked(sender, e)
    End Sub

    ''' <summary>The lookup is the first LookUpEditBase above the list (through templates, visuals and logical parents).</summary>
    Private Sub RowList_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oElement As DependencyObject = Me
        moLookup = Nothing
        Do While oElement IsNot Nothing AndAlso moLookup Is Nothing
            moLookup = TryCast(oElement, LookUpEditBase)
            Dim oFramework As FrameworkElement = TryCast(oElement, FrameworkElement)
            Dim oNext As DependencyObject = If(oFramework IsNot Nothing, oFramework.TemplatedParent, Nothing)
            If oNext Is Nothing AndAlso TypeOf oElement Is Visual Then oNext = VisualTreeHelper.GetParent(oElement)
            If oNext Is Nothing Then oNext = LogicalTreeHelper.GetParent(oElement)
            oElement = oNext
        Loop
        If moLookup IsNot Nothing Then lbRows.DisplayMemberPath = moLookup.DisplayMember
        FillRows()
    End Sub

    Private Sub FillRows()
        lbRows.Items.Clear()
        If moLookup Is Nothing OrElse moLookup.ItemsSource Is Nothing Then Exit Sub
        Dim oRows As IEnumerable = TryCast(moLookup.ItemsSource, IEnumerable)
        If TypeOf moLookup.ItemsSource Is DataTable Then oRows = CType(moLookup.ItemsSource, DataTable).DefaultView
        If oRows Is Nothing Then Exit Sub
        Dim sSearch As String = txtSearch.Text.Trim
        For Each oRow As Object In oRows
            If sSearch = String.Empty OrElse DisplayText(oRow).IndexOf(sSearch, StringComparison.CurrentCultureIgnoreCase) >= 0 Then lbRows.Items.Add(oRow)
        Next
    End Sub

    Private Function DisplayText(ByVal oRow As Object) As String
        If String.IsNullOrEmpty(moLookup.DisplayMember) Then Return Convert.ToString(oRow)
        Dim oView As DataRowView = TryCast(oRow, DataRowView)
        If oView IsNot Nothing Then Return Convert.ToString(oView(moLookup.DisplayMember))
        Dim oProperty As Reflection.PropertyInfo = oRow.GetType.GetProperty(moLookup.DisplayMember)
        Return If(oProperty Is Nothing, Convert.ToString(oRow), Convert.ToString(oProperty.GetValue(oRow, Nothing)))
    End Function

    Private Sub RowPicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If moLookup Is Nothing OrElse lbRows.SelectedItem Is Nothing Then Exit Sub
        moLookup.SelectedItem = lbRows.SelectedItem
        moLookup.IsPopupOpen = False
    End Sub

End Class
