''' <summary>
''' Plain data record linking a file-sharing document ID to its folder, server and file path.
''' </summary>
Public Class FileSharingTrackReferenceDocument
    Public Property FileSharingDocumentID As String
    Public Property FileSharingDocFoldersID As Integer
    Public Property FileSharingServersID As Integer
    Public Property FilePath As String
End Class
