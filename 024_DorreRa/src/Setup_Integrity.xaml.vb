Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Windows
Imports System.Windows.Markup

Partial Public Class SystemConfigurationDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Each field stays Nothing until the markup is connected through IComponentConnector, so code
    ''' that runs before that point must not touch these controls. Because the fields are
    ''' WithEvents, assigning a different control to one moves any Handles-clause handlers to that
    ''' control, and setting it to Nothing detaches them.
    ''' </summary>
    Friend WithEvents txtLockupValueLimit As TextEdit
    Friend WithEvents chkAddUndertakingCommentLedger As System.Windows.Controls.CheckBox
    Friend WithEvents txtSqlIsolationLevel As ComboBoxEdit
    Friend WithEvents SELockTimeOut As SpinEdit
    Friend WithEvents lkHSEClientGroup As LookUpEdit
    ''' <summary>
    ''' The two decimal-place options are separate controls, so any code reading them has to decide
    ''' what happens when neither one is checked.
    ''' </summary>
    Friend WithEvents rbDecimalPlacesTwo As System.Windows.Controls.RadioButton
    Friend WithEvents rbDecimalPlacesSix As System.Windows.Controls.RadioButton
    Friend WithEvents lkRMDefaultVATCode As LookUpEdit
    Friend WithEvents chkLaunchAlarmSystemAtStartup As CheckEdit
    Friend WithEvents chkEnableDestroyMatter As CheckEdit
    Friend WithEvents chkAutoDestroyDate As CheckEdit
    Friend WithEvents txtDestroyYears As TextEdit
    Friend WithEvents teDestroyLastActivityMonths As TextEdit
    Friend WithEvents txtLicense As TextEdit
    Friend WithEvents txtYear As TextEdit
    Friend WithEvents txtCurrentPeriod As TextEdit
    Friend WithEvents txtVATNo As TextEdit
    Friend WithEvents lkVATAc As LookUpEdit
    Friend WithEvents lkVATExclusionCode As LookUpEdit
    Friend WithEvents lkDefaultVAT As LookUpEdit
    Friend WithEvents lkDebtorControlAc As LookUpEdit
    Friend WithEvents lkCreditorsControlAc As LookUpEdit
    Friend WithEvents lkOutlayControl As LookUpEdit
    Friend WithEvents lkProfitLossAc As LookUpEdit
    Friend WithEvents lkClientLedgerControl As LookUpEdit
    Friend WithEvents lkFeeWriteOff As LookUpEdit
    Friend WithEvents lkOutlayWriteOffAc As LookUpEdit
    Friend WithEvents lkPurchBillWriteOff As LookUpEdit
    Friend WithEvents lkDefaultOfficeAc As LookUpEdit
    Friend WithEvents lkDefaultClientAc As LookUpEdit
    Friend WithEvents lkDefaultClientDeposit As LookUpEdit
    Friend WithEvents lkDefaultMiscOutlay As LookUpEdit
    Friend WithEvents lkMiscOutlay As LookUpEdit
    Friend WithEvents lkDefaultPettyCash As LookUpEdit
    Friend WithEvents lkWitholdingTax As LookUpEdit
    Friend WithEvents txtOutlayBudget As TextEdit
    Friend WithEvents btnApply As System.Windows.Controls.Button
    Friend WithEvents txtLastBillNo As TextEdit
    Friend WithEvents lkFEExclusionCode As LookUpEdit
    Friend WithEvents chkEnableFNL As CheckEdit
    Friend WithEvents chkEnablePaymentReceipt As CheckEdit
    Friend WithEvents lblReceiptDefaultBank As System.Windows.Controls.Label
    Friend WithEvents leReceiptDefaultBank As MyLookupControl
    Friend WithEvents txtInvoiceApproverEmail As TextEdit
    Friend WithEvents chkNotifyReleasedReturnedInvoice As CheckEdit
    Friend WithEvents chkNotifyApprovedInvoice As CheckEdit
    Friend WithEvents txtChequeApproverEmail As TextEdit
    Friend WithEvents chkNotifyReleasedReturnedCheque As CheckEdit
    Friend WithEvents chkNotifyApprovedCheque As CheckEdit
    Friend WithEvents txtMailServer As TextEdit
    ''' <summary>
    ''' The three money-laundering options are separate controls, so any code reading them has to
    ''' decide what happens when none is checked.
    ''' </summary>
    Friend WithEvents rbMoneyLaunderingNoCheck As System.Windows.Controls.RadioButton
    Friend WithEvents rbMoneyLaunderingCheck As System.Windows.Controls.RadioButton
    Friend WithEvents rbMoneyLaunderingCheck0000Matter As System.Windows.Controls.RadioButton
    Friend WithEvents btnApprovedMoneyLaundering As System.Windows.Controls.Button
    Friend WithEvents chkAMLRequiredForTime As CheckEdit
    Friend WithEvents lkDepartmentCode As LookUpEdit
    Friend WithEvents lkFECode As LookUpEdit
    Friend WithEvents lkWorkType As LookUpEdit
    Friend WithEvents btnCreateZeroMatters As System.Windows.Controls.Button
    Friend WithEvents lkCasePlan As LookUpEdit
    Friend WithEvents btnFixZeroMatters As System.Windows.Controls.Button

End Class
