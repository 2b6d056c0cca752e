Imports Xunit

''' <summary>
''' The draft bill's rules that need neither WPF nor a database: the fee, outlay and
''' miscellaneous totals that the bill lists and the bill window show, and the copy that a bill's
''' Save works on.
''' </summary>
Public Class AccountsTests

    Private Shared Function BillWithLines() As BillListItem
        Dim oBill As New BillListItem With {.Matter = "M1/1", .DraftNo = 12}
        oBill.BillDetails = New List(Of BillDetailItem) From {
            New BillDetailItem With {.Type = "F", .Net = 100.5, .Narrative = "Advice", .Bill = oBill},
            New BillDetailItem With {.Type = "F", .Net = 49.5, .Narrative = "Letter", .Bill = oBill},
            New BillDetailItem With {.Type = "O", .Net = 20, .Narrative = "Search fee", .Bill = oBill},
            New BillDetailItem With {.Type = "M", .Net = 7.25, .Narrative = "Copies", .Bill = oBill},
            New BillDetailItem With {.Type = "N", .Net = 999, .Narrative = "Note only", .Bill = oBill}}
        Return oBill
    End Function

    <Fact>
    Public Sub BillTotals_AddUpTheLinesOfEachTypeOnly()
        Dim oBill As BillListItem = BillWithLines()
        Assert.Equal(150D, oBill.TotalFees)
        Assert.Equal(20D, oBill.TotalOutlay)
        Assert.Equal(7.25D, oBill.TotalMisc)
    End Sub

    <Fact>
    Public Sub BillClone_IsADeepCopyThatLeavesTheBillAlone()
        Dim oBill As BillListItem = BillWithLines()
        Dim oCopy As BillListItem = CType(oBill.Clone(), BillListItem)
        Assert.NotSame(oBill, oCopy)
        Assert.Equal("M1/1", oCopy.Matter)
        Assert.Equal(150D, oCopy.TotalFees)
        oCopy.BillDetails(0).Net = 0
        oCopy.Addressee = "Changed"
        Assert.Equal(150D, oBill.TotalFees)
        Assert.Null(oBill.Addressee)
        Assert.Same(oCopy, oCopy.BillDetails(0).Bill)
    End Sub

End Class
