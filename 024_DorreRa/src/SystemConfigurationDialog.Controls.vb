' Declares this window's tab item and checkbox as WithEvents fields, so Handles clauses can attach
' to their events.
Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    Friend WithEvents tbEvlavelOptions As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents chkAutoGenerateStrongroomItemCode As System.Windows.Controls.CheckBox
End Class
