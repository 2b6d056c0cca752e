' Implements the file-system data provider base by calling System.IO directly. It returns drive,
' directory and file listings, plus per-path name, date, type and size values for display. Each
' member builds a new FileInfo or DirectoryInfo from the path it is given, so nothing is cached
' between calls. Two paths check the Directory attribute first, so folders and files get different
' answers for name text and type.
Imports KHNetworkSecurity.NetworkSecurity

Public Class FileSystemHelper
    Inherits FileSystemDataProviderBase

    Public Overrides Function GetLogicalDrives() As String()
        Return System.IO.Directory.GetLogicalDrives()
    End Function

    Public Overrides Function GetDirectories(ByVal path As String) As String()
        Return System.IO.Directory.GetDirectories(path)
    End Function

    Public Overrides Function GetFiles(ByVal path As String) As String()
        Return System.IO.Directory.GetFiles(path)
    End Function

    Public Overrides Function GetDirectoryName(ByVal path As String) As String
        Dim dirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(path)
        Return dirInfo.Name
    End Function


    Public Overrides Function GetFileName(ByVal path As String) As String
        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
        Return dirInfo.Name
    End Function

    Public Overrides Function GetModifyDate(ByVal path As String) As Date
        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
        Return dirInfo.LastWriteTime.ToString
    End Function

    Public Overrides Function GetCreatedOn(ByVal path As String) As Date
        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
        Return dirInfo.CreationTime.ToString
    End Function

    Public Overrides Function GetLastAccessedOn(ByVal path As String) As Date
        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
        Return dirInfo.LastAccessTime.ToString
    End Function

    ''' <summary>
    ''' For a directory this returns its whole name. For a file it returns the name up to the last
    ''' dot, so "report.v2.pdf" gives "report.v2". A file with no extension gives an empty string,
    ''' and so does any exception, such as a missing path.
    ''' </summary>
    Public Overrides Function GetFileNameText(ByVal path As String) As String
        Try
            If (FileGetAttributes(path) And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then
                Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
                Return dirInfo.Name
            Else
                If String.IsNullOrEmpty(New System.IO.FileInfo(path).Extension) Then
                    Return String.Empty
                Else
                    Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
                    Return dirInfo.Name.Substring(0, dirInfo.Name.LastIndexOf("."))
                End If
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A directory gives an empty string. A file gives its extension in upper case with the leading
    ''' dot, so "a.pdf" gives ".PDF". Unlike GetFileNameText, this method lets exceptions from a
    ''' missing path propagate.
    ''' </summary>
    Public Overrides Function GetFileType(ByVal path As String) As String
        If (FileGetAttributes(path) And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then
            Return String.Empty
        Else
            Return New System.IO.FileInfo(path).Extension.ToUpper()
        End If
    End Function

    ''' <summary>
    ''' Reads the byte count and passes it to the GetFileSize overload that takes a Long, which
    ''' produces the returned string.
    ''' </summary>
    Public Overrides Function GetFileSize(ByVal path As String) As String
        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(path)
        Dim size As Long = fi.Length
        Return GetFileSize(size)
    End Function

End Class
