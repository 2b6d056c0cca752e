' Edits one parameter row in the grid of a parameter_add page found among omain.dock_page's
' children. On load, the form is cleared, its three drop-down lists are refilled, and the focused
' grid row's cells are copied into the fields. OK validates the prompt, name and type, writes
' every field back into the focused row and closes the parameter_add popup; Cancel only closes it.
' The load handler and the control-type handler share the FirstLoad flag, so loading a row does
' not wipe its In File choice. Choosing a parameter type switches which hint label is shown.
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Public Class parameter_change
    Implements IDisposable

    ''' <summary>
    ''' Turns hex colour strings into brushes; used to put the grey border back on fields that
    ''' passed validation.
    ''' </summary>
    Private bc As New System.Windows.Media.BrushConverter()
    Private err As New ErrorLog
    ''' <summary>
    ''' True only while a row is being loaded, so the first control-type change that loading causes
    ''' leaves In File alone; both the load handler and the control-type handler set it back to
    ''' False.
    ''' </summary>
    Private FirstLoad As Boolean = False
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Clearing comes before the lists are filled and before FirstLoad is raised, so the
            ' form starts empty each time it loads.
            clear()
            load_combo()
            FirstLoad = True
            Dim button As parameter_add = Nothing
            Dim child As Object = Nothing
            ' Keeps the first parameter_add among the page's children and ignores later matches;
            ' with none present, nothing is loaded.
            For Each child In omain.dock_page.Children

                If button Is Nothing Then
                    button = TryCast(child, parameter_add)
                End If
            Next child
            If (button Is Nothing) Then
                Return
            End If
            If (button.Visibility = Visibility.Visible) Then
                ' DBNull cells become an empty string, so no box shows a database null.
                txt_user_prompt.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("User Prompt")), "", button.grid_param.GetFocusedRowCellValue("User Prompt"))
                txt_param_name.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Name")), "", button.grid_param.GetFocusedRowCellValue("Name"))
                txt_param_value.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Value")), "", button.grid_param.GetFocusedRowCellValue("Value"))
                txt_param_format.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Format")), "", button.grid_param.GetFocusedRowCellValue("Format"))
                com_param_type.SelectedItem = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Type")), "", button.grid_param.GetFocusedRowCellValue("Type"))
                ' A null length shows as 0, matching the reset value in clear().
                spin_param_length.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Length")), 0, button.grid_param.GetFocusedRowCellValue("Length"))
                txt_default_value.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Default Value")), "", button.grid_param.GetFocusedRowCellValue("Default Value"))
                ' The cell text is trimmed and must be exactly Yes; No, an empty DBNull cell or
                ' any other text leaves the box unticked.
                If (button.grid_param.GetFocusedRowCellValue("Required Field")).ToString().Trim() = "Yes" Then
                    ' Boxes are only ticked here. clear() unticks them first.
                    chk_required.IsChecked = True
                End If
                If (button.grid_param.GetFocusedRowCellValue("Allow User")).ToString().Trim() = "Yes" Then
                    chk_user_allow.IsChecked = True
                End If
                ' Setting this raises the control-type handler; because FirstLoad is still True,
                ' the handler keeps In File and then lowers the flag.
                com_control_type.SelectedItem = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("Control Type")), "", button.grid_param.GetFocusedRowCellValue("Control Type"))
                ' Lowered again in case the selection did not change and the handler never ran, so
                ' later user changes of control type do blank In File.
                FirstLoad = False
                ' In File is set only after the control type, so the control-type handler cannot
                ' blank it.
                com_in_file.SelectedItem = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("In File")), "", button.grid_param.GetFocusedRowCellValue("In File"))
                txt_list_option.Text = IIf(IsDBNull(button.grid_param.GetFocusedRowCellValue("List Option")), "", button.grid_param.GetFocusedRowCellValue("List Option"))
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        Try

            ' Checks run in a fixed order (prompt, name, type) and stop at the first failure, so
            ' one field is flagged per click: the failing one turns red and takes focus, and the
            ' other two go back to grey.
            If (txt_user_prompt.Text.Trim() = "") Then
                alert_label.Content = " *Please add User Prompt"
                txt_user_prompt.BorderBrush = Brushes.Red
                txt_user_prompt.Focus()
                txt_param_name.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                com_param_type.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Return
            End If
            If (txt_param_name.Text.Trim() = "") Then
                alert_label.Content = " *Please add Parameter Name"
                txt_param_name.BorderBrush = Brushes.Red
                txt_param_name.Focus()
                txt_user_prompt.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                com_param_type.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Return
            End If
            If (com_param_type.EditValue Is Nothing) Then
                alert_label.Content = " *Please choose Parameter Type"
                com_param_type.BorderBrush = Brushes.Red
                com_param_type.Focus()
                txt_param_name.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                txt_user_prompt.BorderBrush = bc.ConvertFrom("#FFB9B9B9")
                Return
            End If
            ' Same lookup as on load; values are written to whichever row is focused in that grid
            ' at the time of the click.
            Dim button As parameter_add = Nothing
            Dim child As Object = Nothing

            For Each child In omain.dock_page.Children

                If button Is Nothing Then
                    button = TryCast(child, parameter_add)
                End If
            Next child

            If (button Is Nothing) Then
                Return
            End If
            If (button.Visibility = Visibility.Visible) Then
                button.grid_param.SetFocusedRowCellValue("User Prompt", txt_user_prompt.Text)
                button.grid_param.SetFocusedRowCellValue("Name", txt_param_name.Text)
                button.grid_param.SetFocusedRowCellValue("Value", txt_param_value.Text)
                button.grid_param.SetFocusedRowCellValue("Format", txt_param_format.Text)
                button.grid_param.SetFocusedRowCellValue("Type", com_param_type.SelectedItem)
                ' The spin value is stored as text, e.g. 25 becomes "25".
                button.grid_param.SetFocusedRowCellValue("Length", Convert.ToString(spin_param_length.Value))
                button.grid_param.SetFocusedRowCellValue("Default Value", txt_default_value.Text)
                ' An unset check box counts as unticked, so the row always gets Yes or No.
                If chk_required.IsChecked Then
                    button.grid_param.SetFocusedRowCellValue("Required Field", "Yes")
                Else
                    button.grid_param.SetFocusedRowCellValue("Required Field", "No")
                End If
                If chk_user_allow.IsChecked Then
                    button.grid_param.SetFocusedRowCellValue("Allow User", "Yes")
                Else
                    button.grid_param.SetFocusedRowCellValue("Allow User", "No")
                End If
                button.grid_param.SetFocusedRowCellValue("Control Type", com_control_type.SelectedItem)
                button.grid_param.SetFocusedRowCellValue("In File", com_in_file.SelectedItem)
                button.grid_param.SetFocusedRowCellValue("List Option", txt_list_option.Text)
                ' Redraws the edited row before the popup closes.
                button.grid_param.RefreshRow(button.grid_param.View.FocusedRowHandle)
                button.pp.IsOpen = False
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the popup without touching the grid row, so any edits on the form are dropped.
    ''' </summary>
    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Try

            Dim button As parameter_add = Nothing
            Dim child As Object = Nothing

            For Each child In omain.dock_page.Children

                If button Is Nothing Then
                    button = TryCast(child, parameter_add)
                End If
            Next child

            If (button Is Nothing) Then
                Return
            End If
            If (button.Visibility = Visibility.Visible) Then
                button.pp.IsOpen = False
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The lists are emptied and refilled each time this runs.
    ''' </summary>
    Private Sub load_combo()
        Try
            com_param_type.Items.Clear()
            com_control_type.Items.Clear()
            com_in_file.Items.Clear()
            com_param_type.Items.Add("Text")
            com_param_type.Items.Add("Date")
            com_param_type.Items.Add("Number")
            com_control_type.Items.Add("Entry")
            com_control_type.Items.Add("List")
            com_control_type.Items.Add("Check Box")
            ' This blank entry is what the control-type handler selects to mean no file.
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
    ''' Resets text, combos, length and check boxes.
    ''' </summary>
    Private Sub clear()
        Try
            txt_default_value.Text = ""
            txt_list_option.Text = ""
            txt_param_format.Text = ""
            txt_param_name.Text = ""
            txt_user_prompt.Text = ""
            txt_param_value.Text = ""
            ' Index -1 leaves each combo with no selection.
            com_control_type.SelectedIndex = -1
            com_in_file.SelectedIndex = -1
            com_param_type.SelectedIndex = -1
            spin_param_length.Value = 0
            chk_required.IsChecked = False
            chk_user_allow.IsChecked = False
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Only drops the references to the converter and the logger; disposedValue is set on every
    ''' call, so a second call does nothing more.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                bc = Nothing
                err = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub com_control_type_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles com_control_type.SelectedIndexChanged
        ' After loading, each change of control type resets In File to the blank entry; only the
        ' one change made by loading is skipped.
        If Not FirstLoad Then
            com_in_file.SelectedItem = ""
        End If
        ' Always lowered, so only the first change after a load is skipped.
        FirstLoad = False
    End Sub

    ''' <summary>
    ''' Closes the info popup; errors are swallowed without being logged.
    ''' </summary>
    Private Sub btn_PopupClose_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            popup_info.IsOpen = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub com_param_type_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles com_param_type.SelectedIndexChanged
        Try
            ' Number and Date share one hint label, and any other type shows the text hint. The
            ' info button is shown whenever the type selection changes.
            If com_param_type.EditValue = "Number" Or com_param_type.EditValue = "Date" Then
                lblDate.Visibility = Visibility.Visible
                lblText.Visibility = Visibility.Collapsed
            Else
                lblDate.Visibility = Visibility.Collapsed
                lblText.Visibility = Visibility.Visible
            End If
            Btn_info.Visibility = Visibility.Visible
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the info popup; errors are swallowed without being logged.
    ''' </summary>
    Private Sub Btn_info_MouseUp_2(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            popup_info.IsOpen = True
        Catch ex As Exception
        End Try

    End Sub
End Class
