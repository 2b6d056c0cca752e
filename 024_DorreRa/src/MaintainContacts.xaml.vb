Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

End Class
