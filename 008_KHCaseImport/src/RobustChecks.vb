' Answers whether a file exists by building a FileInfo for the path, refreshing it and reading its
' Exists property, with each step wrapped so that any exception becomes a False result instead of
' escaping to the caller. Before it returns False on a failure, each step gathers an assembly name
' and version and hands them, with the exception, to moKHD.LogError. Both FileExists overloads
' follow this path, and the one with ErrorString also reports which step failed. Failures inside
' the logging code are swallowed, so the caller sees only the Boolean and, where offered, the
' message.
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Both functions are Shared, so callers use the class without creating an instance.
''' </summary>
Public Class RobustChecks


    ''' <summary>
    ''' Returns True only when all three steps succeed and Exists reads True. A null or empty path,
    ''' or an exception at any step, gives False, and the cause goes to moKHD.LogError rather than
    ''' to the caller.
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String) As Boolean
        Dim sError As String = String.Empty
        ' This should never happen, even if empty string is passed in
        If String.IsNullOrEmpty(sPath) Then
            ' The whole logging block sits in a Try, so a failure while building the report or
            ' inside LogError still ends in Return False.
            Try
                Dim oErr As New Exception("No path specified")
                Dim sErrAssembly As String = String.Empty
                Try
                    ' GetCallingAssembly names the assembly whose code called FileExists. If that
                    ' lookup throws, the name of this class's own assembly is used, and if both
                    ' throw, the empty string is passed on.
                    sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
                Catch
                    Try
                        sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                    Catch
                    End Try
                End Try
                Dim sVersion As String = String.Empty
                Try
                    ' The version uses the same two-step fallback as the name, so the name and
                    ' version can come from different assemblies when only one of the
                    ' calling-assembly lookups fails.
                    sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
                Catch
                    Try
                        sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                    Catch
                    End Try
                End Try
                moKHD.LogError(oErr, String.Empty, sErrAssembly, sVersion)
            Catch
            End Try
            Return False
        End If

        Dim oInfo As FileInfo
        Try
            ' The FileInfo constructor can throw for a path it rejects. That case ends here with
            ' False, and no file-system check is made.
            oInfo = New FileInfo(sPath)
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                ' The first attempt passes the step name and path as context. If LogError throws
                ' with that context, the retry passes an empty string instead, and a second
                ' failure is ignored.
                moKHD.LogError(ex, "FileExists, New FileInfo: " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try
            Return False
        End Try

        Try
            ' This implicitly forces it not to use cache
            oInfo.Refresh()
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                moKHD.LogError(ex, "FileExists, oInfo.Refresh: " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try

            ' A Refresh failure is handled like a missing file: the step is logged and False is
            ' returned, so callers cannot tell it apart from absence.
            Return False
        End Try

        Dim bExists As Boolean = False  ' Default to False
        Try
            ' Exists reads the state loaded by the Refresh just before it.
            bExists = oInfo.Exists
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                moKHD.LogError(ex, "FileExists: oInfo.Exists - " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try
            Return False
        End Try

        oInfo = Nothing
        Return bExists

    End Function

    ''' <summary>
    ''' Follows the same three steps as the one-argument overload, but also fills ErrorString with
    ''' the failed step. For example, a constructor exception whose message is M yields "Error
    ''' trying to get File Info: M". ErrorString is cleared first and stays empty both on success
    ''' and when the path is null or empty, so False with an empty ErrorString means either a
    ''' missing file or no path.
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String, ByRef ErrorString As String) As Boolean
        ErrorString = String.Empty
        ' This should never happen, even if empty string is passed in
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim sErrAssembly As String = String.Empty
                Try
                    sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
                Catch
                    Try
                        sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                    Catch
                    End Try
                End Try
                Dim sVersion As String = String.Empty
                Try
                    sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
                Catch
                    Try
                        sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                    Catch
                    End Try
                End Try
                Dim oErr As New Exception("No path specified")
                moKHD.LogError(oErr, String.Empty, sErrAssembly, sVersion)
            Catch
            End Try
            Return False
        End If

        Dim oInfo As FileInfo
        Try
            oInfo = New FileInfo(sPath)
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                moKHD.LogError(ex, "FileExists With Attempts, New FileInfo: " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try
            ' ErrorString is set after the logging attempts, which are fully wrapped, so it is
            ' filled even when both LogError calls throw.
            ErrorString = "Error trying to get File Info: " & ex.Message
            Return False
        End Try

        Try
            ' This implicitly forces it not to use cache
            oInfo.Refresh()
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                ' The context strings in this overload differ from those in the first one, such as
                ' "FileExists with retry: " plus the path for a Refresh failure, so the logged
                ' text shows which overload and step failed.
                moKHD.LogError(ex, "FileExists with retry: " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try
            ErrorString = "Error refreshing File Info: " & ex.Message
            Return False
        End Try

        Dim bExists As Boolean = False  ' Default to False
        Try
            bExists = oInfo.Exists
            ' The result is returned from inside the Try, so the Catch below runs only if reading
            ' Exists throws.
            Return bExists
        Catch ex As Exception
            Dim sErrAssembly As String = String.Empty
            Try
                sErrAssembly = System.Reflection.Assembly.GetCallingAssembly.GetName.Name
            Catch
                Try
                    sErrAssembly = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
                Catch
                End Try
            End Try
            Dim sVersion As String = String.Empty
            Try
                sVersion = System.Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString()
            Catch
                Try
                    sVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                moKHD.LogError(ex, "FileExists with Retry - " & sPath, sErrAssembly, sVersion)
            Catch
                Try
                    moKHD.LogError(ex, String.Empty, sErrAssembly, sVersion)
                Catch
                End Try
            End Try
            ' Each failure path gives ErrorString its own prefix, so a caller can tell
            ' constructor, Refresh and Exists failures apart by that prefix followed by the
            ' exception message.
            ErrorString = "Error trying to establish file existence: " & ex.Message
            Return False
        End Try

    End Function

End Class
