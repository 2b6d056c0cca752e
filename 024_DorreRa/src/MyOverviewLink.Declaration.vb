Imports System.Windows.Controls

Partial Public Class MyOverviewLink
    Inherits UserControl
    Implements ICenterForm, IDisposable

End Class
