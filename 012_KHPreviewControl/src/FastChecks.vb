Imports System.Windows.Threading
Imports System.Threading
''' <summary>
''' Runs existence checks on a separate thread, so a slow network path cannot hold the caller longer
''' than Timeout.
''' </summary>
Public Class FastChecks
    Public Shared mbExists As Boolean
    ''' <summary>
    ''' Milliseconds. 10000 means Join waits 10 seconds.
    ''' </summary>
    Public Shared Timeout As Integer = 10000

    Public Shared Function FastFileExists(ByVal path As String) As Boolean

        ' Reset before each check, so a True left by an earlier call is not returned.
        mbExists = False
        Dim t As Thread = Nothing
        Dim bExists As Boolean = False
        Try
            t = New Thread(Sub() bExists = CheckFileFunction(path))
        Catch ex As Exception
        End Try
        If t Is Nothing Then
            Return False
        End If
        Try
            ' Must come before Start, because the apartment state cannot change once the thread
            ' runs.
            t.SetApartmentState(ApartmentState.STA)
        Catch ex As Exception
            Return False
        End Try
        Try
            t.Start()
        Catch ex As Exception
        End Try
        Dim bStarted As Boolean = True
        Try
            ' Join returns False if the check is still running after Timeout. If Join throws,
            ' bStarted stays True and this call's bExists is returned.
            bStarted = t.Join(Timeout)
        Catch ex As Exception
        End Try
        If bStarted = False Then
            Try
                ' A timed-out check always reports False, whether or not Abort succeeds.
                t.Abort()
            Catch ex As Exception
                Return False
            End Try
        Else
            Return bExists
        End If
        Return False

    End Function
    Private Shared Function CheckFileFunction(ByVal path As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Any exception from the check counts as the file not existing.
            bResult = KHNetworkSecurity.NetworkSecurity.FileExists(path)
        Catch ex As Exception
        End Try
        mbExists = bResult
        Return bResult
    End Function
    Public Shared Function FastDirectoryExists(ByVal path As String) As Boolean
        mbExists = False
        Dim t As Thread = Nothing
        Dim bExists As Boolean = False
        Try
            t = New Thread(Sub() bExists = CheckDirectoryFunction(path))
        Catch ex As Exception
        End Try
        If t Is Nothing Then
            Return False
        End If
        Try
            t.SetApartmentState(ApartmentState.STA)
        Catch ex As Exception
            Return False
        End Try
        Try
            t.Start()
        Catch ex As Exception
        End Try
        Dim bStarted As Boolean = True
        Try
            bStarted = t.Join(Timeout)
        Catch ex As Exception
        End Try
        If bStarted = False Then
            Try
                t.Abort()
            Catch ex As Exception
                Return False
            End Try
        Else
            Return bExists
        End If
        Return False
    End Function
    Private Shared Function CheckDirectoryFunction(ByVal path As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Any exception from the check counts as the folder not existing.
            bResult = KHNetworkSecurity.NetworkSecurity.DirectoryExists(path)
        Catch ex As Exception
        End Try
        mbExists = bResult
        Return bResult
    End Function


    ''' <summary>
    ''' Copies a file, or downloads a web address (http:// or https://), to sDestination over a
    ''' file that is there. The copy runs on the calling thread, which is kept in
    ''' NetworkSecurity.FastCopyThread: the copy's listeners (NetworkSecurity.StartStopwatch and
    ''' GetStopwatchMilliseconds) end it once it has taken too long. Errors reach the caller.
    ''' </summary>
    Public Shared Sub FastFileCopy(ByVal sSource As String, ByVal sDestination As String)
        KHNetworkSecurity.NetworkSecurity.FastCopyThread = Thread.CurrentThread
        If sSource.StartsWith("http://", StringComparison.CurrentCultureIgnoreCase) OrElse sSource.StartsWith("https://", StringComparison.CurrentCultureIgnoreCase) Then
            Using oClient As New System.Net.WebClient
                oClient.UseDefaultCredentials = True
                oClient.DownloadFile(sSource, sDestination)
            End Using
        Else
            KHNetworkSecurity.NetworkSecurity.FileCopy(sSource, sDestination, True, False)
        End If
    End Sub
    ''' <summary>
    ''' Copies version nVersion of the stored document nTrackReference to sDestination, as the other
    ''' FastFileCopy does.
    ''' </summary>
    Public Shared Sub FastFileCopy(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sDestination As String)
        KHNetworkSecurity.NetworkSecurity.FastCopyThread = Thread.CurrentThread
        KHNetworkSecurity.NetworkSecurity.FileCopy(nTrackReference, nVersion, sDestination)
    End Sub

End Class
