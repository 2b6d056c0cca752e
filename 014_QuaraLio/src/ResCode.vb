''' <summary>
''' SQL by id, in the form of 004's ResCode: the statement texts are not part of the program, so the
''' id itself is the statement (the stored procedure of that name).
''' </summary>
Class ResCode
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String) As String
        Return sIdentifier
    End Function
End Class
