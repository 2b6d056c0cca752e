''' <summary>
''' The file system as every part reaches it: files and folders on the local disk or a network share,
''' through System.IO. A copy runs in blocks and asks its listeners, through the stopwatch events, how
''' long it has taken; a listener that answers StopCopyAfterMilliseconds or more ends it.
''' </summary>
Partial Public Class NetworkSecurity

    Private Const CopyBlockSize As Integer = 1048576
    Private Const StopCopyAfterMilliseconds As Integer = 5000

    ''' <summary>Raised when a copy starts, so that a listener can time it.</summary>
    Public Shared Event StartStopwatch()
    ''' <summary>Raised after each block of a copy; the listener answers the milliseconds taken so far.</summary>
    Public Shared Event GetStopwatchMilliseconds(ByRef nMilliseconds As Integer)

    ''' <summary>The thread of the copy that a preview runs; its owner clears it when it gives up waiting.</summary>
    Public Shared FastCopyThread As Threading.Thread

    ''' <summary>Set by the parts once they find the database is on Azure.</summary>
    Public Shared Property IsAzureDatabase As Boolean

#Region "Files"

    Public Shared Function FileExists(ByVal sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    ''' <summary>
    ''' Copies a file. The copy is made in blocks (see LargeFileCopy); without bOverwrite an existing
    ''' destination raises an IOException. With bKeepReadOnly False the copy loses the read-only flag,
    ''' so that a temporary copy can be deleted later.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sDestination As String, Optional ByVal bOverwrite As Boolean = False, Optional ByVal bKeepReadOnly As Boolean = True)
        If Not bOverwrite AndAlso File.Exists(sDestination) Then
            Throw New IOException("The file '" & sDestination & "' already exists.")
        End If
        LargeFileCopy(sSource, sDestination)
        If Not bKeepReadOnly Then
            File.SetAttributes(sDestination, File.GetAttributes(sDestination) And Not FileAttributes.ReadOnly)
        End If
    End Sub

    ''' <summary>As FileCopy; the callers handle the error that it raises.</summary>
    Public Shared Sub FileCopyWithError(ByVal sSource As String, ByVal sDestination As String, ByVal bOverwrite As Boolean)
        FileCopy(sSource, sDestination, bOverwrite)
    End Sub

    ''' <summary>
    ''' Copies in blocks of 1 MB over an existing destination, keeping the source's attributes and
    ''' times. StartStopwatch is raised first and GetStopwatchMilliseconds after each block; when a
    ''' listener answers StopCopyAfterMilliseconds or more, the partial copy is deleted and a
    ''' TimeoutException raised.
    ''' </summary>
    Public Shared Sub LargeFileCopy(ByVal sSource As String, ByVal sDestination As String)
        RaiseEvent StartStopwatch()
        If File.Exists(sDestination) Then
            File.SetAttributes(sDestination, FileAttributes.Normal)
        End If
        Dim bStopped As Boolean = False
        Using oIn As New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using oOut As New FileStream(sDestination, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim aBuffer(CopyBlockSize - 1) As Byte
                Dim nRead As Integer = oIn.Read(aBuffer, 0, aBuffer.Length)
                Do While nRead > 0
                    oOut.Write(aBuffer, 0, nRead)
                    Dim nMilliseconds As Integer = 0
                    RaiseEvent GetStopwatchMilliseconds(nMilliseconds)
                    If nMilliseconds >= StopCopyAfterMilliseconds Then
                        bStopped = True
                        Exit Do
                    End If
                    nRead = oIn.Read(aBuffer, 0, aBuffer.Length)
                Loop
            End Using
        End Using
        If bStopped Then
            File.Delete(sDestination)
            Throw New TimeoutException("The copy of '" & sSource & "' took too long.")
        End If
        File.SetCreationTime(sDestination, File.GetCreationTime(sSource))
        File.SetLastWriteTime(sDestination, File.GetLastWriteTime(sSource))
        File.SetAttributes(sDestination, File.GetAttributes(sSource))
    End Sub

    Public Shared Sub FileMove(ByVal sSource As String, ByVal sDestination As String)
        File.Move(sSource, sDestination)
    End Sub

    ''' <summary>
    ''' Deletes a file that may be read-only, hidden or a system file: its attributes are cleared first
    ''' unless bClearAttributes is False. A missing file is no error. A checked-out copy is checked in
    ''' first (CheckInCopy).
    ''' </summary>
    Public Shared Sub DeleteFileHard(ByVal sPath As String, Optional ByVal bClearAttributes As Boolean = True)
        If Not File.Exists(sPath) Then Exit Sub
        CheckInCopy(sPath)
        If bClearAttributes Then
            File.SetAttributes(sPath, FileAttributes.Normal)
        End If
        File.Delete(sPath)
    End Sub

    ''' <summary>True when the file exists and another handle holds it, so it cannot be opened alone.</summary>
    Public Shared Function FileIsInUse(ByVal sPath As String) As Boolean
        If Not File.Exists(sPath) Then Return False
        Try
            Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        Catch ex As UnauthorizedAccessException
            ' A read-only or protected file that can still be read alone is not in use.
            Try
                Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                End Using
                Return False
            Catch
                Return True
            End Try
        End Try
    End Function

    ''' <summary>True when the file can be opened for reading now (for example once a copy has let go of it).</summary>
    Public Shared Function TryFileAccess(ByVal sPath As String) As Boolean
        Try
            Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>True when the folder that holds the file can be listed; touching it wakes a sleeping share.</summary>
    Public Shared Function FileGetFolderAccess(ByVal sPath As String) As Boolean
        Try
            Dim sFolder As String = Path.GetDirectoryName(sPath)
            Directory.GetFileSystemEntries(sFolder)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function FileLength(ByVal sPath As String) As Long
        Return New FileInfo(sPath).Length
    End Function

    ''' <summary>The size of a file for a list, in whole kilobytes rounded up, e.g. "3 KB".</summary>
    Public Shared Function GetFileSize(ByVal sPath As String) As String
        Dim nLength As Long = FileLength(sPath)
        Return CLng(Math.Ceiling(nLength / 1024.0)).ToString("N0") & " KB"
    End Function

    Public Shared Function FileGetAttributes(ByVal sPath As String) As FileAttributes
        Return File.GetAttributes(sPath)
    End Function

    Public Shared Sub FileSetAttributes(ByVal sPath As String, ByVal eAttributes As FileAttributes)
        File.SetAttributes(sPath, eAttributes)
    End Sub

    Public Shared Function FileGetLastWriteTime(ByVal sPath As String) As Date
        Return File.GetLastWriteTime(sPath)
    End Function

    Public Shared Function GetFileLastWriteTime(ByVal sPath As String) As Date
        Return File.GetLastWriteTime(sPath)
    End Function

    Public Shared Function FileGetLastWriteTimeUtc(ByVal sPath As String) As Date
        Return File.GetLastWriteTimeUtc(sPath)
    End Function

    Public Shared Sub FileSetLastWriteTime(ByVal sPath As String, ByVal dTime As Date)
        File.SetLastWriteTime(sPath, dTime)
    End Sub

    Public Shared Function FileGetCreationTime(ByVal sPath As String) As Date
        Return File.GetCreationTime(sPath)
    End Function

    Public Shared Function GetFileCreationTime(ByVal sPath As String) As Date
        Return File.GetCreationTime(sPath)
    End Function

    Public Shared Sub FileSetCreationTime(ByVal sPath As String, ByVal dTime As Date)
        File.SetCreationTime(sPath, dTime)
    End Sub

    Public Shared Function GetFileLastAccessTime(ByVal sPath As String) As Date
        Return File.GetLastAccessTime(sPath)
    End Function

    Public Shared Function FileReadAllText(ByVal sPath As String) As String
        Return File.ReadAllText(sPath)
    End Function

    Public Shared Function FileReadAllText(ByVal sPath As String, ByVal oEncoding As Text.Encoding) As String
        Return File.ReadAllText(sPath, oEncoding)
    End Function

    ''' <summary>The text of a file, its encoding taken from its byte order mark.</summary>
    Public Shared Function FileText(ByVal sPath As String) As String
        Return File.ReadAllText(sPath)
    End Function

    Public Shared Sub FileWriteAllText(ByVal sPath As String, ByVal sText As String)
        File.WriteAllText(sPath, sText)
    End Sub

    Public Shared Sub FileWriteAllText(ByVal sPath As String, ByVal sText As String, ByVal oEncoding As Text.Encoding)
        File.WriteAllText(sPath, sText, oEncoding)
    End Sub

    Public Shared Sub FileAppendAllText(ByVal sPath As String, ByVal sText As String)
        File.AppendAllText(sPath, sText)
    End Sub

    Public Shared Sub FileWriteAllBytes(ByVal sPath As String, ByVal aBytes() As Byte)
        File.WriteAllBytes(sPath, aBytes)
    End Sub

#End Region

#Region "Folders"

    Public Shared Function DirectoryExists(ByVal sPath As String) As Boolean
        Return Directory.Exists(sPath)
    End Function

    Public Shared Sub DirectoryCreate(ByVal sPath As String)
        Directory.CreateDirectory(sPath)
    End Sub

    ''' <summary>
    ''' Deletes a folder, with its contents when bRecursive. With bHard the read-only and other
    ''' attributes of everything inside are cleared first, so that nothing stops the delete.
    ''' </summary>
    Public Shared Sub DirectoryDelete(ByVal sPath As String, ByVal bRecursive As Boolean, Optional ByVal bHard As Boolean = False)
        If bHard Then
            For Each sFile As String In Directory.EnumerateFiles(sPath, "*", SearchOption.AllDirectories)
                File.SetAttributes(sFile, FileAttributes.Normal)
            Next
            For Each sFolder As String In Directory.EnumerateDirectories(sPath, "*", SearchOption.AllDirectories)
                File.SetAttributes(sFolder, FileAttributes.Directory)
            Next
            File.SetAttributes(sPath, FileAttributes.Directory)
        End If
        Directory.Delete(sPath, bRecursive)
    End Sub

    Public Shared Function DirectoryGetDirectories(ByVal sPath As String) As String()
        Return Directory.GetDirectories(sPath)
    End Function

    Public Shared Function GetDirectories(ByVal sPath As String) As String()
        Return Directory.GetDirectories(sPath)
    End Function

    Public Shared Function DirectoryGetFiles(ByVal sPath As String, ByVal sSearchPattern As String, ByVal eOption As SearchOption) As String()
        Return Directory.GetFiles(sPath, sSearchPattern, eOption)
    End Function

    Public Shared Function GetFiles(ByVal sPath As String) As String()
        Return Directory.GetFiles(sPath)
    End Function

    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String) As IEnumerable(Of String)
        Return Directory.EnumerateFiles(sPath)
    End Function

    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String, ByVal sSearchPattern As String, ByVal eOption As SearchOption) As IEnumerable(Of String)
        Return Directory.EnumerateFiles(sPath, sSearchPattern, eOption)
    End Function

    Public Shared Function DirectoryEnumerateDirectories(ByVal sPath As String) As IEnumerable(Of String)
        Return Directory.EnumerateDirectories(sPath)
    End Function

    Public Shared Function DirectoryGetLastWriteTimeUtc(ByVal sPath As String) As Date
        Return Directory.GetLastWriteTimeUtc(sPath)
    End Function

    Public Shared Function GetDirectoryCreationTime(ByVal sPath As String) As Date
        Return Directory.GetCreationTime(sPath)
    End Function

    Public Shared Function GetDirectoryLastWriteTime(ByVal sPath As String) As Date
        Return Directory.GetLastWriteTime(sPath)
    End Function

    Public Shared Function GetDirectoryLastAccessTime(ByVal sPath As String) As Date
        Return Directory.GetLastAccessTime(sPath)
    End Function

#End Region

End Class
