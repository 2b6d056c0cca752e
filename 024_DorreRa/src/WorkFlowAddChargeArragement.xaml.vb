' A WPF dialog for creating or editing a charge arrangement: a code, a description, a completion
' action, a time-or-charge choice and five limit/rate bands, with a grid of the charge codes filed
' under that arrangement. The constructor takes the mode and the code, and AfterLoad then runs
' LoadData, which fills the lookup and, in "Modify" mode, the fields and then the grid. The grid
' buttons open WorkFlowAddChargeCode to add or change a charge code, or delete one directly, and
' each successful change reloads the grid through LoadGrid. Save writes the whole arrangement in
' one statement and closes the window with a true DialogResult once the database answers "True".
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors


Partial Public Class WorkFlowAddChargeArragement
    Inherits System.Windows.Window
    Implements IDialog


    ''' <summary>
    ''' Holds the mode string passed to the constructor; LoadData and btnSave_Click both compare it
    ''' against "Modify".
    ''' </summary>
    Private _Status As String
    ''' <summary>
    ''' Holds the arrangement code to load in "Modify" mode; it is not read again after LoadData.
    ''' </summary>
    Private _Code As String
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' LoadData runs here rather than in the constructor, so the lookup, the fields and the grid
    ''' are filled by this IDialog step.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadData()
    End Sub

    ''' <summary>
    ''' Only txtBand1Limit is tied to the select-all handlers by Handles clauses, so the other nine
    ''' band boxes are wired by hand here. All ten share the same two handlers and the single
    ''' _GotFocus flag.
    ''' </summary>
    Public Sub New(status As String, code As String)
        Me._Status = status
        Me._Code = code

        InitializeComponent()

        AddHandler txtBand2Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand2Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand3Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand3Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand4Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand4Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand5Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand5Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand1Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand1Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand2Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand2Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand3Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand3Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand4Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand4Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        AddHandler txtBand5Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand5Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

    End Sub

    ''' <summary>
    ''' This IDialog member has an empty body, so the call from Window_Closing has no effect.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub barAdd_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles barAdd.Click
        Add()
    End Sub

    Private Sub bAdd_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAdd.ItemClick
        Add()
    End Sub

    Private Sub barModify_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles barModify.Click
        Modify()
    End Sub

    Private Sub bModify_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bModify.ItemClick
        Modify()
    End Sub

    Private Sub gvCharge_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvCharge.MouseDoubleClick
        Modify()
    End Sub

    Private Sub barDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles barDelete.Click
        Delete()
    End Sub

    Private Sub bDelete_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bDelete.ItemClick
        Delete()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        ' A blank or all-space code stops the save with a warning before any parameter is built.
        If String.IsNullOrEmpty(txtCode.Text.Trim) Then
            Dim miButtons As New List(Of String)
            miButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, miButtons, Nothing, 1)
            Exit Sub
        End If

        ' The array is declared with an upper bound of 14, giving slots 0 to 14; all fifteen are
        ' filled before ExecuteScalar runs.
        Dim SQLParam(14) As OleDb.OleDbParameter
        SQLParam(0) = New OleDb.OleDbParameter("@CODE", txtCode.Text.Trim.ToUpper)
        SQLParam(1) = New OleDb.OleDbParameter("@DESCRIPTION", txtDescription.Text.Trim)

        ' The radio pair is reduced to one letter: "C" when RaCharge is checked, "T" otherwise.
        ' LoadData reverses this by checking RaTime only for "T".
        SQLParam(2) = New OleDb.OleDbParameter("@TIMECHARGE", If(RaCharge.IsChecked.GetValueOrDefault = True, "C", "T"))
        ' An empty or Nothing lookup value is sent as DBNull rather than an empty string.
        SQLParam(3) = New OleDb.OleDbParameter("@ACTION", If(String.IsNullOrEmpty(lkCompletion.EditValue), DBNull.Value, lkCompletion.EditValue))
        ' An empty limit saves 0. Text that is not a decimal shows its parse error as a warning
        ' and nothing is saved.
        Try
        SQLParam(4) = New OleDb.OleDbParameter("@BAND1LIMIT", If(String.IsNullOrEmpty(txtBand1Limit.Text), 0, Decimal.Parse(txtBand1Limit.Text)))
        ' Rates are typed as percentages and stored multiplied by 100, so "2.5" is saved as 250.
        ' LoadData divides by 100 on the way back, so the two must change together. An empty box
        ' saves 0, and text that is not a decimal is reported before anything is written.
        SQLParam(5) = New OleDb.OleDbParameter("@BAND1RATE", If(String.IsNullOrEmpty(txtBand1Rate.Text), 0, (Decimal.Parse(txtBand1Rate.Text)) * 100))
        SQLParam(6) = New OleDb.OleDbParameter("@BAND2LIMIT", If(String.IsNullOrEmpty(txtBand2Limit.Text), 0, Decimal.Parse(txtBand2Limit.Text)))
        SQLParam(7) = New OleDb.OleDbParameter("@BAND2RATE", If(String.IsNullOrEmpty(txtBand2Rate.Text), 0, (Decimal.Parse(txtBand2Rate.Text)) * 100))
        SQLParam(8) = New OleDb.OleDbParameter("@BAND3LIMIT", If(String.IsNullOrEmpty(txtBand3Limit.Text), 0, Decimal.Parse(txtBand3Limit.Text)))
        SQLParam(9) = New OleDb.OleDbParameter("@BAND3RATE", If(String.IsNullOrEmpty(txtBand3Rate.Text), 0, (Decimal.Parse(txtBand3Rate.Text)) * 100))
        SQLParam(10) = New OleDb.OleDbParameter("@BAND4LIMIT", If(String.IsNullOrEmpty(txtBand4Limit.Text), 0, Decimal.Parse(txtBand4Limit.Text)))
        SQLParam(11) = New OleDb.OleDbParameter("@BAND4RATE", If(String.IsNullOrEmpty(txtBand4Rate.Text), 0, (Decimal.Parse(txtBand4Rate.Text)) * 100))
        SQLParam(12) = New OleDb.OleDbParameter("@BAND5LIMIT", If(String.IsNullOrEmpty(txtBand5Limit.Text), 0, Decimal.Parse(txtBand5Limit.Text)))
        SQLParam(13) = New OleDb.OleDbParameter("@BAND5RATE", If(String.IsNullOrEmpty(txtBand5Rate.Text), 0, (Decimal.Parse(txtBand5Rate.Text)) * 100))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Dim miButtons As New List(Of String)
            miButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, miButtons, Nothing, 1)
            Exit Sub
        End Try

        ' The mode is sent to the save statement as the text flag @Status, chosen by testing
        ' _Status against the literal "Modify".
        SQLParam(14) = New OleDb.OleDbParameter("@Status", If(_Status Is "Modify", "False", "True"))

        ' The statement's scalar result is treated as text: "True" means success, and any other
        ' value is shown to the user as the warning message.
        Dim sResult As String = moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertChargeArragement"), SQLParam, True)

        If sResult <> "True" Then
            Dim miButtons As New List(Of String)
            miButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), sResult, ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, miButtons, Nothing, 1)
            Exit Sub
        End If

        ' Setting DialogResult makes the caller's ShowDialog return True; Close follows so the
        ' window also closes.
        DialogResult = True
        Close()

    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' This flag is shared by every band box. It is set again whenever any of them loses focus, so
    ''' the next mouse-up in a band box selects its whole text.
    ''' </summary>
    Dim _GotFocus As Boolean = True


    Private Sub txtBand1Limit_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtBand1Limit.LostFocus
        _GotFocus = True
    End Sub

    ''' <summary>
    ''' On the first mouse-up after a focus loss, the whole text is selected and the flag is
    ''' cleared. On later clicks, a non-empty selection is widened to the whole text, and otherwise
    ''' the caret is left with nothing selected.
    ''' </summary>
    Private Sub txtBand1Limit_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles txtBand1Limit.PreviewMouseLeftButtonUp
        If _GotFocus Then
            TryCast(sender, TextEdit).SelectAll()
            _GotFocus = False
        Else
            If TryCast(sender, TextEdit).SelectionLength > 0 Then
                TryCast(sender, TextEdit).SelectAll()
            Else
                TryCast(sender, TextEdit).SelectionLength = 0
            End If
        End If


    End Sub

    ''' <summary>
    ''' The grid follows whatever code is typed, so leaving the code box re-queries the charge codes
    ''' for the new text.
    ''' </summary>
    Private Sub txtCode_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCode.LostFocus
        LoadGrid()
    End Sub

    Private Sub MaintainWindowTemplate_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MaintainWindowTemplate.KeyDown
        If e.Key = Key.Escape Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns the rows of the "FetchAllActions" statement, which become the completion lookup's
    ''' items. The parameter array has an upper bound of -1, so it is empty and the statement is run
    ''' with no parameters.
    ''' </summary>
    Function LoadStatusLookup() As DataTable

        Dim oParam(-1) As OleDb.OleDbParameter
        LoadStatusLookup = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchAllActions"), oParam)

    End Function

    Private Sub LoadData()
        lkCompletion.ItemsSource = LoadStatusLookup()

        ' Fields are filled only in "Modify" mode and only when the query returns a row. The code
        ' box is locked in "Modify" mode even when no row is found.
        If _Status = "Modify" Then
            Dim sqlParams(0) As OleDb.OleDbParameter
            sqlParams(0) = New OleDb.OleDbParameter("@CODE", _Code)
            Dim dt As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetChargeArragement"), sqlParams)

            If dt.Rows.Count > 0 Then
                txtCode.Text = _Code.ToUpper
                txtDescription.Text = dt.Rows(0).Item("DESCRIPTION")
                txtBand1Limit.Text = dt.Rows(0).Item("BAND1LIMIT")
                ' Stored rates are divided by 100 for display, the reverse of the save. For
                ' example, a stored 250 shows as 2.5.
                txtBand1Rate.Text = (Convert.ToDecimal(dt.Rows(0).Item("BAND1RATE"))) / 100
                txtBand2Limit.Text = dt.Rows(0).Item("BAND2LIMIT")
                txtBand2Rate.Text = (Convert.ToDecimal(dt.Rows(0).Item("BAND2RATE"))) / 100
                txtBand3Limit.Text = dt.Rows(0).Item("BAND3LIMIT")
                txtBand3Rate.Text = (Convert.ToDecimal(dt.Rows(0).Item("BAND3RATE"))) / 100
                txtBand4Limit.Text = dt.Rows(0).Item("BAND4LIMIT")
                txtBand4Rate.Text = (Convert.ToDecimal(dt.Rows(0).Item("BAND4RATE"))) / 100
                txtBand5Limit.Text = dt.Rows(0).Item("BAND5LIMIT")
                txtBand5Rate.Text = (Convert.ToDecimal(dt.Rows(0).Item("BAND5RATE"))) / 100
                lkCompletion.EditValue = dt.Rows(0).Item("ACTION")
                If dt.Rows(0).Item("TIMECHARGE").ToString.Trim = "T" Then
                    RaTime.IsChecked = True
                Else
                    RaCharge.IsChecked = True
                End If
            End If

            txtCode.IsReadOnly = True
        End If

        ' The grid is loaded in both modes; in "Add" mode txtCode is still empty at this point.
        LoadGrid()
    End Sub

    ''' <summary>
    ''' Queries "FetchChargeCode" with the trimmed code box text and replaces the grid's source with
    ''' the result. This replacement is why Modify records the focused code before calling it.
    ''' </summary>
    Private Sub LoadGrid()
        Dim sqlParams(0) As OleDb.OleDbParameter
        sqlParams(0) = New OleDb.OleDbParameter("@code", txtCode.Text.Trim)

        Dim dtResults As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchChargeCode"), sqlParams)

        gvCharge.ItemsSource = dtResults
    End Sub

    Private Sub Add()

        ' A charge code can only be added under an arrangement code, so an empty code box stops
        ' the action with a warning.
        If txtCode.Text.Trim = "" Then
            Dim miButtons As New List(Of String)
            miButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, miButtons, Nothing, 1)
            Exit Sub
        End If

        ' The child dialog opens in "Add" mode with empty codes, and then its code box is
        ' pre-filled with this arrangement's code.
        Dim dlgGPTTask As New WorkFlowAddChargeCode("Add", "", "")
        dlgGPTTask.txtCode.Text = txtCode.Text.Trim

        dlgGPTTask.Owner = Window.GetWindow(Me)
        Dim bResult As Boolean?
        bResult = dlgGPTTask.ShowDialog()
        ' A Nothing result from ShowDialog counts as false here, so the grid is reloaded only when
        ' the child dialog ends with a true result.
        If bResult Then

            LoadGrid()
        End If

    End Sub

    Private Sub Modify()

        ' This exits when no row is focused, so the GetFocusedRowCellValue calls below always have
        ' a row to read.
        If gvCharge.GetFocusedRowCellValue("CHARGECODE") Is Nothing Then Exit Sub

        Dim dlgGPTTask As New WorkFlowAddChargeCode("Modify", gvCharge.GetFocusedRowCellValue("ARRANGEMENTCODE"), gvCharge.GetFocusedRowCellValue("CHARGECODE"))
        Dim drRow As DataRowView

        ' With nothing selected, the jump skips the pre-fill, and the child dialog opens with only
        ' the two codes passed to its constructor. Otherwise the first selected row supplies every
        ' field, including band 6 and the stage code.
        If gvCharge.SelectedItems.Count = 0 Then
            GoTo ShowModify
        Else
            drRow = gvCharge.SelectedItems(0)
        End If

        dlgGPTTask.Title = ResCode.GetResourceString("ChangeChargeCode")

        dlgGPTTask.txtCode.Text = drRow.Item("ARRANGEMENTCODE").ToString.ToUpper
        dlgGPTTask.txtCode.IsEnabled = False  ' non editable if modifying
        dlgGPTTask.txtChargeCode.Text = drRow.Item("CHARGECODE").ToString.ToUpper

        dlgGPTTask.txtStageCode.Text = drRow.Item("StageCode").ToString
        dlgGPTTask.txtDescription.Text = drRow.Item("DESCRIPTION").ToString
        dlgGPTTask.txtBand1Limit.Text = drRow.Item("BAND1LIMIT").ToString
        ' Each value is copied as the grid row's text, so the rates appear here exactly as the
        ' grid holds them.
        dlgGPTTask.txtBand1Rate.Text = drRow.Item("BAND1RATE").ToString
        dlgGPTTask.txtBand2Limit.Text = drRow.Item("BAND2LIMIT").ToString
        dlgGPTTask.txtBand2Rate.Text = drRow.Item("BAND2RATE").ToString
        dlgGPTTask.txtBand3Limit.Text = drRow.Item("BAND3LIMIT").ToString
        dlgGPTTask.txtBand3Rate.Text = drRow.Item("BAND3RATE").ToString
        dlgGPTTask.txtBand4Limit.Text = drRow.Item("BAND4LIMIT").ToString
        dlgGPTTask.txtBand4Rate.Text = drRow.Item("BAND4RATE").ToString
        dlgGPTTask.txtBand5Limit.Text = drRow.Item("BAND5LIMIT").ToString
        dlgGPTTask.txtBand5Rate.Text = drRow.Item("BAND5RATE").ToString
        dlgGPTTask.txtBand6Limit.Text = drRow.Item("BAND6LIMIT").ToString
        dlgGPTTask.txtBand6Rate.Text = drRow.Item("BAND6RATE").ToString

ShowModify:
        dlgGPTTask.Owner = Window.GetWindow(Me)
        Dim bResult As Boolean?
        bResult = dlgGPTTask.ShowDialog
        If bResult Then
            ' The focused charge code is read before LoadGrid replaces the grid's source, so the
            ' same row can be found and re-selected afterwards.
            Dim sPreviousCode As String
            sPreviousCode = gvCharge.GetFocusedRowCellValue("CHARGECODE").ToString.Trim

            LoadGrid()
            SelectItem(sPreviousCode)
        End If
    End Sub

    Private Sub Delete()

        If gvCharge.GetFocusedRowCellValue("CHARGECODE") Is Nothing Then Exit Sub

        Dim miButtons As New List(Of String)
        miButtons.Add(KHSkin.GetResourceString("YesButton"))
        miButtons.Add(KHSkin.GetResourceString("NoButton"))
        ' The last argument is 2. The code then treats a result of 1, the first button "Yes", as
        ' consent, so the button order must stay Yes then No.
        Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, miButtons, Nothing, 2)

        If nResult <> 1 Then
            Exit Sub
        End If

        ' The row is identified by both the arrangement code and the charge code, both taken from
        ' the focused grid row.
        Dim SQLParam(1) As OleDb.OleDbParameter
        SQLParam(0) = New OleDb.OleDbParameter("@ARRANGEMENTCODE", gvCharge.GetFocusedRowCellValue("ARRANGEMENTCODE"))
        SQLParam(1) = New OleDb.OleDbParameter("@CHARGECODE", gvCharge.GetFocusedRowCellValue("CHARGECODE"))

        Dim sqlresult = moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteChargeCode"), SQLParam, True)

        ' If the database does not answer "True", the method ends without a message and the grid
        ' is not reloaded.
        If sqlresult <> "True" Then
            Exit Sub
        End If

        LoadGrid()

    End Sub

    ''' <summary>
    ''' Searches the visible rows in order for the first non-group row whose trimmed CHARGECODE
    ''' equals the trimmed argument. It then selects that row and moves the grid's focus to it.
    ''' </summary>
    Public Sub SelectItem(nActionID As String)
        Try
            Dim bFoundInList As Boolean

            If gvCharge.ItemsSource Is Nothing Then Exit Sub

            Dim nCounter As Integer = 0
            Dim nHandle As Integer = 0
            bFoundInList = False

            ' An empty grid ends the search early. Without a match the selection is left as it is.
            If gvCharge.VisibleRowCount = 0 Then Exit Sub

            For nCounter = 0 To gvCharge.VisibleRowCount - 1

                nHandle = gvCharge.GetRowHandleByVisibleIndex(nCounter)
                If Not gvCharge.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvCharge.GetCellValue(nHandle, "CHARGECODE")).Trim = nActionID.Trim Then
                    bFoundInList = True
                    Exit For
                End If

            Next

            If bFoundInList Then
                gvCharge.SelectItem(nHandle)
                gvCharge.View.Focus()
                gvCharge.View.FocusedRowHandle = nHandle
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
