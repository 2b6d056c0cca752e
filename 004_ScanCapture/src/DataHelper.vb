''' <summary>
''' Single shared instance of the inherited file-system helper that adds byte-size totals.
''' GetFileNumSize reads the length of one file. The public GetFolderSize wraps a path in a
''' DirectoryInfo and hands it to the private recursive overload. The constructor is private, so
''' every caller goes through Instance and shares one object.
''' </summary>
Public NotInheritable Class DataHelper
    Inherits FileSystemHelper

    Private Shared ReadOnly instanceCore As New DataHelper()

    Private Sub New()
        MyBase.New
    End Sub

    Public Shared ReadOnly Property Instance As DataHelper
        Get
            Return instanceCore
        End Get
    End Property


    Public Function GetFileNumSize(ByVal path As String) As Long
        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(path)
        Return dirInfo.Length
    End Function

    Public Function GetFolderSize(ByVal fullName As String) As Long
        Dim dir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(fullName)
        Return GetFolderSize(dir)
    End Function

    ''' <summary>
    ''' Sums the lengths of a directory's own files, then adds the recursive total of each
    ''' subdirectory. A listing that throws leaves its empty array in place, so that branch adds 0
    ''' instead of aborting. For example, files of 10 and 20 bytes plus an unreadable subfolder give
    ''' 30.
    ''' </summary>
    Private Function GetFolderSize(ByVal d As System.IO.DirectoryInfo) As Long
        Dim Size As Long = 0
        ' Add file sizes.
        Dim fis() As System.IO.FileInfo = New System.IO.FileInfo() {}
        Try
            fis = d.GetFiles()
        Catch err As Exception
        End Try

        If fis.Length <> 0 Then

            For Each fi As System.IO.FileInfo In fis
                Size += fi.Length
            Next

        End If

        ' Add subdirectory sizes.
        Dim dis() As System.IO.DirectoryInfo = New System.IO.DirectoryInfo() {}
        Try
            dis = d.GetDirectories()
        Catch err As Exception
        End Try

        If dis.Length <> 0 Then
            For Each di As System.IO.DirectoryInfo In dis
                Size += GetFolderSize(di)
            Next

        End If

        Return Size

    End Function
End Class
