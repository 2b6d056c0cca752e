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


    ''' <summary>
    ''' Declared WithEvents so handlers can attach through Handles clauses that name these fields.
    ''' Renaming a field breaks those clauses. Assigning a new instance moves the handlers to it and
    ''' detaches them from the old one.
    ''' </summary>
    Friend WithEvents dpPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionNote As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bviaOutlook As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bCreateOutlookTask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionEmail As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionEmailTemplate As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bTakeAction As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' The priority items are check items, so each keeps its own checked state. This declaration
    ''' alone does not make them mutually exclusive.
    ''' </summary>
    Friend WithEvents bHigh As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents bNormal As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents bLow As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents bAddAction As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bUpdateAction As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddAttachment As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddLinktoFolder As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bChangeAttachment As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteAction As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bPrecedent As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bCut As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bcopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bpaste As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bHistory As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bLogRegisteredPost As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddDocument As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddLinkDocument As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyDocument As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteDocument As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bSave As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bGenerateSDLT As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' bAddFolder is a sub-item, so it opens a menu of further items rather than running a command
    ''' itself.
    ''' </summary>
    Friend WithEvents bAddFolder As DevExpress.Xpf.Bars.BarSubItem
    Friend WithEvents rcAction As DevExpress.Xpf.Ribbon.RibbonControl
    Friend WithEvents ActionRibbonPage As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents GdefaultAction As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents gAssignments As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents SDLT As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents GAttachment As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents GSave As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tasktab As DXTabControl
    Friend WithEvents TabGeneral As DXTabItem
End Class
