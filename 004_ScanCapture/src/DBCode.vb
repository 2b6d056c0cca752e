Imports EvlavelData
''' <summary>
''' Shared data-access helpers built on one lazily created KHData instance. Every method first calls
''' OpenDBConnection. Only GetDataSet closes the connection again afterwards, so the other methods
''' leave it open for the next call.
''' </summary>
Class DBCode

    ''' <summary>
    ''' Stays Nothing until the first OpenDBConnection. CloseDBConnection resets it to Nothing,
    ''' which makes the next open build a fresh KHData.
    ''' </summary>
    Friend Shared moKHD As KHData = Nothing
    ''' <summary>
    ''' Written from the exception's HRESULT by the Catch blocks of the query methods. Nothing
    ''' resets these two fields after a successful call, so they describe the latest failure, not
    ''' the latest call.
    ''' </summary>
    Friend Shared mnLastErrorCode As Integer
    Friend Shared msLastError As String

    ''' <summary>
    ''' Returns True only when KHData returns a connection object whose State is Open. A Nothing
    ''' connection, a connection that isn't open, or an exception from EvlavelConnection all give
    ''' False, and the last-error fields are left unchanged.
    ''' </summary>
    Friend Shared Function OpenDBConnection() As Boolean

        If moKHD Is Nothing Then
            moKHD = New KHData() 'single connection per instance of scan capture
            ' The application name is set only when the KHData object is created, not on every
            ' call.
            moKHD.ApplicationName(GetMyAppName)
        End If

        Dim moConn As System.Data.OleDb.OleDbConnection 'connection to evlavel database
        Try
            moConn = moKHD.EvlavelConnection()
        Catch ex As Exception
            Return False
        End Try

        If moConn Is Nothing Then
            Return False
        Else
            If moConn.State <> ConnectionState.Open Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Closes, disposes and then clears the shared reference, in that order, so no later call
    ''' reuses a disposed object. With nothing open it still reports True. Any exception from KHData
    ''' turns into False.
    ''' </summary>
    Friend Shared Function CloseDBConnection() As Boolean
        Try
            If moKHD Is Nothing Then
                Return True
            Else
                moKHD.CloseConnection()
                moKHD.Dispose()
                moKHD = Nothing
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement that GetSQLStatement returns for sSQLID and returns its DataSet. It
    ''' returns Nothing when the connection cannot be opened or when any step throws. It matches
    ''' FillDataSet except for the trailing True passed to KHData.
    ''' </summary>
    Public Shared Function FillDataSetStayConnected(sSQLID As String, ParamArray sValues() As String) As DataSet
        Try
            If OpenDBConnection() Then
                Dim loParms() As System.Data.OleDb.OleDbParameter = Nothing
                ' ParamArray gives an empty array, not Nothing, when no values are passed, so
                ' reading Length is safe. For example, FillDataSetStayConnected("id", "A", "B")
                ' gives 2, a parameter array indexed 0 to 1, and the parameter-taking overload.
                Dim lnValue As Integer = sValues.Length
                If lnValue > 0 Then
                    ReDim loParms(lnValue - 1)
                    For lnIndex As Integer = 0 To lnValue - 1
                        loParms(lnIndex) = New System.Data.OleDb.OleDbParameter()
                        ' Parameters are left unnamed because OLE DB binds them by position, so
                        ' sValues must follow the order of the placeholders in the statement.
                        loParms(lnIndex).ParameterName = ""
                        loParms(lnIndex).Value = sValues(lnIndex)
                    Next
                End If

                ' With no values, the overload without a parameter array is used, since loParms is
                ' still Nothing at this point.
                If lnValue = 0 Then
                    Return moKHD.FillDataSet(GetSQLStatement(sSQLID), True)
                Else
                    Return moKHD.FillDataSet(GetSQLStatement(sSQLID), loParms, True)
                End If
            End If
            Return Nothing
        Catch ex As Exception
            ' GetHRForException maps the exception to its HRESULT. The Nothing return is the
            ' caller's only sign that these fields were just written.
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same parameter handling and error reporting as FillDataSetStayConnected, but it calls
    ''' KHData's FillDataSetWithoutTransaction.
    ''' </summary>
    Public Shared Function FillDataSetWithoutTransactionStayConnected(sSQLID As String, ParamArray sValues() As String) As DataSet
        Try
            If OpenDBConnection() Then
                Dim loParms() As System.Data.OleDb.OleDbParameter = Nothing
                Dim lnValue As Integer = sValues.Length
                If lnValue > 0 Then
                    ReDim loParms(lnValue - 1)
                    For lnIndex As Integer = 0 To lnValue - 1
                        loParms(lnIndex) = New System.Data.OleDb.OleDbParameter()
                        loParms(lnIndex).ParameterName = ""
                        loParms(lnIndex).Value = sValues(lnIndex)
                    Next
                End If

                If lnValue = 0 Then
                    Return moKHD.FillDataSetWithoutTransaction(GetSQLStatement(sSQLID), True)
                Else
                    Return moKHD.FillDataSetWithoutTransaction(GetSQLStatement(sSQLID), loParms, True)
                End If
            End If
            Return Nothing
        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls KHData without the trailing True argument. Like the StayConnected variants, it does
    ''' not close the connection itself.
    ''' </summary>
    Public Shared Function FillDataSet(sSQLID As String, ParamArray sValues() As String) As DataSet
        Try
            If OpenDBConnection() Then
                Dim loParms() As System.Data.OleDb.OleDbParameter = Nothing
                Dim lnValue As Integer = sValues.Length
                If lnValue > 0 Then
                    ReDim loParms(lnValue - 1)
                    For lnIndex As Integer = 0 To lnValue - 1
                        loParms(lnIndex) = New System.Data.OleDb.OleDbParameter()
                        loParms(lnIndex).ParameterName = ""
                        loParms(lnIndex).Value = sValues(lnIndex)
                    Next
                End If

                If lnValue = 0 Then
                    Return moKHD.FillDataSet(GetSQLStatement(sSQLID))
                Else
                    Return moKHD.FillDataSet(GetSQLStatement(sSQLID), loParms)
                End If
            End If
            Return Nothing
        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs raw SQL text rather than a statement ID, inside its own read-uncommitted transaction.
    ''' It closes and disposes the shared connection in Finally after every call, including a
    ''' successful return and a failed open.
    ''' </summary>
    Public Shared Function GetDataSet(sql As String) As DataSet
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim trn As System.Data.OleDb.OleDbTransaction = Nothing

        Try
            If OpenDBConnection() = True Then
                ' The select command below must be given this transaction, because OLE DB refuses
                ' to run a command on a connection that has a pending local transaction unless the
                ' command is enlisted in it.
                trn = moKHD.EvlavelConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
                ds = New DataSet()
                cmd = New System.Data.OleDb.OleDbCommand(sql, moKHD.EvlavelConnection)
                da = New System.Data.OleDb.OleDbDataAdapter(cmd)
                da.SelectCommand.Transaction = trn
                da.SelectCommand.CommandTimeout = 20    'default is 30
                ' The rows go into a table named "dataset", which is the only table this method
                ' puts in ds.
                da.Fill(ds, "dataset")
                ' Commit errors are swallowed, so a filled DataSet is returned even if the commit
                ' throws.
                Try
                    If Not trn Is Nothing Then
                        Try
                            trn.Commit()
                            trn.Dispose()
                            trn = Nothing
                        Catch
                        End Try
                    End If
                Catch
                End Try
                ' Finally still runs after this Return. The DataSet is already filled and
                ' disconnected, so closing the connection leaves the result intact.
                Return ds
            Else
                Return Nothing
            End If

        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            ' Rollback errors are swallowed so that the original exception stays in the last-error
            ' fields and Nothing is returned.
            Try
                If Not trn Is Nothing Then
                    Try
                        trn.Rollback()
                        trn.Dispose()
                        trn = Nothing
                    Catch
                    End Try
                End If
            Catch
            End Try
            Return Nothing
        Finally
            ' CloseDBConnection sets moKHD to Nothing, so the next call to any method here creates
            ' a new KHData.
            CloseDBConnection()
        End Try
    End Function

    ''' <summary>
    ''' Identical to GetDataSet except that there is no Finally, so the connection stays open after
    ''' both success and failure.
    ''' </summary>
    Public Shared Function GetDataSetStayConnected(sql As String) As DataSet
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim ds As DataSet
        Dim trn As System.Data.OleDb.OleDbTransaction = Nothing

        Try
            If OpenDBConnection() = True Then
                trn = moKHD.EvlavelConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
                ds = New DataSet()
                cmd = New System.Data.OleDb.OleDbCommand(sql, moKHD.EvlavelConnection)
                da = New System.Data.OleDb.OleDbDataAdapter(cmd)
                da.SelectCommand.Transaction = trn
                da.SelectCommand.CommandTimeout = 20    'default is 30
                da.Fill(ds, "dataset")
                Try
                    If Not trn Is Nothing Then
                        Try
                            trn.Commit()
                            trn.Dispose()
                            trn = Nothing
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Return ds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Try
                If Not trn Is Nothing Then
                    Try
                        trn.Rollback()
                        trn.Dispose()
                        trn = Nothing
                    Catch
                    End Try
                End If
            Catch
            End Try
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement for sSQLID with positional parameters built as in FillDataSet and returns
    ''' KHData's integer result. A failed open and an exception both return 0, the same value a
    ''' genuine result of 0 would give.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(sSQLID As String, ParamArray sValues() As String) As Integer
        Dim loParms() As System.Data.OleDb.OleDbParameter = Nothing
        Dim lnValue As Integer

        Try
            If OpenDBConnection() Then
                lnValue = sValues.Length
                If lnValue > 0 Then
                    ReDim loParms(lnValue - 1)
                    For lnIndex As Integer = 0 To lnValue - 1
                        loParms(lnIndex) = New System.Data.OleDb.OleDbParameter()
                        loParms(lnIndex).ParameterName = ""
                        loParms(lnIndex).Value = sValues(lnIndex)
                    Next
                End If

                If lnValue = 0 Then
                    Return moKHD.ExecuteNonQuery(GetSQLStatement(sSQLID))
                Else
                    Return moKHD.ExecuteNonQuery(GetSQLStatement(sSQLID), loParms)
                End If
            End If
            Return 0
        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same as ExecuteNonQuery, except that it passes the trailing True to KHData.
    ''' </summary>
    Public Shared Function ExecuteNonQueryStayConnected(sSQLID As String, ParamArray sValues() As String) As Integer
        Dim loParms() As System.Data.OleDb.OleDbParameter = Nothing
        Dim lnValue As Integer

        Try
            If OpenDBConnection() Then
                lnValue = sValues.Length
                If lnValue > 0 Then
                    ReDim loParms(lnValue - 1)
                    For lnIndex As Integer = 0 To lnValue - 1
                        loParms(lnIndex) = New System.Data.OleDb.OleDbParameter()
                        loParms(lnIndex).ParameterName = ""
                        loParms(lnIndex).Value = sValues(lnIndex)
                    Next
                End If

                If lnValue = 0 Then
                    Return moKHD.ExecuteNonQuery(GetSQLStatement(sSQLID), True)
                Else
                    Return moKHD.ExecuteNonQuery(GetSQLStatement(sSQLID), loParms, True)
                End If
            End If
            Return 0
        Catch ex As Exception
            mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            msLastError = ex.Message
            Return 0
        End Try
    End Function

End Class
