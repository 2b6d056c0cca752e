Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

Partial Public Class CaseAssociateWindow
    Inherits System.Windows.Window

#Region "Declerations"
    ''' <summary>
    ''' WithEvents is needed for any Handles clause on these fields, and those clauses bind by
    ''' exact name, so renaming a field here breaks its handlers. Assigning a new control to one
    ''' of these fields detaches the handlers from the old control and attaches them to the new
    ''' one.
    ''' </summary>
    Friend WithEvents txtFullname As TextEdit
    Friend WithEvents txtFirstName As TextEdit
    Friend WithEvents txtSurName As TextEdit
    Friend WithEvents txtSalutation As TextEdit
    Friend WithEvents txtCompany As TextEdit
    Friend WithEvents txtJobTitle As TextEdit
    Friend WithEvents txtAddress As TextEdit
    Friend WithEvents txtCode As TextEdit
    Friend WithEvents txtPhoneNo As TextEdit
    Friend WithEvents txtFaxNo As TextEdit
    Friend WithEvents txtHome As TextEdit
    Friend WithEvents txtMobileNo As TextEdit
    Friend WithEvents txtEmail As TextEdit
    Friend WithEvents txtDXRel As TextEdit
    Friend WithEvents txtCounty As TextEdit
    Friend WithEvents txtPostalCode As TextEdit
    Friend WithEvents Chk_Retired As CheckEdit
    ''' <summary>
    ''' This search box and its clear control are plain WPF types, not DevExpress editors.
    ''' </summary>
    Friend WithEvents gvCaseContact_Search As System.Windows.Controls.TextBox
    ''' <summary>
    ''' A Grid has no Click event, so a clear action on this control has to come from mouse
    ''' events.
    ''' </summary>
    Friend WithEvents gvCaseContact_SearchClear As System.Windows.Controls.Grid
    Friend WithEvents gvCaseContact As GridControl
    Friend WithEvents gvTVCaseContact As TableView
    Friend WithEvents bInsert As BarButtonItem
    Friend WithEvents bChange As BarButtonItem
    Friend WithEvents bDelete As BarButtonItem
    Friend WithEvents dpAddContact As System.Windows.Controls.Grid
    Friend WithEvents dpEditContact As System.Windows.Controls.Grid
    Friend WithEvents dpDeleteContact As System.Windows.Controls.Grid
    Friend WithEvents txtLegalName As TextEdit
    Friend WithEvents txtLegalAddress As TextEdit
    Friend WithEvents dteDateOFBirth As DatePicker
    Friend WithEvents cmbMaritalStatus As ComboBoxEdit
    Friend WithEvents cmbGender As ComboBoxEdit
    Friend WithEvents dteMarriageDate As DatePicker
    Friend WithEvents dteDateSeparated As DatePicker
    Friend WithEvents chkDeceased As CheckEdit
    Friend WithEvents dteDeceased As DatePicker
    Friend WithEvents txtOccupation As TextEdit
    Friend WithEvents txtWebAddress As TextEdit
    Friend WithEvents txtArea As TextEdit
    Friend WithEvents txtPPSNo As TextEdit
    Friend WithEvents chkTax As CheckEdit
    Friend WithEvents txtTown As TextEdit
    Friend WithEvents gvOtherTypes_Search As System.Windows.Controls.TextBox
    Friend WithEvents gvOtherTypes_SearchClear As System.Windows.Controls.Grid
    Friend WithEvents dpAddTypes As System.Windows.Controls.Grid
    Friend WithEvents dpEditType As System.Windows.Controls.Grid
    Friend WithEvents dpDeleteType As System.Windows.Controls.Grid
    Friend WithEvents gvOtherTypes As GridControl
    Friend WithEvents gvTVOtherTypes As TableView
    ''' <summary>
    ''' These differ from bInsert, bChange and bDelete only by the extra b, so check which grid
    ''' a handler belongs to before editing it.
    ''' </summary>
    Friend WithEvents bbInsert As BarButtonItem
    Friend WithEvents bbChange As BarButtonItem
    Friend WithEvents bbDelete As BarButtonItem
    Friend WithEvents txtNote As TextEdit
    Friend WithEvents gvOtherCaseInvolvements As GridControl
    Friend WithEvents gvOtherCaseInvolvementsView As TableView
    Friend WithEvents tbBankDetails As DXTabItem
    Friend WithEvents txtBankName As TextEdit
    Friend WithEvents txtBankAddress As TextEdit
    Friend WithEvents txtBankSortCode As TextEdit
    Friend WithEvents txtBankAccNo As TextEdit
    Friend WithEvents txtIBan As TextEdit
    Friend WithEvents txtBic As TextEdit
#End Region

End Class
