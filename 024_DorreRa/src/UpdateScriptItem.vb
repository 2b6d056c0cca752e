''' <summary>
''' Describes one update script: its path, sequence number, prompts before and after, version text
''' and closed-only flag.
''' </summary>
Public Class UpdateScriptItem
    Public Property ClosedOnly As Boolean
    Public Property SAMVersion As String
    Public Property PromptBefore As String
    Public Property PromptAfter As String
    Public Property Path As String
    Public Property Seq As Integer
End Class
