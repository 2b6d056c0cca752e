Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports DevExpress.Xpf.Docking.VisualElements
Imports DevExpress.Utils

Partial Public Class CaseActionWindow : Inherits Window : Implements IDialog

End Class
