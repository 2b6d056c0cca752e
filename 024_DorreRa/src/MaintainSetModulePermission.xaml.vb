' Shows a grid of permission flags loaded by the "ModuleGroupGetDetails" SQL statement and writes
' each change back with the "SetReportPermission" statement. AfterLoad builds the grid from the
' returned table, with the first three columns read-only and every later column shown as a
' checkbox. Single-cell edits and the tick-all and untick-all commands each send the row's RID,
' the column name and the new value. The table must contain an "RID" column, because every write
' reads it to identify the row.
Imports System.ComponentModel
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Linq

Public Class MaintainSetModulePermissionWindow
    Implements IDialog

    Property Cancelled As Boolean Implements IDialog.Cancelled

    Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub ' HandleCancel


    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub ' HandleAccepted


    ''' <summary>
    ''' The grid is built here through the dialog interface, not in the constructor.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Loadgrid()
    End Sub ' AfterLoad


    Public Sub New()
        InitializeComponent()
    End Sub 'New

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub 'KillTimers

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub 'Window_Closing

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub 'SaveWindowState

    Private Sub Loadgrid()
        Try
            Dim oDT As New DataTable

            ' The query result replaces the empty table created above.
            oDT = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ModuleGroupGetDetails"))
            ' The grid is only built when a table with at least one column comes back.
            If oDT IsNot Nothing And oDT.Columns.Count > 0 Then
                Dim oAddedCol As New DataTable
                ' Columns from index 3 onward are made writable so that checkbox edits can be
                ' stored in the bound table; the first three keep their read-only state as
                ' returned.
                For i As Integer = 0 To oDT.Columns.Count - 1
                    If i > 2 Then
                        oDT.Columns.Item(i).ReadOnly = False
                    End If
                Next

                oDT.AcceptChanges()

                For i As Integer = 0 To oDT.Columns.Count - 1

                    ' With six columns, for example, indexes 0 to 2 become plain read-only columns
                    ' and 3 to 5 become editable checkboxes.
                    If i < 3 Then
                        Dim oColumn As New DevExpress.Xpf.Grid.GridColumn
                        oColumn.FieldName = oDT.Columns.Item(i).ColumnName
                        oColumn.Header = oDT.Columns.Item(i).ColumnName
                        oColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.False
                        PermissionGrid.Columns.Add(oColumn)
                    Else
                        Dim oColumn As New DevExpress.Xpf.Grid.GridColumn
                        oColumn.FieldName = oDT.Columns.Item(i).ColumnName
                        oColumn.Header = oDT.Columns.Item(i).ColumnName
                        oColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.True
                        'Add check box to rest of the column.
                        Dim oCheck As New DevExpress.Xpf.Editors.Settings.CheckEditSettings
                        oColumn.EditSettings = oCheck
                        PermissionGrid.Columns.Add(oColumn)
                    End If


                Next
                ' Indexes 0 to 3 are used directly, so the table needs at least four columns; with
                ' fewer, the indexing throws and the catch below logs it.
                PermissionGrid.ItemsSource = oDT
                ' Column 0 is hidden and column 1 is widened; columns 1 to 3 stay pinned left
                ' while the rest scroll.
                PermissionGrid.Columns(0).Visible = False
                PermissionGrid.Columns(1).Width = 200
                PermissionGrid.Columns(1).Fixed = FixedStyle.Left
                PermissionGrid.Columns(2).Fixed = FixedStyle.Left
                PermissionGrid.Columns(3).Fixed = FixedStyle.Left


            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub TableView_CellValueChanging_1(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        Try
            ' The chooser caption defaults to the Header, which Loadgrid set to the column name,
            ' so this is the column name sent as @GroupName.
            Dim sGroupName As String = e.Column.ActualColumnChooserHeaderCaption
            Dim value As Object = e.Value
            ' A VB array bound of 2 gives three slots, one for each statement parameter.
            Dim params(2) As Data.OleDb.OleDbParameter
            ' The row is taken from the focused row, not from the event arguments.
            params(0) = New Data.OleDb.OleDbParameter("@ReportID", PermissionGrid.GetFocusedRowCellValue("RID"))
            params(1) = New Data.OleDb.OleDbParameter("@GroupName", sGroupName)
            params(2) = New Data.OleDb.OleDbParameter("@value", value)
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetReportPermission"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the window, which raises Closing and runs Window_Closing.
    ''' </summary>
    Private Sub MaintainSetModulePermission_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub


    Private Sub gvUnTickAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvUnTickAll.ItemClick
        Try
            BusyOrNot.SetBusy()
            If PermissionGrid.VisibleRowCount > 0 Then
                ' Column 0 is hidden, so visible index 0 is column 1 and index 1 is column 2; any
                ' index above 1 excludes those read-only columns. Column 3 is still an editable
                ' checkbox column.
                If PermissionGrid.CurrentColumn.VisibleIndex > 1 Then
                    ' Only visible rows are changed, so filtered-out rows keep their values. Each
                    ' row gets its own statement, and an exception stops the loop, leaving earlier
                    ' rows already written.
                    For i As Integer = 0 To PermissionGrid.VisibleRowCount - 1
                        PermissionGrid.SetCellValue(i, PermissionGrid.CurrentColumn.FieldName.ToString(), False)
                        Dim params(2) As Data.OleDb.OleDbParameter
                        params(0) = New Data.OleDb.OleDbParameter("@ReportID", PermissionGrid.GetCellValue(i, "RID"))
                        params(1) = New Data.OleDb.OleDbParameter("@GroupName", PermissionGrid.CurrentColumn.FieldName.ToString())
                        params(2) = New Data.OleDb.OleDbParameter("@value", 0)
                        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetReportPermission"), params, True)
                    Next
                    ' Clearing the focus lets the next click edit any cell directly.
                    PermissionGrid.View.FocusedRowHandle = -1 ' Remove handle on grid so each cell can be click an change at the same time.
                    PermissionGrid.RefreshData() ' Refresh data to take a look if it has been change or not.
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvTickAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvTickAll.ItemClick
        Try
            BusyOrNot.SetBusy()
            If PermissionGrid.VisibleRowCount > 0 Then
                If PermissionGrid.CurrentColumn.VisibleIndex > 1 Then
                    ' Each visible row is set to True in the grid, and 1 is written to the
                    ' database, one statement per row.
                    For i As Integer = 0 To PermissionGrid.VisibleRowCount - 1
                        PermissionGrid.SetCellValue(i, PermissionGrid.CurrentColumn.FieldName.ToString(), True)
                        Dim params(2) As Data.OleDb.OleDbParameter
                        params(0) = New Data.OleDb.OleDbParameter("@ReportID", PermissionGrid.GetCellValue(i, "RID"))
                        params(1) = New Data.OleDb.OleDbParameter("@GroupName", PermissionGrid.CurrentColumn.FieldName.ToString())
                        params(2) = New Data.OleDb.OleDbParameter("@value", 1)
                        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetReportPermission"), params, True)
                    Next
                    PermissionGrid.View.FocusedRowHandle = -1 ' Remove handle on grid so each cell can be click an change at the same time.
                    PermissionGrid.RefreshData() ' Refresh data to take a look if it has been change or not.

                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
