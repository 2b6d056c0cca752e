Imports System.Windows

Partial Public Class AssociateOtherDetailAddWindow
    Inherits Window
End Class
