''' <summary>
''' Pairs a document class code with its description. GetDiaryDocClasses fills a list of them for
''' one matter, using a named SQL statement with a single VarChar(20) "Matter" parameter. Every
''' failure path returns an empty or partial list rather than throwing.
''' </summary>
Public Class DocumentClassItem

    Public Property Code() As String
    Public Property Description() As String

    Public Shared Function GetDiaryDocClasses(sMatterCode As String) As List(Of DocumentClassItem)
        Dim oReturn As New List(Of DorreRa.DocumentClassItem)

        Dim ds As DataSet = Nothing

        Dim param As New System.Data.OleDb.OleDbParameter("Matter", System.Data.OleDb.OleDbType.VarChar, 20)
        param.Value = sMatterCode
        Dim params() As System.Data.OleDb.OleDbParameter = {param}

        Try
            ' Any query error is swallowed here and gives an empty list. This differs from the
            ' ledger fetch, which logs and rethrows.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDiaryDocClasses"), params, True)
        Catch
            Return oReturn
        End Try

        If ds Is Nothing Then Return oReturn

        If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 _
        AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
            For Each dr As DataRow In ds.Tables(0).Rows
                Dim oItem As New DorreRa.DocumentClassItem
                ' ToString, unlike CStr, does not throw on a DBNull column.
                oItem.Code = dr.Item("CLASSCODE").ToString
                oItem.Description = dr.Item("CLASSDESCRIPTION").ToString
                oReturn.Add(oItem)
            Next
        End If

        ' Errors while disposing are ignored, so the rows already read are still returned.
        Try
            ds.Dispose()
        Catch
        End Try

        ds = Nothing

        Return oReturn

    End Function

End Class
