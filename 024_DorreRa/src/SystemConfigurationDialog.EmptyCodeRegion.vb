Imports DevExpress.Xpf.Grid
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Core
Imports System.Windows.Threading

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window

#Region " Code "

#End Region

End Class
