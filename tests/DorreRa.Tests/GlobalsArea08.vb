Partial Public Class Globals
    ''' <summary>What the program's UDFParser names for the HTML it fills: the text HTML-encoded.</summary>
    Public Shared Function HTMLEncode(ByVal sOriginal As String) As String
        Return System.Net.WebUtility.HtmlEncode(sOriginal)
    End Function
End Class

''' <summary>The current handler, which the program's UDFParser sends with its case-field request.</summary>
Public Class CurrentUser
    Public Shared Property msCurrentHandler As String = ""
End Class
