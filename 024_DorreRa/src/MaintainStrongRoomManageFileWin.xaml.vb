Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every control field is declared WithEvents, so Handles clauses in this class bind to it;
    ''' assigning a new instance moves those handlers to that object, and assigning Nothing detaches
    ''' them. Friend makes each one reachable from any code in the assembly.
    ''' </summary>
    Friend WithEvents MaintainStrongRoomManageFileWin As DorreRa.MaintainStrongRoomManageFileWindow
    ''' <summary>
    ''' Renaming any of these fields breaks every Handles clause and markup name that refers to it.
    ''' </summary>
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents oDlg As DorreRa.DialogControl
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents tbManageFiles As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tbManageFilesGeneral As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents spManageFilesGeneral As System.Windows.Controls.Grid
    Friend WithEvents chkNeedsAttention As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' Typed as an Image rather than a Button, so it raises no Click event; any handler bound to it
    ''' must use mouse events such as MouseLeftButtonUp.
    ''' </summary>
    Friend WithEvents btnClearCode As System.Windows.Controls.Image
    Friend WithEvents btnSelectContact As System.Windows.Controls.Button
    Friend WithEvents btnMatterCodeClear As System.Windows.Controls.Button
    Friend WithEvents txtDescription As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lblBoxNo As System.Windows.Controls.Label
    Friend WithEvents txtBoxNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtSearchCode As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' DatePicker is the only control type written here without a namespace, so which class it
    ''' resolves to depends on the imports in effect for this file; the same holds for every other
    ''' DatePicker field below.
    ''' </summary>
    Friend WithEvents txtEntryDate As DatePicker
    Friend WithEvents txtDestroyDate As DatePicker
    ''' <summary>
    ''' WPF clears the other radio button only when both share a GroupName or the same parent panel;
    ''' otherwise open and closed could both end up checked.
    ''' </summary>
    Friend WithEvents rbIsFileOpen As System.Windows.Controls.RadioButton
    Friend WithEvents rbIsFileClose As System.Windows.Controls.RadioButton
    Friend WithEvents txtCloseDate As DatePicker
    Friend WithEvents txtCloseFileNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtDeedsAddress As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents chkAccountable As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents tbDate As System.Windows.Controls.TextBlock
    Friend WithEvents txtDeedsDate As DatePicker
    Friend WithEvents tbDueDate As System.Windows.Controls.TextBlock
    Friend WithEvents txtDueDate As DatePicker
    Friend WithEvents tbComment As System.Windows.Controls.TextBlock
    Friend WithEvents txtDeedsComment As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbPropertyOwner As System.Windows.Controls.TextBlock
    Friend WithEvents txtDeedsPropertyOwner As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbFromWhom As System.Windows.Controls.TextBlock
    Friend WithEvents tbToWhom As System.Windows.Controls.TextBlock
    Friend WithEvents txtWillTestator As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtWillTestatorAddress As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtWillDate As DatePicker
    Friend WithEvents txtWillEstate As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtDeceasedDate As DatePicker
    Friend WithEvents txtWillExecutor1 As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtWillExecutorAddress1 As DevExpress.Xpf.Editors.TextEdit
End Class
