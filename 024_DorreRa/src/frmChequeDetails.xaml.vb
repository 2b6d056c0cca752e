' Runs a WPF dialog, built with DevExpress editors, for creating or editing a cheque request.
' Either constructor builds or receives the ChequeListItem kept in m_oCheque. It then sets the
' release-notification default, brings the main window's current matter into line with the
' cheque's matter, and applies database column lengths to the text editors. AfterLoad, the IDialog
' hook, needs m_oCheque already set and fills the controls from it. It hides fields by account
' type, locks approved or released requests, loads each lookup list before its value, and reads
' matter balances into the m_... fields. It then shows the client current balance with the cheque
' value added.
Option Explicit On

Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors
Imports KHCommonControls.SharedProc


Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window
    Implements IDialog

#Region "Interface Implementations"

    ''' <summary>
    ''' Order matters here: each lookup's ItemsSource is set before its EditValue so the stored code
    ''' can resolve against the list, and the txtValue change handler is attached only after every
    ''' field is filled.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        ' "C" marks a client-account cheque, which hides the outlay code and outlay balance. Any
        ' other type code instead hides the client current balance and the adjusted client
        ' balance.
        If m_oCheque.ClientOrOfficeAccount = "C" Then
            tbOutlayCode.Visibility = Windows.Visibility.Collapsed
            leOutlayCodes.Visibility = Windows.Visibility.Collapsed
            tbOutlayBalance.Visibility = Windows.Visibility.Collapsed
            txtOutlayAccount.Visibility = Windows.Visibility.Collapsed
        Else
            tbClientCurAccount.Visibility = Windows.Visibility.Collapsed
            txtClientCurAccount.Visibility = Windows.Visibility.Collapsed

            tbClientCurAdjusted.Visibility = Windows.Visibility.Collapsed
            txtClientCurAdjusted.Visibility = Windows.Visibility.Collapsed
        End If


        ' An approved or released request is view-only: editors go read-only, the edit grid stops
        ' taking clicks, OK is disabled and the release controls are hidden.
        If m_oCheque.Status = "Approved" Or m_oCheque.Status = "Released" Then
            txtValue.IsReadOnly = True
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
            gReleaseControls.Visibility = Windows.Visibility.Collapsed
        End If

        ' Returning is offered only for a released request, so an approved but unreleased one is
        ' locked and also has no return button.
        If m_oCheque.Status = "Released" Then
            btnReturn.IsEnabled = True
            btnReturn.Visibility = Windows.Visibility.Visible
        Else
            btnReturn.IsEnabled = False
            btnReturn.Visibility = Windows.Visibility.Collapsed
        End If

        Dim oBank As BankListItemSAM4 = Nothing

        ' The bank is looked up only when a code is stored. With no code, or with no bank found,
        ' the bank fields and the client-payment controls keep their XAML state.
        If Not String.IsNullOrEmpty(m_oCheque.Bank) Then
            oBank = BankListItemSAM4.GetBank(m_oCheque.Bank)
        End If


        If Not oBank Is Nothing Then
            leBanks.Text = oBank.Code
            leBanksDescription.Text = oBank.Description
            ' A bank whose ClientAccount is "Y" offers the client-payment option. Any other bank
            ' hides the option, hides its selection grid and unticks it, so a client payment can't
            ' remain selected against an outlay bank.
            If oBank.ClientAccount = "Y" Then
                tbClientOrDeposit.Text = ResCode.GetResourceString("BankAccountClient", Globals.ClientLabel)
                chkClientPayment.Visibility = Windows.Visibility.Visible
                chkClientPaymentViewbox.Visibility = Windows.Visibility.Visible
            Else
                tbClientOrDeposit.Text = ResCode.GetResourceString("BankAccountOutlay")
                chkClientPayment.Visibility = Windows.Visibility.Collapsed
                chkClientPaymentViewbox.Visibility = Windows.Visibility.Collapsed
                grdSelectClientPayment.Visibility = Windows.Visibility.Collapsed
                chkClientPayment.IsChecked = False
            End If
        End If
        lePayee.ItemsSource = SupplierListItem.ListSuppliersForChequeRequest(False, False)


        SetPayeePopup(False, False)


        leNarratives.ItemsSource = NarrativeListItem.ListNarratives()
        ' Both narrative editors are bound to the same list object, so each can match against the
        ' same codes.
        leLedgerNarratives.ItemsSource = leNarratives.ItemsSource

        Dim oItem As NarrativeListItem
        Dim sNarrative As String = m_oCheque.Narrative
        Dim sLedgerNarrative As String = m_oCheque.LedgerNarrative

        lePayee.Loading = True  'set this to avoid Payee combobox to trigger a search via the UniqueNumber field

        ' A stored supplier code is selected through EditValue. Without one, a free-typed payee
        ' name is put in as display text only.
        If Not String.IsNullOrEmpty(m_oCheque.Supplier) Then
            lePayee.EditValue = m_oCheque.Supplier
        Else
            If Not String.IsNullOrEmpty(m_oCheque.Payee) Then
                lePayee.DisplayValue = m_oCheque.Payee
            End If
        End If

        lePayee.Loading = False 'reset this here to enable search

        leOutlayCodes.ItemsSource = OutlayCodeListItem.ListOutlayCodes()
        ' The stored outlay code is trimmed before it is matched against the codes in the list.
        leOutlayCodes.EditValue = m_oCheque.OutlayCode.Trim

        ' The list also includes the stored fee earner (or the current matter's fee earner when none
        ' is stored), so a stored fee earner who is no longer active can still be displayed.
        leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlersAndCurrentHandler(True, If(String.IsNullOrEmpty(m_oCheque.FeeEarnerCode), Globals.oMainWindow.moCurrentMatter.FeeEarner, m_oCheque.FeeEarnerCode))
        ' When FeeEarnerCode is empty, the list is built around the current matter's fee earner,
        ' but EditValue is still set to the empty code. The check below then fills it for requests
        ' that have a matter.
        leFeeEarner.EditValue = m_oCheque.FeeEarnerCode


        SetFeeEarnerPopup(False)
        ' Example: a request for a matter with no stored fee earner ends up showing the matter's
        ' own fee earner. A request with no matter keeps an empty fee earner.
        If Not String.IsNullOrEmpty(m_oCheque.MatterCode) And String.IsNullOrEmpty(leFeeEarner.EditValue) Then
            leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
        End If

        ' Stored narratives are plain text, so the list is scanned for an entry with that text and
        ' its code is selected. If several entries match, the last one wins.
        For Each oItem In leNarratives.ItemsSource
            If oItem.Narrative = sNarrative Then
                leNarratives.EditValue = oItem.Code
            End If

        Next
        ' No match leaves EditValue empty (Nothing compares equal to "" in VB). The stored text is
        ' then shown as display text, with Loading set so that writing it starts no lookup search.
        If leNarratives.EditValue = "" Then
            leNarratives.Loading = True
            leNarratives.DisplayValue = sNarrative
            leNarratives.Loading = False
        End If

        For Each oItem In leLedgerNarratives.ItemsSource
            If oItem.Narrative = sLedgerNarrative Then
                leLedgerNarratives.EditValue = oItem.Code
            End If

        Next
        ' The ledger narrative falls back the same way when its text matches no list entry.
        If leLedgerNarratives.EditValue = "" Then
            leLedgerNarratives.Loading = True
            leLedgerNarratives.DisplayValue = sLedgerNarrative
            leLedgerNarratives.Loading = False
        End If

        txtNotes.Text = m_oCheque.Notes

        txtValue.EditValue = m_oCheque.Value
        txtRequestedBy.Text = m_oCheque.RequestedBy
        deRequestDate.EditValue = m_oCheque.RequestDate

        If m_oCheque.ThirdParty = "Y" Then
            chkThirdParty.IsChecked = True
        Else
            chkThirdParty.IsChecked = False
        End If
        txtNotes.Text = m_oCheque.Notes

        msCase.Contact = Nothing

        ' Matter and balance details load only when the request has a matter and the main window's
        ' current matter is open. The constructors make that current matter match the cheque's
        ' matter.
        If Not String.IsNullOrEmpty(m_oCheque.MatterCode) Then

            If Globals.oMainWindow.moCurrentMatter.Closed = False Then
                msCase.CurrentMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
                msCase.ContactCode = Globals.oMainWindow.moCurrentMatter.ClientCode
                tbClientName.Text = Globals.oMainWindow.moCurrentMatter.ClientName
                tbMatterDescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription
            End If

            If Globals.oMainWindow.moCurrentMatter.Closed = False Then
                Dim oMatterBalances As DataTable = Nothing

                ' A failed balance query (Nothing from the call) is reported to the user. The balance
                ' fields and text boxes keep whatever they held before.
                Try
                    ' GetMatterBalances is expected to return its figures in the first row of the
                    ' first table. If the call throws, the error recorded in DBCode.msLastError is
                    ' shown and the balance fields keep their earlier values.
                    oMatterBalances = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterBalances", m_oCheque.MatterCode).Tables(0)
                Catch ex As Exception
                    Dim lButtons As New List(Of String)
                    lButtons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Me, DBCode.msLastError, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)
                End Try


                If Not oMatterBalances Is Nothing Then
                    If oMatterBalances.Rows.Count > 0 Then
                        Dim oMatterBalanceRow As DataRow = oMatterBalances.Rows(0)

                        ' A null balance is shown as "0.00". A negative one loses its minus sign
                        ' and goes in brackets, e.g. -1234.5 formats as "-1,234.50" with a
                        ' comma-grouping culture and is shown as "(1,234.50)".
                        If IsDBNull(oMatterBalanceRow("OutlayBal")) Then
                            txtOutlayAccount.Text = Format(0, "N2")
                            mdOutlayBal = 0
                        Else
                            txtOutlayAccount.Text = Format(oMatterBalanceRow("OutlayBal"), "N2")
                            mdOutlayBal = CDbl(oMatterBalanceRow("OutlayBal"))
                            If oMatterBalanceRow("OutlayBal") < 0 Then
                                txtOutlayAccount.Text = "(" & txtOutlayAccount.Text.Replace("-", "") & ")"
                            End If
                        End If


                        If IsDBNull(oMatterBalanceRow("ClientCurBal")) Then
                            txtClientCurAccount.Text = Format(0, "N2")
                            mdClientCurBal = 0
                        Else
                            txtClientCurAccount.Text = Format(oMatterBalanceRow("ClientCurBal"), "N2")
                            mdClientCurBal = CDbl(oMatterBalanceRow("ClientCurBal"))
                            If mdClientCurBal < 0 Then
                                txtClientCurAccount.Text = "(" & txtClientCurAccount.Text.Replace("-", "") & ")"
                            End If
                        End If

                        ' The deposit, unposted and outstanding-cheque figures are only stored in
                        ' fields here. This method puts none of them on screen.
                        If IsDBNull(oMatterBalanceRow("ClientDepBal")) Then
                            mdClientDepBal = 0
                        Else
                            mdClientDepBal = CDbl(oMatterBalanceRow("ClientDepBal"))
                        End If

                        If IsDBNull(oMatterBalanceRow("UnpostedClientCurrent")) Then
                            mdUnpostedClientCurBal = 0
                        Else
                            mdUnpostedClientCurBal = CDbl(oMatterBalanceRow("UnpostedClientCurrent"))
                        End If

                        If IsDBNull(oMatterBalanceRow("UnpostedClientDeposit")) Then
                            mdUnpostedClientDepBal = 0
                        Else
                            mdUnpostedClientDepBal = CDbl(oMatterBalanceRow("UnpostedClientDeposit"))
                        End If

                        If IsDBNull(oMatterBalanceRow("UnpostedOutlayBal")) Then
                            mdUnpostedOutlayBal = 0
                        Else
                            mdUnpostedOutlayBal = CDbl(oMatterBalanceRow("UnpostedOutlayBal"))
                        End If

                        If IsDBNull(oMatterBalanceRow("OutstandingOfficeCheques")) Then
                            mdOutstandingOfficeCheques = 0
                        Else
                            mdOutstandingOfficeCheques = CDbl(oMatterBalanceRow("OutstandingOfficeCheques"))
                        End If

                        If IsDBNull(oMatterBalanceRow("OutstandingClientCheques")) Then
                            mdOutstandingClientCheques = 0
                        Else
                            mdOutstandingClientCheques = CDbl(oMatterBalanceRow("OutstandingClientCheques"))
                        End If
                    End If

                    oMatterBalances.Dispose()
                    oMatterBalances = Nothing
                End If
            End If
        End If

        Dim dAccBal As Double = mdClientCurBal
        ' The adjusted figure is the client current balance plus the cheque value, e.g. a balance
        ' of -100 with a value of 40 gives -60, shown as "(60.00)" in red. When no balances were
        ' read, the fields stay at whatever they held, normally 0.
        Dim dResult As Double = mdClientCurBal + m_oCheque.Value
        Dim sResult As String = Format(dResult, "N2")
        If dResult < 0 Then
            sResult = "(" & sResult.Replace("-", "") & ")"
            txtClientCurAdjusted.Foreground = Brushes.Red
        Else
            txtClientCurAdjusted.Foreground = Brushes.Black
        End If

        txtClientCurAdjusted.Text = sResult

        ' Attached only here, so setting txtValue from the stored value above does not raise the
        ' change handler during loading.
        AddHandler txtValue.EditValueChanged, AddressOf txtValue_EditValueChanged


        Call SetEFTDetailsVisibility()

        ' ID 0 marks a request that has not been saved yet, which both constructors set for new
        ' requests. It has no request number to show.
        If m_oCheque.ID = 0 Then
            lblReqNo.Text = "(new)"
        Else
            lblReqNo.Text = m_oCheque.RequestNo.ToString
        End If

        ' The requisition log appears only when the PFChequeProcess system setting is on. It is
        ' fetched only for saved requests, because a new one has no ID to look up, and a failed
        ' fetch leaves the grid without items.
        If CommonMethods.GetSystemSettingsBool("PFChequeProcess", False) Then

            tbLog.Visibility = Windows.Visibility.Visible

            If m_oCheque.ID <> 0 Then
                Try
                    dxgLog.ItemsSource = DBCode.FillDataSetWithoutTransactionStayConnected("FetchChequeRequisitionLog", m_oCheque.ID).Tables(0)
                Catch ex As Exception

                End Try
            End If

        End If


    End Sub

    ''' <summary>
    ''' Builds a new request owned by the current user, who is both requester and fee earner, dated
    ''' today. sTypeCode becomes the account type that AfterLoad tests against "C".
    ''' </summary>
    Public Sub New(ByVal bUseCurrentMatterOnNewCheque As Boolean, ByVal sTypeCode As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msChequeApprover = KHCommonControls.SharedProc.GetConfigurationSetting("ChequeApprover")

        ' With no ChequeApprover configured, the release-notification option is hidden and
        ' unticked. Otherwise it starts ticked only when NotifyReleasedChq is "Y".
        If String.IsNullOrEmpty(msChequeApprover) Then
            chkNotifyRelease.Visibility = Windows.Visibility.Collapsed
            chkNotifyRelease.IsChecked = False
        Else
            If KHCommonControls.SharedProc.GetConfigurationSetting("NotifyReleasedChq") = "Y" Then
                chkNotifyRelease.IsChecked = True
            Else
                chkNotifyRelease.IsChecked = False
            End If
        End If


        Dim oCheque As ChequeListItem
        oCheque = Nothing

        If oCheque Is Nothing Then
            oCheque = New ChequeListItem
            oCheque.RequestedByCode = CurrentUser.msCurrentHandler
            oCheque.RequestedBy = CurrentUser.msCurrentHandlerName
            oCheque.FeeEarnerCode = CurrentUser.msCurrentHandler
            oCheque.FeeEarner = CurrentUser.msCurrentHandlerName
            oCheque.ID = 0
            oCheque.RequestNo = 0
            oCheque.RequestDate = Date.Today

            Dim oBankAccountDetailsDS As DataSet = Nothing


            ' The default bank account is looked up by type code, together with the current
            ' matter's code when the request uses the current matter, or an empty matter code
            ' otherwise. A lookup that throws leaves Bank unset, and AfterLoad then skips the bank
            ' display.
            If bUseCurrentMatterOnNewCheque Then
                oCheque.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode

                Try
                    oBankAccountDetailsDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDefaultBankAccountSAM4", Globals.oMainWindow.moCurrentMatter.MatterCode, sTypeCode)
                Catch

                End Try
            Else
                Try
                    oBankAccountDetailsDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDefaultBankAccountSAM4", String.Empty, sTypeCode)
                Catch

                End Try
            End If

            If Not oBankAccountDetailsDS Is Nothing Then

                ' Only the first row's DefaultBankAccount is used, trimmed. An empty result leaves
                ' Bank unset.
                If Not oBankAccountDetailsDS.Tables Is Nothing AndAlso oBankAccountDetailsDS.Tables.Count > 0 Then
                    If Not oBankAccountDetailsDS.Tables(0).Rows Is Nothing AndAlso oBankAccountDetailsDS.Tables(0).Rows.Count > 0 Then
                        oCheque.Bank = oBankAccountDetailsDS.Tables(0).Rows(0).Item("DefaultBankAccount").ToString.Trim
                    End If
                End If

                Try
                    oBankAccountDetailsDS.Dispose()
                Catch

                End Try
                oBankAccountDetailsDS = Nothing

            End If

            oCheque.ClientOrOfficeAccount = sTypeCode
            ' Text fields start as empty strings rather than Nothing, because AfterLoad calls
            ' OutlayCode.Trim and compares these values directly.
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

        ' AfterLoad reads the client, matter and balances from the main window's current matter,
        ' so that matter is switched to the cheque's matter when it is empty or different.
        If bUseCurrentMatterOnNewCheque AndAlso (Not Globals.oMainWindow.moCurrentMatter Is Nothing) Then
            If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                Globals.SetCurrentMatterAndFormFields(oCheque.MatterCode)
            Else
                If Not Globals.oMainWindow.moCurrentMatter.MatterCode = oCheque.MatterCode Then
                    Globals.SetCurrentMatterAndFormFields(oCheque.MatterCode)
                End If
            End If
        End If

        Dim oColumnsDataTable As DataTable = Nothing

        Try
            ' ChequeColumns gives one row per column name with its maxlength. Both "notes" and
            ' "returnreason" set txtNotes, so whichever of those rows comes last decides its
            ' limit. A null maxlength keeps the editor's existing limit.
            oColumnsDataTable = DBCode.FillDataSetWithoutTransactionStayConnected("ChequeColumns").Tables(0)
        Catch

        End Try

        If Not oColumnsDataTable Is Nothing Then
            If oColumnsDataTable.Rows.Count > 0 Then
                For Each oRow As DataRow In oColumnsDataTable.Rows
                    Dim sColumnName As String = oRow("ColumnName").ToString

                    ' "notes", "payee", "returnreason" 
                    Select Case sColumnName
                        Case "notes", "returnreason"
                            If Not IsDBNull(oRow("maxlength")) Then
                                txtNotes.MaxLength = CInt(oRow("maxlength"))
                            End If
                        Case "payee"
                            If Not IsDBNull(oRow("maxlength")) Then
                                lePayee.MaxLength = CInt(oRow("maxlength"))
                            End If
                        Case "narrative"
                            If Not IsDBNull(oRow("maxlength")) Then
                                ' One narrative column length limits both the narrative and the
                                ' ledger narrative editors.
                                leNarratives.MaxLength = CInt(oRow("maxlength"))
                                leLedgerNarratives.MaxLength = CInt(oRow("maxlength"))
                            End If
                    End Select

                Next
            End If
            oColumnsDataTable.Dispose()
            oColumnsDataTable = Nothing

        End If

        mtxtPayee = lePayee.oText
        mtxtNarr = leNarratives.oText
        mtxtLedgerNarr = leLedgerNarratives.oText

        ' The release caption follows the handler type: "P" releases to accounts, "L" or "F" to
        ' the matter partner label, and any other type to the matter fee-earner label.
        If CommonMethods.GetSystemSettingsBool("PFChequeProcess", False) Then
            If CurrentUser.msCurrentHandlerType = "P" Then 'partner
                btnRelease.Content = "Release to Accounts"
            ElseIf CurrentUser.msCurrentHandlerType = "L" Or CurrentUser.msCurrentHandlerType = "F" Then
                btnRelease.Content = "Release to " & Globals.MatterLabel & " " & Globals.PartnerLabel
            Else
                btnRelease.Content = "Release to " & Globals.MatterLabel & " " & FeeEarnerLabel
            End If

        End If


    End Sub

    ''' <summary>
    ''' Opens an existing request, or a blank client-account request for the current matter when
    ''' oCheque is Nothing.
    ''' </summary>
    Public Sub New(ByVal oCheque As ChequeListItem)

        If Not oCheque Is Nothing Then
            ' The dialog works on the result of Clone, not on the caller's object. If Clone
            ' returns anything other than a ChequeListItem, TryCast yields Nothing and a blank
            ' request is built below.
            oCheque = TryCast(oCheque.Clone, ChequeListItem)
        End If
        ' This call is required by the designer.
        InitializeComponent()
        msChequeApprover = KHCommonControls.SharedProc.GetConfigurationSetting("ChequeApprover")

        If String.IsNullOrEmpty(msChequeApprover) Then
            chkNotifyRelease.Visibility = Windows.Visibility.Collapsed
            chkNotifyRelease.IsChecked = False
        Else
            If KHCommonControls.SharedProc.GetConfigurationSetting("NotifyReleasedChq") = "Y" Then
                chkNotifyRelease.IsChecked = True
            Else
                chkNotifyRelease.IsChecked = False
            End If
        End If

        ' Unlike the other constructor, FeeEarnerCode is left unset here. AfterLoad then builds
        ' the fee-earner list around the current matter's fee earner and, because a matter is set,
        ' selects that fee earner.
        If oCheque Is Nothing Then
            oCheque = New ChequeListItem
            oCheque.RequestedByCode = CurrentUser.msCurrentHandler
            oCheque.RequestedBy = CurrentUser.msCurrentHandlerName
            oCheque.ID = 0
            oCheque.RequestNo = 0
            oCheque.RequestDate = Date.Today
            oCheque.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            oCheque.ClientOrOfficeAccount = "C"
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
        ' The current matter is switched only when it differs from the cheque's matter, for the
        ' same reason as in the other constructor: AfterLoad reads matter details from it.
        If Not m_oCheque.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode Then


            If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
                If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                    Globals.SetCurrentMatterAndFormFields(oCheque.MatterCode)
                Else
                    If Not Globals.oMainWindow.moCurrentMatter.MatterCode = oCheque.MatterCode Then
                        Globals.SetCurrentMatterAndFormFields(oCheque.MatterCode)
                    End If
                End If
            End If
        End If
        Dim oColumnsDataTable As DataTable = Nothing

        Try
            oColumnsDataTable = DBCode.FillDataSetWithoutTransactionStayConnected("ChequeColumns").Tables(0)
        Catch

        End Try

        If Not oColumnsDataTable Is Nothing Then
            If oColumnsDataTable.Rows.Count > 0 Then
                For Each oRow As DataRow In oColumnsDataTable.Rows
                    Dim sColumnName As String = oRow("ColumnName").ToString

                    ' "notes", "payee", "returnreason" 
                    Select Case sColumnName
                        Case "notes", "returnreason"
                            If Not IsDBNull(oRow("maxlength")) Then
                                txtNotes.MaxLength = CInt(oRow("maxlength"))
                            End If
                        Case "payee"
                            If Not IsDBNull(oRow("maxlength")) Then
                                lePayee.MaxLength = CInt(oRow("maxlength"))
                            End If
                        Case "narrative"
                            If Not IsDBNull(oRow("maxlength")) Then
                                leNarratives.MaxLength = CInt(oRow("maxlength"))
                                leLedgerNarratives.MaxLength = CInt(oRow("maxlength"))
                            End If
                    End Select

                Next
            End If
            oColumnsDataTable.Dispose()
            oColumnsDataTable = Nothing

        End If

        mtxtPayee = lePayee.oText
        mtxtNarr = leNarratives.oText
        mtxtLedgerNarr = leLedgerNarratives.oText
        msCase.CurrentMatter = oCheque.MatterCode
        msCase.ContactCode = oCheque.ClientCode
        ' Stored flags are "Y"/other strings, and only "Y" ticks a checkbox.
        chkEFTYorN.IsChecked = IIf(m_oCheque.EFTyorN = "Y", True, False)

        ' chkbankflag is set to false to stop Bank_Nextchange method from firing.
        chkbankflag = False
        ' Checking if the cheque request is a client payment. Similar functionality is checked when the user clicks on the client payment Checkbox
        chkClientPayment.IsChecked = IIf(m_oCheque.Payclient = "Y", True, False)
        chkOnceOffPayment.IsChecked = IIf(m_oCheque.OnceOffPayment = "Y", True, False)
        ' A client payment is identified by client and matter codes instead of the case selector.
        ' The selector is hidden and cleared, the codes are shown in their own fields, and the
        ' payee is disabled.
        If chkClientPayment.IsChecked = True Then
            grdSelectClientPayment.Visibility = Windows.Visibility.Visible
            chkbankflag = False
            txtClientCode.EditValue = m_oCheque.ClientCode
            msCase.Visibility = Windows.Visibility.Hidden
            msCase.CurrentMatter = Nothing
            txtMatterCode.Visibility = Windows.Visibility.Visible
            txtMatterCode.EditValue = m_oCheque.MatterCode
            lePayee.IsEnabled = False
        Else
            grdSelectClientPayment.Visibility = Windows.Visibility.Collapsed
        End If

        ' Same as above, if Once Off Payment edit field is checked Case Associate edit control should load
        If chkOnceOffPayment.IsChecked = True Then

            chkbankflag = False

            lkCaseAssociate.Visibility = Windows.Visibility.Visible
            ' The stored case associate is selected only if the lookup already has a list.
            ' Otherwise the code is not applied here.
            If lkCaseAssociate.ItemsSource IsNot Nothing Then
                lkCaseAssociate.EditValue = m_oCheque.CaseAssCode
            End If

            ' A once-off payment is made to the case associate, so free payee entry is disabled as
            ' it is for client payments.
            lePayee.IsEnabled = False

        Else
            lkCaseAssociate.Visibility = Windows.Visibility.Collapsed
        End If

        If CommonMethods.GetSystemSettingsBool("PFChequeProcess", False) Then
            If CurrentUser.msCurrentHandlerType = "P" Then 'partner
                btnRelease.Content = "Release to Accounts"
            ElseIf CurrentUser.msCurrentHandlerType = "L" Or CurrentUser.msCurrentHandlerType = "F" Then
                btnRelease.Content = "Release to " & Globals.MatterLabel & " " & Globals.PartnerLabel
            Else
                btnRelease.Content = "Release to " & Globals.MatterLabel & " " & FeeEarnerLabel
            End If

        End If

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


    ''' <summary>
    ''' Closing goes through the IDialog timer cleanup with bClearPreview set to True.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

#End Region

End Class
