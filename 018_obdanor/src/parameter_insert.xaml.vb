' Collects the settings for one report parameter and appends them as a row to the grid of the
' parameter_add control hosted in kh_report.omain.dock_page. The combo lists are filled when the
' control loads. OK validates the prompt, name and type, then builds or extends the grid's
' DataTable, resets the inputs with clear() and closes parameter_add's popup. Cancel only closes
' that popup. The two combo handlers keep the dependent controls in step, and every caught
' exception except those in the popup handlers goes to the shared ErrorLog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.XtraEditors
Imports DevExpress.Xpf.Grid
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Editors

Public Class parameter_insert
    Inherits System.Windows.Controls.UserControl
    Implements IDisposable
    ''' <summary>
    ''' Turns the hex colour string into a brush, used to return fields that passed validation to a
    ''' neutral border.
    ''' </summary>
    Dim bc As New System.Windows.Media.BrushConverter()
    ''' <summary>
    ''' Shared by the catch blocks of the handlers, so a failure is logged instead of escaping the
    ''' event.
    ''' </summary>
    Dim err As New ErrorLog

    ''' <summary>
    ''' Closes the popup of the first parameter_add found among the dock page's children, and only
    ''' while that control is visible. The fields are not cleared, so reopening the popup shows the
    ''' earlier input.
    ''' </summary>
    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_cancel.Click
        Try
            Dim parameter As parameter_add = Nothing
            Dim qry As Object = Nothing
            ' The loop scans every child, but only the first parameter_add is kept, because later
            ' matches are ignored once parameter is set.
            For Each qry In kh_report.omain.dock_page.Children
                If parameter Is Nothing Then
                    parameter = TryCast(qry, parameter_add)
                End If
            Next
            If parameter Is Nothing Then
                Exit Sub
            End If
            If parameter.Visibility = Windows.Visibility.Visible Then
                parameter.pp.IsOpen = False
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the input, then writes one new row into parameter_add's grid table. On a
    ''' validation failure it returns early and the popup stays open.
    ''' </summary>
    Private Sub btn_ok_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_ok.Click
        Try
            ' The checks run in a fixed order: prompt, name, type. Only the first failure is
            ' reported. Its border turns red and gets focus, and the other two borders are reset.
            ' Whitespace-only text counts as blank. Example: prompt filled and name blank gives
            ' the name message, with the prompt and type borders reset.
            If txt_user_prompt.Text.Trim = "" Then
                alert_label.Content = " *Please add User Prompt"
                txt_user_prompt.BorderBrush = Brushes.Red
                txt_user_prompt.Focus()
                txt_param_name.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                com_param_type.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Exit Sub
            End If
            If txt_param_name.Text.Trim = "" Then
                alert_label.Content = " *Please add Parameter Name"
                txt_param_name.BorderBrush = Brushes.Red
                txt_param_name.Focus()
                txt_user_prompt.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                com_param_type.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Exit Sub
            End If
            ' EditValue is Nothing when no type is chosen, which is also the state clear() leaves
            ' behind by setting SelectedIndex to -1.
            If com_param_type.EditValue Is Nothing Then
                alert_label.Content = " *Please choose Parameter Type"
                com_param_type.BorderBrush = Brushes.Red
                com_param_type.Focus()
                txt_param_name.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                txt_user_prompt.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Exit Sub
            End If
            Dim parameter As parameter_add = Nothing
            Dim qry As Object = Nothing
            For Each qry In kh_report.omain.dock_page.Children
                If parameter Is Nothing Then
                    parameter = TryCast(qry, parameter_add)
                End If
            Next
            If parameter Is Nothing Then
                Exit Sub
            End If
            ' Makes the grid's host visible so the row added below can be seen.
            If Not parameter.Visibility = Windows.Visibility.Visible Then
                parameter.Visibility = Windows.Visibility.Visible
            End If
            ' A grid with no table rows gets a fresh one-row table, replacing whatever
            ' ItemsSource held before.
            If TryCast(parameter.grid_param.ItemsSource, System.Data.DataTable) Is Nothing OrElse CType(parameter.grid_param.ItemsSource, System.Data.DataTable).Rows.Count = 0 Then
                ' Columns added by name only are string-typed, so SeqNo 1 and Param ID 0 are
                ' stored as text.
                Dim dt As New System.Data.DataTable
                dt.Columns.Add("SeqNo")
                dt.Columns.Add("User Prompt")
                dt.Columns.Add("Name")
                dt.Columns.Add("Value")
                dt.Columns.Add("Format")
                dt.Columns.Add("Type")
                dt.Columns.Add("Length")
                dt.Columns.Add("Default Value")
                dt.Columns.Add("Required Field")
                dt.Columns.Add("Allow User")
                dt.Columns.Add("Control Type")
                dt.Columns.Add("In File")
                dt.Columns.Add("List Option")
                dt.Columns.Add("Param ID")
                dt.Rows.Add()
                dt.Rows(0)("SeqNo") = 1
                dt.Rows(0)("User Prompt") = txt_user_prompt.Text
                dt.Rows(0)("Name") = txt_param_name.Text
                dt.Rows(0)("Value") = txt_param_value.Text
                dt.Rows(0)("Format") = txt_param_format.Text
                dt.Rows(0)("Type") = com_param_type.SelectedItem
                ' The spin value is stored as text. After clear() it reads 0, so an untouched
                ' spinner gives "0".
                dt.Rows(0)("Length") = Convert.ToString(spin_param_length.Value)
                dt.Rows(0)("Default Value") = txt_default_value.Text
                ' IsChecked is a nullable Boolean. An indeterminate (Nothing) state is treated as
                ' false and stored as "No".
                If chk_required.IsChecked Then
                    dt.Rows(0)("Required Field") = "Yes"
                Else
                    dt.Rows(0)("Required Field") = "No"
                End If
                If chk_user_allow.IsChecked Then
                    dt.Rows(0)("Allow User") = "Yes"
                Else
                    dt.Rows(0)("Allow User") = "No"
                End If

                dt.Rows(0)("Control Type") = com_control_type.SelectedItem
                dt.Rows(0)("In File") = com_in_file.SelectedItem
                dt.Rows(0)("List Option") = txt_list_option.Text
                ' Rows added from this control always carry Param ID 0.
                dt.Rows(0)("Param ID") = 0
                parameter.grid_param.ItemsSource = dt
            Else
                Dim dt As New System.Data.DataTable
                dt.Columns.Add("SeqNo")
                dt.Columns.Add("User Prompt")
                dt.Columns.Add("Name")
                dt.Columns.Add("Value")
                dt.Columns.Add("Format")
                dt.Columns.Add("Type")
                dt.Columns.Add("Length")
                dt.Columns.Add("Default Value")
                dt.Columns.Add("Required Field")
                dt.Columns.Add("Allow User")
                dt.Columns.Add("Control Type")
                dt.Columns.Add("In File")
                dt.Columns.Add("List Option")
                dt.Columns.Add("Param ID")
                ' Rows go into the grid's own table object, so the grid picks them up without
                ' ItemsSource being reassigned. That table must already contain every column name
                ' written below.
                dt = parameter.grid_param.ItemsSource
                ' Dropping any primary key lets Rows.Add() append a blank row. A key column left
                ' null would otherwise make the add throw before the values are filled in.
                dt.PrimaryKey = Nothing

                Dim matchVal As Integer = 0
                ' The new row's index is taken from the table's row count, whatever the grid
                ' shows. Example: 3 rows, so the new row is at index 3.

                ' Commits pending changes and removes rows marked as deleted, so the row indexes
                ' line up with the count read below.
                dt.AcceptChanges()
                matchVal = dt.Rows.Count
                ' Appends an empty row at index matchVal, which the lines below fill column by
                ' column.
                dt.Rows.Add()

                ' Numbering continues from the table's row count. Example: 3 existing rows, so
                ' the new row gets SeqNo 4.
                dt.Rows(matchVal)("SeqNo") = matchVal + 1
                dt.Rows(matchVal)("User Prompt") = txt_user_prompt.Text
                dt.Rows(matchVal)("Name") = txt_param_name.Text
                dt.Rows(matchVal)("Value") = txt_param_value.Text
                dt.Rows(matchVal)("Format") = txt_param_format.Text
                dt.Rows(matchVal)("Type") = com_param_type.SelectedItem
                dt.Rows(matchVal)("Length") = Convert.ToString(spin_param_length.Value)
                dt.Rows(matchVal)("Default Value") = txt_default_value.Text
                If chk_required.IsChecked Then
                    dt.Rows(matchVal)("Required Field") = "Yes"

                Else
                    dt.Rows(matchVal)("Required Field") = "No"
                End If
                If chk_user_allow.IsChecked Then
                    dt.Rows(matchVal)("Allow User") = "Yes"
                Else
                    dt.Rows(matchVal)("Allow User") = "No"
                End If
                dt.Rows(matchVal)("Control Type") = com_control_type.SelectedItem
                dt.Rows(matchVal)("In File") = com_in_file.SelectedItem
                dt.Rows(matchVal)("List Option") = txt_list_option.Text
                dt.Rows(matchVal)("Param ID") = 0
            End If
            ' Inputs are reset only after a successful add, so the next opening starts blank.
            clear()
            parameter.pp.IsOpen = False
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The combo lists are filled on each Loaded event by load_combo.
    ''' </summary>
    Private Sub parameter_insert_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            load_combo()
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the three combo boxes with fixed entries. com_in_file starts with an empty entry,
    ''' which gives a "no file" choice and is what the control-type handler selects.
    ''' </summary>
    Private Sub load_combo()
        Try

            com_param_type.Items.Add("Text")
            com_param_type.Items.Add("Date")
            com_param_type.Items.Add("Number")
            com_control_type.Items.Add("Entry")
            com_control_type.Items.Add("List")
            com_control_type.Items.Add("Check Box")
            com_in_file.Items.Add("")
            com_in_file.Items.Add("Contacts")
            com_in_file.Items.Add("Matters")
            com_in_file.Items.Add("Handlers")
            com_in_file.Items.Add("Team")
            com_in_file.Items.Add("Partner")
            com_in_file.Items.Add("Departments")
            com_in_file.Items.Add("WorkTypes")
            com_in_file.Items.Add("Fee Earners")
            com_in_file.Items.Add("Client Groups")
            com_in_file.Items.Add("Client Bank")
            com_in_file.Items.Add("Action")
            com_in_file.Items.Add("Task")
            com_in_file.Items.Add("UndertakingStatus")
            com_in_file.Items.Add("CaseAssociates")
            com_in_file.Items.Add("Item Types")
            com_in_file.Items.Add("Nominal")
            com_in_file.Items.Add("Client Category Type")
            com_in_file.Items.Add("Suppliers")
            com_in_file.Items.Add("Branches")
            com_in_file.Items.Add("Fee Types")
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Empties every input. A SelectedIndex of -1 leaves no item chosen, so the next OK fails the
    ''' type check until a type is picked again.
    ''' </summary>
    Private Sub clear()
        Try
            txt_default_value.Text = ""
            txt_list_option.Text = ""
            txt_param_format.Text = ""
            txt_param_name.Text = ""
            txt_user_prompt.Text = ""
            txt_param_value.Text = ""
            com_control_type.SelectedIndex = -1
            com_in_file.SelectedIndex = -1
            com_param_type.SelectedIndex = -1
            spin_param_length.Value = 0
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Set once Dispose has run, so repeated calls do nothing further.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' No resources are released here. The method only records that disposal happened.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Any change of control type, including the reset to -1 in clear(), selects the empty "In
    ''' File" entry, so a file choice has to be made after the control type.
    ''' </summary>
    Private Sub com_control_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles com_control_type.SelectedIndexChanged
        com_in_file.SelectedItem = ""
    End Sub

    ''' <summary>
    ''' Closes the info popup. Exceptions are swallowed here rather than logged.
    ''' </summary>
    Private Sub btn_PopupClose_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            popup_info.IsOpen = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the info button only for Number or Date. When the selection is cleared, EditValue is
    ''' Nothing, both comparisons are false and the button collapses.
    ''' </summary>
    Private Sub com_param_type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles com_param_type.SelectedIndexChanged
        Try
            If com_param_type.EditValue = "Number" Or com_param_type.EditValue = "Date" Then
                Btn_info.Visibility = Windows.Visibility.Visible
            Else
                Btn_info.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the info popup that btn_PopupClose_Click_1 closes. Exceptions are swallowed here too.
    ''' </summary>
    Private Sub Btn_info_MouseUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            popup_info.IsOpen = True
        Catch ex As Exception

        End Try
    End Sub
End Class
