''' <summary>
''' Holds a single search string in its auto-implemented Search property.
''' </summary>
Public Class SearchValue
    Public Property Search As String
End Class
