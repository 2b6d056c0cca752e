Imports System.Windows.Controls

Partial Public Class CaseDiaryPage
    Inherits UserControl

End Class
