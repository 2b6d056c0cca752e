''' <summary>
''' Statements and UI texts by id. The SQL texts are not part of the program: the id itself is the
''' statement (the stored procedure of that name), as 004's ResCode sends it. Texts come from the
''' skin's string resource, the key itself where it has none.
''' </summary>
Friend NotInheritable Class ResCode

    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String) As String
        Return sIdentifier
    End Function

    Friend Shared Function GetResourceString(ByVal sKey As String, ByVal ParamArray sValues() As String) As String
        Return KHSkins.KHSkin.GetResourceString(sKey, sValues)
    End Function

End Class
