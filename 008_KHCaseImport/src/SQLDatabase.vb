''' <summary>
''' Holds a database name in one settable property.
''' </summary>
Public Class SQLDatabase

    Public Property Name As String

End Class
