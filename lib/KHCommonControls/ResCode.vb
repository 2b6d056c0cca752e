''' <summary>
''' The SQL texts behind the statement ids are not part of this library: the id itself is sent as the
''' statement (the stored procedure of that name), as the parts' own ResCode send it.
''' </summary>
Friend Class ResCode
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String) As String
        Return sIdentifier
    End Function
End Class
