Imports System.Windows.Controls.Primitives
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Editors
Imports System.Drawing
Imports System.Windows

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window

End Class
