Option Explicit On

Imports System.Windows.Controls
Imports EvlavelData
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Editors

Partial Public Class MyOverviewLink
    Inherits UserControl
    Implements ICenterForm
#Region "Fields"

    'Admin hours per month and admin hours per year

    'Draft Invoice And WIP

#End Region

End Class
