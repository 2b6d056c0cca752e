''' <summary>
''' What a brief knows of one document while it is converted: its section, its name, where it came
''' from, and the last page number of the brief before it (its pages follow on from that).
''' </summary>
Public Class BriefInformation
    Enum FooterFormat
        NoFooter
    End Enum
    Enum FooterWeight
        Normal
    End Enum
    Public Property Footer As FooterFormat
    Public Property Weight As FooterWeight
    Public Property LastPageNumber As Integer
    Public Property SectionName As String
    Public Property SectionNumber As Integer
    Public Property DocumentName As String
    Public Property OriginalFilePath As String
    Public Property OriginalTrackReference As String
End Class
