''' <summary>
''' Implementers hold a string target, an object payload, and a GoBack action.
''' </summary>
Public Interface ICanGoBack
    Property GoBackTo() As String
    Property GoBackData() As Object
    Sub GoBack()
End Interface
