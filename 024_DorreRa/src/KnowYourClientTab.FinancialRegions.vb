Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Partial Public Class KnowYourClientTab
    Inherits UserControl
    Implements ICenterForm, IDisposable

#Region "FINANCIAL TAB"
#Region "FINANCIAL MONEY VALUES"
#Region "CLIENT GROUP"
#End Region
#End Region


#End Region
End Class
