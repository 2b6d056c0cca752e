''' <summary>
''' One entry of a brief: its section (number and name), its name and date, the PDF that holds it
''' and its first and last page in the brief. A section number of 0 leaves it out of the TOC.
''' </summary>
Public Class BriefDocument
    Public Property nSection As Integer
    Public Property sSection As String
    Public Property sDocument As String
    Public Property dDocumentDate As Date
    Public Property sPath As String
    Public Property nFirstPage As Integer
    Public Property nLastPage As Integer
End Class
