' Backs the options pages of the system settings window. It fills category lookups filtered by a
' chosen category type, runs one-shot database updates (money-laundering approval, outlay budget),
' checks the form before it is saved, sends a test mail with the entered SMTP settings, loads and
' saves EFT details, and keeps linked checkboxes and panel visibility in step. Each database call
' goes through moKHD with SQL text looked up by key through GetSQLStatement and values passed as
' OleDb parameters. The category fetchers put back the selections held in _SolicitorCategory,
' _OtherPartyCategory and _SupplierCategory, so those fields must be set before the fetchers run.
' Most handlers log exceptions through Application.LogHandledError and do not rethrow them.
Imports System.Data.OleDb
Imports KHSkins
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.NavBar

''' <summary>
''' Interaction logic for SystemConfigurationDialog.xaml
''' </summary>
Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window

    ' Added on Feb 25, 2016
    ' SolicitorCategory Changes start here
#Region "Fetch Category with respect to Category Type"

    ''' <summary>
    ''' Fills lkSolicitorCategory with the categories of the type chosen in lkSolicitorCategoryType.
    ''' If rows come back, the editor value is set back to _SolicitorCategory so the stored choice
    ''' survives the reload. If no rows come back, ItemsSource is cleared and no category can be
    ''' picked. Errors are only logged, so the lookup keeps whatever list it had before.
    ''' </summary>
    Private Sub FetchSolicitorCategorybyType()
        Dim CategoryTable As New DataTable
        Try
            ' A type value equal to Nothing is sent as an empty string, so the query still runs
            ' and normally matches no category.
            Dim oParam = New OleDbParameter("@CategoryTypeCode", If(lkSolicitorCategoryType.EditValue = Nothing, "", lkSolicitorCategoryType.EditValue))
            Dim params = New OleDbParameter() {oParam}
            CategoryTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("SYSCONFetchCategoryByCategoryType"), params)
            If (CategoryTable.Rows.Count > 0) Then
                lkSolicitorCategory.ItemsSource = CategoryTable
                lkSolicitorCategory.EditValue = _SolicitorCategory
            Else
                lkSolicitorCategory.ItemsSource = Nothing
                Return
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the solicitor fetch, using the same SQL key, but reads
    ''' lkOtherPartyCategoryType, fills lkOtherPartyCategory and puts back _OtherPartyCategory.
    ''' </summary>
    Private Sub FetchOtherPartyCategorybyType()
        Dim CategoryTable As New DataTable
        Try
            Dim oParam = New OleDbParameter("@CategoryTypeCode", If(lkOtherPartyCategoryType.EditValue = Nothing, "", lkOtherPartyCategoryType.EditValue))
            Dim params = New OleDbParameter() {oParam}
            CategoryTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("SYSCONFetchCategoryByCategoryType"), params)
            If (CategoryTable.Rows.Count > 0) Then
                lkOtherPartyCategory.ItemsSource = CategoryTable
                lkOtherPartyCategory.EditValue = _OtherPartyCategory
            Else
                lkOtherPartyCategory.ItemsSource = Nothing
                Return
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the other two category fetches for the supplier lookups, putting back
    ''' _SupplierCategory when rows are found and clearing the list when none are.
    ''' </summary>
    Private Sub FetchSupplierCategorybyType()
        Dim CategoryTable As New DataTable
        Try
            Dim oParam = New OleDbParameter("@CategoryTypeCode", If(lkSupplierCategoryType.EditValue = Nothing, "", lkSupplierCategoryType.EditValue))
            Dim params = New OleDbParameter() {oParam}
            CategoryTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("SYSCONFetchCategoryByCategoryType"), params)
            If (CategoryTable.Rows.Count > 0) Then
                lkSupplierCategory.ItemsSource = CategoryTable
                lkSupplierCategory.EditValue = _SupplierCategory
            Else
                lkSupplierCategory.ItemsSource = Nothing
                Return
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ' Added on Feb 23, 2016
    ' Set Approved for Money Laundering to true for all clients.
#Region "Approved for Money Laundering"
    ''' <summary>
    ''' Runs one statement that marks clients as approved for money laundering and reads a status
    ''' back through an output parameter. Only a returned value of 1 shows the information message,
    ''' filled in with the client label. Any other value ends the method with no message, and errors
    ''' are only logged.
    ''' </summary>
    Private Sub SetApprovedMoneyLaundering()
        Try
            Dim message = String.Empty
            Dim oDepartment As New OleDbParameter("@DepartmentCode", message)
            Dim oParams() = New OleDbParameter() {oDepartment}
            ' The direction is set after the parameter is put in the array. This still works
            ' because the array holds the same parameter object. Output parameters of variable
            ' length need a Size, so the value read back is limited to 2 characters.
            oDepartment.Direction = ParameterDirection.Output
            oDepartment.Size = 2
            moKHD.ExecuteNonQuery(GetSQLStatement("MATSetClientToApprovedForMoneyLaundering"), oParams, True)
            message = CStr(oDepartment.Value)

            If (message = 1) Then
                Dim lButtons As New List(Of String)
                lButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ApprovedMoneyLaunderingMessage", Globals.ClientLabel), GetResourceString("ApprovedMoneyLaunderingHeader"), MessageDialog.IconType.Information, lButtons, Nothing, 1)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Set OutlayBudget"
    ''' <summary>
    ''' Applies the outlay budget text, unconverted, together with sTarget to the
    ''' SetMatterOutlayBudget statement, so any numeric conversion happens in the database. A
    ''' failure is logged with no message to the user.
    ''' </summary>
    Private Sub SetOutlayBudget(sTarget As String)
        Try
            Dim sMessage = String.Empty
            Dim oParamOutlayBudget As New OleDbParameter("@OutlayAmount", txtOutlayBudget.Text)
            Dim oParamTarget As New OleDbParameter("@Target", sTarget)

            Dim oParams() = New OleDbParameter() {oParamOutlayBudget, oParamTarget}
            moKHD.ExecuteNonQuery(GetSQLStatement("SetMatterOutlayBudget"), oParams, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Returns True only when every rule below passes. Editor validation errors set bValid to False
    ''' but do not stop the checks, so the credential dialog and the months check can still run. A
    ''' blank required field returns False at once and does not change lblError.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean

        Dim bValid As Boolean = True


        ' Or evaluates every editor. The error label gets text only for the two max-code spinners.
        ' With any other editor error, lblError keeps its previous content.
        If (txtInvoiceApproverEmail.HasValidationError Or _
            txtMailServer.HasValidationError Or _
            txtChequeApproverEmail.HasValidationError Or _
            txtPrecedentFolder.HasValidationError Or
            txtLocation.HasValidationError Or
            txtOutlookTPSPath.HasValidationError Or _
            txtClarionExePath.HasValidationError Or txtOutlookExe.HasValidationError Or spMaxClientCode.HasValidationError Or spMaxMatterCode.HasValidationError) Then

            bValid = False


            If spMaxClientCode.HasValidationError Then
                lblError.Content = GetResourceString("MaxClientCode", Globals.ClientLabel)
            ElseIf spMaxMatterCode.HasValidationError Then
                lblError.Content = GetResourceString("MaxMatterCode", Globals.ClientLabel)
            End If
        Else
            lblError.Content = ""
        End If

        ' These checks run only when the IManageHandler integration box is ticked. Document class
        ' and folder must then be non-blank after trimming.
        If cbImanageActive.IsChecked Then
            Dim invalidModification As Boolean = False

            If String.IsNullOrEmpty(tbImanageDocumentClass.Text.Trim()) Then
                Return False
            End If
            If String.IsNullOrEmpty(tbImanageDocumentFolder.Text.Trim()) Then
                Return False
            End If

            ' Inside this block the box is ticked, so this counts as a change only when
            ' IManageHandler.bImanageActive is currently False. For example, turning the
            ' integration on for the first time sets invalidModification.
            If cbImanageActive.IsChecked <> IManageHandler.bImanageActive Then
                invalidModification = True
            End If

            If Not tbImanageServer.Text = IManageHandler.IManageServer Then
                invalidModification = True
            End If

            If Not tbImanageDatabase.Text = IManageHandler.IManageDatabase Then
                invalidModification = True
            End If


            If Not tbImanageMatterField.Text = IManageHandler.IManageMapTo Then
                invalidModification = True
            End If

            If invalidModification Then
                If (tbImanageServer.Text.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0) Then
                    Dim oCredDialog As New IManageCredentials(tbImanageServer.Text, tbImanageDatabase.Text)
                    oCredDialog.Owner = Window.GetWindow(Me)
                    oCredDialog.ShowDialog()

                    ' Cancelling the credential prompt fails validation, so changed connection
                    ' settings cannot be saved without going through it.
                    If oCredDialog.Cancelled Then
                        Return False
                    End If
                End If
            End If
        End If

        ' Each of the nine label texts must be non-blank after trimming. Text made only of spaces
        ' counts as empty and fails.
        If String.IsNullOrEmpty(tbClientLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbContactLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbCaseLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbMatterLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbCaseMatterLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbFeeEarnerLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbPartnerLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbAssociateLabel.Text.Trim()) Then
            Return False
        End If
        If String.IsNullOrEmpty(tbBranchLabel.Text.Trim()) Then
            Return False
        End If

        ' TryParse leaves 0 when parsing fails. An empty editor value becomes an empty string, and
        ' a value such as "abc" also gives 0. Either way it fails the check below whenever matter
        ' destruction is enabled, while "6" passes.
        Dim iDismissAfterMonths As Integer = 0
        Integer.TryParse(Convert.ToString(teDestroyLastActivityMonths.EditValue), iDismissAfterMonths)
        If iDismissAfterMonths <= 0 AndAlso chkEnableDestroyMatter.IsChecked Then
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("SystemOptionsDestroyMatterLastActivity"), GetResourceString("Settings"), MessageDialog.IconType.Critical, lButtons, Nothing, 1)
            ' Switches to the risk management tab and selects the months text so the user sees the
            ' field in error and can retype it at once.
            dcSystemConfiguration.SelectedItem = dxtiRiskManagement
            teDestroyLastActivityMonths.Focus()
            teDestroyLastActivityMonths.SelectAll()

            Return False
        Else
            ' When the months check passes, the result still carries any editor validation error
            ' found earlier.
            Return bValid
        End If



    End Function

    ''' <summary>
    ''' Sets the flag when the editor loses focus, so the first click after coming back to it
    ''' selects the whole value.
    ''' </summary>
    Private Sub txtOutlayBudget_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtOutlayBudget.LostFocus
        _GotFocus = True
    End Sub
    ''' <summary>
    ''' The first mouse-up after a refocus selects all and clears the flag. On later clicks, an
    ''' existing selection is widened to the whole text, and otherwise the selection is cleared so
    ''' the caret is placed normally.
    ''' </summary>
    Private Sub txtOutlayBudget_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtOutlayBudget.PreviewMouseLeftButtonUp
        If _GotFocus Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False
        ElseIf TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0 Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
        Else
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0
        End If

    End Sub

    ''' <summary>
    ''' Builds a message from the dialog's sender, SMTP host, port, SSL and credential fields and
    ''' sends it to the entered recipient. Any failure, including a port that CInt cannot parse,
    ''' ends in the catch and shows the exception text. The Using block disposes both the message
    ''' and the client.
    ''' </summary>
    Private Sub btnSendTestEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnSendTestEmail.Click
        If Not String.IsNullOrEmpty(txtToEmailId.Text) Then
            Try
                Using Msg As Net.Mail.MailMessage = New Net.Mail.MailMessage(), Smtp As Net.Mail.SmtpClient = New Net.Mail.SmtpClient()
                Msg.From = New System.Net.Mail.MailAddress(txtEmailId.Text, "Northwind Systems")

                Dim strMessage As String = "Test Message"
                Msg.To.Add(txtToEmailId.Text)
                ' Asks the receiving client for a read receipt sent back to the sender address.
                Msg.Headers.Add("Disposition-Notification-To", txtEmailId.Text)
                Msg.Subject = "Test Subject"
                Msg.Body = strMessage
                Msg.IsBodyHtml = True
                Smtp.Host = txtSmtp.Text
                Smtp.Port = CInt(txtPort.Text)
                Smtp.EnableSsl = CBool(chkEnableSsl.IsChecked)
                Smtp.UseDefaultCredentials = CBool(chkUserDefaultCredentials.IsChecked)
                ' Explicit credentials from the sender address and password are used only when
                ' default credentials are not ticked.
                If Not Smtp.UseDefaultCredentials Then Smtp.Credentials = New Net.NetworkCredential(txtEmailId.Text, txtPassword.Text)
                Smtp.Send(Msg)
                End Using

                ' The success message is shown only after Send returns without an exception.
                Dim lButtons As List(Of String) = New List(Of String)
                lButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("MailStatus"), GetResourceString("Settings"), MessageDialog.IconType.Information, lButtons, Nothing, 1)
            Catch ex As Exception
                Dim lButtons As List(Of String) = New List(Of String)
                lButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("EmailSettingError", ex.Message.ToString()), GetResourceString("Settings"), MessageDialog.IconType.Critical, lButtons, Nothing, 1)
            End Try
        Else
            ' With no recipient, focus moves to the recipient box before the warning appears, so
            ' the user can type straight away.
            txtToEmailId.Focus()
            Dim lButtons As List(Of String) = New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("EmailCannotbeEmpty"), GetResourceString("Settings"), MessageDialog.IconType.Warning, lButtons, Nothing, 1)
        End If
    End Sub

    ''' <summary>
    ''' Fills lkAssociateType from the first table returned. With no table or no rows, the existing
    ''' ItemsSource is left unchanged. There is no Try here, so database errors reach the caller.
    ''' </summary>
    Private Sub LoadAssociateType()
        Dim dsAssociates As DataSet
        dsAssociates = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("CaseAssociateFetchAddProfessionalLoadData"), True)

        If dsAssociates.Tables.Count > 0 AndAlso dsAssociates.Tables(0).Rows.Count > 0 Then
            lkAssociateType.ItemsSource = dsAssociates.Tables(0)
        End If
    End Sub


    ''' <summary>
    ''' The receipt default bank label and lookup appear only while payment receipts are enabled.
    ''' Collapsed also removes the space they take up.
    ''' </summary>
    Private Sub ShowHidePaymentReceiptBank()
        If chkEnablePaymentReceipt.IsChecked Then
            Me.leReceiptDefaultBank.Visibility = Windows.Visibility.Visible
            Me.lblReceiptDefaultBank.Visibility = Windows.Visibility.Visible
        Else
            Me.leReceiptDefaultBank.Visibility = Windows.Visibility.Collapsed
            Me.lblReceiptDefaultBank.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Reloads the case actions for the selected case plan and gives the same DataTable to all
    ''' three referral lookups. With no plan selected, ToString on Nothing throws, the error is only
    ''' logged, and the lookups keep their old lists.
    ''' </summary>
    Private Sub lueCasePlan_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lueCasePlan.SelectedIndexChanged
        Try
            Dim sCaseType As String = Me.lueCasePlan.EditValue.ToString()
            Dim dtCaseActions As DataTable = LoadCaseActions(sCaseType)
            Me.lueNewReferral.ItemsSource = dtCaseActions
            Me.lueRejReferral.ItemsSource = dtCaseActions
            Me.lueAmdReferral.ItemsSource = dtCaseActions
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the actions for one case type, with the type passed as the only parameter of the
    ''' looked-up statement.
    ''' </summary>
    Public Function LoadCaseActions(ByVal casetype As String) As DataTable
        Dim params = New OleDbParameter() {New OleDbParameter("@CaseType", casetype)}
        Return moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseActionsForCaseType"), params)
    End Function

    Private Sub txtToEmailId_KeyDown(sender As Object, e As KeyEventArgs) Handles txtToEmailId.KeyDown
        ' Once the recipient text reaches 100 characters, further key presses other than Backspace
        ' and Delete are marked handled and ignored.
        If txtToEmailId.DisplayText.Length < 100 OrElse e.Key = Key.Back OrElse e.Key = Key.Delete Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub chkmattercode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' Auto-numbering when blank can only be changed while the matter code option is ticked.
        Me.chkAutoNumberIfBlank.IsEnabled = Me.chkmattercode.IsChecked.Value
    End Sub

    Private Sub chkDisplayMatterDetails_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles chkDisplayMatterDetails.EditValueChanged
        ' Shows or collapses the top-bar matter details panel to follow the checkbox.
        If chkDisplayMatterDetails.IsChecked Then
            gTopBarMatterDetails.Visibility = Visibility.Visible
        Else
            gTopBarMatterDetails.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub btnLocation_Click(sender As Object, e As RoutedEventArgs) Handles btnLocation.Click

        ' Writes the chosen folder into the EFT file location box, which SaveEFTDetails stores as
        ' @FileLocation. Cancelling the dialog leaves the box unchanged.
        Dim ofb As New System.Windows.Forms.FolderBrowserDialog
        If ofb.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtfileLocation.Text = ofb.SelectedPath.ToString()
        End If
    End Sub

    Private Sub btnEFTGeneratorLocation_Click(sender As Object, e As RoutedEventArgs) Handles btnEFTGeneratorLocation.Click
        ' FilterIndex is 1-based, so executables are listed by default. RestoreDirectory puts back
        ' the process's current directory after the dialog closes.
        Dim ofd As New System.Windows.Forms.OpenFileDialog
        ofd.Title = "Select EFT Generator"
        ofd.Filter = "Executable files (.exe)|*.exe|All files (*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtEFTGeneratorLocation.Text = ofd.FileName
        End If
    End Sub

    Private Sub btnP4WProgramPath_Click(sender As Object, e As RoutedEventArgs) Handles btnP4WProgramPath.Click
        ' Works like the EFT generator picker but writes the chosen file into the P4W program path
        ' box.
        Dim ofd As New System.Windows.Forms.OpenFileDialog
        ofd.Title = "Select P4W Program"
        ofd.Filter = "Executable files (.exe)|*.exe|All files (*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True
        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtP4WProgramPath.Text = ofd.FileName
        End If
    End Sub

    '-Fetch EFT Details
    Public Sub LoadEFTDetails()
        ' Reads only the first row and takes its values by column position, so the statement's
        ' column order must stay fixed. With no row, the boxes get the same defaults
        ' SaveEFTDetails uses for blank input, such as BANKEFT and 0.
        Dim dtEFTDetails As New DataTable
        dtEFTDetails = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchEFTDetails2"))
        If dtEFTDetails.Rows.Count > 0 Then
            ' Only the stored text Y ticks the installed box. Any other value leaves it unticked.
            chkEFTInstalled.IsChecked = dtEFTDetails.Rows(0).Item(0) = "Y"
            txtEFTLimit.Text = CStr(dtEFTDetails.Rows(0).Item(1))
            txtNoOfTransaction.Text = CStr(dtEFTDetails.Rows(0).Item(2))
            txtBankFileName.Text = CStr(dtEFTDetails.Rows(0).Item(3))
            txtfileLocation.Text = CStr(dtEFTDetails.Rows(0).Item(4))
            txtFileNum.Text = CStr(dtEFTDetails.Rows(0).Item(5))
            ' The generator location is read only when the result has that column, so a result
            ' without it still loads.
            If dtEFTDetails.Columns.Contains("EFTGeneratorLocation") Then
                txtEFTGeneratorLocation.Text = CStr(dtEFTDetails.Rows(0).Item(7))
            End If
        Else
            chkEFTInstalled.IsChecked = False
            txtEFTLimit.Text = "0.00"
            txtNoOfTransaction.Text = "0"
            txtBankFileName.Text = "BANKEFT"
            txtfileLocation.Text = ""
            txtFileNum.Text = "0"
            txtEFTGeneratorLocation.Text = ""

        End If

    End Sub

    '-Save EFT Details on click Ok
    Public Sub SaveEFTDetails()

        Try
            ' Dim with 6 makes seven slots, 0 to 6. Since these are OleDb parameters, which bind
            ' by position, their order must match the placeholders of UpdateEFTDetails2.
            Dim oParams(6) As OleDbParameter
            oParams(0) = (New OleDbParameter("@EFTInstalled", If(Not chkEFTInstalled.IsChecked, "N", "Y")))

            ' Blank numeric fields are saved as zero. Non-numeric text makes the Convert call
            ' throw, so no update runs and the catch below logs and shows the error.
            oParams(1) = (New OleDbParameter("@EFTLimit", If(txtEFTLimit.Text = String.Empty, Convert.ToDecimal("0.00"), Convert.ToDecimal(txtEFTLimit.Text))))
            oParams(2) = (New OleDbParameter("@NoOfTransaction", If(txtNoOfTransaction.Text = String.Empty, 0, Convert.ToInt32(txtNoOfTransaction.Text))))
            ' A blank bank file name is saved as BANKEFT, the same default LoadEFTDetails shows
            ' when no row exists.
            oParams(3) = (New OleDbParameter("@BankFileName", If(txtBankFileName.Text = String.Empty, "BANKEFT", txtBankFileName.Text)))
            oParams(4) = (New OleDbParameter("@FileLocation", txtfileLocation.Text))
            oParams(5) = (New OleDbParameter("@FileNum", If(txtFileNum.Text = String.Empty, 0, Convert.ToInt32(txtFileNum.Text))))
            oParams(6) = (New OleDbParameter("@EFTGeneratorLocation", txtEFTGeneratorLocation.Text))
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateEFTDetails2"), oParams, True)

        Catch ex As Exception
            ' The error is both logged and shown, so a failed save is reported to the user and
            ' nothing is written.
            Application.LogHandledError(ex)
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ex.Message, GetResourceString("Settings"), MessageDialog.IconType.Critical, lButtons, Nothing, 1)
        End Try


    End Sub

    ''' <summary>
    ''' Links the system and user-preference checkboxes. Ticking the preference turns on the system
    ''' option, and unticking the system option clears the preference, so the preference is never
    ''' left on alone. Both boxes must send their check events here for this to hold.
    ''' </summary>
    Private Sub chkUseDotNetDocumentGenerator_CheckChange(sender As Object, e As RoutedEventArgs)
        If (sender Is chkUseDotNetDocumentGeneratorUserPreference) Then
            If chkUseDotNetDocumentGeneratorUserPreference.IsChecked Then
                chkUseDotNetDocumentGenerator.IsChecked = True
            End If
        End If
        If (sender Is chkUseDotNetDocumentGenerator) Then
            If Not chkUseDotNetDocumentGenerator.IsChecked Then
                chkUseDotNetDocumentGeneratorUserPreference.IsChecked = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Keeps the same link as the document generator pair, applied to the SAM4Billing system and
    ''' user-preference checkboxes.
    ''' </summary>
    Private Sub chkUseDotNetSAM4Billing_CheckChange(sender As Object, e As RoutedEventArgs)
        If (sender Is chkUseDotNetSAM4BillingUserPreference) Then
            If chkUseDotNetSAM4BillingUserPreference.IsChecked Then
                chkUseDotNetSAM4Billing.IsChecked = True
            End If
        End If
        If (sender Is chkUseDotNetSAM4Billing) Then
            If Not chkUseDotNetSAM4Billing.IsChecked Then
                chkUseDotNetSAM4BillingUserPreference.IsChecked = False
            End If
        End If
    End Sub

    Private Sub btnIManageClassMappings_Click(sender As Object, e As RoutedEventArgs) Handles btnIManageClassMappings.Click
        ' The window is owned by this dialog and shown modally, so it stays on top and blocks the
        ' settings window until it closes.
        Dim dlg = New ClassMappingsWindow() With {
            .Owner = Window.GetWindow(Me)
        }
        dlg.ShowDialog()
    End Sub

    Private Sub SetSheriffBankDetailsVisibility(v As Visibility)
        gSheriffBankDetails.Visibility = v
    End Sub
    ''' <summary>
    ''' Handles both Checked and Unchecked, so the sheriff bank details group is visible only while
    ''' the claim system is enabled.
    ''' </summary>
    Private Sub chkEnableClaimSystem_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableClaimSystem.Checked, chkEnableClaimSystem.Unchecked
        If chkEnableClaimSystem.IsChecked Then
            SetSheriffBankDetailsVisibility(Visibility.Visible)
        Else
            SetSheriffBankDetailsVisibility(Visibility.Collapsed)
        End If
    End Sub

End Class
