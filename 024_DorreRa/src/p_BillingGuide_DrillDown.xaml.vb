Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window

#Region "Controls"

#End Region

End Class
