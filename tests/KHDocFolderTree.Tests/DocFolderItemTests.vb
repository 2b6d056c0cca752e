Imports System.Data
Imports KHDocFolderTree
Imports Xunit

''' <summary>The folder tree's XML as the host's statement returns it and as the tree is saved.</summary>
Public Class DocFolderItemTests

    <Fact>
    Public Sub TheTreeIsReadFromRowsOfXmlAndSavedWithTheTreeItBelongsTo()
        ' Long XML comes split over rows, wherever the server cuts it.
        Dim sXML = "<folder id=""7"" foldername=""Documents"" iconid=""3""><folder id=""8"" foldername=""Letters"" FolderIsShared=""Yes"" FolderIsOurs=""Yes""/>" &
                   "<folder id=""9"" foldername=""Court""><folder id=""10"" foldername=""Orders""/></folder></folder>"
        Dim oDS As New DataSet
        oDS.Tables.Add().Columns.Add("XML")
        oDS.Tables(0).Rows.Add(sXML.Substring(0, 50))
        oDS.Tables(0).Rows.Add(sXML.Substring(50))

        Dim oRoots = DocFolderItem.FromDataSet(oDS)
        Dim oRoot = Assert.Single(oRoots)
        Assert.Equal(3, oRoot.iconid)
        Assert.Equal({"Letters", "Court"}, oRoot.Children.Select(Function(f) f.foldername))
        Assert.Equal("Yes", oRoot.Children(0).FolderIsShared)
        Assert.Equal("No", oRoot.Children(1).FolderIsShared)
        Dim oOrders = oRoot.Children(1).Children(0)
        Assert.Equal(10, oOrders.id)
        Assert.Equal("Documents\Court\Orders", oOrders.FolderPath)

        Assert.Empty(DocFolderItem.FromDataSet(New DataSet))

        oOrders.Children.Add(New DocFolderItem With {.id = -1, .foldername = "Judgments & ""Costs""", .Parent = oOrders})
        oRoot.Children.RemoveAt(0)
        Dim sSaved = DocFolderItem.ToXml(oRoots, DocFolderMaintenanceMode.Matter, "M001/1", 0)
        Assert.StartsWith("<docfolders mode=""Matter"" key=""M001/1"" folderid=""0""><folder id=""7"" foldername=""Documents"" iconid=""3""", sSaved)

        Dim oSaved As New DataSet
        oSaved.Tables.Add().Columns.Add("XML")
        oSaved.Tables(0).Rows.Add(sSaved)
        Dim oNew = DocFolderItem.FromDataSet(oSaved).Single.Children.Single.Children.Single.Children.Single
        Assert.Equal(-1, oNew.id)
        Assert.Equal("Documents\Court\Orders\Judgments & ""Costs""", oNew.FolderPath)
    End Sub

End Class
