' A WPF dialog that creates a matter, either for a client picked from a grid or for a new client
' typed into the wizard. The selected index of pvWizard drives the whole flow: ClickNext validates
' the current page and moves forward, ClickPrevious moves back, and each move enables only the
' target page item. Window_Loaded_1 calls LoadClientInfo, which fills every lookup from one
' multi-table data set. It also sets the flags that the validators and code generators read later,
' such as auto-numbered client codes, a mandatory branch, a required fee and a required invoice
' date. Finish runs SaveContactandMatter, which inserts the contact if needed, then the matter and
' its case-plan field values, then points the main window at the new matter and closes.
Imports KHWPFMatSearch.Classes
Imports DevExpress.Xpf
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports KHData
Imports KHCommonControls

''' <summary>
''' Page indices used by ClickNext and ClickPrevious: 0 welcome, 1 new or existing client, 2 new
''' client details, 3 matter details, 4 references and estimate fee, 5 case-plan fields, 6 final
''' step. An existing client skips page 2, and page 5 is skipped when the case-plan grid has no
''' rows.
''' </summary>
Public Class NewMatterWizard

    Implements IDialog

    Private dtdiary As Object
    ''' <summary>
    ''' Holds the field prompt dialog that EditUDF creates afresh for each edit; it is kept in a
    ''' field so its result can be read after ShowDialog returns.
    ''' </summary>
    Private WithEvents m_oMaintainOtherCaseDetail As UdfFieldPrompt = Nothing
    ''' <summary>
    ''' "Y" once table 6 of the wizard data flags client codes as auto-numbered; SaveContact then
    ''' offers the next free code instead of asking the user to change it.
    ''' </summary>
    Private IsAutoNumberClient As Char = "N"
    ''' <summary>
    ''' Read from table 14 only when table 11 has rows; ValidateMatter then insists on a branch.
    ''' </summary>
    Private IsBranchMandatory As Boolean = False
    ''' <summary>
    ''' Read from table 16 at load time. When True, ValidateMatter accepts a blank matter code, and
    ''' the existing-client lost-focus path always asks the database for a code.
    ''' </summary>
    Private AutoNumberIfBlank As Boolean = False
    Private _ClientName As String = String.Empty
    ''' <summary>
    ''' Taken from the ShowMatterCode setting, but only on the existing-client path through
    ''' ClickNext; the new-client path leaves it at its last value.
    ''' </summary>
    Private AllowMatterCodeManual As Boolean = False
    ''' <summary>
    ''' Case-plan fields for the chosen case plan. It is Nothing until LoadCasePlan first runs, it
    ''' is bound to gvCasePlan, and SaveMatter writes each value after the matter is inserted.
    ''' </summary>
    Private lUDFs As List(Of CasePlanField) = Nothing
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Used only as the starting value of the output parameter in SaveContact, where it fixes the
    ''' parameter's type as text.
    ''' </summary>
    Dim Result As String = ""
    ''' <summary>
    ''' Stays False until Window_Loaded_1, so page changes made while the window is still being
    ''' built do not toggle buttons or clear the error label.
    ''' </summary>
    Private IsControlGenerated As Boolean = False
    ''' <summary>
    ''' Receives its columns from LoadOtherCase.
    ''' </summary>
    Private dtOtherCase As New DataTable
    Private dtFetchUserVariable As New DataTable
    Private WithEvents m_oME As Window

    ''' <summary>
    ''' Returns the same resource text as CasePlanNullText.
    ''' </summary>
    Public ReadOnly Property ClientNullText As String
        Get
            Return ResCode.GetResourceString("SelectCasePlan", Globals.CaseLabel)

        End Get
    End Property

    ''' <summary>
    ''' Left empty, like the other IDialog hooks below; the wizard closes through CloseWizard or the
    ''' Escape key handler.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' nop
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' nop
    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        'do nothing
    End Sub


    ''' <summary>
    ''' Set from table 7 at load time; ValidateEstimateFee then rejects a blank or zero estimate
    ''' fee.
    ''' </summary>
    Private EstFeeRequired As Boolean = False
    ''' <summary>
    ''' Set from table 8 at load time; ValidateEstimateFee then requires an expected invoice date.
    ''' </summary>
    Private ExpInvoiceDateRequired As Boolean = False

    ''' <summary>
    ''' Builds the window, replaces the generic wording with the configured client, matter and case
    ''' terms, and switches the fee controls between fee-type mode and fixed-fee mode.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' In fee-type mode the estimate box holds the fee amount for the chosen type, so its label
        ' changes.
        If Globals.UseFeeTypes Then
            lblEstimateFeeLbl.Content = "Fee Amount"
        End If
        ' Add any initialization after the InitializeComponent() call.
        Me.Title = ResCode.GetResourceString("NewCaseMatter", Globals.CaseMatterLabel)
        lblWelcome.Content = ResCode.GetResourceString("ClientMatterWelcomeLabel", Globals.ClientLabel, Globals.MatterLabel)
        lblExplanation.Content = ResCode.GetResourceString("ClientMatterExplanationLabel", Globals.ClientLabel, Globals.MatterLabel)
        pvWizard.Header = ResCode.GetResourceString("NewMatterWizardLabel", Globals.CaseMatterLabel)
        rbExistingClient.Content = ResCode.GetResourceString("SelectExistingClientForMatter", Globals.ClientLabel, Globals.MatterLabel)
        rbNewClient.Content = ResCode.GetResourceString("SelectNewClientForMatter", Globals.ClientLabel, Globals.MatterLabel)
        lblMustEnterDescriptionForMatter.Content = ResCode.GetResourceString("MustEnterDescriptionForMatter", Globals.MatterLabel)
        lblMatterCode.Content = ResCode.GetResourceString("MatterCode", Globals.MatterLabel)
        txtMatterCode.NullText = ResCode.GetResourceString("MatterCodeNullText", Globals.MatterLabel)
        txtDescription.NullText = ResCode.GetResourceString("MatterDescriptionNullText", Globals.MatterLabel)
        lblFinish.Content = ResCode.GetResourceString("MatterWizardFinishLabel", Globals.MatterLabel)
        txtClientName.NullText = ResCode.GetResourceString("ClientNameNullText", Globals.ClientLabel)
        lblClientName.Content = ResCode.GetResourceString("ClientName", Globals.ClientLabel)
        txtMatterScreenClientName.NullText = ResCode.GetResourceString("ClientName", Globals.ClientLabel)
        chkCopyMatter.Content = ResCode.GetResourceString("CopyMatterDetails", Globals.MatterLabel)
        chkPrintMatterLabel.Content = ResCode.GetResourceString("PrintMatterLabel", Globals.MatterLabel)
        ' Only the grid column bound to BillingMatter gets a localized header. FieldName is
        ' checked for Nothing first because unbound columns have none.
        For Each _GridColumn As GridColumn In gvClientList.Columns
            If _GridColumn.FieldName IsNot Nothing Then
                If _GridColumn.FieldName.ToString = "BillingMatter" Then
                    _GridColumn.Header = ResCode.GetResourceString("BillingMatter", Globals.MatterLabel)
                End If
            End If
        Next
        ' The configured setting is converted to a month count. For example, a setting of 12 lets
        ' the user pick an expected date up to one year from today.
        deExpectedDate.MaxValue = Date.Today.AddMonths(KHCommonControls.SharedProc.GetConfigurationSetting("EstimateDateMaxLimit"))
        ' The outlay budget box reuses the estimate fee handlers, so both boxes share the same
        ' select-all-on-click behaviour and the same _GotFocus flag.
        AddHandler txtOutlayBudget.LostFocus, AddressOf txtEstimateFee_LostFocus
        AddHandler txtOutlayBudget.PreviewMouseLeftButtonUp, AddressOf txtEstimateFee_PreviewMouseLeftButtonUp

        ' Keeps typed descriptions within the width of the matters.Description column.
        txtDescription.MaxLength = Globals.GetTableColumnSize("matters", "Description")
        ' Fee-type mode hides the fixed-fee checkbox and shows the fee-type lookup. An asterisk
        ' marks it as required when the estimate fee must be entered at matter setup, which
        ' matches the check in ValidateEstimateFee.
        If Globals.UseFeeTypes Then
            chkFixedFee.Visibility = Windows.Visibility.Collapsed
            tbFeeType.Visibility = Windows.Visibility.Visible
            lueFeeType.Visibility = Windows.Visibility.Visible
            lueFeeType.ItemsSource = Globals.FeeTypes(False)
            If Globals.EstFeeRequiredatMatterSetup Then
                rFeeTypeRequired.Text = "*"
            Else
                rFeeTypeRequired.Text = ""
            End If
        Else
            chkFixedFee.Visibility = Windows.Visibility.Visible
            tbFeeType.Visibility = Windows.Visibility.Collapsed
            lueFeeType.Visibility = Windows.Visibility.Collapsed
        End If
        ' Gives the Next button initial focus on the welcome page.
        btnNext.Focus()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Called on close for the IDialog contract; its body is empty here.
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Leaving the client code box asks the database for a code built from whatever was typed,
    ''' through LoadClientCode.
    ''' </summary>
    Private Sub txtClientCode_LostFocus_1(sender As Object, e As System.Windows.RoutedEventArgs)
        LoadClientCode()
    End Sub

    ''' <summary>
    ''' The flag is set first so that later page changes update the buttons. Lookups are loaded
    ''' before the user can leave the welcome page.
    ''' </summary>
    Private Sub Window_Loaded_1(sender As Object, e As System.Windows.RoutedEventArgs)

        IsControlGenerated = True
        LoadClientInfo()
        btnPrevious.Visibility = Windows.Visibility.Collapsed
        btnFinish.Visibility = Windows.Visibility.Collapsed

        ' When the user has chosen not to see the welcome page again, one ClickNext moves straight
        ' to the client choice page.
        If GetSkipStepSettings() Then
            ClickNext()
        End If
    End Sub

    Private Sub btnFinish_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        ' IsClicked turns False only after a successful save in RedirecttoCaseDiary, so a Finish
        ' click that slips through afterwards does nothing.
        If IsClicked = True Then
            ' Disabled before saving so a second click cannot start a second insert.
            ' ChangeButttonVisiblity re-enables it on reaching page 6, and SaveContact re-enables
            ' it when the user accepts the next client code.
            btnFinish.IsEnabled = False

            SaveContactandMatter()
        End If
    End Sub

    ''' <summary>
    ''' Sets the buttons for pages 0 to 5 only. When the change comes from ClickNext or
    ''' ClickPrevious, ChangeButttonVisiblity runs afterwards and sets the final state, including
    ''' the page 6 state that this handler leaves untouched.
    ''' </summary>
    Private Sub pvWizard_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles pvWizard.SelectionChanged
        If IsControlGenerated Then
            If pvWizard.SelectedIndex = 0 Then
                btnPrevious.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 1 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 2 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 3 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 4 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 5 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Collapsed
            End If
            ' Any error from the page being left is cleared, so a message only describes the page
            ' now shown.
            ClearErrorMessage()
        End If
        ' Runs even before load. Reaching the new-client page while the existing-client option is
        ' still checked shows a hint instead of blocking.
        If pvWizard.SelectedIndex = 2 Then
            If rbExistingClient.IsChecked = True Then
                ErrorDisplay("Select new client to add contact")
            End If
        End If
    End Sub

    Private Sub btnPrevious_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        ClickPrevious()
    End Sub

    ''' <summary>
    ''' Each branch re-enables the target page item and disables the one being left, so only one
    ''' page can be selected at a time; the header is reset to match the page.
    ''' </summary>
    Private Sub ClickPrevious()
        ClearErrorMessage()
        If pvWizard.SelectedIndex = 1 Then
            pviWizardWelcomeScreen.IsEnabled = True
            pviWizardSelectClient.IsEnabled = False
            pvWizard.SelectedIndex = 0
            pvWizard.Header = ResCode.GetResourceString("NewMatterWizardLabel", Globals.CaseMatterLabel)
        ElseIf pvWizard.SelectedIndex = 2 Then
            pviWizardSelectClient.IsEnabled = True
            pviWizardNewClient.IsEnabled = False
            pvWizard.SelectedIndex = 1
            pvWizard.Header = ResCode.GetResourceString("NewOrExistingClient", Globals.ClientLabel)
        ElseIf pvWizard.SelectedIndex = 3 Then
            If rbExistingClient.IsChecked = True Then
                pviWizardSelectClient.IsEnabled = True
                pviWizardNewMatter.IsEnabled = False
                pvWizard.SelectedIndex = 1
                pvWizard.Header = ResCode.GetResourceString("NewOrExistingClient", Globals.ClientLabel)
            Else
                pviWizardNewClient.IsEnabled = True
                pviWizardNewMatter.IsEnabled = False
                pvWizard.SelectedIndex = 2
                pvWizard.Header = ResCode.GetResourceString("EnterClientDetails", Globals.ClientLabel)
            End If
        ElseIf pvWizard.SelectedIndex = 4 Then
            pviWizardNewMatter.IsEnabled = True
            pvWizard.SelectedIndex = 3
            pviWizardEstimateFee.IsEnabled = False
            pvWizard.Header = ResCode.GetResourceString("EnterMatterDescription", Globals.MatterLabel)
        ElseIf pvWizard.SelectedIndex = 5 Then
            pvWizard.SelectedIndex = 4
            pviWizardUDF.IsEnabled = False
            pviWizardEstimateFee.IsEnabled = True
            pvWizard.Header = "Ref. and Estimate Fee"
        ElseIf pvWizard.SelectedIndex = 6 Then
            If gvCasePlan.VisibleRowCount > 0 Then
                pviWizardUDF.IsEnabled = True
                pviWizardFinalStep.IsEnabled = False
                pvWizard.SelectedIndex = 5
                pvWizard.Header = ResCode.GetResourceString("ExtraCaseDetails", Globals.CaseLabel)
            Else
                pviWizardEstimateFee.IsEnabled = True
                pviWizardFinalStep.IsEnabled = False
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Estimate Fee"
            End If


        End If
        ChangeButttonVisiblity()
    End Sub
    Private Sub btnNext_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        ClickNext()
    End Sub
    ''' <summary>
    ''' Looks up the selected client's new-matter status through two output parameters and returns
    ''' whether a new matter is blocked; the caller uses the result as a condition. A missing or
    ''' DBNull status counts as allowed. Any warning text, or a block, is shown to the user in one
    ''' message.
    ''' </summary>
    Public Function DisallowNewMatter() As String
        Dim isNewMatterDisallowed As Boolean = True
        Dim warningMsg As String = String.Empty

        ' The initial values fix the parameter types: Boolean for the block flag and text for the
        ' warning.
        Dim pDisallowNewMatter As New OleDb.OleDbParameter("@Result", isNewMatterDisallowed)
        Dim pWarningMsg As New OleDb.OleDbParameter("@WarningMsg", warningMsg)


        Dim clientcode As String = FetchContactCode()
        Dim params() As OleDb.OleDbParameter = _
           {New OleDb.OleDbParameter("@ClientCode", clientcode), pDisallowNewMatter, pWarningMsg}
        pDisallowNewMatter.Direction = ParameterDirection.Output
        pWarningMsg.Direction = ParameterDirection.Output
        ' Output buffers of 10 and 500 characters; a longer warning would not fit in the
        ' 500-character buffer.
        pDisallowNewMatter.Size = 10
        pWarningMsg.Size = 500
        ' The scalar result is ignored; only the two output parameters are read.
        moKHD.ExecuteScalar(ResCode.GetSQLStatement("FetchClientDisallowNewMatterStatus"), params, True)
        If pDisallowNewMatter Is Nothing Then
            Return False
        ElseIf IsDBNull(pDisallowNewMatter.Value) Then
            Return False
        Else
            isNewMatterDisallowed = CBool(pDisallowNewMatter.Value)
            warningMsg = Convert.ToString(pWarningMsg.Value)

            Dim BlackListMsg As String = String.Empty
            If isNewMatterDisallowed Then
                BlackListMsg = "This client is in blacklist, hence new matter cannot be created."
            End If

            ' A warning on its own shows the message but returns False, so the wizard carries on.
            ' Only a blocked client stops ClickNext, and in that case the blacklist sentence is
            ' added to the message.
            If warningMsg <> String.Empty Or isNewMatterDisallowed Then
                Dim icons As New List(Of String)
                icons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Nothing, ResCode.GetResourceString("DisallowNewMatter", warningMsg, BlackListMsg), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, icons, Nothing, 1)
            End If

            Return isNewMatterDisallowed
        End If

    End Function
    ''' <summary>
    ''' Validates the current page before moving on; a failed check leaves the index unchanged or
    ''' lets the validator jump to the failing page. ChangeButttonVisiblity runs at the end in every
    ''' case.
    ''' </summary>
    Private Sub ClickNext()
        ClearErrorMessage()
        If pvWizard.SelectedIndex = 0 Then
            pviWizardWelcomeScreen.IsEnabled = False
            pviWizardSelectClient.IsEnabled = True
            pvWizard.SelectedIndex = 1
            pvWizard.Header = ResCode.GetResourceString("NewOrExistingClient", Globals.ClientLabel)

        ElseIf pvWizard.SelectedIndex = 1 Then
            ' For an existing client the blacklist check comes first. Moving on then needs at
            ' least one visible row in the client grid.
            If rbExistingClient.IsChecked = True Then
                If DisallowNewMatter() Then
                    Exit Sub
                End If

                If gvClientList.VisibleRowCount > 0 Then
                    pviWizardSelectClient.IsEnabled = False
                    pviWizardNewMatter.IsEnabled = True
                    pvWizard.SelectedIndex = 3
                    pvWizard.Header = ResCode.GetResourceString("EnterMatterDescription", Globals.MatterLabel)
                    ' Reads the ShowMatterCode setting to decide whether the matter code column is
                    ' shown and typed by the user.
                    Dim params() As OleDb.OleDbParameter = _
                    {New OleDb.OleDbParameter(" @keyname", "ShowMatterCode")}
                    Dim dtSettings As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ReportGetSettings"), params)
                    If dtSettings.Rows.Count > 0 Then
                        ' The setting text is converted to a Boolean here and consulted later by
                        ' txtMatterCode_LostFocus.
                        AllowMatterCodeManual = dtSettings.Rows(0).Item(0).ToString.Trim
                        If dtSettings.Rows(0).Item(0).ToString.Trim = "True" Then
                            Dim params_check() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", ""), New OleDb.OleDbParameter("@MatterCode", ""), New OleDb.OleDbParameter("@MatterLen", "True")}
                            ' Passing MatterLen "True" with blank codes asks CheckMatterCode for
                            ' the code length, which is stored for left-padding. The mask then
                            ' allows up to MaxMatterCodeLen digits; a value of "4" gives
                            ' [0-9]{0,4}.
                            _MatterLen = CStr(moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), params_check, True))
                            txtMatterCode.MaskType = Editors.MaskType.RegEx
                            txtMatterCode.Mask = "[0-9]{0," + MaxMatterCodeLen + "}"
                            txtMatterCode.Text = ""
                        Else
                            ' With manual codes off, the code input and its spacer column collapse
                            ' to zero width, and ValidateMatter's code check no longer applies
                            ' because SpCode is not visible.
                            SpCode.Visibility = Windows.Visibility.Collapsed
                            ColumnMatterCode.Width = New Windows.GridLength(0)
                            ColumnEmptySpace.Width = New Windows.GridLength(0)
                        End If
                    End If

                    lblError.Content = ""
                Else
                    ' No clients are listed, so the wizard stays on page 1 with a prompt to pick
                    ' one.
                    lblError.Content = ResCode.GetResourceString("SelectClient", Globals.ClientLabel, Globals.MatterLabel)
                    lblError.Visibility = Windows.Visibility.Visible
                End If
            Else
                pviWizardSelectClient.IsEnabled = False
                pviWizardNewClient.IsEnabled = True
                pvWizard.SelectedIndex = 2
                pvWizard.Header = ResCode.GetResourceString("EnterClientDetails", Globals.ClientLabel)
            End If
        ElseIf pvWizard.SelectedIndex = 2 Then
            ' Moving focus into the code box and straight out again lets its lost-focus handling
            ' run before ValidateContact checks the code.
            If txtClientCode.Text = String.Empty Then
                txtClientCode.Focus()
                txtClientName.Focus()
            End If
            ' Same matter-code setup as the existing-client branch, without storing
            ' AllowMatterCodeManual.
            If ValidateContact() Then
                pviWizardNewClient.IsEnabled = False
                pviWizardNewMatter.IsEnabled = True
                pvWizard.SelectedIndex = 3
                pvWizard.Header = ResCode.GetResourceString("EnterMatterDescription", Globals.MatterLabel)
                Dim params() As OleDb.OleDbParameter = _
                {New OleDb.OleDbParameter(" @keyname", "ShowMatterCode")}
                Dim dtSettings As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ReportGetSettings"), params)
                If dtSettings.Rows.Count > 0 Then
                    If dtSettings.Rows(0).Item(0).ToString.Trim = "True" Then
                        Dim params_check() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", ""), New OleDb.OleDbParameter("@MatterCode", ""), New OleDb.OleDbParameter("@MatterLen", "True")}
                        _MatterLen = CStr(moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), params_check, True))
                        txtMatterCode.MaskType = Editors.MaskType.RegEx
                        txtMatterCode.Mask = "[0-9]{0," + MaxMatterCodeLen + "}"
                        txtMatterCode.Text = ""
                    Else
                        SpCode.Visibility = Windows.Visibility.Collapsed
                        ColumnMatterCode.Width = New Windows.GridLength(0)
                        ColumnEmptySpace.Width = New Windows.GridLength(0)
                    End If
                End If
            End If


            ' Copies the typed client name to the matter page, even when validation kept the
            ' wizard on this page.
            txtMatterScreenClientName.Text = txtClientName.Text
        ElseIf pvWizard.SelectedIndex = 3 Then
            If ValidateMatter() Then
                pviWizardNewMatter.IsEnabled = False
                pviWizardEstimateFee.IsEnabled = True
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Ref. and Estimate Fee"
            End If
        ElseIf pvWizard.SelectedIndex = 4 Then
            ' After the fee checks pass, the wizard goes to the case-plan field page only when the
            ' grid has rows; otherwise it jumps to the final page.
            If ValidateEstimateFee() Then
                pviWizardEstimateFee.IsEnabled = False
                If gvCasePlan.VisibleRowCount > 0 Then
                    pviWizardUDF.IsEnabled = True
                    pvWizard.SelectedIndex = 5
                    pvWizard.Header = ResCode.GetResourceString("ExtraCaseDetails", Globals.CaseLabel)
                Else
                    pviWizardEstimateFee.IsEnabled = False
                    pviWizardFinalStep.IsEnabled = True
                    pvWizard.SelectedIndex = 6
                End If
            End If
        ElseIf pvWizard.SelectedIndex = 5 Then
            ' Case-plan field values need no validation here; they are saved as typed.
            pviWizardUDF.IsEnabled = False
            pviWizardFinalStep.IsEnabled = True
            pvWizard.SelectedIndex = 6
            pvWizard.Header = ResCode.GetResourceString("CompletingAddCaseWizard", Globals.ClientLabel, Globals.MatterLabel)
        End If
        ChangeButttonVisiblity()
    End Sub
    Private Sub cmbCasePlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbCasePlan.SelectedIndexChanged
        ' Changing the case plan replaces the field list, so values entered for the previous plan
        ' are dropped.
        LoadCasePlan()
    End Sub
    Private Sub gvCasePlan_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles gvCasePlan.MouseDoubleClick
        If e.ChangedButton = Input.MouseButton.Left Then
            EditUDF()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the estimate fee and outlay budget boxes. It is True after either box loses focus,
    ''' so the next click in a box selects its whole text.
    ''' </summary>
    Private _GotFocus As Boolean = True

    Private Sub txtEstimateFee_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtEstimateFee.LostFocus
        _GotFocus = True
    End Sub

    ''' <summary>
    ''' The first click after focus arrives selects all the text. Later clicks widen a partial
    ''' selection to all of it, or leave the caret alone when nothing is selected, so the user can
    ''' still place the cursor.
    ''' </summary>
    Private Sub txtEstimateFee_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtEstimateFee.PreviewMouseLeftButtonUp
        If _GotFocus Then
            Dim tb As Editors.TextEdit = TryCast(sender, Editors.TextEdit)
            tb.SelectAll()
            _GotFocus = False
        Else
            Dim tb As Editors.TextEdit = TryCast(sender, Editors.TextEdit)
            If tb.SelectionLength > 0 Then
                tb.SelectAll()
            Else
                tb.SelectionLength = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Digit count returned by CheckMatterCode with MatterLen "True", kept as text and converted
    ''' when padding.
    ''' </summary>
    Private _MatterLen As String
    ''' <summary>
    ''' Maximum matter number length from table 10, used as the upper bound in the matter code mask.
    ''' </summary>
    Dim MaxMatterCodeLen As String

    Private Sub txtMatterCode_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtMatterCode.LostFocus

        ' Pads a short, non-empty code with zeros. For example, with _MatterLen "4", "7" becomes
        ' "0007"; an empty box is left empty.
        If (txtMatterCode.Text.Length < CDbl(_MatterLen) And txtMatterCode.Text.Length > 0) Then
            txtMatterCode.Text = txtMatterCode.Text.PadLeft(CInt(_MatterLen), "0")
        End If

        ' For an existing client, CheckMatterCode is asked to generate or check a code. It is
        ' always asked when manual codes are off or AutoNumberIfBlank is True; otherwise it is
        ' asked only when something was typed.
        If rbNewClient.IsChecked = False Then
            Dim failureString As String = String.Empty
            Dim ClientCode As String = FetchContactCode()
            If AllowMatterCodeManual Then
                If AutoNumberIfBlank Then
                    MatterCodeGenerateorChkManualMatterCode(ClientCode)
                Else
                    If Not txtMatterCode.Text = String.Empty Then
                        MatterCodeGenerateorChkManualMatterCode(ClientCode)
                    End If
                End If
            Else
                MatterCodeGenerateorChkManualMatterCode(ClientCode)
            End If
        Else
            ' For a new client, an all-zero code is replaced by 1. For example, with _MatterLen
            ' "4", "0000" becomes "1" and then "0001".
            Dim _checkitzero As Short = 0
            If txtMatterCode.Text = _checkitzero.ToString.PadLeft(CInt(_MatterLen), "0") Then
                txtMatterCode.Text = _checkitzero + 1
                txtMatterCode.Text = txtMatterCode.Text.PadLeft(CInt(_MatterLen), "0")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the typed code to CheckMatterCode and reads its scalar result. A numeric result that
    ''' is not zero, such as "0005", divides to 2.5, which CBool treats as True, so it is shown as
    ''' the code and the error is cleared. Zero divides to 0, giving False, and nothing changes.
    ''' Non-numeric text cannot be divided, so the catch shows that text as the error and empties
    ''' the box.
    ''' </summary>
    Private Sub MatterCodeGenerateorChkManualMatterCode(ByVal ClientCode As String)
        Dim params() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", ClientCode), New OleDb.OleDbParameter("@MatterCode", txtMatterCode.Text), New OleDb.OleDbParameter("@MatterLen", "False")}
        Dim result As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), params, True)
        Try
            If CBool(result / 2) Then
                txtMatterCode.Text = result
                ErrorDisplay("")
            End If
        Catch ex As Exception
            ErrorDisplay(result)
            txtMatterCode.Text = ""
        End Try
    End Sub

    Private Sub dxggvClientList_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Clicking in the client grid implies choosing an existing client.
        rbExistingClient.IsChecked = True
    End Sub
    Private Sub btnClearBranch_Click(sender As Object, e As RoutedEventArgs)
        lkBranch.EditValue = ""
    End Sub
    ''' <summary>
    ''' Asks WizFetchContactCode for a client code from the typed prefix, with outputs of 8 and 100
    ''' characters. An error text longer than one character or a blank result empties the box;
    ''' otherwise the code is shown in upper case. An error value other than "0" is displayed, so
    ''' "0" means no error. A DBNull output makes CStr throw, which is logged and leaves the rest
    ''' unchanged.
    ''' </summary>
    Public Sub LoadClientCode()

        Dim Result As String = ""
        Dim ErrorMessage As String = ""
        Dim pResult As New OleDb.OleDbParameter("@Result", Result)
        Dim pError As New OleDb.OleDbParameter("@Error", ErrorMessage)
        Try
            Dim objParms() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCodePrefix", txtClientCode.Text), pResult, pError}
            pResult.Size = 8
            pResult.Direction = ParameterDirection.Output
            pError.Size = 100
            pError.Direction = ParameterDirection.Output
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizFetchContactCode"), objParms, True)

            Result = CStr(pResult.Value)
            ErrorMessage = CStr(pError.Value)

            If ErrorMessage.Length > 1 Then
                txtClientCode.Text = String.Empty
            Else
                If Result.Trim.Length() = 0 Then
                    txtClientCode.Text = String.Empty
                Else
                    txtClientCode.Text = Result.ToUpper
                End If
            End If

            If ErrorMessage <> "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Content = ErrorMessage
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the five columns to dtOtherCase; a second call on the same table would fail because
    ''' DataTable rejects duplicate column names.
    ''' </summary>
    Public Sub LoadOtherCase()
        dtOtherCase.Columns.Add("FilePrefixValue", GetType(String))
        dtOtherCase.Columns.Add("FileName", GetType(String))
        dtOtherCase.Columns.Add("TextValue", GetType(String))
        dtOtherCase.Columns.Add("NumericValue", GetType(Integer))
        dtOtherCase.Columns.Add("DateValue", GetType(String))
    End Sub
    ''' <summary>
    ''' Loads all wizard lookups for the current handler in one call and reads each table by
    ''' position. Table 0 holds the clients, 1 the fee earners for both combos, 2 partners, 3
    ''' departments, 4 work types, 5 case plans, and 6 the reference prompts and client auto-number
    ''' flag. Tables 7 and 8 hold fee and date flags, 9 and 10 code lengths, 11 to 14 branch data,
    ''' 15 file colours and 16 AutoNumberIfBlank. An empty table leaves its control unbound.
    ''' </summary>
    Public Sub LoadClientInfo()
        Dim ds As DataSet = New DataSet
        Try

            Dim paramlc() As OleDb.OleDbParameter = _
                  {New OleDb.OleDbParameter("@LoginHandlerCode", CurrentUser.msCurrentHandler)}

            ds = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("WizFetchMatterWizardData"), paramlc, True)
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    gvClientList.ItemsSource = ds.Tables(0)
                End If
                If ds.Tables(1).Rows.Count > 0 Then
                    cmbFeeEarner.ItemsSource = ds.Tables(1)
                    cmbClientFeeEarner.ItemsSource = ds.Tables(1)
                End If
                If ds.Tables(2).Rows.Count > 0 Then
                    cmbPartner.ItemsSource = ds.Tables(2)
                End If
                If ds.Tables(3).Rows.Count > 0 Then
                    cmbDepartment.ItemsSource = ds.Tables(3)
                End If
                If ds.Tables(4).Rows.Count > 0 Then
                    cmbWorkType.ItemsSource = ds.Tables(4)
                End If
                If ds.Tables(5).Rows.Count > 0 Then
                    cmbCasePlan.ItemsSource = ds.Tables(5)
                End If

                If ds.Tables(6).Rows.Count > 0 Then
                    ' A blank prompt falls back to a fixed caption such as "REF 1", and the box's
                    ' hint text is built from whichever caption results.
                    lblFileReference.Content = IIf(String.IsNullOrEmpty(ds.Tables(6).Rows(0).Item("UserPrompt1").ToString.Trim), "REF 1", ds.Tables(6).Rows(0).Item("UserPrompt1").ToString)
                    txtFileReference.NullText = "Enter " + lblFileReference.Content.ToString
                    lblUserReference2.Content = IIf(String.IsNullOrEmpty(ds.Tables(6).Rows(0).Item("UserPrompt2").ToString.Trim), "REF 2", ds.Tables(6).Rows(0).Item("UserPrompt2").ToString)
                    txtUserReference2.NullText = "Enter " + lblUserReference2.Content.ToString
                    lblUserReference3.Content = IIf(String.IsNullOrEmpty(ds.Tables(6).Rows(0).Item("UserPrompt3").ToString.Trim), "REF 3", ds.Tables(6).Rows(0).Item("UserPrompt3").ToString)
                    txtUserReference3.NullText = "Enter " + lblUserReference3.Content.ToString
                    lblYourReference.Content = IIf(String.IsNullOrEmpty(ds.Tables(6).Rows(0).Item("YourRef").ToString.Trim), "Your Ref", ds.Tables(6).Rows(0).Item("YourRef").ToString)
                    txtYourReference.NullText = "Enter " + lblYourReference.Content.ToString
                End If
                If ds.Tables(6).Rows.Count > 0 Then
                    ' Column 3 of the same row set to "Y" locks the client code box and fills it
                    ' at once through LoadClientCode with an empty prefix.
                    If ds.Tables(6).Rows(0).Item(3).ToString = "Y" Then
                        IsAutoNumberClient = "Y"
                        txtClientCode.IsEnabled = False
                        LoadClientCode()
                    End If
                End If
                If ds.Tables(7).Rows.Count > 0 Then
                    EstFeeRequired = CBool(ds.Tables(7).Rows(0).Item("EstFeeRequiredMatterSetup").ToString)
                    If EstFeeRequired Then
                        lblEstimateFee.Visibility = Windows.Visibility.Visible
                    Else
                        lblEstimateFee.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If ds.Tables(8).Rows.Count > 0 Then
                    ExpInvoiceDateRequired = CBool(ds.Tables(8).Rows(0).Item("ExpInvoiceDateRequiredAtMatterSetup").ToString)
                    If ExpInvoiceDateRequired Then
                        lblExpInvoiceDate.Visibility = Windows.Visibility.Visible
                    Else
                        lblExpInvoiceDate.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
                If ds.Tables(9).Rows.Count > 0 Then
                    ' The maximum client code length also bounds the mask. For example, 8 gives
                    ' [a-zA-Z0-9 ]{0,8}: letters, digits and spaces, up to 8 characters.
                    txtClientCode.MaxLength = ds.Tables(9).Rows(0).Item("MaxCLCode").ToString
                    Dim regexClientCode As String = "[a-zA-Z0-9 ]{0," + txtClientCode.MaxLength.ToString + "}"
                    txtClientCode.MaskType = Editors.MaskType.RegEx
                    txtClientCode.Mask = regexClientCode
                End If
                If ds.Tables(10).Rows.Count > 0 Then
                    MaxMatterCodeLen = ds.Tables(10).Rows(0).Item("MaxMatNum").ToString
                End If
                If ds.Tables(11).Rows.Count > 0 Then
                    lkBranch.ItemsSource = Globals.ActiveBranches("")
                    ' The mandatory-branch flag comes from table 14, read only inside this block,
                    ' and table 12 supplies the handler's default branch.
                    IsBranchMandatory = CBool(ds.Tables(14).Rows(0).Item(0).ToString)
                    If IsBranchMandatory Then
                        lblBranch.Visibility = Windows.Visibility.Visible
                    Else
                        lblBranch.Visibility = Windows.Visibility.Collapsed
                    End If
                    If ds.Tables(12).Rows.Count > 0 Then
                        lkBranch.EditValue = ds.Tables(12).Rows(0).Item("Branch").ToString.Trim
                    End If
                End If

                If ds.Tables(13).Rows.Count > 0 Then
                    lkSecretary.ItemsSource = ds.Tables(13)
                End If

                If ds.Tables(15).Rows.Count > 0 Then
                    ' Two display columns are added and filled per row, giving a colour code
                    ' string and an ARGB integer for the file colour lookup.
                    ds.Tables(15).Columns.Add("BackgroundColour", Type.GetType("System.String"))
                    ds.Tables(15).Columns.Add("BackgroundColourInt", Type.GetType("System.Int32"))
                    For Each row As Object In ds.Tables(15).Rows
                        Dim colour As System.Drawing.Color
                        Dim backgroundInt As Integer
                        If IsDBNull(row.Item("RGBColour")) Then
                            ' A null RGB value is passed to Globals.GetColour as -1.
                            backgroundInt = -1
                        Else
                            backgroundInt = CInt(row.Item("RGBColour"))
                        End If

                        colour = Globals.GetColour(CStr(row.item("FileDescription")), backgroundInt)
                        row.item("BackgroundColour") = Globals.GetColourCode(colour)
                        colour = Globals.GetColour(CStr(row.item("FileDescription")), backgroundInt)
                        row.Item("BackgroundColourInt") = colour.ToArgb()
                    Next
                    lkFileColour.ItemsSource = ds.Tables(15)

                End If

            End If
            ' Runs whether or not any tables came back. Table 16 is read outside the table-count
            ' check, so a shorter data set throws here; the catch logs it and keeps whatever was
            ' already set.
            LoadOtherCase()
            AutoNumberIfBlank = CBool(ds.Tables(16).Rows(0).Item("AutoNumberIfBlank").ToString)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An existing client needs only a valid matter. A new client needs a valid contact and matter,
    ''' and SaveContact must return 1, once per client code, before the matter is saved. On any failure the wizard stays
    ''' open.
    ''' </summary>
    Public Sub SaveContactandMatter()

        Try
            ' Processing starts with this Globals call before any validation.
            Globals.FWDoEvents()

            If rbExistingClient.IsChecked Then
                If ValidateMatter() Then
                    If SaveMatter() Then
                        ' SaveMatter sets _AssignFECode from its output parameter; a non-empty
                        ' value triggers this information message before the redirect.
                        If _AssignFECode <> String.Empty Then
                            Dim icons As New List(Of String)
                            icons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseImportEmptyFEMsg", Globals.CaseLabel), ResCode.GetResourceString("NewCase", Globals.CaseLabel), MessageDialog.IconType.Information, icons, Nothing, 1)
                        End If

                        RedirecttoCaseDiary()
                    End If
                End If
            Else
                If ValidateContact() Then
                    If ValidateMatter() Then
                        ' OrElse skips SaveContact when this client code was already inserted on
                        ' an earlier Finish. For example, if contact C001 was saved but the matter
                        ' failed, a second Finish with C001 goes straight to SaveMatter instead of
                        ' inserting the contact again.
                        If txtClientCode.Text = _SavedClientCode OrElse SaveContact() = 1 Then
                            _SavedClientCode = txtClientCode.Text
                            If SaveMatter() Then
                                If _AssignFECode <> String.Empty Then
                                    Dim icons As New List(Of String)
                                    icons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseImportEmptyFEMsg", Globals.CaseLabel), ResCode.GetResourceString("NewCase", Globals.CaseLabel), MessageDialog.IconType.Information, icons, Nothing, 1)
                                End If
                                RedirecttoCaseDiary()
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only after a successful save. The flag blocks further Finish handling, the main
    ''' window's current matter is re-applied, the main view switches and the wizard closes.
    ''' </summary>
    Private Sub RedirecttoCaseDiary()
        IsClicked = False
        Globals.SetCurrentMatterAndFormFields(Globals.oMainWindow.moCurrentMatter.MatterCode)
        Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
        CloseWizard()
    End Sub

    ''' <summary>
    ''' Inserts the new contact through WizInsertNewContact and returns the numeric output;
    ''' SaveContactandMatter treats 1 as success. An empty fee earner selection is sent as an empty
    ''' string.
    ''' </summary>
    Public Function SaveContact() As Integer
        Dim pResult As New OleDb.OleDbParameter("@Result", Result)

        Dim Save() As OleDb.OleDbParameter = _
               {New OleDb.OleDbParameter("@Code", txtClientCode.Text), _
                New OleDb.OleDbParameter("@Name", txtClientName.Text), _
                New OleDb.OleDbParameter("@Address", txtAddress.Text), _
                New OleDb.OleDbParameter("@Salut", txtSalutation.Text),
                New OleDb.OleDbParameter("@Tel", txtTelephone.Text),
                New OleDb.OleDbParameter("@Mobile", txtMobile.Text),
                New OleDb.OleDbParameter("@Fax", txtFax.Text),
                New OleDb.OleDbParameter("@Email", txtEmail.Text),
                New OleDb.OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue)),
                New OleDb.OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked),
                New OleDb.OleDbParameter("@SecondaryEmail", txtSecondaryEmail.Text),
                New OleDb.OleDbParameter("@RSINo", txtContactPPSNo.Text),
                New OleDb.OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler),
                pResult
               }
        pResult.Size = 8
        pResult.Direction = ParameterDirection.Output
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizInsertNewContact"), Save, True)

        ' The output text is converted with CInt; an empty output throws, and the exception
        ' reaches the catch in SaveContactandMatter.
        Dim returnValue = CInt(pResult.Value.ToString)
        If returnValue = 2 Then 'error
            ' A result of 2 with auto-numbered codes offers the next code. When ShowMessage
            ' returns 1, a fresh code is loaded and Finish is re-enabled for a retry. With manual
            ' codes the user is told to change the code, and Finish stays disabled until page 6 is
            ' reached again.
            If IsAutoNumberClient = "Y" Then
                Dim icons As New List(Of String)
                icons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                icons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim returnGet As Integer = Globals.ShowMessage(Nothing, ResCode.GetResourceString("ConfirmNextClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, icons, Nothing, 1)
                If returnGet = 1 Then
                    LoadClientCode()
                    btnFinish.IsEnabled = True
                End If
            Else
                Dim icons As New List(Of String)
                icons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Nothing, ResCode.GetResourceString("ChangeClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, icons, Nothing, 1)
            End If
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Fee earner code returned by WizInsertNewMatter; when it is non-empty the user is told after
    ''' saving.
    ''' </summary>
    Private _AssignFECode As String = ""
    ''' <summary>
    ''' Client code of the contact already inserted in this wizard session, so a retry does not
    ''' insert it twice.
    ''' </summary>
    Private _SavedClientCode As String = String.Empty
    ''' <summary>
    ''' True until a save succeeds; btnFinish_Click_1 does nothing once it is False.
    ''' </summary>
    Private IsClicked As Boolean = True
    ''' <summary>
    ''' Inserts the matter, then its case-plan fields. It returns False when the code limit is
    ''' hit or no matter code comes back. An exception is logged, and False is returned.
    ''' </summary>
    Public Function SaveMatter() As Boolean
        Dim returnvalue As Boolean = True
        Try
            Dim Client As String
            Dim pSaveMatterResult As String = String.Empty
            Dim pSaveMatterResult1 As New OleDb.OleDbParameter("@SaveMatterResult", pSaveMatterResult)

            ' An existing client's code comes from the grid selection through FetchContactCode; a
            ' new client's code comes from the text box.
            If rbExistingClient.IsChecked Then
                Client = FetchContactCode()
            Else
                Client = txtClientCode.Text
            End If
            ' A blank matter code is generated by CheckMatterCode. A result of "0000" is reported
            ' as the code limit being reached: the box is cleared and nothing is inserted.
            If txtMatterCode.Text = "" Then
                Dim params1() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", Client), New OleDb.OleDbParameter("@MatterCode", txtMatterCode.Text), New OleDb.OleDbParameter("@MatterLen", "False")}
                txtMatterCode.Text = CStr(moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), params1, True))
                If txtMatterCode.Text = "0000" Then
                    Dim icons As New List(Of String)
                    icons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MatterCodeExceedLimit", Globals.MatterLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, icons, Nothing, 1)
                    txtMatterCode.Text = ""
                    returnvalue = False
                    Return returnvalue
                End If
            End If

            Dim pAssignedFE As OleDb.OleDbParameter = New OleDb.OleDbParameter("@ResultFECode", "")
            ' The four anti-money-laundering settings are read once; a missing value becomes an
            ' empty string so each parameter always has text.
            Dim _MoneyLaunderingDept As String = moKHD.GetSAMValue("Money Laundering", "Dept")
            If String.IsNullOrEmpty(_MoneyLaunderingDept) Then
                _MoneyLaunderingDept = String.Empty
            End If
            Dim _MoneyLaunderingFeeEarner As String = moKHD.GetSAMValue("Money Laundering", "FeeEarner")
            If String.IsNullOrEmpty(_MoneyLaunderingFeeEarner) Then
                _MoneyLaunderingFeeEarner = String.Empty
            End If
            Dim _MoneyLaunderingWorkType As String = moKHD.GetSAMValue("Money Laundering", "WorkType")
            If String.IsNullOrEmpty(_MoneyLaunderingWorkType) Then
                _MoneyLaunderingWorkType = String.Empty
            End If
            Dim _MoneyLaunderingCasePlan As String = moKHD.GetSAMValue("Money Laundering", "CasePlan")
            If String.IsNullOrEmpty(_MoneyLaunderingCasePlan) Then
                _MoneyLaunderingCasePlan = String.Empty
            End If
            ' The combo EditValue calls assume ValidateMatter has already rejected empty
            ' selections. A blank estimate or outlay becomes 0.0. A blank expected date becomes
            ' DBNull; otherwise the date is sent as eight digits, year then month then day.
            Dim Save() As OleDb.OleDbParameter = _
                   {New OleDb.OleDbParameter("@ClientCode", Client), _
                   New OleDb.OleDbParameter("@MatterCode1", txtMatterCode.Text.Trim),
                    New OleDb.OleDbParameter("@Description", txtDescription.Text),
                    New OleDb.OleDbParameter("@FeeEarnerCode", cmbFeeEarner.EditValue.ToString),
                    New OleDb.OleDbParameter("@PartnerCode", cmbPartner.EditValue.ToString),
                    New OleDb.OleDbParameter("@DepartmentCode", cmbDepartment.EditValue.ToString),
                    New OleDb.OleDbParameter("@WorkType", cmbWorkType.EditValue.ToString),
                    New OleDb.OleDbParameter("@CasePlan", cmbCasePlan.EditValue.ToString),
                    New OleDb.OleDbParameter("@OldReference", txtOldReference.Text),
                    New OleDb.OleDbParameter("@YourReference", txtYourReference.Text),
                    New OleDb.OleDbParameter("@FileReference", txtFileReference.Text),
                    New OleDb.OleDbParameter("@UserReference2", txtUserReference2.Text),
                    New OleDb.OleDbParameter("@UserReference3", txtUserReference3.Text),
                    New OleDb.OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler),
                    New OleDb.OleDbParameter("@EstimateFee", IIf(txtEstimateFee.Text = "", 0.0, txtEstimateFee.Text)),
                   New OleDb.OleDbParameter("@ExpectedDate", IIf(deExpectedDate.Text = "", DBNull.Value, deExpectedDate.DateTime.ToString("yyyyMMdd"))),
                   New OleDb.OleDbParameter("@OutlayBudget", IIf(txtOutlayBudget.Text = "", 0.0, txtOutlayBudget.Text)),
                  New OleDb.OleDbParameter("@IsFixedFee", (chkFixedFee.IsChecked.GetValueOrDefault())),
                   New OleDb.OleDbParameter("@MoneyLaunderingCheck", moKHD.GetSAMValue("Money Laundering", "MoneyLaunderingCheck")),
                   New OleDb.OleDbParameter("@MLDept", _MoneyLaunderingDept),
                   New OleDb.OleDbParameter("@MLFeeEarner", _MoneyLaunderingFeeEarner),
                   New OleDb.OleDbParameter("@MLWorkType", _MoneyLaunderingWorkType),
                   New OleDb.OleDbParameter("@MLCasePlan", _MoneyLaunderingCasePlan),
                   New OleDb.OleDbParameter("@Branch", If(lkBranch.EditValue Is Nothing, "", lkBranch.EditValue.ToString)),
                    New OleDb.OleDbParameter("@Secretary", If(lkSecretary.EditValue Is Nothing, "", lkSecretary.EditValue.ToString)),
                   New OleDb.OleDbParameter("@FileColour", If(lkFileColour.EditValue Is Nothing, "", lkFileColour.EditValue.ToString)),
                   New OleDb.OleDbParameter("@BillingMatter", "OldMatter"),
                   New OleDb.OleDbParameter("@FeeType", lueFeeType.EditValue),
                 pSaveMatterResult1, pAssignedFE
               }
            pSaveMatterResult1.Direction = ParameterDirection.Output
            pSaveMatterResult1.Size = 20
            pAssignedFE.Direction = ParameterDirection.Output
            pAssignedFE.Size = 20

            ' The scalar result is ignored; the new matter code and assigned fee earner come back
            ' through the two 20-character output parameters.
            moKHD.ExecuteScalar(ResCode.GetSQLStatement("WizInsertNewMatter"), Save, True)

            _AssignFECode = pAssignedFE.Value
            pSaveMatterResult = pSaveMatterResult1.Value
            ' With no matter code returned, the method reports failure; otherwise the new matter
            ' becomes the current one through Globals.
            If pSaveMatterResult Is Nothing Then
                returnvalue = False
                ErrorDisplay(ResCode.GetResourceString("ErrorOccurred", Globals.MatterLabel))
            Else
                Globals.CallDummyCallToDocFolderTree(pSaveMatterResult)
                Globals.SetCurrentMatterAndFormFields(pSaveMatterResult)
            End If
            ' Each case-plan field is written with its own try block, so a field that fails is
            ' logged and the rest are still saved. These failures do not change the return value.
            If lUDFs IsNot Nothing Then

                For Each udf As CasePlanField In lUDFs
                    Try
                        Dim resultValue As Integer
                        Dim _Result As New OleDb.OleDbParameter("@Result", resultValue)
                        _Result.Direction = ParameterDirection.Output
                        _Result.Size = 255
                        Dim sValue As String = String.Empty
                        Dim iValue As Decimal = 0
                        Dim DateValue As Object = DBNull.Value

                        ' Only one of text, number or date is filled, chosen by the field type. An
                        ' unparsed date leaves dDateValue at its default, which equals Nothing, so
                        ' DBNull is sent. A blank numeric value sends 0. Text that is not a number
                        ' makes Convert.ToDecimal throw, and that field alone is skipped.
                        Select Case udf.FieldType.Trim.ToLower

                            Case "text"
                                sValue = udf.Value
                            Case "date"

                                Dim dDateValue As Date
                                Date.TryParse(udf.Value, dDateValue)
                                If dDateValue = Nothing Then Exit Select
                                DateValue = dDateValue

                            Case "numeric"
                                If String.IsNullOrEmpty(udf.Value) Then Exit Select
                                iValue = Convert.ToDecimal(udf.Value)

                            Case Else
                                sValue = udf.Value
                        End Select

                        Dim params As OleDb.OleDbParameter() =
                            {New OleDb.OleDbParameter("@CaseCode", pSaveMatterResult), _
                             New OleDb.OleDbParameter("@FILEPREFIX", udf.FILEPREFIX), _
                             New OleDb.OleDbParameter("@FIELDNAME", udf.FIELDNAME),
                             New OleDb.OleDbParameter("@Text", sValue),
                             New OleDb.OleDbParameter("@Number", iValue),
                             New OleDb.OleDbParameter("@Date", DateValue),
                             _Result
                             }
                        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsUpdate"), params, True)
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try

                Next
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
        Return returnvalue
    End Function

    ''' <summary>
    ''' Reads the first selected client row, puts its name on the matter page as a side effect, and
    ''' maps its code through LoadClientCodeForExistingClient. It returns an empty string when
    ''' nothing is selected.
    ''' </summary>
    Public Function FetchContactCode() As String
        If gvClientList Is Nothing OrElse gvClientList.SelectedItems Is Nothing OrElse gvClientList.SelectedItems.Count = 0 Then
            Return String.Empty
        End If

        Dim dr As DataRowView = gvClientList.SelectedItems(0)
        Dim clientcode As String = dr("Code").ToString()
        txtMatterScreenClientName.Text = dr("Name").ToString()

        clientcode = LoadClientCodeForExistingClient(clientcode)
        Return clientcode
    End Function
    ''' <summary>
    ''' Resets the wizard to an existing-client start on the welcome page with blank inputs.
    ''' </summary>
    Public Sub ClearFunction()
        rbExistingClient.IsChecked = True
        txtClientCode.Text = ""
        txtClientName.Text = ""
        txtSalutation.Text = ""
        txtAddress.Text = ""
        txtTelephone.Text = ""
        txtMobile.Text = ""
        txtEmail.Text = ""
        txtFax.Text = ""
        txtDescription.Text = ""
        cmbFeeEarner.SelectedIndex = 0
        cmbFeeEarner.EditValue = ""
        cmbPartner.EditValue = ""
        cmbCasePlan.EditValue = ""
        cmbDepartment.EditValue = ""
        cmbWorkType.EditValue = ""
        txtOldReference.Text = ""
        txtYourReference.Text = ""
        txtUserReference2.Text = ""
        txtUserReference3.Text = ""
        txtFileReference.Text = ""
        chkIsMoneyLaundering.IsChecked = False
        chkCopyMatter.IsChecked = False
        chkPrintClientLabel.IsChecked = False
        chkPrintMatterLabel.IsChecked = False
        pvWizard.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Returns the CheckClientCodeSize result as text. Convert.ToString turns Nothing or DBNull
    ''' into an empty string, and a whitespace-only result is also returned as empty. On an
    ''' exception the value gathered so far, usually empty, is returned.
    ''' </summary>
    Public Function LoadClientCodeForExistingClient(ByVal ClientCode As String) As String
        Dim amount As String = ""
        Try
            Dim Save() As OleDb.OleDbParameter = _
            {New OleDb.OleDbParameter("@CLIENTCODE", ClientCode)}

            amount = Convert.ToString(moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckClientCodeSize"), Save, True))
            If amount.Trim.Length() = 0 Then
                amount = String.Empty
            End If
        Catch ex As Exception
            Return amount
        End Try
        Return amount
    End Function
    ''' <summary>
    ''' Only page 6 shows Finish. It is re-enabled here because btnFinish_Click_1 disables it before
    ''' each save attempt.
    ''' </summary>
    Public Sub ChangeButttonVisiblity()
        If pvWizard.SelectedIndex = 0 Then
            btnPrevious.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 1 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 2 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 3 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 4 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 5 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 6 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Collapsed
            btnFinish.Visibility = Windows.Visibility.Visible
            btnFinish.IsEnabled = True


        End If

    End Sub
    ''' <summary>
    ''' Takes Object so scalar database results, such as the message from CheckMatterCode, can be
    ''' shown as they are.
    ''' </summary>
    Public Sub ErrorDisplay(ByVal ErrorMsg As Object)

        lblError.Visibility = Windows.Visibility.Visible
        lblError.Content = ErrorMsg
    End Sub
    Public Sub ClearErrorMessage()
        lblError.Content = ""
        lblError.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Applies only to a new client; an existing client always passes. The first failing check sets
    ''' the message and focus, and any failure brings the wizard back to page 2.
    ''' </summary>
    Public Function ValidateContact() As Boolean
        ValidateContact = True
        If rbNewClient.IsChecked = True Then
            If String.IsNullOrEmpty(txtClientCode.Text) Then
                ErrorDisplay(ResCode.GetResourceString("EnterClientCode", Globals.ClientLabel))
                txtClientCode.Focus()
                ValidateContact = False
            ElseIf txtClientName.Text = "" Then
                ErrorDisplay(ResCode.GetResourceString("EnterName"))
                txtClientName.Focus()
                ValidateContact = False
            ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
                ErrorDisplay(ResCode.GetResourceString("SelectFeeEarner", SharedProc.FeeEarnerLabel))
                cmbClientFeeEarner.Focus()
                ValidateContact = False
            End If
            If Not ValidateContact Then
                If Not pvWizard.SelectedIndex = 2 Then
                    pvWizard.SelectedIndex = 2
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' The fee-type check runs only if the estimate check passed, and the date check only if both
    ''' passed, so one message at most is shown. For example, "0.00" converts to 0 and is rejected
    ''' like a blank entry.
    ''' </summary>
    Public Function ValidateEstimateFee() As Boolean
        ValidateEstimateFee = True
        If EstFeeRequired Then
            If txtEstimateFee.Text.Trim = "" Then
                ErrorDisplay(ResCode.GetResourceString("EnterEstimateFee"))
                txtEstimateFee.Focus()
                ValidateEstimateFee = False
            ElseIf CDec(txtEstimateFee.Text) = 0 Then
                ErrorDisplay(ResCode.GetResourceString("EnterEstimateFee"))
                txtEstimateFee.Focus()
                ValidateEstimateFee = False
            End If
        End If
        If ValidateEstimateFee = True And Globals.UseFeeTypes = True And Globals.EstFeeRequiredatMatterSetup = True Then
            If lueFeeType.ItemsSource IsNot Nothing Then
                ' A fee type is demanded only when the lookup actually offers fee types.
                If (TryCast(lueFeeType.ItemsSource, List(Of FeeTypeItem)).Count > 0) And lueFeeType.EditValue Is Nothing Then
                    ErrorDisplay(ResCode.GetResourceString("FeeTypeRequired"))
                    lueFeeType.Focus()
                    ValidateEstimateFee = False
                End If
            End If
        End If

        If ValidateEstimateFee Then
            If ExpInvoiceDateRequired Then
                If deExpectedDate.Text = "" Then
                    ErrorDisplay(ResCode.GetResourceString("ExpectedBill"))
                    deExpectedDate.Focus()
                    ValidateEstimateFee = False
                End If

            End If
        End If
    End Function
    ''' <summary>
    ''' The first failing field in the chain sets the message. The matter-code check runs separately
    ''' afterwards, and it applies only while the code column is shown and AutoNumberIfBlank is
    ''' False. If both fail, its message replaces the earlier one. Any failure brings the wizard
    ''' back to page 3.
    ''' </summary>
    Public Function ValidateMatter() As Boolean
        ValidateMatter = True
        If txtDescription.Text = "" Then
            ErrorDisplay(ResCode.GetResourceString("DescriptionMandatory"))
            txtDescription.Focus()
            ValidateMatter = False
        ElseIf cmbFeeEarner.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("FeeEearnerMandatory", SharedProc.FeeEarnerLabel))
            cmbFeeEarner.Focus()
            ValidateMatter = False
        ElseIf cmbPartner.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("PartnerMandatory", Globals.PartnerLabel))
            cmbPartner.Focus()
            ValidateMatter = False
        ElseIf cmbDepartment.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("DepartmentMandatory"))
            cmbDepartment.Focus()
            ValidateMatter = False
        ElseIf cmbWorkType.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("WorkTypeMandatory"))
            cmbWorkType.Focus()
            ValidateMatter = False
        ElseIf cmbCasePlan.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("CasePlanMandatory", Globals.CaseLabel))
            cmbCasePlan.Focus()
            ValidateMatter = False
        ElseIf IsBranchMandatory Then
            If String.IsNullOrEmpty(lkBranch.EditValue) Then
                ErrorDisplay(ResCode.GetResourceString("BranchMandatory", Globals.BranchLabel))
                lkBranch.Focus()
                ValidateMatter = False
            End If
        End If

        If AutoNumberIfBlank = False Then
            If SpCode.Visibility = Windows.Visibility.Visible Then
                If txtMatterCode.Text = String.Empty Then
                    ErrorDisplay(ResCode.GetResourceString("CorrectMatterCode", Globals.MatterLabel))
                    txtMatterCode.Focus()
                    ValidateMatter = False
                End If
            End If
        End If

        If ValidateMatter = False Then
            If Not pvWizard.SelectedIndex = 3 Then
                pvWizard.SelectedIndex = 3
            End If
        End If
    End Function
    Public Sub CloseWizard()
        Close()
    End Sub

    ''' <summary>
    ''' Binds gvCasePlan to the user variables for the main window's current matter and the chosen
    ''' case plan; the grid is cleared first, so an empty result leaves it unbound.
    ''' </summary>
    Private Sub FetchUserVariables()
        Dim ds As DataSet = New DataSet
        Try

            Dim params() As OleDb.OleDbParameter = _
                 {New OleDb.OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode), _
                  New OleDb.OleDbParameter("@CasePlan", IIf(cmbCasePlan.EditValue Is Nothing, "", cmbCasePlan.EditValue))}

            ds = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MATFetchUserVariables"), params, True)
            gvCasePlan.ItemsSource = Nothing
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    gvCasePlan.ItemsSource = ds.Tables(0)
                Else
                    gvCasePlan.ItemsSource = Nothing
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region "New Matter Wizard Actions"

    Private Sub LoadCasePlan()
        Try

            ' GetCasePlanFields returns an empty list on error, so Count always has a list to
            ' read; the Value column is made editable only when there are fields.
            lUDFs = CasePlanField.GetCasePlanFields(cmbCasePlan.EditValue)
            gvCasePlan.ItemsSource = lUDFs
            If lUDFs.Count > 0 Then
                gvCasePlan.Columns("Value").ReadOnly = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when exactly one row is selected and the focused row has a file prefix. The prompt
    ''' opens with the row's current value, set as numeric, date or text according to the prompt's
    ''' field type. An accepted value is written back to the row. A Next or Previous choice selects
    ''' the neighbouring row and calls this method again, so the user can walk through the fields
    ''' until cancelling or reaching the first or last row.
    ''' </summary>
    Private Sub EditUDF()

        If (gvCasePlan.GetFocusedRowCellValue("FILEPREFIX") IsNot Nothing AndAlso gvCasePlan.GetSelectedRowHandles IsNot Nothing AndAlso gvCasePlan.GetSelectedRowHandles.Length = 1) Then
            Dim rowHandle As Integer = gvCasePlan.GetSelectedRowHandles.First()
            Dim FILEPREFIX As String = gvCasePlan.GetCellValue(rowHandle, "FILEPREFIX")
            Dim FIELDNAME As String = gvCasePlan.GetCellValue(rowHandle, "FIELDNAME")
            m_oMaintainOtherCaseDetail = New UdfFieldPrompt(FILEPREFIX, FIELDNAME, UdfFieldPrompt.MatterStatus.MatterDoesNotExist)
            m_oMaintainOtherCaseDetail.Owner = Window.GetWindow(Me)

            Dim value As String = gvCasePlan.GetCellValue(rowHandle, "Value")
            If Not String.IsNullOrEmpty(value) Then

                Select Case m_oMaintainOtherCaseDetail.FieldType
                    Case "NUMERIC"
                        m_oMaintainOtherCaseDetail.NumericValue = value
                    Case "DATE"
                        m_oMaintainOtherCaseDetail.DateValue = value
                    Case Else
                        m_oMaintainOtherCaseDetail.TextValue = value

                End Select
            End If
            m_oMaintainOtherCaseDetail.ShowDialog()

            If Not m_oMaintainOtherCaseDetail.Cancelled Then
                gvCasePlan.GetRow(rowHandle).Value = m_oMaintainOtherCaseDetail.ValueAsString
                ' The bounds checks stop the walk at the ends. For example, with three rows,
                ' choosing Next on row handle 2 fails the check against VisibleRowCount - 1, which
                ' is 2, so editing ends.
                If m_oMaintainOtherCaseDetail.OpenUDFDirection = UdfFieldPrompt.UDFDirection.NextUDF And rowHandle < gvCasePlan.VisibleRowCount - 1 Then
                    gvCasePlan.View.FocusedRowHandle = rowHandle + 1
                    gvCasePlan.UnselectAll()
                    gvCasePlan.SelectItem(rowHandle + 1)
                    EditUDF()
                ElseIf m_oMaintainOtherCaseDetail.OpenUDFDirection = UdfFieldPrompt.UDFDirection.PreviousUDF And rowHandle > 0 Then
                    gvCasePlan.View.FocusedRowHandle = rowHandle - 1
                    gvCasePlan.UnselectAll()
                    gvCasePlan.SelectItem(rowHandle - 1)
                    EditUDF()
                End If

            End If
        End If

    End Sub
#End Region

    Private Sub dxggvClientList_Loaded(sender As Object, e As RoutedEventArgs)
        ' Puts the cursor in the client grid's search box as soon as the grid loads.
        If dxggvClientList.SearchControl IsNot Nothing Then
            dxggvClientList.SearchControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' One case-plan field row for the grid. Value raises PropertyChanged only when it actually
    ''' changes, so the grid refreshes after EditUDF writes a new value.
    ''' </summary>
    Private Class CasePlanField
        Implements INotifyPropertyChanged

        Private Property sValue As String
        Public Property UDFCategory As String
        Public Property PROMPT As String
        Public Property FILEPREFIX As String
        Public Property FIELDNAME As String
        Public Property Category As String
        Public Property Value As String
            Get
                Return sValue
            End Get
            Set(value As String)
                ' VB string inequality treats Nothing and "" as equal, so changing between them
                ' raises no notification.
                If value <> Me.sValue Then
                    Me.sValue = value
                    NotifyPropertyChanged("Value")
                End If
            End Set
        End Property
        Public Property SEQ As Integer
        Public Property RunningSeq As Integer
        Public Property UDFILE As String
        Public Property UDUVCODE As String
        Public Property UDWKCODE As String
        Public Property ValueType As String
        Public Property ValidationType As String
        Public Property FieldType As String

        Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Sub NotifyPropertyChanged(ByVal PropertyName As String)

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub

        ''' <summary>
        ''' Loads the fields for a case plan through WizUDFActions. Rows are read only when
        ''' DataSetSafeToUse returns 0 for table 0. The value is stored straight into sValue, so
        ''' loading raises no change events. A DBNull in any column fails the String or Integer
        ''' conversion; the error is logged and the fields added so far are returned.
        ''' </summary>
        Public Shared Function GetCasePlanFields(ByVal sCasePlan As String) As List(Of CasePlanField)
            Dim md_coll As New List(Of CasePlanField)
            Try
                Dim params() As OleDb.OleDbParameter = _
                    {New OleDb.OleDbParameter("@CasePlan", sCasePlan)}

                Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("WizUDFActions"), params, True)

                If DataSetSafeToUse(ds, 0) = 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim m_UDF As New CasePlanField

                        m_UDF.UDFCategory = dr("UDFCategory")
                        m_UDF.PROMPT = dr("PROMPT")
                        m_UDF.FILEPREFIX = dr("FILEPREFIX")
                        m_UDF.FIELDNAME = dr("FIELDNAME")
                        m_UDF.Category = dr("Category")
                        m_UDF.sValue = dr("Value")
                        m_UDF.SEQ = dr("SEQ")
                        m_UDF.RunningSeq = dr("RunningSeq")
                        m_UDF.UDFILE = dr("UDFILE")
                        m_UDF.UDUVCODE = dr("UDUVCODE")
                        m_UDF.UDWKCODE = dr("UDWKCODE")
                        m_UDF.ValidationType = dr("ValidationType")
                        m_UDF.FieldType = dr("FieldType")

                        md_coll.Add(m_UDF)
                    Next
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            Return md_coll
        End Function
    End Class

    ''' <summary>
    ''' Stores the welcome-page choice for the current handler as the text "True" or "False", which
    ''' GetSkipStepSettings reads back.
    ''' </summary>
    Private Sub chkDontShowAgain_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        Dim params() As OleDb.OleDbParameter = _
      {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
      New OleDb.OleDbParameter("@key", "NewMatterWizardDontShowWelcomeScreen"),
      New OleDb.OleDbParameter("@value", IIf(chkDontShowAgain.EditValue, "True", "False"))}
        moKHD.ExecuteScalar(ResCode.GetSQLStatement("SetUserSettings"), params, True)
    End Sub

    ''' <summary>
    ''' A missing setting row or an empty value means the welcome page is shown; otherwise the
    ''' stored text is converted with CBool.
    ''' </summary>
    Public Function GetSkipStepSettings() As Boolean
        Dim skipStep As Boolean = False
        Dim params() As OleDb.OleDbParameter = _
        {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
         New OleDb.OleDbParameter("@key", "NewMatterWizardDontShowWelcomeScreen")}
        Dim dsSettings As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), params)
        If dsSettings.Rows.Count > 0 Then
            If dsSettings.Rows(0).Item("Value") = "" Then
                skipStep = False
            Else
                skipStep = CBool(dsSettings.Rows(0).Item("Value"))
            End If
        End If
        Return skipStep
    End Function


    Private Sub gvClientList_FilterChanged(sender As Object, e As RoutedEventArgs)
        ' Wraps the search text in double quotes so the grid searches for it as one phrase; the
        ' Contains check keeps a string that already has quotes from being wrapped again.
        If Not String.IsNullOrEmpty(gvClientList.View.SearchString) AndAlso Not gvClientList.View.SearchString.Contains(Chr(34)) Then
            gvClientList.View.SearchString = Chr(34) & gvClientList.View.SearchString & Chr(34)
        End If

    End Sub

    Private Sub NewCaseWizard_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the wizard without saving anything.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Public ReadOnly Property CaseLabel As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property
    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property
    ''' <summary>
    ''' Same resource text as ClientNullText.
    ''' </summary>
    Public ReadOnly Property CasePlanNullText As String
        Get
            Return ResCode.GetResourceString("SelectCasePlan", Globals.CaseLabel)
        End Get
    End Property

    Public ReadOnly Property CasePlanLabel As String
        Get
            Return ResCode.GetResourceString("CasePlanLabel", Globals.CaseLabel)
        End Get
    End Property
End Class
