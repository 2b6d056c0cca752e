' Checks whether a file exists without letting any exception reach the caller. The FileInfo
' construction, Refresh and Exists read each run in their own Try block, so a failure is logged
' with the step it came from and the method returns False. If logging with context throws, it is
' retried without context, and a failure there is swallowed. The second overload also hands back a
' readable failure reason.
#Region "Imports"
Imports System.IO
#End Region
Public Class RobustChecks

#Region "Methods"
    ''' <summary>
    ''' Returns False when the path is empty, when any FileInfo step throws, or when no file is
    ''' there.
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String) As Boolean
        Dim sMessage As String = String.Empty
        Dim bInfoExists As Boolean = False

        ' A null or empty path is logged as a synthetic exception rather than passed to FileInfo;
        ' a failure to log is ignored.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New System.Exception("No path specified")
                DBCode.moKHD.LogError(oError, String.Empty)
            Catch
            End Try
            Return False
        End If

        Dim oInfo As FileInfo
        Try
            oInfo = New FileInfo(sPath)
        Catch ex As System.Exception
            ' The first logging call carries the step and path; only if it throws is the bare
            ' exception logged.
            Try
                DBCode.moKHD.LogError(ex, "FileExists, New FileInfo: " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            Return False
        End Try

        Try
            ' Refresh makes Exists reflect the file system at this moment rather than a cached
            ' state.
            oInfo.Refresh()
        Catch ex As System.Exception
            Try
                DBCode.moKHD.LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            Return False
        End Try

        Try
            ' FileInfo.Exists is False for a directory path, so a directory counts as missing.
            bInfoExists = oInfo.Exists
        Catch ex As System.Exception
            Try
                DBCode.moKHD.LogError(ex, "FileExists: oInfo.Exists - " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            Return False
        End Try
        oInfo = Nothing

        Return bInfoExists
    End Function

    Public Shared Function FileExists(ByVal sPath As String, ByRef ErrorString As String) As Boolean
        ' Cleared first, so a value left by an earlier call never survives a success.
        ErrorString = String.Empty
        Dim bInfoExists As Boolean = False

        ' ErrorString stays empty on this path even though the result is False.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New System.Exception("No path specified")
                DBCode.moKHD.LogError(oError, String.Empty)
            Catch
            End Try
            Return False
        End If

        Dim oInfo As FileInfo
        Try
            oInfo = New FileInfo(sPath)
        Catch ex As System.Exception
            Try
                DBCode.moKHD.LogError(ex, "FileExists With Attempts, New FileInfo: " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            ' Each failure step gives ErrorString its own prefix plus the exception message.
            ErrorString = "Error trying to get File Info: " & ex.Message
            Return False
        End Try

        Try
            oInfo.Refresh()
        Catch ex As System.Exception
            Try
                DBCode.moKHD.LogError(ex, "FileExists with retry: " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            ErrorString = "Error refreshing File Info: " & ex.Message
            Return False
        End Try

        Try
            bInfoExists = oInfo.Exists
            ' Returning inside the Try means an exception from Exists still reaches the handler
            ' below.
            Return bInfoExists
        Catch ex As System.Exception
            Try
                DBCode.moKHD.LogError(ex, "FileExists with Retry - " & sPath)
            Catch
                Try
                    DBCode.moKHD.LogError(ex, String.Empty)
                Catch
                End Try
            End Try
            ErrorString = "Error trying to establish file existence: " & ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
