' Edits one cheque request held in m_oCheque. A constructor either builds a blank request or
' stores the Clone of an existing one, then sets text lengths from the ChequeColumns query.
' AfterLoad fills the bank, payee, narrative, outlay and fee-earner lookups from it and locks the
' form when the request is Approved or Released. Change handlers keep m_oCheque's narrative and
' ledger narrative in step with the lookup text boxes, build "Pd <payee>" narratives when a payee,
' client or case associate is chosen, and make the client-payment, once-off and third-party
' options disable one another. The OK, Release and Print buttons all save through
' AddOrUpdateCheque, which runs Validate and returns -1 to close as cancelled, 0 to stay on
' screen, or the saved ID; Release then runs ReleaseChequeRequest_v2 and may email the configured
' approver. Several handlers read and change oMainWindow.moCurrentMatter through
' SetCurrentMatterAndFormFields, and they share mdClientBal and chkbankflag.
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports System.Runtime.InteropServices
Imports System.Management
Imports KHCommonControls
Imports KHSkins

''' <summary>
''' Dialog window for one cheque request, driven through IDialog. Cancelled is True when the window
''' closes without a saved request, and False when OK, Release or Print saved one.
''' </summary>
Public Class ChequeRequestWindow
    Implements IDialog

    ''' <summary>
    ''' Outcome of Validate. AddOrUpdateCheque turns StayOnScreen into a return of 0 and ExitScreen
    ''' into -1; only ValidationPassed lets the save go ahead.
    ''' </summary>
    Private Enum ValidationResult
        StayOnScreen
        ExitScreen
        ValidationPassed
    End Enum

    ''' <summary>
    ''' The request being edited. Handlers write the user's choices into it as they happen, and
    ''' Validate and AddOrUpdateCheque copy the rest in before the save. The constructor that takes
    ''' a cheque stores the result of its Clone rather than the object it was given.
    ''' </summary>
    Private m_oCheque As ChequeListItem
    ''' <summary>
    ''' The filter check boxes are built in code by SetPayeePopup and SetFeeEarnerPopup. Their
    ''' Checked and Unchecked events reach ChangeSupplierList and ChangeFeeEarnerList only once a
    ''' box is assigned to one of these WithEvents fields.
    ''' </summary>
    Private WithEvents mchkShowRetiredSuppliers As CheckBox
    Private WithEvents mchkShowRetiredFeeEarners As CheckBox
    Private WithEvents mchkShowThirdPartySuppliersOnly As CheckBox
    ''' <summary>
    ''' Current client balance for the matter, read from the ClientCurBal column of CaseBalances and
    ''' 0 when that column is null or the query fails. Validate adds the cheque value to it and
    ''' warns when the sum is above zero. For example, a balance of -500 with a value of 200 gives
    ''' -300 and no warning, while a value of 600 gives 100 and raises the overdraft prompt.
    ''' </summary>
    Private mdClientBal As Double
    ''' <summary>
    ''' The inner text boxes of the payee and narrative lookups, taken in each constructor after
    ''' InitializeComponent. Their KeyUp and GotFocus handlers copy typed text into m_oCheque and
    ''' build the default "Pd" narratives.
    ''' </summary>
    Private WithEvents mtxtPayee As TextBox
    Private WithEvents mtxtNarr As TextBox
    Private WithEvents mtxtLedgerNarr As TextBox
    Dim Clientcode As String = ""
    ''' <summary>
    ''' Recipient of the release notification. When the ChequeApprover setting is empty, the notify
    ''' check box is hidden and unchecked, so no mail is attempted.
    ''' </summary>
    Dim msChequeApprover As String = ""
    ''' <summary>
    ''' Gates ValidateBankDetails, which only warns while this is True. The cheque constructor
    ''' clears it after restoring the EFT box; chkEFTYorN_Checked and SetEFTDetailsVisivibility set
    ''' it again.
    ''' </summary>
    Dim chkbankflag As Boolean = True

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' Populates the form from m_oCheque, so a constructor must have set m_oCheque first. The bank
    ''' is selected before SetEFTDetailsVisivibility reads leBanks.SelectedItem, and the narrative
    ''' texts are captured before the narrative lookups are assigned, because those lookups' change
    ''' handlers rewrite m_oCheque's narrative fields.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' An Approved or Released request becomes view-only: every edit control is locked, OK is
        ' disabled and the release controls are collapsed. Print is left enabled here.
        If m_oCheque.Status = "Approved" Or m_oCheque.Status = "Released" Then
            txtValue.IsReadOnly = True
            leBanks.IsReadOnly = True
            deRequestDate.IsReadOnly = True
            lePayee.IsReadOnly = True
            leFeeEarner.IsReadOnly = True
            chkThirdParty.IsEnabled = False
            leNarratives.IsReadOnly = True
            txtNotes.IsReadOnly = True
            msCase.IsEnabled = False
            leOutlayCodes.IsReadOnly = True
            leLedgerNarratives.IsReadOnly = True
            gEditControls.IsHitTestVisible = False
            btnOk.IsEnabled = False
            gReleaseControls.Visibility = Visibility.Collapsed
        End If
        ' The bank list is built for this cheque. A stored bank code is selected only when one
        ' exists; otherwise the lookup starts with nothing selected.
        leBanks.ItemsSource = BankListItem.ListBanksForChequeRequest(m_oCheque)
        If Not String.IsNullOrEmpty(m_oCheque.Bank) Then
            leBanks.EditValue = m_oCheque.Bank
        End If
        Dim oBank As BankListItem = Nothing
        ' A failed cast is swallowed and leaves oBank Nothing, which skips the account-type block
        ' below.
        Try
            oBank = CType(leBanks.SelectedItem, BankListItem)
        Catch
        End Try
        If oBank IsNot Nothing Then
            ' A client account ("Y") shows the client label and the client-payment option. Any
            ' other account shows the outlay label and hides and unchecks client payment, so a
            ' client payment can't remain set against an outlay bank.
            If oBank.ClientAccount = "Y" Then
                tbClientOrDeposit.Text = GetResourceString("BankAccountClient", Globals.ClientLabel)
                chkClientPayment.Visibility = Visibility.Visible
                chkClientPaymentViewbox.Visibility = Visibility.Visible
            Else
                tbClientOrDeposit.Text = GetResourceString("BankAccountOutlay")
                chkClientPayment.Visibility = Visibility.Collapsed
                chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                grdSelectClientPayment.Visibility = Visibility.Collapsed
                chkClientPayment.IsChecked = False
            End If
        End If
        ' Starts with retired suppliers hidden and no third-party filter. SetPayeePopup gives its
        ' filter boxes the same two False states, so the list and the boxes agree.
        lePayee.ItemsSource = SupplierListItem.ListSuppliersForChequeRequest(False, False)
        SetPayeePopup(False, False)
        leNarratives.ItemsSource = NarrativeListItem.ListNarratives()
        ' The ledger lookup is given the same list object as the main narrative lookup rather than
        ' a second query.
        leLedgerNarratives.ItemsSource = leNarratives.ItemsSource
        ' Captured here because assigning EditValue on the narrative lookups below runs handlers
        ' that change m_oCheque.Narrative and LedgerNarrative.
        Dim sNarr As String = m_oCheque.Narrative
        Dim sLedNarr As String = m_oCheque.LedgerNarrative

        lePayee.Loading = True
        ' A supplier code selects a list entry. A free-text payee with no supplier is shown as
        ' display text only, with Loading raised around the assignment.
        If Not String.IsNullOrEmpty(m_oCheque.Supplier) Then
            lePayee.EditValue = m_oCheque.Supplier
        ElseIf Not String.IsNullOrEmpty(m_oCheque.Payee) Then
            lePayee.DisplayValue = m_oCheque.Payee
        End If
        lePayee.Loading = False
        leOutlayCodes.ItemsSource = OutlayCodeListItem.ListOutlayCodes()
        leOutlayCodes.EditValue = m_oCheque.OutlayCode.Trim()
        ' The list holds active handlers plus the current matter's fee earner, so a matter whose
        ' fee earner is no longer active can still show that code.
        leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlersAndCurrentHandler(True, oMainWindow.moCurrentMatter.FeeEarner)

        leFeeEarner.EditValue = m_oCheque.FeeEarnerCode
        SetFeeEarnerPopup(False)
        ' A request tied to a matter but with no fee earner stored falls back to the matter's fee
        ' earner.
        If Not String.IsNullOrEmpty(m_oCheque.MatterCode) And String.IsNullOrEmpty(leFeeEarner.EditValue) Then
            leFeeEarner.EditValue = oMainWindow.moCurrentMatter.FeeEarner
        End If

        ' Matches the stored narrative text against the list and selects that entry's code. There
        ' is no Exit For, so when two entries have the same text, the last one wins.
        For Each oNarr As NarrativeListItem In leNarratives.ItemsSource
            If oNarr.Narrative = sNarr Then
                leNarratives.EditValue = oNarr.Code
            End If
        Next
        ' No list entry matched, so the stored text is shown as free text without a code.
        If leNarratives.EditValue = "" Then
            'No selected value, but there is a narrative
            leNarratives.Loading = True
            leNarratives.DisplayValue = sNarr
            leNarratives.Loading = False
        End If

        ' Same matching as for the main narrative, applied to the ledger narrative text captured
        ' earlier.
        For Each oNarr As NarrativeListItem In leLedgerNarratives.ItemsSource
            If oNarr.Narrative = sLedNarr Then
                leLedgerNarratives.EditValue = oNarr.Code
            End If
        Next
        If leLedgerNarratives.EditValue = "" Then
            'No selected value, but there is a narrative
            leLedgerNarratives.Loading = True
            leLedgerNarratives.DisplayValue = sLedNarr
            leLedgerNarratives.Loading = False
        End If

        txtNotes.Text = m_oCheque.Notes
        txtValue.EditValue = m_oCheque.Value
        txtRequestedBy.Text = m_oCheque.RequestedBy
        deRequestDate.EditValue = m_oCheque.RequestDate
        ' Only the value "Y" ticks the third-party box; any other value, including empty, leaves
        ' it clear.
        If m_oCheque.ThirdParty = "Y" Then
            chkThirdParty.IsChecked = True
        Else
            chkThirdParty.IsChecked = False
        End If

        txtNotes.Text = m_oCheque.Notes
        msCase.Contact = Nothing
        If Not String.IsNullOrEmpty(m_oCheque.MatterCode) Then
            ' Matter details and balances are shown only when the main window's current matter is
            ' open. The labels come from oMainWindow.moCurrentMatter, while the balance query uses
            ' m_oCheque.MatterCode.
            If Not oMainWindow.moCurrentMatter.Closed Then
                msCase.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode
                msCase.ContactCode = oMainWindow.moCurrentMatter.ClientCode
                tbClientName.Text = oMainWindow.moCurrentMatter.ClientName
                tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription
            End If
            If Not oMainWindow.moCurrentMatter.Closed Then
                Dim odt As DataTable = Nothing
                Try
                    ' A failed query is ignored: the balance boxes keep their designer text and
                    ' mdClientBal keeps its previous value.
                    odt = DBCode.FillDataSetWithoutTransactionStayConnected("CaseBalances", m_oCheque.MatterCode).Tables(0)
                Catch
                End Try
                If odt IsNot Nothing Then
                    If odt.Rows.Count > 0 Then
                        Dim row As DataRow = odt.Rows(0)
                        If IsDBNull(row("OutlayBal")) Then
                            ' Balances are shown with two decimals, and negatives in brackets.
                            ' With comma grouping, -1234.5 formats as "-1,234.50" and is shown as
                            ' "(1,234.50)".
                            txtOutlayAccount.Text = Format(0, "N2")
                        Else
                            txtOutlayAccount.Text = Format(row("OutlayBal"), "N2")
                            If row("OutlayBal") < 0 Then txtOutlayAccount.Text = "(" & txtOutlayAccount.Text.Replace("-", "") & ")"
                        End If
                        If IsDBNull(row("ClientCurBal")) Then
                            txtClientCurAccount.Text = Format(0, "N2")
                            mdClientBal = 0
                        Else
                            txtClientCurAccount.Text = Format(row("ClientCurBal"), "N2")
                            ' Stored as a number for the overdraft test in Validate. Only the
                            ' displayed text gets the brackets.
                            mdClientBal = CDbl((row("ClientCurBal")))
                            If mdClientBal < 0 Then txtClientCurAccount.Text = "(" & txtClientCurAccount.Text.Replace("-", "") & ")"
                        End If
                    End If
                    odt.Dispose()
                    odt = Nothing
                End If
            End If
        End If
        ' Runs after the bank selection above, because it reads leBanks.SelectedItem to decide
        ' whether client payment can be offered.
        SetEFTDetailsVisivibility()

        ' ID 0 marks a request not yet saved; AddOrUpdateCheque replaces it with the ID the save
        ' returns.
        If m_oCheque.ID = 0 Then
            lblReqNo.Text = "(new)"
        Else
            lblReqNo.Text = m_oCheque.ID.ToString
        End If

        ' The log tab appears only under the PFChequeProcess setting. The log is fetched only for
        ' a saved request, and any error leaves the grid empty.
        If GetSystemSettingsBool("PFChequeProcess", False) Then
            tbLog.Visibility = Visibility.Visible
            If m_oCheque.ID <> 0 Then
                Try
                    dxgLog.ItemsSource = DBCode.FillDataSetWithoutTransactionStayConnected("FetchChequeRequisitionLog", m_oCheque.ID).Tables(0)
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a new, unsaved request for the current handler dated today. When
    ''' bUseCurrentMatterOnNewCheque is True, the request takes the main window's current matter.
    ''' </summary>
    Public Sub New(ByVal bUseCurrentMatterOnNewCheque As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' The notify box is shown only when an approver is configured. Its default comes from the
        ' NotifyReleasedChq setting, which ticks it only when the value is "Y".
        msChequeApprover = SharedProc.GetConfigurationSetting("ChequeApprover")
        If String.IsNullOrEmpty(msChequeApprover) Then
            chkNotifyRelease.Visibility = Visibility.Collapsed
            chkNotifyRelease.IsChecked = False
        Else
            If SharedProc.GetConfigurationSetting("NotifyReleasedChq") = "Y" Then
                chkNotifyRelease.IsChecked = True
            Else
                chkNotifyRelease.IsChecked = False
            End If
        End If
        ' The local starts as Nothing, so a fresh request is always built in this constructor.
        Dim oCheque As ChequeListItem = Nothing
        ' Add any initialization after the InitializeComponent() call.
        If oCheque Is Nothing Then
            oCheque = New ChequeListItem
            oCheque.RequestedByCode = msCurrentHandler
            oCheque.RequestedBy = msCurrentHandlerName
            oCheque.ID = 0
            oCheque.RequestDate = Date.Today
            If bUseCurrentMatterOnNewCheque Then oCheque.MatterCode = oMainWindow.moCurrentMatter.MatterCode
            ' The string fields start as "" rather than Nothing, because later code calls Trim on
            ' them and compares them with "". For example, AfterLoad trims OutlayCode.
            oCheque.ClientOrOfficeAccount = ""
            oCheque.Supplier = ""
            oCheque.Payee = ""
            oCheque.Notes = ""
            oCheque.Narrative = ""
            oCheque.LedgerNarrative = ""
            oCheque.OutlayCode = ""
            oCheque.EFTyorN = ""
            oCheque.Payclient = ""
            oCheque.OnceOffPayment = ""
            oCheque.ClientCode = ""
            oCheque.CaseAssCode = ""
        End If
        m_oCheque = oCheque
        ' Makes the main window's current matter agree with the request's matter, calling
        ' SetCurrentMatterAndFormFields when the main window has no matter code or a different
        ' one.
        If bUseCurrentMatterOnNewCheque Then
            If oMainWindow.moCurrentMatter IsNot Nothing Then
                If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                    SetCurrentMatterAndFormFields(oCheque.MatterCode)
                Else
                    If oMainWindow.moCurrentMatter.MatterCode <> oCheque.MatterCode Then
                        SetCurrentMatterAndFormFields(oCheque.MatterCode)
                    End If
                End If
            End If
        End If

        '------IMPORTANT------

        'ens that a app restart is invoked when these column lengths are changed------IMPORTANT

        Dim odt As DataTable = Nothing
        Try
            ' Each ChequeColumns row names a column and its maximum length. "notes" and
            ' "returnreason" limit txtNotes, "payee" limits lePayee, and "narrative" limits both
            ' narrative lookups. A null length, an unknown name or a failed query leaves the
            ' designer limits in place.
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("ChequeColumns").Tables(0)
        Catch
        End Try

        If odt IsNot Nothing Then
            If odt.Rows.Count > 0 Then
                For Each row As DataRow In odt.Rows
                    Select Case row("ColumnName").ToString
                        Case "notes", "returnreason"
                            If Not IsDBNull(row("maxlength")) Then
                                txtNotes.MaxLength = CInt(row("maxlength"))
                            End If
                        Case "payee"
                            If Not IsDBNull(row("maxlength")) Then
                                lePayee.MaxLength = CInt(row("maxlength"))
                            End If
                        Case "narrative"
                            If Not IsDBNull(row("maxlength")) Then
                                leNarratives.MaxLength = CInt(row("maxlength"))
                                leLedgerNarratives.MaxLength = CInt(row("maxlength"))
                            End If
                    End Select

                Next
            End If
            odt.Dispose()
            odt = Nothing
        End If

        ' Taken after InitializeComponent, because the lookups' inner text boxes exist only from
        ' then on. Assigning them to the WithEvents fields attaches the KeyUp and GotFocus
        ' handlers.
        mtxtPayee = lePayee.oText
        mtxtNarr = leNarratives.oText
        mtxtLedgerNarr = leLedgerNarratives.oText

        ' Under PFChequeProcess, the release button names its target from the handler type: "P"
        ' releases to accounts, "L" or "F" to the matter partner, and any other type to the matter
        ' fee earner. btnRelease_Click picks the status using the same rules.
        If GetSystemSettingsBool("PFChequeProcess", False) Then
            If msCurrentHandlerType = "P" Then
                btnRelease.Content = "Release to Accounts"
            Else
                If msCurrentHandlerType = "L" Or msCurrentHandlerType = "F" Then
                    btnRelease.Content = "Release to " & MatterLabel & " " & PartnerLabel
                Else
                    btnRelease.Content = "Release to " & MatterLabel & " " & SharedProc.FeeEarnerLabel
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens an existing request, or a new one for the current matter when oCheque is Nothing.
    ''' Unlike the other constructor, it also restores the EFT, client-payment and once-off choices
    ''' stored on the request.
    ''' </summary>
    Public Sub New(ByVal oCheque As ChequeListItem)


        ' This call is required by the designer.
        If oCheque IsNot Nothing Then oCheque = TryCast(oCheque.Clone, ChequeListItem)

        InitializeComponent()
        msChequeApprover = SharedProc.GetConfigurationSetting("ChequeApprover")

        If String.IsNullOrEmpty(msChequeApprover) Then
            chkNotifyRelease.Visibility = Visibility.Collapsed
            chkNotifyRelease.IsChecked = False
        Else
            If SharedProc.GetConfigurationSetting("NotifyReleasedChq") = "Y" Then
                chkNotifyRelease.IsChecked = True
            Else
                chkNotifyRelease.IsChecked = False
            End If
        End If
        ' Add any initialization after the InitializeComponent() call.
        If oCheque Is Nothing Then
            oCheque = New ChequeListItem
            oCheque.RequestedByCode = msCurrentHandler
            oCheque.RequestedBy = msCurrentHandlerName
            oCheque.ID = 0
            oCheque.RequestDate = Date.Today
            oCheque.MatterCode = oMainWindow.moCurrentMatter.MatterCode
            oCheque.ClientOrOfficeAccount = ""
            oCheque.Supplier = ""
            oCheque.Payee = ""
            oCheque.Notes = ""
            oCheque.Narrative = ""
            oCheque.LedgerNarrative = ""
            oCheque.OutlayCode = ""
            oCheque.EFTyorN = ""
            oCheque.Payclient = ""
            oCheque.OnceOffPayment = ""
            oCheque.ClientCode = ""
            oCheque.CaseAssCode = ""
        End If
        m_oCheque = oCheque

        ' When the request's matter differs from the main window's, the main window is switched to
        ' the request's matter so the matter fields describe the request being shown.
        If oCheque.MatterCode <> oMainWindow.moCurrentMatter.MatterCode Then
            If oMainWindow.moCurrentMatter IsNot Nothing Then
                If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                    SetCurrentMatterAndFormFields(oCheque.MatterCode)
                Else
                    If oMainWindow.moCurrentMatter.MatterCode <> oCheque.MatterCode Then
                        SetCurrentMatterAndFormFields(oCheque.MatterCode)
                    End If
                End If
            End If
        End If

        '------IMPORTANT------

        'ens that a app restart is invoked when these column lengths are changed------IMPORTANT

        Dim odt As DataTable = Nothing
        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("ChequeColumns").Tables(0)
        Catch
        End Try

        If odt IsNot Nothing Then
            If odt.Rows.Count > 0 Then
                For Each row As DataRow In odt.Rows
                    Select Case row("ColumnName").ToString
                        Case "notes", "returnreason"
                            If Not IsDBNull(row("maxlength")) Then
                                txtNotes.MaxLength = CInt(row("maxlength"))
                            End If
                        Case "payee"
                            If Not IsDBNull(row("maxlength")) Then
                                lePayee.MaxLength = CInt(row("maxlength"))
                            End If
                        Case "narrative"
                            If Not IsDBNull(row("maxlength")) Then
                                leNarratives.MaxLength = CInt(row("maxlength"))
                                leLedgerNarratives.MaxLength = CInt(row("maxlength"))
                            End If
                    End Select

                Next
            End If
            odt.Dispose()
            odt = Nothing
        End If

        mtxtPayee = lePayee.oText
        mtxtNarr = leNarratives.oText
        mtxtLedgerNarr = leLedgerNarratives.oText

        ' The case selector starts on the request's own matter and client.
        msCase.CurrentMatter = oCheque.MatterCode
        msCase.ContactCode = oCheque.ClientCode
        ' Stored "Y" flags tick the boxes. Ticking a box in code raises its Checked event, so
        ' these lines also run the EFT and once-off handlers.
        chkEFTYorN.IsChecked = IIf(m_oCheque.EFTyorN = "Y", True, False)
        ' Cleared after the EFT box is ticked, because chkEFTYorN_Checked sets the flag True.
        ' Leaving it False stops ValidateBankDetails warning while a stored client code is
        ' restored; SetEFTDetailsVisivibility in AfterLoad sets it True again.
        chkbankflag = False
        chkClientPayment.IsChecked = IIf(m_oCheque.Payclient = "Y", True, False)
        chkOnceOffPayment.IsChecked = IIf(m_oCheque.OnceOffPayment = "Y", True, False)

        ' A client payment uses the client-code and matter-code pickers instead of the case
        ' selector. The case selector is hidden with a null matter, and the payee lookup is locked
        ' because the payee comes from the client.
        If chkClientPayment.IsChecked = True Then
            grdSelectClientPayment.Visibility = Visibility.Visible
            chkbankflag = False
            txtClientCode.EditValue = m_oCheque.ClientCode
            msCase.Visibility = Visibility.Hidden
            msCase.CurrentMatter = Nothing
            txtMatterCode.Visibility = Visibility.Visible
            txtMatterCode.EditValue = m_oCheque.MatterCode
            lePayee.IsEnabled = False
        Else
            grdSelectClientPayment.Visibility = Visibility.Collapsed
        End If
        If chkOnceOffPayment.IsChecked = True Then
            chkbankflag = False
            lkCaseAssociate.Visibility = Visibility.Visible

            ' The stored associate is selected only when a list is already loaded; otherwise the
            ' lookup stays empty.
            If lkCaseAssociate.ItemsSource IsNot Nothing Then
                lkCaseAssociate.EditValue = m_oCheque.CaseAssCode
            End If
            lePayee.IsEnabled = False

        Else
            lkCaseAssociate.Visibility = Visibility.Collapsed
        End If

        If GetSystemSettingsBool("PFChequeProcess", False) Then
            If msCurrentHandlerType = "P" Then
                btnRelease.Content = "Release to Accounts"
            Else
                If msCurrentHandlerType = "L" Or msCurrentHandlerType = "F" Then
                    btnRelease.Content = "Release to " & MatterLabel & " " & PartnerLabel
                Else
                    btnRelease.Content = "Release to " & MatterLabel & " " & SharedProc.FeeEarnerLabel
                End If
            End If
        End If

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no request or its ID is negative. AddOrUpdateCheque sends this value
    ''' as the ID parameter of SetChequeRequest_v2, so a new request is sent as 0.
    ''' </summary>
    Public ReadOnly Property ChequeID() As Integer
        Get
            If m_oCheque Is Nothing Then
                Return 0
            ElseIf m_oCheque.ID < 0 Then
                Return 0
            Else
                Return m_oCheque.ID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both filter boxes share this handler. Each change reloads the supplier list with both
    ''' current states, so the two filters combine.
    ''' </summary>
    Private Sub ChangeSupplierList(sender As Object, e As RoutedEventArgs) Handles mchkShowRetiredSuppliers.Checked, mchkShowRetiredSuppliers.Unchecked, _
                                                                mchkShowThirdPartySuppliersOnly.Checked, mchkShowThirdPartySuppliersOnly.Unchecked
        lePayee.ItemsSource = SupplierListItem.ListSuppliersForChequeRequest(mchkShowRetiredSuppliers.IsChecked.Value, mchkShowThirdPartySuppliersOnly.IsChecked.Value)
        SetPayeePopup(mchkShowRetiredSuppliers.IsChecked.Value, mchkShowThirdPartySuppliersOnly.IsChecked.Value)
    End Sub

    ''' <summary>
    ''' With retired fee earners shown, the list holds all handlers; otherwise it holds the active
    ''' ones plus the current matter's fee earner, as in AfterLoad.
    ''' </summary>
    Private Sub ChangeFeeEarnerList(sender As Object, e As RoutedEventArgs) Handles mchkShowRetiredFeeEarners.Checked, mchkShowRetiredFeeEarners.Unchecked
        If mchkShowRetiredFeeEarners.IsChecked Then
            leFeeEarner.ItemsSource = HandlerListItem.GetAllHandlers(True)
        Else
            leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlersAndCurrentHandler(True, oMainWindow.moCurrentMatter.FeeEarner)
        End If
        SetFeeEarnerPopup(mchkShowRetiredFeeEarners.IsChecked.Value)
    End Sub

    ''' <summary>
    ''' Runs its body only while the popup grid has no row definitions, so it builds the filter
    ''' strip once and ignores its arguments on later calls. Row 0 (50 px) holds the two filter
    ''' boxes and row 1 (400 px) holds the existing list, which is the popup's first child.
    ''' </summary>
    Private Sub SetPayeePopup(bShowRetired As Boolean, bShowThirdPartyOnly As Boolean)
        If lePayee.gPopup.RowDefinitions.Count = 0 Then
            lePayee.gPopup.RowDefinitions.Add(New RowDefinition)
            lePayee.gPopup.RowDefinitions(0).Height = New System.Windows.GridLength(50)
            lePayee.gPopup.RowDefinitions.Add(New RowDefinition)
            lePayee.gPopup.RowDefinitions(1).Height = New System.Windows.GridLength(400)
            lePayee.gPopup.Children(0).SetValue(Grid.RowProperty, 1)
            Dim oGrd As New Grid
            oGrd.Background = Brushes.White
            lePayee.gPopup.Children.Add(oGrd)
            Dim oBdr As New Border
            oBdr.BorderBrush = Brushes.Black
            oBdr.BorderThickness = New Thickness(1)
            ' The border spans both columns, so a single frame surrounds both check boxes.
            oBdr.SetValue(Grid.ColumnSpanProperty, 2)
            oGrd.Children.Add(oBdr)
            oGrd.SetValue(Grid.RowProperty, 0)
            oGrd.ColumnDefinitions.Add(New ColumnDefinition)
            oGrd.ColumnDefinitions(0).Width = GridLength.Auto
            oGrd.ColumnDefinitions.Add(New ColumnDefinition)
            oGrd.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)

            Dim oChk As New CheckBox
            oChk.HorizontalAlignment = Windows.HorizontalAlignment.Left
            oChk.VerticalAlignment = Windows.VerticalAlignment.Center
            oChk.Content = "Show Retired Suppliers"
            oChk.Margin = New Thickness(5)
            oChk.SetValue(Grid.ColumnProperty, 0)
            ' IsChecked is set before the box is stored in the WithEvents field. Setting it
            ' earlier means ChangeSupplierList does not run for the initial state and reload the
            ' list that AfterLoad has just set.
            oChk.IsChecked = bShowRetired
            oGrd.Children.Add(oChk)
            mchkShowRetiredSuppliers = oChk

            Dim oChkThirdParty As New CheckBox
            oChkThirdParty.HorizontalAlignment = Windows.HorizontalAlignment.Left
            oChkThirdParty.VerticalAlignment = Windows.VerticalAlignment.Center
            oChkThirdParty.Content = "Show Third Parties only"
            oChkThirdParty.Margin = New Thickness(5)
            oChkThirdParty.SetValue(Grid.ColumnProperty, 1)
            oGrd.Children.Add(oChkThirdParty)
            ' As with the retired box, the initial state is set before the WithEvents assignment,
            ' so no reload happens.
            oChkThirdParty.IsChecked = bShowThirdPartyOnly
            mchkShowThirdPartySuppliersOnly = oChkThirdParty
        End If
    End Sub
    ''' <summary>
    ''' Fee-earner version of SetPayeePopup. It builds a single "Show Retired" box once, in the same
    ''' 50/400 px layout, and sets the box's state before hooking it to ChangeFeeEarnerList.
    ''' </summary>
    Private Sub SetFeeEarnerPopup(bShowRetired As Boolean)
        If leFeeEarner.gPopup.RowDefinitions.Count = 0 Then
            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition)
            leFeeEarner.gPopup.RowDefinitions(0).Height = New System.Windows.GridLength(50)
            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition)
            leFeeEarner.gPopup.RowDefinitions(1).Height = New System.Windows.GridLength(400)
            leFeeEarner.gPopup.Children(0).SetValue(Grid.RowProperty, 1)
            Dim oGrd As New Grid
            oGrd.Background = Brushes.White
            leFeeEarner.gPopup.Children.Add(oGrd)
            Dim oBdr As New Border
            oBdr.BorderBrush = Brushes.Black
            oBdr.BorderThickness = New Thickness(1)
            oGrd.Children.Add(oBdr)
            oGrd.SetValue(Grid.RowProperty, 0)

            Dim oChk As New CheckBox
            oChk.HorizontalAlignment = Windows.HorizontalAlignment.Left
            oChk.VerticalAlignment = Windows.VerticalAlignment.Center
            oChk.Content = "Show Retired " & SharedProc.FeeEarnerLabel & "s"
            oChk.Margin = New Thickness(5)
            oChk.IsChecked = bShowRetired
            oGrd.Children.Add(oChk)
            mchkShowRetiredFeeEarners = oChk
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the change came with a selected supplier. It copies the supplier's
    ''' third-party flag, hides the client-payment and once-off options, and rebuilds any narrative
    ''' that still looks automatic.
    ''' </summary>
    Private Sub lePayee_EditValueChanged() Handles lePayee.EditValueChanged
        If lePayee.gList.SelectedItem IsNot Nothing Then
            If TryCast(lePayee.gList.SelectedItem, SupplierListItem).ThirdParty = "Y" Then
                chkThirdParty.IsChecked = True
            Else
                chkThirdParty.IsChecked = False
            End If
            chkClientPaymentViewbox.Visibility = Visibility.Collapsed
            grdSelectClientPayment.Visibility = Visibility.Collapsed
            chkOnceOffPaymentViewbox.Visibility = Visibility.Collapsed
            lkCaseAssociate.Visibility = Visibility.Collapsed

            ' A narrative counts as automatic when it is empty or starts with "pd " in any case.
            ' It is replaced by "Pd " plus the payee, cut to MaxLength when a limit is set. For
            ' example, a limit of 10 with payee "Court Office" gives "Pd Court O".
            If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected from popup
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leNarratives.MaxLength > 0 Then
                    If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                End If
                ' Clearing EditValue drops any list code, so the lookup holds only the new free
                ' text.
                leNarratives.EditValue = ""
                leNarratives.DisplayValue = sNarr
                m_oCheque.Narrative = sNarr
            ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leNarratives.MaxLength > 0 Then
                    If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                End If
                leNarratives.EditValue = ""
                leNarratives.DisplayValue = sNarr
                m_oCheque.Narrative = sNarr
            End If

            ' The ledger narrative uses the same two tests and the same "Pd <payee>" rebuild, cut
            ' to its own MaxLength.
            If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected from popup
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leLedgerNarratives.MaxLength > 0 Then
                    If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                End If
                leLedgerNarratives.EditValue = ""
                leLedgerNarratives.DisplayValue = sNarr
                m_oCheque.LedgerNarrative = sNarr
            ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leLedgerNarratives.MaxLength > 0 Then
                    If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                End If
                leLedgerNarratives.EditValue = ""
                leLedgerNarratives.DisplayValue = sNarr
                m_oCheque.LedgerNarrative = sNarr
            End If
        End If
    End Sub

    ''' <summary>
    ''' The loop starts at index 1, so column 0 keeps its own settings. Of the rest, Code is 80 wide
    ''' and Name 200 wide, and every other column is hidden.
    ''' </summary>
    Private Sub leFeeEarner_ResetColumns() Handles leFeeEarner.ResetColumns
        If leFeeEarner IsNot Nothing Then
            If leFeeEarner.gList IsNot Nothing Then
                If leFeeEarner.gList.Columns IsNot Nothing Then
                    Dim iCtr As Integer
                    With leFeeEarner.gList.Columns
                        For iCtr = 1 To .Count - 1
                            If .Item(iCtr).FieldName = "Code" Then
                                .Item(iCtr).Width = 80
                            ElseIf .Item(iCtr).FieldName = "Name" Then
                                .Item(iCtr).Width = 200
                            Else
                                .Item(iCtr).Visible = False
                            End If
                        Next
                    End With
                    leFeeEarner.gListView.AutoWidth = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any payee text, typed or picked, hides the client-payment and once-off options, because
    ''' those options supply their own payee.
    ''' </summary>
    Private Sub lePayee_LostFocus(sender As Object, e As RoutedEventArgs) Handles lePayee.LostFocus
        If lePayee.DisplayValue <> String.Empty Then
            chkClientPaymentViewbox.Visibility = Visibility.Collapsed
            chkOnceOffPaymentViewbox.Visibility = Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' As for the fee-earner list, column 0 is untouched. Code, Name, Address and Nominal get fixed
    ''' widths and every other column is hidden.
    ''' </summary>
    Private Sub lePayee_ResetColumns() Handles lePayee.ResetColumns
        If lePayee IsNot Nothing Then
            If lePayee.gList IsNot Nothing Then
                If lePayee.gList.Columns IsNot Nothing Then
                    Dim iCtr As Integer
                    With lePayee.gList.Columns
                        For iCtr = 1 To .Count - 1
                            If .Item(iCtr).FieldName = "Code" Then
                                .Item(iCtr).Width = 80
                            ElseIf .Item(iCtr).FieldName = "Name" Then
                                .Item(iCtr).Width = 80
                            ElseIf .Item(iCtr).FieldName = "Address" Then
                                .Item(iCtr).Width = 120
                            ElseIf .Item(iCtr).FieldName = "Nominal" Then
                                .Item(iCtr).Width = 50
                            Else
                                .Item(iCtr).Visible = False
                            End If
                        Next
                    End With
                    lePayee.gListView.AutoWidth = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A client account shows the client-payment option only when the EFT box is visible and
    ''' ticked. Any other account hides and unticks client payment, as in AfterLoad.
    ''' </summary>
    Private Sub leBanks_EditValueChanged() Handles leBanks.EditValueChanged
        Dim oBank As BankListItem = Nothing
        Try
            oBank = CType(leBanks.SelectedItem, BankListItem)
        Catch
        End Try

        If oBank IsNot Nothing Then
            If oBank.ClientAccount = "Y" Then
                tbClientOrDeposit.Text = GetResourceString("BankAccountClient", Globals.ClientLabel)
                If chkEFTYorN.Visibility = Visibility.Visible Then
                    If chkEFTYorN.IsChecked = True Then
                        chkClientPayment.Visibility = Visibility.Visible
                        chkClientPaymentViewbox.Visibility = Visibility.Visible
                    End If
                End If
            Else
                tbClientOrDeposit.Text = GetResourceString("BankAccountOutlay")
                chkClientPayment.Visibility = Visibility.Collapsed
                chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                grdSelectClientPayment.Visibility = Visibility.Collapsed
                chkClientPayment.IsChecked = False
            End If
        End If
    End Sub

    Private Sub leBanks_ResetColumns() Handles leBanks.ResetColumns
        ' Looks up the columns by name, so each of these names must exist in the bank list's
        ' columns. The three hidden columns drop out and the rest are shown in the order set here.
        leBanks.gList.Columns("Sequence").Visible = False
        leBanks.gList.Columns("PorB").Visible = False
        leBanks.gList.Columns("NominalTypeCode").Visible = False
        leBanks.gList.Columns("Description").VisibleIndex = 0
        leBanks.gList.Columns("Code").VisibleIndex = 1
        leBanks.gList.Columns("ClientAccount").VisibleIndex = 2
        leBanks.gList.Columns("DepositAccount").VisibleIndex = 3
        leBanks.gList.Columns("DepositType").VisibleIndex = 4
        leBanks.gList.Columns("NominalType").VisibleIndex = 5
    End Sub

    ''' <summary>
    ''' Combines a picked list narrative with the current text. The base text is the stored
    ''' narrative, or "Pd " plus the payee, or "Pd " plus the case contact's name, whichever comes
    ''' first. The prefix and suffix toggles decide where the picked narrative goes; without either,
    ''' it is appended.
    ''' </summary>
    Private Sub leNarratives_EditValueChanged() Handles leNarratives.EditValueChanged
        'add entry without deleting the previous data from the search
        Dim sCurNarr As String = String.Empty
        If m_oCheque.Narrative = "" Then
            If Not String.IsNullOrEmpty(lePayee.DisplayValue) Then
                sCurNarr = "Pd " & Me.lePayee.DisplayValue
            ElseIf msCase.Contact IsNot Nothing Then
                sCurNarr = "Pd " & msCase.Contact.Name
            End If
        Else
            sCurNarr = m_oCheque.Narrative
        End If

        If leNarratives.SelectedItem IsNot Nothing Then
            Dim oNarr As NarrativeListItem = CType(Me.leNarratives.SelectedItem, NarrativeListItem)
            Dim sPrefix As String
            Dim sSuffix As String
            ' Prefix mode puts the picked text before the base: "Search fee" with base "Pd Court
            ' Office" gives "Search fee Pd Court Office". The result is cut to the text box's
            ' MaxLength and trimmed, so a cut that ends in a space loses it.
            If btnNarrPrefix.IsChecked Then
                sPrefix = (oNarr.Narrative & " " & sCurNarr).Trim
                If mtxtNarr.MaxLength > 0 Then
                    If sPrefix.Length > mtxtNarr.MaxLength Then sPrefix = sPrefix.Substring(0, mtxtNarr.MaxLength).Trim
                End If
                m_oCheque.Narrative = sPrefix
                'If narrative is selected, set text of the field textbox of narrative
                Me.mtxtNarr.Text = m_oCheque.Narrative
            ElseIf btnNarrSuffix.IsChecked Then
                ' Suffix mode puts the picked text after the base, for example "Pd Court Office
                ' Search fee", with the same cut and trim.
                sSuffix = (sCurNarr & " " & oNarr.Narrative).Trim
                If mtxtNarr.MaxLength > 0 Then
                    If sSuffix.Length > mtxtNarr.MaxLength Then sSuffix = sSuffix.Substring(0, mtxtNarr.MaxLength).Trim
                End If
                m_oCheque.Narrative = sSuffix
                'If narrative is selected, set text of the field textbox of narrative
                Me.mtxtNarr.Text = m_oCheque.Narrative
            Else
                ' IndexOf of an empty string returns 0, so an empty stored narrative skips to the
                ' final Else and simply takes the picked text. Otherwise the picked text is
                ' appended with a space only when neither text contains the other. The first test
                ' ignores case; the second does not.
                If oNarr.Narrative.IndexOf(m_oCheque.Narrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    If m_oCheque.Narrative.IndexOf(oNarr.Narrative) < 0 Then
                        Dim sVehicleNarr As String = m_oCheque.Narrative
                        If sVehicleNarr <> "" Then
                            ' Once the picked text has been merged into free text, the list code
                            ' is cleared so the lookup does not keep a code for the combined
                            ' narrative.
                            leNarratives.EditValue = ""
                            sVehicleNarr = sVehicleNarr & " "
                        End If
                        sVehicleNarr = sVehicleNarr & oNarr.Narrative
                        If mtxtNarr.MaxLength > 0 Then
                            If sVehicleNarr.Length > mtxtNarr.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, mtxtNarr.MaxLength).Trim
                        End If
                        m_oCheque.Narrative = sVehicleNarr
                        Me.mtxtNarr.Text = m_oCheque.Narrative
                    Else
                        'Same narrative has been entered into the existing one so no changes required.
                        If oNarr.Narrative <> m_oCheque.Narrative Then
                            Dim sVehicleNarr As String = m_oCheque.Narrative
                            If mtxtNarr.MaxLength > 0 Then
                                If sVehicleNarr.Length > mtxtNarr.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, mtxtNarr.MaxLength).Trim
                            End If
                            leNarratives.EditValue = ""
                            m_oCheque.Narrative = sVehicleNarr
                            mtxtNarr.Text = sVehicleNarr
                        End If
                    End If
                Else
                    ' The picked narrative contains the stored text (case ignored), so it replaces
                    ' the stored text outright. For example, "Search" becomes "Search fee".
                    m_oCheque.Narrative = oNarr.Narrative
                End If
            End If
        End If

        ' The ledger narrative follows the main one while it is empty or still equal to the base
        ' text computed above. It takes the main lookup's code and then its display text, each cut
        ' to the ledger MaxLength.
        If m_oCheque.LedgerNarrative = "" Or m_oCheque.LedgerNarrative = sCurNarr Then
            Dim sVehicleNarr As String
            sVehicleNarr = leNarratives.EditValue
            If leLedgerNarratives.MaxLength > 0 Then
                If sVehicleNarr.Length > leLedgerNarratives.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, leLedgerNarratives.MaxLength)
            End If
            leLedgerNarratives.EditValue = sVehicleNarr

            sVehicleNarr = m_oCheque.Narrative
            If leLedgerNarratives.MaxLength > 0 Then
                If sVehicleNarr.Length > leLedgerNarratives.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, leLedgerNarratives.MaxLength)
            End If
            leLedgerNarratives.DisplayValue = sVehicleNarr
        End If
    End Sub

    Private Sub leNarratives_ResetColumns() Handles leNarratives.ResetColumns
        leNarratives.gList.Columns("Code").Width = 50
        leNarratives.gList.Columns("Narrative").Width = 300
        leNarratives.gListView.AutoWidth = True
    End Sub

    ''' <summary>
    ''' Same merge rules as the main narrative's default mode, applied to the ledger narrative, with
    ''' no prefix or suffix option. When the stored text is not empty, a space is added to it before
    ''' the picked text is appended.
    ''' </summary>
    Private Sub leLedgerNarratives_EditValueChanged() Handles leLedgerNarratives.EditValueChanged
        If leLedgerNarratives.SelectedItem IsNot Nothing Then
            Dim oNarr As NarrativeListItem = CType(Me.leLedgerNarratives.SelectedItem, NarrativeListItem)
            If oNarr.Narrative.IndexOf(m_oCheque.LedgerNarrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                If m_oCheque.LedgerNarrative.IndexOf(oNarr.Narrative) < 0 Then
                    If m_oCheque.LedgerNarrative <> "" Then
                        leLedgerNarratives.EditValue = ""
                        m_oCheque.LedgerNarrative = m_oCheque.LedgerNarrative & " "
                    End If
                    Dim sVehicleNarr As String = m_oCheque.LedgerNarrative & oNarr.Narrative
                    If leLedgerNarratives.MaxLength > 0 Then
                        If sVehicleNarr.Length > leLedgerNarratives.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, leLedgerNarratives.MaxLength)
                    End If
                    m_oCheque.LedgerNarrative = sVehicleNarr
                    Me.mtxtLedgerNarr.Text = sVehicleNarr
                Else
                    'Same narrative has been entered into the existing one so no changes required.
                    If oNarr.Narrative <> m_oCheque.LedgerNarrative Then
                        Dim sVehicleNarr As String = m_oCheque.LedgerNarrative
                        If leLedgerNarratives.MaxLength > 0 Then
                            If sVehicleNarr.Length > leLedgerNarratives.MaxLength Then sVehicleNarr = sVehicleNarr.Substring(0, leLedgerNarratives.MaxLength)
                        End If
                        leLedgerNarratives.EditValue = ""
                        Me.mtxtLedgerNarr.Text = sVehicleNarr
                    End If
                End If
            Else
                m_oCheque.LedgerNarrative = oNarr.Narrative
            End If
        End If
    End Sub

    Private Sub leLedgerNarratives_ResetColumns() Handles leLedgerNarratives.ResetColumns
        leLedgerNarratives.gList.Columns("Code").Width = 50
        leLedgerNarratives.gList.Columns("Narrative").Width = 300
        leLedgerNarratives.gListView.AutoWidth = True
    End Sub

    ''' <summary>
    ''' Every step runs inside one Try, so a failure at any point is logged and the rest of the
    ''' steps are skipped. Order: switch the main window's matter, reload banks for the new matter,
    ''' refresh balances, refill the client-payment fields and narratives, then reload case
    ''' associates.
    ''' </summary>
    Private Sub msCase_NewMatterSelected(ByVal sMatterCode As String) Handles msCase.NewMatterSelected 'Changed "System.String" to "String"
        NewMatterSelected()
        Try
            m_oCheque.MatterCode = msCase.CurrentMatter
            If oMainWindow.moCurrentMatter IsNot Nothing Then
                If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                    SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                Else
                    If oMainWindow.moCurrentMatter.MatterCode <> msCase.CurrentMatter Then
                        SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    End If
                End If
            End If
            ' These read the main window's current matter, which the calls just above may have
            ' switched to the newly selected matter.
            tbClientName.Text = oMainWindow.moCurrentMatter.ClientName
            tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription
            If Not String.IsNullOrEmpty(m_oCheque.MatterCode) Then
                Dim olv As List(Of BankListItem) = Nothing
                olv = BankListItem.ListBanksForChequeRequest(m_oCheque)
                Dim oBank As BankListItem = Nothing
                ' The bank selected under the old matter is stored before the list is replaced, so
                ' its code can be selected again if the new matter's list contains it.
                oBank = CType(leBanks.SelectedItem, BankListItem)
                If oBank IsNot Nothing Then
                    m_oCheque.Bank = oBank.Code
                End If
                leBanks.ItemsSource = olv
                If Not String.IsNullOrEmpty(m_oCheque.Bank) Then
                    If olv IsNot Nothing Then
                        Dim iCtr As Integer
                        For iCtr = 0 To olv.Count - 1
                            If olv(iCtr).Code = m_oCheque.Bank Then
                                oBank = olv(iCtr)
                                Exit For
                            End If
                        Next
                    End If
                End If
                If Not String.IsNullOrEmpty(m_oCheque.Bank) Then
                    leBanks.EditValue = m_oCheque.Bank
                End If
                Dim oCurrentbank As BankListItem = Nothing
                Try
                    oCurrentbank = CType(leBanks.SelectedItem, BankListItem)
                Catch
                End Try
                If oCurrentbank IsNot Nothing Then
                    If oCurrentbank.ClientAccount = "Y" Then
                        tbClientOrDeposit.Text = GetResourceString("BankAccountClient", Globals.ClientLabel)
                    Else
                        tbClientOrDeposit.Text = GetResourceString("BankAccountOutlay")
                    End If
                End If

                ' A newly selected matter always brings its own fee earner, replacing any earlier
                ' choice.
                leFeeEarner.EditValue = oMainWindow.moCurrentMatter.FeeEarner
            End If


            Dim odt As DataTable = Nothing
            Try
                ' If the balance query fails, both balance boxes are blanked and mdClientBal is
                ' reset to 0, so the overdraft test works from a zero balance.
                odt = DBCode.FillDataSetWithoutTransactionStayConnected("CaseBalances", m_oCheque.MatterCode).Tables(0)
            Catch ex As Exception
                Application.LogHandledError(ex)
                txtOutlayAccount.Text = String.Empty
                txtClientCurAccount.Text = String.Empty
                mdClientBal = 0
            End Try
            If odt IsNot Nothing Then
                If odt.Rows.Count > 0 Then
                    Dim row As DataRow = odt.Rows(0)
                    If IsDBNull(row("OutlayBal")) Then
                        txtOutlayAccount.Text = Format(0, "N2")
                    Else
                        txtOutlayAccount.Text = Format(row("OutlayBal"), "N2")
                        If row("OutlayBal") < 0 Then txtOutlayAccount.Text = "(" & txtOutlayAccount.Text.Replace("-", "") & ")"
                    End If
                    If IsDBNull(row("ClientCurBal")) Then
                        txtClientCurAccount.Text = Format(0, "N2")
                        mdClientBal = 0
                    Else
                        txtClientCurAccount.Text = Format(row("ClientCurBal"), "N2")
                        mdClientBal = CDbl((row("ClientCurBal")))
                        If mdClientBal < 0 Then txtClientCurAccount.Text = "(" & txtClientCurAccount.Text.Replace("-", "") & ")"
                    End If
                End If
                odt.Dispose()
                odt = Nothing
            End If

            ' For a client payment, the client code, payee and client name follow the new matter's
            ' contact, but only when the client code is empty or differs from that contact's code.
            If chkClientPayment.IsChecked = True Then
                If txtClientCode.EditValue Is Nothing Then
                    txtClientCode.EditValue = msCase.ContactCode
                    lePayee.DisplayValue = msCase.Contact.Name
                    tbClientName.Text = msCase.Contact.Name
                Else
                    If txtClientCode.EditValue.ToString <> msCase.ContactCode Then
                        txtClientCode.EditValue = msCase.ContactCode
                        lePayee.DisplayValue = msCase.Contact.Name
                        tbClientName.Text = msCase.Contact.Name
                    End If
                End If


                ' Same automatic-narrative tests as in lePayee_EditValueChanged. The new text uses
                ' the contact's name, while the partial-match branch still compares against the
                ' payee's display text.
                If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                    Dim sNarr As String = "Pd " & msCase.Contact.Name
                    If leNarratives.MaxLength > 0 Then
                        If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                    End If
                    leNarratives.EditValue = ""
                    leNarratives.DisplayValue = sNarr
                    m_oCheque.Narrative = sNarr
                ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                    Dim sNarr As String = "Pd " & msCase.Contact.Name
                    If leNarratives.MaxLength > 0 Then
                        If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                    End If
                    leNarratives.EditValue = ""
                    leNarratives.DisplayValue = sNarr
                    m_oCheque.Narrative = sNarr
                End If

                If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                    Dim sNarr As String = "Pd " & msCase.Contact.Name
                    If leLedgerNarratives.MaxLength > 0 Then
                        If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                    End If
                    leLedgerNarratives.EditValue = ""
                    leLedgerNarratives.DisplayValue = sNarr
                    m_oCheque.LedgerNarrative = sNarr

                ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                    Dim sNarr As String = "Pd " & msCase.Contact.Name
                    If leLedgerNarratives.MaxLength > 0 Then
                        If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                    End If
                    leLedgerNarratives.EditValue = ""
                    leLedgerNarratives.DisplayValue = sNarr
                    m_oCheque.LedgerNarrative = sNarr
                End If

            End If
            LoadCaseAssociates()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves with the action "Updated" once ValidateRequiredFields passes. A return of -1 closes
    ''' the window as cancelled, 0 keeps it open for correction, and a positive ID closes it with
    ''' DialogResult True.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        If ValidateRequiredFields() = True Then
            Dim iRetVal As Integer = AddOrUpdateCheque("Updated")

            If iRetVal = -1 Then
                Cancelled = True
                Me.Close()

                Exit Sub
            ElseIf iRetVal = 0 Then
                Exit Sub
            Else
                Cancelled = False
                DialogResult = True
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each key copies the typed narrative into the request. While the ledger narrative is still
    ''' empty, its box mirrors the main one; m_oCheque.LedgerNarrative stays "", so the mirroring
    ''' continues on later keys.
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
    ''' Entering the ledger box turns the mirrored text into the stored ledger narrative, which ends
    ''' the mirroring from the main narrative.
    ''' </summary>
    Private Sub mtxtLedgerNarr_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mtxtLedgerNarr.GotFocus
        If m_oCheque.LedgerNarrative = "" Then
            m_oCheque.LedgerNarrative = mtxtLedgerNarr.Text
        End If
    End Sub

    Private Sub mtxtLedgerNarr_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mtxtLedgerNarr.KeyUp
        m_oCheque.LedgerNarrative = mtxtLedgerNarr.Text
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Release runs these steps in order: pick the target status, get a handler if the matter lacks
    ''' one, require an approved contact, block when the linked action is no longer open, save,
    ''' release, then notify. Any early Exit Sub leaves the request unsaved and the window open.
    ''' </summary>
    Private Sub btnRelease_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRelease.Click
        If ValidateRequiredFields() = True Then
            Dim sToName As String

            sToName = msChequeApprover
            Dim sBody As String
            Dim sSubject As String
            Dim iRet As Integer
            ' Without PFChequeProcess the status is plain "Released". With it, the status follows
            ' the handler type, as does the button caption set in the constructors.
            Dim sStatus As String = "Released"
            Dim sFeeEarner As String = ""
            If GetSystemSettingsBool("PFChequeProcess", False) Then
                If msCurrentHandlerType = "P" Then
                    sStatus = "Released to Accounts"
                Else
                    If msCurrentHandlerType = "L" Or msCurrentHandlerType = "F" Then
                        sStatus = "Released to Matter Partner"
                    Else
                        sStatus = "Released to " & MatterLabel & " " & SharedProc.FeeEarnerLabel
                    End If
                End If
            End If
            ' sStatus is built from MatterLabel and FeeEarnerLabel, and is compared here with the
            ' same text, so the handler prompt appears whatever those labels read. The partner
            ' branch below uses the same literal that sStatus is set to, so it does not depend on
            ' labels.
            If (oMainWindow.moCurrentMatter.FeeEarner Is Nothing Or String.IsNullOrEmpty(oMainWindow.moCurrentMatter.FeeEarner)) And sStatus = "Released to " & MatterLabel & " " & SharedProc.FeeEarnerLabel Then
                Dim oDialog As New SelectHandlerDialog()
                oDialog.lText.Text = MatterLabel & " " & SharedProc.FeeEarnerLabel & " is not specified. Please select a " & SharedProc.FeeEarnerLabel & " to release cheque to:"
                oDialog.ShowDialog()
                If oDialog.Cancelled Then
                    oDialog = Nothing
                    Exit Sub
                End If
                ' The chosen handler's code is passed to ReleaseChequeRequest_v2. When no prompt
                ' was needed, the empty string goes instead.
                sFeeEarner = oDialog.leHandler.SelectedItem.Code
            ElseIf (oMainWindow.moCurrentMatter.Partner Is Nothing Or String.IsNullOrEmpty(oMainWindow.moCurrentMatter.Partner)) And sStatus = "Released to Matter Partner" Then
                Dim oDialog As New SelectHandlerDialog()
                oDialog.lText.Text = MatterLabel & " " & PartnerLabel & " is not specified. Please select a " & PartnerLabel & " to release cheque to:"
                oDialog.ShowDialog()
                If oDialog.Cancelled Then
                    oDialog = Nothing
                    Exit Sub
                End If
                sFeeEarner = oDialog.leHandler.SelectedItem.Code
            End If
            'A contact is needed before we can release
            If msCase.Contact Is Nothing Then
                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), _
                            GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), _
                            GetResourceString("CannotReleaseHeader"), _
                            MessageDialog.IconType.Exclamation, _
                            sButtons, Nothing, 1)
                Exit Sub
            End If

            If msCase.Contact.Approved <> 1 Then
                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), _
                            GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), _
                            GetResourceString("CannotReleaseHeader"), _
                            MessageDialog.IconType.Exclamation, _
                            sButtons, Nothing, 1)
                Exit Sub
            End If

            Dim odsValidateAction As DataSet
            ' Checked only for a request linked to an action (ActionID > 0) under PFChequeProcess.
            ' The STATUS column is read only when ColumnSafeToUse returns 0, and any non-zero
            ' STATUS blocks the release.
            If m_oCheque.ActionID > 0 And GetSystemSettingsBool("PFChequeProcess", False) Then

                odsValidateAction = DBCode.FillDataSetWithoutTransactionStayConnected("CCFetchAllDiary", m_oCheque.ActionID.ToString)
                If ColumnSafeToUse(odsValidateAction, "STATUS", 0, 0) = 0 Then


                    If Convert.ToInt32(odsValidateAction.Tables(0).Rows(0)("STATUS")) <> 0 Then
                        Dim sButtons As New List(Of String)
                        sButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), _
                                    GetResourceString("CannotReleaseCompleteAction"), _
                                    GetResourceString("CannotReleaseCompleteActionHeader"), _
                                    MessageDialog.IconType.Exclamation, _
                                    sButtons, Nothing, 1)
                        Exit Sub
                    End If
                End If
            End If


            ' The status text goes in as the Action argument. The numeric status saved by
            ' AddOrUpdateCheque still comes from m_oCheque.Status.
            iRet = AddOrUpdateCheque(sStatus)

            If iRet = -1 Then
                Cancelled = True
                Me.Close()
                Exit Sub
            ElseIf iRet = 0 Then
                Exit Sub
            End If

            ' At this point iRet holds the saved request's ID, because AddOrUpdateCheque returned
            ' neither -1 nor 0.
            DBCode.ExecuteNonQueryStayConnected("ReleaseChequeRequest_v2", iRet.ToString, CurrentUser.msCurrentHandler, CStr(IIf(sFeeEarner Is Nothing Or String.IsNullOrEmpty(sFeeEarner), "", sFeeEarner)))
            If chkNotifyRelease.IsChecked Then
                ' The body gets HTML-encoded values and a mailto link to the current handler. The
                ' resource text's CRLF breaks become <br> tags to match.
                sSubject = GetResourceString("ChequeReqReleaseSubject", m_oCheque.ID.ToString, m_oCheque.MatterCode.Trim, m_oCheque.Notes.Trim)
                sBody = GetResourceString("ChequeReqReleaseBody", HTMLEncode(CurrentUser.msCurrentHandlerName), _
                                    "mailto:" & CurrentUser.msCurrentHandlerEmail, _
                                    m_oCheque.ID.ToString, _
                                    HTMLEncode(msCase.CurrentMatter.ToString), _
                                    HTMLEncode(Me.tbClientName.Text.Trim), _
                                    HTMLEncode(Me.tbMatterDescription.Text.Trim))
                sBody = sBody.Replace(vbCrLf, "<br>")
                Dim bNotifySent As Boolean
                Try
                    ' A thrown exception is treated the same as a False result: the user is
                    ' offered the Yes/No fallback.
                    bNotifySent = MailOut.OLNotifyByEmail(sToName, sSubject, sBody, True, MailOut.MailPriority.Normal)
                Catch
                    bNotifySent = False
                End Try
                If bNotifySent = False Then
                    Dim sButtonsNoMail As New List(Of String)
                    sButtonsNoMail.Add(KHSkin.GetResourceString("YesButton"))
                    sButtonsNoMail.Add(KHSkin.GetResourceString("NoButton"))
                    ' iRet is reused here for the button number; 1 is Yes.
                    iRet = ShowMessage(Window.GetWindow(Me), _
                                GetResourceString("ChequeReqReleaseNotificationFailed", msChequeApprover), _
                                GetResourceString("ChequeReqReleaseNotificationFailedHeader"), _
                                MessageDialog.IconType.Exclamation, _
                                sButtonsNoMail, Nothing, 1)
                    If iRet = 1 Then 'Copy text to clipboard
                        ' The clipboard gets the plain, unencoded version of the message, with
                        ' "Send To" and "Subject" lines placed above it so it can be pasted into a
                        ' mail by hand.
                        sBody = GetResourceString("ChequeReqReleaseBodyCopy", CurrentUser.msCurrentHandlerName, CurrentUser.msCurrentHandlerEmail, m_oCheque.ID.ToString, msCase.CurrentMatter.ToString, Me.tbClientName.Text.Trim, Me.tbMatterDescription.Text.Trim)
                        sBody = "Send To: " & msChequeApprover & vbNewLine & "Subject: " & sSubject & vbNewLine & vbNewLine & sBody
                        System.Windows.Clipboard.Clear()
                        System.Windows.Clipboard.SetText(sBody)
                        sButtonsNoMail = New List(Of String)
                        sButtonsNoMail.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), _
                                    GetResourceString("TextCopiedPasteToEmail"), _
                                    GetResourceString("ChequeReqReleaseNotificationFailedHeader"), _
                                    MessageDialog.IconType.Information, _
                                    sButtonsNoMail, Nothing, 1)
                    End If
                End If
            End If

            ' The window closes as accepted whether or not the notification was sent, because the
            ' release has already been recorded.
            Cancelled = False
            DialogResult = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' When IsSAM4 is set, the external program at SAM4AccFunctionsLocation is started for the
    ''' ledger; otherwise the built-in ACLedgerWindow is shown for the request's matter. An empty
    ''' location starts nothing and shows no window.
    ''' </summary>
    Private Sub ShowAcLedgerDialog(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs)
        If IsSAM4 Then
            If Not String.IsNullOrEmpty(SAM4AccFunctionsLocation) Then
                Dim oProc As Process = Nothing
                Dim fSuccess As Boolean = False
                Try : oProc = New Process()
                    oProc.StartInfo.FileName = SAM4AccFunctionsLocation
                    oProc.StartInfo.UseShellExecute = False
                    oProc.StartInfo.RedirectStandardOutput = False
                    ' The working folder is the part of the path before the last backslash. A path
                    ' with no backslash makes Substring throw; the Catch logs it, and nothing is
                    ' started.
                    oProc.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                    ' The matter is quoted and any quote inside it is escaped with a backslash. A
                    ' null matter becomes "". Matter ABC1/0003 for handler XY gives:
                    ' Matter="ABC1/0003" action=LEDGER user=XY.
                    oProc.StartInfo.Arguments = "Matter=" & Chr(34) & If(msCase.CurrentMatter, "").Replace("""", "\""") & Chr(34) & " action=LEDGER user=" & msCurrentHandler
                    fSuccess = oProc.Start()
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
                If oProc IsNot Nothing Then
                    Try
                        If fSuccess Then
                            ' Waits only when Start reported success. The Close and Dispose steps
                            ' that follow each run in their own Try, so a failure in one does not
                            ' skip the others.
                            WaitForProcessToExit.DoWaitForProcessToExit(oProc, Window.GetWindow(CType(sender, DependencyObject)))
                        End If
                    Catch
                    End Try
                    Try
                        oProc.Close()
                    Catch
                    End Try
                    Try
                        oProc.Dispose()
                    Catch
                    End Try
                    oProc = Nothing
                End If
            End If
            ' Leaves here so the built-in ledger window opens only when IsSAM4 is False.
            Exit Sub
        End If
        Dim oAcDialog As ACLedgerWindow = New ACLedgerWindow(m_oCheque.MatterCode)
        oAcDialog.Owner = Window.GetWindow(Me)
        oAcDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' While the narratives are still empty, typing a payee builds "Pd " plus the typed text. The
    ''' ledger copy is cut to its MaxLength; the main narrative is not cut here. Neither stored
    ''' field changes, so each key rebuilds the text.
    ''' </summary>
    Private Sub mtxtPayee_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mtxtPayee.KeyUp
        If m_oCheque.Narrative = "" Then
            leNarratives.Loading = True
            mtxtNarr.Text = "Pd " & mtxtPayee.Text
            leNarratives.Loading = False
        End If
        If m_oCheque.LedgerNarrative = "" Then
            leLedgerNarratives.Loading = True
            Dim sNarr As String = "Pd " & mtxtPayee.Text
            If leLedgerNarratives.MaxLength > 0 Then
                If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
            End If
            mtxtLedgerNarr.Text = sNarr
            leLedgerNarratives.Loading = False
        End If
    End Sub

    ''' <summary>
    ''' Print saves with the action "Printed" without calling ValidateRequiredFields, then runs the
    ''' report for the returned ID and leaves the window open. Any exception is logged.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrint.Click
        Try

            Dim iRetVal As Integer
            iRetVal = AddOrUpdateCheque("Printed")

            If iRetVal = -1 Then
                Cancelled = True
                Me.Close()
                Exit Sub
            ElseIf iRetVal = 0 Then
                Exit Sub
            Else
                CallChequeRequestReport(iRetVal)

                Cancelled = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


#Region "Client Payment"

    ''' <summary>
    ''' The clear button appears only when there is a client code and contact selection is enabled.
    ''' </summary>
    Private Sub txtClientCode_GotFocus(sender As Object, e As RoutedEventArgs)
        Try
            If txtClientCode.Text <> "" Then
                If btnSelectContact.IsEnabled Then
                    btnClearCode.Visibility = Visibility.Visible
                End If
            Else
                btnClearCode.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtClientCode_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            btnClearCode.Visibility = Visibility.Hidden
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A picked contact becomes the client code, client name and payee. The case selector is
    ''' swapped for the matter-code picker, and narratives that still look automatic are rebuilt as
    ''' "Pd &lt;contact name&gt;" using the tests in lePayee_EditValueChanged.
    ''' </summary>
    Private Sub btnSelectContact_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim oContactDialog As New ContactSelectionDialog(False)
            oContactDialog.Owner = Window.GetWindow(Me)
            oContactDialog.ShowDialog()
            If oContactDialog.Cancelled Then
                oContactDialog.Dispose()
                oContactDialog = Nothing
                Exit Sub
            Else
                Dim oContact As ContactInfo = oContactDialog.SelectedContact
                oContactDialog.Dispose()
                oContactDialog = Nothing
                If oContact IsNot Nothing Then
                    txtClientCode.Text = oContact.Code
                    tbClientName.Text = oContact.Name
                    msCase.Visibility = Visibility.Collapsed
                    msCase.CurrentMatter = Nothing
                    txtMatterCode.Visibility = Visibility.Visible
                    lePayee.DisplayValue = oContact.Name

                    If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                        Dim sNarr As String = "Pd " & lePayee.DisplayValue
                        If leNarratives.MaxLength > 0 Then
                            If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                        End If
                        ' EditValue is cleared only when the lookup has a list, leaving it alone
                        ' on an unloaded lookup.
                        If leNarratives.ItemsSource IsNot Nothing Then
                            leNarratives.EditValue = ""
                        End If
                        leNarratives.DisplayValue = sNarr
                        m_oCheque.Narrative = sNarr
                    ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                        Dim sNarr As String = "Pd " & lePayee.DisplayValue
                        If leNarratives.MaxLength > 0 Then
                            If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                        End If
                        If leNarratives.ItemsSource IsNot Nothing Then
                            leNarratives.EditValue = ""
                        End If
                        leNarratives.DisplayValue = sNarr
                        m_oCheque.Narrative = sNarr
                    End If

                    If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                        Dim sNarr As String = "Pd " & lePayee.DisplayValue
                        If leLedgerNarratives.MaxLength > 0 Then
                            If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                        End If
                        If leLedgerNarratives.ItemsSource IsNot Nothing Then
                            leLedgerNarratives.EditValue = ""
                        End If
                        leLedgerNarratives.DisplayValue = sNarr
                        m_oCheque.LedgerNarrative = sNarr

                    ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                        Dim sNarr As String = "Pd " & lePayee.DisplayValue
                        If leLedgerNarratives.MaxLength > 0 Then
                            If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                        End If
                        If leLedgerNarratives.ItemsSource IsNot Nothing Then
                            leLedgerNarratives.EditValue = ""
                        End If
                        leLedgerNarratives.DisplayValue = sNarr
                        m_oCheque.LedgerNarrative = sNarr
                    End If
                End If

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnClearCode_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ClearClientCode()
    End Sub

    ''' <summary>
    ''' Ticking client payment starts from a clean client code, then fills it from the case
    ''' selector's matter when there is one. The client code is the contact code, or, when the
    ''' contact code is empty, the part of the matter code before "/": ABC1/0003 gives ABC1.
    ''' </summary>
    Private Sub chkClientPayment_Checked(sender As Object, e As RoutedEventArgs)
        Try

            grdSelectClientPayment.Visibility = Visibility.Visible

            ClearClientCode()

            If msCase.CurrentMatter IsNot Nothing Then
                ' A matter code without "/" makes IndexOf return -1 and Substring throw; the Catch
                ' logs it and the rest of this block is skipped.
                txtClientCode.Text = If(msCase.ContactCode = String.Empty, msCase.CurrentMatter.Substring(0, msCase.CurrentMatter.IndexOf("/")), msCase.ContactCode)
                tbClientName.Text = oMainWindow.moCurrentMatter.ClientName
                tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription
                lePayee.DisplayValue = oMainWindow.moCurrentMatter.ClientName
            End If

            ' Client payment excludes the once-off and third-party options, and locks the payee
            ' because it comes from the client.
            chkOnceOffPayment.IsEnabled = False
            chkThirdParty.IsEnabled = False
            lePayee.IsEnabled = False

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes the client-payment layout, bringing back the case selector and clearing the matter
    ''' picker. The payee is unlocked only when once-off payment is not ticked, since once-off also
    ''' supplies the payee.
    ''' </summary>
    Private Sub chkClientPayment_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkClientPayment.Unchecked
        Try
            grdSelectClientPayment.Visibility = Visibility.Collapsed
            chkOnceOffPayment.IsEnabled = True
            chkThirdParty.IsEnabled = True

            ClearClientCode()

            txtMatterCode.Visibility = Visibility.Collapsed
            txtMatterCode.EditValue = Nothing
            msCase.Visibility = Visibility.Visible
            If chkOnceOffPayment.IsChecked <> True Then lePayee.IsEnabled = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Once Off Payment"

    ''' <summary>
    ''' Shows the associate picker, locks out client payment, third party and the payee, and loads
    ''' the associates for the current matter.
    ''' </summary>
    Private Sub chkOnceOffPayment_Checked(sender As Object, e As RoutedEventArgs) Handles chkOnceOffPayment.Checked
        Dim odsMatterBasedCaseAssociates As New DataSet
        Try
            lkCaseAssociate.Visibility = Visibility.Visible
            chkClientPayment.IsEnabled = False
            chkThirdParty.IsEnabled = False
            lePayee.IsEnabled = False
            LoadCaseAssociates()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub chkOnceOffPayment_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkOnceOffPayment.Unchecked
        Try
            lkCaseAssociate.Visibility = Visibility.Collapsed
            chkClientPayment.IsEnabled = True
            chkThirdParty.IsEnabled = True

            If chkOnceOffPayment.IsChecked <> True Then lePayee.IsEnabled = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the associate dialog only when a matter is set in either picker, then reloads the list
    ''' so a newly added associate can be chosen. The associate popup is opened in both cases.
    ''' </summary>
    Private Sub btn_AddProfessional_Click(sender As Object, e As RoutedEventArgs)
        If Not (String.IsNullOrEmpty(msCase.CurrentMatter) And String.IsNullOrEmpty(txtMatterCode.EditValue)) Then
            Dim oCurrentMatter As String = oMainWindow.moCurrentMatter.MatterCode
            Dim oDIalog As New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists)
            oDIalog.Owner = Window.GetWindow(Me)
            oDIalog.ShowDialog()
            LoadCaseAssociates()
        End If
        lkCaseAssociate.IsPopupOpen = True
    End Sub

    ''' <summary>
    ''' The chosen associate's text becomes the payee. The payee popup is closed because the lookup
    ''' is locked, and narratives that still look automatic are rebuilt from it, using the tests in
    ''' lePayee_EditValueChanged.
    ''' </summary>
    Private Sub lkCaseAssociate_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles lkCaseAssociate.EditValueChanged
        Try
            lePayee.IsEnabled = False

            lePayee.DisplayValue = lkCaseAssociate.Text
            If lePayee.IsEnabled = False Then
                lePayee.poPopup.IsOpen = False
            End If
            If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leNarratives.MaxLength > 0 Then
                    If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                End If
                leNarratives.DisplayValue = sNarr
                If leNarratives.ItemsSource IsNot Nothing Then
                    leNarratives.EditValue = ""
                End If
                m_oCheque.Narrative = sNarr
            ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leNarratives.MaxLength > 0 Then
                    If sNarr.Length > leNarratives.MaxLength Then sNarr = sNarr.Substring(0, leNarratives.MaxLength)
                End If
                If leNarratives.ItemsSource IsNot Nothing Then
                    leNarratives.EditValue = ""
                End If
                leNarratives.DisplayValue = sNarr
                m_oCheque.Narrative = sNarr
            End If

            If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then ' We've selected default 'new copy' or selected from popup
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leLedgerNarratives.MaxLength > 0 Then
                    If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                End If
                If leLedgerNarratives.ItemsSource IsNot Nothing Then
                    leLedgerNarratives.EditValue = ""
                End If
                leLedgerNarratives.DisplayValue = sNarr

                m_oCheque.LedgerNarrative = sNarr

            ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, CInt(IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                Dim sNarr As String = "Pd " & lePayee.DisplayValue
                If leLedgerNarratives.MaxLength > 0 Then
                    If sNarr.Length > leLedgerNarratives.MaxLength Then sNarr = sNarr.Substring(0, leLedgerNarratives.MaxLength)
                End If
                If leLedgerNarratives.ItemsSource IsNot Nothing Then
                    leLedgerNarratives.EditValue = ""
                End If
                leLedgerNarratives.DisplayValue = sNarr

                m_oCheque.LedgerNarrative = sNarr
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Uses the typed client code, or the request's stored code when the box is empty, to fetch
    ''' that client's matters into the matter picker. An empty result clears the picker. With EFT
    ''' ticked, ValidateBankDetails checks the client's bank details first, subject to chkbankflag.
    ''' </summary>
    Private Sub txtClientCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtClientCode.EditValueChanged
        Dim odsClientCode As New DataSet
        Try
            lePayee.IsEnabled = False

            If chkEFTYorN.IsChecked = True Then
                ValidateBankDetails("Client")
            End If
            If msCase.CurrentMatter Is Nothing Then
                msCase.Visibility = Visibility.Collapsed
                msCase.CurrentMatter = Nothing
                txtMatterCode.Visibility = Visibility.Visible

            End If
            Dim sClientCode As String = ""
            If txtClientCode IsNot Nothing AndAlso txtClientCode.Text IsNot Nothing Then sClientCode = txtClientCode.Text
            If sClientCode = "" And m_oCheque IsNot Nothing AndAlso m_oCheque.ClientCode IsNot Nothing Then sClientCode = m_oCheque.ClientCode
            ' The client code and the current handler are sent as attributes of a single "search"
            ' element, and its OuterXml is passed as the @Code parameter.
            Dim oXml As New XmlDocument

            ' add the base element
            Dim xParentElement As XmlElement = oXml.CreateElement("search")

            ' add client code as attribute
            SimpleXMLAttribute(oXml, xParentElement, "clientcode", sClientCode)

            ' add handler code as attribute
            SimpleXMLAttribute(oXml, xParentElement, "handler", msCurrentHandler)

            ' add the element
            oXml.AppendChild(xParentElement)

            ' define the client code parameter for the stored proc
            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@Code", oXml.OuterXml)
            odsClientCode = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("FetechMattersbyClientCode"), oParams, True)
            If odsClientCode.Tables.Count > 0 Then
                If odsClientCode.Tables(0).Rows.Count > 0 Then
                    txtMatterCode.ItemsSource = odsClientCode.Tables(0)
                Else
                    txtMatterCode.ItemsSource = Nothing
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtMatterCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtMatterCode.EditValueChanged
        LoadCaseAssociates()
    End Sub

#Region "Third Party"

    ''' <summary>
    ''' Third party excludes the once-off and client-payment options; unticking it enables both
    ''' again.
    ''' </summary>
    Private Sub chkThirdParty_Checked(sender As Object, e As RoutedEventArgs)

        chkOnceOffPayment.IsEnabled = False
        chkClientPayment.IsEnabled = False
    End Sub

    Private Sub chkThirdParty_Unchecked(sender As Object, e As RoutedEventArgs)
        chkOnceOffPayment.IsEnabled = True
        chkClientPayment.IsEnabled = True
    End Sub

#End Region


    ''' <summary>
    ''' Checks matter, bank, payee, value, narratives, fee earner and overdraft in that order, and
    ''' copies each checked value into m_oCheque as it passes. On a failure, answer 1 focuses the
    ''' field and returns StayOnScreen, answer 2 returns ExitScreen, and any other answer moves on
    ''' to the next check.
    ''' </summary>
    Private Function Validate() As ValidationResult
        Dim oBank As BankListItem = Nothing

        ' A matter must be set in either the case selector or the client-payment matter picker.
        If String.IsNullOrEmpty(msCase.CurrentMatter) And String.IsNullOrEmpty(txtMatterCode.EditValue) Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoMatter", MatterLabel), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                msCase.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        oBank = CType(leBanks.SelectedItem, BankListItem)
        If oBank Is Nothing Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoBank"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                leBanks.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        If oBank.ValidBank = False Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedInvalidBank"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                leBanks.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        ' The bank code is written only after the bank has passed both the selection and validity
        ' checks.
        m_oCheque.Bank = leBanks.EditValue

        If lePayee.DisplayValue = "" Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoPayee"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                lePayee.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        m_oCheque.Payee = lePayee.DisplayValue
        ' The payee text is kept even without a supplier code, so a free-text payee is saved with
        ' an empty or null Supplier.
        m_oCheque.Supplier = lePayee.EditValue

        ' The matter always comes from the case selector here. For client payments,
        ' ValidateRequiredFields has already copied the picked matter code into it on the OK and
        ' Release paths.
        m_oCheque.MatterCode = msCase.CurrentMatter

        ' Zero and negative amounts are both rejected.
        If txtValue.EditValue <= 0 Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoValue"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                txtValue.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        m_oCheque.Value = txtValue.EditValue

        If leNarratives.DisplayValue = "" Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoNarrative"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                leNarratives.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If
        m_oCheque.Narrative = leNarratives.DisplayValue

        If leLedgerNarratives.DisplayValue = "" Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoNarrative"), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                leLedgerNarratives.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' An empty fee earner stops the save; the code compared is the lookup's EditValue.
        If leFeeEarner.EditValue = "" Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim iResp As Integer = ShowMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedNoFeeEarner", SharedProc.FeeEarnerLabel), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Exclamation, _
                                                   sButtons, Nothing, 1)
            If iResp = 1 Then
                leFeeEarner.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' Only client accounts are checked: the warning appears when the current balance plus this
        ' cheque is above zero. Answer 1 returns to the value, answer 3 exits, and answer 2 saves
        ' anyway. The extra string sends ID;matter;bank;amount, for example
        ' "0;ABC1/0003;B1;250.00".
        If oBank.ClientAccount = "Y" AndAlso mdClientBal + CDbl(txtValue.EditValue) > 0 Then
            Dim sButtons As New List(Of String)
            sButtons.Add(GetResourceString("ChequeValidationFailedOverdraftEnter"))
            sButtons.Add(GetResourceString("ChequeValidationFailedOverdraftOverdraw"))
            Dim iResp As Integer = ShowDesktopMessage(Window.GetWindow(Me), _
                                                   GetResourceString("ChequeValidationFailedOverdraft", Globals.ClientLabel), _
                                                   GetResourceString("ChequeValidationFailedHeader"), _
                                                   MessageDialog.IconType.Question, _
                                                   sButtons, Nothing, 1, m_oCheque.ID.ToString & ";" & msCase.CurrentMatter & ";" & leBanks.EditValue & ";" & Format(txtValue.EditValue, "N2"))
            If iResp = 1 Then
                txtValue.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf iResp = 3 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' The ledger narrative is written last, so it reaches m_oCheque only when every check,
        ' including the overdraft prompt, has passed.
        m_oCheque.LedgerNarrative = leLedgerNarratives.DisplayValue
        Return ValidationResult.ValidationPassed

    End Function

    ''' <summary>
    ''' Returns -1 when validation asks to exit, 0 when it asks to stay or the save yields no row,
    ''' and otherwise the saved ID. A Released request skips Validate and saves the values already
    ''' on the form.
    ''' </summary>
    Private Function AddOrUpdateCheque(ByVal Action As String) As Integer
        Dim sChequeID As String
        Dim sAmount As String
        Dim sDate As String
        Dim sStatus As String

        If m_oCheque.Status <> "Released" Then
            Dim eResult As ValidationResult = Validate()

            If eResult = ValidationResult.StayOnScreen Then
                Return 0
            ElseIf eResult = ValidationResult.ExitScreen Then
                Return -1
            End If
        End If


        sChequeID = CStr(ChequeID)
        sAmount = txtValue.EditValue.ToString
        ' The request date is sent as an eight-digit year-month-day string.
        sDate = Format(deRequestDate.EditValue, "yyyyMMdd")

        ' Check boxes become "Y" or "N" flags on the request. The client code and associate are
        ' filled only when their options are ticked, and are "" otherwise.
        If chkThirdParty.IsChecked = True Then m_oCheque.ThirdParty = "Y" Else m_oCheque.ThirdParty = "N"
        m_oCheque.FeeEarnerCode = leFeeEarner.EditValue
        m_oCheque.Notes = txtNotes.Text


        m_oCheque.OutlayCode = leOutlayCodes.EditValue
        m_oCheque.Payclient = IIf(chkClientPayment.IsChecked = True, "Y", "N")
        m_oCheque.EFTyorN = IIf(chkEFTYorN.IsChecked = True, "Y", "N")
        m_oCheque.OnceOffPayment = IIf(chkOnceOffPayment.IsChecked = True, "Y", "N")

        m_oCheque.ClientCode = If(chkClientPayment.IsChecked = True, txtClientCode.EditValue.ToString, "")
        m_oCheque.CaseAssCode = If(chkOnceOffPayment.IsChecked = True, lkCaseAssociate.DisplayText.ToString, "")


        sStatus = "0"

        Try
            If Not String.IsNullOrEmpty(m_oCheque.Status) Then
                If Not String.IsNullOrEmpty(m_oCheque.Status) Then
                    ' Status text maps to a numeric code: Request 0, Released 1, Approved 2,
                    ' Returned 3. Any other or empty status keeps the default "0".
                    Select Case m_oCheque.Status
                        Case "Request"
                            sStatus = "0"
                        Case "Released"
                            sStatus = "1"
                        Case "Approved"
                            sStatus = "2"
                        Case "Returned"
                            sStatus = "3"
                    End Select
                End If
            End If
        Catch
        End Try

        Dim oDS As DataSet = Nothing

        Try
            ' The arguments are positional, so their order must match the procedure's parameters.
            ' The fixed "N" is passed thirteenth, and Action, the text supplied by the calling
            ' button, is passed last.
            oDS = DBCode.FillDataSetStayConnected("SetChequeRequest_v2", _
                                                      sChequeID, _
                                                      sDate, _
                                                      m_oCheque.RequestedByCode, _
                                                      m_oCheque.Bank, _
                                                      sAmount, _
                                                      m_oCheque.Narrative, _
                                                      m_oCheque.LedgerNarrative, _
                                                      m_oCheque.Payee, _
                                                      sStatus, _
                                                      m_oCheque.Notes, _
                                                      m_oCheque.FeeEarnerCode, _
                                                      m_oCheque.ThirdParty, _
                                                      "N", _
                                                      m_oCheque.Supplier, _
                                                      m_oCheque.MatterCode, _
                                                      m_oCheque.OutlayCode, _
                                                      IIf(chkClientPayment.IsChecked = True, "Y", "N"), _
                                                      IIf(chkEFTYorN.IsChecked = True, "Y", "N"), _
                                                      IIf(chkOnceOffPayment.IsChecked = True, "Y", "N"), _
                                                      If(chkClientPayment.IsChecked = True, txtClientCode.EditValue.ToString, ""), _
                                                      If(chkOnceOffPayment.IsChecked = True, lkCaseAssociate.EditValue.ToString, ""), _
                                                      CurrentUser.msCurrentHandler, _
                                                      Action)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' A failed call is logged and leaves oDS Nothing, which returns 0 and keeps the window
        ' open, as does a result with no table or no rows.
        If oDS Is Nothing Then
            Return 0
        Else
            If oDS.Tables.Count = 0 Then
                oDS.Dispose()
                oDS = Nothing
                Return 0
            ElseIf oDS.Tables(0).Rows.Count = 0 Then
                oDS.Dispose()
                oDS = Nothing
                Return 0
            End If

            Dim iID As Integer = 0
            Try
                ' An unreadable ID is logged and leaves iID at 0, so the caller stays on screen.
                iID = CInt(oDS.Tables(0).Rows(0).Item("ID"))
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            oDS.Dispose()
            oDS = Nothing
            ' Storing the new ID means a later save from this window sends it through ChequeID
            ' instead of 0. For example, Print followed by OK sends the printed request's ID both
            ' times.
            m_oCheque.ID = iID

            Return iID
        End If

    End Function

    ''' <summary>
    ''' Client payment requires a client code, and once-off payment requires an associate. Once-off
    ''' ticked without an associate and client payment unticked gives False. Client payment with a
    ''' client code gives True even when once-off lacks an associate, because bMatter alone sets the
    ''' result.
    ''' </summary>
    Public Function ValidateRequiredFields() As Boolean
        Dim bresult As Boolean = False
        Dim bMatter As Boolean = False
        Dim bClientCode As Boolean = False
        Dim bClientPayment As Boolean = False
        Dim bOnceOffPayment As Boolean = False
        If chkClientPayment.IsChecked = True Then
            bClientPayment = True
            bMatter = ValidateSelectedMatter()

            If txtMatterCode.EditValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(txtMatterCode.EditValue.ToString) Then
                ' Copies the picked matter into the case selector, because Validate reads the
                ' matter only from msCase.CurrentMatter.
                msCase.CurrentMatter = txtMatterCode.EditValue
            End If

            If bMatter = False Then
                Return bresult
            End If
        End If
        If chkOnceOffPayment.IsChecked = True Then
            bOnceOffPayment = True
            bClientCode = ValidateCaseAssociate()
        End If
        If bMatter = True Or bOnceOffPayment = False Or bClientCode = True Then
            bresult = True
        End If
        Return bresult
    End Function
    ''' <summary>
    ''' Looks up the report by the name "Cheque Requisition". An empty lookup result uses report ID
    ''' 0. The request number goes in as the parameter string "ReqNo;&lt;id&gt;".
    ''' </summary>
    Private Sub CallChequeRequestReport(ByVal Cheq_ID As String)
        Try
            BusyOrNot.SetBusy()

            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@reportname", "Cheque Requisition")
            Dim vREPID As Object = DBCode.moKHD.ExecuteScalar(GetSQLStatement("ReportGetReportFilePath"), oParams, True)
            Dim oDP As Window = New obdanor.DynamicParameter(CInt(IIf(vREPID = Nothing, 0, Convert.ToInt64(vREPID))), Nothing, Nothing, Nothing, "ReqNo;" & Cheq_ID, "Yes", "", True)
            oDP.Owner = Window.GetWindow(Me)
            oDP.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region "Validations"

    ''' <summary>
    ''' Does nothing when the client code is already empty. Otherwise it clears everything derived
    ''' from the client: the matter list, the associate and its list, and the payee text.
    ''' </summary>
    Private Sub ClearClientCode()
        Try
            If txtClientCode.Text <> String.Empty Then
                txtClientCode.Text = String.Empty
                txtMatterCode.ItemsSource = Nothing
                lkCaseAssociate.EditValue = Nothing
                lkCaseAssociate.ItemsSource = Nothing
                lePayee.DisplayValue = String.Empty
                If lePayee.IsEnabled = False Then
                    lePayee.poPopup.IsOpen = False
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up bank details for a client ("C" with the client code) or an associate ("A" with the
    ''' associate code). It warns when any of the first four returned columns is empty. It only
    ''' warns: nothing is blocked or returned, and it does nothing while chkbankflag is False.
    ''' </summary>
    Private Sub ValidateBankDetails(ByVal Key As String)
        Dim odsBankDetails As New DataSet
        Try
            If chkbankflag = True Then
                If Key.Equals("Client") Then
                    Dim oParams(1) As System.Data.OleDb.OleDbParameter
                    oParams(0) = New System.Data.OleDb.OleDbParameter("@Value", "C")
                    oParams(1) = New System.Data.OleDb.OleDbParameter("@Code", txtClientCode.EditValue)
                    odsBankDetails = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("FetchBankDeatils"), oParams, True)

                    If odsBankDetails.Tables.Count > 0 Then
                        If odsBankDetails.Tables(0).Rows.Count > 0 Then
                            If odsBankDetails.Tables(0).Rows(0).Item(0).ToString = "" Or
                                odsBankDetails.Tables(0).Rows(0).Item(1).ToString = "" Or
                                    odsBankDetails.Tables(0).Rows(0).Item(2).ToString = "" Or
                                        odsBankDetails.Tables(0).Rows(0).Item(3).ToString = "" Then
                                Dim Actions As New List(Of String)
                                Actions.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), _
                                             "Please update the Bank details for the Client " & txtClientCode.EditValue.ToString, _
                                             GetResourceString("Bankdetails"), _
                                              MessageDialog.IconType.Warning, _
                                             Actions, Nothing, 1)
                            End If
                        End If
                    End If
                ElseIf Key.Equals("Associate") Then
                    Dim oParams(1) As System.Data.OleDb.OleDbParameter
                    oParams(0) = New System.Data.OleDb.OleDbParameter("@Value", "A")
                    oParams(1) = New System.Data.OleDb.OleDbParameter("@Code", lkCaseAssociate.EditValue)
                    odsBankDetails = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("FetchBankDeatils"), oParams, True)
                    If odsBankDetails.Tables.Count > 0 Then
                        If odsBankDetails.Tables(0).Rows.Count > 0 Then
                            If odsBankDetails.Tables(0).Rows(0).Item(0).ToString = "" Or
                                odsBankDetails.Tables(0).Rows(0).Item(1).ToString = "" Or
                                    odsBankDetails.Tables(0).Rows(0).Item(2).ToString = "" Or
                                        odsBankDetails.Tables(0).Rows(0).Item(3).ToString = "" Then
                                Dim Actions As New List(Of String)
                                Actions.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), _
                                             "Please update Bank details for the Associate " & lkCaseAssociate.EditValue.ToString, _
                                             GetResourceString("Bankdetails"), _
                                              MessageDialog.IconType.Warning, _
                                             Actions, Nothing, 1)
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
    ''' Checks only that a client code is present when client payment is ticked, writing the message
    ''' to lblError. It returns True in every other case, including after a logged exception.
    ''' </summary>
    Private Function ValidateSelectedMatter() As Boolean
        Try
            If chkClientPayment.IsChecked = True Then
                If txtClientCode.EditValue Is Nothing OrElse txtClientCode.EditValue.Equals(String.Empty) Then
                    lblError.Content = "Please Select Client Code"
                    Return False
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when once-off is ticked and an associate is chosen, so an unticked box
    ''' also gives False. ValidateRequiredFields calls it only when the box is ticked.
    ''' </summary>
    Private Function ValidateCaseAssociate() As Boolean
        Try
            If chkOnceOffPayment.IsChecked = True Then
                If lkCaseAssociate.EditValue Is Nothing Then
                    lblError.Content = "Please Select " & Globals.CaseLabel & " Associate"
                    Return False
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The matter comes from msCase while it is visible, and from txtMatterCode when client payment
    ''' has hidden it. Any error is logged and leaves the associate list as it was.
    ''' </summary>
    Private Sub LoadCaseAssociates()
        Dim odsMatterBasedCaseAssociates As DataSet
        Dim sMatterCode As String = String.Empty
        Try
            If msCase.Visibility = Visibility.Visible Then
                If Not oMainWindow.moCurrentMatter Is Nothing Then
                    If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                        SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    Else
                        If oMainWindow.moCurrentMatter.MatterCode <> txtMatterCode.Text Then
                            SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                        End If
                    End If
                End If

                ' The request's matter and client follow whichever picker is in use, so the save
                ' sends the codes behind the listed associates.
                m_oCheque.MatterCode = msCase.CurrentMatter
                m_oCheque.ClientCode = msCase.ContactCode
            Else
                If Not oMainWindow.moCurrentMatter Is Nothing Then
                    If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
                        SetCurrentMatterAndFormFields(txtMatterCode.EditValue)
                    Else
                        If oMainWindow.moCurrentMatter.MatterCode <> txtMatterCode.EditValue Then
                            SetCurrentMatterAndFormFields(txtMatterCode.EditValue)
                        End If
                    End If
                End If
                m_oCheque.MatterCode = txtMatterCode.EditValue
                m_oCheque.ClientCode = txtClientCode.EditValue
            End If
            ' Client payment sets the case selector's matter to Nothing, so the matter picker
            ' supplies the code in that mode.
            If msCase.CurrentMatter Is Nothing Then
                sMatterCode = txtMatterCode.EditValue
            Else
                sMatterCode = msCase.CurrentMatter
            End If
            ' Loads the associates for the chosen matter, passing "N" as the second argument.
            odsMatterBasedCaseAssociates = DBCode.FillDataSetWithoutTransactionStayConnected("CaseAssociateLoadMainGrid", sMatterCode, "N")

            If odsMatterBasedCaseAssociates.Tables IsNot Nothing AndAlso
            odsMatterBasedCaseAssociates.Tables.Count > 0 Then
                ' After a load, the matter description and fee earner are reset from the main
                ' window's current matter, replacing any fee earner chosen earlier.
                lkCaseAssociate.ItemsSource = odsMatterBasedCaseAssociates.Tables(0)
                tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription
                leFeeEarner.EditValue = oMainWindow.moCurrentMatter.FeeEarner
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Ticking EFT re-enables bank-detail warnings and shows once-off payment. Client payment is
    ''' offered unless the selected bank is a non-client account; with no bank or no readable
    ''' selection, it is offered.
    ''' </summary>
    Private Sub chkEFTYorN_Checked(sender As Object, e As RoutedEventArgs) Handles chkEFTYorN.Checked
        Dim oBank As BankListItem = Nothing
        chkbankflag = True
        If leBanks.EditValue <> "" Then
            oBank = CType(leBanks.SelectedItem, BankListItem)
            If oBank IsNot Nothing Then
                If oBank.ClientAccount = "Y" Then

                    chkClientPayment.Visibility = Visibility.Visible
                    chkClientPaymentViewbox.Visibility = Visibility.Visible
                Else

                    chkClientPayment.Visibility = Visibility.Collapsed
                    chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                    grdSelectClientPayment.Visibility = Visibility.Collapsed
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
        chkOnceOffPayment.Visibility = Visibility.Visible
        chkOnceOffPaymentViewbox.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Unticking EFT hides and unticks both client payment and once-off payment, and hides their
    ''' pickers, since both are offered only with EFT.
    ''' </summary>
    Private Sub chkEFTYorN_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkEFTYorN.Unchecked
        chkClientPayment.Visibility = Visibility.Collapsed
        chkClientPayment.IsChecked = False
        chkClientPaymentViewbox.Visibility = Visibility.Collapsed
        grdSelectClientPayment.Visibility = Visibility.Collapsed
        chkOnceOffPayment.Visibility = Visibility.Collapsed
        chkOnceOffPaymentViewbox.Visibility = Visibility.Collapsed
        lkCaseAssociate.Visibility = Visibility.Collapsed
        chkOnceOffPayment.IsChecked = False
    End Sub

    ''' <summary>
    ''' The EFT option is shown only when the first column of FetchEFTDetails's first row is "Y" and
    ''' IsSAM4 is False. With no rows, nothing changes except chkbankflag, which is set True. The
    ''' client-payment rules then match chkEFTYorN_Checked when EFT is ticked, and everything is
    ''' hidden when it is not.
    ''' </summary>
    Public Sub SetEFTDetailsVisivibility()
        Dim oDB As New DataTable
        Dim oBank As BankListItem = Nothing
        oDB = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchEFTDetails"))
        chkbankflag = True
        If oDB.Rows.Count > 0 Then
            If oDB.Rows(0).Item(0) = "Y" And Not IsSAM4 Then

                chkEFTYorN.Visibility = Visibility.Visible
                chkEFTViewbox.Visibility = Visibility.Visible
                If chkEFTYorN.IsChecked = True Then
                    If leBanks.EditValue <> "" Then
                        oBank = CType(leBanks.SelectedItem, BankListItem)
                        If oBank IsNot Nothing Then

                            If oBank.ClientAccount = "Y" Then

                                chkClientPayment.Visibility = Visibility.Visible
                                chkClientPaymentViewbox.Visibility = Visibility.Visible
                            Else
                                chkClientPayment.Visibility = Visibility.Collapsed
                                chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                                grdSelectClientPayment.Visibility = Visibility.Collapsed
                                chkClientPayment.IsChecked = False
                            End If
                        Else
                            chkClientPayment.Visibility = Visibility.Visible
                            chkClientPaymentViewbox.Visibility = Visibility.Visible
                        End If
                    End If
                Else
                    chkClientPayment.Visibility = Visibility.Collapsed
                    chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                    grdSelectClientPayment.Visibility = Visibility.Collapsed
                    chkOnceOffPayment.Visibility = Visibility.Collapsed
                    chkClientPayment.IsChecked = False
                    chkOnceOffPaymentViewbox.Visibility = Visibility.Collapsed
                    lkCaseAssociate.Visibility = Visibility.Collapsed
                    chkOnceOffPayment.IsChecked = False
                End If
            Else
                chkClientPayment.Visibility = Visibility.Collapsed
                chkClientPaymentViewbox.Visibility = Visibility.Collapsed
                grdSelectClientPayment.Visibility = Visibility.Collapsed
                chkClientPayment.IsChecked = False
                chkEFTYorN.Visibility = Visibility.Collapsed
                chkEFTViewbox.Visibility = Visibility.Collapsed

                chkOnceOffPayment.Visibility = Visibility.Collapsed
                chkOnceOffPaymentViewbox.Visibility = Visibility.Collapsed
                lkCaseAssociate.Visibility = Visibility.Collapsed
                chkOnceOffPayment.IsChecked = False

            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The prefix and suffix toggles exclude each other. Ticking either opens the narrative list so
    ''' an entry can be picked and combined by leNarratives_EditValueChanged.
    ''' </summary>
    Private Sub btnNarrSuffix_Checked(sender As Object, e As RoutedEventArgs) Handles btnNarrSuffix.Checked
        btnNarrPrefix.IsChecked = False
        leNarratives.DropDown()
    End Sub

    Private Sub btnNarrPrefix_Checked(sender As Object, e As RoutedEventArgs) Handles btnNarrPrefix.Checked
        btnNarrSuffix.IsChecked = False
        leNarratives.DropDown()
    End Sub

End Class
