Partial Public Class RibbonBarHome
    Inherits System.Windows.Controls.UserControl
    Implements IRibbonBar

End Class
