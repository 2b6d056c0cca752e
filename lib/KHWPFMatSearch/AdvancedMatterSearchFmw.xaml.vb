Imports System.Windows
Imports System.Windows.Input
Imports System.Xml
Imports KHCommonControls

''' <summary>
''' The advanced matter search: the text typed is searched for among the matters (statement
''' XMLMatterSearch, given &lt;search closed="N|Y|B" howmany="500" handler="..." which="2"
''' orderby="Code" order="ASC" search="..."/&gt;), open ones unless the open/closed options say
''' otherwise. A double click, Enter in the list or ProcessSelectedItem raises ItemSelected with the
''' chosen matter. The search and its results stay until ClearRetainedSearch.
''' </summary>
Partial Public Class AdvancedMatterSearchFmw

    Public Event ItemSelected(ByVal oItem As MatterListEntry)

    ''' <summary>The handler whose matters are searched.</summary>
    Public Shared msCurrentHandler As String = String.Empty

    Private mbShowOpenClosedOptions As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>The panel that holds the search, from which a new host takes it (Nothing in any other parent).</summary>
    Public Shadows ReadOnly Property Parent As Controls.Panel
        Get
            Return TryCast(MyBase.Parent, Controls.Panel)
        End Get
    End Property

    ''' <summary>Without the options only open matters are found.</summary>
    Public Property ShowOpenClosedOptions As Boolean
        Get
            Return mbShowOpenClosedOptions
        End Get
        Set(ByVal value As Boolean)
            mbShowOpenClosedOptions = value
            spOpenClosed.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    ''' <summary>Whether the options start open.</summary>
    Public Property StartExpanded As Boolean
        Get
            Return expOptions.IsExpanded
        End Get
        Set(ByVal value As Boolean)
            expOptions.IsExpanded = value
        End Set
    End Property

    Public Sub FocusOnSearch(Optional ByVal bSelectAll As Boolean = False)
        txtSearch.Focus()
        Keyboard.Focus(txtSearch)
        If bSelectAll Then txtSearch.SelectAll()
    End Sub

    ''' <summary>Puts the options back to open matters only.</summary>
    Public Sub ResetControls()
        rbOpen.IsChecked = True
    End Sub

    Public Sub ClearRetainedSearch()
        txtSearch.Text = String.Empty
        lvMatters.ItemsSource = Nothing
    End Sub

    Private ReadOnly Property ClosedOption As String
        Get
            If Not mbShowOpenClosedOptions OrElse rbOpen.IsChecked = True Then Return "N"
            Return If(rbClosed.IsChecked = True, "Y", "B")
        End Get
    End Property

    Public Sub Search()
        Dim oSearch As New XmlDocument
        Dim oElement As XmlElement = oSearch.CreateElement("search")
        oSearch.AppendChild(oElement)
        oElement.SetAttribute("closed", ClosedOption)
        oElement.SetAttribute("howmany", "500")
        oElement.SetAttribute("handler", msCurrentHandler)
        oElement.SetAttribute("which", "2")
        oElement.SetAttribute("orderby", "Code")
        oElement.SetAttribute("order", "ASC")
        oElement.SetAttribute("search", txtSearch.Text.Trim)

        Dim oMatters As New List(Of MatterListEntry)
        Cursor = Cursors.Wait
        Try
            Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("XMLMatterSearch", oSearch.OuterXml)
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 Then
                For Each oRow As DataRow In oDS.Tables(0).Rows
                    oMatters.Add(Entry(oRow))
                Next
                oDS.Dispose()
            End If
        Finally
            Cursor = Nothing
        End Try
        lvMatters.ItemsSource = oMatters
        If oMatters.Count > 0 Then lvMatters.SelectedIndex = 0
    End Sub

    Private Shared Function Entry(ByVal oRow As DataRow) As MatterListEntry
        Dim oValue As Func(Of String, String) = Function(sColumn) If(oRow.Table.Columns.Contains(sColumn), oRow(sColumn).ToString.Trim, String.Empty)
        Dim oEntry As New MatterListEntry With {
            .Matter = oValue("Code"), .ClientCode = oValue("ClientCode"), .Name = oValue("Name"), .Address = oValue("Address"),
            .Description = oValue("Description"), .FE = oValue("FeeCode"), .FEDescription = oValue("FeeEarner"),
            .Team = oValue("FeeEarnerTeam"), .TeamDescription = oValue("TeamName"), .Dept = oValue("DepartmentCode"),
            .DeptDescription = oValue("Dept"), .OldRef = oValue("OldRef"), .User1 = oValue("User1"), .User2 = oValue("User2"),
            .User3 = oValue("User3")}
        If oValue("Closed") <> String.Empty Then oEntry.Closed = oValue("Closed")
        oEntry.IsMatterClosed = If(oEntry.Closed = "Y", Visibility.Visible, Visibility.Collapsed)
        Return oEntry
    End Function

    ''' <summary>Raises ItemSelected with the matter chosen in the list, if there is one.</summary>
    Public Sub ProcessSelectedItem()
        Dim oItem As MatterListEntry = TryCast(lvMatters.SelectedItem, MatterListEntry)
        If oItem IsNot Nothing Then RaiseEvent ItemSelected(oItem)
    End Sub

    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSearch.Click
        Search()
    End Sub

    Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Key.Enter Then
            Search()
            e.Handled = True
        End If
    End Sub

    Private Sub lvMatters_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvMatters.KeyDown
        If e.Key = Key.Enter Then
            ProcessSelectedItem()
            e.Handled = True
        End If
    End Sub

    Private Sub lvMatters_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        ProcessSelectedItem()
    End Sub

End Class
