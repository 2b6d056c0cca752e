Partial Public Class CommonMethods

    ''' <summary>
    ''' Whether a new password meets the firm's password policy, for DorreRa's change-password
    ''' dialog (ChangePasswordDialog) and the handler password reset (AdminPage). While the
    ''' ApplyPasswordPolicy system setting is off every password passes; while it is on a password
    ''' needs at least 8 characters with an upper-case letter, a lower-case letter, a digit and a
    ''' symbol.
    ''' </summary>
    Public Shared Function CheckPasswordStandard(ByVal sPassword As String) As Boolean
        If Not GetSystemSettingsBool("ApplyPasswordPolicy", False) Then Return True
        If String.IsNullOrEmpty(sPassword) OrElse sPassword.Length < 8 Then Return False
        Return sPassword.Any(AddressOf Char.IsUpper) AndAlso sPassword.Any(AddressOf Char.IsLower) AndAlso
            sPassword.Any(AddressOf Char.IsDigit) AndAlso sPassword.Any(Function(c) Not Char.IsLetterOrDigit(c))
    End Function

End Class
