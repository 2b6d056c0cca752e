' Backs a client due-diligence tab. It writes the answers typed into dynamically built field rows,
' manages the actions listed in two grids, records money-laundering approval and reruns
' MoneyLaundering when its inputs change. The answer rows are read by position inside each
' LayoutGroup, so the saving code relies on the order in which those groups are built.
' ModifyAction and the ResultReturned handler share oTasksAddActionResult, which lets the grid
' reload after the diary window reports back. The photo and non-photo buttons store a type code in
' _ActionType before calling Add.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Type code set by the photo-ID buttons ("K" or "I") just before Add is called.
    ''' </summary>
    Public _ActionType As String

    ''' <summary>
    ''' Created once by ModifyAction and reused, so every modify window opened from this tab reports
    ''' back to the same ResultReturned handler.
    ''' </summary>
    Public WithEvents oTasksAddActionResult As TaskAddActionResult

    ''' <summary>
    ''' Writes one answer row per LayoutGroup in DynamicLayout, running one insert-or-update
    ''' statement for each group. Any other kind of child is skipped. Within a group, Children(1)
    ''' holds the editor, and the following child holds a TextBlock with the "*"-separated field
    ''' descriptor. Any exception ends the whole loop, so the groups after it are not written, and
    ''' the exception is logged.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try

            ' Only one of sText, dNumber or sDateTime is filled for a row. The other two keep the
            ' reset values, so each row carries a single kind of answer.
            Dim sText As String = ""
            Dim dNumber As Decimal = 0
            Dim sDateTime As String = ""
            Dim sProductCodes As String = ""
            Dim sFieldNames As String = ""
            Dim sTypes As String = ""
            ' sProductCodes and sFieldNames are not reset here, so a group with an empty
            ' descriptor is written under the previous group's prefix and field name.
            For index As Integer = 0 To DynamicLayout.Children.Count - 1

                sText = ""
                dNumber = 0
                sDateTime = ""


                ' The editor type is found by comparing the content's ToString with type names, so
                ' a renamed or wrapped editor class falls through every branch and saves empty
                ' values.
                If DevExpress.Xpf.LayoutControl.LayoutGroupExtensions.IsLayoutGroup(DynamicLayout.Children(index)) Then
                    If CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content.ToString = "DevExpress.Xpf.Editors.TextEdit" Then
                        If CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DevExpress.Xpf.Editors.TextEdit).MaskType = DevExpress.Xpf.Editors.MaskType.Numeric Then
                            ' Empty text is sent as 0, which is how an empty stored number is shown.
                            ' Text that is not a number leaves this field unsaved, and the fields
                            ' after it are still written.
                            Dim sNumber As String = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DevExpress.Xpf.Editors.TextEdit).Text
                            If Not String.IsNullOrWhiteSpace(sNumber) AndAlso Not Decimal.TryParse(sNumber, dNumber) Then Continue For
                        Else
                            ' Any non-numeric TextEdit is saved as plain text, whatever mask it
                            ' uses.
                            sText = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DevExpress.Xpf.Editors.TextEdit).Text
                        End If

                    ElseIf CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content.ToString = "DevExpress.Xpf.Grid.LookUp.LookUpEdit" Then
                        ' EditValue can be Nothing when nothing is picked; the parameter list
                        ' below turns Nothing into an empty string.
                        sText = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DevExpress.Xpf.Grid.LookUp.LookUpEdit).EditValue
                    ElseIf CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content.ToString = "DevExpress.Xpf.Editors.SpinEdit" Then
                        sText = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DevExpress.Xpf.Editors.SpinEdit).Value
                    ElseIf CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content.ToString = "DorreRa.DatePicker" Then
                        ' Convert.ToString gives an empty string for an empty date, which later
                        ' sends an empty @Date.
                        sDateTime = Convert.ToString(CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, DatePicker).EditValue)
                    End If
                    ' Contains is used instead of equality because a WPF RadioButton's ToString
                    ' appends its content after the type name.
                    If CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content.ToString.Contains("Windows.Controls.RadioButton") Then
                        If CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(1), DevExpress.Xpf.LayoutControl.LayoutItem).Content, System.Windows.Controls.RadioButton).IsChecked Then
                            sText = "True"
                        Else
                            sText = "False"
                        End If
                        ' A radio row has one extra child, so its descriptor sits at index 3
                        ' rather than 2.
                        sTypes = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(3), DevExpress.Xpf.LayoutControl.LayoutItem).Content, System.Windows.Controls.TextBlock).Text
                    Else
                        sTypes = CType(CType(CType(DynamicLayout.Children(index), DevExpress.Xpf.LayoutControl.LayoutGroup).Children(2), DevExpress.Xpf.LayoutControl.LayoutItem).Content, System.Windows.Controls.TextBlock).Text
                    End If

                    If sTypes <> "" Then
                        ' The descriptor is split on "*": part 0 becomes the file prefix and part
                        ' 3 the field name. For example, "AB*x*y*Surname" gives "AB" and
                        ' "Surname". With fewer than four parts, splitlist(3) throws, which ends
                        ' the loop.
                        Dim splitlist = sTypes.Split("*"c)
                        If splitlist(0) IsNot Nothing Then
                            sProductCodes = splitlist(0)
                        End If

                        If splitlist(3) IsNot Nothing Then
                            sFieldNames = splitlist(3)
                        End If
                    End If


                    ' The date is re-formatted as a short date string, so any time part is
                    ' dropped. Empty text and an empty date are sent as empty strings, not as
                    ' nulls.
                    Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode), New OleDb.OleDbParameter("@FILEPREFIX", sProductCodes), New OleDb.OleDbParameter("@FIELDNAME", sFieldNames), New OleDb.OleDbParameter("@Text", If(sText Is Nothing, "", sText)), New OleDb.OleDbParameter("@Number", dNumber), New OleDb.OleDbParameter("@Date", If(sDateTime = "", "", Convert.ToDateTime(sDateTime).ToShortDateString))}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientUDFAnswerInsertorUpdate"), oParams, True)
                End If
            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the combo before putting its value back makes the reassignment a change from empty
    ''' to the old value, rather than assigning an unchanged value.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click


        Dim Properties As Object = CmbUDFForm.EditValue
        CmbUDFForm.Clear()
        CmbUDFForm.EditValue = Properties

    End Sub
    ''' <summary>
    ''' The selected FIELDNAME must be read before PageLoadData reloads the grid. Afterwards the
    ''' same row is selected again by its trimmed name.
    ''' </summary>
    Private Sub m_oMaintainOtherCaseDetail_ShowNextDocument() Handles m_oMaintainOtherCaseDetail.ShowNextDocument

        ShowNextDocument()

        If gvOtherCaseDetails.SelectedItems.Count <> 0 Then

            Dim s As String = CType(gvOtherCaseDetails.SelectedItems(0), DataRowView)("FIELDNAME").ToString
            PageLoadData()
            Me.SelectOtherCaseDetails(s.Trim)
            s = Nothing
        Else
            PageLoadData()
        End If

    End Sub

    ''' <summary>
    ''' Same order as the next-document handler: read the selected name, reload, then reselect it.
    ''' </summary>
    Private Sub m_oMaintainOtherCaseDetail_ShowPreviousDocument() Handles m_oMaintainOtherCaseDetail.ShowPreviousDocument

        ShowPreviousDocument()

        If gvOtherCaseDetails.SelectedItems.Count <> 0 Then

            Dim s As String = CType(gvOtherCaseDetails.SelectedItems(0), DataRowView)("FIELDNAME").ToString
            PageLoadData()
            Me.SelectOtherCaseDetails(s.Trim)
            s = Nothing
        Else
            PageLoadData()
        End If

    End Sub

    ''' <summary>
    ''' Escape repeats the cancel reset and then returns focus to the form selector.
    ''' </summary>
    Private Sub KeyDown_text(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then

            Dim Properties As Object = CmbUDFForm.EditValue
            CmbUDFForm.Clear()
            CmbUDFForm.EditValue = Properties

            CmbUDFForm.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enter edits the focused row, then reloads and refocuses it. CStr gives Nothing when the cell
    ''' has no value, and the guard below skips the reselect in that case.
    ''' </summary>
    Private Sub dxgTaskView_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Enter Then
            EditOtherCaseDetails()
            Dim s As String = CStr(gvOtherCaseDetails.GetCellValue(dxgTaskView.FocusedRowHandle, "FIELDNAME"))
            PageLoadData()
            If s IsNot Nothing Then
                Me.SelectOtherCaseDetails(s.Trim)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The SCDD row is shown at 40 pixels when the second column of the chosen type contains
    ''' "SCDD". Otherwise it collapses to zero height. A cleared selection leaves the row as it was.
    ''' </summary>
    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As Windows.RoutedEventArgs) Handles cmbType.SelectedIndexChanged

        Try
            If cmbType.SelectedItem IsNot Nothing Then
                If CType(cmbType.SelectedItem, DataRowView).Row.ItemArray(1).ToString.Contains("SCDD") Then
                    RowSCDD.Height = New Windows.GridLength(40)
                Else
                    RowSCDD.Height = New Windows.GridLength(0)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs only when exactly one row is selected. The focused row's ActionId is passed to
    ''' ActionChange.
    ''' </summary>
    Private Sub gcMoneylanderingGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcMoneylanderingGrid.MouseDoubleClick
        If Me.gcMoneylanderingGrid.SelectedItems IsNot Nothing AndAlso Me.gcMoneylanderingGrid.SelectedItems.Count = 1 Then
            Dim iActionId = gcMoneylanderingGrid.GetFocusedRowCellValue("ActionId")
            ActionChange(iActionId)

        End If
    End Sub

    Private Sub gcActivityGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcActivityGrid.MouseDoubleClick
        If Me.gcActivityGrid.SelectedItems IsNot Nothing AndAlso Me.gcActivityGrid.SelectedItems.Count = 1 Then
            Dim iActionId = gcActivityGrid.GetFocusedRowCellValue("ActionId")
            ActionChange(iActionId)

        End If
    End Sub

    ''' <summary>
    ''' Works only on the money-laundering grid and only with exactly one row selected. The diary
    ''' window is opened modelessly with Show, so LoadGrid runs at once. The later reload comes from
    ''' the ResultReturned handler when the window reports a result tagged "KYCEditAction".
    ''' </summary>
    Sub ModifyAction()

        If Me.gcMoneylanderingGrid.SelectedItems IsNot Nothing AndAlso Me.gcMoneylanderingGrid.SelectedItems.Count = 1 Then

            Try
                Dim actionid = gcMoneylanderingGrid.GetFocusedRowCellValue("ActionId")
                ' A missing cell value (Nothing) counts as empty here and ends the method. The
                ' IsNot Nothing test below therefore always passes.
                If String.IsNullOrEmpty(actionid) Then
                    Exit Sub
                End If
                If actionid IsNot Nothing Then
                    Dim oNewDiaryItem = New DiaryActionWindow("Modify", actionid, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                    Dim iNewDiaryItemActionId As Integer = actionid
                    oNewDiaryItem.Owner = Window.GetWindow(Me)
                    If oTasksAddActionResult Is Nothing Then
                        oTasksAddActionResult = New TaskAddActionResult()
                    End If
                    Dim oTasksAddActiondata As New TaskAddActionData
                    oTasksAddActiondata.FromAction = "KYCEditAction"
                    oTasksAddActiondata.OriginalActionID = actionid
                    oTasksAddActiondata.oTaskAddActionResult = oTasksAddActionResult
                    oNewDiaryItem.oTasksAddActionData = oTasksAddActiondata
                    oNewDiaryItem.Show()
                End If
                LoadGrid()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Deletes the focused money-laundering action after confirmation. File shares are removed
    ''' first, and if that fails the action itself is left untouched.
    ''' </summary>
    Public Sub DeleteAction()

        Try
            Dim actionid = gcMoneylanderingGrid.GetFocusedRowCellValue("ActionId")
            If String.IsNullOrEmpty(actionid) Then
                Exit Sub
            End If
            Dim ssql As String = ""
            ' The confirmation text depends on whether the action's Fncode is the current handler,
            ' so deleting someone else's action gets its own warning.
            If gcMoneylanderingGrid.GetFocusedRowCellValue("Fncode") = CurrentUser.msCurrentHandler Then
                ssql = "ConfirmDeleteAction"
            Else
                ssql = "ConfirmDeleteOtherAction"
            End If
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim iResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString(ssql), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 1)
            ' Only a dialog result of 1 goes ahead with the delete.
            If iResult = 1 Then
                If Not FileSharingGlobals.DeleteActionShares(actionid) Then
                    Dim buttons2 As New List(Of String)
                    buttons2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, buttons2, Nothing, 1)
                    Exit Sub
                End If
                Dim sResult As String = DiaryItem.DeleteAction(actionid)
                ' DiaryItem.DeleteAction returns "True" on success. Any other string is treated as
                ' the error text and shown to the user.
                If sResult <> "True" Then
                    Dim buttons2 As New List(Of String)
                    buttons2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), sResult, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Critical, buttons2, Nothing, 1)
                    Exit Sub
                Else
                    LoadGrid()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bModifyAction_Click(sender As Object, e As RoutedEventArgs) Handles bModifyAction.Click
        ModifyAction()
    End Sub
    Private Sub bDeleteAction_Click(sender As Object, e As RoutedEventArgs) Handles bDeleteAction.Click
        DeleteAction()
    End Sub

    ''' <summary>
    ''' Both ID buttons set the type code before Add runs, so the code must be assigned first.
    ''' </summary>
    Private Sub bPhotoIDAction_Click(sender As Object, e As RoutedEventArgs) Handles bPhotoIDAction.Click
        _ActionType = "K"
        Add()
    End Sub
    Private Sub bNonPhotoIDAction_Click(sender As Object, e As RoutedEventArgs) Handles bNonPhotoIDAction.Click
        _ActionType = "I"
        Add()
    End Sub


    Private Sub chkApprovedMoneyLaundering_Click(sender As Object, e As RoutedEventArgs) Handles chkApprovedMoneyLaundering.Click
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", Globals.oMainWindow.moCurrentMatter.ClientCode), New OleDb.OleDbParameter("@IsApproved", chkApprovedMoneyLaundering.IsChecked), New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler), New OleDb.OleDbParameter("@Date", "")}
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("UpdateApproveMoneyLaundering"), oParams)
            If dt.Rows.Count > 0 Then
                If Not dt.Rows(0)("ApprovedDate").ToString = "" Then
                    dpApprovedDate.Visibility = Windows.Visibility.Visible
                    dpApprovedDate.EditValue = CDate(dt.Rows(0)("ApprovedDate").ToString)
                Else
                    dpApprovedDate.Visibility = Windows.Visibility.Hidden
                End If
                lblApprovedDateBY.Text = dt.Rows(0)("ApprovedByuser").ToString
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the approval using the picker's date, or the current date and time as a string when
    ''' the picker is empty. IIf evaluates both branches, which is harmless here.
    ''' </summary>
    Private Sub dpApprovedDate_EditValueChanged(sender As Object, e As EventArgs) Handles dpApprovedDate.EditValueChanged
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", Globals.oMainWindow.moCurrentMatter.ClientCode), New OleDb.OleDbParameter("@IsApproved", chkApprovedMoneyLaundering.IsChecked), New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler), New OleDb.OleDbParameter("@Date", IIf(dpApprovedDate.EditValue Is Nothing, DateTime.Now.ToString, dpApprovedDate.EditValue))}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateApproveMoneyLaundering"), oParams, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub binsertCategory_Click(sender As Object, e As RoutedEventArgs) Handles binsertCategory.Click
        Insertcategory()
    End Sub
    Private Sub bModifyCategory_Click(sender As Object, e As RoutedEventArgs) Handles bModifyCategory.Click
        ChangeCategory()
    End Sub
    Private Sub bDeleteCategory_Click(sender As Object, e As RoutedEventArgs) Handles bDeleteCategory.Click
        ' With no visible rows there is nothing to delete, so DeleteCategory is not called.
        If gcCategories.VisibleRowCount = 0 Then
            Exit Sub
        End If

        DeleteCategory()
    End Sub
    ''' <summary>
    ''' Insert stays enabled at all times. Modify and delete are enabled only while a category is
    ''' selected.
    ''' </summary>
    Private Sub gcCategories_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcCategories.MouseDown

        If gcCategories.SelectedItems.Count > 0 Then
            binsertCategory.IsEnabled = True
            bModifyCategory.IsEnabled = True
            bDeleteCategory.IsEnabled = True
        Else
            binsertCategory.IsEnabled = True
            bModifyCategory.IsEnabled = False
            bDeleteCategory.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the row-specific buttons (modify, delete, go to) only while an action row is
    ''' selected.
    ''' </summary>
    Private Sub gcMoneylanderingGrid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcMoneylanderingGrid.MouseDown

        If gcMoneylanderingGrid.SelectedItems.Count > 0 Then
            binsertAction.IsEnabled = True
            bModifyAction.IsEnabled = True
            bDeleteAction.IsEnabled = True
            bGoTo.IsEnabled = True
        Else
            binsertAction.IsEnabled = True
            bModifyAction.IsEnabled = False
            bDeleteAction.IsEnabled = False
            bGoTo.IsEnabled = False
        End If

    End Sub
    ''' <summary>
    ''' Reloads the grid only for "KYCEditAction" results with a true dialog result. Results from
    ''' other sources, or cancelled edits, are ignored.
    ''' </summary>
    Private Sub oTasksAddActionResult_ResultReturned(oResult As TaskAddActionData) Handles oTasksAddActionResult.ResultReturned
        If oResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(oResult.FromAction) Then
            Select Case oResult.FromAction
                Case "KYCEditAction"
                    If oResult.DialogResult Then
                        LoadGrid()
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' This grid's case code column is "Code", while the activity grid uses "CaseCode".
    ''' </summary>
    Private Sub bGoTo_Click(sender As Object, e As RoutedEventArgs) Handles bGoTo.Click
        Dim iActionId = gcMoneylanderingGrid.GetFocusedRowCellValue("ActionId")
        Dim sCode = gcMoneylanderingGrid.GetFocusedRowCellValue("Code")
        GoToCaseDiary(iActionId, sCode)

    End Sub

    ''' <summary>
    ''' Edits the row, then reloads and reselects it by its trimmed FIELDNAME so the user keeps
    ''' their place.
    ''' </summary>
    Private Sub gvOtherCaseDetails_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvOtherCaseDetails.MouseDoubleClick

        EditOtherCaseDetails()
        If gvOtherCaseDetails.SelectedItems.Count <> 0 Then

            Dim s As String = CType(gvOtherCaseDetails.SelectedItems(0), DataRowView)("FIELDNAME").ToString
            PageLoadData()
            Me.SelectOtherCaseDetails(s.Trim)
            s = Nothing
        Else
            PageLoadData()
        End If
    End Sub

    ''' <summary>
    ''' This handler and the three below it rerun MoneyLaundering on each edit, except while
    ''' mbLoading is True.
    ''' </summary>
    Private Sub cmbType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cmbType.EditValueChanged
        If mbLoading = False Then
            Me.MoneyLaundering()
        End If
    End Sub


    Private Sub cmbClientType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cmbClientType.EditValueChanged
        If mbLoading = False Then
            Me.MoneyLaundering()
        End If
    End Sub

    Private Sub cmdIntroductionBy_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cmdIntroductionBy.EditValueChanged
        If mbLoading = False Then
            Me.MoneyLaundering()
        End If
    End Sub

    Private Sub cmbStatus_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles cmbStatus.EditValueChanged
        If mbLoading = False Then
            Me.MoneyLaundering()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the combo handlers, this has no mbLoading check, so it reruns on every loss of focus.
    ''' </summary>
    Private Sub txtSCDD_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtSCDD.LostFocus
        Me.MoneyLaundering()
    End Sub

    Private Sub bActivityGoTo_Click(sender As Object, e As RoutedEventArgs) Handles bActivityGoTo.Click
        Dim iActionId = gcActivityGrid.GetFocusedRowCellValue("ActionId")
        Dim sCode = gcActivityGrid.GetFocusedRowCellValue("CaseCode")
        GoToCaseDiary(iActionId, sCode)
    End Sub

    ''' <summary>
    ''' Go-to is enabled only while an activity row is selected.
    ''' </summary>
    Private Sub gcActivityGrid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcActivityGrid.MouseDown

        If gcActivityGrid.SelectedItems.Count > 0 Then
            bActivityGoTo.IsEnabled = True

        Else
            bActivityGoTo.IsEnabled = False
        End If


    End Sub

    ''' <summary>
    ''' Entering the activity grid calls HidePreviewToggle.
    ''' </summary>
    Private Sub gcActivityGrid_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gcActivityGrid.MouseEnter
        HidePreviewToggle()
    End Sub

End Class
