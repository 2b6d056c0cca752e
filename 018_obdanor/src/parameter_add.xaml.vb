' Lets a user create or edit a Crystal Reports entry: its name, file, type code, notes, synopsis,
' group memberships and prompt parameters. The control receives a report id, where 0 or 9999 marks
' a new report. On Loaded it fills the type list and the group list, then loads the stored details
' and parameter rows through load_grid. Parameters are read from a chosen .rpt file by
' btn_upload_Click or btn_refresh_Click_1 and appended to the DataTable bound to grid_param, while
' a popup hosts the insert, change and group editors. btn_ok_Click validates the form, writes the
' report, its groups and every visible parameter row, then returns to UserControl1 through
' btn_cancel_Click.
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Data
Imports System.Data.OleDb
Imports EvlavelData.KHData
Imports EvlavelData
Imports KHDocManager
Imports DevExpress.Xpf.Grid
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpf.Editors.Settings
Imports CrystalDecisions.Shared

Public Class parameter_add
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable

    ''' <summary>
    ''' Shared scratch array for stored procedure arguments. Each method rebuilds it right before
    ''' its call, so a value set by one call never carries into the next.
    ''' </summary>
    Dim param() As OleDbParameter
    ''' <summary>
    ''' Data access object that every stored procedure call in this control goes through; it also
    ''' supplies EvlavelExePath for the default report folder.
    ''' </summary>
    Dim obj As New EvlavelData.KHData
    ''' <summary>
    ''' Receives every exception caught in this control, except those in btn_cancel_Click and the
    ''' two settings lookups, which discard theirs.
    ''' </summary>
    Dim err As New ErrorLog
    ''' <summary>
    ''' The report name as loaded by load_grid. btn_ok_Click and txt_name_LostKeyboardFocus compare
    ''' the textbox against it, so the duplicate-name check runs only when an existing report is
    ''' renamed.
    ''' </summary>
    Private _txtname As String = ""


    ''' <summary>
    ''' The id is kept as text in txt_reportid, which later code reads as the report's identity. A
    ''' value of 0 is turned into 9999 by load_grid once the control loads.
    ''' </summary>
    Public Sub New(id As Integer)

        Me.InitializeComponent()

        Me.txt_reportid.Text = id.ToString

        ' Tooltips are set here rather than in UserControl_Loaded, so they exist before the first
        ' load.
        Call load_tooltip()
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The type items must be added before SelectedIndex is set. Index 2, User Report, is only
        ' the default for a new report, and load_grid overrides it when a stored row exists.
        Call load_report_type()
        Me.combo_ReportType.SelectedIndex = 2
        ' Called with FromGroup left False, so only the group list is filled here; load_grid then
        ' writes the report's own groups into combo_group.Text.
        Call load_group()
        Call load_grid()
    End Sub

    Private Sub load_grid()
        Try

            ' Id 0 becomes 9999, the marker btn_ok_Click, btn_cancel_Click and
            ' txt_name_LostKeyboardFocus use to treat the report as new. The lookups below then
            ' run with 9999.
            If Me.txt_reportid.Text = "0" Then
                Me.txt_reportid.Text = "9999"
            End If
            ' The four allowed type codes are passed as one string value, quotes and commas
            ' included, not as four parameters.
            param = New OleDbParameter() {
                    New OleDbParameter("@id", Me.txt_reportid.Text),
                    New OleDbParameter("@report_type", "'S','B','U','P'"),
                    New OleDbParameter("@UserCode", ReportModule.GetUserCode),
                    New OleDbParameter("@Supervisor", "No")
                    }

            Dim tbl_load As New DataTable

            tbl_load = obj.FillDataTableWithoutTransaction("Load_reports_name", param)
            ' Columns 1, 2 and 3 are read by position as name, file name and type code, while
            ' Notes and Synopsis are read by name. With no row, the defaults from
            ' UserControl_Loaded stay.
            If tbl_load.Rows.Count <> 0 Then

                Me.txt_name.Text = tbl_load.Rows(0).Item(1).ToString
                _txtname = tbl_load.Rows(0).Item(1).ToString
                Me.txt_filename.Text = tbl_load.Rows(0).Item(2).ToString
                ' The type code is trimmed before matching because it may come back padded. A code
                ' other than S, B, U or P leaves the earlier selection in place.
                Select Case tbl_load.Rows(0).Item(3).ToString.Trim
                    Case "S"
                        Me.combo_ReportType.SelectedIndex = 0
                    Case "B"
                        Me.combo_ReportType.SelectedIndex = 1
                    Case "U"
                        Me.combo_ReportType.SelectedIndex = 2
                    Case "P"
                        Me.combo_ReportType.SelectedIndex = 3

                End Select

                Me.txtNotes.Text = Convert.ToString(tbl_load.Rows(0)("Notes"))
                Me.txtSynopsis.Text = Convert.ToString(tbl_load.Rows(0)("Synopsis"))
                tbl_load.Clear()
            End If

            Dim ds As New DataSet

            param = New OleDbParameter() {
                    New OleDbParameter("@id", Me.txt_reportid.Text)
                    }

            ds = obj.FillDataSetWithoutTransaction("load_report_group", param, True)

            ' Group names are joined with ";" and the trailing separator is removed. For example,
            ' rows Sales and Ops give "Sales;Ops;", which becomes "Sales;Ops". btn_ok_Click later
            ' splits that text on ";".
            If ds.Tables(0).Rows.Count <> 0 Then
                Dim _str As String = ""
                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    _str = _str + Convert.ToString(ds.Tables(0).Rows(i).Item(0)) & ";"

                Next
                Me.combo_group.Text = _str.Remove(_str.Length - 1)
            End If
            tbl_load.Clear()
            Dim tbl As New DataTable

            param = New OleDbParameter() {
                    New OleDbParameter("@id", Me.txt_reportid.Text)
                    }

            tbl = obj.FillDataTableWithoutTransaction("load_parameters", param)

            ' Read-only is cleared on every column so the grid and btn_delete_Click's SetCellValue
            ' on SeqNo can write into the loaded table; a read-only column would reject those
            ' writes.
            For j As Integer = 0 To tbl.Columns.Count - 1
                tbl.Columns(j).ReadOnly = False
            Next

            ' ItemsSource is cleared before the table is bound, so the grid re-reads its columns
            ' on each load.
            Me.grid_param.ItemsSource = Nothing
            Me.grid_param.ItemsSource = tbl

            ' Hides the first column. In the tables built by btn_upload_Click and
            ' btn_refresh_Click_1 that column is Param ID, which btn_ok_Click still reads through
            ' GetCellValue.
            Me.grid_param.Columns(0).Visible = False
        Catch ex As Exception
            Call err.LogError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the combo_group item list from Load_group_name, called with id 0. With FromGroup
    ''' True it also re-applies this report's assigned groups to combo_group.Text, in the same
    ''' ";"-joined form load_grid uses.
    ''' </summary>
    Public Sub load_group(Optional ByVal FromGroup As Boolean = False)

        Try
            Dim ds As New DataSet
            ' The item source is detached before the new table is bound, so the list shows the
            ' fresh query result.
            Me.combo_group.ItemsSource = Nothing
            param = New OleDbParameter() {
                                        New OleDbParameter("@id", SqlDbType.Decimal)
                                        }
            param(0).Value = 0
            ds = obj.FillDataSetWithoutTransaction("Load_group_name", param, True)

            Me.combo_group.ItemsSource = ds.Tables(0)

            If FromGroup = True Then
                Dim ds1 As New DataSet

                param = New OleDbParameter() {
                    New OleDbParameter("@id", Me.txt_reportid.Text)
                    }

                ds1 = obj.FillDataSetWithoutTransaction("load_report_group", param, True)
                ' Only this path guards against a Nothing DataSet; the groups are written only
                ' when at least one row comes back.
                If (ds1 Is Nothing = False) Then
                    If ds1.Tables(0).Rows.Count <> 0 Then
                        Dim _str As String = ""

                        For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                            _str = _str + Convert.ToString(ds1.Tables(0).Rows(i).Item(0)) + ";"

                        Next
                        Me.combo_group.Text = _str.Remove(_str.Length - 1)
                    End If
                End If

            End If


        Catch ex As Exception
            Call err.LogError(ex)

        End Try
    End Sub


    ''' <summary>
    ''' The four items follow the order of the type codes used elsewhere: index 0 is S, 1 is B, 2 is
    ''' U and 3 is P. load_grid and btn_ok_Click depend on this order and on these exact texts.
    ''' </summary>
    Private Sub load_report_type()
        Try
            combo_ReportType.Items.Add("System Report")
            combo_ReportType.Items.Add("Billing Report")
            combo_ReportType.Items.Add("User Report")
            combo_ReportType.Items.Add("Partner Report")
        Catch ex As Exception
            Call err.LogError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the popup. A click while it is open closes it; otherwise the popup is filled with a
    ''' new parameter_change editor. Nothing happens when the grid shows no rows.
    ''' </summary>
    Private Sub btn_Change_Click(sender As Object, e As RoutedEventArgs) Handles btn_Change.Click
        If Not Me.grid_param.VisibleRowCount = 0 Then
            If Me.pp.IsOpen = True Then
                Me.pp.IsOpen = False
            Else

                ' The panel is cleared first so the popup only ever holds one editor control.
                Me.Insert_panel.Children.Clear()

                Dim uc As New parameter_change
                Me.Insert_panel.Children.Add(uc)

                Me.pp.IsOpen = True

            End If
        End If

    End Sub
    ''' <summary>
    ''' Validates the form and saves it. Name, file and group are checked in that order, and the
    ''' first failure shows a message, focuses the field and stops. The report row is then written,
    ''' its group links follow, then one report_parameter_insert call for each visible grid row. The
    ''' method ends by leaving the page through btn_cancel_Click.
    ''' </summary>
    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        Try
            If Me.txt_name.Text.Trim = "" Then
                MsgBox("Please enter the Name")
                Me.txt_name.Focus()
                Exit Sub
            End If

            If Me.txt_filename.Text.Trim = "" Then
                MsgBox("Please select the report")
                Me.btn_upload.Focus()
                Exit Sub
            End If


            ' The placeholder text "Please select group" counts as no selection, just as blank
            ' text does.
            If (Me.combo_group.DisplayText.Trim = "Please select group") Or (Me.combo_group.DisplayText.Trim = "") Then
                MsgBox("Please Choose the Group")
                Me.combo_group.Focus()
                Exit Sub
            End If
            ' The name clash check is skipped for new reports (9999). For existing reports it runs
            ' only when the name differs from _txtname, so saving an unchanged name never trips
            ' it.
            If Me.txt_reportid.Text <> "9999" Then

                'cross check name from edit to new
                If _txtname <> Me.txt_name.Text Then
                    If Me.txt_name.Text.Length > 0 Then
                        param = New OleDbParameter() {
                    New OleDbParameter("@reportname", SqlDbType.VarChar)
                 }
                        param(0).Value = Me.txt_name.Text
                        Dim tn As Object = obj.ExecuteScalar("SpCheckReportName", param, True)
                        ' The scalar result is compared as text; only the string "True" blocks the
                        ' save.
                        If tn.ToString = "True" Then

                            MsgBox("Name Already Exists")
                            Exit Sub
                        End If
                    End If
                End If
            End If

            'end here
            Dim Report_Type As String = ""
            ' Maps the display text back to its one-letter code. Any other text leaves Report_Type
            ' empty, and that empty code is still sent.
            Select Case Me.combo_ReportType.Text
                Case "System Report"
                    Report_Type = "S"
                Case "Billing Report"
                    Report_Type = "B"
                Case "User Report"
                    Report_Type = "U"
                Case "Partner Report"
                    Report_Type = "P"


            End Select

            Dim _reportid As String = "" ' for group
            ' Id 0 also falls through to the new-report branch, although load_grid normally has
            ' already changed 0 into 9999.
            If Me.txt_reportid.Text <> "9999" And Me.txt_reportid.Text <> "0" Then
                param = New OleDbParameter() {
                    New OleDbParameter("@name", SqlDbType.VarChar),
                    New OleDbParameter("@filename", SqlDbType.VarChar),
                    New OleDbParameter("@id", SqlDbType.Decimal),
                    New OleDbParameter("@report_type", SqlDbType.Char),
                    New OleDbParameter("@notes", SqlDbType.VarChar),
                    New OleDbParameter("@Synopsis", SqlDbType.VarChar)
                            }

                param(0).Value = Me.txt_name.Text
                param(1).Value = Me.txt_filename.Text
                param(2).Value = Me.txt_reportid.Text
                param(3).Value = Report_Type
                param(4).Value = Me.txtNotes.Text
                param(5).Value = Me.txtSynopsis.Text

                ' In the edit branch the scalar result is not used, and the existing id stays the
                ' report id for the group and parameter writes.
                Dim tn As Object = obj.ExecuteScalar("report_filename_insert", param, True)
                _reportid = Me.txt_reportid.Text


                param = New OleDbParameter() {
                                        New OleDbParameter("@reportid", SqlDbType.Decimal),
                                         New OleDbParameter("@groupname", SqlDbType.VarChar),
                                         New OleDbParameter("@function", SqlDbType.VarChar)
                                          }
                ' All group links are removed with function "delete_all" and group name "0" before
                ' the current selection is re-inserted. The stored set then matches
                ' combo_group.Text exactly rather than adding to it.
                param(0).Value = Convert.ToDecimal(_reportid)
                param(1).Value = "0"
                param(2).Value = "delete_all"
                obj.ExecuteNonQuery("create_report_group", param, True)
                Dim mys_group(-1) As String

                mys_group = Split(Me.combo_group.Text, ";")
                For g As Integer = 0 To mys_group.Length - 1

                    ' Empty pieces from the ";" split, such as those from a trailing or doubled
                    ' separator, are skipped.
                    If Not mys_group(g) = "" Then

                        param = New OleDbParameter() {
                                          New OleDbParameter("@reportid", SqlDbType.Decimal),
                                           New OleDbParameter("@groupname", SqlDbType.VarChar),
                                           New OleDbParameter("@function", SqlDbType.VarChar)
                                            }
                        param(0).Value = Convert.ToDecimal(_reportid)
                        param(1).Value = mys_group(g)
                        param(2).Value = "insert"
                        obj.ExecuteNonQuery("create_report_group", param, True)
                    End If
                Next
            Else
                param = New OleDbParameter() {
                    New OleDbParameter("@name", SqlDbType.VarChar),
                    New OleDbParameter("@filename", SqlDbType.VarChar),
                    New OleDbParameter("@id", SqlDbType.Decimal),
                    New OleDbParameter("@report_type", SqlDbType.Char),
                    New OleDbParameter("@notes", SqlDbType.VarChar),
                    New OleDbParameter("@Synopsis", SqlDbType.VarChar)
                            }

                param(0).Value = Me.txt_name.Text
                param(1).Value = Me.txt_filename.Text
                ' 9999 is sent as the id for a new report. The scalar this call returns is taken
                ' as the new report's id, and the groups and parameters below are attached to it.
                param(2).Value = 9999
                param(3).Value = Report_Type
                param(4).Value = Me.txtNotes.Text
                param(5).Value = Me.txtSynopsis.Text

                _reportid = obj.ExecuteScalar("report_filename_insert", param, True).ToString
                Dim mys_group(-1) As String

                mys_group = Split(Me.combo_group.Text, ";")
                For g As Integer = 0 To mys_group.Length - 1

                    If Not mys_group(g) = "" Then

                        param = New OleDbParameter() {
                                          New OleDbParameter("@reportid", SqlDbType.Decimal),
                                           New OleDbParameter("@groupname", SqlDbType.VarChar),
                                           New OleDbParameter("@function", SqlDbType.VarChar)
                                            }
                        param(0).Value = Convert.ToDecimal(_reportid)
                        param(1).Value = mys_group(g)
                        param(2).Value = "insert"
                        obj.ExecuteNonQuery("create_report_group", param, True)
                    End If
                Next
            End If


            ' Only rows visible in the grid are written. Each row is sent with its Param ID and
            ' SeqNo, and rows added from a report file carry Param ID 0.
            For i As Integer = 0 To Me.grid_param.VisibleRowCount - 1

                param = New OleDbParameter() {
                   New OleDbParameter("@userprompt", SqlDbType.VarChar),
                    New OleDbParameter("@parametername", SqlDbType.VarChar),
                     New OleDbParameter("@parametervalue", SqlDbType.VarChar),
                     New OleDbParameter("@parameterformat", SqlDbType.VarChar),
                     New OleDbParameter("@parametertype", SqlDbType.VarChar),
                       New OleDbParameter("@parameterlength", SqlDbType.Decimal),
                        New OleDbParameter("@defaultvalue", SqlDbType.VarChar),
                    New OleDbParameter("@requiredfield", SqlDbType.Char),
                     New OleDbParameter("@userrequest", SqlDbType.Char),
                    New OleDbParameter("@infile", SqlDbType.VarChar),
                      New OleDbParameter("@controltype", SqlDbType.VarChar),
                          New OleDbParameter("@listoption", SqlDbType.VarChar),
                    New OleDbParameter("@reportid", SqlDbType.Decimal),
                     New OleDbParameter("@paramid", SqlDbType.Decimal),
                      New OleDbParameter("@SeqNo", SqlDbType.Decimal)
                    }

                param(0).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "User Prompt"))
                param(1).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Name"))
                param(2).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Value"))
                param(3).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Format"))
                param(4).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Type"))
                ' Length is passed without conversion, unlike the text columns, which go through
                ' Convert.ToString.
                param(5).Value = Me.grid_param.GetCellValue(i, "Length")
                param(6).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Default Value"))
                param(7).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Required Field"))
                param(8).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Allow User"))
                param(9).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "In File"))
                param(10).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "Control Type"))
                param(11).Value = Convert.ToString(Me.grid_param.GetCellValue(i, "List Option"))
                ' _reportid was set by whichever branch ran above, so parameters of a new report
                ' attach to the id returned by report_filename_insert.
                param(12).Value = Convert.ToDecimal(_reportid)
                ' Param ID and SeqNo go through Convert.ToInt64, so these cells must hold numeric
                ' values or the save stops in the Catch after the earlier rows are written.
                param(13).Value = Convert.ToInt64(Me.grid_param.GetCellValue(i, "Param ID"))
                param(14).Value = Convert.ToInt64(Me.grid_param.GetCellValue(i, "SeqNo"))
                obj.ExecuteNonQuery("report_parameter_insert", param, True)


            Next
            ' Saving ends by navigating away with the same handler the Cancel button uses.
            Call btn_cancel_Click(sender, e)

        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the main window's dock_page content with a UserControl1 for this report. The grid's
    ''' source is detached first.
    ''' </summary>
    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Try
            Me.grid_param.ItemsSource = Nothing

            Dim owin As main_windows
            owin = kh_report.omain
            owin.dock_page.Children.Clear()
            ' An empty id is turned into "0" so the Convert.ToInt32 below does not fail on blank
            ' text.
            If Me.txt_reportid.Text = "" Then
                Me.txt_reportid.Text = "0"

            End If
            ' 9999 maps back to 0 for UserControl1. For example, "9999" opens UserControl1(0) and
            ' "42" opens UserControl1(42). IIf evaluates both branches, so the id text must always
            ' convert to an integer.
            Dim uc As New UserControl1(IIf(Me.txt_reportid.Text = "9999", 0, Convert.ToInt32(Me.txt_reportid.Text)))

            owin.dock_page.Children.Add(uc)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the focused parameter row after a Yes/No/Cancel prompt; No and Cancel both leave
    ''' everything unchanged.
    ''' </summary>
    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If Me.grid_param.VisibleRowCount = 0 Then
                Exit Sub
            End If

            Dim SaveValidationCheck As MessageBoxResult = MessageBox.Show("Are you sure you want to Delete the Highlighted Record?",
                                "Alert", System.Windows.MessageBoxButton.YesNoCancel)

            If SaveValidationCheck = Windows.MessageBoxResult.Cancel Then
                Exit Sub
            End If
            If SaveValidationCheck = Windows.MessageBoxResult.No Then

            ElseIf SaveValidationCheck = Windows.MessageBoxResult.Yes Then
                ' A row with no Param ID is removed from the grid only. A row with an id is first
                ' deleted in the database through delete_parameter, then removed from the grid.
                If Convert.ToString(Me.grid_param.GetFocusedRowCellValue("Param ID")) = "" Then
                    Me.TableView1.DeleteRow(Me.TableView1.FocusedRowHandle)
                Else
                    param = New OleDbParameter() {
                        New OleDbParameter("@paramid", SqlDbType.Decimal)
                                            }

                    param(0).Value = Me.grid_param.GetFocusedRowCellValue("Param ID")
                    obj.ExecuteNonQuery("delete_parameter", param, True)
                    Me.TableView1.DeleteRow(Me.TableView1.FocusedRowHandle)
                End If


                ' Rows from the focused handle onward are renumbered as their index plus one. For
                ' example, if the focus sits at index 1 after the delete, rows 1, 2 and 3 get
                ' SeqNo 2, 3 and 4, which closes the gap.
                For k As Integer = 0 To Me.grid_param.VisibleRowCount - 1
                    If k >= Me.TableView1.FocusedRowHandle Then
                        Me.grid_param.SetCellValue(k, "SeqNo", k + 1)
                    End If
                Next

            End If

        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks an .rpt file and records its name, then reads the report's prompt parameters into the
    ''' grid. The loading panel is switched off on each exit: rejected extension, normal end and
    ''' Catch.
    ''' </summary>
    Private Sub btn_upload_Click(sender As Object, e As RoutedEventArgs) Handles btn_upload.Click
        Try
            Me.grid_param.ShowLoadingPanel = True
            Dim open_dialog As New Microsoft.Win32.OpenFileDialog

            Dim filename As String = ""

            Dim tn1 As New DataTable
            If open_dialog.ShowDialog() Then

                filename = Path.GetExtension(open_dialog.FileName)

                ' The extension check ignores case, so ".rpt" and ".RPT" are both accepted.
                If UCase(filename) <> ".RPT" Then
                    Me.grid_param.ShowLoadingPanel = False
                    MsgBox("Please open appropriate file")
                    Exit Sub
                End If
                ' filename is reused here to hold the chosen file's folder, for comparison with
                ' the configured report folder.
                filename = Path.GetDirectoryName(open_dialog.FileName) 'only path

                Dim filepath As String = ""

                param = New OleDbParameter() {
                 New OleDbParameter("@paramid", "DefaultReportpath")
                 }

                ' If the settings lookup fails, for example because no row comes back, the error
                ' is swallowed and filepath stays "". The code then falls back to
                ' EvlavelExePath\ReportsCR.
                Try

                    filepath = obj.FillDataTableWithoutTransaction("Ky_NETReportGetSettings", param).Rows(0).Item("KeyValue")
                Catch ex As Exception

                End Try


                ' When the file sits directly in the configured folder, only the bare file name is
                ' stored, so btn_refresh_Click_1 can rebuild the full path from the setting. For
                ' example, D:\Reports\a.rpt with DefaultReportpath D:\Reports stores "a.rpt",
                ' while a file elsewhere stores its full path.
                If IIf(IsDBNull(filepath), "", filepath) <> "" Then
                    If UCase(filename) = UCase(filepath) Then
                        Me.txt_filename.Text = open_dialog.SafeFileName
                    Else
                        Me.txt_filename.Text = open_dialog.FileName
                    End If

                Else

                    If UCase(filename) = UCase(obj.EvlavelExePath & "\" & "ReportsCR") Then
                        Me.txt_filename.Text = open_dialog.SafeFileName
                    Else
                        Me.txt_filename.Text = open_dialog.FileName

                    End If

                End If


            End If

            ' This fresh 14-column table is used only for a new report. The existing-report branch
            ' replaces it with the grid's bound table.
            tn1 = New DataTable
            tn1.Columns.Add("Param ID")
            tn1.Columns.Add("SeqNo")
            tn1.Columns.Add("User Prompt")
            tn1.Columns.Add("Name")
            tn1.Columns.Add("Value")
            tn1.Columns.Add("Format")
            tn1.Columns.Add("Type")
            tn1.Columns.Add("Length")
            tn1.Columns.Add("Default Value")
            tn1.Columns.Add("Required Field")
            tn1.Columns.Add("Allow User")
            tn1.Columns.Add("Control Type")
            tn1.Columns.Add("In File")
            tn1.Columns.Add("List Option")

            ' For an existing report, parameters from the file are appended to the grid's current
            ' table without removing any rows. For a new report, the table is built from the file
            ' alone.
            If Me.txt_reportid.Text <> "9999" And Me.txt_reportid.Text <> "0" Then
                Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument

                report.Load(open_dialog.FileName)

                'add only new  default no value is same

                Dim cnt As Integer = 0

                ' The grid must be bound to a DataTable, as load_grid does; any other source makes
                ' the assignment fail into the Catch.
                tn1 = Me.grid_param.ItemsSource
                ' The primary key is dropped and pending changes are accepted before rows are
                ' appended, so Rows.Add() can add rows whose key cells are still empty.
                tn1.PrimaryKey = Nothing
                tn1.AcceptChanges()
                ' cnt is both the next SeqNo and, less one, the index of the row about to be
                ' added, taken from the table whatever the grid shows. With 3 rows, the first new
                ' row goes to index 3 with SeqNo 4.
                cnt = tn1.Rows.Count + 1

                For i As Integer = 0 To report.ParameterFields.Count - 1

                    Dim exists_flag As Boolean = False
                    For j As Integer = 0 To Me.grid_param.VisibleRowCount - 1
                        ' A report parameter counts as already present only when both the prompt
                        ' text and the name match a visible row. A parameter whose prompt changed
                        ' is therefore added as a new row.
                        If Me.grid_param.GetCellValue(j, "User Prompt") = report.ParameterFields(i).PromptText And Me.grid_param.GetCellValue(j, "Name") = report.ParameterFields(i).Name Then
                            exists_flag = True
                            Exit For
                        End If
                    Next
                    If exists_flag Then
                        Continue For
                    End If

                    tn1.Rows.Add()
                    tn1.Rows(cnt - 1).Item("Param ID") = 0
                    tn1.Rows(cnt - 1).Item("SeqNo") = cnt
                    tn1.Rows(cnt - 1).Item("User Prompt") = report.ParameterFields(i).PromptText
                    tn1.Rows(cnt - 1).Item("Name") = report.ParameterFields(i).Name 'value id
                    tn1.Rows(cnt - 1).Item("Value") = ""
                    tn1.Rows(cnt - 1).Item("Format") = ""
                    ' Only Date, String and Number parameters get a Type; any other kind leaves
                    ' the cell empty.
                    If report.ParameterFields(i).ParameterValueType = ParameterValueKind.DateParameter Then
                        tn1.Rows(cnt - 1).Item("Type") = "Date"
                    ElseIf report.ParameterFields(i).ParameterValueType = ParameterValueKind.StringParameter Then
                        tn1.Rows(cnt - 1).Item("Type") = "Text"
                    ElseIf report.ParameterFields(i).ParameterValueType = ParameterValueKind.NumberParameter Then
                        tn1.Rows(cnt - 1).Item("Type") = "Number"
                    End If

                    tn1.Rows(cnt - 1).Item("Length") = 0
                    tn1.Rows(cnt - 1).Item("Default Value") = ""
                    ' New rows start as optional entry fields that the user may not change, with
                    ' no default, length 0 and Param ID 0. btn_ok_Click sends these values as they
                    ' are.
                    tn1.Rows(cnt - 1).Item("Required Field") = "No"
                    tn1.Rows(cnt - 1).Item("Allow User") = "No"
                    tn1.Rows(cnt - 1).Item("Control Type") = "Entry"
                    tn1.Rows(cnt - 1).Item("In File") = ""
                    tn1.Rows(cnt - 1).Item("List Option") = ""
                    cnt = cnt + 1
                Next
                ' The report document is closed and disposed once its parameter list has been
                ' read.
                report.Close()
                report.Dispose()

            Else

                Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                report.Load(open_dialog.FileName)

                ' Row index i and SeqNo i + 1 line up because this table starts empty. For
                ' example, three report parameters give rows 0 to 2 with SeqNo 1 to 3.
                For i As Integer = 0 To report.ParameterFields.Count - 1

                    tn1.Rows.Add()
                    tn1.Rows(i).Item("Param ID") = 0
                    tn1.Rows(i).Item("SeqNo") = i + 1
                    tn1.Rows(i).Item("User Prompt") = report.ParameterFields(i).PromptText
                    tn1.Rows(i).Item("Name") = report.ParameterFields(i).Name 'value id
                    tn1.Rows(i).Item("Value") = ""
                    tn1.Rows(i).Item("Format") = ""
                    If report.ParameterFields(i).ParameterValueType = ParameterValueKind.DateParameter Then
                        tn1.Rows(i).Item("Type") = "Date"
                    ElseIf report.ParameterFields(i).ParameterValueType = ParameterValueKind.StringParameter Then
                        tn1.Rows(i).Item("Type") = "Text"
                    ElseIf report.ParameterFields(i).ParameterValueType = ParameterValueKind.NumberParameter Then
                        tn1.Rows(i).Item("Type") = "Number"

                    End If

                    tn1.Rows(i).Item("Length") = 0
                    tn1.Rows(i).Item("Default Value") = ""
                    tn1.Rows(i).Item("Required Field") = "No"
                    tn1.Rows(i).Item("Allow User") = "No"
                    tn1.Rows(i).Item("Control Type") = "Entry"
                    tn1.Rows(i).Item("In File") = ""
                    tn1.Rows(i).Item("List Option") = ""

                Next
                report.Close()
                report.Dispose()


            End If
            ' ItemsSource is set to Nothing and then to the table, so the grid re-reads rows even
            ' when tn1 is the same instance it was already bound to.
            Me.grid_param.ItemsSource = Nothing
            Me.grid_param.ItemsSource = tn1
            Me.grid_param.ShowLoadingPanel = False

        Catch ex As Exception
            Me.grid_param.ShowLoadingPanel = False
            Call err.LogError(ex)


        End Try
    End Sub

    ''' <summary>
    ''' Opens the parameter_insert editor in the popup, or closes the popup if it is open. Once 15
    ''' rows are visible, no further insert is offered.
    ''' </summary>
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            If Me.grid_param.VisibleRowCount >= 15 Then
                MsgBox("You attain the limit", MsgBoxStyle.Information)
                Exit Sub
            End If

            If Me.pp.IsOpen = True Then
                Me.pp.IsOpen = False
            Else

                Me.Insert_panel.Children.Clear()

                Dim uc As New parameter_insert
                Me.Insert_panel.Children.Add(uc)
                Me.pp.IsOpen = True

            End If

        Catch ex As Exception
            Call err.LogError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Opens the group_add editor in the popup. Unlike the insert and change buttons it does not
    ''' toggle, so a second click replaces the editor and keeps the popup open.
    ''' </summary>
    Private Sub btn_group_Click_1(sender As Object, e As RoutedEventArgs)
        Try

            Dim uc As New group_add
            Me.Insert_panel.Children.Clear()
            Me.Insert_panel.Children.Add(uc)
            Me.pp.IsOpen = True

        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Double-clicking the grid opens parameter_change in the popup. StaysOpen is set True so a
    ''' click outside does not close it, and nothing in this control sets it back.
    ''' </summary>
    Private Sub grid_param_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grid_param.MouseDoubleClick
        Try

            Me.Insert_panel.Children.Clear()
            Dim uc As New parameter_change
            Me.Insert_panel.Children.Add(uc)
            Me.pp.IsOpen = True
            Me.pp.StaysOpen = True
        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the report named in txt_filename and appends any parameters not yet in the grid. The
    ''' path is rebuilt by the same rule btn_upload_Click used to store the name.
    ''' </summary>
    Private Sub btn_refresh_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Me.grid_param.ShowLoadingPanel = True

            Dim _rdoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim r_path As String = ""
            ' For a bare name such as "a.rpt" this is empty, which marks the name as relative to
            ' the configured report folder.
            Dim subdir As String = Path.GetDirectoryName(Me.txt_filename.Text).ToString  'path
            Dim filepath1 As String = ""
            param = New OleDbParameter() {
                 New OleDbParameter("@paramid", "DefaultReportpath")
                 }

            Try

                filepath1 = obj.FillDataTableWithoutTransaction("Ky_NETReportGetSettings", param).Rows(0).Item("KeyValue")
            Catch ex As Exception

            End Try
            ' Mirrors the rule in btn_upload_Click. A bare file name is resolved against the
            ' DefaultReportpath setting, or else against EvlavelExePath\ReportsCR. A name with a
            ' directory is used as it is.
            If IIf(IsDBNull(filepath1), "", filepath1) <> "" Then
                If subdir = "" Then
                    r_path = filepath1 & "\" & Me.txt_filename.Text
                Else
                    r_path = Me.txt_filename.Text
                End If

            Else
                If subdir = "" Then
                    r_path = obj.EvlavelExePath & "\" & "ReportsCR" & "\" & Me.txt_filename.Text
                Else
                    r_path = Me.txt_filename.Text
                End If

            End If
            ' When the file is missing, only a message is shown and the grid keeps its rows.
            If File.Exists(r_path) Then
                _rdoc.Load(r_path)

                Dim exists_flag As String = "No"

                Dim tn1 As New DataTable
                tn1.Columns.Add("Param ID")
                tn1.Columns.Add("SeqNo")
                tn1.Columns.Add("User Prompt")
                tn1.Columns.Add("Name")
                tn1.Columns.Add("Value")
                tn1.Columns.Add("Format")
                tn1.Columns.Add("Type")
                tn1.Columns.Add("Length")
                tn1.Columns.Add("Default Value")
                tn1.Columns.Add("Required Field")
                tn1.Columns.Add("Allow User")
                tn1.Columns.Add("Control Type")
                tn1.Columns.Add("In File")
                tn1.Columns.Add("List Option")
                ' The table built just above is replaced by the grid's bound table, so refresh
                ' always appends to the existing rows.
                tn1 = Me.grid_param.ItemsSource
                tn1.PrimaryKey = Nothing
                tn1.AcceptChanges()


                Dim cnt As Integer = 0
                cnt = tn1.Rows.Count + 1

                For i As Integer = 0 To _rdoc.ParameterFields.Count - 1

                    For j As Integer = 0 To Me.grid_param.VisibleRowCount - 1
                        ' Matching uses the same prompt-and-name pair as btn_upload_Click.
                        If Me.grid_param.GetCellValue(j, "User Prompt") = _rdoc.ParameterFields(i).PromptText And Me.grid_param.GetCellValue(j, "Name") = _rdoc.ParameterFields(i).Name Then
                            exists_flag = "Yes"
                            Exit For
                        End If
                    Next

                    ' exists_flag is set back to "No" on the match path, so each report parameter
                    ' is tested from a clean state.
                    If exists_flag = "No" Then


                        tn1.Rows.Add()
                        tn1.Rows(cnt - 1).Item("Param ID") = 0
                        tn1.Rows(cnt - 1).Item("SeqNo") = cnt
                        tn1.Rows(cnt - 1).Item("User Prompt") = _rdoc.ParameterFields(i).PromptText
                        tn1.Rows(cnt - 1).Item("Name") = _rdoc.ParameterFields(i).Name 'value id
                        tn1.Rows(cnt - 1).Item("Value") = ""
                        tn1.Rows(cnt - 1).Item("Format") = ""
                        If _rdoc.ParameterFields(i).ParameterValueType = ParameterValueKind.DateParameter Then
                            tn1.Rows(cnt - 1).Item("Type") = "Date"
                        ElseIf _rdoc.ParameterFields(i).ParameterValueType = ParameterValueKind.StringParameter Then
                            tn1.Rows(cnt - 1).Item("Type") = "Text"
                        ElseIf _rdoc.ParameterFields(i).ParameterValueType = ParameterValueKind.NumberParameter Then
                            tn1.Rows(cnt - 1).Item("Type") = "Number"
                        End If
                        tn1.Rows(cnt - 1).Item("Length") = 0
                        tn1.Rows(cnt - 1).Item("Default Value") = ""
                        tn1.Rows(cnt - 1).Item("Required Field") = "No"
                        tn1.Rows(cnt - 1).Item("Allow User") = "No"
                        tn1.Rows(cnt - 1).Item("Control Type") = "Entry"
                        tn1.Rows(cnt - 1).Item("In File") = ""
                        tn1.Rows(cnt - 1).Item("List Option") = ""
                        cnt = cnt + 1
                    Else
                        exists_flag = "No"
                    End If



                Next
                Me.grid_param.ItemsSource = Nothing

                Me.grid_param.ItemsSource = tn1

            Else
                MsgBox("File doesn't exists in the path")
            End If
            ' The document is closed and disposed whether or not the file was found.
            _rdoc.Close()
            _rdoc.Dispose()
            Me.grid_param.ShowLoadingPanel = False

        Catch ex As Exception
            Me.grid_param.ShowLoadingPanel = False
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a DynamicParameter preview window using the current name, file and the grid's table,
    ''' passing 0 as the id. Name and file must both be filled.
    ''' </summary>
    Private Sub btn_test_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            If Me.txt_name.Text <> "" And Me.txt_filename.Text <> "" Then

                Dim dt As New DataTable
                dt = Me.grid_param.ItemsSource


                Dim win As New DynamicParameter(0, Me.txt_name.Text, Me.txt_filename.Text, dt, "", "", "", True)
                win.Show()
            Else
                If Me.txt_name.Text = "" Then
                    MsgBox("Please enter name")
                    Exit Sub
                End If

                If Me.txt_filename.Text = "" Then
                    MsgBox("please open the report")
                    Exit Sub
                End If

                If Me.grid_param.VisibleRowCount = 0 Then
                    MsgBox("please add the parameter")
                End If
            End If
        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets hover help for the buttons; called once from the constructor.
    ''' </summary>
    Private Sub load_tooltip()
        Try
            Me.btn_cancel.ToolTip = "Click here to return back to Report details page"
            Me.btn_Change.ToolTip = "Click here to edit the selected parameter"
            Me.btn_insert.ToolTip = "Click here to add new parameter"
            Me.btn_delete.ToolTip = "Click here to delete the selected parameter"
            Me.btn_upload.ToolTip = "Click here to open the Crystal Report"
            Me.btn_group.ToolTip = "Click here to Add/Change/Delete Groups"
            Me.btn_test.ToolTip = "Click here to perview the Report"
            Me.btn_ok.ToolTip = "Click here to Save the Report"
            Me.btn_refresh.ToolTip = "Click here to refresh the Opened Report"


        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Warns at once when an existing report is renamed to a name SpCheckReportName reports as
    ''' taken. It only warns; btn_ok_Click runs the same check again and blocks the save.
    ''' </summary>
    Private Sub txt_name_LostKeyboardFocus(sender As Object, e As Input.KeyboardFocusChangedEventArgs) Handles txt_name.LostKeyboardFocus
        Try

            ' New reports (9999) and unchanged names are skipped, as in btn_ok_Click.
            If Me.txt_reportid.Text = "9999" Then
                Exit Sub
            End If

            If _txtname = Me.txt_name.Text Then
                Exit Sub
            End If

            If Me.txt_name.Text.Length > 0 Then
                param = New OleDbParameter() {
            New OleDbParameter("@reportname", SqlDbType.VarChar)
                                             }
                param(0).Value = Me.txt_name.Text
                Dim tn As Object = obj.ExecuteScalar("SpCheckReportName", param, True)
                If tn.ToString = "True" Then

                    MsgBox("Name Already Exists")

                End If


            End If

        Catch ex As Exception
            Call err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set by Dispose(Boolean) so that repeated calls are recognised.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Marks the control as disposed. No resources are released here, on either the first call or
    ''' any later call.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Public dispose entry point: runs Dispose(True), then tells the garbage collector that no
    ''' finalizer call is needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
