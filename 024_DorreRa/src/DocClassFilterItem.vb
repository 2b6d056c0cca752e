''' <summary>
''' Holds one document class's code, description and checked state.
''' </summary>
Public Class DocClassFilterItem
    Public Property Selected As Boolean
    Public Property Code As String
    Public Property Description As String
End Class
