' Records which nodes of a DevExpress TreeListView are expanded and which rows are selected,
' storing each by its key-field value, and later restores that layout. SaveState fills both key
' lists from the live view. LoadState resets the view, then expands and selects the nodes whose
' keys still resolve.
Imports System.Collections
Imports DevExpress.Xpf.Grid
Public Class TreeListViewState
    ''' <summary>
    ''' Key-field values of expanded nodes, replaced as a whole on each SaveState.
    ''' </summary>
    Private expanded As ArrayList
    Private selected As ArrayList
    Private m_treeList As TreeListView

    Public Sub New()
        MyClass.New(Nothing)
    End Sub

    Public Sub New(ByVal treeList As TreeListView)
        MyBase.New()
        m_treeList = treeList
        expanded = New ArrayList()
        selected = New ArrayList()
    End Sub

    Public Sub Clear()
        expanded.Clear()
        selected.Clear()
    End Sub

    Private Function GetExpanded() As ArrayList
        Dim result As ArrayList = New ArrayList()
        ' Stores each expanded node's key rather than the node itself, so LoadState can look the
        ' node up again with GetNodeByKeyValue.
        Dim iterator As TreeListNodeIterator = New TreeListNodeIterator(TreeList.Nodes, True)
        Do While iterator.MoveNext()
            If iterator.Current.IsExpanded Then result.Add(Grid.GetCellValue(iterator.Current.RowHandle, TreeList.KeyFieldName))
        Loop

        Return result
    End Function

    Private Function GetSelected() As ArrayList
        Dim result As ArrayList = New ArrayList()
        Dim rowHandles() As Integer = Grid.GetSelectedRowHandles()
        For Each handle As Integer In rowHandles
            result.Add(Grid.GetCellValue(handle, TreeList.KeyFieldName))
        Next

        Return result
    End Function

    Public Sub LoadState()
        ' Collapsing and unselecting first makes the result exactly the saved sets, not a merge
        ' with the current state.
        TreeList.CollapseAllNodes()
        Grid.UnselectAll()
        ' Keys with no matching node, such as rows removed since SaveState, are skipped.
        For Each key In expanded
            Dim node As TreeListNode = TreeList.GetNodeByKeyValue(key)
            If node IsNot Nothing Then node.IsExpanded = True
        Next

        For Each key In selected
            Dim node As TreeListNode = TreeList.GetNodeByKeyValue(key)
            If node IsNot Nothing Then Grid.SelectItem(node.RowHandle)
        Next
    End Sub

    Public Sub SaveState()
        expanded = GetExpanded()
        selected = GetSelected()
    End Sub

    Public Property TreeList As TreeListView
        Get
            Return m_treeList
        End Get
        Set(ByVal value As TreeListView)
            m_treeList = value
            ' Switching views discards keys saved from the previous view.
            Clear()
        End Set
    End Property

    Public ReadOnly Property Grid As GridControl
        Get
            ' Grid comes from the view's DataControl, so it is Nothing while TreeList is Nothing.
            If TreeList IsNot Nothing Then Return CType(TreeList.DataControl, GridControl)
            Return Nothing
        End Get
    End Property
End Class
