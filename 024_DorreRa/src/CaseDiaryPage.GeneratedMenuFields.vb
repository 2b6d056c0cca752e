Option Strict On
Option Explicit On

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, System.IDisposable, ICanGoBack, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    ''' <summary>
    ''' Friend WithEvents lets Handles clauses anywhere in this partial class bind to the grid
    ''' view's events, and assigning a different TableView to the field moves those handlers from
    ''' the old view to the new one.
    ''' </summary>
    Friend WithEvents dxgTaskView As DevExpress.Xpf.Grid.TableView
    
    ''' <summary>
    ''' Declared Friend rather than Private, so other code in the same assembly can read or replace
    ''' this menu; a replacement carries any Handles-bound handlers over to the new instance.
    ''' </summary>
    Friend WithEvents cmMenu As System.Windows.Controls.ContextMenu
    
    ''' <summary>
    ''' All the MenuItem fields from here down share one type, so a single handler can list several
    ''' of them in its Handles clause and tell them apart by its sender argument.
    ''' </summary>
    Friend WithEvents binsert As System.Windows.Controls.MenuItem
    
    Friend WithEvents bAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bNote As System.Windows.Controls.MenuItem
    
    Friend WithEvents bAppointment As System.Windows.Controls.MenuItem
    
    Friend WithEvents bviaOutlook As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPhMsg As System.Windows.Controls.MenuItem
    
    Friend WithEvents bModifyAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bDeleteAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bEmailActionHead As System.Windows.Controls.MenuItem
    
    Friend WithEvents bEmailAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bEmailActionTemplate As System.Windows.Controls.MenuItem
    
    Friend WithEvents bcopy As System.Windows.Controls.MenuItem
    
    Friend WithEvents bpaste As System.Windows.Controls.MenuItem
    
    Friend WithEvents bcopyto As System.Windows.Controls.MenuItem
    
    Friend WithEvents bmoveto As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmPasteDocs As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmPasteDocsToAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmPasteDocsToCase As System.Windows.Controls.MenuItem
    
    Friend WithEvents bGenerateDocs As System.Windows.Controls.MenuItem
    
    Friend WithEvents bUpdateAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPlayDictation As System.Windows.Controls.MenuItem
    
    Friend WithEvents bHoldCompleteActionDate As System.Windows.Controls.MenuItem
    
    Friend WithEvents bCreateOutlookTask As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPushAction As System.Windows.Controls.MenuItem
    
    ''' <summary>
    ''' A WithEvents field raises nothing until it is assigned, so any handler bound with Handles to
    ''' this item stays silent while the field is Nothing.
    ''' </summary>
    Friend WithEvents bToDate As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPlus7Days As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPlus14Days As System.Windows.Controls.MenuItem
    
    Friend WithEvents bPlus31Days As System.Windows.Controls.MenuItem
    
    Friend WithEvents bShowAssignments As System.Windows.Controls.MenuItem
    
    Friend WithEvents bAssignAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bTakeAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bMileStoneAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bAlarmAction As System.Windows.Controls.MenuItem
    
    Friend WithEvents bAlarmCase As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExport As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportPDF As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportExcel As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportTxt As System.Windows.Controls.MenuItem
    
    Friend WithEvents bExportRTF As System.Windows.Controls.MenuItem
    
    Friend WithEvents gWait As System.Windows.Controls.Grid
    
    ''' <summary>
    ''' A WPF GridSplitter resizes the rows or columns beside it within its parent Grid, so what it
    ''' resizes depends on where it sits in that Grid's layout.
    ''' </summary>
    Friend WithEvents AttachmentSplitter As System.Windows.Controls.GridSplitter
    
    ''' <summary>
    ''' As a WithEvents field, like gWait, this Grid can be reached directly by code rather than
    ''' found by name.
    ''' </summary>
    Friend WithEvents gAttachWPF As System.Windows.Controls.Grid
End Class
