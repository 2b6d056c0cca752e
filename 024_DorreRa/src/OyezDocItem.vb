Option Strict On

''' <summary>
''' Describes one document created from a template. TemplateFilePath names that source.
''' </summary>
Public Class OyezDocItem

    Public Property TrackReference As Integer
    Public Property MatterCode As String
    ''' <summary>
    ''' The Specific Filepath that this document was created out of.
    ''' </summary>
    Public Property TemplateFilePath As String
    Public Property FilePath As String

    

End Class
