Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' WithEvents lets handler methods in the other part of this partial class attach with a
    ''' Handles clause naming the field, so renaming a field here breaks each such clause. Assigning
    ''' a different control to a field moves those handlers from the old control to the new one.
    ''' </summary>
    Friend WithEvents txtWillExecutor2 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtWillExecutorAddress2 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtWillExecutor3 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtWillExecutorAddress3 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtWillExecutor4 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtWillExecutorAddress4 As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents tbManageFilesItemHistroy As DevExpress.Xpf.Core.DXTabItem

    Friend WithEvents dxgItemHistory As DevExpress.Xpf.Grid.GridControl

    Friend WithEvents tbManageFilesItemDiary As DevExpress.Xpf.Core.DXTabItem

    Friend WithEvents dxgTVDiary As DevExpress.Xpf.Grid.TableView

    Friend WithEvents gStrongRoomDiaryMaintenance As System.Windows.Controls.Grid

    Friend WithEvents btnDiaryInsert As System.Windows.Controls.Button

    Friend WithEvents btnDiaryChange As System.Windows.Controls.Button

    Friend WithEvents btnDiaryDelete As System.Windows.Controls.Button

    Friend WithEvents lblClientName As System.Windows.Controls.Label

    Friend WithEvents txtClientAddress As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtTelephone As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtFaxNo As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtEmail As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtPrincipal As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtFeeEarner As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtPPSNo As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtOtherRef As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtOccupation As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtIntroducer As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtIntroFE As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents txtNationality As DevExpress.Xpf.Editors.TextEdit

    Friend WithEvents chkIsCorporate As DevExpress.Xpf.Editors.CheckEdit

    Friend WithEvents chkInActive As DevExpress.Xpf.Editors.CheckEdit

    Friend WithEvents tabAttachment As DevExpress.Xpf.Core.DXTabItem

    Friend WithEvents AttachmentView As DevExpress.Xpf.Grid.TableView

    ''' <summary>
    ''' The menu items are WithEvents too, so their Click handlers can use Handles without wiring in
    ''' code.
    ''' </summary>
    Friend WithEvents cmMenu As System.Windows.Controls.ContextMenu

    Friend WithEvents bAddFolder As System.Windows.Controls.MenuItem

    Friend WithEvents bAddDocument As System.Windows.Controls.MenuItem

    Friend WithEvents bAddLinkDocument As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' Friend makes each control reachable from any code in the assembly, not only from this
    ''' window.
    ''' </summary>
    Friend WithEvents lblError As System.Windows.Controls.TextBlock

    Friend WithEvents btnManageFileItemCancel As System.Windows.Controls.Button

    ''' <summary>
    ''' A Popup shows its content only while IsOpen is True, and that content is drawn above the
    ''' window on its own surface.
    ''' </summary>
    Friend WithEvents PopupIn As System.Windows.Controls.Primitives.Popup

    Friend WithEvents lblItemCode As System.Windows.Controls.Label

    Friend WithEvents lblByWho As System.Windows.Controls.Label

    Friend WithEvents lblForWho As System.Windows.Controls.Label

    Friend WithEvents lblOutDate As System.Windows.Controls.Label

    Friend WithEvents lblOutTime As System.Windows.Controls.Label

    Friend WithEvents lblInDate As System.Windows.Controls.Label

    Friend WithEvents lblInTime As System.Windows.Controls.Label

    Friend WithEvents lblComment As System.Windows.Controls.TextBlock

    Friend WithEvents btnCancle As System.Windows.Controls.Button

End Class
