Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Nothing until assigned, so any member access before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private oXML As XmlDocument
    ''' <summary>
    ''' Boolean fields start as False and String fields start as Nothing, not "". A test for an
    ''' empty category string must cover both, for example with String.IsNullOrEmpty.
    ''' </summary>
    Private _Cancelled As Boolean
    Private _GotFocus As Boolean
    ''' <summary>
    ''' Not read or written anywhere in this class body.
    ''' </summary>
    Private mbCreateMissingChequeActions As Boolean
    ''' <summary>
    ''' True only while AfterLoad fills the fields. During that time the three category type
    ''' handlers skip their fetch, so setting a type does not rebuild its category list halfway
    ''' through the load. FetchSystemConfigurationFromDB then calls each fetch itself, once, after
    ''' all three types are set.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' Set from the saved row in FetchSystemConfigurationFromDB before the category type lookups
    ''' get their values. No control shows them, so they hold the saved category while its list is
    ''' rebuilt for the type.
    ''' </summary>
    Private _SolicitorCategory As String
    Private _OtherPartyCategory As String
    Private _SupplierCategory As String
    ''' <summary>
    ''' This is a Windows Forms timer inside a WPF window. Its Tick event runs on the thread
    ''' that created it, through the Win32 message loop that the WPF dispatcher pumps. It starts
    ''' disabled with a 100 ms Interval. It keeps an operating-system timer until it is
    ''' disposed.
    ''' </summary>
    Friend WithEvents mdtUndoOutlookCheckDAT As System.Windows.Forms.Timer

    ''' <summary>
    ''' WithEvents on these controls lets methods of this class attach to their events with a
    ''' Handles clause.
    ''' </summary>
    Friend WithEvents chkApplyPasswordPolicy As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkHideLinkWindowsLogin As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtPasswordExpiryDays As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents gAutoLogout As System.Windows.Controls.Grid
    Friend WithEvents cbAutoLogoff As System.Windows.Controls.CheckBox
    Friend WithEvents tbAutoLogoffTime As System.Windows.Controls.TextBox
    Friend WithEvents lkStrongRoomAdmin As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents ResetPath As System.Windows.Controls.Button
    Friend WithEvents tbFirmDomainAddress As System.Windows.Controls.TextBox
    Friend WithEvents tbRevenue As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents btnDefaultClientSelect As System.Windows.Controls.Button
#Region "Open, OK and Cancel"

    ''' <summary>
    ''' InitializeComponent builds the window from its markup and connects the named elements. No
    ''' control may be touched before it returns. The fields are filled later, in AfterLoad, not
    ''' here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' HandleCancel sets this to True and HandleAccepted sets it to False, each just before Close,
    ''' so the caller can read the outcome once the window has closed. A close by any other route
    ''' leaves the value unchanged, which is False unless it was set earlier.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Run by the dialog header once the window has loaded: the lists, then every setting from its
    ''' store (the console and SAM files, the configuration rows of the database, the bank transfer
    ''' details and the labels).
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Set before the first fetch so that each EditValue assignment during the load is seen as
        ' loading and not as a user change. The Finally block clears it even when a step throws;
        ' otherwise the category type handlers would stay silent for the life of the window.
        mbLoading = True
        Try
            ' The lists come first so that each EditValue set by the fetches below has items to
            ' match against.
            LoadLookups()
            FetchSystemConfigurationFromFile()
            FetchSystemConfigurationFromDB()
            LoadEFTDetails()
            LoadLabels()
            LoadOutlookFields()
            ' Runs after the database read so that the payment receipt bank follows the loaded
            ' state of chkEnablePaymentReceipt.
            ShowHidePaymentReceiptBank()
        Catch ex As Exception
            ' A failing step is logged and the steps after it are skipped, so their fields keep
            ' the values from the markup while the dialog stays open.
            Application.LogHandledError(ex)
        Finally
            mbLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' OK: nothing is saved while a field is invalid; otherwise every store is written and the
    ''' dialog closes.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' When validation fails, nothing is written and the window stays open, so the user can
        ' correct the field and press OK again.
        If Not ValidateInvalidError() Then Exit Sub
        BusyOrNot.SetBusy()
        ' The stores are written one after another in this order. No step undoes an earlier one,
        ' so an exception partway leaves the earlier stores saved and the later ones unchanged,
        ' and the dialog stays open.
        UpdateConfigurationSettings()
        UpdateConfigurationSettingsInDB()
        SaveRevenueClientCode()
        SaveEFTDetails()
        SaveLabels()
        ' Cancelled is set before Close so that it is already correct when Window_Closing and any
        ' caller reacting to the close run.
        Cancelled = False
        Close()
    End Sub

    ''' <summary>
    ''' Nothing is written on cancel: the edits in the fields and labels are dropped with the
    ''' window. Globals and the configuration settings change only through HandleAccepted.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    ''' <summary>
    ''' Stop and Dispose release the operating-system timer. Setting the WithEvents field to Nothing
    ''' also detaches its Tick handlers. Because the field ends as Nothing, a second call does
    ''' nothing, as when HandleCancel closes the window and Window_Closing calls this again.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        If mdtUndoOutlookCheckDAT IsNot Nothing Then
            mdtUndoOutlookCheckDAT.Stop()
            mdtUndoOutlookCheckDAT.Dispose()
            mdtUndoOutlookCheckDAT = Nothing
        End If
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Runs on every close, whether from HandleAccepted, HandleCancel or the title bar, so the
    ''' timer is always released when the window goes.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    ''' <summary>
    ''' Routes the button through the same method as the dialog header's OK, so both paths share the
    ''' validation and the save order.
    ''' </summary>
    Private Sub btnUpdateConfiguration_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancelConfiguration_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        HandleCancel()
    End Sub

#End Region

#Region "Load"

    ''' <summary>
    ''' Lists are fetched once and shared. For example, the single nominal list is the ItemsSource
    ''' of all sixteen account lookups in the array below, and one VAT code list feeds three
    ''' lookups.
    ''' </summary>
    Private Sub LoadLookups()
        Dim oNominals As List(Of BankListItem) = BankListItem.AllNominals("")
        For Each oLookUp As DevExpress.Xpf.Grid.LookUp.LookUpEdit In {lkDebtorControlAc, lkCreditorsControlAc, lkOutlayControl, lkVATAc, lkProfitLossAc,
                lkClientLedgerControl, lkFeeWriteOff, lkOutlayWriteOffAc, lkPurchBillWriteOff, lkDefaultOfficeAc, lkDefaultClientAc, lkDefaultClientDeposit,
                lkMiscOutlay, lkDefaultMiscOutlay, lkDefaultPettyCash, lkWitholdingTax}
            ' Each lookup receives the same List instance, so the sixteen controls present the
            ' same nominal items.
            oLookUp.ItemsSource = oNominals
        Next
        ' The bank lookup for post payments gets its own list, separate from the nominal accounts.
        lueBankAcc.ItemsSource = BankListItem.ListBanksForPostPayment()

        Dim oVATCodes As List(Of VATCodeListItem) = VATCodeListItem.ListAllVATCodes()
        lkDefaultVAT.ItemsSource = oVATCodes
        lkVATExclusionCode.ItemsSource = oVATCodes
        lkRMDefaultVATCode.ItemsSource = oVATCodes

        lkChequeReqActionAssignee.ItemsSource = HandlerListItem.GetActiveHandlers(False)

        ' Four lookups share one DataTable. WPF binds a DataTable through its DefaultView, so a
        ' sort or filter applied to that view would show in all four lookups.
        Dim oCategoryTypes As DataTable = LoadGrid("Category Type")
        lkSolicitorCategoryType.ItemsSource = oCategoryTypes
        lkOtherPartyCategoryType.ItemsSource = oCategoryTypes
        lkSupplierCategoryType.ItemsSource = oCategoryTypes
        lkSystemCategoryType.ItemsSource = oCategoryTypes
        ' Runs after the category types are bound, as a separate step in the same lookup load.
        LoadAssociateType()

        ' One client group table serves both the HSE group lookup and the revenue client group
        ' lookup.
        Dim oClientGroups As DataTable = LoadGrid("Client Group")
        lkHSEClientGroup.ItemsSource = oClientGroups
        lueClientGroup.ItemsSource = oClientGroups
        lueDept.ItemsSource = LoadGrid("Departments")
        lueFe.ItemsSource = LoadGrid("FeeEarners")
        lueWorkType.ItemsSource = LoadGrid("Worktypes")
        lueCasePlan.ItemsSource = LoadGrid("Case Plan")
        ' Teams come from a named SQL statement run through moKHD, not from LoadGrid like the
        ' other revenue lookups.
        lueTeam.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTeamLookupList"))
    End Sub

    ''' <summary>
    ''' The firm-wide options that UpdateConfigurationSettingsInDB and SaveRevenueClientCode save,
    ''' read back from SYSCONFetchConfigurationSettings: its first table holds the options and its
    ''' third the revenue and bank transfer details, each column named as the parameter that saves
    ''' it. The options saved as XML are configuration settings.
    ''' </summary>
    Private Sub FetchSystemConfigurationFromDB()
        ' If the call returns no tables, the method exits here. Every control keeps its markup
        ' value, and the XML-backed settings, Globals and iManage values further down are not
        ' loaded either. An empty first table only skips the block below; the rest of the method
        ' still runs.
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("SYSCONFetchConfigurationSettings")
        If Not DBCode.HasDataSetTables(oDS) Then Exit Sub
        If DBCode.HasTableRows(oDS.Tables(0)) Then
            Dim oRow As DataRow = oDS.Tables(0).Rows(0)

            txtPrecedentFolder.Text = ConfigValue(oRow, "PrecedentFolder")
            ' Both radio buttons are set from one value, so "C" checks Client and "D" checks Date.
            ' An empty or any other value leaves both unchecked.
            rbStorageMethodClient.IsChecked = (ConfigValue(oRow, "StorageMethod") = "C")
            rbStorageMethodDate.IsChecked = (ConfigValue(oRow, "StorageMethod") = "D")
            txtLocation.Text = ConfigValue(oRow, "WpFolder")
            chkOutlookIntegration.IsChecked = ConfigFlag(oRow, "EmailOn")
            txtLicense.Text = ConfigValue(oRow, "LicenseName")
            txtVATNo.Text = ConfigValue(oRow, "VatNo")
            lkDebtorControlAc.EditValue = ConfigValue(oRow, "Debtors")
            lkCreditorsControlAc.EditValue = ConfigValue(oRow, "Creditor")
            lkOutlayControl.EditValue = ConfigValue(oRow, "Outlay")
            lkVATAc.EditValue = ConfigValue(oRow, "VAT")
            lkProfitLossAc.EditValue = ConfigValue(oRow, "PL")
            lkClientLedgerControl.EditValue = ConfigValue(oRow, "Client")
            lkFeeWriteOff.EditValue = ConfigValue(oRow, "FeesWriteOff")
            lkOutlayWriteOffAc.EditValue = ConfigValue(oRow, "OutlayWriteOff")
            lkPurchBillWriteOff.EditValue = ConfigValue(oRow, "BillsWriteOff")
            lkDefaultOfficeAc.EditValue = ConfigValue(oRow, "DefaultOfficeAc")
            lkDefaultClientAc.EditValue = ConfigValue(oRow, "DefaultClientAc")
            lkDefaultClientDeposit.EditValue = ConfigValue(oRow, "DefaultClientDEP")
            lkMiscOutlay.EditValue = ConfigValue(oRow, "MiscOutlay")
            lkDefaultPettyCash.EditValue = ConfigValue(oRow, "PettyCash")
            lkWitholdingTax.EditValue = ConfigValue(oRow, "WithTax")
            txtYear.Text = ConfigValue(oRow, "Year")
            txtCurrentPeriod.Text = ConfigValue(oRow, "CurPeriod")
            txtOutlayBudget.Text = ConfigValue(oRow, "OutlayBudget")
            txtLastBillNo.Text = ConfigValue(oRow, "LastBill")
            lkVATExclusionCode.EditValue = ConfigValue(oRow, "VatExclude")
            lkDefaultVAT.EditValue = ConfigValue(oRow, "DefaultVAT")
            lkFEExclusionCode.EditValue = ConfigValue(oRow, "FeeExclude")
            lkDefaultMiscOutlay.EditValue = ConfigValue(oRow, "MiscFe")
            chkEnableFNL.IsChecked = ConfigFlag(oRow, "EnableFNL")
            txtPromptForRef1.Text = ConfigValue(oRow, "Ref1")
            txtPromptForRef2.Text = ConfigValue(oRow, "Ref2")
            txtPromptForRef3.Text = ConfigValue(oRow, "Ref3")
            _SolicitorCategory = ConfigValue(oRow, "Solicitor")
            _OtherPartyCategory = ConfigValue(oRow, "OtherParty")
            _SupplierCategory = ConfigValue(oRow, "SupplierCategory")
            lkSystemCategoryType.EditValue = ConfigValue(oRow, "DefaultCategory")
            chkAutoNumberClient.IsChecked = ConfigFlag(oRow, "AutoNumber")
            chkAutoAlphaClientNumbering.IsChecked = ConfigFlag(oRow, "AutoAlphaClientNumbering")
            ' Read from Globals, not from the row, so the database value of the row has no effect
            ' on this box.
            chkDesktopOptionManualClientCode.IsChecked = Globals.ClientManualCode
            txtThirdParyLimit.Text = ConfigValue(oRow, "ThirdPartyLimit")
            txtDateValidationN.Text = ConfigValue(oRow, "DateFutValidation")
            txtDateValidationP.Text = ConfigValue(oRow, "DatePastValidation")
            txtNextFileTB.Text = ConfigValue(oRow, "NextFile")
            txtClosedFileNo.Text = ConfigValue(oRow, "ClosedFileNo")
            txtChequeType.Text = ConfigValue(oRow, "ChequePrinting")
            chkEnableChquePrinting.IsChecked = ConfigFlag(oRow, "EnableCP")
            txtConversionRate.Text = ConfigValue(oRow, "EIConvert")
            ' The same pattern as StorageMethod: "D" checks Description and "T" checks Track Ref.
            ' Any other value, including empty, leaves both unchecked.
            rbNamingDescription.IsChecked = (ConfigValue(oRow, "DocumentNamingMethod") = "D")
            rbNamingTrackRef.IsChecked = (ConfigValue(oRow, "DocumentNamingMethod") = "T")
            lkRMDefaultVATCode.EditValue = ConfigValue(oRow, "DefaultVATCode")
            txtWIPWarningLImit.Text = ConfigValue(oRow, "WIPWarningLimit")
            txtDebtorWaningDaysLimit.Text = ConfigValue(oRow, "DebtorWarningDaysLimit")
            txtLastActionInMonth.Text = ConfigValue(oRow, "LastActionMonth")
            txtLockupValueLimit.Text = ConfigValue(oRow, "LockupValue")
            chkShowAlarm.IsChecked = ConfigFlag(oRow, "ShowAlarm")
            chkEstimateFeeRequired.IsChecked = ConfigFlag(oRow, "EstimateFeeRequired")
            chkExpectedInvoiceDateRequired.IsChecked = ConfigFlag(oRow, "ExpectedinvoiceDateRequired")
            txtTimedaylimit.Text = ConfigValue(oRow, "TimeDayBookLimit")
            txtOsInvoicelimit.Text = ConfigValue(oRow, "OSInvoiceLimit")
            txtWIPLimit.Text = ConfigValue(oRow, "CurrentWIPLimit")
            txtDraftInvoicelimit.Text = ConfigValue(oRow, "DraftInvoiceLimit")
            chkEnableCD.IsChecked = ConfigFlag(oRow, "EnableCD")
            chkEnableDW.IsChecked = ConfigFlag(oRow, "EnableDW")
            chkEnableFM.IsChecked = ConfigFlag(oRow, "EnableFM")
            chkEnableBR.IsChecked = ConfigFlag(oRow, "RECINSTALLED")
            chkNB.IsChecked = ConfigFlag(oRow, "NOBAR")
            chkWP.IsChecked = ConfigFlag(oRow, "WORDPERFECT")
            chkCaseML.IsChecked = ConfigFlag(oRow, "OPSISLINK")
            chkTimeCosting.IsChecked = ConfigFlag(oRow, "TIMECOSTING")
            chkForceFE.IsChecked = ConfigFlag(oRow, "FORCEFE")
            chkUK.IsChecked = ConfigFlag(oRow, "UK")
            chkUseOutlayType.IsChecked = ConfigFlag(oRow, "USEOUTLAYTYPE")
            chkPendingOutlay.IsChecked = ConfigFlag(oRow, "PENDINGOUTLAY")
            ' The comparison is case-sensitive on trimmed text. For example, "L" checks rdLaser,
            ' but "l", an empty value or a missing column all fall to rdNone.
            Select Case ConfigValue(oRow, "INDICATOR18")
                Case "D" : rdDrafting.IsChecked = True
                Case "L" : rdLaser.IsChecked = True
                Case "M" : rdMatrix.IsChecked = True
                Case Else : rdNone.IsChecked = True
            End Select
            chkUniqueMatterNumbering.IsChecked = ConfigFlag(oRow, "INDICATOR19")
            chkInterestCalculator.IsChecked = ConfigFlag(oRow, "INDICATOR20")
            txtDemoExpire.Text = ConfigValue(oRow, "DEMOEXPIRE")
            spMaxMatter.Text = ConfigValue(oRow, "MAXNUMBEROFMATTER")
            chkLabelPrinter.IsChecked = ConfigFlag(oRow, "LABLEPRINTER")
            chkYearEndCompleted.IsChecked = ConfigFlag(oRow, "YEARENDCOMPLETED")
            chkUseBranches.IsChecked = ConfigFlag(oRow, "INDICATOR22")
            chkIndicator23.IsChecked = ConfigFlag(oRow, "INDICATOR23")
            chkIndicator24.IsChecked = ConfigFlag(oRow, "INDICATOR24")
            chkIndicator25.IsChecked = ConfigFlag(oRow, "INDICATOR25")
            chkIndicator26.IsChecked = ConfigFlag(oRow, "INDICATOR26")
            chkIndicator27.IsChecked = ConfigFlag(oRow, "INDICATOR27")
            chkIndicator28.IsChecked = ConfigFlag(oRow, "INDICATOR28")
            chkIndicator29.IsChecked = ConfigFlag(oRow, "INDICATOR29")
            chkIndicator30.IsChecked = ConfigFlag(oRow, "INDICATOR30")
            lkFeeReportingSequence.EditValue = ConfigValue(oRow, "FEESREPSEQ")
            chkIsSplitCheque.IsChecked = ConfigFlag(oRow, "SPLITCHEQUES")
            chkIsHideCheqReq.IsChecked = ConfigFlag(oRow, "INDICATOR3")
            chkIsHideClientReq.IsChecked = ConfigFlag(oRow, "INDICATOR4")
            chkIsNewDocumentSearch.IsChecked = ConfigFlag(oRow, "INDICATOR6")
            chkIsAdestLink.IsChecked = ConfigFlag(oRow, "INDICATOR7")
            chkIsPostRequest.IsChecked = ConfigFlag(oRow, "INDICATOR8")
            chkIsCaseBook.IsChecked = ConfigFlag(oRow, "INDICATOR9")
            chkIsAxxiaLink.IsChecked = ConfigFlag(oRow, "INDICATOR10")
            chkEnquiry.IsChecked = ConfigFlag(oRow, "ENQUIRY")
            chkDesktopOptionTimeCosting.IsChecked = ConfigFlag(oRow, "DOTimeCosting")
            chkBilling.IsChecked = ConfigFlag(oRow, "Billing")
            chkChequeReq.IsChecked = ConfigFlag(oRow, "IsChequeReq")
            chkClientReq.IsChecked = ConfigFlag(oRow, "IsClientReq")
            chkCaseman.IsChecked = ConfigFlag(oRow, "CaseMan")
            spMaxClientCode.Text = ConfigValue(oRow, "MaxClientCode")
            spMaxMatterCode.Text = ConfigValue(oRow, "MaxMatterCode")
            txtPromptForRef4.Text = ConfigValue(oRow, "YourRef")
            chkActionDelete.IsChecked = ConfigFlag(oRow, "DeleteAction")
            txtFileNo.Text = ConfigValue(oRow, "FileNoLabel")
            chkActionAttachmentDelete.IsChecked = ConfigFlag(oRow, "DeleteActionAttachment")
            txtSDLTpath.Text = ConfigValue(oRow, "SDLTpath")
            chkBranchRequired.IsChecked = ConfigFlag(oRow, "BranchRequired")
            chkOtherFnActionDelete.IsChecked = ConfigFlag(oRow, "DeleteOtherAction")
            chkReadonlyAttachment.IsChecked = ConfigFlag(oRow, "ReadyonlyAttachment")
            chkUseTeamLeader.IsChecked = ConfigFlag(oRow, "TeamLeader")
            chkCompoisteBilling.IsChecked = ConfigFlag(oRow, "CompositeBilling")
            chkEnableDictation.IsChecked = ConfigFlag(oRow, "EnableDictation")
            chkExportToLegacyFormats.IsChecked = ConfigFlag(oRow, "ExportReportsToLegacyFormats")
            chkDocumentSync.IsChecked = ConfigFlag(oRow, "DocumentSyncVisible")
            chkEnablePaymentReceipt.IsChecked = ConfigFlag(oRow, "EnablePaymentReceipt")
            chkEnableDestroyMatter.IsChecked = ConfigFlag(oRow, "EnableDestroyMatter")
            chkPrintLedgerVisibility.IsChecked = ConfigFlag(oRow, "PrintLedgerVisibility")
            chkEnableP4W.IsChecked = ConfigFlag(oRow, "EnableP4WLink")
            txtP4WProgramPath.Text = ConfigValue(oRow, "P4WProgramPath")
            txtP4WPattern.Text = ConfigValue(oRow, "P4WPattern")
            txtPrintLedgerOutlayCode.Text = ConfigValue(oRow, "PrintLedgerOutlayCode")
            chkAMLRequiredForTime.IsChecked = ConfigFlag(oRow, "AMLRequiredForTime")
            chkDisplayMatterDetails.IsChecked = ConfigFlag(oRow, "TopBarMatterDetails")
            chkRef1.IsChecked = ConfigFlag(oRow, "TopBarRef1")
            chkRef2.IsChecked = ConfigFlag(oRow, "TopBarRef2")
            chkRef3.IsChecked = ConfigFlag(oRow, "TopBarRef3")
            chkYourRef.IsChecked = ConfigFlag(oRow, "TopBarYourRef")
            chkOldRef.IsChecked = ConfigFlag(oRow, "TopBarOldRef")
            chkRecordNo.IsChecked = ConfigFlag(oRow, "TopBarRecordNo")
            leReceiptDefaultBank.EditValue = ConfigValue(oRow, "DefaultPaymentReceiptBank")
            chkEnablePFChequeProcess.IsChecked = ConfigFlag(oRow, "EnablePFChequeProcess")
            lkChequeReqActionAssignee.EditValue = ConfigValue(oRow, "DefaultChequeRequestActionAssignee")
            Dim sDestroyMonths As String = ConfigValue(oRow, "DestroyMatterMonthsLastActivity")
            ' ConfigValue returns "" for a null value and for a missing column alike, so either
            ' shows as "0" instead of an empty editor. For example, a stored 18 shows as "18".
            teDestroyLastActivityMonths.EditValue = If(sDestroyMonths = "", "0", sDestroyMonths)

            ' Each category list follows its type (FetchSolicitorCategorybyType and the rest) and
            ' selects the saved category.
            lkSolicitorCategoryType.EditValue = ConfigValue(oRow, "SolicitorCategoryType")
            ' These run from AfterLoad while mbLoading is True, so the EditValueChanged handlers
            ' skip their fetch. The three calls below then build each category list exactly once.
            lkOtherPartyCategoryType.EditValue = ConfigValue(oRow, "OtherPartyCategoryType")
            lkSupplierCategoryType.EditValue = ConfigValue(oRow, "SupplierCategoryType")
            FetchSolicitorCategorybyType()
            FetchOtherPartyCategorybyType()
            FetchSupplierCategorybyType()
        End If

        ' Tables are indexed from zero, so this is the third table. The Count test keeps the index
        ' in range when the procedure returns only one or two tables; in that case the revenue and
        ' bank transfer fields keep their markup values.
        If oDS.Tables.Count > 2 AndAlso DBCode.HasTableRows(oDS.Tables(2)) Then
            Dim oRevenue As DataRow = oDS.Tables(2).Rows(0)
            lueClientCode1.EditValue = ConfigValue(oRevenue, "CLIENTNO1")
            lueClientCode2.EditValue = ConfigValue(oRevenue, "CLIENTNO2")
            lueClientCode3.EditValue = ConfigValue(oRevenue, "CLIENTNO3")
            lueClientGroup.EditValue = ConfigValue(oRevenue, "ClientGroup")
            txtHoldDays.Text = ConfigValue(oRevenue, "HoldDays")
            lueTeam.EditValue = ConfigValue(oRevenue, "Team")
            lueFe.EditValue = ConfigValue(oRevenue, "FE")
            lueDept.EditValue = ConfigValue(oRevenue, "Dept")
            lueWorkType.EditValue = ConfigValue(oRevenue, "WorkType")
            txtLastOutlay.Text = ConfigValue(oRevenue, "LastOutlay")
            lueCasePlan.EditValue = ConfigValue(oRevenue, "CasePlan")
            lueNewReferral.EditValue = ConfigValue(oRevenue, "NewReferral")
            lueAmdReferral.EditValue = ConfigValue(oRevenue, "AmdReferral")
            lueRejReferral.EditValue = ConfigValue(oRevenue, "RejReferral")
            txtMandateNo.Text = ConfigValue(oRevenue, "MandateNo")
            txtSolicitorNo.Text = ConfigValue(oRevenue, "SolicitorNo")
            lueBankAcc.EditValue = ConfigValue(oRevenue, "BankAcc")
            chkEnableClaimSystem.IsChecked = ConfigFlag(oRevenue, "EnableClaimSystem")
            txtEFTSheriffBankName.Text = ConfigValue(oRevenue, "EFTSheriffBankName")
            txtEFTSheriffSortCode.Text = ConfigValue(oRevenue, "EFTSheriffSortCode")
            txtEFTSheriffAccountNumber.Text = ConfigValue(oRevenue, "EFTSheriffAccountNumber")
            txtEFTSheriffIBAN.Text = ConfigValue(oRevenue, "EFTSheriffIBAN")
            txtEFTSheriffBIC.Text = ConfigValue(oRevenue, "EFTSheriffBIC")
            txtEFTSheriffOriginalIDNumber.Text = ConfigValue(oRevenue, "EFTSheriffOriginalIDNumber")
            txtEFTPayeeBankName.Text = ConfigValue(oRevenue, "EFTPayeeBankName")
            txtEFTPayeeSortCode.Text = ConfigValue(oRevenue, "EFTPayeeSortCode")
            txtEFTPayeeAccountNumber.Text = ConfigValue(oRevenue, "EFTPayeeAccountNumber")
            txtEFTPayeeIBAN.Text = ConfigValue(oRevenue, "EFTPayeeIBAN")
            txtEFTPayeeBIC.Text = ConfigValue(oRevenue, "EFTPayeeBIC")
        End If
        ' Runs whether or not the third table was read. "= True" treats an unchecked or
        ' indeterminate (Nothing) box as Collapsed.
        SetSheriffBankDetailsVisibility(If(chkEnableClaimSystem.IsChecked = True, Visibility.Visible, Visibility.Collapsed))

        ' The options that UpdateConfigurationSettingsInDB saves as XML.
        cbeDebtLedgerPaymentMethod.EditValue = SharedProc.GetConfigurationSetting("DebtLedgerPaymentDefaultMethod")
        cbeDebtLedgerPaymentType.EditValue = SharedProc.GetConfigurationSetting("DebtLedgerPaymentDefaultType")
        cbeDebtLedgerPrincipalStatus.EditValue = SharedProc.GetConfigurationSetting("DebtLedgerPaymentDefaultPrincipalStatus")
        cbeDebtLedgerCostsStatus.EditValue = SharedProc.GetConfigurationSetting("DebtLedgerPaymentDefaultCostsStatus")
        cbeDebtLedgerInterestStatus.EditValue = SharedProc.GetConfigurationSetting("DebtLedgerPaymentDefaultInterestStatus")
        ' IsSet turns the stored text into a flag. For example, "Yes" or "-1" checks the box,
        ' while "N", "0" or Nothing leaves it clear.
        chkAllowUsersChangeOthersActionDueDate.IsChecked = IsSet(SharedProc.GetConfigurationSetting("AllowUsersChangeOthersActionDueDate"))
        chkOriginalDebt.IsChecked = IsSet(SharedProc.GetConfigurationSetting("TopBarOriginalDebt"))
        chkDebtBalance.IsChecked = IsSet(SharedProc.GetConfigurationSetting("TopBarDebtBalance"))
        txtNewCaseWizardDefaultClient.Text = SharedProc.GetConfigurationSetting("NewCaseWizardDefaultClient")
        chkReportShowPrintOverrideButton.IsChecked = IsSet(SharedProc.GetConfigurationSetting("ReportShowPrintOverrideButton"))
        teReportDelayClosePDF.EditValue = SharedProc.GetConfigurationSetting("ReportDelayClosePDF")
        chkSAM4LogLodgementsInDiary.IsChecked = IsSet(SharedProc.GetConfigurationSetting("SAM4LogLodgementsInDiary"))
        chkUseFeeTypes.IsChecked = IsSet(SharedProc.GetConfigurationSetting("UseFeeTypes"))
        chkShowDashboard.IsChecked = IsSet(SharedProc.GetConfigurationSetting("ShowDashboard"))
        ' Registered post logging is read from Globals, like the destroy settings below, not from
        ' the configuration row.
        chkUseRegPost.IsChecked = Globals.UseLogRegisteredPost

        ' The automatic destroy date is kept in memory (Globals), so it comes back from there.
        chkAutoDestroyDate.IsChecked = Globals.AutoDestroyDate
        txtDestroyYears.Text = Globals.AutoDestroyYears
        ' The enabling follows a chain: the destroy-matter box enables the automatic date box and
        ' the months editor, and the automatic date box enables the years text. These states are
        ' set once here, from the values just loaded.
        chkAutoDestroyDate.IsEnabled = (chkEnableDestroyMatter.IsChecked = True)
        txtDestroyYears.IsEnabled = (chkAutoDestroyDate.IsChecked = True)
        teDestroyLastActivityMonths.IsEnabled = (chkEnableDestroyMatter.IsChecked = True)

        ' The iManage fields are read from the shared members of IManageHandler, so they show the
        ' values currently held in memory, not a database row.
        cbImanageActive.IsChecked = IManageHandler.bImanageActive
        tbImanageServer.Text = IManageHandler.IManageServer
        tbImanageDatabase.Text = IManageHandler.IManageDatabase
        tbImanageMatterField.Text = IManageHandler.IManageMapTo
    End Sub

    ''' <summary>
    ''' Each label comes from Globals, except the fee earner label, which is read from
    ''' SharedProc.FeeEarnerLabel.
    ''' </summary>
    Private Sub LoadLabels()
        tbClientLabel.Text = Globals.ClientLabel
        tbContactLabel.Text = Globals.ContactLabel
        tbMatterLabel.Text = Globals.MatterLabel
        tbCaseLabel.Text = Globals.CaseLabel
        tbCaseMatterLabel.Text = Globals.CaseMatterLabel
        tbFeeEarnerLabel.Text = SharedProc.FeeEarnerLabel
        tbPartnerLabel.Text = Globals.PartnerLabel
        tbAssociateLabel.Text = Globals.AssociateLabel
        tbBranchLabel.Text = Globals.BranchLabel
    End Sub

    ''' <summary>
    ''' Each label is trimmed before it is stored, so a label of only spaces is saved as "". A WPF
    ''' TextBox.Text is never Nothing, so Trim does not throw. The fee earner label goes to the
    ''' configuration settings store instead of Globals.
    ''' </summary>
    Private Sub SaveLabels()
        Globals.ClientLabel = tbClientLabel.Text.Trim
        Globals.ContactLabel = tbContactLabel.Text.Trim
        Globals.MatterLabel = tbMatterLabel.Text.Trim
        Globals.CaseLabel = tbCaseLabel.Text.Trim
        Globals.CaseMatterLabel = tbCaseMatterLabel.Text.Trim
        SharedProc.SetConfigurationSetting("FeeEarnerLabel", tbFeeEarnerLabel.Text.Trim)
        Globals.PartnerLabel = tbPartnerLabel.Text.Trim
        Globals.AssociateLabel = tbAssociateLabel.Text.Trim
        Globals.BranchLabel = tbBranchLabel.Text.Trim
    End Sub

    ''' <summary>
    ''' The column's value as trimmed text; empty when the column is missing or null.
    ''' </summary>
    Private Shared Function ConfigValue(ByVal oRow As DataRow, ByVal sColumn As String) As String
        ' Columns.Contains is tested first, and OrElse stops before the row indexer, so a missing
        ' column reads as "" and never throws. Both the column lookup and the indexer ignore case,
        ' so "INDICATOR18" matches a column named Indicator18. For example, "  Y " becomes "Y".
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    ''' <summary>
    ''' A flag in any of the forms the options are saved in: "Y", "True", "1" or -1 is set.
    ''' </summary>
    Private Shared Function ConfigFlag(ByVal oRow As DataRow, ByVal sColumn As String) As Boolean
        ' A bit column reads through ToString as "True" and counts as set. "False", "N", "0" and
        ' "" all count as clear.
        Return IsSet(ConfigValue(oRow, sColumn))
    End Function

    Private Shared Function IsSet(ByVal sValue As String) As Boolean
        ' If() turns Nothing into "", so a setting that was never saved reads as clear.
        ' ToUpperInvariant lets "yes" and "true" match. Any other text, such as "2" or "on",
        ' returns False.
        Select Case If(sValue, String.Empty).Trim.ToUpperInvariant
            Case "Y", "YES", "TRUE", "1", "-1"
                Return True
        End Select
        Return False
    End Function

#End Region

#Region "Labels"

    ''' <summary>
    ''' The default buttons only put the standard text into the box. Nothing is stored until OK runs
    ''' SaveLabels.
    ''' </summary>
    Private Sub btnDefaultContact_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbContactLabel.Text = "Contact"
    End Sub

    Private Sub btnDefaultMatter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbMatterLabel.Text = "Matter"
    End Sub

    Private Sub btnDefaultCase_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbCaseLabel.Text = "Case"
    End Sub

    Private Sub btnDefaultCaseMatter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbCaseMatterLabel.Text = "Case/Matter"
    End Sub

    Private Sub btnDefaultFeeEarner_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbFeeEarnerLabel.Text = "Fee Earner"
    End Sub

    Private Sub btnDefaultPartner_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        tbPartnerLabel.Text = "Partner"
    End Sub

#End Region

#Region "Options that follow others"

    ''' <summary>
    ''' After the load, a user's change of type rebuilds the category list straight away. During the
    ''' load this handler defers to the explicit calls in FetchSystemConfigurationFromDB.
    ''' </summary>
    Private Sub lkSolicitorCategoryType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles lkSolicitorCategoryType.EditValueChanged
        If Not mbLoading Then FetchSolicitorCategorybyType()
    End Sub

    Private Sub lkOtherPartyCategoryType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles lkOtherPartyCategoryType.EditValueChanged
        If Not mbLoading Then FetchOtherPartyCategorybyType()
    End Sub

    Private Sub lkSupplierCategoryType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles lkSupplierCategoryType.EditValueChanged
        If Not mbLoading Then FetchSupplierCategorybyType()
    End Sub

    ''' <summary>
    ''' Not gated by mbLoading, so it also fires while AfterLoad sets the checkbox, in addition to
    ''' AfterLoad's own call to ShowHidePaymentReceiptBank.
    ''' </summary>
    Private Sub chkEnablePaymentReceipt_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles chkEnablePaymentReceipt.EditValueChanged
        ShowHidePaymentReceiptBank()
    End Sub

    Private Sub btnApprovedMoneyLaundering_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnApprovedMoneyLaundering.Click
        SetApprovedMoneyLaundering()
    End Sub

#End Region

End Class
