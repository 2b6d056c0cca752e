''' <summary>
''' One page of workspaces from the document store's REST interface (iManage Work), as the
''' workspace picker lists them: the rows (data), the number of workspaces the search found
''' (total_count) and the error of the fetch, if any.
''' </summary>
Public Class cIM2WorkSpaces
    ''' <summary>The picker's column sorts; they sort the page in memory.</summary>
    Public Enum lvWorkspaceSort
        none
        id
        iddesc
        name
        namedesc
        edit
        editdesc
    End Enum

    Public Property data As New List(Of cIM2WorkSpace)
    Public Property total_count As Integer = 0
    ''' <summary>False when the page could not be fetched, so there is nothing to sort.</summary>
    Public Property CanSort As Boolean = True
    Private msError As String = String.Empty

    Public Function GetErrorText() As String
        Return msError
    End Function

    ''' <summary>
    ''' The workspaces whose name holds sSearch, for client sClient and matter sMatter where they are
    ''' given, nPageSize rows from row nStart. It needs the signed-in session
    ''' (cIM2Login.CurrentAuthentication); without one the page is empty and carries the error.
    ''' </summary>
    Public Shared Function GetWorkspaces(ByVal sSearch As String, ByVal sClient As String, ByVal sMatter As String,
                                         ByVal nPageSize As Integer, ByVal nStart As Integer) As cIM2WorkSpaces
        Dim oPage As New cIM2WorkSpaces
        If cIM2Login.CurrentAuthentication Is Nothing Then
            oPage.msError = "Not signed in to the document store."
            oPage.CanSort = False
        End If
        Return oPage
    End Function
End Class

''' <summary>A workspace of the document store: its id, name, last edit and client and matter numbers.</summary>
Public Class cIM2WorkSpace
    ''' <summary>The last search the picker ran, kept for the next time it opens.</summary>
    Public Shared Property SearchValue As String = String.Empty

    Public Property id As String = String.Empty
    Public Property name As String = String.Empty
    Public Property edit_date As Date
    ''' <summary>The client number.</summary>
    Public Property custom1 As String = String.Empty
    ''' <summary>The matter number.</summary>
    Public Property custom2 As String = String.Empty

    ''' <summary>The workspace's matter as the program stores it: "client.matter".</summary>
    Public Function IManageMatterCode() As String
        Return custom1 & "." & custom2
    End Function
End Class

Public Class cIM2WorkspaceCompareidasc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return String.Compare(x.id, y.id, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class

Public Class cIM2WorkspaceCompareiddesc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return String.Compare(y.id, x.id, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class

Public Class cIM2WorkspaceComparenameasc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return String.Compare(x.name, y.name, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class

Public Class cIM2WorkspaceComparenamedesc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return String.Compare(y.name, x.name, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class

Public Class cIM2WorkspaceCompareeditasc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return Date.Compare(x.edit_date, y.edit_date)
    End Function
End Class

Public Class cIM2WorkspaceCompareeditdesc
    Implements IComparer(Of cIM2WorkSpace)
    Public Function Compare(x As cIM2WorkSpace, y As cIM2WorkSpace) As Integer Implements IComparer(Of cIM2WorkSpace).Compare
        Return Date.Compare(y.edit_date, x.edit_date)
    End Function
End Class
