#Region "Imports"
Imports System.ServiceModel
Imports EvlavelData
Imports DevExpress.Xpf.Grid
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports KHAzureFunctions.caller
Imports System.Web.UI
#End Region 'Imports

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window
    Implements ICenterForm, IDialog

#Region "Variables"


    Private _SetFocusTo As HighlightField
    ''' <summary>
    ''' Const values are fixed at compile time and cannot differ per instance or change at run time.
    ''' </summary>
    Private Const nDesignWidth As Integer = 850
    Private Const nDesignHeight As Integer = 680
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Being WithEvents, any Handles-bound handlers follow this field. Assigning a new selector
    ''' moves them to it, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents m_oMatterSelector As MatterSelector
    Friend WithEvents m_oMaintainOtherCaseDetail As OtherCaseDialog
    ''' <summary>
    ''' Nothing until assigned, so reading Rows or Columns before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private dtUDFData As DataTable
    Private dtOtherCase As DataTable
    Private CurrentGroupId As Integer
    Private msCurrentMatterCode As String
    Private mbLoading As Boolean
    Private _StatusDate As String
    ''' <summary>
    ''' Shared, so every open instance of this window reads and writes one value. A change made by
    ''' one window is seen by all others and outlives the window that set it.
    ''' </summary>
    Private Shared msCasePlanLabel As String
    ''' <summary>
    ''' Also Shared, with the same one-value-for-all-instances rule as the field above.
    ''' </summary>
    Private Shared msCaseStatus As String
    Private IsLoad As Boolean
    Private _UdfFile As String
    Private _UdfName As String
    Private _SeqNo As String
    ''' <summary>
    ''' The date and number values are kept as String, so parsing and range checks must happen
    ''' wherever they are converted.
    ''' </summary>
    Private _DateValue As String
    Private _NumberValue As String
    Private _ForCopy As String
    Private _Text1 As String
    Private _GotFocus As Boolean

    ''' <summary>
    ''' Dim at class level declares a Private field, the same access as the Private members around
    ''' it.
    ''' </summary>
    Dim IsMatterClosed As Boolean
    Private _oAssociateCode As String
    ''' <summary>
    ''' Decimal keeps money amounts exact in base ten, unlike Double, and starts at zero until
    ''' assigned.
    ''' </summary>
    Dim AmountCollectedUnderChargeArrangement As Decimal
    Dim ChargeArrangement As String
    Private _FromPage As String
    Private OnLoadCasePlan As String
    Private OnCloseCasePlan As String
    ''' <summary>
    ''' A Date cannot be Nothing. Until assigned it holds Date.MinValue, so an unset start must be
    ''' tested against that value.
    ''' </summary>
    Private startDate As Date
    ''' <summary>
    ''' Integers start at 0, so an unassigned level cannot be told apart from a level of zero.
    ''' </summary>
    Private OldChargeLevel As Integer
    Private ChargeRateLevel As Integer
    ''' <summary>
    ''' Typed as plain Window, so only Window events can be handled through this field, whatever
    ''' subclass is assigned to it.
    ''' </summary>
    Friend WithEvents m_oME As System.Windows.Window

#End Region       'Variables

#Region "Properties"
    ''' <summary>
    ''' Same type as this class. Being WithEvents, assigning another instance rewires its
    ''' Handles-bound events to that instance.
    ''' </summary>
    Friend WithEvents MaintainMatters As MatterDetailsWindow


#End Region       'Properties

#Region "Controls"
    ''' <summary>
    ''' Each control is declared WithEvents so that Handles clauses in this partial class can bind
    ''' to it. Every field is Nothing until it is assigned.
    ''' </summary>
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents oDlg As DialogControl
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents gMatterHeaderInfo As System.Windows.Controls.Grid
    Friend WithEvents tbClientCode As System.Windows.Controls.TextBlock
    Friend WithEvents txtClientCode As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbMatterLabel As System.Windows.Controls.TextBlock
    Friend WithEvents txtMatter As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtDescription As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tcMatter As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tbMatter As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gMatter As System.Windows.Controls.Grid
    Friend WithEvents lkFeeEarner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    ''' <summary>
    ''' A Run is inline text inside a TextBlock. Its wording is read and written through Text, and
    ''' it has no Content property like a Label.
    ''' </summary>
    Friend WithEvents lblFileRef1 As System.Windows.Documents.Run
    Friend WithEvents txtFileReference As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkSecretary As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lblFileRef2 As System.Windows.Documents.Run
    Friend WithEvents txtReference2 As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkPartner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lblFileRef3 As System.Windows.Documents.Run
    Friend WithEvents txtReference3 As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkDepartment As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lblYourRef As System.Windows.Documents.Run
    Friend WithEvents txtYourReference As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkWorkType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents chkIsImportant As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIsStatement As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtOldReference As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkBranch As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents chkNowinnofee As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents gbCasePlan As DevExpress.Xpf.LayoutControl.GroupBox
    Friend WithEvents tbCasePlanType As System.Windows.Controls.TextBlock
    Friend WithEvents lkFileColour As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents btnFileColorUnset As System.Windows.Controls.Button
    Friend WithEvents tbCaseStatus As System.Windows.Controls.TextBlock
    Friend WithEvents lkCaseStatus As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents tbAdmin As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gAdmin As System.Windows.Controls.Grid
    Friend WithEvents txtValidToClient As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lblEstimatedFeesLbl As System.Windows.Controls.Label
    Friend WithEvents txtEstimatedFees As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnView As System.Windows.Controls.Button
    Friend WithEvents chkFixedFees As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents btnEstFees As System.Windows.Controls.Button
    Friend WithEvents deStarted As DatePicker
    Friend WithEvents deExpBillDate As DatePicker
    Friend WithEvents deStatute As DatePicker
    Friend WithEvents tbFeeType As System.Windows.Controls.TextBlock
    Friend WithEvents lueFeeType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents chkIsEstimateGiven As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtDepositName As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents chkIsSection13 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtOutLayBudget As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkDepositType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtComments As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' A standard WPF CheckBox rather than a DevExpress CheckEdit, so editor members such as
    ''' EditValue do not apply to it.
    ''' </summary>
    Friend WithEvents ShowCommentinAlert As System.Windows.Controls.CheckBox
    Friend WithEvents chkEffectivelyComplete As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents gOtherDetails As System.Windows.Controls.Grid
    Friend WithEvents lblPremises As System.Windows.Controls.Label
    Friend WithEvents txtPremises As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents chkIsExecutor As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIsBeneficary As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents ddDateofDeath As DatePicker
    Friend WithEvents txtOrginalDebt As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBalanceOfDebt As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkInterestCode As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtRevenueCheckCharacter As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtRevenueAdditionalCheckCharacter As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCaseAssociate As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gCaseAssociate As System.Windows.Controls.Grid
    Friend WithEvents gcTVCaseAsociates As DevExpress.Xpf.Grid.TableView
    Friend WithEvents btnSetOverride As System.Windows.Controls.Button
    Friend WithEvents btnAddExistingCaseAssociates As System.Windows.Controls.Button
    Friend WithEvents btnAddCaseAssocaites As System.Windows.Controls.Button
    Friend WithEvents btnChangeCaseAssociates As System.Windows.Controls.Button
    Friend WithEvents btnDeleteCaseAssocaites As System.Windows.Controls.Button
    Friend WithEvents gUserVariables As System.Windows.Controls.Grid
    Friend WithEvents tvOtherCaseDetails As DevExpress.Xpf.Grid.TableView
    Friend WithEvents bChange As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbArchive As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gArchive As System.Windows.Controls.Grid
    Friend WithEvents tbCloseDateLabel As System.Windows.Controls.TextBlock
    Friend WithEvents tbCloseDate As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Also a standard WPF CheckBox, not a CheckEdit, so it follows the same rule as
    ''' ShowCommentinAlert.
    ''' </summary>
    Friend WithEvents chkClosed As System.Windows.Controls.CheckBox
    Friend WithEvents tbOrgClosedLabel As System.Windows.Controls.TextBlock
    Friend WithEvents tbOrgClosedDate As System.Windows.Controls.TextBlock
    Friend WithEvents txtDateFileClosed As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents cmLocation As System.Windows.Controls.ComboBox
    Friend WithEvents txtArchiveLocation As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtFileBarCodeNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBoxBarCodeNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBoxNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents deExpectedDestroyedDate As DatePicker
    Friend WithEvents deActualDestroyedDate As DatePicker
    Friend WithEvents lkDestroyedBy As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents tbBillingDetails As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gBillingDetails As System.Windows.Controls.Grid
    Friend WithEvents lkChargeArrangement As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents btnclearcharge As System.Windows.Controls.Button
    Friend WithEvents txtCurrentArrangement As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtAmountCollected As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lblbillingmatter As System.Windows.Controls.Label
    ''' <summary>
    ''' Despite the lk prefix this is a TextEdit, not a LookUpEdit, so it has no ItemsSource or
    ''' drop-down list.
    ''' </summary>
    Friend WithEvents lkCompositeBillingMatter As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnSearchBillingMatter As System.Windows.Controls.Button
    Friend WithEvents lkBillingFeeEarner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents rbBillingTypeMonthly As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingTypeNormal As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingMethodTime As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingMethodCharge As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption1 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption2 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption3 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption4 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption5 As System.Windows.Controls.RadioButton
    Friend WithEvents chkMatterChargeOutRateIndicator As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents gcTVMatterChargeOutRateIndicator As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Despite the btn prefix this is a Grid panel, not a Button, so it raises no Click event.
    ''' </summary>
    Friend WithEvents btnAddControls As System.Windows.Controls.Grid
    Friend WithEvents btnAddChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnChangeChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnDeleteChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnDeleteAllChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents lkChargeGroup As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents btnAddExistingChargeRates As System.Windows.Controls.Button
    Friend WithEvents tbPermission As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gPermission As System.Windows.Controls.Grid
    Friend WithEvents gvPermission As DevExpress.Xpf.Grid.GridControl
    ''' <summary>
    ''' Declared as a GridColumn, not a check editor, so it has no IsChecked and is driven through
    ''' column members.
    ''' </summary>
    Friend WithEvents chkIsInGroup As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents chkPublish As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents gTransaction As System.Windows.Controls.Grid
    ''' <summary>
    ''' A whole DXTabControl, unlike the other tb-prefixed tab fields, which are single DXTabItem
    ''' pages.
    ''' </summary>
    Friend WithEvents tbPostTransaction As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tbDefendants As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents tbClient As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents btnPost As System.Windows.Controls.Button
    Friend WithEvents TransactionChange As System.Windows.Controls.Button
    Friend WithEvents tbLinkedCases As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gLinkedCases As System.Windows.Controls.Grid
    Friend WithEvents dxgLinkedCases As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents gcTVCrossRef As DevExpress.Xpf.Grid.TableView
    Friend WithEvents bbInsert As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbChange As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btnLinkedCaseInsert As System.Windows.Controls.Button
    Friend WithEvents btnLinkedCaseChange As System.Windows.Controls.Button
    Friend WithEvents btnLinkedCaseDelete As System.Windows.Controls.Button
    Friend WithEvents tbPrintLedgerCosts As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gPrintLedgerCosts As System.Windows.Controls.Grid
    Friend WithEvents dxgPrintLedgerCosts As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents gcTVPrintLedgerCosts As DevExpress.Xpf.Grid.TableView
    Friend WithEvents bbPrintLedgerCostsInsert As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbPrintLedgerCostsChange As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbPrintLedgerCostsDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btnPrintLedgerCostsInsert As System.Windows.Controls.Button
    Friend WithEvents btnPrintLedgerCostsChange As System.Windows.Controls.Button
    Friend WithEvents btnPrintLedgerCostsDelete As System.Windows.Controls.Button
    ''' <summary>
    ''' A TextBlock, so the file number shown here is display only and cannot be edited by the user.
    ''' </summary>
    Friend WithEvents txtFileNo As System.Windows.Controls.TextBlock
    Friend WithEvents lblFileNum As System.Windows.Controls.TextBlock
    Friend WithEvents btnSaveMatter As System.Windows.Controls.Button
    Friend WithEvents btnCancel As System.Windows.Controls.Button
#End Region       'Controls

End Class
