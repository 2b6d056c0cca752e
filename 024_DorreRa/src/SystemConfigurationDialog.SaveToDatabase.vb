' Saves the system configuration dialog's settings to the database in one pass. The dialog's radio
' groups, check boxes, text boxes and lookup editors are turned into stored values: single-letter
' codes, "Y"/"N" or "True"/"False" flags, and empty strings for empty lookups. The main settings
' go out in one parameterised update, a second group goes out as XML options, and then in-memory
' globals and DBOControlData defaults are refreshed. These steps run in that order inside one Try,
' so a failure skips every later step. When mbCreateMissingChequeActions is set, the missing
' cheque actions are created afterwards whether or not the Try succeeded.
Imports System.Data
Imports EvlavelData
Imports DevExpress.Xpf.Editors
Imports System.Data.OleDb
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports KHCommonControls.SharedProc

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Reads the current state of the dialog's controls and saves it. It writes the main update,
    ''' then the document naming SAM value, then the XML options, and then copies selected values
    ''' into Globals and DBOControlData.
    ''' </summary>
    Private Sub UpdateConfigurationSettingsInDB()
        Dim oDS As New DataSet
        Try
            ' Both codes start empty, so if neither radio button in a group is checked, an empty
            ' string is saved for that setting.
            Dim StorageMethod As String = String.Empty
            Dim NamingMethod As String = String.Empty
            ' IsChecked is a nullable Boolean, and VB treats Nothing as False in an If, so an
            ' undetermined radio button counts as unchecked.
            If rbStorageMethodClient.IsChecked Then
                StorageMethod = "C"
            ElseIf rbStorageMethodDate.IsChecked Then
                StorageMethod = "D"
            End If

            If rbNamingDescription.IsChecked Then
                NamingMethod = "D"
            ElseIf rbNamingTrackRef.IsChecked Then
                NamingMethod = "T"
            End If

            ' Turns the three-way radio group into one letter; for example, rdLaser checked gives
            ' "L". If none of the three is checked, the fallback "N" is used, so Comprepos always
            ' has a value before it is sent as params(74).
            Dim Comprepos As String
            If rdDrafting.IsChecked Then
                Comprepos = "D"
            ElseIf rdLaser.IsChecked Then
                Comprepos = "L"
            ElseIf rdMatrix.IsChecked Then
                Comprepos = "M"
            Else
                Comprepos = "N"
            End If


            ' The array bound of 140 gives 141 slots, and every index from 0 to 140 is filled
            ' below in sequence, so the array passed to ExecuteNonQuery has no empty entries.
            Dim params(140) As OleDbParameter
            params(0) = New OleDb.OleDbParameter("@PrecedentFolder", CType(txtPrecedentFolder, TextEditBase).Text)
            params(1) = New OleDb.OleDbParameter("@StorageMethod", StorageMethod)
            params(2) = New OleDb.OleDbParameter("@WpFolder", CType(txtLocation, TextEditBase).Text)
            ' The comparison with True makes an unchecked or undetermined box give "N"; only a
            ' definite tick gives "Y".
            params(3) = New OleDb.OleDbParameter("@EmailOn", IIf(chkOutlookIntegration.IsChecked = True, "Y", "N"))
            params(4) = New OleDb.OleDbParameter("@AllowMultipleDraftBills", "Y")
            params(5) = New OleDb.OleDbParameter("@LicenseName", CType(txtLicense, TextEditBase).Text)
            params(6) = New OleDb.OleDbParameter("@VatNo", CType(txtVATNo, TextEditBase).Text)
            ' For lookups, IIf returns Object, so a selected EditValue is passed with its own
            ' type, while an empty lookup is sent as an empty string.
            params(7) = New OleDb.OleDbParameter("@Debtors", IIf(CType(lkDebtorControlAc, BaseEdit).EditValue Is Nothing, "", CType(lkDebtorControlAc, BaseEdit).EditValue))
            params(8) = New OleDb.OleDbParameter("@Creditor", IIf(CType(lkCreditorsControlAc, BaseEdit).EditValue Is Nothing, "", CType(lkCreditorsControlAc, BaseEdit).EditValue))
            params(9) = New OleDb.OleDbParameter("@Outlay", IIf(CType(lkOutlayControl, BaseEdit).EditValue Is Nothing, "", CType(lkOutlayControl, BaseEdit).EditValue))
            params(10) = New OleDb.OleDbParameter("@VAT", IIf(CType(lkVATAc, BaseEdit).EditValue Is Nothing, "", CType(lkVATAc, BaseEdit).EditValue))
            params(11) = New OleDb.OleDbParameter("@PL", IIf(CType(lkProfitLossAc, BaseEdit).EditValue Is Nothing, "", CType(lkProfitLossAc, BaseEdit).EditValue))
            params(12) = New OleDb.OleDbParameter("@Client", IIf(CType(lkClientLedgerControl, BaseEdit).EditValue Is Nothing, "", CType(lkClientLedgerControl, BaseEdit).EditValue))
            params(13) = New OleDb.OleDbParameter("@FeesWriteOff", IIf(CType(lkFeeWriteOff, BaseEdit).EditValue Is Nothing, "", CType(lkFeeWriteOff, BaseEdit).EditValue))
            params(14) = New OleDb.OleDbParameter("@OutlayWriteOff", IIf(CType(lkOutlayWriteOffAc, BaseEdit).EditValue Is Nothing, "", CType(lkOutlayWriteOffAc, BaseEdit).EditValue))
            params(15) = New OleDb.OleDbParameter("@BillsWriteOff", IIf(CType(lkPurchBillWriteOff, BaseEdit).EditValue Is Nothing, "", CType(lkPurchBillWriteOff, BaseEdit).EditValue))
            params(16) = New OleDb.OleDbParameter("@DefaultOfficeAc", IIf(CType(lkDefaultOfficeAc, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultOfficeAc, BaseEdit).EditValue))
            params(17) = New OleDb.OleDbParameter("@DefaultClientAc", IIf(CType(lkDefaultClientAc, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultClientAc, BaseEdit).EditValue))
            params(18) = New OleDb.OleDbParameter("@DefaultClientDEP", IIf(CType(lkDefaultClientDeposit, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultClientDeposit, BaseEdit).EditValue))
            params(19) = New OleDb.OleDbParameter("@MiscOutlay", IIf(CType(lkMiscOutlay, BaseEdit).EditValue Is Nothing, "", CType(lkMiscOutlay, BaseEdit).EditValue))
            params(20) = New OleDb.OleDbParameter("@PettyCash", IIf(CType(lkDefaultPettyCash, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultPettyCash, BaseEdit).EditValue))
            params(21) = New OleDb.OleDbParameter("@WithTax", IIf(CType(lkWitholdingTax, BaseEdit).EditValue Is Nothing, "", CType(lkWitholdingTax, BaseEdit).EditValue))
            ' The year, period, budget and bill number fields are sent exactly as typed, with no
            ' trimming and no default for a blank box.
            params(22) = New OleDb.OleDbParameter("@Year", CType(txtYear, TextEditBase).Text)
            params(23) = New OleDb.OleDbParameter("@CurPeriod", CType(txtCurrentPeriod, TextEditBase).Text)
            params(24) = New OleDb.OleDbParameter("@OutlayBudget", CType(txtOutlayBudget, TextEditBase).Text)
            params(25) = New OleDb.OleDbParameter("@LastBill", CType(txtLastBillNo, TextEditBase).Text)
            params(26) = New OleDb.OleDbParameter("@VatExclude", IIf(CType(lkVATExclusionCode, BaseEdit).EditValue Is Nothing, "", CType(lkVATExclusionCode, BaseEdit).EditValue))
            params(27) = New OleDb.OleDbParameter("@DefaultVAT", IIf(CType(lkDefaultVAT, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultVAT, BaseEdit).EditValue))
            params(28) = New OleDb.OleDbParameter("@FeeExclude", IIf(CType(lkFEExclusionCode, BaseEdit).EditValue Is Nothing, "", CType(lkFEExclusionCode, BaseEdit).EditValue))
            params(29) = New OleDb.OleDbParameter("@MiscFe", IIf(CType(lkDefaultMiscOutlay, BaseEdit).EditValue Is Nothing, "", CType(lkDefaultMiscOutlay, BaseEdit).EditValue))
            params(30) = New OleDb.OleDbParameter("@EnableFNL", IIf(chkEnableFNL.IsChecked = True, "Y", "N"))
            params(31) = New OleDb.OleDbParameter("@LaunchStartUp", IIf(chkLaunchAlarmSystemAtStartup.IsChecked = True, "Y", "N"))
            params(32) = New OleDb.OleDbParameter("@Ref1", CType(txtPromptForRef1, TextEditBase).Text)
            params(33) = New OleDb.OleDbParameter("@Ref2", CType(txtPromptForRef2, TextEditBase).Text)
            params(34) = New OleDb.OleDbParameter("@Ref3", CType(txtPromptForRef3, TextEditBase).Text)
            params(35) = New OleDb.OleDbParameter("@Solicitor", IIf(CType(lkSolicitorCategory, BaseEdit).EditValue Is Nothing, "", CType(lkSolicitorCategory, BaseEdit).EditValue))
            params(36) = New OleDb.OleDbParameter("@OtherParty", IIf(CType(lkOtherPartyCategory, BaseEdit).EditValue Is Nothing, "", CType(lkOtherPartyCategory, BaseEdit).EditValue))
            params(37) = New OleDb.OleDbParameter("@SupplierCategory", IIf(CType(lkSupplierCategory, BaseEdit).EditValue Is Nothing, "", CType(lkSupplierCategory, BaseEdit).EditValue))
            params(38) = New OleDb.OleDbParameter("@DefaultCategory", IIf(CType(lkSystemCategoryType, BaseEdit).EditValue Is Nothing, "", CType(lkSystemCategoryType, BaseEdit).EditValue))
            params(39) = New OleDb.OleDbParameter("@AutoNumber", IIf(chkAutoNumberClient.IsChecked = True, "Y", "N"))
            params(40) = New OleDb.OleDbParameter("@AutoAlphaClientNumbering", IIf(chkAutoAlphaClientNumbering.IsChecked = True, "Y", "N"))
            ' A blank box sends the number 0.0 instead of an empty string; any other text is
            ' passed on as typed, for conversion to the column type.
            params(41) = New OleDb.OleDbParameter("@ThirdPartyLimit", If(CType(txtThirdParyLimit, TextEditBase).Text = "", 0.0, CType(txtThirdParyLimit, TextEditBase).Text))
            params(42) = New OleDb.OleDbParameter("@DateFutValidation", CType(txtDateValidationN, TextEditBase).Text)
            params(43) = New OleDb.OleDbParameter("@DatePastValidation", CType(txtDateValidationP, TextEditBase).Text)
            params(44) = New OleDb.OleDbParameter("@NextFile", CType(txtNextFileTB, TextEditBase).Text)
            params(45) = New OleDb.OleDbParameter("@ClosedFileNo", CType(txtClosedFileNo, TextEditBase).Text)
            params(46) = New OleDb.OleDbParameter("@ChequePrinting", CType(txtChequeType, TextEditBase).Text)
            params(47) = New OleDb.OleDbParameter("@EnableCP", IIf(chkEnableChquePrinting.IsChecked = True, "Y", "N"))
            params(48) = New OleDb.OleDbParameter("@EIConvert", If(CType(txtConversionRate, TextEditBase).Text = "", 0.0, CType(txtConversionRate, TextEditBase).Text))
            params(49) = New OleDb.OleDbParameter("@DocumentNamingMethod", NamingMethod)
            ' Trim applies to the IIf result, so this code is always sent as a trimmed string; for
            ' example, " S " becomes "S", and an empty lookup becomes "".
            params(50) = New OleDb.OleDbParameter("@DefaultVATCode", IIf(CType(lkRMDefaultVATCode, BaseEdit).EditValue Is Nothing, "", CType(lkRMDefaultVATCode, BaseEdit).EditValue).ToString.Trim)
            ' These four limits are trimmed, and a blank box becomes the string "0"; for example,
            ' "  " sends "0" and " 30 " sends "30".
            params(51) = New OleDb.OleDbParameter("@WIPWarningLimit", IIf(CType(txtWIPWarningLImit, TextEditBase).Text.Trim = "", "0", CType(txtWIPWarningLImit, TextEditBase).Text.Trim))
            params(52) = New OleDb.OleDbParameter("@DebtorWarningDaysLimit", IIf(CType(txtDebtorWaningDaysLimit, TextEditBase).Text.Trim = "", "0", CType(txtDebtorWaningDaysLimit, TextEditBase).Text.Trim))
            params(53) = New OleDb.OleDbParameter("@LastActionMonth", IIf(CType(txtLastActionInMonth, TextEditBase).Text.Trim = "", "0", CType(txtLastActionInMonth, TextEditBase).Text.Trim))
            params(54) = New OleDb.OleDbParameter("@LockupValue", IIf(CType(txtLockupValueLimit, TextEditBase).Text.Trim = "", "0", CType(txtLockupValueLimit, TextEditBase).Text.Trim))
            ' These flags are sent as Boolean values rather than "Y"/"N". Reading .Value requires
            ' the check box to hold a definite True or False.
            params(55) = New OleDb.OleDbParameter("@ShowAlarm", chkShowAlarm.IsChecked.Value)
            params(56) = New OleDb.OleDbParameter("@EstimateFeeRequired", chkEstimateFeeRequired.IsChecked.Value)

            params(57) = New OleDb.OleDbParameter("@ExpectedinvoiceDateRequired", chkExpectedInvoiceDateRequired.IsChecked.Value)
            ' The limit boxes here are sent as raw Text, with no blank default, unlike the warning
            ' limits above.
            params(58) = New OleDb.OleDbParameter("@TimeDayBookLimit", txtTimedaylimit.Text)
            params(59) = New OleDb.OleDbParameter("@OSInvoiceLimit", txtOsInvoicelimit.Text)
            params(60) = New OleDb.OleDbParameter("@CurrentWIPLimit", txtWIPLimit.Text)
            params(61) = New OleDb.OleDbParameter("@DraftInvoiceLimit", txtDraftInvoicelimit.Text)
            params(62) = New OleDb.OleDbParameter("@EnableCD", IIf(chkEnableCD.IsChecked = True, "Y", "N"))
            params(63) = New OleDb.OleDbParameter("@EnableDW", IIf(chkEnableDW.IsChecked = True, "Y", "N"))
            params(64) = New OleDb.OleDbParameter("@EnableFM", IIf(chkEnableFM.IsChecked = True, "Y", "N"))
            params(65) = New OleDb.OleDbParameter("@RECINSTALLED", IIf(chkEnableBR.IsChecked = True, "Y", "N"))
            params(66) = New OleDb.OleDbParameter("@NOBAR", IIf(chkNB.IsChecked = True, "Y", "N"))
            params(67) = New OleDb.OleDbParameter("@WORDPERFECT", IIf(chkWP.IsChecked = True, "Y", "N"))
            params(68) = New OleDb.OleDbParameter("@OPSISLINK", IIf(chkCaseML.IsChecked = True, "Y", "N"))
            params(69) = New OleDb.OleDbParameter("@TIMECOSTING", IIf(chkTimeCosting.IsChecked = True, "Y", "N"))
            params(70) = New OleDb.OleDbParameter("@FORCEFE", IIf(chkForceFE.IsChecked = True, "Y", "N"))
            params(71) = New OleDb.OleDbParameter("@UK", IIf(chkUK.IsChecked = True, "Y", "N"))
            params(72) = New OleDb.OleDbParameter("@USEOUTLAYTYPE", IIf(chkUseOutlayType.IsChecked = True, "Y", "N"))
            params(73) = New OleDb.OleDbParameter("@PENDINGOUTLAY", IIf(chkPendingOutlay.IsChecked = True, "Y", "N"))
            ' The drafting/laser/matrix code chosen at the top of the method is stored here.
            params(74) = New OleDb.OleDbParameter("@INDICATOR18", Comprepos)
            params(75) = New OleDb.OleDbParameter("@INDICATOR19", IIf(chkUniqueMatterNumbering.IsChecked = True, "Y", "N"))
            params(76) = New OleDb.OleDbParameter("@INDICATOR20", IIf(chkInterestCalculator.IsChecked = True, "Y", "N"))
            params(77) = New OleDb.OleDbParameter("@DEMOEXPIRE", txtDemoExpire.Text)
            params(78) = New OleDb.OleDbParameter("@MAXNUMBEROFMATTER", spMaxMatter.Text)
            params(79) = New OleDb.OleDbParameter("@LABLEPRINTER", IIf(chkLabelPrinter.IsChecked = True, "Y", "N"))
            params(80) = New OleDb.OleDbParameter("@YEARENDCOMPLETED", IIf(chkYearEndCompleted.IsChecked = True, "Y", "N"))
            params(81) = New OleDb.OleDbParameter("@INDICATOR22", IIf(chkUseBranches.IsChecked = True, "Y", "N"))
            params(82) = New OleDb.OleDbParameter("@INDICATOR23", IIf(chkIndicator23.IsChecked = True, "Y", "N"))
            params(83) = New OleDb.OleDbParameter("@INDICATOR24", IIf(chkIndicator24.IsChecked = True, "Y", "N"))
            params(84) = New OleDb.OleDbParameter("@INDICATOR25", IIf(chkIndicator25.IsChecked = True, "Y", "N"))
            params(85) = New OleDb.OleDbParameter("@INDICATOR26", IIf(chkIndicator26.IsChecked = True, "Y", "N"))
            params(86) = New OleDb.OleDbParameter("@INDICATOR27", IIf(chkIndicator27.IsChecked = True, "Y", "N"))
            params(87) = New OleDb.OleDbParameter("@INDICATOR28", IIf(chkIndicator28.IsChecked = True, "Y", "N"))
            params(88) = New OleDb.OleDbParameter("@INDICATOR29", IIf(chkIndicator29.IsChecked = True, "Y", "N"))
            params(89) = New OleDb.OleDbParameter("@INDICATOR30", IIf(chkIndicator30.IsChecked = True, "Y", "N"))
            ' Unlike the other lookups, an empty sequence lookup sends the number 0 instead of an
            ' empty string.
            params(90) = New OleDb.OleDbParameter("@FEESREPSEQ", IIf(CType(lkFeeReportingSequence, BaseEdit).EditValue Is Nothing, 0, CType(lkFeeReportingSequence, BaseEdit).EditValue))
            params(91) = New OleDb.OleDbParameter("@SPLITCHEQUES", IIf(chkIsSplitCheque.IsChecked = True, "Y", "N"))
            params(92) = New OleDb.OleDbParameter("@INDICATOR3", IIf(chkIsHideCheqReq.IsChecked = True, "Y", "N"))
            params(93) = New OleDb.OleDbParameter("@INDICATOR4", IIf(chkIsHideClientReq.IsChecked = True, "Y", "N"))
            params(94) = New OleDb.OleDbParameter("@INDICATOR6", IIf(chkIsNewDocumentSearch.IsChecked = True, "Y", "N"))
            params(95) = New OleDb.OleDbParameter("@INDICATOR7", IIf(chkIsAdestLink.IsChecked = True, "Y", "N"))
            params(96) = New OleDb.OleDbParameter("@INDICATOR8", IIf(chkIsPostRequest.IsChecked = True, "Y", "N"))
            params(97) = New OleDb.OleDbParameter("@INDICATOR9", IIf(chkIsCaseBook.IsChecked = True, "Y", "N"))
            params(98) = New OleDb.OleDbParameter("@INDICATOR10", IIf(chkIsAxxiaLink.IsChecked = True, "Y", "N"))
            params(99) = New OleDb.OleDbParameter("@ENQUIRY", IIf(chkEnquiry.IsChecked = True, "Y", "N"))
            params(100) = New OleDb.OleDbParameter("@DOTimeCosting", IIf(chkDesktopOptionTimeCosting.IsChecked = True, "Y", "N"))
            params(101) = New OleDb.OleDbParameter("@Billing", IIf(chkBilling.IsChecked = True, "Y", "N"))
            params(102) = New OleDb.OleDbParameter("@IsChequeReq", IIf(chkChequeReq.IsChecked = True, "Y", "N"))
            params(103) = New OleDb.OleDbParameter("@IsClientReq", IIf(chkClientReq.IsChecked = True, "Y", "N"))
            params(104) = New OleDb.OleDbParameter("@CaseMan", IIf(chkCaseman.IsChecked = True, "Y", "N"))
            params(105) = New OleDb.OleDbParameter("@MaxClientCode", spMaxClientCode.Text)
            params(106) = New OleDb.OleDbParameter("@MaxMatterCode", spMaxMatterCode.Text)
            params(107) = New OleDb.OleDbParameter("@YourRef", CType(txtPromptForRef4, TextEditBase).Text)
            ' The delete options use "1"/"0" rather than "Y"/"N".
            params(108) = New OleDb.OleDbParameter("@DeleteAction", IIf(chkActionDelete.IsChecked = True, "1", "0"))
            params(109) = New OleDb.OleDbParameter("@FileNoLabel", CType(txtFileNo, TextEditBase).Text)
            params(110) = New OleDb.OleDbParameter("@DeleteAction", IIf(chkActionAttachmentDelete.IsChecked = True, "1", "0"))
            params(111) = New OleDb.OleDbParameter("@SDLTpath", CType(txtSDLTpath, TextEditBase).Text)
            params(112) = New OleDb.OleDbParameter("@BranchRequired", chkBranchRequired.IsChecked.Value)
            params(113) = New OleDb.OleDbParameter("@DeleteOtherAction", chkOtherFnActionDelete.IsChecked.Value)
            params(114) = New OleDb.OleDbParameter("@ReadyonlyAttachment", chkReadonlyAttachment.IsChecked.Value)
            ' Text is a String, so the empty-string fallback applies only when Text is Nothing;
            ' any other text, including "", is sent unchanged.
            params(115) = New OleDb.OleDbParameter("@RevenueHoldDate", IIf(IsDBNull(CType(txtHoldDays, TextEditBase).Text) Or CType(txtHoldDays, TextEditBase).Text Is Nothing, "", CType(txtHoldDays, TextEditBase).Text))
            ' Both DBNull and Nothing in the client group lookup become an empty string.
            params(116) = New OleDb.OleDbParameter("@ClientGroup", IIf(IsDBNull(CType(lueClientGroup, BaseEdit).EditValue) Or CType(lueClientGroup, BaseEdit).EditValue Is Nothing, "", CType(lueClientGroup, BaseEdit).EditValue))
            ' Because of the lifted comparison, an undetermined check box makes IsChecked = False
            ' evaluate to Nothing, which If treats as False, so "True" is sent; only a definite
            ' untick gives "False".
            params(117) = New OleDb.OleDbParameter("@TeamLeader", If(chkUseTeamLeader.IsChecked = False, "False", "True"))
            params(118) = New OleDb.OleDbParameter("@CompositeBilling", If(chkCompoisteBilling.IsChecked = False, "N", "Y"))
            params(119) = New OleDb.OleDbParameter("@EnableDictation", If(chkEnableDictation.IsChecked = False, "False", "True"))
            params(120) = New OleDb.OleDbParameter("@ExportReportsToLegacyFormats", If(chkExportToLegacyFormats.IsChecked = False, "False", "True"))
            params(121) = New OleDb.OleDbParameter("@DocumentSyncVisible", If(chkDocumentSync.IsChecked = False, "False", "True"))
            ' The nullable IsChecked is passed directly, so the parameter holds True, False or
            ' Nothing.
            params(122) = New OleDb.OleDbParameter("@EnablePaymentReceipt", chkEnablePaymentReceipt.IsChecked)
            params(123) = New OleDb.OleDbParameter("@EnableDestroyMatter", chkEnableDestroyMatter.IsChecked)
            params(124) = New OleDb.OleDbParameter("@PrintLedgerVisibility", chkPrintLedgerVisibility.IsChecked)
            params(125) = New OleDb.OleDbParameter("@EnableP4WLink", chkEnableP4W.IsChecked)
            params(126) = New OleDb.OleDbParameter("@P4WProgramPath", txtP4WProgramPath.Text)
            params(127) = New OleDb.OleDbParameter("@P4WPattern", txtP4WPattern.Text)
            params(128) = New OleDb.OleDbParameter("@PrintLedgerOutlayCode", txtPrintLedgerOutlayCode.Text)
            params(129) = New OleDb.OleDbParameter("@AMLRequiredForTime", chkAMLRequiredForTime.IsChecked)
            ' The Nullable ToString gives "True" or "False", or an empty string when the box is
            ' undetermined.
            params(130) = New OleDb.OleDbParameter("@TopBarMatterDetails", chkDisplayMatterDetails.IsChecked.ToString)
            params(131) = New OleDb.OleDbParameter("@TopBarRef1", chkRef1.IsChecked.ToString)
            params(132) = New OleDb.OleDbParameter("@TopBarRef2", chkRef2.IsChecked.ToString)
            params(133) = New OleDb.OleDbParameter("@TopBarRef3", chkRef3.IsChecked.ToString)
            params(134) = New OleDb.OleDbParameter("@TopBarYourRef", chkYourRef.IsChecked.ToString)
            params(135) = New OleDb.OleDbParameter("@TopBarOldRef", chkOldRef.IsChecked.ToString)
            params(136) = New OleDb.OleDbParameter("@TopBarRecordNo", chkRecordNo.IsChecked.ToString)
            ' The default bank lookup is referenced directly without a BaseEdit cast; DBNull or
            ' Nothing becomes an empty string.
            params(137) = New OleDb.OleDbParameter("@DefaultPaymentReceiptBank", IIf(IsDBNull(leReceiptDefaultBank.EditValue) Or leReceiptDefaultBank.EditValue Is Nothing, "", leReceiptDefaultBank.EditValue))
            params(138) = New OleDb.OleDbParameter("@EnablePFChequeProcess", chkEnablePFChequeProcess.IsChecked)
            params(139) = New OleDb.OleDbParameter("@DefaultChequeRequestActionAssignee", IIf(IsDBNull(CType(lkChequeReqActionAssignee, BaseEdit).EditValue) Or CType(lkChequeReqActionAssignee, BaseEdit).EditValue Is Nothing, "", CType(lkChequeReqActionAssignee, BaseEdit).EditValue))
            ' A Nothing EditValue is sent as an empty string.
            params(140) = New OleDb.OleDbParameter("@DestroyMatterMonthsLastActivity", Convert.ToString(CType(teDestroyLastActivityMonths, BaseEdit).EditValue))

            ' The SQL text is looked up by key from ResCode, and the whole parameter array is sent
            ' in a single call.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SYSCONUpdateConfigurationSettings"), params, True)

            ' The naming method is saved as a SAM value and applied in memory only after the main
            ' update succeeds. It is also sent in that update as params(49).
            DBCode.moKHD.SetSAMValue("CASE", "DocumentNamingMethod", NamingMethod)
            ' Later code reading Globals.msDocumentNamingMethod sees the new method without the
            ' settings being reloaded.
            Globals.msDocumentNamingMethod = NamingMethod

            ' XML based settings
            AddXMLSystemOption("settings", "DebtLedgerPaymentDefaultMethod", CType(cbeDebtLedgerPaymentMethod, BaseEdit).EditValue)
            ' Every XML option is added before the single XML update below, which sends the
            ' GetXMLSystemOptionString result. An option added after that call would not be part
            ' of this save.
            AddXMLSystemOption("settings", "DebtLedgerPaymentDefaultType", CType(cbeDebtLedgerPaymentType, BaseEdit).EditValue)
            AddXMLSystemOption("settings", "DebtLedgerPaymentDefaultPrincipalStatus", CType(cbeDebtLedgerPrincipalStatus, BaseEdit).EditValue)
            AddXMLSystemOption("settings", "DebtLedgerPaymentDefaultCostsStatus", CType(cbeDebtLedgerCostsStatus, BaseEdit).EditValue)
            AddXMLSystemOption("settings", "DebtLedgerPaymentDefaultInterestStatus", CType(cbeDebtLedgerInterestStatus, BaseEdit).EditValue)
            ' Check box options are saved as the text of the nullable value: "True", "False", or
            ' "" when undetermined.
            AddXMLSystemOption("settings", "AllowUsersChangeOthersActionDueDate", chkAllowUsersChangeOthersActionDueDate.IsChecked.ToString)
            AddXMLSystemOption("settings", "TopBarOriginalDebt", chkOriginalDebt.IsChecked.ToString)
            AddXMLSystemOption("settings", "TopBarDebtBalance", chkDebtBalance.IsChecked.ToString)
            ' A null or empty default client is stored as an empty string.
            AddXMLSystemOption("settings", "NewCaseWizardDefaultClient", IIf(String.IsNullOrEmpty(txtNewCaseWizardDefaultClient.Text), "", txtNewCaseWizardDefaultClient.Text))
            AddXMLSystemOption("settings", "ReportShowPrintOverrideButton", chkReportShowPrintOverrideButton.IsChecked.ToString)
            AddXMLSystemOption("settings", "ReportDelayClosePDF", IIf(CType(teReportDelayClosePDF, BaseEdit).EditValue Is Nothing, "", CType(teReportDelayClosePDF, BaseEdit).EditValue))

            AddXMLSystemOption("settings", "SAM4LogLodgementsInDiary", chkSAM4LogLodgementsInDiary.IsChecked.ToString)
            ' This option passes the nullable IsChecked itself rather than its ToString, unlike
            ' the options above.
            AddXMLSystemOption("settings", "UseFeeTypes", chkUseFeeTypes.IsChecked)

            ' This write happens only if the main update and the SAM value call did not throw.
            DBCode.ExecuteNonQuery("UpdateConfigurationSettingsXML", GetXMLSystemOptionString())


            ' The auto-destroy globals follow the two check boxes. If destroy matter is off, both
            ' are cleared. If it is on with auto date ticked, the years come from txtDestroyYears
            ' (for example "7"). If it is on without auto date, the years are cleared.
            If chkEnableDestroyMatter.IsChecked = False Then
                Globals.AutoDestroyDate = False
                Globals.AutoDestroyYears = String.Empty
            Else
                Globals.AutoDestroyDate = chkAutoDestroyDate.IsChecked
                If Globals.AutoDestroyDate = True Then
                    Globals.AutoDestroyYears = txtDestroyYears.Text
                Else
                    Globals.AutoDestroyYears = String.Empty
                End If
            End If

            ' These globals are assigned the nullable IsChecked values.
            Globals.IsNoBar = chkNB.IsChecked
            Globals.IsAutoNumber = chkAutoNumberClient.IsChecked
            ' CInt accepts numeric text and rounds fractions; for example, "12" gives 12 and
            ' "12.6" gives 13. Blank or non-numeric text throws, and the inner Catch sets the
            ' default of 6, so a bad value here does not abort the save.
            Try
                Globals.LastActionMonth = CInt(txtLastActionInMonth.Text.Trim())
            Catch
                Globals.LastActionMonth = 6
            End Try
            ' Only a definite tick saves "True"; an unchecked or undetermined box saves "False".
            If chkShowDashboard.IsChecked Then
                KHCommonControls.SharedProc.SetConfigurationSetting("ShowDashboard", "True")
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("ShowDashboard", "False")
                Dim sideMenuVisibility As Visibility = Globals.oMainWindow.MainSideMenu.ctrSideMenuTimeCosting.Visibility
            End If
            ' This mirrors the value saved as params(95), so the in-memory flag matches the
            ' database.
            Globals.INDICATOR7 = IIf(chkIsAdestLink.IsChecked = True, "Y", "N")
            Globals.UseLogRegisteredPost = chkUseRegPost.IsChecked
            ' These blocks copy the saved nominal codes into DBOControlData, turning an empty
            ' lookup into "". The two misc values are trimmed strings, while the outlay value is
            ' assigned from EditValue without trimming.
            If CType(lkOutlayControl, DevExpress.Xpf.Editors.BaseEdit).EditValue Is Nothing Then
                DBOControlData.DefaultOutlayNominal = ""
            Else
                DBOControlData.DefaultOutlayNominal = CType(lkOutlayControl, DevExpress.Xpf.Editors.BaseEdit).EditValue
            End If
            If CType(lkMiscOutlay, DevExpress.Xpf.Editors.BaseEdit).EditValue Is Nothing Then
                DBOControlData.DefaultMISCOUTLAY = ""
            Else
                DBOControlData.DefaultMISCOUTLAY = CType(lkMiscOutlay, DevExpress.Xpf.Editors.BaseEdit).EditValue.ToString.Trim
            End If
            If CType(lkDefaultMiscOutlay, DevExpress.Xpf.Editors.BaseEdit).EditValue Is Nothing Then
                DBOControlData.DefaultMISCFENominal = ""
            Else
                DBOControlData.DefaultMISCFENominal = CType(lkDefaultMiscOutlay, DevExpress.Xpf.Editors.BaseEdit).EditValue.ToString.Trim
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller cannot tell the save failed.
            ' Whatever ran before the failing step (possibly the main update and naming method)
            ' remains saved.
            Application.LogHandledError(ex)
        End Try
        ' This check is outside the Try, so it runs after a successful save and after a logged
        ' failure alike, whenever the flag is set.
        If mbCreateMissingChequeActions Then
            DBCode.ExecuteNonQueryStayConnected("CreateMissingChequeActions")
        End If
    End Sub

End Class
