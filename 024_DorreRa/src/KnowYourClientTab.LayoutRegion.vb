Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class KnowYourClientTab
    Inherits UserControl

#Region " Layout "

#End Region

End Class
