Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Declared WithEvents so Handles clauses can bind to these fields. Assigning a new control to
    ''' a field moves its handlers to that control, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents btnApplyToAllMatters As System.Windows.Controls.Button
    Friend WithEvents tbBankDetails As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gBankDetails As System.Windows.Controls.Grid
    Friend WithEvents txtBankName As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBankAddress As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBankSortCode As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBankAccNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtIBan As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtBic As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtEFTEmailAddress As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents rbBOI As System.Windows.Controls.RadioButton
    Friend WithEvents rbAIB As System.Windows.Controls.RadioButton
    Friend WithEvents rbEBS As System.Windows.Controls.RadioButton
    Friend WithEvents rbKBC As System.Windows.Controls.RadioButton
    Friend WithEvents rbPTSB As System.Windows.Controls.RadioButton
    Friend WithEvents rbULS As System.Windows.Controls.RadioButton
    Friend WithEvents rbother As System.Windows.Controls.RadioButton
    Friend WithEvents tbPrintLedgerCosts As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gPrintLedgerCosts As System.Windows.Controls.Grid
    Friend WithEvents dxgPrintLedgerCosts As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents gcTVPrintLedgerCosts As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Each print ledger cost action has both a bar item here and a button below. Handles clauses
    ''' bind per field, so a handler on one does not fire for the other.
    ''' </summary>
    Friend WithEvents bbPrintLedgerCostsInsert As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbPrintLedgerCostsChange As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bbPrintLedgerCostsDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btnPrintLedgerCostsInsert As System.Windows.Controls.Button
    Friend WithEvents btnPrintLedgerCostsChange As System.Windows.Controls.Button
    Friend WithEvents btnPrintLedgerCostsDelete As System.Windows.Controls.Button
    Friend WithEvents btnSave As System.Windows.Controls.Button
    Friend WithEvents btnCancel As System.Windows.Controls.Button
End Class
