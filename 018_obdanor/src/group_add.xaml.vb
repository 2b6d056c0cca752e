' Code-behind for a popup that lists, adds, renames and deletes report groups. The grid is filled
' from "Load_group_name". Insert and change both call "group_creation" (insert with id 9999,
' change with the focused row's Groupid), and delete asks "delete_group", which returns "true"
' when reports still refer to the group. After each change the handler walks up the parent chain
' to the hosting parameter_add and calls load_group so that view refreshes too. Every handler logs
' exceptions through ErrorLog instead of throwing.
Imports EvlavelData
Imports System.Data
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls

Public Class group_add
    ''' <summary>
    ''' Shared by all handlers and replaced before each database call.
    ''' </summary>
    Dim param() As OleDbParameter
    Dim obj As New KHData
    Dim err As New ErrorLog

    Private Sub group_add_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        load_grid()
    End Sub

    ''' <summary>
    ''' After reloading, the row whose Groupid equals GroupID is selected; with the default 0, a row
    ''' is selected only if some group has id 0.
    ''' </summary>
    Private Sub load_grid(Optional ByVal GroupID As Integer = 0)
        Try
            param = {New OleDb.OleDbParameter("@id", 0)}
            Dim ds As New DataSet
            ds = obj.FillDataSetWithoutTransaction("Load_group_name", param, True)
            Me.group_grid.ItemsSource = ds.Tables(0)

            ' Runs after ItemsSource is set, so the search looks at the freshly loaded rows.
            SelectReportItem(GroupID)
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub btn_insert_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If txt_group_name.Text.Trim = "" Then
                lbl_error.Content = "Please enter group name "
                Exit Sub
            End If
            ' The duplicate check trims and ignores case against every visible row, e.g. " sales "
            ' matches "SALES"; the first match stops the insert.
            For i = 0 To Me.group_grid.VisibleRowCount - 1
                If UCase(Me.group_grid.GetCellValue(i, "Group Name").ToString.Trim) = UCase(txt_group_name.Text.Trim) Then
                    lbl_error.Content = "Group name already exists "
                    Exit Sub
                Else
                    lbl_error.Content = ""
                End If
            Next

            ' The grid gets the new row before the database call, and load_grid then replaces it
            ' with the reloaded table.
            Me.group_table.AddNewRow()
            Me.group_grid.SetCellValue(Me.group_table.FocusedRowHandle, "Group Name", txt_group_name.Text)

            param = {New OleDbParameter("@groupid", OleDb.OleDbType.Decimal) With {.Value = 9999},
                     New OleDbParameter("@groupname", OleDb.OleDbType.VarChar) With {.Value = txt_group_name.Text}}
            obj.ExecuteNonQuery("group_creation", param, True)
            txt_group_name.Text = ""

            load_grid()

            ' Walks the visual tree: Button, StackPanel, StackPanel, Grid, Border, group_add,
            ' StackPanel, Popup, Grid, parameter_add. A layout change breaks a cast, and the
            ' resulting exception is logged after the database change has already been made.
            CType(CType(CType(CType(CType(CType(CType(CType(CType(CType(sender, Button).Parent, StackPanel).Parent, StackPanel).Parent, Grid).Parent, Border).Parent, group_add).Parent, StackPanel).Parent, Primitives.Popup).Parent, Grid).Parent, parameter_add).load_group(False)
        Catch ex As Exception
            err.LogError(ex)
        End Try


    End Sub

    Private Sub btn_change_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' With no rows there is no focused group to rename.
            If Me.group_grid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            If txt_group_name.Text.Trim = "" Then
                lbl_error.Content = "Please enter group name "
                Exit Sub
            End If
            ' The focused row is included in the check, so saving a name equal to its current one,
            ' ignoring case and spaces, is rejected as a duplicate.
            For i = 0 To Me.group_grid.VisibleRowCount - 1
                If UCase(Me.group_grid.GetCellValue(i, "Group Name").ToString.Trim) = UCase(txt_group_name.Text.Trim) Then
                    lbl_error.Content = "Group name already exists "
                    Exit Sub
                Else
                    lbl_error.Content = ""
                End If
            Next
            Me.group_grid.SetCellValue(Me.group_table.FocusedRowHandle, "Group Name", txt_group_name.Text)

            param = {New OleDbParameter("@groupid", Me.group_grid.GetFocusedRowCellValue("Groupid")),
                     New OleDbParameter("@groupname", txt_group_name.Text)}
            obj.ExecuteNonQuery("group_creation", param, True)
            txt_group_name.Text = ""

            ' The focused row's Groupid is read before the reload so that the renamed group is
            ' selected again afterwards.
            load_grid(CInt(Me.group_grid.GetFocusedRowCellValue("Groupid")))

            CType(CType(CType(CType(CType(CType(CType(CType(CType(CType(sender, Button).Parent, StackPanel).Parent, StackPanel).Parent, Grid).Parent, Border).Parent, group_add).Parent, StackPanel).Parent, Primitives.Popup).Parent, Grid).Parent, parameter_add).load_group(True)
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If Me.group_grid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            param = {New OleDbParameter("@groupid", Me.group_grid.GetFocusedRowCellValue("Groupid"))}
            ' Any result other than "true" lets the method go on and remove the focused row from
            ' the grid locally; the grid is not reloaded here.
            If obj.ExecuteScalar("delete_group", param, True) = "true" Then
                lbl_error.Content = "Group is referred by a report(s)"
                Exit Sub
            Else
                lbl_error.Content = ""
            End If

            txt_group_name.Text = ""
            Me.group_table.DeleteRow(Me.group_table.FocusedRowHandle)

            CType(CType(CType(CType(CType(CType(CType(CType(CType(CType(sender, Button).Parent, StackPanel).Parent, StackPanel).Parent, Grid).Parent, Border).Parent, group_add).Parent, StackPanel).Parent, Primitives.Popup).Parent, Grid).Parent, parameter_add).load_group(False)

        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub group_grid_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles group_grid.MouseLeftButtonDown
        Try
            If Me.group_grid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            ' Copies the focused group's name into the text box, where the change button edits it.
            txt_group_name.Text = Me.group_grid.GetFocusedRowCellValue("Group Name").ToString.Trim
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub btn_close_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' A shorter walk up the tree than in the other handlers (Button, StackPanel, Grid,
            ' Border, group_add, StackPanel, Popup), ending at the hosting Popup, which is closed.
            CType(CType(CType(CType(CType(CType(CType(sender, Button).Parent, StackPanel).Parent, Grid).Parent, Border).Parent, group_add).Parent, StackPanel).Parent, Primitives.Popup).IsOpen = False
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

#Region "FUNCTIONS"

    ''' <summary>
    ''' Scans the visible rows for the first one whose Groupid equals nActionID. If one is found, it
    ''' clears the selection, selects and focuses that row; otherwise the selection is left as it
    ''' was.
    ''' </summary>
    Public Sub SelectReportItem(ByVal nActionID As Integer)
        If Not Me.group_grid.ItemsSource Is Nothing AndAlso Me.group_grid.VisibleRowCount <> 0 Then
            Dim Index As Integer = 0
            Dim blnFound As Boolean = False
            For Index = 0 To Me.group_grid.VisibleRowCount - 1
                If Me.group_grid.GetCellValue(Index, "Groupid") = nActionID Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound Then
                ' Removes the selected items one at a time until none remain, so only the matched
                ' row ends up selected.
                Do While Me.group_grid.SelectedItems.Count > 0
                    Me.group_grid.SelectedItems.Remove(Me.group_grid.SelectedItems(0))
                Loop
                Me.group_grid.SelectItem(Index)
                Me.group_grid.View.Focus()
                Me.group_grid.View.FocusedRowHandle = Index
            End If
        End If

    End Sub
#End Region
End Class
