' Maintains the named parameters attached to SDLT forms: a lookup picks a form, a grid lists its
' parameters, and editors below add or change one parameter at a time. Picking a form reloads the
' grid. Double-clicking a row or using the change menu copies that row into the editors and
' switches the save into change mode, and a successful save reloads the grid, reselects the saved
' row and returns to add mode. The fields _status, _oldName and istext carry that mode, the
' original name and the text flag into the save query. A popup builds a coded value from a
' document tree, an optional associate type and a sequence, and marks that value as non-text.
Imports System.Data
Imports System.Data.OleDb
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Editors

Public Class MaintainSdltParameterForm
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Dim _status As String
    Dim _oldName As String = ""
    Dim istext As Boolean = True
    Private WithEvents m_oME As Window

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    ''' <summary>
    ''' Runs once the dialog is loaded and fills the form lookup; the parameter grid stays empty
    ''' until a form is picked.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _status = "True"
        ChkText.IsChecked = True


    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub btn_Save_Click(sender As Object, e As RoutedEventArgs) Handles btn_Save.Click
        If lkSDLTParameter.EditValue Is Nothing Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("SelectSDLTName"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            Exit Sub
        End If
        If String.IsNullOrEmpty(txtName.Text) Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            Exit Sub
        End If
        Dim objParams() As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter() {New System.Data.OleDb.OleDbParameter("@FormID", lkSDLTParameter.EditValue),
                                                                                                      New System.Data.OleDb.OleDbParameter("@FieldName", txtName.Text),
                                                                                                      New System.Data.OleDb.OleDbParameter("@Value", txtValue.Text),
                                                                                                      New System.Data.OleDb.OleDbParameter("@IsText", istext),
                                                                                                      New System.Data.OleDb.OleDbParameter("@oldName", _oldName),
                                                                                                      New System.Data.OleDb.OleDbParameter("@Status", _status)}

        ' The query result is compared with "True"; any other result is reported as the parameter
        ' already existing, and the editors keep their contents so the user can correct them.
        Dim objResult As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("SDLTFormParameterCreation"), objParams, True)
        If objResult = "True" Then
            ' Reload first so Selectitem can find the saved name among the fresh rows, then clear
            ' the editors.
            LoadSDLTGrid()
            Selectitem(txtName.Text)
            txtName.Text = ""
            txtValue.Text = ""
            ' The next save is an add with the text flag set.
            ChkText.IsChecked = True
            istext = True
            _status = "True"
            btn_Save.Content = "Add"

        Else
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("SDLTFormExists"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons, Nothing, 1)
        End If
    End Sub
    ''' <summary>
    ''' A new form means a new parameter list, so any pending change drops back to add mode; the
    ''' editors' text is not cleared here.
    ''' </summary>
    Private Sub lkSDLTParameter_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkSDLTParameter.SelectedIndexChanged
        LoadSDLTGrid()
        _status = "True"
        btn_change.IsEnabled = True
    End Sub
    ''' <summary>
    ''' Loads the focused row into the editors for change; a row with no FieldName value is ignored.
    ''' </summary>
    Private Sub SDLTGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SDLTGrid.MouseDoubleClick
        If SDLTGrid.GetFocusedRowCellValue("FieldName") Is Nothing Then Exit Sub
        btn_Save.Content = "Change"
        txtName.Text = SDLTGrid.GetFocusedRowCellValue("FieldName").ToString.Trim
        txtValue.Text = SDLTGrid.GetFocusedRowCellValue("Value").ToString.Trim
        ' The Text column decides the check box: a cell whose trimmed text compares equal to False
        ' unchecks it, and any other comparable value checks it.
        If SDLTGrid.GetFocusedRowCellValue("Text").ToString.Trim = False Then
            ChkText.IsChecked = False
            istext = False
        Else
            istext = True
            ChkText.IsChecked = True
        End If
        _status = "False"
        ' Remembers the name as loaded, before the user edits it, for the @oldName parameter.
        _oldName = txtName.Text
    End Sub
    ''' <summary>
    ''' Context-menu route into the same change mode as a double-click on a row.
    ''' </summary>
    Private Sub gvChangeMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_Save.Content = "Change"
        txtName.Text = SDLTGrid.GetFocusedRowCellValue("FieldName").ToString.Trim
        txtValue.Text = SDLTGrid.GetFocusedRowCellValue("Value").ToString.Trim
        If SDLTGrid.GetFocusedRowCellValue("Text").ToString.Trim = False Then
            ChkText.IsChecked = False
            istext = False
        Else
            istext = True
            ChkText.IsChecked = True
        End If
        _status = "False"
        _oldName = txtName.Text
    End Sub
    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Try
            ' Empty code and description open the entry window for a new SDLTForm record.
            Dim oMT As New MaintenanceEntryWindow("", "SDLTForm", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
            Dim blnLoad As Boolean? = oMT.ShowDialog()
            If blnLoad = True Then
                LoadGrid()
                ' After a confirmed add, the lookup is reloaded and the new record is selected by
                ' the code that the entry window exposes in its shared Category_Code.
                SelectForm(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            If lkSDLTParameter.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            ' The form name is read before the dialog opens because LoadGrid replaces the lookup's
            ' rows; the name is then used to reselect the same form.
            Dim ocodeVal As String = lkSDLTParameter.GetGridControl.GetFocusedRowCellValue("FormName").ToString.Trim
            Dim oMT As New MaintenanceEntryWindow(lkSDLTParameter.GetGridControl.GetFocusedRowCellValue("FormName"), _
                                          "SDLTForm", lkSDLTParameter.GetGridControl.GetFocusedRowCellValue("Description"), lkSDLTParameter.GetGridControl.GetFocusedRowCellValue("FormID"), "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
            Dim blnLoad As Boolean? = oMT.ShowDialog()
            If blnLoad = True Then
                LoadGrid()
                SelectForm(ocodeVal)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the parameter value from the popup: the tree item's display text, then "." and the
    ''' associate type when that lookup is enabled, then "#" and the sequence left-padded with zeros
    ''' to two digits.
    ''' </summary>
    Private Sub btnSDLTOk_Click(sender As Object, e As RoutedEventArgs) Handles btnSDLTOk.Click
        If String.IsNullOrEmpty(lkSDLT.EditValue) Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("SelectSDLTName"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            PopupSDLT.IsOpen = True
            Exit Sub
        End If
        ' Items whose text starts with "CAN:" need an associate type, so the popup is reopened for
        ' the user to complete it.
        If lkSDLT.DisplayText.StartsWith("CAN:") And String.IsNullOrEmpty(lkContactTypes.EditValue) Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            PopupSDLT.IsOpen = True
            Exit Sub
        End If
        If lkContactTypes.IsEnabled = False Then
            If String.IsNullOrEmpty(txtSequence.Text) Then
                txtValue.Text = lkSDLT.DisplayText.Trim
            Else
                ' For example, display text "ABC" with sequence "5" gives "ABC#05"; a sequence of
                ' three or more digits is kept as typed.
                txtValue.Text = lkSDLT.DisplayText.Trim & "#" & txtSequence.Text.PadLeft(2, "0")
            End If
        Else
            If String.IsNullOrEmpty(txtSequence.Text) Then
                If Not String.IsNullOrEmpty(lkContactTypes.EditValue) Then
                    txtValue.Text = lkSDLT.DisplayText.Trim + "." + lkContactTypes.EditValue
                End If
            Else
                ' For example, "CAN:ABC" with type "XY" and sequence "3" gives "CAN:ABC.XY#03".
                txtValue.Text = lkSDLT.DisplayText.Trim + "." + lkContactTypes.EditValue + "#" + txtSequence.Text.PadLeft(2, "0")
            End If
        End If
        ' A value built here is a reference rather than plain text, so the text flag is cleared
        ' along with the check box.
        istext = False
        ChkText.IsChecked = False
        PopupSDLT.IsOpen = False
    End Sub
    Private Sub btnSDLTCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnSDLTCancel.Click
        PopupSDLT.IsOpen = False
    End Sub
    Private Sub btn_kyvalue_Click(sender As Object, e As RoutedEventArgs) Handles btn_kyvalue.Click
        ' The popup opens before LoadTree, which refills both lookups and clears any earlier
        ' choice and sequence.
        PopupSDLT.IsOpen = True
        LoadTree()
    End Sub
    Private Sub btn_close_Click(sender As Object, e As RoutedEventArgs) Handles btn_close.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Switches the mask by the current length before each key: an empty box must start with a
    ''' letter, after which the whole text is checked against letters, digits and the listed
    ''' symbols, up to 100 of them. Any error while changing the mask is ignored.
    ''' </summary>
    Private Sub txtName_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtName.PreviewKeyDown
        Try
            If txtName.Text.Length < 1 Then
                txtName.Mask = "[a-zA-Z].{0,100}"
            Else
                txtName.Mask = "[a-zA-Z0-9~!@#$%^()_{}+?]{0,100}"
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only "CAN:" items take an associate type, so the type lookup is enabled and editable only
    ''' for them; btnSDLTOk_Click reads IsEnabled to decide whether to append the type.
    ''' </summary>
    Private Sub lkSDLT_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkSDLT.SelectedIndexChanged
        If lkSDLT.Text.StartsWith("CAN:") Then
            lkContactTypes.IsEnabled = True
            lkContactTypes.IsReadOnly = False
            Exit Sub
        Else
            lkContactTypes.IsEnabled = False
            lkContactTypes.IsReadOnly = True
        End If
    End Sub
    ''' <summary>
    ''' Keeps istext in step with the check box after a user click.
    ''' </summary>
    Private Sub ChkText_Click(sender As Object, e As RoutedEventArgs) Handles ChkText.Click
        If ChkText.IsChecked = True Then
            istext = True
        Else
            istext = False
        End If
    End Sub
    Private Sub MaintainSDLTFormParameterCreation_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes the form from any focused control in it.
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub LoadGrid()
        Try
            Dim oData As New DataTable
            Dim objOleDBParameters() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@mastername", "SDLTForm"),
                                                                            New System.Data.OleDb.OleDbParameter("@retired", "")}
            oData = (moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), objOleDBParameters))
            lkSDLTParameter.ItemsSource = oData
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub LoadSDLTGrid()
        Dim oData As New DataTable
        Dim objOleDBParameters() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@mastername", "SDLTFormParameter"),
                                                                        New System.Data.OleDb.OleDbParameter("@retired", lkSDLTParameter.EditValue)}
        oData = (moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), objOleDBParameters))
        SDLTGrid.ItemsSource = oData
    End Sub
    ''' <summary>
    ''' Selects and focuses the first visible row whose trimmed FieldName equals the trimmed code;
    ''' nothing happens when the grid is empty, the code is Nothing or no row matches.
    ''' </summary>
    Public Sub Selectitem(_code As String)
        If SDLTGrid.ItemsSource IsNot Nothing Then
            If SDLTGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            If _code Is Nothing Then
                Exit Sub
            End If
            Dim _Count As Integer = 0
            _Count = 0
            Dim _value As Boolean = False
            For _Count = 0 To SDLTGrid.VisibleRowCount - 1
                If SDLTGrid.GetCellValue(_Count, "FieldName").ToString.Trim = _code.Trim Then
                    _value = True
                    Exit For
                End If
            Next
            ' The flag is needed because a full loop without a match leaves _Count equal to
            ' VisibleRowCount, which is not a valid row.
            If _value = True Then
                SDLTGrid.UnselectAll()
                ' The visible index found above is used both for selection and as the focused row
                ' handle.
                SDLTGrid.SelectItem(_Count)
                SDLTGrid.View.Focus()
                SDLTGrid.View.FocusedRowHandle = _Count
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selects the first lookup row whose trimmed FormName matches; setting SelectedIndex to a new
    ''' index raises lkSDLTParameter_SelectedIndexChanged, which reloads the parameter grid and
    ''' returns to add mode.
    ''' </summary>
    Private Sub SelectForm(_name As String)
        Dim oData As DataTable = TryCast(lkSDLTParameter.ItemsSource, DataTable)
        If oData Is Nothing OrElse _name Is Nothing Then Exit Sub
        For i As Integer = 0 To oData.Rows.Count - 1
            If oData.Rows(i)("FormName").ToString.Trim = _name.Trim Then
                lkSDLTParameter.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub
    Private Sub MaintainSDLTForm()
        Dim oMT As New MaintainSDLTFormCreationWindow() With {.Owner = Window.GetWindow(Me)}
        oMT.ShowDialog()
    End Sub
    ''' <summary>
    ''' Fills the popup's tree and associate-type lookups, each from its own query; a Nothing result
    ''' leaves that lookup without items.
    ''' </summary>
    Private Sub LoadTree()
        Try
            Dim oData As New DataTable
            oData = (moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("SDLTDocumentAssistTree")))
            If oData Is Nothing Then
                lkSDLT.ItemsSource = Nothing
            Else
                lkSDLT.ItemsSource = oData
            End If
            Dim oDataAssociateType As New DataTable
            oDataAssociateType = (moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchAssociateTypes")))
            If oDataAssociateType Is Nothing Then
                lkContactTypes.ItemsSource = Nothing
            Else
                lkContactTypes.ItemsSource = oDataAssociateType
            End If
            ' Resets the previous choices so each opening of the popup starts blank.
            lkSDLT.EditValue = Nothing
            lkContactTypes.EditValue = Nothing
            txtSequence.Text = ""
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
End Class
