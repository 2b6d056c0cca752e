' Declares the named WPF and DevExpress controls of a dialog window as Friend WithEvents fields,
' so other parts of this partial class can reach them by name and handle their events with Handles
' clauses. The class is a System.Windows.Window that also implements IDialog, and this part holds
' only these control references.
Imports KeyhouseCOM
Imports KeyhouseRestAPIAdapter
Imports KeyhouseRestAPIAdapter.SAM4
Imports System.Xml.Serialization
Imports RepServDoc_KHapi
Imports KeyhouseRestAPIAdapter.Resources

Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Typed as this same dialog class, so Handles clauses can attach to the events of another
    ''' instance in the same way as to a control.
    ''' </summary>
    Friend WithEvents ChequeRequestSAM4 As ChequeRequestDialog

    Friend WithEvents gMain As System.Windows.Controls.Grid

    Friend WithEvents tcCheque As DevExpress.Xpf.Core.DXTabControl

    Friend WithEvents tbCheque As DevExpress.Xpf.Core.DXTabItem

    Friend WithEvents gBody As System.Windows.Controls.Grid

    Friend WithEvents gEditControls As System.Windows.Controls.Grid

    Friend WithEvents leBanks As System.Windows.Controls.TextBox

    Friend WithEvents leBanksDescription As System.Windows.Controls.TextBlock

    Friend WithEvents chkEFTViewbox As System.Windows.Controls.Viewbox

    ''' <summary>
    ''' A CheckBox's IsChecked is Nullable(Of Boolean), so code reading it must treat Nothing as
    ''' well as True and False.
    ''' </summary>
    Friend WithEvents chkEFTYorN As System.Windows.Controls.CheckBox

    ''' <summary>
    ''' The program's date field, so EditValue is nullable and is Nothing when cleared.
    ''' </summary>
    Friend WithEvents deRequestDate As KHCommonControls.DatePicker

    Friend WithEvents txtValue As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents chkClientPayment As System.Windows.Controls.CheckBox

    Friend WithEvents txtClientCode As DevExpress.Xpf.Editors.TextEdit

    ''' <summary>
    ''' This is an Image, not a Button, and has no Click event, so any clear action must be handled
    ''' through its mouse events.
    ''' </summary>
    Friend WithEvents btnClearCode As System.Windows.Controls.Image

    Friend WithEvents btnSelectContact As System.Windows.Controls.Button

    Friend WithEvents txtNotes As System.Windows.Controls.TextBox

    ''' <summary>
    ''' As a LookUpEdit, the selected value comes through EditValue as an Object, not as typed text.
    ''' </summary>
    Friend WithEvents txtMatterCode As DevExpress.Xpf.Grid.LookUp.LookUpEdit

    Friend WithEvents tbClientName As System.Windows.Controls.TextBlock

    Friend WithEvents tbMatterDescription As System.Windows.Controls.TextBlock

    Friend WithEvents tbClientOrDeposit As System.Windows.Controls.TextBlock

    Friend WithEvents chkOnceOffPayment As System.Windows.Controls.CheckBox

    Friend WithEvents tbOutlayCode As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Its type is MyLookupControl, unlike the standard WPF or DevExpress types of the other
    ''' fields.
    ''' </summary>
    Friend WithEvents leOutlayCodes As MyLookupControl

    Friend WithEvents tbOutlayBalance As System.Windows.Controls.TextBlock

    Friend WithEvents txtOutlayAccount As System.Windows.Controls.TextBox

    Friend WithEvents tbClientCurAccount As System.Windows.Controls.TextBlock

    Friend WithEvents txtClientCurAccount As System.Windows.Controls.TextBox

    Friend WithEvents tbClientCurAdjusted As System.Windows.Controls.TextBlock

    Friend WithEvents txtClientCurAdjusted As System.Windows.Controls.TextBox

    Friend WithEvents gButtons As System.Windows.Controls.Grid

    Friend WithEvents btnPrint As System.Windows.Controls.Button

    Friend WithEvents lblError As System.Windows.Controls.Label

    Friend WithEvents btnOk As System.Windows.Controls.Button

    Friend WithEvents btnCancel As System.Windows.Controls.Button

    Friend WithEvents gReleaseControls As System.Windows.Controls.Grid

    Friend WithEvents chkNotifyRelease As System.Windows.Controls.CheckBox

    Friend WithEvents btnRelease As System.Windows.Controls.Button

    Friend WithEvents btnReturn As System.Windows.Controls.Button

    Friend WithEvents tbLog As DevExpress.Xpf.Core.DXTabItem

    Friend WithEvents gLog As System.Windows.Controls.Grid

    ''' <summary>
    ''' A DevExpress GridControl, so the log rows it displays come from whatever is assigned to its
    ''' ItemsSource.
    ''' </summary>
    Friend WithEvents dxgLog As DevExpress.Xpf.Grid.GridControl

    Friend WithEvents gStatusbar As System.Windows.Controls.Grid

End Class
