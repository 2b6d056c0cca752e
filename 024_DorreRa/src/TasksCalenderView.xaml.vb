Option Strict Off
Option Explicit On
Imports DorreRa.EvlavelData
Imports DorreRa.EvlavelData.KHTasks
Imports DorreRa.ContactsEvents
Imports DorreRa.KHCommonControls
Imports System.Windows
Imports KHCommonControls.KHIcon
Imports DorreRa.KHSecurity
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core

Imports DevExpress.Xpf.Scheduler
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Editors.Filtering
Imports DevExpress.Xpf.Editors.Settings
Imports System.Windows.Controls
Imports KHSecurity

Imports System.Windows.Threading
Imports KHCommonControls
Imports System.Windows.Markup
Imports KHPreviewControl
Imports System.Threading

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable


    Private WithEvents dtOpenDoc As System.Windows.Forms.Timer
    Private WithEvents dtGenerateDoc As System.Windows.Forms.Timer
    Private WithEvents dtPrintDoc As System.Windows.Forms.Timer

    Private WithEvents dtPlayDication As System.Windows.Forms.Timer

    Private WithEvents dtOutlook As System.Windows.Forms.Timer

    Private WithEvents dtShowAssignments As System.Windows.Forms.Timer

    Private WithEvents dtAssginAction As System.Windows.Forms.Timer
    Private WithEvents dtAlarmCase As System.Windows.Forms.Timer
    Private WithEvents dtAlarmAction As System.Windows.Forms.Timer
    Private WithEvents dtDiarySelectedItemChanged As System.Windows.Forms.Timer

    Private WithEvents dtAttachmentLoad As System.Windows.Forms.Timer

    Private WithEvents dtFetchActions As System.Windows.Forms.Timer


    Private mbLoading As Boolean
    Private nPreviewRow As Integer
    ''' <summary>
    ''' Declared Const, so this value is fixed when compiled and cannot be changed at run time.
    ''' </summary>
    Private Const mnPreviewColumn As Integer = 1

    ''' <summary>
    ''' An untyped ArrayList, so its items come back as Object and the compiler does not check what
    ''' is stored.
    ''' </summary>
    Private FidList As System.Collections.ArrayList
    Private strSelectedTaskType As String

    ''' <summary>
    ''' Shared, so every open instance of this view reads and writes the same value; setting it from
    ''' one calendar changes it for all others.
    ''' </summary>
    Public Shared Property status As String
#Region "Preview Control"

    Private dtPreviewAttachment As DataTable

#End Region
    Private disposedValue As Boolean

    ''' <summary>
    ''' These control fields are Friend WithEvents so that Handles clauses in this class can bind to
    ''' them and other code in the assembly can reach them. Replacing one at run time moves its
    ''' handlers to the new control.
    ''' </summary>
    Friend WithEvents gMainContainer As System.Windows.Controls.Grid
    
    Friend WithEvents gCenterPanelWPF As System.Windows.Controls.Grid
    
    Friend WithEvents gDiaryWPF As System.Windows.Controls.Grid
    
    Friend WithEvents bdrDiary As System.Windows.Controls.Border
    
    Friend WithEvents barManager As DevExpress.Xpf.Bars.BarManager
    
    Friend WithEvents lblTaskMode As System.Windows.Controls.Label
    
    Friend WithEvents lblTeamMode As System.Windows.Controls.Label
    
    Friend WithEvents chkOutStandingOnly As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents ChkAction As DevExpress.Xpf.Editors.ComboBoxEdit
    
    Friend WithEvents SPDate As System.Windows.Controls.StackPanel
    
    Friend WithEvents lblFromDate As System.Windows.Controls.Label
    
    Friend WithEvents dtFromDate As DevExpress.Xpf.Editors.DateEdit
    
    Friend WithEvents lblToDate As System.Windows.Controls.Label
    
    Friend WithEvents dtToDate As DevExpress.Xpf.Editors.DateEdit
    
    Friend WithEvents barBack As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    
    Friend WithEvents barNext As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    
    Friend WithEvents bAddNew As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents bAppointment As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bAction As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bReminder As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bCourtDate As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bCriticalDate As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bStatueDate As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bModifyTask As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bDeleteTask As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bOpenDocument As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bGenerateDocs As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPrintDoc As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPlayDictation As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bMarkAsComplete As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bHoldCompleteActionDate As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPushAction As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents bToDate As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPlus7Days As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPlus14Days As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bPlus31Days As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bCreateOutlookTask As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bShowAssignments As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bAssignAction As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bTakeAction As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bMileStoneAction As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bAlarmAction As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bAlarmCase As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExport As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents bExportPDF As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportExcel As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportTxt As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportRTF As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents PopupPushDate As System.Windows.Controls.Primitives.Popup
    
    Friend WithEvents PushToDate As DevExpress.Xpf.Editors.DateEdit
    
    Friend WithEvents btn_ok As System.Windows.Controls.Button
    
    Friend WithEvents btn_cancel As System.Windows.Controls.Button
    
    Friend WithEvents gsPreviewSplitter As System.Windows.Controls.GridSplitter
    
    Friend WithEvents gPreviewWPF As System.Windows.Controls.Grid
    
    Friend WithEvents bdrPreview As System.Windows.Controls.Border
    
    Friend WithEvents gPreview As System.Windows.Controls.Grid
    
    Friend WithEvents gPreviewPin As System.Windows.Controls.Grid
    
    Friend WithEvents iPreviewPinSet As System.Windows.Controls.Image
    
    Friend WithEvents iPreviewUnPin As System.Windows.Controls.Image
    
    Friend WithEvents pvPreview As KHPreviewControl.PreviewControl
    
    Friend WithEvents gPreviewToggle As System.Windows.Controls.Grid
    
    Friend WithEvents tbPreviewToggle As System.Windows.Controls.TextBlock
    
    Private _contentLoaded As Boolean
End Class
