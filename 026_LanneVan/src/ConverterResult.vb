''' <summary>
''' The outcome of a conversion: the response, the step it reached (Action), any error text (Data),
''' the file written and, for briefs, the document's first and last page in the brief.
''' </summary>
Public Class ConverterResult
    Public Property Response As Pose.ConverterResponse
    Public Property Action As String
    Public Property Data As String
    Public Property ConvertedFile As String
    Public Property FirstPage As Integer
    Public Property LastPage As Integer
    Public Sub New()
        Action = String.Empty
        Data = String.Empty
        ConvertedFile = String.Empty
    End Sub
End Class
