' Holds the per-instance state of a WPF user control that implements ICenterForm and IDisposable:
' a set of Windows Forms timers, loading and disposal flags, preview row and column values, an
' untyped list and a shared status string. With Option Strict Off, late binding and implicit
' narrowing conversions are allowed throughout the class.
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


    ''' <summary>
    ''' WithEvents lets any part of this partial class handle these timers' events through Handles
    ''' clauses; each field stays Nothing until it is assigned.
    ''' </summary>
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


    ''' <summary>
    ''' Starts as False, the default for Boolean fields.
    ''' </summary>
    Private mbLoading As Boolean
    Private nPreviewRow As Integer
    ''' <summary>
    ''' Fixed at compile time, unlike nPreviewRow, which can change.
    ''' </summary>
    Private Const mnPreviewColumn As Integer = 1

    ''' <summary>
    ''' ArrayList stores items as Object, so reading them needs casts or late binding.
    ''' </summary>
    Private FidList As System.Collections.ArrayList
    Private strSelectedTaskType As String

    ''' <summary>
    ''' Shared, so every instance of the control reads and writes one value.
    ''' </summary>
    Public Shared Property status As String
#Region "Preview Control"

    Private dtPreviewAttachment As DataTable

#End Region
    ''' <summary>
    ''' Starts False, so a new instance begins as not disposed.
    ''' </summary>
    Private disposedValue As Boolean

    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
End Class
