Imports System.Data.SqlClient
Imports EvlavelData
Imports Microsoft.Win32
Imports KHCommonClass.clsDefaultValues
Imports System.Windows.Markup
Imports DevExpress.Xpf.Grid

Partial Public Class SystemConfigurationDialog

    Inherits System.Windows.Window
    Implements IDialog

End Class
