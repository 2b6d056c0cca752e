Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl

End Class
