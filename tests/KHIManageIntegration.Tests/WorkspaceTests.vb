Imports KHIManageIntegration
Imports Xunit

''' <summary>The workspace picker's page and its column sorts.</summary>
Public Class WorkspaceTests

    <Fact>
    Public Sub WithoutASignedInSessionThePageIsEmptyUnsortableAndSaysWhy()
        cIM2Login.CurrentAuthentication = Nothing
        Dim oPage = cIM2WorkSpaces.GetWorkspaces("lease", "C100", "", 1000, 0)
        Assert.Empty(oPage.data)
        Assert.Equal(0, oPage.total_count)
        Assert.False(oPage.CanSort)
        Assert.False(String.IsNullOrEmpty(oPage.GetErrorText))
    End Sub

    <Fact>
    Public Sub TheColumnSortsOrderThePageAndTheMatterCodeIsClientDotMatter()
        Dim a As New cIM2WorkSpace With {.id = "W2", .name = "beta", .edit_date = #2020-01-02#, .custom1 = "C100", .custom2 = "0045"}
        Dim b As New cIM2WorkSpace With {.id = "W1", .name = "Alpha", .edit_date = #2021-05-06#}
        Dim c As New cIM2WorkSpace With {.id = "W3", .name = "gamma", .edit_date = #2019-03-04#}
        Dim oList As New List(Of cIM2WorkSpace) From {a, b, c}

        oList.Sort(0, oList.Count, New cIM2WorkspaceComparenameasc)
        Assert.Equal({b, a, c}, oList.ToArray)
        oList.Sort(0, oList.Count, New cIM2WorkspaceCompareiddesc)
        Assert.Equal({c, a, b}, oList.ToArray)
        oList.Sort(0, oList.Count, New cIM2WorkspaceCompareeditasc)
        Assert.Equal({c, a, b}, oList.ToArray)
        oList.Sort(0, oList.Count, New cIM2WorkspaceCompareeditdesc)
        Assert.Equal({b, a, c}, oList.ToArray)
        Assert.Equal("C100.0045", a.IManageMatterCode)
    End Sub
End Class
