Imports KHCommonControls
Imports Xunit

''' <summary>The password policy that changing and resetting a handler's password go through.</summary>
<Collection("Settings without a database")>
Public Class PasswordStandardTests

    <Fact>
    Public Sub WithoutThePasswordPolicySettingAnyPasswordMeetsTheStandard()
        ' No database holds the ApplyPasswordPolicy setting here, so the policy is off.
        Assert.True(CommonMethods.CheckPasswordStandard("abc"))
        Assert.True(CommonMethods.CheckPasswordStandard(String.Empty))
    End Sub

End Class
