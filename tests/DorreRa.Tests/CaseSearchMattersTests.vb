Imports System.Xml
Imports Xunit

''' <summary>
''' The search and open section's matter lists: what they ask the matter search statement, and
''' which of the matters found they keep for the fee earner chosen (my matters) or for none (all
''' and recent matters).
''' </summary>
Public Class CaseSearchMattersTests

    <Fact>
    Public Sub SearchXml_CarriesTheTextTheClosedChoiceAndTheHandler()
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(CaseSearchMatters.SearchXml("Smith & Co", "B", "ADM"))
        Dim oSearch As XmlElement = oDoc.DocumentElement
        Assert.Equal("search", oSearch.Name)
        Assert.Equal("Smith & Co", oSearch.GetAttribute("search"))
        Assert.Equal("B", oSearch.GetAttribute("closed"))
        Assert.Equal("ADM", oSearch.GetAttribute("handler"))
        Assert.Equal("500", oSearch.GetAttribute("howmany"))
    End Sub

    <Fact>
    Public Sub Rows_KeepTheFeeEarnersMattersOrAllWhenNoneIsChosen()
        Dim oFound As New DataSet
        Dim oTable As DataTable = oFound.Tables.Add()
        oTable.Columns.Add("Code")
        oTable.Columns.Add("FeeCode")
        oTable.Rows.Add("M1/1", "ADM ")
        oTable.Rows.Add("M2/1", "JB")
        oTable.Rows.Add("M3/1", "adm")

        Dim oMine As List(Of DataRow) = CaseSearchMatters.Rows(oFound, "ADM")
        Assert.Equal({"M1/1", "M3/1"}, oMine.Select(Function(oRow) oRow("Code").ToString).ToArray())
        Assert.Equal(3, CaseSearchMatters.Rows(oFound, "").Count)
        Assert.Empty(CaseSearchMatters.Rows(oFound, "XX"))
    End Sub

    <Fact>
    Public Sub Rows_NoneWhenTheStatementReturnedNoTable()
        Assert.Empty(CaseSearchMatters.Rows(Nothing, "ADM"))
        Assert.Empty(CaseSearchMatters.Rows(New DataSet, ""))
    End Sub

End Class
