Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window

End Class
