#Region "imports"
Imports KHDTSearchS.EvlavelSearch
Imports EvlavelData
Imports DevExpress.Xpf.Editors
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Xml.XPath

#End Region

<DesignerGenerated>
Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog, System.Windows.Markup.IComponentConnector
    ''' <summary>
    ''' String fields start as Nothing, not an empty string. Calling a member such as Trim or Length
    ''' on one before it is assigned throws.
    ''' </summary>
    Private Code As String
    ''' <summary>
    ''' At class level Dim declares a Private field, so these fields have the same access as the
    ''' ones marked Private.
    ''' </summary>
    Dim m_oGrid As System.Windows.Controls.Grid
    Dim OnEdit As Integer
    ''' <summary>
    ''' In VB.NET one As clause types every name in the list, so all three are String. The same
    ''' holds for the other multi-name declarations below.
    ''' </summary>
    Dim CaseCode As String
    ''' <summary>
    ''' All three are String and start as Nothing.
    ''' </summary>
    Private _Contype, TempTradingAddress, TempLegalAddress As String
    Private _connum As String
#Region "Form Properties"
#End Region ' Form Properties

    ''' <summary>
    ''' This field has the dialog's own type. Because it is WithEvents, any Handles clause on it
    ''' follows whatever instance is assigned here, and assigning Nothing detaches those handlers.
    ''' </summary>
    Friend WithEvents CaseAssociatesAdd As CaseAssociatesNameAdd
    
    ''' <summary>
    ''' Friend WithEvents fields are visible across the assembly and let handlers bind through
    ''' Handles clauses. Replacing the instance in one of these fields moves those handlers to the
    ''' new object.
    ''' </summary>
    Friend WithEvents gMain As System.Windows.Controls.Grid
    
    Friend WithEvents oDlg As DorreRa.DialogControl
    
    Friend WithEvents gBody As System.Windows.Controls.Grid
    
    Friend WithEvents lblSqn As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtSeq As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents cmbType As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    
    Friend WithEvents txtFullname As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtFirstName As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtSurName As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtSalutation As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtCompany As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtJobTitle As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAddress As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtCode As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtPhoneNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtFaxNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtHome As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtMobileNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtEmail As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtDXRel As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents chkNominated As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents txtCounty As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtPostalCode As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents Chk_Retired As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents txtOurCode As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents tbOurCode As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnPromptOurCode As System.Windows.Controls.Button
    
    Friend WithEvents btnClearOurCode As System.Windows.Controls.Button
    
    Friend WithEvents txtOtherReference As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtOurCodeIns As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents tbOurCodeIns As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnPromptOurCodeIns As System.Windows.Controls.Button
    
    Friend WithEvents btnClearOurCodeIns As System.Windows.Controls.Button
    
    Friend WithEvents txtInsuranceReference As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents chkAssociateForOtherSide As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents chkPublish As DevExpress.Xpf.Editors.CheckEdit
    
    ''' <summary>
    ''' This is a plain WPF TextBox, unlike the DevExpress TextEdit inputs, so its events and
    ''' properties are those of the WPF control.
    ''' </summary>
    Friend WithEvents gvCaseContact_Search As System.Windows.Controls.TextBox
    
    Friend WithEvents gvCaseContact_SearchClear As System.Windows.Controls.Grid
    
    Friend WithEvents dpAdd As System.Windows.Controls.Grid
    
    Friend WithEvents dpEdit As System.Windows.Controls.Grid
    
    Friend WithEvents dpDeleteContact As System.Windows.Controls.Grid
    
    Friend WithEvents dpAssign As System.Windows.Controls.Grid
    
    Friend WithEvents dpUnAssign As System.Windows.Controls.Grid
    
    Friend WithEvents gvCaseContact As DevExpress.Xpf.Grid.GridControl
    
    Friend WithEvents gvCaseContactView As DevExpress.Xpf.Grid.TableView
    
    Friend WithEvents bInsert As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bChange As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bDelete As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents txtAssName As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAssJobTitle As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAssPhone As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAssFax As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAssMobile As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtAssEmail As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtLegalName As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtLegalAddress As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents dteDateOFBirth As DatePicker
    
    Friend WithEvents cmbMaritalStatus As DevExpress.Xpf.Editors.ComboBoxEdit
    
    Friend WithEvents cmbGender As DevExpress.Xpf.Editors.ComboBoxEdit
    
    Friend WithEvents txtRelationship As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents dteMarriageDate As DatePicker
    
    Friend WithEvents dteDateSeparated As DatePicker
    
    Friend WithEvents chkDeceased As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents dteDeceased As DatePicker
    
    Friend WithEvents txtOccupation As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtWebAddress As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtArea As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtCompanyRegNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtPPSNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents chkTax As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents txtTown As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtVatNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtRecordNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents dteHearingDate As DatePicker
    
    Friend WithEvents txtTime As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents dteCommitalOrderService As DatePicker
    
    Friend WithEvents dteWarrentIssue As DatePicker
    
    Friend WithEvents dteCivilSummonsServiceDate As DatePicker
    
    Friend WithEvents dteCivilBillServiceDate As DatePicker
    
    Friend WithEvents dteSummarySummonsServiceDate As DatePicker
    
    Friend WithEvents dteInstallmentOrderDate As DatePicker
    
    ''' <summary>
    ''' WPF keeps radio buttons mutually exclusive only within one parent panel or one GroupName.
    ''' </summary>
    Friend WithEvents rdoOf As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoHave As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoTrading As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoRefPost As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoCompany As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoPerson As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoPrepaid As System.Windows.Controls.RadioButton
    
    Friend WithEvents rdoDelivered As System.Windows.Controls.RadioButton
    
    ''' <summary>
    ''' This is also a plain WPF TextBox rather than a DevExpress TextEdit.
    ''' </summary>
    Friend WithEvents gvOtherTypes_Search As System.Windows.Controls.TextBox
    
    Friend WithEvents gvOtherTypes_SearchClear As System.Windows.Controls.Grid
    
    Friend WithEvents dpAddTypes As System.Windows.Controls.Grid
    
    Friend WithEvents dpEditType As System.Windows.Controls.Grid
    
    Friend WithEvents dpDeleteType As System.Windows.Controls.Grid
    
    Friend WithEvents gvOtherTypes As DevExpress.Xpf.Grid.GridControl
    
    Friend WithEvents gvTVOtherTypes As DevExpress.Xpf.Grid.TableView
    
    Friend WithEvents bbInsert As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bbChange As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bbDelete As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents txtNote As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents gvOtherCaseInvolvements As DevExpress.Xpf.Grid.GridControl
    
    Friend WithEvents gvOtherCaseInvolvementsView As DevExpress.Xpf.Grid.TableView
    
    Friend WithEvents tbBankDetails As DevExpress.Xpf.Core.DXTabItem
    
    Friend WithEvents txtBankName As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtBankAddress As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtBankSortCode As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtBankAccNo As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtIBan As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtBic As DevExpress.Xpf.Editors.TextEdit
    
    Friend WithEvents txtEFTEmailAddress As DevExpress.Xpf.Editors.TextEdit
    
    ''' <summary>
    ''' The same WPF grouping rule applies to this set of radio buttons.
    ''' </summary>
    Friend WithEvents rbBOI As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbAIB As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbEBS As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbKBC As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbPTSB As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbULS As System.Windows.Controls.RadioButton
    
    Friend WithEvents rbother As System.Windows.Controls.RadioButton
    
    Friend WithEvents tbOtherDetails As DevExpress.Xpf.Core.DXTabItem
    
    Friend WithEvents dpAddUDF As System.Windows.Controls.Grid
    
    Friend WithEvents dpEditUDF As System.Windows.Controls.Grid
    
    Friend WithEvents dpDeleteUDF As System.Windows.Controls.Grid
    
    Friend WithEvents gcOtherDetails As DevExpress.Xpf.Grid.GridControl
    
    Friend WithEvents tvOtherDetails As DevExpress.Xpf.Grid.TableView
    
    ''' <summary>
    ''' These are WPF MenuItems, not DevExpress BarButtonItems like bInsert and bbInsert, so their
    ''' click events use the WPF event types.
    ''' </summary>
    Friend WithEvents bInsertUDF As System.Windows.Controls.MenuItem
    
    Friend WithEvents bChangeUDF As System.Windows.Controls.MenuItem
    
    Friend WithEvents bDeleteUDF As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportMenu As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportPDFMenu As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportExcelMenu As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportTxtMenu As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportRTFMenu As System.Windows.Controls.MenuItem
    
    Friend WithEvents lblErrMessage As System.Windows.Controls.TextBlock
    
    Friend WithEvents btn_Insert As System.Windows.Controls.Button
    
    Friend WithEvents btn_Close As System.Windows.Controls.Button
    
    Friend WithEvents gdBackground As System.Windows.Controls.Grid
    
    Friend WithEvents lbOtherTypeHeader As System.Windows.Controls.Grid
    
    Friend WithEvents lbOtherTypeHeaderLabel As System.Windows.Controls.TextBlock
    
    Friend WithEvents cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit
    
    Friend WithEvents btn_InsertType As System.Windows.Controls.Button
    
    Friend WithEvents btn_CloseType As System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean
End Class
