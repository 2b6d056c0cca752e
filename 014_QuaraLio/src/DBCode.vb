' Runs a SQL query on an already open OLE DB connection and returns the rows as a new DataSet, or
' Nothing if building or filling it fails. The query executes inside a read-uncommitted
' transaction begun on the caller's connection, which is committed after a successful fill and
' rolled back on every failure path. The connection stays open and belongs to the caller, while
' the returned DataSet becomes the caller's to dispose.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class DBCode

    Public Shared Function FillDataSetFromSQLStatement(oConn As OleDbConnection, strSQL As String) As DataSet
        ' This call sits outside any Try, so a closed connection or a refused transaction throws
        ' to the caller instead of returning Nothing; read-uncommitted lets the query see rows
        ' other transactions have not yet committed.
        Dim oTrans As OleDbTransaction = oConn.BeginTransaction(IsolationLevel.ReadUncommitted)
        Dim dataAdapt As OleDbDataAdapter = Nothing
        Dim dDataSet As DataSet = Nothing

        Try
            dataAdapt = New OleDbDataAdapter(strSQL, oConn)
            dDataSet = New DataSet
        Catch ex As Exception
            Try
                If Not (dDataSet Is Nothing) Then dDataSet.Dispose()
            Catch : End Try

            Try
                If Not (dataAdapt Is Nothing) Then dataAdapt.Dispose()
            Catch : End Try

            dataAdapt = Nothing
            dDataSet = Nothing

            If Not (oTrans Is Nothing) Then
                Try
                    oTrans.Rollback()
                Catch : End Try
                Try
                    oTrans.Dispose()
                Catch : End Try
                oTrans = Nothing
            End If

            Return Nothing

        End Try

        If Not (dataAdapt Is Nothing) Then

            Try
                ' An OLE DB command on a connection with a pending transaction must be enlisted in
                ' it, or execution throws.
                dataAdapt.SelectCommand.Transaction = oTrans
                ' Value is in seconds; a query running longer than 20 seconds throws and falls
                ' into the rollback path below.
                dataAdapt.SelectCommand.CommandTimeout = 20

                ' AddWithKey also loads primary key information, so the filled tables carry keys;
                ' Passthrough keeps source column names unchanged.
                dataAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
                dataAdapt.MissingMappingAction = MissingMappingAction.Passthrough
                dataAdapt.Fill(dDataSet)

                If Not (oTrans Is Nothing) Then
                    Try
                        ' Commit failures are swallowed, so a filled DataSet is still returned.
                        oTrans.Commit()
                    Catch : End Try
                    Try
                        oTrans.Dispose()
                    Catch : End Try
                    oTrans = Nothing
                End If

                Try
                    dataAdapt.Dispose()
                Catch : End Try
                dataAdapt = Nothing

            Catch ex As Exception
                Try
                    If Not (dDataSet Is Nothing) Then dDataSet.Dispose()
                Catch : End Try

                Try
                    If Not (dataAdapt Is Nothing) Then dataAdapt.Dispose()
                Catch : End Try

                dataAdapt = Nothing
                dDataSet = Nothing

                If Not (oTrans Is Nothing) Then
                    Try
                        oTrans.Rollback()
                    Catch : End Try
                    Try
                        oTrans.Dispose()
                    Catch : End Try
                    oTrans = Nothing
                End If

                ' Any fill error, timeout included, gives Nothing rather than a partly filled
                ' DataSet.
                Return Nothing

            End Try

            Return dDataSet

        Else

            ' The same cleanup as the failure paths, so no transaction is left open on the
            ' caller's connection.
            Try
                If Not (dDataSet Is Nothing) Then dDataSet.Dispose()
            Catch ex As Exception : End Try
            dDataSet = Nothing

            If Not (oTrans Is Nothing) Then
                Try
                    oTrans.Rollback()
                Catch : End Try
                Try
                    oTrans.Dispose()
                Catch : End Try
                oTrans = Nothing
            End If

            Return Nothing

        End If

    End Function

End Class
