Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window
    Implements ICenterForm, IDialog

End Class
