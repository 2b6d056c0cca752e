''' <summary>
''' SQL by id, in the form of 004's ResCode: the statement texts are not part of the program, so the
''' id itself is the statement (the stored procedure of that name). UI text by key comes from the
''' skin's string resource, the key itself where it has none.
''' </summary>
Friend Class ResCode
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String) As String
        Return sIdentifier
    End Function

    Friend Shared Function GetResourceString(ByVal sKey As String, ByVal ParamArray sValues() As String) As String
        Return KHSkins.KHSkin.GetResourceString(sKey, sValues)
    End Function
End Class
