''' <summary>
''' The program's statement lookup as its DBCode calls it: the id is the statement.
''' </summary>
Public Class ResCode
    Public Shared Function GetSQLStatement(ByVal sIdentifier As String) As String
        Return sIdentifier
    End Function
End Class
