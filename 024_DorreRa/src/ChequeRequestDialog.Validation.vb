' Checks the fields of the cheque request dialog in a fixed order: matter, bank, payee, value,
' narratives, fee earner, and then the matter's balances. Each failed check shows a message and
' returns a ValidationResult that either keeps the dialog open or exits it, so the caller acts on
' the first failure only. Values that pass are copied into the shared m_oCheque object as the
' checks proceed, so an early return can leave that object partly updated. Release requests also
' pass through an approval window when the value exceeds a configured office or client limit.
' Globals.IsNoBar decides whether a balance breach blocks outright or can be overridden.
Imports System.Windows
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Editors.Settings
Imports KHSkins
Imports KHCommonControls

Partial Public Class ChequeRequestDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Returns ValidationPassed only when every check clears. The Action argument matters only when
    ''' it equals "Released", which adds the approval-limit step. A check that finds a problem shows
    ''' a dialog through Globals and maps the chosen button number to StayOnScreen or ExitScreen,
    ''' moving focus back to the offending control when the user stays.
    ''' </summary>
    Private Function Validate(ByVal Action As String) As ValidationResult
        Dim oMsgButtons As List(Of String)
        Dim iButtonResult As Integer
        Dim iResult As Integer
        Dim oBank As BankListItemSAM4 = Nothing

        ' A matter counts as present when either the matter selector or the matter code box has a
        ' value, so this message appears only when both are empty. The label placeholder in the
        ' message is filled from Globals.MatterLabel.
        If String.IsNullOrEmpty(Me.msCase.CurrentMatter) And String.IsNullOrEmpty(Me.txtMatterCode.EditValue) Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))

            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoMatter", {Globals.MatterLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            ' Result 1 keeps the dialog open and result 2 exits. Any other result falls through to
            ' the next check, and the same handling repeats for each required field except the bank.
            If iButtonResult = 1 Then
                Me.msCase.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' Any exception from the lookup is swallowed and oBank stays Nothing, so a bank name that
        ' cannot be resolved is reported the same way as a missing one.
        Try
            oBank = BankListItemSAM4.GetBank(Me.leBanks.Text)
        Catch
        End Try

        If oBank Is Nothing Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoBank"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
            ' Unlike the other checks, an unrecognised button result here also stays on screen.
            ' Continuing with oBank as Nothing would throw at the ValidBank test below.
            Return ValidationResult.StayOnScreen
        End If

        ' A bank that exists but is flagged invalid stops here on result 1 or 2. Any other result
        ' carries on with that bank.
        If Not oBank.ValidBank Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedInvalidBank"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' The bank text is stored only after the bank checks above have cleared.
        If Not String.IsNullOrEmpty(Me.leBanks.Text) Then
            Me.m_oCheque.Bank = Me.leBanks.Text
        Else
            Me.m_oCheque.Bank = String.Empty
        End If
        If Me.lePayee.DisplayValue = "" Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoPayee"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Me.lePayee.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        ' Payee keeps the text shown in the lookup while Supplier keeps its underlying edit value,
        ' so both the readable name and the selected key go into the cheque.
        Me.m_oCheque.Payee = Me.lePayee.DisplayValue
        Me.m_oCheque.Supplier = Me.lePayee.EditValue

        ' MatterCode is taken from the matter selector's current matter.
        Me.m_oCheque.MatterCode = Me.msCase.CurrentMatter


        ' Zero and negative values are rejected; for example, 0.00 or -5.00 raise the no-value
        ' message, while 0.01 passes.
        If Me.txtValue.EditValue <= 0 Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoValue"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Me.txtValue.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' Approval limits apply only to a release. Any other Action skips straight to storing the
        ' value.
        If Action = "Released" Then
            ' Only an account flag of "O" selects the office limit. Every other value, including
            ' an empty one, is checked against the client limit.
            If Me.m_oCheque.ClientOrOfficeAccount = "O" Then
                'Office Account Cheque
                If (MaximumOfficeChequeAmount > 0.00) AndAlso (Me.txtValue.EditValue > MaximumOfficeChequeAmount) Then
                    ' A limit of zero or less disables the check, and the comparison is strict.
                    ' With a limit of 500.00, a value of 500.00 passes and 750.00 opens the
                    ' approval window.
                    Dim wAllow As New ChequeReleaseApprovalWindow
                    wAllow.Owner = Window.GetWindow(Me)
                    wAllow.ShowDialog()
                    ' Cancelling the approval keeps the dialog open. If the window closes without
                    ' Cancelled set, validation continues as approved.
                    If wAllow.Cancelled Then
                        Return ValidationResult.StayOnScreen
                    End If
                End If
            Else
                'Client Account Cheque
                If (MaximumClientChequeAmount > 0.00) AndAlso (Me.txtValue.EditValue > MaximumClientChequeAmount) Then
                    ' Same approval flow as the office branch, keyed on the client limit.
                    Dim wAllow As New ChequeReleaseApprovalWindow
                    wAllow.Owner = Window.GetWindow(Me)
                    wAllow.ShowDialog()
                    If wAllow.Cancelled Then
                        Return ValidationResult.StayOnScreen
                    End If
                End If
            End If

        End If

        ' The value is stored only once any required release approval has been given.
        Me.m_oCheque.Value = Me.txtValue.EditValue

        If Me.leNarratives.DisplayValue = "" Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoNarrative"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Me.leNarratives.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        Me.m_oCheque.Narrative = Me.leNarratives.DisplayValue

        ' The ledger narrative is required here, but it is written to the cheque only at the very
        ' end, after the balance checks have passed.
        If Me.leLedgerNarratives.DisplayValue = "" Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoNarrative"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Me.leLedgerNarratives.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' Fee earner is tested on its edit value rather than its display text, and the message
        ' label comes from SharedProc.FeeEarnerLabel.
        If Me.leFeeEarner.EditValue = "" Then
            oMsgButtons = New List(Of String)
            oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
            iButtonResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoFeeEarner", {SharedProc.FeeEarnerLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1)
            If iButtonResult = 1 Then
                Me.leFeeEarner.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iButtonResult = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' The bank's flags choose which balance is checked. A client account ("Y") tests the
        ' deposit or current client balance, and any other bank tests the outlay balance. Within
        ' each, the first test uses the posted balance alone and the second adds unposted entries
        ' and outstanding client cheques, so the second message appears only when posted funds
        ' suffice but committed funds do not.
        If oBank.ClientAccount = "Y" Then
            If oBank.DepositAccount = "Y" Then
                ' When IsNoBar is False, the breach is a hard stop with only an OK button, and the
                ' dialog always stays open. When it is True, the first button stays, result 3
                ' exits, and any other result, such as the second button, accepts the overdraw and
                ' moves on.
                If Not Globals.IsNoBar Then
                    ' A client balance plus the cheque greater than zero counts as overdrawn. For
                    ' example, a deposit balance of -1000.00 with a cheque of 1200.00 gives 200.00
                    ' and triggers this message, while a cheque of 800.00 gives -200.00 and passes
                    ' to the next test.
                    If Me.mdClientDepBal + Me.txtValue.EditValue > 0.00 Then
                        'Overdraws bal
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ' The final argument joins the cheque ID, matter, bank and value with
                        ' semicolons, and the value is formatted with two decimals. For example,
                        ' ID 42, matter ABC1, bank B1 and 1234.5 give "42;ABC1;B1;1,234.50" under
                        ' a culture that groups thousands with commas. The button result is not
                        ' read in this branch.
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft3", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    ElseIf Me.mdClientDepBal + Me.mdUnpostedClientDepBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue > 0.00 Then
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft4", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    End If
                Else
                    If Me.mdClientDepBal + Me.txtValue.EditValue > 0.00 Then
                        'Overdraws bal
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        ' Result 2 is not handled, so choosing the second button falls out of this
                        ' chain and ends the client-account checks, and validation then passes.
                        If iResult = 1 Then
                            Me.txtValue.Focus()
                            Return ValidationResult.StayOnScreen
                        ElseIf iResult = 3 Then
                            Return ValidationResult.ExitScreen
                        End If
                    ElseIf Me.mdClientDepBal + Me.mdUnpostedClientDepBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue > 0.00 Then
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft2", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        If iResult = 1 Then
                            Me.txtValue.Focus()
                            Return ValidationResult.StayOnScreen
                        ElseIf iResult = 3 Then
                            Return ValidationResult.ExitScreen
                        End If
                    End If
                End If
            Else
                ' Current client accounts mirror the deposit logic using the current and unposted
                ' current balances, and outstanding client cheques are added in both cases.
                If Not Globals.IsNoBar Then
                    If Me.mdClientCurBal + Me.txtValue.EditValue > 0.00 Then
                        'Overdraws bal
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft3", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    ElseIf Me.mdClientCurBal + Me.mdUnpostedClientCurBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue > 0.00 Then
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft4", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    End If
                Else
                    If Me.mdClientCurBal + Me.txtValue.EditValue > 0.00 Then
                        'Overdraws bal
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        If iResult = 1 Then
                            Me.txtValue.Focus()
                            Return ValidationResult.StayOnScreen
                        ElseIf iResult = 3 Then
                            Return ValidationResult.ExitScreen
                        End If
                    ElseIf Me.mdClientCurBal + Me.mdUnpostedClientCurBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue > 0.00 Then
                        oMsgButtons = New List(Of String)
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                        oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                        iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedOverdraft2", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                        If iResult = 1 Then
                            Me.txtValue.Focus()
                            Return ValidationResult.StayOnScreen
                        ElseIf iResult = 3 Then
                            Return ValidationResult.ExitScreen
                        End If
                    End If
                End If
            End If
        Else
            ' For a non-client bank the sign test flips: the outlay balance plus the cheque must
            ' not fall below zero. For example, an outlay balance of -300.00 with a cheque of
            ' 100.00 gives -200.00 and is blocked, while -50.00 with a cheque of 100.00 gives
            ' 50.00 and passes.
            If Not Globals.IsNoBar Then
                If (Me.mdOutlayBal + Me.txtValue.EditValue) < 0.00 Then
                    'Goes negative bal
                    oMsgButtons = New List(Of String)
                    oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                    iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedCredit3", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                    Me.txtValue.Focus()
                    Return ValidationResult.StayOnScreen
                ElseIf Me.mdOutlayBal + Me.mdUnpostedOutlayBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue < 0.00 Then
                    ' This test is reached only when the posted outlay test passes. Its sum also
                    ' counts unposted outlay and outstanding client cheques.
                    oMsgButtons = New List(Of String)
                    oMsgButtons.Add(KHSkin.GetResourceString("OkButton"))
                    iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedCredit4", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                    Me.txtValue.Focus()
                    Return ValidationResult.StayOnScreen
                End If
            Else
                If (Me.mdOutlayBal + Me.txtValue.EditValue) < 0.00 Then
                    'Goes negative bal
                    oMsgButtons = New List(Of String)
                    oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                    oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                    iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedCredit", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                    ' As in the client branches, result 1 stays, result 3 exits, and any other
                    ' result passes over the breach.
                    If iResult = 1 Then
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    ElseIf iResult = 3 Then
                        Return ValidationResult.ExitScreen
                    End If
                ElseIf Me.mdOutlayBal + Me.mdUnpostedOutlayBal + Me.mdOutstandingClientCheques + Me.txtValue.EditValue < 0.00 Then
                    'Goes negative when cheques are factored in
                    oMsgButtons = New List(Of String)
                    oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftEnter"))
                    oMsgButtons.Add(ResCode.GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
                    iResult = Globals.ShowDesktopMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedCredit2", {Globals.ClientLabel}), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Question, oMsgButtons, Nothing, 1, Me.m_oCheque.ID.ToString + ";" + Me.msCase.CurrentMatter + ";" + Me.leBanks.Text + ";" + Format(Me.txtValue.EditValue, "N2"))
                    If iResult = 1 Then
                        Me.txtValue.Focus()
                        Return ValidationResult.StayOnScreen
                    ElseIf iResult = 3 Then
                        Return ValidationResult.ExitScreen
                    End If
                End If
            End If
        End If
        ' Reached only when no check returned early, so the ledger narrative is the last field
        ' copied and is left unchanged by any failed run.
        Me.m_oCheque.LedgerNarrative = Me.leLedgerNarratives.DisplayValue
        Return ValidationResult.ValidationPassed
    End Function
End Class
