' Handles the cheque request dialog's response to a matter being chosen, and runs its action
' buttons. On matter selection, the dialog puts the matter code into m_oCheque and brings the main
' window's current matter into line with it. It then looks up the default bank and loads balance
' figures into text fields and the md balance members. For client payments it also defaults the
' payee and narratives, and it recomputes the adjusted client balance. OK, Release and Print each
' save through AddOrUpdateCheque. That call returns -1 to close as cancelled, 0 to stay open after
' its own message, or the cheque ID to carry on. The narrative and payee key handlers fill in the
' ledger narrative automatically until the cheque holds text of its own.
Imports KHButtons
Imports KHCommonControls
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports KHSkins

Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window

#Region "Matter Select Processing"


    '/// <summary>
    '/// Handles the NewMatterSelected event of the msCase control - Gets fired when a new matter is selected by the user.
    '/// </summary>

    Private Sub msCase_NewMatterSelected(ByVal sMatterCode As String) Handles msCase.NewMatterSelected

        ' This call sits outside the Try, so an exception from it is not logged by this handler's
        ' Catch.
        NewMatterSelected()

        Try
            ' The cheque takes msCase.CurrentMatter rather than the sMatterCode argument, which
            ' this handler never reads.
            m_oCheque.MatterCode = msCase.CurrentMatter

            ' The main window's matter is reset only when its code is blank or differs from the
            ' selection. Reselecting the same matter does not reload the form fields.
            If oMainWindow.moCurrentMatter IsNot Nothing Then
                If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                    SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                Else
                    If oMainWindow.moCurrentMatter.MatterCode <> msCase.CurrentMatter Then
                        SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    End If
                End If
            End If

            ' Client name and description are read from the main window's matter after the refresh
            ' above has aligned it with the selection.
            tbClientName.Text = oMainWindow.moCurrentMatter.ClientName
            tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription

            ' The bank and fee earner defaults are looked up only when the cheque has a matter
            ' code.
            If Not String.IsNullOrEmpty(m_oCheque.MatterCode) Then
                Dim oBanksSet As DataSet = Nothing
                Try
                    ' A query failure is swallowed and leaves oBanksSet as Nothing. m_oCheque.Bank
                    ' then keeps its earlier value, and the bank lookup below uses that value.
                    oBanksSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetDefaultBankAccountSAM4", oMainWindow.moCurrentMatter.MatterCode, m_oCheque.ClientOrOfficeAccount)
                Catch
                End Try
                If oBanksSet IsNot Nothing Then
                    ' Only the first row's DefaultBankAccount is used. An empty result leaves the
                    ' cheque's bank unchanged.
                    If oBanksSet.Tables IsNot Nothing AndAlso _
                       oBanksSet.Tables.Count > 0 AndAlso _
                       oBanksSet.Tables(0).Rows IsNot Nothing AndAlso _
                       oBanksSet.Tables(0).Rows.Count > 0 Then
                        m_oCheque.Bank = oBanksSet.Tables(0).Rows(0)("DefaultBankAccount").ToString.Trim
                    End If
                    ' Disposal errors are ignored so they cannot abort the rest of the matter
                    ' refresh.
                    Try
                        oBanksSet.Dispose()
                    Catch
                    End Try
                    oBanksSet = Nothing
                End If

                Dim oBank As BankListItemSAM4 = Nothing
                Try
                    ' A failed or empty lookup leaves oBank as Nothing, which clears both bank
                    ' fields below.
                    oBank = BankListItemSAM4.GetBank(m_oCheque.Bank)
                Catch
                End Try
                If oBank IsNot Nothing Then
                    leBanks.Text = m_oCheque.Bank
                    leBanksDescription.Text = oBank.Description
                    ' A ClientAccount of "Y" shows the client resource text, with
                    ' Globals.ClientLabel as its argument. Any other value, blank included, shows
                    ' the outlay text.
                    If oBank.ClientAccount = "Y" Then
                        tbClientOrDeposit.Text = ResCode.GetResourceString("BankAccountClient", Globals.ClientLabel)
                    Else
                        tbClientOrDeposit.Text = ResCode.GetResourceString("BankAccountOutlay")
                    End If
                Else
                    leBanks.Text = String.Empty
                    leBanksDescription.Text = String.Empty
                End If

                leFeeEarner.EditValue = oMainWindow.moCurrentMatter.FeeEarner
            End If

            ' Holds only the first table of the result. Because Tables(0) is indexed on the same
            ' line, a result with no tables ends up in the Catch.
            Dim oBalancesSet As DataTable = Nothing
            Try
                ' If the query throws, the error is logged and the balance fields are cleared so
                ' the previous matter's figures are not kept.
                oBalancesSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterBalances", m_oCheque.MatterCode).Tables(0)

            Catch ex As Exception
                Application.LogHandledError(ex)
                txtOutlayAccount.Text = String.Empty
                txtClientCurAccount.Text = String.Empty
                mdOutlayBal = 0
                mdClientCurBal = 0
                mdClientDepBal = 0
                mdUnpostedClientCurBal = 0
                mdUnpostedClientDepBal = 0
                mdUnpostedOutlayBal = 0
                mdOutstandingOfficeCheques = 0
                mdOutstandingClientCheques = 0
            End Try
            ' When the query succeeds but returns zero rows, nothing below assigns anything. The
            ' text fields and balance members keep whatever they held before.
            If oBalancesSet IsNot Nothing Then
                Dim oRow As DataRow
                If oBalancesSet.Rows.Count > 0 Then
                    oRow = oBalancesSet.Rows(0)
                    'Populate
                    If IsDBNull(oRow("OutlayBal")) Then
                        ' A null balance both displays and counts as zero, formatted with two
                        ' decimals and group separators.
                        txtOutlayAccount.Text = Format(0, "N2")
                        mdOutlayBal = 0
                    Else
                        txtOutlayAccount.Text = Format(oRow("OutlayBal"), "N2")
                        mdOutlayBal = oRow("OutlayBal")
                        ' The row value is compared directly as an Object, so this relies on
                        ' late-bound comparison. mdOutlayBal keeps its sign; only the displayed
                        ' text changes.
                        If oRow("OutlayBal") < 0 Then
                            ' Negative amounts are shown in brackets. For example, -1234.5 formats
                            ' as "-1,234.50" under an en-US culture and then becomes "(1,234.50)".
                            txtOutlayAccount.Text = "(" & txtOutlayAccount.Text.Replace("-", "") & ")"
                        End If
                    End If


                    If IsDBNull(oRow("ClientCurBal")) Then
                        txtClientCurAccount.Text = Format(0, "N2")
                        mdClientCurBal = 0
                    Else
                        txtClientCurAccount.Text = Format(oRow("ClientCurBal"), "N2")
                        mdClientCurBal = oRow("ClientCurBal")
                        ' Same bracket rule as the outlay balance, but tested on the stored member
                        ' rather than on the raw row value.
                        If mdClientCurBal < 0 Then
                            txtClientCurAccount.Text = "(" & txtClientCurAccount.Text.Replace("-", "") & ")"
                        End If
                    End If

                    ' The remaining columns are stored in balance members only; this handler
                    ' updates no text field for them.
                    If IsDBNull(oRow("ClientDepBal")) Then
                        mdClientDepBal = 0
                    Else
                        mdClientDepBal = oRow("ClientDepBal")
                    End If

                    If IsDBNull(oRow("UnpostedClientCurrent")) Then
                        mdUnpostedClientCurBal = 0
                    Else
                        mdUnpostedClientCurBal = oRow("UnpostedClientCurrent")
                    End If

                    If IsDBNull(oRow("UnpostedClientDeposit")) Then
                        mdUnpostedClientDepBal = 0
                    Else
                        mdUnpostedClientDepBal = oRow("UnpostedClientDeposit")
                    End If

                    If IsDBNull(oRow("UnpostedOutlayBal")) Then
                        mdUnpostedOutlayBal = 0
                    Else
                        mdUnpostedOutlayBal = oRow("UnpostedOutlayBal")
                    End If

                    If IsDBNull(oRow("OutstandingOfficeCheques")) Then
                        mdOutstandingOfficeCheques = 0
                    Else
                        mdOutstandingOfficeCheques = oRow("OutstandingOfficeCheques")
                    End If


                    If IsDBNull(oRow("OutstandingClientCheques")) Then
                        mdOutstandingClientCheques = 0
                    Else
                        mdOutstandingClientCheques = oRow("OutstandingClientCheques")
                    End If
                End If

                oBalancesSet.Dispose()
                oBalancesSet = Nothing
            End If

            ' For a client payment, the client code, payee and client name follow the matter's
            ' contact. They are rewritten only when the code is empty or differs from
            ' msCase.ContactCode.
            If chkClientPayment.IsChecked = True Then
                If txtClientCode.EditValue Is Nothing Then
                    txtClientCode.EditValue = msCase.ContactCode
                    lePayee.DisplayValue = msCase.Contact.Name
                    tbClientName.Text = msCase.Contact.Name
                ElseIf txtClientCode.EditValue.ToString <> msCase.ContactCode Then
                    txtClientCode.EditValue = msCase.ContactCode
                    lePayee.DisplayValue = msCase.Contact.Name
                    tbClientName.Text = msCase.Contact.Name
                End If

                ' The narrative is regenerated as "Pd " plus the contact name when it is empty or
                ' already starts with "pd " in any case. An automatically built narrative
                ' therefore follows contact changes, while custom text is kept.
                If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                    leNarratives.EditValue = ""
                    leNarratives.DisplayValue = "Pd " & msCase.Contact.Name
                    m_oCheque.Narrative = leNarratives.DisplayValue
                ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, If(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length)).ToLower Then
                    leNarratives.EditValue = ""
                    leNarratives.DisplayValue = "Pd " & msCase.Contact.Name
                    m_oCheque.Narrative = leNarratives.DisplayValue
                End If

                ' The same two rules as for the main narrative, applied to the ledger narrative
                ' and m_oCheque.LedgerNarrative.
                If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                    leLedgerNarratives.EditValue = ""
                    leLedgerNarratives.DisplayValue = "Pd " & msCase.Contact.Name
                    m_oCheque.LedgerNarrative = leLedgerNarratives.DisplayValue
                ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, If(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length)).ToLower Then
                    leLedgerNarratives.EditValue = ""
                    leLedgerNarratives.DisplayValue = "Pd " & msCase.Contact.Name
                    m_oCheque.LedgerNarrative = leLedgerNarratives.DisplayValue
                End If
            End If

            ' txtValue_EditValueChanged is detached for the adjusted balance recalculation and
            ' reattached right after it.
            RemoveHandler txtValue.EditValueChanged, AddressOf txtValue_EditValueChanged

            ' The adjusted figure is the client current balance plus the cheque value. For
            ' example, a balance of 100 and a value of -250 give -150, shown as "(150.00)" in red.
            Dim dblAmount As Double = mdClientCurBal
            Dim dblAdjusted As Double = dblAmount + m_oCheque.Value
            Dim sValue As String
            sValue = Format(dblAdjusted, "N2")
            If dblAdjusted < 0 Then
                sValue = "(" & sValue.Replace("-", "") & ")"
                txtClientCurAdjusted.Foreground = Brushes.Red
            Else
                txtClientCurAdjusted.Foreground = Brushes.Black
            End If
            txtClientCurAdjusted.Text = sValue

            AddHandler txtValue.EditValueChanged, AddressOf txtValue_EditValueChanged

            ' Case associates are reloaded last, after the balances and narratives have been set.
            LoadCaseAssociates()

        Catch ex As Exception
            ' Any failure above is logged and the remaining steps are skipped, so fields may stay
            ' partly updated.
            Application.LogHandledError(ex)
        End Try

    End Sub

    '/// <summary>
    '/// Handles the OK button click event
    '/// </summary>

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click

        ' Saving happens only after the required fields pass. The save uses the "Updated" stage.
        If ValidateRequiredFields() Then

            Dim iCheque As Integer = AddOrUpdateCheque("Updated")

            ' -1 closes the dialog as cancelled without setting DialogResult.
            If iCheque = -1 Then
                Me.Cancelled = True
                Me.Close()
                Exit Sub
            ElseIf iCheque = 0 Then
                'Message Shown in Save Procedure
                Exit Sub
            End If

            Me.Cancelled = False
            Me.DialogResult = True

            Me.Close()

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Each key release copies the narrative into the cheque. While the cheque's ledger narrative
    ''' is still empty, the ledger box is overwritten with the same text, with Loading raised only
    ''' around that write.
    ''' </summary>
    Private Sub mtxtNarr_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mtxtNarr.KeyUp
        m_oCheque.Narrative = mtxtNarr.Text
        If m_oCheque.LedgerNarrative = "" Then
            leLedgerNarratives.Loading = True
            mtxtLedgerNarr.Text = m_oCheque.Narrative
            leLedgerNarratives.Loading = False
        End If
    End Sub

    ''' <summary>
    ''' On focus, an empty ledger narrative adopts whatever the box shows, such as mirrored text. If
    ''' that text is non-empty, mtxtNarr_KeyUp and mtxtPayee_KeyUp stop overwriting the box.
    ''' </summary>
    Private Sub mtxtLedgerNarr_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mtxtLedgerNarr.GotFocus
        If m_oCheque.LedgerNarrative = "" Then
            m_oCheque.LedgerNarrative = mtxtLedgerNarr.Text
        End If
    End Sub

    ''' <summary>
    ''' Typed ledger text becomes the cheque's own. Clearing the box back to empty lets the
    ''' narrative and payee handlers fill it again.
    ''' </summary>
    Private Sub mtxtLedgerNarr_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mtxtLedgerNarr.KeyUp
        m_oCheque.LedgerNarrative = mtxtLedgerNarr.Text
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles btnCancel.Click

        ' Closes as cancelled without setting DialogResult.
        Me.Cancelled = True
        Me.Close()

    End Sub

    Private Sub btnRelease_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRelease.Click
        Dim sSubject As String
        Dim sBodyHTML As String
        ' The notification goes to msChequeApprover, read once when the click starts.
        Dim sNotifyTo As String = msChequeApprover

        If ValidateRequiredFields() Then

            Dim iCheque As Integer

            ' The stage stays "Released" unless the PFChequeProcess setting is on; it reads False
            ' when absent. With it on, handler type "P" releases to accounts, "L" or "F" to the
            ' matter partner, and any other type to the matter fee earner.
            Dim sStage As String = "Released"
            Dim sReleaseTo As String = ""
            'Check if cheque requests are processed within Cheque Administration module
            If CommonMethods.GetSystemSettingsBool("PFChequeProcess", False) Then
                'Need to check Handler type and determine status or sStage accordingly
                If CurrentUser.msCurrentHandlerType = "P" Then
                    'Release to accounts
                    sStage = "Released to Accounts"
                ElseIf CurrentUser.msCurrentHandlerType = "L" Or CurrentUser.msCurrentHandlerType = "F" Then
                    sStage = "Released to Matter Partner"
                Else
                    sStage = "Released to " & MatterLabel & " " & SharedProc.FeeEarnerLabel
                End If
            End If
            ' The fee earner prompt runs only when sStage equals the fee earner release text built
            ' from the current MatterLabel and FeeEarnerLabel.
            If (oMainWindow.moCurrentMatter.FeeEarner Is Nothing Or String.IsNullOrEmpty(oMainWindow.moCurrentMatter.FeeEarner)) And sStage = "Released to " & MatterLabel & " " & SharedProc.FeeEarnerLabel Then
                ' When the matter has no fee earner, the user must pick a handler. Cancelling
                ' abandons the release before anything is saved; otherwise the chosen handler's
                ' code becomes sReleaseTo.
                Dim oMatSt As New SelectHandlerDialog
                oMatSt.lText.Text = MatterLabel & " " & SharedProc.FeeEarnerLabel & " is not specified. Please select a " & SharedProc.FeeEarnerLabel & " to release cheque to:"
                oMatSt.ShowDialog()

                If oMatSt.Cancelled Then
                    oMatSt = Nothing
                    Exit Sub
                Else
                    sReleaseTo = oMatSt.leHandler.SelectedItem.Code
                End If

            ElseIf (oMainWindow.moCurrentMatter.Partner Is Nothing Or String.IsNullOrEmpty(oMainWindow.moCurrentMatter.Partner)) And sStage = "Released to Matter Partner" Then
                ' The same prompt for a matter without a partner when releasing to the matter
                ' partner.
                Dim oMatSt As New SelectHandlerDialog
                oMatSt.lText.Text = MatterLabel & " " & PartnerLabel & " is not specified. Please select a " & PartnerLabel & " to release cheque to:"
                oMatSt.ShowDialog()

                If oMatSt.Cancelled Then
                    oMatSt = Nothing
                    Exit Sub
                Else
                    sReleaseTo = oMatSt.leHandler.SelectedItem.Code
                End If

            End If

            ' Release is refused when the matter has no contact or the contact's Approved flag is
            ' not 1. Both cases show the same message and exit before the cheque is saved.
            If msCase.Contact Is Nothing Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotReleaseHeader"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)
                Exit Sub
            End If

            If msCase.Contact.Approved <> 1 Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotReleaseHeader"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)
                Exit Sub
            End If

            ' Saves with the computed stage. The return codes mean the same as for the OK button.
            iCheque = AddOrUpdateCheque(sStage)

            If iCheque <> -1 Then
                If iCheque = 0 Then
                    'Message shon in save procedure
                    Exit Sub
                End If
            Else
                Me.Cancelled = True
                Me.Close()
                Exit Sub
            End If

            'Set Status to Release
            DBCode.ExecuteNonQueryStayConnected("ReleaseChequeRequest_v2", iCheque.ToString(), CurrentUser.msCurrentHandler, If(sReleaseTo Is Nothing Or String.IsNullOrEmpty(sReleaseTo), "", sReleaseTo))

            ' The release has already been recorded by this point, with the current handler and a
            ' release-to code that is blank when none was chosen. A failed email therefore does
            ' not undo it.
            If chkNotifyRelease.IsChecked = True Then
                Dim bSent As Boolean
                ' Values inserted into the body are HTML-encoded, and CRLF line breaks are then
                ' turned into <br> tags.
                sSubject = ResCode.GetResourceString("ChequeReqReleaseSubject", m_oCheque.ID.ToString, m_oCheque.MatterCode.Trim, m_oCheque.Notes.Trim)
                sBodyHTML = ResCode.GetResourceString("ChequeReqReleaseBody", HTMLEncode(CurrentUser.msCurrentHandlerName), "mailto:" & CurrentUser.msCurrentHandlerEmail, m_oCheque.ID.ToString, HTMLEncode(msCase.CurrentMatter.ToString), HTMLEncode(tbClientName.Text.Trim), HTMLEncode(tbMatterDescription.Text.Trim))
                sBodyHTML = sBodyHTML.Replace(vbCrLf, "<br>")
                Try
                    ' An exception from sending is treated the same as a failed send.
                    bSent = MailOut.OLNotifyByEmail(sNotifyTo, sSubject, sBodyHTML, True, MailOut.MailPriority.Normal)
                Catch
                    bSent = False
                End Try
                If bSent = False Then
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkin.GetResourceString("YesButton"))
                    oButtons.Add(KHSkin.GetResourceString("NoButton"))
                    ' On a failed send the user is asked about a manual fallback.
                    Dim iRet As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeReqReleaseNotificationFailed", msChequeApprover), ResCode.GetResourceString("ChequeReqReleaseNotificationFailedHeader"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)
                    If iRet = 1 Then
                        'No
                        sBodyHTML = ResCode.GetResourceString("ChequeReqReleaseBodyCopy", CurrentUser.msCurrentHandlerName, CurrentUser.msCurrentHandlerEmail, m_oCheque.ID.ToString, msCase.CurrentMatter.ToString, tbClientName.Text.Trim, tbMatterDescription.Text.Trim)
                        sBodyHTML = "Send To: " & msChequeApprover & vbCrLf & "Subject: " & sSubject & vbCrLf & vbCrLf & sBodyHTML
                        Clipboard.Clear()
                        Clipboard.SetText(sBodyHTML)

                        oButtons = New List(Of String)
                        oButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TextCopiedPasteToEmail"), ResCode.GetResourceString("ChequeReqReleaseNotificationFailedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                    End If
                End If
            End If

            ' The dialog closes with success even when the email failed, since the release is
            ' already stored.
            Me.Cancelled = False
            Me.DialogResult = True

            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' The dialog closes only when the return succeeds; a failure is logged and the dialog stays
    ''' open. DialogResult is not set.
    ''' </summary>
    Private Sub btnReturn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReturn.Click
        Try
            ' With no cheque loaded, the dialog just closes without a database call.
            If Not m_oCheque Is Nothing Then
                DBCode.ExecuteNonQueryStayConnected("ReturnChequeRequest", m_oCheque.ID)
            End If
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a ledger view for the cheque's matter. It uses an external program,
    ''' DotNetACLedgerWindow or ACLedgerWindow, depending on IsSAM4 and the billing settings. No
    ''' Handles clause is attached, so it is wired up elsewhere.
    ''' </summary>
    Private Sub ShowAcLedgerDialog(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If IsSAM4 Then
            Dim UseNewerCtlFunctions As Boolean = False
            ' The in-process window is used when the setting is All, or when it is User and the
            ' user preference is on.
            If UseDotNetSAM4Billing = DotNetSAM4BillingAcFunctionsType.All Then
                UseNewerCtlFunctions = True
            ElseIf UseDotNetSAM4Billing = DotNetSAM4BillingAcFunctionsType.User And UseDotNetSAM4BillingUserPreference Then
                UseNewerCtlFunctions = True
            End If
            If Not UseNewerCtlFunctions Then
                ' With an empty program location and the newer functions off, the click does
                ' nothing.
                If Not String.IsNullOrEmpty(SAM4AccFunctionsLocation) Then
                    Dim proc As System.Diagnostics.Process = Nothing
                    Dim bRet As Boolean = False
                    Try
                        proc = New System.Diagnostics.Process
                        proc.StartInfo.FileName = SAM4AccFunctionsLocation
                        proc.StartInfo.UseShellExecute = False
                        proc.StartInfo.RedirectStandardOutput = False
                        ' The working directory is the path up to the last backslash. A path with
                        ' no backslash makes Substring throw; the Catch logs it, and nothing
                        ' starts.
                        proc.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                        ' For example, matter "ABC/1" and handler "XY" give the arguments:
                        ' Matter="ABC/1" action=LEDGER user=XY.
                        proc.StartInfo.Arguments = "Matter=""" & msCase.CurrentMatter & """ action=LEDGER user=" & CurrentUser.msCurrentHandler
                        bRet = proc.Start()
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                    If proc IsNot Nothing Then
                        Try
                            If bRet Then
                                ' The dialog waits only if the process started. Errors from
                                ' waiting, closing and disposing are ignored so the handler can
                                ' return normally.
                                WaitForProcessToExit.DoWaitForProcessToExit(proc, Window.GetWindow(sender))
                            End If
                        Catch
                        End Try
                        Try
                            proc.Close()
                        Catch
                        End Try
                        Try
                            proc.Dispose()
                        Catch
                        End Try
                        proc = Nothing
                    End If
                Else
                    ' NO SOLUTION SAM4 no running and able
                End If
            Else
                ' The window is keyed by the cheque's matter code, owned by this dialog's window,
                ' and shown modally.
                Dim oOfficeLedgerWindow As New DotNetACLedgerWindow(m_oCheque.MatterCode)
                oOfficeLedgerWindow.Owner = Window.GetWindow(Me)
                oOfficeLedgerWindow.ShowDialog()
            End If

        Else
            ' When IsSAM4 is off, ACLedgerWindow is always used, set up in the same way.
            Dim oOfficeLedgerWindow As New ACLedgerWindow(m_oCheque.MatterCode)
            oOfficeLedgerWindow.Owner = Window.GetWindow(Me)
            oOfficeLedgerWindow.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Typing a payee rebuilds both narrative boxes as "Pd " plus the payee while the cheque's
    ''' narratives are empty. This handler does not set m_oCheque.Narrative, so the boxes keep
    ''' following the payee until the narrative is typed.
    ''' </summary>
    Private Sub mtxtPayee_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mtxtPayee.KeyUp
        If m_oCheque.Narrative = "" Then
            leNarratives.Loading = True
            mtxtNarr.Text = "Pd " & mtxtPayee.Text
            leNarratives.Loading = False
        End If
        If m_oCheque.LedgerNarrative = "" Then
            leLedgerNarratives.Loading = True
            mtxtLedgerNarr.Text = "Pd " & mtxtPayee.Text
            leLedgerNarratives.Loading = False
        End If
    End Sub

    ''' <summary>
    ''' Unlike OK and Release, this runs no ValidateRequiredFields check before saving with the
    ''' "Printed" stage.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrint.Click
        Try
            Dim iCheque As Integer = AddOrUpdateCheque("Printed")

            If iCheque = -1 Then
                Me.Cancelled = True
                Me.Close()
                Exit Sub
            ElseIf iCheque = 0 Then
                'Message Shown in Save Procedure
                Exit Sub
            End If

            ' The report is run with the saved cheque's ID as a string.
            CallChequeRequestReport(CStr(iCheque))

            ' The dialog stays open after printing; only Cancelled is cleared.
            Me.Cancelled = False

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The clear button appears on focus only when a code is present and contact selection is
    ''' enabled. An empty code hides it.
    ''' </summary>
    Private Sub txtClientCode_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            If txtClientCode.Text <> "" Then
                If btnSelectContact.IsEnabled Then
                    btnClearCode.Visibility = Windows.Visibility.Visible
                End If
            Else
                btnClearCode.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' The clear button is hidden again whenever the code box loses focus.
    ''' </summary>
    Private Sub txtClientCode_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            btnClearCode.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
