Imports DevExpress.Xpf.Scheduler
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Core
Imports DevExpress.XtraPrinting

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

End Class
