Imports Xunit

''' <summary>
''' The strong room's item locations, which its location lookups list.
''' </summary>
Public Class StrongRoomTests

    <Fact>
    Public Sub ItemLocations_WithoutADatabaseAreAnEmptyList()
        Dim oLocations As List(Of ItemLocation) = ItemLocation.ListItemLocations()
        Assert.NotNull(oLocations)
        Assert.Empty(oLocations)
    End Sub

End Class
