Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Data
Imports System.Windows.Markup

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window
    Implements IDialog

End Class
