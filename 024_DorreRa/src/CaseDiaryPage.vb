' Declares the state for a WPF user control that also acts as a center form, can be disposed, and
' supports going back. Most members are Windows Forms timers declared WithEvents, so their Tick
' handlers can be bound with Handles clauses. Other fields hold diary item lists, pending fetch
' details, a document processor, a matter selector, a preview dialog and the data used for going
' back.
Imports EvlavelCOM
Imports DevExpress.Xpf.Grid
Imports System.Windows.Threading
Imports DevExpress.Xpf.Scheduler

Imports KHCommonControls
Imports obdanor
Imports EvlavelData
Imports DorreRa.Threading
Imports System.Windows.Controls.Primitives

Imports KHDocManager
Imports TelleVia

Imports EvlavelFileReadHandler

Imports KHDestroyMatter.Readers
Imports KHDestroyMatter.IMUClasses


Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements System.IDisposable
    Implements ICanGoBack



    ''' <summary>
    ''' A dependency property descriptor can attach change notifications to a dependency property on
    ''' another object.
    ''' </summary>
    Dim moVCPD As System.ComponentModel.DependencyPropertyDescriptor
    ''' <summary>
    ''' Public, so other classes can read or replace the item source directly.
    ''' </summary>
    Public moDiaryItemsSource As CaseDiaryItemSource

    'TASK ADD ACTION
    Private _TaskAddActionOriginalActionID As Integer
    Private _TaskAddActionFromAction As String
    ''' <summary>
    ''' Not declared WithEvents, so no Handles clause can bind to this timer; any handler must be
    ''' attached with AddHandler.
    ''' </summary>
    Private mtdCheckMOTDP As System.Windows.Forms.Timer
    Private moDiaryItems As List(Of CaseDiaryItem)
    ''' <summary>
    ''' These three public fields carry no validation, so callers can set any value directly.
    ''' </summary>
    Public mnAfterFetchAction As AfterFetchAction
    Public mnAfterFetchActionID As Integer
    Public mnAfterFetchTrackReference As Integer

    'NEW ACTION REFRSH STUFF
    Private WithEvents dtDiaryAttachmentGridBindAfterLoad As System.Windows.Forms.Timer
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the thread that created it, only while enabled, and
    ''' repeatedly until it is stopped.
    ''' </summary>
    Private WithEvents dtFetchAction As System.Windows.Forms.Timer
    Private WithEvents dtLoadPreviewDocument As System.Windows.Forms.Timer

    'new
    Private WithEvents dtDiarySelectedItemChanged As System.Windows.Forms.Timer
    Private WithEvents dtAttachmentLoad As System.Windows.Forms.Timer
    Private WithEvents dtModifyAction As System.Windows.Forms.Timer
    Private WithEvents dtNewAction As System.Windows.Forms.Timer
    Private WithEvents dtAlarmAction As System.Windows.Forms.Timer
    Private WithEvents dtAlarmCase As System.Windows.Forms.Timer
    Private WithEvents dtShowAssignments As System.Windows.Forms.Timer
    Private WithEvents dtAssginAction As System.Windows.Forms.Timer
    Private WithEvents dtPhnMsg As System.Windows.Forms.Timer
    Private WithEvents dtAppointment As System.Windows.Forms.Timer
    Private WithEvents dtNote As System.Windows.Forms.Timer
    Private WithEvents dtGenerateDoc As System.Windows.Forms.Timer
    Private WithEvents dtReGenerateDoc As System.Windows.Forms.Timer
    Private WithEvents dtOutlookNew As System.Windows.Forms.Timer
    Private WithEvents dtOutlook As System.Windows.Forms.Timer
    Private WithEvents dtOutlookTemplate As System.Windows.Forms.Timer
    Private WithEvents dtShowNextDoc As System.Windows.Forms.Timer
    Private WithEvents dtShowPreviousDoc As System.Windows.Forms.Timer
    Private WithEvents dtPreviewChecked As System.Windows.Forms.Timer
    Private WithEvents dtPreviewUnchecked As System.Windows.Forms.Timer
    Private WithEvents dtAttachmentchange As System.Windows.Forms.Timer

    Private WithEvents mdtShowBillDetailEdit As System.Windows.Forms.Timer
    Private WithEvents mdtShowChequeDetailEdit As System.Windows.Forms.Timer
    Private WithEvents mdtDoApptOut As System.Windows.Forms.Timer
    Private WithEvents mdtDoDiaryDoubleClick As System.Windows.Forms.Timer
    Private WithEvents mdtDoAttDoubleClick As System.Windows.Forms.Timer
    Private WithEvents mdtDoDocumentTextClick As System.Windows.Forms.Timer

    Private WithEvents mdtDoCasePlanDoubleClick As System.Windows.Forms.Timer
    Private WithEvents mdtAddToCaseFromTemplatePreview As System.Windows.Forms.Timer

    Private WithEvents mdtDoCasePlanDragDrop As System.Windows.Forms.Timer
    Private WithEvents dtPlayDication As System.Windows.Forms.Timer
    Private WithEvents dtShowLodgementTransfer As System.Windows.Forms.Timer

    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer
    Private mnRefocusCounter As Integer
    ''' <summary>
    ''' Both values are held as Long rather than Date.
    ''' </summary>
    Private mdatLastCasePlanItemChange As Long
    Private mdatSecondLastCasePlanItemChange As Long

    Const mnActionColumn As Integer = 0
    Const mnPreviewColumn As Integer = 2

    ''' <summary>
    ''' Because it is declared WithEvents, assigning a new selector moves any Handles-clause
    ''' handlers to the new instance and detaches them from the old one.
    ''' </summary>
    Private WithEvents m_oMatterSelector As MatterSelector

    Private WithEvents moPreviewDialog As PreviewDialog

    'Jan2014 - used by the ICanGoBack implementation
    Private _GoBackData As Object
    Private _GoBackTo As String

    Private moDocumentProcessor As DocumentProcessor
    Private _TemplateActionCode As String
    Private _TemplateWorkCode As String
    ''' <summary>
    ''' Declared Friend, so other code in the same assembly can assign this result object and its
    ''' events rebind automatically.
    ''' </summary>
    Friend WithEvents oTasksAddActionResult As TaskAddActionResult
    Dim dtListofAttachments As DataTable

    ''' <summary>
    ''' Unlike the Windows Forms timers above, a DispatcherTimer raises Tick through the WPF
    ''' dispatcher.
    ''' </summary>
    Private WithEvents dtSetColumnChooserHeaders As DispatcherTimer

    ''' <summary>
    ''' As a Boolean field it starts False until it is set.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

End Class
