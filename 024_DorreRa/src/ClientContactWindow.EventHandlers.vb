' Handles the events of the client contact window, which is a dialog: marital status and dates,
' email, officers and introducers, permission groups, matter security, charge-out rates, composite
' billing and print ledger costs. Most handlers only switch control state or copy values between
' paired controls on different tabs. Work that reaches the database is passed to helpers in the
' same class, such as FetchOfficersList, ChangePermissionGroup, SaveClientContactInfo and
' FetchPrintLedgerCosts, or to DBCode. Several handlers act on the matter held in
' oMainWindow.moCurrentMatter and read its client or matter code from there. On the Yes/No
' prompts, a result of 1 is taken as confirmation, and Yes is the first button added.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Data.SqlClient
Imports DevExpress
Imports DevExpress.Mvvm.Native
Imports DorreRa.Windows.Common
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports KHNetworkSecurity
Imports KHSkins


Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

#Region "Person"

#Region "GeneralTab"

#Region "Client Details"

    ''' <summary>
    ''' Enables or disables the spouse, separation and marriage controls to suit the chosen marital
    ''' status code. It also clears any earlier date validation message.
    ''' </summary>
    Private Sub lkMaritialStatus_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        lblError.Content = ""
        ' DIV and SEP enable and tick the separated box and enable the how-separated choice. MAR
        ' and WID untick and disable both. SGL disables every spouse and marriage control. Any
        ' other value, including none, enables everything but leaves the box unticked.
        Select Case lkMaritialStatus.EditValue
            Case "DIV"
                lblSpouse.IsEnabled = True
                txtSpouse.IsEnabled = True
                lblSpouseDOB.IsEnabled = True
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = True
                chkIsSeparated.IsEnabled = True
                chkIsSeparated.IsChecked = True
                lblDOM.IsEnabled = True
                ddDateofMarriage.IsEnabled = True 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = True 'vetting change 20/01/2018
            Case "MAR"
                lblSpouse.IsEnabled = True
                txtSpouse.IsEnabled = True
                lblSpouseDOB.IsEnabled = True
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = True
                chkIsSeparated.IsEnabled = False
                chkIsSeparated.IsChecked = False
                lblDOM.IsEnabled = True
                ddDateofMarriage.IsEnabled = True 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = False 'vetting change 20/01/2018
            Case "SEP"
                lblSpouse.IsEnabled = True
                txtSpouse.IsEnabled = True
                lblSpouseDOB.IsEnabled = True
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = True
                chkIsSeparated.IsEnabled = True
                chkIsSeparated.IsChecked = True
                lblDOM.IsEnabled = True
                ddDateofMarriage.IsEnabled = True 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = True 'vetting change 20/01/2018
            Case "SGL"
                lblSpouse.IsEnabled = False
                txtSpouse.IsEnabled = False
                lblSpouseDOB.IsEnabled = False
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = False
                chkIsSeparated.IsEnabled = False
                chkIsSeparated.IsChecked = False
                lblDOM.IsEnabled = False
                ddDateofMarriage.IsEnabled = False 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = False 'vetting change 20/01/2018
                ' Only the SGL case clears the shown marriage date text, so that a single client
                ' keeps no visible marriage date. The other cases leave whatever date was entered.
                ddDateofMarriage.DateDisplay.Text = String.Empty
            Case "WID"
                lblSpouse.IsEnabled = True
                txtSpouse.IsEnabled = True
                lblSpouseDOB.IsEnabled = True
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = True
                chkIsSeparated.IsEnabled = False
                chkIsSeparated.IsChecked = False
                lblDOM.IsEnabled = True
                ddDateofMarriage.IsEnabled = True 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = False 'vetting change 20/01/2018
            Case Else
                lblSpouse.IsEnabled = True
                txtSpouse.IsEnabled = True
                lblSpouseDOB.IsEnabled = True
                lblSpouseDOB.Content = "Spouse DOB"
                ddSpouseDOB.IsEnabled = True
                chkIsSeparated.IsEnabled = True
                chkIsSeparated.IsChecked = False
                lblDOM.IsEnabled = True
                ddDateofMarriage.IsEnabled = True 'vetting change 20/01/2018
                cmbHowSeparated.IsEnabled = True 'vetting change 20/01/2018

        End Select
    End Sub

#End Region

#Region "Email"
    ''' <summary>
    ''' Opens an email to the address typed in the client's email box, sending no document. The
    ''' processor is disposed as soon as DocumentEmail returns.
    ''' </summary>
    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)

        Dim listUnattached As List(Of String) = New List(Of String)()
        Dim email As New DocumentProcessor
        email.Documents = New List(Of NSDocItem)
        email.OverrideSendTo = txtEmail.Text.Trim()
        email.DocumentEmail()
        email.Dispose()

    End Sub
#End Region


#Region "Client Pick Lists"


    ''' <summary>
    ''' Caps the notes at 2000 characters by marking key presses handled once that length is
    ''' reached. For example, at 1999 characters one more key is still accepted; at 2000 the check
    ''' 2000 &gt; 1999 blocks further keys.
    ''' </summary>
    Private Sub txtNotes_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If txtNotes.Text.Length > 1999 Then
            e.Handled = True
        End If
    End Sub
#End Region

#Region "Corporate"


    ''' <summary>
    ''' Runs only while AMLCount is nonzero. Ticking shows the approval date and fills in today's
    ''' date when none is set. Unticking collapses the date but keeps its value.
    ''' </summary>
    Private Sub chkIsApproved_EditValueChanged(sender As Object, e As Xpf.Editors.EditValueChangedEventArgs)
        If AMLCount <> 0 Then
            Try
                AMLCount = 1
                If chkIsApproved.IsChecked Then
                    dpApprovedDate.Visibility = System.Windows.Visibility.Visible
                    If Not dpApprovedDate.DateTime.HasValue Then
                        dpApprovedDate.EditValue = Now.Date
                    End If
                Else
                    dpApprovedDate.Visibility = System.Windows.Visibility.Collapsed
                End If

            Catch ex As Exception
                ' Errors here are logged and not shown, so the checkbox change still stands.
                Application.LogHandledError(ex)
            End Try
        End If

    End Sub

    Private Sub chkIsCorporate_EditValueChanged(sender As Object, e As Xpf.Editors.EditValueChangedEventArgs)

    End Sub

#End Region


#Region "Liquidator"
    ''' <summary>
    ''' Visibility of the liquidation fields is worked out in ChangeVisibilityofLiquidation from the
    ''' new checkbox state.
    ''' </summary>
    Private Sub chkLiquidation_EditValueChanged(sender As Object, e As Xpf.Editors.EditValueChangedEventArgs)
        ChangeVisibilityofLiquidation()
    End Sub
#End Region


#Region "Officer Intro Fee Earner"

    ''' <summary>
    ''' Ribbon route for adding an officer; it does the same as the Officers tab button. A Nothing
    ''' dialog result counts as False in the If, so the list reloads only after an OK.
    ''' </summary>
    Private Sub bbOfficerInsert_ItemClick(sender As Object, e As Xpf.Bars.ItemClickEventArgs)
        Dim entry As New MaintainOfficersEntry()
        Dim DLGresult As Boolean? = entry.ShowDialog
        If DLGresult Then
            'Reload Officers tab Items and Introducers
            FetchOfficersList()
        End If
    End Sub
    ''' <summary>
    ''' Ribbon route to edit the selected officer, shared with the tab button and a grid
    ''' double-click.
    ''' </summary>
    Private Sub bbOfficerChange_ItemClick(sender As Object, e As Xpf.Bars.ItemClickEventArgs)

        ChangeOfficersEntry()
    End Sub

#End Region

#Region "General"

    ''' <summary>
    ''' The introducer appears on two tabs, and each box copies its trimmed text into the other when
    ''' it loses focus. An empty box is not copied, so clearing one box leaves the other unchanged.
    ''' </summary>
    Private Sub txtOfficerIntroducer_LostFocus(sender As Object, e As RoutedEventArgs)
        If txtOfficerIntroducer.Text <> "" Then
            txtIntroducer.Text = txtOfficerIntroducer.Text.Trim
        End If
    End Sub
    Private Sub txtIntroducer_LostFocus(sender As Object, e As RoutedEventArgs)
        If txtIntroducer.Text <> "" Then
            txtOfficerIntroducer.Text = txtIntroducer.Text.Trim
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the introducing fee earner into the lookup on the other tab. Null or empty values
    ''' are skipped for the same reason as the text boxes above.
    ''' </summary>
    Private Sub lkOfficerIntroFeeEarner_LostFocus(sender As Object, e As RoutedEventArgs)
        If lkOfficerIntroFeeEarner.EditValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(lkOfficerIntroFeeEarner.EditValue.ToString) Then
            lkIntroFeeEarner.EditValue = lkOfficerIntroFeeEarner.EditValue
        End If
    End Sub
    Private Sub lkIntroFeeEarner_LostFocus(sender As Object, e As RoutedEventArgs)
        If lkIntroFeeEarner.EditValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(lkIntroFeeEarner.EditValue.ToString) Then
            lkOfficerIntroFeeEarner.EditValue = lkIntroFeeEarner.EditValue
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Deceased date and liquidation date share one value. Leaving either picker with a date copies
    ''' it to the other; leaving it empty copies nothing.
    ''' </summary>
    Private Sub ddDeceasedDate_LostFocus(sender As Object, e As RoutedEventArgs)
        If ddDeceasedDate.EditValue.HasValue Then
            deLiqDate.EditValue = ddDeceasedDate.EditValue
        End If
    End Sub
    Private Sub deLiqDate_LostFocus(sender As Object, e As RoutedEventArgs)
        If deLiqDate.EditValue.HasValue Then
            ddDeceasedDate.EditValue = deLiqDate.EditValue
        End If
    End Sub
#Region "Officers Tab"
    ''' <summary>
    ''' Tab button that does the same as the ribbon insert: it shows the officer entry dialog and
    ''' reloads officers and introducers only on OK.
    ''' </summary>
    Private Sub btnOfficersInsert_Click(sender As Object, e As RoutedEventArgs)

        Dim entry As New MaintainOfficersEntry()
        Dim DLGresult As Boolean? = entry.ShowDialog
        If DLGresult Then
            'Reload Officers tab Items and Introducers
            FetchOfficersList()
        End If
    End Sub

    Private Sub btnOfficersChange_Click(sender As Object, e As RoutedEventArgs)
        ChangeOfficersEntry()
    End Sub
    ''' <summary>
    ''' While the website box holds fewer than 10 characters, any key press replaces its text with
    ''' the 11-character prefix. Because 11 is not below 10, later keys leave the text alone until
    ''' it is shortened again.
    ''' </summary>
    Private Sub txtCompanyWebsite_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If txtCompanyWebsite.Text.Length < 10 Then
            txtCompanyWebsite.Text = "http://www."
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Double-clicking an officer row edits it, like the Change button.
    ''' </summary>
    Private Sub dxgOfficerView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        ChangeOfficersEntry()
    End Sub

    ''' <summary>
    ''' Asks the user to pick a matter for composite billing, then applies it to the client and to
    ''' all of the client's matters after a Yes.
    ''' </summary>
    Private Sub btnSetCompositeBilling_Click(sender As Object, e As RoutedEventArgs)

        Dim DLGresult As Integer

        ' SelectCompositeBillingMatter is expected to set SelectedMatter, which the check below
        ' reads.
        SelectCompositeBillingMatter()

        ' With no matter chosen, a warning is shown with an empty button list, and nothing is
        ' saved.
        If SelectedMatter = String.Empty Then
            Dim buttons As New List(Of String)
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ValidMatter", {Globals.MatterLabel, SelectedMatter}), ResCode.GetResourceString("CompositeBillingMatter", {Globals.MatterLabel}), MessageDialog.IconType.Warning, buttons, Nothing, 1)
        Else

            ' The billing status is read before the confirmation prompt is built.
            GetCompositeBillingStatus()

            Dim buttons As New List(Of String)

            buttons.Add(KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkin.GetResourceString("NoButton"))

            DLGresult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SetBillingMatters", {SelectedMatter, Globals.MatterLabel, Globals.ClientLabel}), ResCode.GetResourceString("CompositeBillingMatter", {Globals.MatterLabel}), MessageDialog.IconType.Question, buttons, Nothing, 1)


            ' The contact is updated first, then every matter, and only when the first button
            ' (Yes) was chosen.
            If DLGresult = 1 Then
                SetCompositeBillingForContact()
                SetCompositeBillingForAllMatters()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Makes the double-clicked matter the current one, then opens its details window modally over
    ''' this window.
    ''' </summary>
    Private Sub TableView_RowDoubleClick(sender As Object, e As Xpf.Grid.RowDoubleClickEventArgs)
        SelectCompositeBillingMatter()
        ' The current matter is replaced only when its code is empty or differs from the chosen
        ' one, which avoids reloading the form for the same matter. When there is no current
        ' matter object at all, none is set, yet the details window still opens.
        If oMainWindow.moCurrentMatter IsNot Nothing Then
            If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                SetCurrentMatterAndFormFields(SelectedMatter)
            Else
                If oMainWindow.moCurrentMatter.MatterCode <> SelectedMatter Then
                    SetCurrentMatterAndFormFields(SelectedMatter)
                End If
            End If
        End If

        Dim win As New MatterDetailsWindow("")
        win.Owner = Window.GetWindow(Me)
        win.ShowDialog()

    End Sub
#End Region

#End Region

#Region "Groups"

    Private Sub bbOfficerDelete_ItemClick(sender As Object, e As Xpf.Bars.ItemClickEventArgs)

    End Sub

    ''' <summary>
    ''' Toggles the client's membership of a permission group by flipping the IsInGroup value stored
    ''' in the row. The edited value in the event is not read. The flipped value is then passed with
    ''' the group ID to ChangePermissionGroup for the current matter's client.
    ''' </summary>
    Private Sub tbvPermission_CellValueChanging(sender As Object, e As CellValueChangedEventArgs)
        If e IsNot Nothing Then
            If e.Row IsNot Nothing Then
                Dim drview As DataRowView = Nothing
                drview = TryCast(e.Row, DataRowView)
                If drview IsNot Nothing Then
                    If drview.Row IsNot Nothing Then
                        Dim gId As Integer = 0
                        Dim isInGroup As Integer
                        Try
                            ' If GroupID cannot be read, gId stays 0 and that 0 is still passed
                            ' on.
                            gId = drview.Row("GroupID")
                        Catch ex As Exception
                        End Try
                        Try
                            ' DBNull and any value other than "True" or "1" count as not in the
                            ' group and become "True" with flag 1. "True" and "1" become "False"
                            ' with flag 0.
                            If IsDBNull(drview.Row("IsInGroup")) Then
                                isInGroup = 1
                                Try
                                    drview.Row("IsInGroup") = "True"
                                Catch ex As Exception
                                End Try
                            Else
                                If drview.Row("IsInGroup").ToString() = "True" Then
                                    isInGroup = 0
                                    Try
                                        drview.Row("IsInGroup") = "False"
                                    Catch ex As Exception
                                    End Try
                                ElseIf drview.Row("IsInGroup").ToString() = "1" Then
                                    isInGroup = 0
                                    Try
                                        drview.Row("IsInGroup") = "False"
                                    Catch ex As Exception
                                    End Try
                                Else
                                    isInGroup = 1
                                    Try
                                        drview.Row("IsInGroup") = "True"
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Catch
                            ' If reading the stored value fails, the group is treated as removed,
                            ' with flag 0.
                            isInGroup = 0
                            Try
                                drview.Row("IsInGroup") = "False"
                            Catch ex As Exception
                            End Try
                        End Try
                        ChangePermissionGroup(oMainWindow.moCurrentMatter.ClientCode, gId, isInGroup)
                    End If
                End If
            End If

        End If
    End Sub

#End Region

#Region "Matter Security"
    ''' <summary>
    ''' Checking and unchecking both call the same update, which reads the checkbox state itself.
    ''' </summary>
    Private Sub chkApplyToNewMatters_Checked(sender As Object, e As RoutedEventArgs)
        UpdateApplyToNewMattersStatus()
    End Sub

    Private Sub chkApplyToNewMatters_Unchecked(sender As Object, e As RoutedEventArgs)
        UpdateApplyToNewMattersStatus()
    End Sub

    ''' <summary>
    ''' Saves the client's permission groups, then copies the security group settings to all matters
    ''' using the current matter code.
    ''' </summary>
    Private Sub btnApplyToAllMatters_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyToAllMatters.Click
        'First save the permission group information.
        Dim blnCheck As Boolean = SaveClientContactInfo()
        ' The matter-wide update runs only when the save reports success, so matters never get
        ' settings that were not stored.
        If blnCheck Then
            Try
                'Then, apply to existing matters.
                Dim params() As OleDbParameter = New OleDbParameter() _
                            {New OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)}

                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ApplySecuirtyGroupSettingsToAllMatters"), params, True)

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If


    End Sub
#End Region

#Region "ClientCHargeOutRateIndicator"
    ''' <summary>
    ''' Index 0 is treated as no particular charge group, so the button adds all handlers. Any other
    ''' choice shows the group's trimmed code in the caption and tooltip.
    ''' </summary>
    Private Sub lkChargeGroup_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        If lkChargeGroup.SelectedIndex = 0 Then
            btnAddExisting.Content = "All Handlers"
            btnAddExisting.ToolTip = "Add all existing Handlers"
        Else
            btnAddExisting.Content = String.Format("Add all {0} CG Handlers", lkChargeGroup.EditValue.ToString.Trim)
            btnAddExisting.ToolTip = String.Format("Add all {0} charge group handlers", lkChargeGroup.EditValue.ToString.Trim)
        End If
    End Sub

#End Region

#Region "General Class"

    ''' <summary>
    ''' Deletes every client charge-out rate after a Yes. With no visible rows, nothing is asked and
    ''' nothing is deleted.
    ''' </summary>
    Private Sub btnDeleteAllClientOutRateIndicator_Click(sender As Object, e As RoutedEventArgs)
        Dim DLGresult As Integer = 0

        If gcClientChargeOutRateIndicator.VisibleRowCount > 0 Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkin.GetResourceString("NoButton"))

            DLGresult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteAllMsg"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, buttons, Nothing, 1)

            If DLGresult = 1 Then
                DeleteAllClientChargeoutRates()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the birth date against the marriage date and then the deceased date. The first
    ''' failing check shows its message and stops; if all pass, the message is cleared.
    ''' </summary>
    Private Sub ddDateofBirth_EditValueChanged(sender As Object, e As EventArgs)

        If ddDateofBirth.EditValue Is Nothing Then
            Exit Sub
        End If
        ' A value whose text form is 22 characters long is left unchecked and keeps any earlier
        ' message.
        If ddDateofBirth.EditValue.ToString.Count = 22 Then
            Exit Sub
        End If

        If ddDateofBirth.EditValue > ddDateofMarriage.EditValue Then
            lblError.Content = ResCode.GetResourceString("MarriageDate")
            Exit Sub
        End If

        If ddDateofBirth.EditValue > ddDeceasedDate.EditValue Then
            lblError.Content = ResCode.GetResourceString("DeceasedDate")
            Exit Sub
        End If
        lblError.Content = ""

    End Sub

    ''' <summary>
    ''' Checks the marriage date against the birth date and then the deceased date, in that order.
    ''' The first failure wins; otherwise the message is cleared.
    ''' </summary>
    Private Sub ddDateofMarriage_EditValueChanged(sender As Object, e As EventArgs)

        If ddDateofMarriage.EditValue Is Nothing Then
            Exit Sub
        End If

        ' This early exit tests the picker's MaximumDate text length, not the entered date.
        If ddDateofMarriage.MaximumDate.ToString.Count = 22 Then
            Exit Sub
        End If

        If ddDateofBirth.EditValue > ddDateofMarriage.EditValue Then
            lblError.Content = ResCode.GetResourceString("MarriageDate")
            Exit Sub
        End If

        If ddDateofMarriage.EditValue > ddDeceasedDate.EditValue Then
            lblError.Content = ResCode.GetResourceString("MarriageDeceasedDate")
            Exit Sub
        End If
        lblError.Content = ""

    End Sub

    ''' <summary>
    ''' Checks the deceased date. The birth date check stops at once, but the later checks do not
    ''' stop.
    ''' </summary>
    Private Sub ddDeceasedDate_EditValueChanged(sender As Object, e As EventArgs)

        If ddDeceasedDate.EditValue Is Nothing Then
            Exit Sub
        End If

        If ddDeceasedDate.MaximumDate.ToString.Count = 22 Then
            Exit Sub
        End If

        If ddDateofBirth.EditValue > ddDeceasedDate.EditValue Then
            lblError.Content = ResCode.GetResourceString("DeceasedDate")
            Exit Sub
        End If

        ' The marriage-versus-deceased result is written first. A birth date after the marriage
        ' date then overwrites it, so that message takes priority when both fail.
        If ddDateofMarriage.EditValue > ddDeceasedDate.EditValue Then
            lblError.Content = ResCode.GetResourceString("MarriageDeceasedDate")
        Else
            lblError.Content = ""
        End If

        If ddDateofBirth.EditValue > ddDateofMarriage.EditValue Then
            lblError.Content = ResCode.GetResourceString("MarriageDate")
        End If

    End Sub

    ''' <summary>
    ''' Choosing a fee earner clears any validation message left by the date or marital status
    ''' handlers.
    ''' </summary>
    Private Sub lkFeeEarner_EditValueChanged(sender As Object, e As Xpf.Editors.EditValueChangedEventArgs)
        lblError.Content = ""
    End Sub

#End Region

    ''' <summary>
    ''' When the Save button is hidden, the window becomes read-only. Every listed panel stops
    ''' taking mouse input and focus, so none of its fields can be edited.
    ''' </summary>
    Private Sub oDlg_LoadComplete()

        If btnSave.Visibility = System.Windows.Visibility.Collapsed Then

            gGeneral.IsHitTestVisible = False
            gGeneral.Focusable = False
            gClientContact.IsHitTestVisible = False
            gClientContact.Focusable = False
            gNotes.IsHitTestVisible = False
            gNotes.Focusable = False
            gMatters.IsHitTestVisible = False
            gMatters.Focusable = False
            gCrossRef.IsHitTestVisible = False
            gCrossRef.Focusable = False
            gCategories.IsHitTestVisible = False
            gCategories.Focusable = False
            gCorporate.IsHitTestVisible = False
            gCorporate.Focusable = False
            gPersonal.IsHitTestVisible = False
            gPersonal.Focusable = False
            gLegalDetails.IsHitTestVisible = False
            gLegalDetails.Focusable = False
            gBillingDetails.IsHitTestVisible = False
            gBillingDetails.Focusable = False
            gPermission.IsHitTestVisible = False
            gPermission.Focusable = False
            gBankDetails.IsHitTestVisible = False
            gBankDetails.Focusable = False
            gClientHeaderInfo.IsHitTestVisible = False
            gClientHeaderInfo.Focusable = False
        End If

    End Sub

#Region "Tab Events"
    ''' <summary>
    ''' Opens on the Client Contacts tab when a caller asked for it through GoToTab.
    ''' </summary>
    Private Sub oDlg_Loaded(sender As Object, e As RoutedEventArgs)

        If GoToTab = "Client Contacts" Then
            dbContact.SelectedItem = tbClientContact
        End If

        ' The request is cleared so that a later load of the window does not jump to that tab
        ' again.
        GoToTab = String.Empty

    End Sub


#End Region
#Region "Duplicate Ribbonbar"

    ''' <summary>
    ''' Opens an email to the address in the focused Other Details row, with no attached document.
    ''' Convert.ToString turns a null cell into an empty string, so Trim does not fail on an empty
    ''' row.
    ''' </summary>
    Private Sub BIMail_ItemClick_1(sender As Object, e As Xpf.Bars.ItemClickEventArgs)
        Dim email As New DocumentProcessor
        email.Documents = New List(Of NSDocItem)
        email.OverrideSendTo = Convert.ToString(gcOtherDetails.GetFocusedRowCellValue("EmailAddress")).Trim
        email.DocumentEmail()
        email.Dispose()
    End Sub
#End Region

#Region "Print Ledger Costs "

    ''' <summary>
    ''' Opens the maintenance entry dialog to add a client print ledger cost. On OK it reloads the
    ''' list and selects the new entry.
    ''' </summary>
    Private Sub btnPrintLedgerCostsInsert_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim win As New MaintenanceEntryWindow("", "PrintLedgerCosts", "", "client", "", "", -1, 0, 0D, 0D)
            win.Owner = Window.GetWindow(Me)

            Dim DLGresult As Boolean? = win.ShowDialog()
            If DLGresult Then
                FetchPrintLedgerCosts()
                ' The new entry's code is read from the shared Category_Code on
                ' MaintenanceEntryWindow, which the dialog is expected to have set before closing.
                SelectPrintLedgerCostsItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits a print ledger cost only when exactly one row is selected. Zero or several selected
    ''' rows do nothing.
    ''' </summary>
    Private Sub btnPrintLedgerCostsChange_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.dxgPrintLedgerCosts.SelectedItems IsNot Nothing AndAlso Me.dxgPrintLedgerCosts.SelectedItems.Count = 1 Then
                Dim drView As DataRowView = DirectCast(Me.dxgPrintLedgerCosts.SelectedItems(0), DataRowView)
                If drView IsNot Nothing Then
                    If drView("RecordID") IsNot Nothing Then
                        ' Convert.ToInt32 throws on a DBNull RecordID; that error is caught and
                        ' logged below.
                        Dim RecordID As Integer = Convert.ToInt32(drView("RecordID"))
                        EditPrintLedgerCosts(RecordID)
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>Deletes the focused print ledger cost of the client, once confirmed (as the matter window does for the matter).</summary>
    Private Sub btnPrintLedgerCostsDelete_Click(sender As Object, e As RoutedEventArgs)
        ' The grid must have rows and a focused row before the user is asked anything.
        If dxgPrintLedgerCosts.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgPrintLedgerCosts.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        If Globals.ShowMessage(Me, ResCode.GetResourceString("DeletePrintLedgerCost"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, lstButtons, Nothing, 1) = 1 Then
            ' The record ID is passed as text along with "client", which scopes the delete to
            ' client-level costs. The list is reloaded afterwards so the removed row disappears.
            DBCode.FillDataSetWithoutTransactionStayConnected("DeletePrintLedgerCost", {Convert.ToString(oRow("RecordID")), "client"})
            FetchPrintLedgerCosts()
        End If
    End Sub

    ''' <summary>
    ''' On a left double-click with exactly one row selected, edits the row that was clicked. The
    ''' row comes from the hit info's row handle, which need not be the selected row.
    ''' </summary>
    Private Sub gcTVPrintLedgerCosts_RowDoubleClick(sender As Object, e As Xpf.Grid.RowDoubleClickEventArgs) Handles gcTVPrintLedgerCosts.RowDoubleClick

        If e.ChangedButton = MouseButton.Left Then
            If Me.dxgPrintLedgerCosts.GetSelectedRowHandles.Count = 1 Then
                Dim thi As TableViewHitInfo = Nothing
                Try
                    ' TryCast gives Nothing rather than throwing for another kind of hit info, and
                    ' in that case nothing is edited.
                    thi = TryCast(e.HitInfo, TableViewHitInfo)
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                If thi IsNot Nothing Then
                    EditPrintLedgerCosts(Convert.ToInt32(Me.dxgPrintLedgerCosts.GetCellValue(thi.RowHandle, "RecordID")))
                End If
            End If
        End If


    End Sub

#End Region

End Class
