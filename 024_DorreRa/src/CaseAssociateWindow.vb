#Region "Imports"

Imports DevExpress.Xpf
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.Grid

Imports EvlavelData
Imports Oyez = LanneVan.OyezData

#End Region

#Region "CaseAssociateWindow"

Partial Public Class CaseAssociateWindow
    Inherits System.Windows.Window

End Class

#End Region
