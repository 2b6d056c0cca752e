''' <summary>
''' The questions a file tree asks of the place its items come from. GetFileSize(size) writes a byte
''' count as the tree shows sizes, in whole kilobytes rounded up, e.g. "3 KB".
''' </summary>
Public MustInherit Class FileSystemDataProviderBase
    Public MustOverride Function GetLogicalDrives() As String()
    Public MustOverride Function GetDirectories(ByVal path As String) As String()
    Public MustOverride Function GetFiles(ByVal path As String) As String()
    Public MustOverride Function GetDirectoryName(ByVal path As String) As String
    Public MustOverride Function GetFileName(ByVal path As String) As String
    Public MustOverride Function GetModifyDate(ByVal path As String) As Date
    Public MustOverride Function GetCreatedOn(ByVal path As String) As Date
    Public MustOverride Function GetLastAccessedOn(ByVal path As String) As Date
    Public MustOverride Function GetFileNameText(ByVal path As String) As String
    Public MustOverride Function GetFileType(ByVal path As String) As String
    Public MustOverride Function GetFileSize(ByVal path As String) As String

    Public Function GetFileSize(ByVal size As Long) As String
        Return CLng(Math.Ceiling(size / 1024.0)).ToString("N0") & " KB"
    End Function
End Class
