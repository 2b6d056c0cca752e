Imports Xunit

''' <summary>
''' The bank-detail rules the client and case-associate windows apply before saving EFT details:
''' BIC and IBAN formats, the IBAN check digits, and the log of changed details.
''' </summary>
Public Class BankDetailsCheckTests

    <Theory>
    <InlineData("IE29AIBK93115212345678")>
    <InlineData("ie29 aibk 9311 5212 3456 78")>
    <InlineData("GB82WEST12345698765432")>
    Public Sub AnIbanWithRightCheckDigitsIsValid(ByVal sIBAN As String)
        Assert.True(BankDetailsCheck.IsValidIBAN(sIBAN))
    End Sub

    <Theory>
    <InlineData("IE29AIBK93115212345679")>
    <InlineData("IE28AIBK93115212345678")>
    <InlineData("29IEAIBK93115212345678")>
    <InlineData("IE29AIBK9311")>
    <InlineData("IE29AIBK93115212345-78")>
    <InlineData("")>
    Public Sub AnIbanWithWrongDigitsOrShapeIsRefused(ByVal sIBAN As String)
        Assert.False(BankDetailsCheck.IsValidIBAN(sIBAN))
    End Sub

    <Theory>
    <InlineData("AIBKIE2D", True)>
    <InlineData("aibkie2dxxx", True)>
    <InlineData("AIBK1E2D", False)>
    <InlineData("AIBKIE2", False)>
    <InlineData("AIBKIE2DXX", False)>
    <InlineData("AIBKIE2-", False)>
    Public Sub ABicIsEightOrElevenCharactersWithLettersForBankAndCountry(ByVal sBIC As String, ByVal bValid As Boolean)
        Assert.Equal(bValid, BankDetailsCheck.IsValidBIC(sBIC))
    End Sub

    <Fact>
    Public Sub OnlyTheDetailsThatChangedAreLogged()
        Dim lstChanges = BankDetailsCheck.ChangedDetails({"Bank Name", "IBAN", "BIC"}, {"AIB ", "IE29AIBK93115212345678", Nothing}, {"AIB", "GB82WEST12345698765432", "AIBKIE2D"})
        Assert.Equal({"Updated IBAN from ( IE29AIBK93115212345678 ) to ( GB82WEST12345698765432 )", "Updated BIC from (  ) to ( AIBKIE2D )"}, lstChanges)
    End Sub

End Class
