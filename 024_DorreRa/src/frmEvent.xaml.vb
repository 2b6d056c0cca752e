Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' WithEvents lets methods with a Handles clause receive events from the control held in
    ''' each field. Assigning a new instance to a field moves those handlers to it, and
    ''' assigning Nothing detaches them. lItemSubject itself is a grid row, not an input, so it
    ''' holds no value of the entry.
    ''' </summary>
    Friend WithEvents lItemSubject As System.Windows.Controls.RowDefinition
    Friend WithEvents btnCase As System.Windows.Controls.Button
    Friend WithEvents lblCaseDescription As System.Windows.Controls.TextBlock
    Friend WithEvents imgPriority As System.Windows.Controls.Image
    Friend WithEvents img As System.Windows.Controls.Image
    Friend WithEvents btnAction1 As System.Windows.Controls.Button
    Friend WithEvents lblActionDescription As System.Windows.Controls.TextBlock
    Friend WithEvents txtDueDate As KHCommonControls.DatePicker
    Friend WithEvents ctxMenu1 As System.Windows.Controls.ContextMenu
    Friend WithEvents TaskSubTab As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tabSubGeneral As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gGeneral_General As System.Windows.Controls.Grid
    Friend WithEvents lkFeeHandler As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtFeeHandler As System.Windows.Controls.TextBox
    Friend WithEvents lkTeam As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents tabSubEmail As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gGeneral_Email As System.Windows.Controls.Grid
    Friend WithEvents lblFrom As System.Windows.Controls.Label
    Friend WithEvents lblEmail As System.Windows.Controls.Label
    Friend WithEvents tabSubAppoinment As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gGeneral_Appointment As System.Windows.Controls.Grid
    Friend WithEvents txtStartTime As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtLocation As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtEndTime As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents cmbHiringType As DevExpress.Xpf.Editors.ComboBoxEdit
    Friend WithEvents tabSubCaller As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gGeneral_PhoneMessage As System.Windows.Controls.Grid
    Friend WithEvents txtTime As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents ctxMenu As System.Windows.Controls.ContextMenu
    Friend WithEvents TabProperty As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gProperties As System.Windows.Controls.Grid
    Friend WithEvents lkActionStatus As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lkFlag As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents lblActionStatus As System.Windows.Controls.TextBlock
    Friend WithEvents RaNone As System.Windows.Controls.RadioButton
    Friend WithEvents RaPublish As System.Windows.Controls.RadioButton
    Friend WithEvents RaExport As System.Windows.Controls.RadioButton
    Friend WithEvents RaAll As System.Windows.Controls.RadioButton
    ''' <summary>
    ''' RaCommunication is a CheckBox, unlike the Ra radio buttons around it. WPF radio grouping
    ''' never clears it, so it can be ticked alongside any one of them.
    ''' </summary>
    Friend WithEvents RaCommunication As System.Windows.Controls.CheckBox
    Friend WithEvents PHigh As System.Windows.Controls.RadioButton
    Friend WithEvents PNormal As System.Windows.Controls.RadioButton
    Friend WithEvents PLow As System.Windows.Controls.RadioButton
    ''' <summary>
    ''' These flags are CheckBoxes rather than radio buttons, so any mix of them can be set
    ''' together with whichever priority is chosen.
    ''' </summary>
    Friend WithEvents PMileStone As System.Windows.Controls.CheckBox
    Friend WithEvents PComplete As System.Windows.Controls.CheckBox
    Friend WithEvents PBillable As System.Windows.Controls.CheckBox
    Friend WithEvents PProcesseds As System.Windows.Controls.CheckBox
    Friend WithEvents PKYC As System.Windows.Controls.CheckBox
    Friend WithEvents GCategory As DevExpress.Xpf.Core.GroupFrame
    Friend WithEvents CAction As System.Windows.Controls.RadioButton
    Friend WithEvents CFixedDate As System.Windows.Controls.RadioButton
    Friend WithEvents CNote As System.Windows.Controls.RadioButton
    Friend WithEvents CAppoinment As System.Windows.Controls.RadioButton
    Friend WithEvents CReminder As System.Windows.Controls.RadioButton
    Friend WithEvents CEmail As System.Windows.Controls.RadioButton
    Friend WithEvents CDictation As System.Windows.Controls.RadioButton
End Class
