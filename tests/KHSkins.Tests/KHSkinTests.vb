Imports KHSkins
Imports Xunit

''' <summary>
''' The UI text by key that every window asks KHSkin for.
''' </summary>
Public Class KHSkinTests

    <Fact>
    Public Sub GetResourceString_ReadsTheTextOfAKeyFromTheLibrarysResource()
        Assert.Equal("Do not show this again", KHSkin.GetResourceString("DoNotShowAgain"))
        Assert.Equal("Do not show this again and remember my choice", KHSkin.DoNotShowAgainAndRemember)
    End Sub

    <Fact>
    Public Sub GetResourceString_GivesTheKeyItselfWhereTheKeyHasNoText()
        Assert.Equal("OkButton", KHSkin.GetResourceString("OkButton"))
        Assert.Equal("CaseDiary", KHSkin.GetResourceString("CaseDiary", "Case"))
        Assert.Equal("", KHSkin.GetResourceString(""))
    End Sub

End Class
