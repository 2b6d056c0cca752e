Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Partial Public Class SystemConfigurationDialog
    Inherits Window

End Class
