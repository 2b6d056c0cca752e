''' <summary>
''' The outcome of Pose.OCR: the response, the step it reached (Action) and any error text (Data).
''' </summary>
Public Class OCRResult
    Public Property Response As Pose.OCRResponse
    Public Property Action As String
    Public Property Data As String
    Public Sub New()
        Action = String.Empty
        Data = String.Empty
    End Sub
End Class
