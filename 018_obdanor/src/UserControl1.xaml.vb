Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' The Report Details page: every report with its file, type, notes and synopsis, as
''' Load_reports_name gives them for report id 0, with the given report focused. Edit, or a
''' double-click, opens the report's definition (parameter_add) in the main window's page.
''' </summary>
Partial Public Class UserControl1
    Dim err As New ErrorLog
    Private mnReportID As Integer

    Public Sub New(ByVal nReportID As Integer)
        InitializeComponent()
        mnReportID = nReportID
    End Sub

    Private Sub UserControl1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Dim param() As OleDbParameter = {New OleDbParameter("@id", 0),
                                             New OleDbParameter("@report_type", "'S','B','U','P'"),
                                             New OleDbParameter("@UserCode", GetUserCode),
                                             New OleDbParameter("@Supervisor", "No")}
            Dim dt As DataTable
            Using obj As New KHData
                dt = obj.FillDataTableWithoutTransaction("Load_reports_name", param)
            End Using
            grid_reports.ItemsSource = dt
            ' Column 0 is the report id, as report_tree's rid.
            For i As Integer = 0 To dt.Rows.Count - 1
                If Convert.ToString(dt.Rows(i)(0)) = mnReportID.ToString Then
                    table_reports.FocusedRowHandle = i
                    Exit For
                End If
            Next
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    Private Sub btn_edit_Click(sender As Object, e As RoutedEventArgs) Handles btn_edit.Click
        Try
            Dim oRow As DataRowView = TryCast(grid_reports.GetFocusedRow(), DataRowView)
            If oRow Is Nothing Then Exit Sub
            Dim param_view As New parameter_add(Convert.ToInt32(oRow(0)))
            omain.dock_page.Children.Clear()
            omain.dock_page.Children.Add(param_view)
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    Private Sub grid_reports_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grid_reports.MouseDoubleClick
        btn_edit_Click(sender, e)
    End Sub
End Class
