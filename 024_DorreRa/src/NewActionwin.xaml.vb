Imports KHCommonControls
Imports System.Data.SqlClient
Imports EvlavelData
Imports System.Windows.Threading
Imports KH_Report
Imports KHLitera
Imports System.Xml.Serialization
Imports KHCaseImport
Imports DevExpress.Xpf.Editors
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraScheduler.Outlook
Imports DevExpress.XtraScheduler.Outlook.Export
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Core

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog


End Class
