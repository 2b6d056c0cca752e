Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

Partial Public Class CaseAssociateWindow
    Inherits System.Windows.Window

#Region "Declerations"
#End Region

End Class
