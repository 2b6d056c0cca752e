''' <summary>
''' Runs File.Exists or Directory.Exists on a worker thread and waits at most Timeout milliseconds,
''' so a slow or unreachable path cannot block the caller for longer than that.
''' </summary>
Friend Class FastChecks
    ''' <summary>
    ''' Milliseconds per check, so 10000 is a 10 second wait. It is shared, so changing it affects
    ''' every later call of both checks.
    ''' </summary>
    Public Shared Timeout As Integer = 10000
    ''' <summary>
    ''' The worker thread writes the answer here. The caller takes its answer from the worker's own
    ''' result, after Join reports that the worker finished.
    ''' </summary>
    Public Shared mbExists As Boolean

    Public Shared Function FastFileExists(ByVal path As String) As Boolean
        'DO NOT CALL THIS UNLESS IT RETURNS TRUE
        mbExists = False
        Dim boolResult As Boolean = False
        Dim objThread As Threading.Thread = Nothing
        Dim bExists As Boolean = False
        Try
            ' The lambda captures path for the worker, and the worker's return value comes back
            ' through bExists, which belongs to this call only.
            objThread = New Threading.Thread(Sub() bExists = CheckFileFunction(path))
        Catch
        End Try

        ' If the thread could not be created, the check is not run at all and the answer is False.
        If objThread Is Nothing Then
            boolResult = False
        Else
            Try
                ' This must happen before Start, because SetApartmentState throws once the thread
                ' has started.
                objThread.SetApartmentState(Threading.ApartmentState.STA)
            Catch
                boolResult = False
                ' Exit Function returns the function's default value, which is False.
                Exit Function
            End Try
            Try
                objThread.Start()
            Catch
            End Try

            Dim tryJoin As Boolean = True
            Try
                ' Join returns False if the worker is still running after Timeout. If Join throws,
                ' tryJoin stays True and bExists is returned as it stands.
                tryJoin = objThread.Join(Timeout)
            Catch
            End Try

            ' A timed-out check counts as not existing.
            If tryJoin = False Then
                Try
                    objThread.Abort()
                Catch
                    boolResult = False
                    Exit Function
                End Try
            Else
                Return bExists
            End If

            boolResult = False
        End If

        Return boolResult
    End Function

    ''' <summary>
    ''' This function ONLY gets called from the Fast Checking
    ''' to prevent lockup
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CheckFileFunction(ByVal path As String) As Boolean
        ' Start from False so that an exception leaves False in place.
        Dim bResult As Boolean = False
        Try
            ' File.Exists returns False for a directory, for a null or invalid path and when
            ' access is denied, rather than throwing.
            bResult = IO.File.Exists(path)
        Catch
        End Try
        mbExists = bResult
        Return bResult
    End Function

    Public Shared Function FastDirectoryExists(ByVal path As String) As Boolean
        'DO NOT CALL THIS UNLESS IT RETURNS TRUE
        mbExists = False
        Dim boolResult As Boolean = False
        Dim objThread As Threading.Thread = Nothing
        Dim bExists As Boolean = False
        Try
            objThread = New Threading.Thread(Sub() bExists = CheckDirectoryFunction(path))
        Catch
        End Try

        If objThread Is Nothing Then
            boolResult = False
        Else
            Try
                objThread.SetApartmentState(Threading.ApartmentState.STA)
            Catch
                boolResult = False
                Exit Function
            End Try
            Try
                objThread.Start()
            Catch
            End Try

            Dim tryJoin As Boolean = True
            Try
                tryJoin = objThread.Join(Timeout)
            Catch
            End Try

            If tryJoin = False Then
                Try
                    objThread.Abort()
                Catch
                    boolResult = False
                    Exit Function
                End Try
            Else
                Return bExists
            End If

            boolResult = False
        End If

        Return boolResult
    End Function

    ''' <summary>
    ''' This function ONLY gets called from the Fast Checking
    ''' to prevent lockup
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CheckDirectoryFunction(ByVal path As String) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Directory.Exists returns False when the path names a file.
            bResult = IO.Directory.Exists(path)
        Catch
        End Try
        mbExists = bResult
        Return bResult
    End Function

End Class
