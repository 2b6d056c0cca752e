''' <summary>One button of the framework's matter search window: its caption, and whether Enter or a double click chooses it.</summary>
Public Class MatterSearchChoice
    Public Property ButtonOption As String = String.Empty
    Public Property DefaultOption As Boolean
End Class
