''' <summary>
''' Bar control that lists a matter's case UDF rows in the gCaseUDFs grid, and reapplies the current
''' user's access rules when refreshed. ShowCaseUDFs fills the grid from a DataTable loaded for the
''' given matter.
''' </summary>
Public Class BottomBarSearchOpen
    Implements ICenterBar

#Region "Sub RefreshDataContext"
    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub
#End Region

    Public Sub ShowCaseUDFs(sMatter As String)
        Dim dtCase As DataTable = Nothing
        ' Clearing first ensures an empty matter or a failed load leaves no stale rows from an
        ' earlier matter.
        gCaseUDFs.ItemsSource = Nothing
        If String.IsNullOrEmpty(sMatter) Then Exit Sub
        Try
            dtCase = DBCode.FillDataSetWithoutTransactionStayConnected("GetCaseUDFsForSearch", sMatter).Tables(0)
        Catch
            gCaseUDFs.ItemsSource = Nothing
            Exit Sub
        End Try
        If dtCase Is Nothing Then
            gCaseUDFs.ItemsSource = Nothing
        Else
            ' A result with zero rows leaves ItemsSource as Nothing rather than binding an empty
            ' table.
            If dtCase.Rows.Count = 0 Then
                gCaseUDFs.ItemsSource = Nothing
                dtCase.Dispose()
                dtCase = Nothing
            Else
                gCaseUDFs.ItemsSource = dtCase
                ' The columns come from binding the table, so their settings are applied only
                ' after ItemsSource is set.
                For Each col In gCaseUDFs.Columns
                    col.AllowFocus = False
                Next
                gCaseUDFs.CurrentItem = Nothing
                ' Together with the lines around it, this leaves the grid with no current item, no
                ' current column and no selection.
                gCaseUDFs.CurrentColumn = gCaseUDFs.Columns(0)
                gCaseUDFs.CurrentColumn = Nothing
                gCaseUDFs.SelectedItem = Nothing
                ' The result must have at least two columns, or this indexing fails.
                gCaseUDFs.Columns(0).AllowBestFit = False
                gCaseUDFs.Columns(1).AllowBestFit = False
                dtCase.Dispose()
                dtCase = Nothing
            End If
        End If
    End Sub


End Class
