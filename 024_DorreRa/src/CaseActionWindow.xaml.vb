Partial Public Class CaseActionWindow
    Inherits System.Windows.Window

End Class
