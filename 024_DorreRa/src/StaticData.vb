Friend Class StaticData

    Private Shared moActionTypes As New Generic.Dictionary(Of String, DataTable)
    Private Shared moTopBarData As DataSet = Nothing
    Private Shared msTopBarMatter As String = String.Empty

    Public Shared Function ActionTypes(ByVal sHandler As String, ByVal sMatter As String) As DataTable
        ' The cache key joins both values, e.g. handler "JS" and matter "M1" give "JS_M1".
        Dim sTag As String = sHandler & "_" & sMatter
        If moActionTypes.ContainsKey(sTag) Then
            Return moActionTypes(sTag)
        End If

        Dim oParam1 As New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
        Dim oParam2 As New System.Data.OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
        oParam1.Value = sHandler
        oParam2.Value = sMatter
        ' OLE DB binds parameters by position, not by name, so this order must match the
        ' placeholders in the statement.
        Dim aSQLParams(1) As System.Data.OleDb.OleDbParameter
        aSQLParams(0) = oParam1
        aSQLParams(1) = oParam2

        Dim oTable As DataTable = Nothing
        Try
            oTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchActionTypes"), aSQLParams)
        Catch
        End Try
        ' Only non-null results are cached, so a failed fetch returns Nothing to the caller and is
        ' retried on the next call for the same key.
        If oTable IsNot Nothing Then moActionTypes.Add(sTag, oTable)
        Return oTable
    End Function

    'This TopBarData function is detecting both changes and switches of matters.
    'Will raise errors if a dataset gets disposed before this code has finished with it,
    'due to its double-duty function. Only use this function during synchronous 'top bar only' refreshes, not
    'during matter switching, as the matter switching refreshes are asynchronous.

    Public Shared Function TopBarData(ByVal sMatter As String) As DataSet
        If msTopBarMatter = sMatter AndAlso moTopBarData IsNot Nothing Then Return moTopBarData

        'Dispose of the old DS first
        If moTopBarData IsNot Nothing Then
            Try
                moTopBarData.Dispose()
            Catch
            End Try
        End If
        moTopBarData = Nothing

        Dim oParams(0) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@MatterCode", sMatter)
        Dim oDS As DataSet = Nothing
        Try
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("TopBarDetails"), oParams, True)
        Catch
        End Try
        ' The matter is recorded even when the fetch failed; with no dataset held, the next call
        ' for it fetches again.
        msTopBarMatter = sMatter
        moTopBarData = oDS
        Return moTopBarData

    End Function

End Class
