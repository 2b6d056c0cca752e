Public Class CaseAssociatesShared

    ''' <summary>
    ''' This is the shared default row limit for LoadAddProfessionalGrid and GetFullDataset.
    ''' Changing it affects every caller.
    ''' </summary>
    Public Shared mnMaxGrid As Integer = 200

#Region "Helper"

    Public Shared Sub LoadAddProfessionalGrid(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String, sMustIncludeContact As String)
        Try
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            ' Only the first sort column is passed on. With no sort set, rows come back by CODE
            ' ascending.
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            ' If no associate type row is focused, the grid is cleared but dtParties keeps
            ' whatever the caller passed in, so a stale table can outlive an empty grid.
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim

                dtParties = Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, sMustIncludeContact, mnMaxGrid)

                gParties.ItemsSource = dtParties
            Else
                gParties.ItemsSource = Nothing
            End If

            For Each objGridColumn As DevExpress.Xpf.Grid.GridColumn In gParties.Columns
                ' Each column is guarded on its own so that one failing column does not stop the
                ' rest from being set up.
                Try
                    objGridColumn.AllowFocus = False
                    objGridColumn.Name = Globals.MakeFieldNameValid(objGridColumn.FieldName)
                Catch
                    ' Do nothing... just keep on chugging...
                End Try
            Next

            '' Eliminate main form KeyDown errors
            gParties.CurrentItem = Nothing
            ' Columns(0) throws when the grid has no columns; the outer Catch then logs it and
            ' SelectedItem is not cleared.
            gParties.CurrentColumn = gParties.Columns(0)
            gParties.CurrentColumn = Nothing
            gParties.SelectedItem = Nothing
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the grid may be left half updated.
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Supply max grid limit.
    ''' </summary>
    Public Shared Sub LoadAddProfessionalGrid2(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String, nMaxGrid As Integer)
        Try
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim

                ' No contact is forced into the results here, unlike in LoadAddProfessionalGrid.
                dtParties = Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, String.Empty, nMaxGrid)

                gParties.ItemsSource = dtParties
            Else
                gParties.ItemsSource = Nothing
            End If

            For Each objGridColumn As DevExpress.Xpf.Grid.GridColumn In gParties.Columns
                Try
                    objGridColumn.AllowFocus = False
                    objGridColumn.Name = Globals.MakeFieldNameValid(objGridColumn.FieldName)
                Catch
                    ' Do nothing... just keep on chugging...
                End Try
            Next

            '' Eliminate main form KeyDown errors
            gParties.CurrentItem = Nothing
            gParties.CurrentColumn = gParties.Columns(0)
            gParties.CurrentColumn = Nothing
            gParties.SelectedItem = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Shared Sub LoadAddProfessionalGridFull(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String)
        ' 999999 serves as the unlimited limit. Any larger result set would still be cut off at
        ' that count.
        LoadAddProfessionalGrid2(lstAssociateTypes, gParties, gParties_Search, dtParties, sRetired, 999999)
    End Sub

    Public Shared Function GetFullDataset(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl,
                                          ByVal gParties_Search As GridSearchBar, sRetired As String) As System.Data.DataTable
        Try
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            ' Returns Nothing both when no type is focused and when loading fails, so callers must
            ' check for it.
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
                Return Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, String.Empty, mnMaxGrid)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

End Class
