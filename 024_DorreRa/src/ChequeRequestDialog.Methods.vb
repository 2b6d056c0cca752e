' Collects the cheque request entered in the dialog, validates it and saves it through the
' "SetChequeRequest_v2" procedure, then keeps the returned ID on m_oCheque. The remaining methods
' support that save. They load case associates for the chosen matter, warn about missing bank
' details, show or hide the EFT, client-payment and once-off options, open the requisition report
' and show the adjusted client balance. The shared m_oCheque object carries the matter and client
' codes that LoadCaseAssociates sets and AddOrUpdateCheque later sends. The chkbankflag field must
' be set by the EFT handlers or SetEFTDetailsVisibility before ValidateBankDetails does anything.
Imports KHNetworkSecurity
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors
Imports BelnoRen.KHDocTextHandler
Imports KHSkins
Imports obdanor

Partial Public Class ChequeRequestDialog
    Inherits Window

#Region " Code "

#Region "Methods"

    ''' <summary>
    ''' Saves the Cheque request
    ''' </summary>
    Private Function AddOrUpdateCheque(ByVal Action As String) As Integer

        'Validations
        If m_oCheque.Status <> "Released" Then
            ' A request already in "Released" status skips validation entirely. Otherwise
            ' StayOnScreen returns 0 and ExitScreen returns -1, and any other result falls through
            ' to the save.
            Dim oValidationResult As ValidationResult = (Validate(Action))
            If oValidationResult = ValidationResult.StayOnScreen Then
                Return 0
            ElseIf oValidationResult = ValidationResult.ExitScreen Then
                Return -1
            End If
        End If
        ' The previous status is kept so the catch block below can put it back if the save call
        ' throws.
        Dim sOldStatus As String = m_oCheque.Status
        ' Status is overwritten with the action before the mapping below, so the proof-read code
        ' reflects the new action rather than the stored one.
        m_oCheque.Status = Action
        Dim sChequeID As String = ChequeID
        Dim sValue As String = txtValue.EditValue.ToString
        ' The "yyyyMMdd" format yields an eight-digit year-month-day string with no separators,
        ' which is what the procedure receives.
        Dim sRequestDate As String = Format(deRequestDate.EditValue, "yyyyMMdd")
        If chkThirdParty.IsChecked = True Then
            m_oCheque.ThirdParty = "Y"
        Else
            m_oCheque.ThirdParty = "N"
        End If
        m_oCheque.FeeEarnerCode = leFeeEarner.EditValue
        m_oCheque.Notes = txtNotes.Text
        m_oCheque.OutlayCode = leOutlayCodes.EditValue
        m_oCheque.Payclient = IIf(chkClientPayment.IsChecked = True, "Y", "N")
        m_oCheque.EFTyorN = IIf(chkEFTYorN.IsChecked = True, "Y", "N")
        m_oCheque.OnceOffPayment = IIf(chkOnceOffPayment.IsChecked = True, "Y", "N")
        ' Client and associate codes are kept only when their option is ticked; otherwise an empty
        ' string is stored.
        m_oCheque.ClientCode = If(chkClientPayment.IsChecked, txtClientCode.EditValue.ToString, "")
        ' The cheque object stores the associate's DisplayText, while the procedure call below
        ' sends its EditValue instead.
        m_oCheque.CaseAssCode = If(chkOnceOffPayment.IsChecked, lkCaseAssociate.DisplayText.ToString, "")
        ' The status is mapped to a code: Request is 0, Released is 1, Approved is 2 and Returned
        ' is 3. Any other action leaves the default "0". For example, Action "Approved" sends "2".
        Dim IsProofRead As String = "0"

        Try
            If Not String.IsNullOrEmpty(m_oCheque.Status) AndAlso Not String.IsNullOrEmpty(m_oCheque.Status) Then
                Select Case m_oCheque.Status
                    Case "Request"
                        IsProofRead = "0"
                    Case "Released"
                        IsProofRead = "1"
                    Case "Approved"
                        IsProofRead = "2"
                    Case "Returned"
                        IsProofRead = "3"
                End Select
            End If
        Catch ex As Exception
        End Try


        Dim dsChequeSaveRequest As DataSet = Nothing
        Dim nID As Integer
        Try
            ' Arguments are positional, so their order must match the procedure's parameters. The
            ' fixed "N" sits between ThirdParty and Supplier. The three Y/N flags and the two
            ' codes are recomputed from the controls rather than read back from m_oCheque. The
            ' current handler and the Action come last.
            dsChequeSaveRequest = DBCode.FillDataSetStayConnected("SetChequeRequest_v2", {sChequeID, sRequestDate,
                                                                              m_oCheque.RequestedByCode, m_oCheque.Bank,
                                                                              sValue, m_oCheque.Narrative,
                                                                              m_oCheque.LedgerNarrative, m_oCheque.Payee,
                                                                              IsProofRead, m_oCheque.Notes,
                                                                              m_oCheque.FeeEarnerCode, m_oCheque.ThirdParty, "N",
                                                                              m_oCheque.Supplier,
                                                                              m_oCheque.MatterCode, m_oCheque.OutlayCode,
                                                                              If(chkClientPayment.IsChecked = True, "Y", "N"),
                                                                              If(chkEFTYorN.IsChecked = True, "Y", "N"),
                                                                              If(chkOnceOffPayment.IsChecked = True, "Y", "N"),
                                                                              If(chkClientPayment.IsChecked, txtClientCode.EditValue.ToString, ""),
                                                                              If(chkOnceOffPayment.IsChecked, lkCaseAssociate.EditValue.ToString, ""),
                                                                              CurrentUser.msCurrentHandler, Action})


        Catch ex As Exception
            ' On failure the error is logged, the old status is restored and the message is shown.
            ' The dataset stays Nothing, so the next check returns 0.
            Application.LogHandledError(ex)
            m_oCheque.Status = sOldStatus
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
        End Try

        ' Zero is returned when there is no dataset, no table or no row. Callers see the same 0 as
        ' the StayOnScreen validation result.
        If dsChequeSaveRequest Is Nothing Then Return 0
        If dsChequeSaveRequest.Tables.Count = 0 Then
            dsChequeSaveRequest.Dispose()
            dsChequeSaveRequest = Nothing
            Return 0
        End If
        If dsChequeSaveRequest.Tables(0).Rows.Count = 0 Then
            dsChequeSaveRequest.Dispose()
            dsChequeSaveRequest = Nothing
            Return 0
        End If
        nID = 0
        Try
            ' The new ID is read from column "ID" of the first row. If the conversion fails, it is
            ' logged and nID stays 0.
            nID = CInt(dsChequeSaveRequest.Tables(0).Rows(0)("ID"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        dsChequeSaveRequest.Dispose()
        dsChequeSaveRequest = Nothing

        ' The cheque takes the returned ID even when it is 0.
        m_oCheque.ID = nID
        Return nID
    End Function


    ''' <summary>
    ''' Check before saving the cheque request
    ''' </summary>
    Private Function ValidateRequiredFields() As Boolean

        ' Validation stops at the first ticked option that fails. For example, with both options
        ' ticked, a valid client and no associate, the method returns False from the associate
        ' check. With neither ticked, bFlag stays False and the result is True.
        Dim bValidCheck As Boolean = False
        Dim bValidSelectedMatter As Boolean = False
        Dim bValidSelectedClient As Boolean = False
        Dim bValidSelectedCaseAssociate As Boolean = False
        Dim bFlag As Boolean = False

        If chkClientPayment.IsChecked = True Then
            bFlag = True
            ' The case selector's current matter is copied from the matter code before the
            ' validity result is checked, so it changes even when the method then returns False.
            bValidSelectedMatter = ValidateSelectedMatter()
            If txtMatterCode.EditValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtMatterCode.EditValue.ToString) Then
                msCase.CurrentMatter = CType(txtMatterCode.EditValue, String)
            End If
            If bValidSelectedMatter = False Then Return bValidCheck
        End If
        If chkOnceOffPayment.IsChecked = True Then
            bFlag = True
            bValidSelectedCaseAssociate = ValidateCaseAssociate()
            If bValidSelectedCaseAssociate = False Then Return bValidCheck
        End If

        ' True when neither option is checked, or when every checked option validated.
        If bValidSelectedMatter Or Not bFlag Or bValidSelectedCaseAssociate Then
            bValidCheck = True
        End If

        Return bValidCheck

    End Function

    ''' <summary>
    ''' Calls the Report
    ''' </summary>
    Private Sub CallChequeRequestReport(ByVal Cheq_ID As String)
        Dim dlgDynReports As DynamicParameter
        Try

            'Ensures user cannot leave until due processing is complete.
            BusyOrNot.SetBusy()
            ' The report's file-path ID is looked up by the report name "Cheque Requisition".
            Dim oParams() As OleDbParameter = {New OleDbParameter("@reportname", "Cheque Requisition")}
            Dim o = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), oParams, True)
            ' A Nothing scalar becomes 0; any other value is converted to Int64. The parameter
            ' string joins "ReqNo;" with the ID, so ID "42" gives "ReqNo;42".
            dlgDynReports = New DynamicParameter(IIf(o = Nothing, 0, Convert.ToInt64(o)), Nothing, Nothing, Nothing, "ReqNo;" + Cheq_ID, "Yes", "", True)

            ' Setting the owner keeps the report dialog tied to this window while ShowDialog
            ' blocks.
            dlgDynReports.Owner = Window.GetWindow(Me)
            dlgDynReports.ShowDialog()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear Client Code Before 'LoadMatter' code in LoadSetup
    ''' </summary>
    Private Sub ClearClientCode()
        Try
            ' Nothing is cleared when the client code is already empty. Otherwise the matter list,
            ' associate selection and list, and payee text that depend on the client are reset
            ' together.
            If txtClientCode.Text <> String.Empty Then
                txtClientCode.Text = String.Empty
                txtMatterCode.ItemsSource = Nothing
                lkCaseAssociate.EditValue = Nothing
                lkCaseAssociate.ItemsSource = Nothing
                lePayee.DisplayValue = String.Empty
                ' The payee popup is closed only when the payee editor is disabled.
                If lePayee.IsEnabled = False Then
                    lePayee.poPopup.IsOpen = False
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 'FetchBankDeatils'
    ''' </summary>
    Private Sub ValidateBankDetails(ByVal Key As String)
        Dim ds As New DataSet
        Try
            ' The lookup runs only after chkbankflag has been set by the EFT handlers or
            ' SetEFTDetailsVisibility. A Key other than "Client" or "Associate" does nothing.
            If chkbankflag = True Then
                If Key.Equals("Client") Then
                    ' The type code "C" with the client code selects which party's bank details
                    ' are fetched; the associate branch uses "A".
                    Dim filterparam() As OleDbParameter = {New OleDbParameter("@Value", "C"),
                                                   New OleDbParameter("@Code", txtClientCode.EditValue)}
                    ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchBankDeatils"), filterparam, True)

                    If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                        ' A warning appears if any of the first four columns of the first row is
                        ' empty; a DBNull converts to "" and counts as empty. When no row comes
                        ' back, no warning is shown. Because Or does not short-circuit, all four
                        ' columns are read.
                        If ds.Tables(0).Rows(0)(0).ToString = "" Or ds.Tables(0).Rows(0)(1).ToString = "" Or ds.Tables(0).Rows(0)(2).ToString = "" Or ds.Tables(0).Rows(0)(3).ToString = "" Then

                            Dim olist As New List(Of String)
                            olist.Add(KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), "Please update the Bank details for the Client " + txtClientCode.EditValue.ToString, ResCode.GetResourceString("Bankdetails"), MessageDialog.IconType.Warning, olist, Nothing, 1)
                        End If
                    End If
                ElseIf Key.Equals("Associate") Then
                    Dim filterparam() As OleDbParameter = {New OleDbParameter("@Value", "A"),
                                                            New OleDbParameter("@Code", lkCaseAssociate.EditValue)}
                    ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchBankDeatils"), filterparam, True)

                    If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                        If ds.Tables(0).Rows(0)(0).ToString = "" Or ds.Tables(0).Rows(0)(1).ToString = "" Or ds.Tables(0).Rows(0)(2).ToString = "" Or ds.Tables(0).Rows(0)(3).ToString = "" Then

                            Dim olist As New List(Of String)
                            olist.Add(KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), "Please update Bank details for the Associate " + lkCaseAssociate.EditValue.ToString, ResCode.GetResourceString("Bankdetails"), MessageDialog.IconType.Warning, olist, Nothing, 1)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Function ValidateSelectedMatter() As Boolean

        Try

            ' The check fails only when client payment is ticked and the client code is Nothing or
            ' an empty string. A caught exception is logged and the method still returns True.
            If chkClientPayment.IsChecked = True Then
                If (txtClientCode.EditValue Is Nothing) OrElse txtClientCode.EditValue.Equals(String.Empty) Then
                    lblError.Content = "Please Select Client Code"
                    Return False
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return True

    End Function

    Private Function ValidateCaseAssociate() As Boolean
        Try

            ' True comes back only when once-off payment is ticked and an associate is chosen. An
            ' unticked box or a caught exception yields False, which is why ValidateRequiredFields
            ' calls this only when the box is ticked.
            If chkOnceOffPayment.IsChecked = True Then
                If (lkCaseAssociate.EditValue Is Nothing) Then
                    lblError.Content = "Please Select " + Globals.CaseLabel + " Associate"
                    Return False
                End If
                Return True
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Load Case Associates
    ''' </summary>
    Private Sub LoadCaseAssociates()
        Try
            ' When the case selector is visible it supplies the matter; otherwise the matter text
            ' box does. In either case the global current matter is replaced only when its code is
            ' empty or different.
            If msCase.Visibility = Visibility.Visible Then

                If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
                    If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                        Globals.SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    ElseIf Globals.oMainWindow.moCurrentMatter.MatterCode <> msCase.CurrentMatter Then
                        Globals.SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    End If
                End If
                ' These codes on m_oCheque are the matter and client that AddOrUpdateCheque later
                ' sends.
                m_oCheque.MatterCode = msCase.CurrentMatter
                m_oCheque.ClientCode = msCase.ContactCode
            Else

                If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
                    If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                        Globals.SetCurrentMatterAndFormFields(CStr(txtMatterCode.EditValue))
                    ElseIf Globals.oMainWindow.moCurrentMatter.MatterCode <> txtMatterCode.EditValue Then
                        Globals.SetCurrentMatterAndFormFields(CStr(txtMatterCode.EditValue))
                    End If
                End If
                m_oCheque.MatterCode = CStr(txtMatterCode.EditValue)
                m_oCheque.ClientCode = CStr(txtClientCode.EditValue)
            End If


            Dim ds As DataSet
            Dim sMatterCode As String = String.Empty


            ' The case selector's matter is preferred whenever it is not Nothing, even if the
            ' selector is hidden.
            sMatterCode = If(msCase.CurrentMatter Is Nothing, CStr(txtMatterCode.EditValue), msCase.CurrentMatter)

            ds = DBCode.FillDataSetWithoutTransactionStayConnected("CaseAssociateLoadMainGrid", {sMatterCode, "N"})
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                lkCaseAssociate.ItemsSource = ds.Tables(0)
                ' The description and fee earner come from the global current matter, which the
                ' steps above may just have replaced.
                tbMatterDescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription
                leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub chkEFTYorN_Checked(sender As Object, e As RoutedEventArgs) Handles chkEFTYorN.Checked
        Dim oBank As BankListItemSAM4 = Nothing
        ' Setting the flag enables the bank-detail warnings in ValidateBankDetails.
        chkbankflag = True

        ' The client-payment option stays visible unless a bank is found whose ClientAccount is
        ' not "Y". In that case the option is hidden and unticked. A lookup exception is swallowed
        ' and treated as no bank, which keeps the option visible.
        If Not String.IsNullOrEmpty(leBanks.Text) Then
            Try
                oBank = BankListItemSAM4.GetBank(leBanks.Text)
            Catch
            End Try
            If oBank IsNot Nothing Then
                If oBank.ClientAccount = "Y" Then
                    chkClientPayment.Visibility = Visibility.Visible
                    chkClientPaymentViewbox.Visibility = Visibility.Visible
                Else
                    chkClientPayment.Visibility = Visibility.Hidden
                    chkClientPaymentViewbox.Visibility = Visibility.Hidden
                    grdSelectClientPayment.Visibility = Visibility.Hidden
                    chkClientPayment.IsChecked = False
                End If
            Else
                chkClientPayment.Visibility = Visibility.Visible
                chkClientPaymentViewbox.Visibility = Visibility.Visible
            End If
        Else
            chkClientPayment.Visibility = Visibility.Visible
            chkClientPaymentViewbox.Visibility = Visibility.Visible
        End If

        ' The once-off option is shown whenever EFT is ticked, whatever the bank.
        chkOnceOffPayment.Visibility = Visibility.Visible
        chkOnceOffPaymentViewbox.Visibility = Visibility.Visible


    End Sub

    Private Sub chkEFTYorN_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkEFTYorN.Unchecked
        ' Unticking EFT hides both dependent options and clears them, so they cannot be saved as
        ' "Y" without EFT.
        chkClientPayment.Visibility = Visibility.Hidden
        chkClientPayment.IsChecked = False
        chkClientPaymentViewbox.Visibility = Visibility.Hidden
        grdSelectClientPayment.Visibility = Visibility.Hidden

        chkOnceOffPayment.Visibility = Visibility.Hidden
        chkOnceOffPaymentViewbox.Visibility = Visibility.Hidden

        lkCaseAssociate.Visibility = Visibility.Hidden

        chkOnceOffPayment.IsChecked = False

    End Sub

    Private Sub SetEFTDetailsVisibility()
        Dim dt As New DataTable
        Dim oBank As BankListItemSAM4 = Nothing
        ' The first column of the first row decides the layout. If no rows come back, no
        ' visibility changes are made here, though chkbankflag is still set.
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchEFTDetails"))
        chkbankflag = True
        If dt.Rows.Count > 0 Then
            ' EFT is offered only when that value is "Y" and Globals.IsSAM4 is False. Otherwise
            ' every EFT-related control is hidden and both options are unticked.
            If dt.Rows(0)(0) = "Y" And Not Globals.IsSAM4 Then

                chkEFTYorN.Visibility = Visibility.Visible
                chkEFTViewbox.Visibility = Visibility.Visible

                ' With EFT already ticked, the same bank rule as the Checked handler applies. With
                ' it unticked, the dependent options are hidden and cleared.
                If chkEFTYorN.IsChecked = True Then
                    If Not String.IsNullOrEmpty(leBanks.Text) Then
                        Try
                            oBank = BankListItemSAM4.GetBank(leBanks.Text)
                        Catch
                        End Try
                        If oBank IsNot Nothing Then
                            If oBank.ClientAccount = "Y" Then
                                chkClientPayment.Visibility = Visibility.Visible
                                chkClientPaymentViewbox.Visibility = Visibility.Visible
                            Else
                                chkClientPayment.Visibility = Visibility.Hidden
                                chkClientPaymentViewbox.Visibility = Visibility.Hidden
                                grdSelectClientPayment.Visibility = Visibility.Hidden
                                chkClientPayment.IsChecked = False
                            End If
                        Else
                            chkClientPayment.Visibility = Visibility.Visible
                            chkClientPaymentViewbox.Visibility = Visibility.Visible
                        End If
                    End If
                Else
                    chkClientPayment.Visibility = Visibility.Hidden
                    chkClientPaymentViewbox.Visibility = Visibility.Hidden
                    grdSelectClientPayment.Visibility = Visibility.Hidden
                    chkOnceOffPayment.Visibility = Visibility.Hidden
                    chkClientPayment.IsChecked = False
                    chkOnceOffPaymentViewbox.Visibility = Visibility.Hidden
                    lkCaseAssociate.Visibility = Visibility.Hidden
                    chkOnceOffPayment.IsChecked = False
                End If
            Else
                chkClientPayment.Visibility = Visibility.Hidden
                chkClientPaymentViewbox.Visibility = Visibility.Hidden
                grdSelectClientPayment.Visibility = Visibility.Hidden
                chkClientPayment.IsChecked = False
                chkEFTYorN.Visibility = Visibility.Hidden
                chkEFTViewbox.Visibility = Visibility.Hidden
                chkOnceOffPayment.Visibility = Visibility.Hidden
                chkOnceOffPaymentViewbox.Visibility = Visibility.Hidden
                lkCaseAssociate.Visibility = Visibility.Hidden
                chkOnceOffPayment.IsChecked = False
            End If
        End If
    End Sub

    Private Sub txtValue_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' The adjusted balance is mdClientCurBal plus the entered value, formatted to two
        ' decimals. For example, a balance of 100 and a value of -250.5 give -150.5, shown as
        ' "(150.50)" in red. A result of 0 or more is shown in black.
        Dim ClientCurAdjusted As Double = mdClientCurBal
        Dim strClientCurAdjusted As String

        ClientCurAdjusted = ClientCurAdjusted + txtValue.EditValue

        strClientCurAdjusted = Format(ClientCurAdjusted, "N2")

        If ClientCurAdjusted < 0 Then
            strClientCurAdjusted = "(" + strClientCurAdjusted.Replace("-", "") + ")"
            txtClientCurAdjusted.Foreground = Brushes.Red
        Else
            txtClientCurAdjusted.Foreground = Brushes.Black
        End If

        txtClientCurAdjusted.Text = strClientCurAdjusted
    End Sub

#End Region

#End Region

    Private Sub btnNarrSuffix_Checked(sender As Object, e As RoutedEventArgs) Handles btnNarrSuffix.Checked
        ' Prefix and suffix act as a pair: checking one unchecks the other, then the narratives
        ' list drops down for a choice.
        btnNarrPrefix.IsChecked = False
        leNarratives.DropDown()
    End Sub

    Private Sub btnNarrPrefix_Checked(sender As Object, e As RoutedEventArgs) Handles btnNarrPrefix.Checked
        btnNarrSuffix.IsChecked = False
        leNarratives.DropDown()
    End Sub
End Class
