''' <summary>
''' Plain data holders for a server/instance pair and a database name.
''' </summary>
Public Class SQLServer
	Public Property Server As String
	Public Property Instance As String
End Class
Public Class SQLDatabase
	Public Property Name As String
End Class
