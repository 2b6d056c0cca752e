''' <summary>
''' A code read from a document with the prompt and the value the database gives it (UDFParseItem),
''' what the parse is for (UDFParseSettings), and a legal-forms field filled from a code
''' (UDFOyezParseItem).
''' </summary>
Public Class UDFParseItem
    Public Property sField() As String
    Public Property sPrompt() As String
    Public Property sValue() As String
End Class

Public Class UDFParseSettings
    Public Property sCase() As String
    Public Property nActionID() As Integer
    Public Property nTrackReference() As Integer
    Public Property CurrentHandler() As String
    ''' <summary>The run commands whose own codes are parsed (BuildSysRunParseItemList).</summary>
    Public Property SysRuns() As List(Of SysRunEntry)
    ''' <summary>The popups answered before parsing; their answers fill their codes.</summary>
    Public Property SysPopups() As List(Of SysPopupEntry)
End Class

Public Class UDFOyezParseItem
    Public Property sOyezFieldName() As String
    Public Property nOyezPageNumber() As Integer
    Public Property oOyezParseItem() As UDFParseItem
End Class
