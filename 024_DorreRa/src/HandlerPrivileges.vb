''' <summary>
''' Holds whether a handler is authorised, plus their group's name and ID.
''' </summary>
Public Class HandlerPrivileges
    Public Property IsAuthorised As Boolean
    Public Property GroupName As String
    Public Property GroupID As Integer
End Class
