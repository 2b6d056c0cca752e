Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars


Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

#Region "Property"

#End Region

#Region "Declarations"
#End Region

#Region "CaseAssociatesNameAdd"
#End Region

End Class
