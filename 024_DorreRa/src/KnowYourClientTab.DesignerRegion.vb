#Region "Imports"

Imports DevExpress.Data
Imports DevExpress.Export
Imports DevExpress.Printing.Core
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports EvlavelCOM
Imports DorreRa.ClientOverrides
Imports KHKYC
Imports KHTables
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

#End Region

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm


#Region "Designer"


#End Region

End Class
