Imports System.Security.Permissions
Imports DevExpress.Xpf.Grid

Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

    Friend WithEvents rb1 As System.Windows.Controls.RadioButton
    Friend WithEvents rb2 As System.Windows.Controls.RadioButton
    Friend WithEvents rb3 As System.Windows.Controls.RadioButton
    Friend WithEvents rb4 As System.Windows.Controls.RadioButton
    Friend WithEvents rb5 As System.Windows.Controls.RadioButton

End Class
