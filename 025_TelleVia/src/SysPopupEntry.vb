''' <summary>
''' A popup code met in a document (sys:dpopup(question, option, ...)) and the answer given to it.
''' The question is the first item between the brackets; any further items are the answers to
''' choose from, and without them the answer is typed. Quotes around the items are dropped.
''' </summary>
Public Class SysPopupEntry
    Public Property oDTG As DocumentToGenerate
    Public Property sPopup As String
    ''' <summary>The answer that replaces the code in the document; Nothing until it is given.</summary>
    Public Property sValue As String

    Private Function Items() As List(Of String)
        Dim oItems As New List(Of String)
        Dim sText As String = sPopup
        If String.IsNullOrEmpty(sText) OrElse sText.IndexOf("(") < 0 OrElse sText.LastIndexOf(")") < sText.IndexOf("(") Then Return oItems
        sText = sText.Substring(sText.IndexOf("(") + 1, sText.LastIndexOf(")") - sText.IndexOf("(") - 1)
        For Each sItem As String In sText.Split(","c)
            sItem = sItem.Trim.Trim("'"c, """"c, ChrW(&H2018), ChrW(&H2019), ChrW(&H201C), ChrW(&H201D)).Trim
            oItems.Add(sItem)
        Next
        Return oItems
    End Function

    ''' <summary>The question; the code itself when it has no brackets.</summary>
    Public ReadOnly Property Prompt As String
        Get
            Dim oItems As List(Of String) = Items()
            If oItems.Count = 0 OrElse String.IsNullOrEmpty(oItems(0)) Then Return sPopup
            Return oItems(0)
        End Get
    End Property

    Public ReadOnly Property Options As List(Of String)
        Get
            Dim oItems As List(Of String) = Items()
            If oItems.Count > 0 Then oItems.RemoveAt(0)
            Return oItems
        End Get
    End Property
End Class

''' <summary>
''' A program that a document starts while it is prepared (sys:run(program parameters[,1])): with
''' RunMode Wait the preparation waits until the program ends. Codes in braces or brackets in the
''' program or its parameters are replaced by their values before it starts.
''' </summary>
Public Class SysRunEntry
    Public Enum RunModes
        NoWait
        Wait
    End Enum

    Public Property RunMode As RunModes
    Public Property Statement As String
    Public Property Exe As String
    Public Property Parameters As String
End Class
