Partial Public Class RibbonBarHome
    Inherits Global.System.Windows.Controls.UserControl
    Implements IRibbonBar

End Class
