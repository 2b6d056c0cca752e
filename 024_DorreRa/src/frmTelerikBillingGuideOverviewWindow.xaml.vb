Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window

End Class
