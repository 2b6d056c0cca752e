Imports System.Data
Imports System.Xml
Imports KHCommonControls
Imports Xunit

''' <summary>The checks that callers make on a statement's results before they read them.</summary>
Public Class CommonMethodsTests

    <Fact>
    Public Sub AResultIsSafeToReadOnlyWhenItsTableColumnAndValueAreThere()
        Dim oDS As New DataSet
        Assert.Equal(3, CInt(CommonMethods.DataSetSafeToUse(oDS)))
        Assert.Equal(1, CInt(CommonMethods.DataSetSafeToUse(Nothing)))
        Dim oTable As DataTable = oDS.Tables.Add()
        Assert.Equal(5, CInt(CommonMethods.DataSetSafeToUse(oDS)))
        oTable.Columns.Add("Matter")
        Assert.Equal(0, CInt(CommonMethods.DataSetSafeToUse(oDS)))
        Assert.Equal(3, CInt(CommonMethods.DataSetSafeToUse(oDS, 1)))

        Assert.Equal(7, CInt(CommonMethods.ColumnSafeToUse(oDS, "Matter")))
        oTable.Rows.Add(DBNull.Value)
        Assert.Equal(12, CInt(CommonMethods.ColumnSafeToUse(oDS, "Matter")))
        Assert.Equal(10, CInt(CommonMethods.ColumnSafeToUse(oDS, "Client")))
        Assert.Equal(9, CInt(CommonMethods.ColumnSafeToUse(oDS, "")))
        oTable.Rows(0)("Matter") = "M001/1"
        Assert.Equal(0, CInt(CommonMethods.ColumnSafeToUse(oDS, "Matter")))
    End Sub

    <Fact>
    Public Sub XmlForAStatementHasOneAttributePerNameAndItsTextsAsPlainText()
        Dim oXML As New XmlDocument
        Dim oJob As XmlElement = oXML.CreateElement("job")
        CommonMethods.SimpleXMLAttribute(oXML, oJob, "retainmatter", "N")
        CommonMethods.SimpleXMLAttribute(oXML, oJob, "retainmatter", "Y")
        CommonMethods.SimpleXMLElement(oXML, oJob, "matter", "SMITH/1")
        CommonMethods.SimpleXMLElement(oXML, oJob, "matter", "O'NEILL & CO/<2>")
        oXML.AppendChild(oJob)

        Assert.Equal("<job retainmatter=""Y""><matter>SMITH/1</matter><matter>O'NEILL &amp; CO/&lt;2&gt;</matter></job>", oXML.OuterXml)
    End Sub

End Class
