Imports System.Data.OleDb

Public Class WorkflowListItem
    Property WorkflowCode As String
    Property Description As String

    ''' <summary>
    ''' Never returns Nothing: a failed query or no rows gives an empty list, and query errors are
    ''' swallowed.
    ''' </summary>
    Shared Function MatterWorkflows(sMatter As String) As List(Of WorkflowListItem)
        Dim oDS As System.Data.DataSet = Nothing

        Dim oParam As OleDbParameter
        ' The query helper takes its parameters as an array, so one slot holds the matter
        ' parameter.
        Dim oParams(0) As OleDbParameter

        Dim aReturnList As List(Of WorkflowListItem) = New List(Of WorkflowListItem)

        ' The matter is bound as a VarChar parameter of size 20 rather than being written into the
        ' SQL text.
        oParam = New OleDbParameter("Matter", OleDbType.VarChar, 20)
        oParam.Value = sMatter
        oParams(0) = oParam

        Try
            ' The SQL text is looked up by key. Any exception leaves oDS as Nothing, which the
            ' checks below turn into an empty list.
            oDS = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDiaryWorkflows"), oParams, True)
        Catch
        End Try

        ' The nested checks each guard a missing part of the result. Only the first table is read,
        ' giving one item per row in row order.
        If oDS IsNot Nothing Then
            If oDS.Tables IsNot Nothing Then
                If oDS.Tables.Count > 0 Then
                    If oDS.Tables(0).Rows IsNot Nothing Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            For Each oRow As System.Data.DataRow In oDS.Tables(0).Rows
                                Dim oOne As New WorkflowListItem

                                ' The column names contain spaces and must match the query's
                                ' result columns exactly.
                                oOne.WorkflowCode = oRow("WorkFlow Code")
                                oOne.Description = oRow("WorkFlow Name")

                                aReturnList.Add(oOne)
                            Next
                        End If
                    End If
                End If
            End If

            ' The rows are already copied, so an error from Dispose is ignored and the list is
            ' still returned.
            Try
                oDS.Dispose()
            Catch
            End Try

            oDS = Nothing
        End If

        Return aReturnList
    End Function
End Class
