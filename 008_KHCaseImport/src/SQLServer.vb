''' <summary>
''' Holds a server name and instance name as two plain properties.
''' </summary>
Public Class SQLServer

    Public Property Server As String
    Public Property Instance As String

End Class
