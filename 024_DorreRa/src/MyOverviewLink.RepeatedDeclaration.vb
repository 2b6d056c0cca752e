Imports System.Windows.Threading
Imports DevExpress.Xpo
Imports EvlavelData
Imports DevExpress.Xpf.Core
Imports KHCaseImport
Imports DevExpress.Data.Filtering
Imports KHWPF
Imports KHSkins
Imports KHFlows

Partial Public Class MyOverviewLink
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable

End Class
