Imports EvlaVel.DatabaseUtility
Imports EvlaVel
Imports KHCommonControls
Imports DevExpress.Xpf.Printing
Imports KHDocTextHandler
Imports EvlaVel.DbUtility
Imports KHAzureFunctions.AzureModels
Imports KHAzureFunctions
Imports DevExpress.Xpf.Grid
Imports System.Threading
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.RichEdit
Imports DevProject.Controls.Calculator
Imports System.Windows
Imports System.Windows.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

    Private Const nDesignWidth As Integer = 800
    Private Const nDesignHeight As Integer = 660

#Region " Variables & Properties "

    Private msCurrentMatterCode As String
    ''' <summary>
    ''' As an Integer this starts at 0 rather than Nothing.
    ''' </summary>
    Private CurrentGroupId As Integer

    Private _OtherContactDetailsInitials As String
    Private _OtherContactDetailsFullName As String
    Private _OtherContactDetailsHomePhone As String
    Private _OtherContactDetailsFWorkPhone As String

    Private _OtherContactDetailsMobile As String


    Private _OtherContactDetailsFirstName As String
    Private _OtherContactDetailsSurname As String

    Private _OtherContactDetailsSalutation As String

    Private _OtherContactDetailsPPSNumber As String

    Private _OtherContactDetailsTitle As String
    Private _OtherContactDetailsAddress As String
    Private _OtherContactDetailsEamilAddress As String
    ''' <summary>
    ''' Dates here are held as String, so the field type enforces no date format or range. An empty
    ''' or Nothing value is possible and must be handled wherever it is parsed.
    ''' </summary>
    Private _OtherContactDetailsDOB As String
    Private _OtherContactDetailsMarriageDate As String
    Private _OtherContactDetailsOccupation As String

    Private _OtherContactDetailsDateofDeath As String

    Private _OtherContactDetailsMaritalStatus As String
    Private _OtherContactDetailsFaxNumber As String

    Private _OtherContactDetailsPostalCode As String

    Private _OtherContactDetailsCounty As String

    ''' <summary>
    ''' This starts as False for each new window instance.
    ''' </summary>
    Private mbLoading As Boolean
    Private _OfficersName As String
    Private _CoSecretary As String
    ''' <summary>
    ''' Appointment and resignation dates are Strings too, so ordering between them is not enforced
    ''' by type.
    ''' </summary>
    Private _DateAppointed As String
    Private _DateResigned As String
    Private _ContactOfficer As String
    Private _RecordId As String

#End Region

    ''' <summary>
    ''' This field has the same type as this window but is a separate field. It starts as Nothing,
    ''' so it refers to the current window only if Me is assigned to it.
    ''' </summary>
    Friend WithEvents MaintainContacts As ClientContactWindow
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents oDlg As DevProject.Controls.DialogControl
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents gClientHeaderInfo As System.Windows.Controls.Grid
    Friend WithEvents txtEnvelopeName As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents dbContact As DXTabControl
    Friend WithEvents tbGeneral As DXTabItem
    Friend WithEvents gGeneral As System.Windows.Controls.Grid
    Friend WithEvents txtSalutation As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtMainContact As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtTelephone As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtFaxNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtMobileNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtSecondaryEmail As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtOtherRef As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtPPSNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkFeeEarner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtSpousePPS As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtVATno As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkTaxType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtPostalCode As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtCounty As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtDXAddress As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkNationality As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    ''' <summary>
    ''' PasswordBoxEdit masks the typed characters on screen; the value read from it is an ordinary
    ''' string.
    ''' </summary>
    Friend WithEvents txtWebPassword As DevExpress.Xpf.Editors.PasswordBoxEdit
    Friend WithEvents chkRemoteAccess As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkDisallowNewMatters As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIsCorporate As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIsStatement As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents tbClientContact As DXTabItem
    Friend WithEvents gClientContact As System.Windows.Controls.Grid
    Friend WithEvents gTVOtherDetails As TableView
    Friend WithEvents bInsert As BarButtonItem
    Friend WithEvents bChange As BarButtonItem
    Friend WithEvents bDelete As BarButtonItem
    Friend WithEvents bMail As BarButtonItem
    Friend WithEvents bMoveToTop As BarButtonItem
    Friend WithEvents bMoveUp As BarButtonItem
    Friend WithEvents bMoveDown As BarButtonItem
    Friend WithEvents bMoveToBottom As BarButtonItem
    Friend WithEvents btnInsertOtherContact As System.Windows.Controls.Button
    Friend WithEvents btnChangeOtherContact As System.Windows.Controls.Button
    Friend WithEvents btnDeleteOtherContact As System.Windows.Controls.Button
    Friend WithEvents tbNotes As DXTabItem
    Friend WithEvents gNotes As System.Windows.Controls.Grid
    Friend WithEvents txtNotes As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbMatters As DXTabItem
    Friend WithEvents gMatters As System.Windows.Controls.Grid
    Friend WithEvents gcMatters As GridControl
    Friend WithEvents txtCompositeBilling As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnSetCompositeBilling As System.Windows.Controls.Button
    Friend WithEvents tbCrossRef As DXTabItem
    Friend WithEvents gCrossRef As System.Windows.Controls.Grid
    Friend WithEvents gcTVCrossRef As TableView
    Friend WithEvents bbInsert As BarButtonItem
    Friend WithEvents bbChange As BarButtonItem
    Friend WithEvents bbDelete As BarButtonItem
    Friend WithEvents lkClientGroup As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents btnCrossRefInsert As System.Windows.Controls.Button
    Friend WithEvents btnCrossRefChange As System.Windows.Controls.Button
    Friend WithEvents btnCrossRefDelete As System.Windows.Controls.Button
    Friend WithEvents tbCategories As DXTabItem
    Friend WithEvents gCategories As System.Windows.Controls.Grid
    Friend WithEvents gcTVCategories As TableView
    Friend WithEvents bbiInsert As BarButtonItem
    Friend WithEvents bbiChange As BarButtonItem
    Friend WithEvents bbiDelete As BarButtonItem
    Friend WithEvents btnCategoryInsert As System.Windows.Controls.Button
    Friend WithEvents btnCategoryChange As System.Windows.Controls.Button
    Friend WithEvents btnCategoryDelete As System.Windows.Controls.Button
    Friend WithEvents tbCorporate As DXTabItem
    Friend WithEvents gCorporate As System.Windows.Controls.Grid
    Friend WithEvents dxgOfficers As GridControl
    Friend WithEvents dxgOfficerView As TableView
    Friend WithEvents bbOfficerInsert As BarButtonItem
    Friend WithEvents bbOfficerChange As BarButtonItem
    Friend WithEvents bbOfficerDelete As BarButtonItem
    Friend WithEvents txtRegisteredOffice As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnOfficersInsert As System.Windows.Controls.Button
    Friend WithEvents btnOfficersChange As System.Windows.Controls.Button
    ''' <summary>
    ''' This is a layout Grid that holds the liquidation controls, not a StackPanel.
    ''' </summary>
    Friend WithEvents spLiquidation As System.Windows.Controls.Grid
    Friend WithEvents deLiqDate As DatePicker
    Friend WithEvents deLastAnnualReturn As DatePicker
    Friend WithEvents txtCompanyRegistrationNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtCompanyWebsite As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtOfficerIntroducer As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkOfficerIntroFeeEarner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents tbPersonal As DXTabItem
    Friend WithEvents gPersonal As System.Windows.Controls.Grid
    Friend WithEvents ddDateofBirth As DatePicker
    Friend WithEvents lkMaritialStatus As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lblSpouse As System.Windows.Controls.Label
    Friend WithEvents txtSpouse As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lblDOM As System.Windows.Controls.Label
    Friend WithEvents ddDateofMarriage As DatePicker
    Friend WithEvents lblSpouseDOB As System.Windows.Controls.Label
    Friend WithEvents ddSpouseDOB As DatePicker
    Friend WithEvents chkIsSeparated As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents cmbHowSeparated As DevExpress.Xpf.Editors.ComboBoxEdit
    Friend WithEvents lblpartner As System.Windows.Controls.Label
    Friend WithEvents txtpartner As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents ddPartnerSince As DatePicker
    Friend WithEvents txtOccupation As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkOccupationType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lkIntroFeeEarner As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lkContactType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtIntroducer As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbLegalDetails As DXTabItem
    Friend WithEvents gLegalDetails As System.Windows.Controls.Grid
    Friend WithEvents txtEmployer As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtClientFolder As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbBillingDetails As DXTabItem
    Friend WithEvents gBillingDetails As System.Windows.Controls.Grid
    Friend WithEvents lkChargeArrangement As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents rbBillingTypeMonthly As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingTypeNormal As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingMethodTime As System.Windows.Controls.RadioButton
    Friend WithEvents rbBillingMethodCharge As System.Windows.Controls.RadioButton
    Friend WithEvents _radioOption1 As System.Windows.Controls.RadioButton
    Friend WithEvents _radioOption2 As System.Windows.Controls.RadioButton
    Friend WithEvents _radioOption3 As System.Windows.Controls.RadioButton
    Friend WithEvents _radioOption4 As System.Windows.Controls.RadioButton
    Friend WithEvents _radioOption5 As System.Windows.Controls.RadioButton
    Friend WithEvents chkChargeOutRateIndicator As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkShowRetired As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents gcTCClientChargeOutRateIndicator As TableView
    Friend WithEvents biInsert As BarButtonItem
    Friend WithEvents biChange As BarButtonItem
    Friend WithEvents biDelete As BarButtonItem
    ''' <summary>
    ''' Despite its prefix this is a layout Grid, not a Button, so it raises no Click event.
    ''' </summary>
    Friend WithEvents btnGroup As System.Windows.Controls.Grid
    Friend WithEvents btnAddClientChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnChangeClientChargeOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnDeleteClientOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnDeleteAllClientOutRateIndicator As System.Windows.Controls.Button
    Friend WithEvents btnAddExisting As System.Windows.Controls.Button
    Friend WithEvents tbPermission As DXTabItem
    Friend WithEvents gPermission As System.Windows.Controls.Grid
    Friend WithEvents gvPermission As GridControl
    Friend WithEvents tbvPermission As TableView
    ''' <summary>
    ''' Despite its prefix this is a GridColumn, not a CheckEdit, so CheckEdit members such as
    ''' IsChecked are not available on it.
    ''' </summary>
    Friend WithEvents chkIsInGroup As GridColumn
    Friend WithEvents chkApplyToNewMatters As DevExpress.Xpf.Editors.CheckEdit

End Class
