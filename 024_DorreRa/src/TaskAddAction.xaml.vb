Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports EvlavelData.Personnel
Imports EvlavelData.CaseDailyDiary
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Export
Imports DevExpress.XtraRichEdit
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.Web
Imports DevExpress.Xpf.Layout.Core
Imports EvlavelData
Imports System.Drawing
Imports KHIManageIntegration
Imports PdfFileWriter
Imports DorreRa.frmImanage
Imports KHNetDoc
Imports DocumentManagement
Imports System.Drawing.Drawing2D
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports Microsoft.Win32

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog
#Region "IDialog Variables "

    ''' <summary>
    ''' Being Shared, this event belongs to the class rather than to one window, so every subscriber
    ''' hears every raise from any window. The static event also keeps a strong reference to each
    ''' handler's target, so a subscriber stays in memory until it removes its handler.
    ''' </summary>
    Public Shared Event ReloadAction As ReloadActionEventHandler
    ''' <summary>
    ''' This is a plain Boolean, unlike Window.DialogResult, which is Nullable(Of Boolean). It reads
    ''' False both before anything sets it and after a cancel, so it cannot tell those two apart.
    ''' </summary>
    Private MyDialogResult As Boolean

    ' We set a variable to flag that the user changed the matter. After that happens, we cannot attach,
    ' make an internet copy, preview, or send the email

    Private _Cancelled As Boolean
#End Region


    Dim docNamingMethod As String
    Dim status As String
    Dim category As String
    ''' <summary>
    ''' In VB.NET the As clause applies to every name in the list, so fnName and fnCode are both
    ''' String.
    ''' </summary>
    Dim fnName, fnCode As String
    Dim TeamCode As String
    Dim nextTrackReferenceNo As Integer
    Dim FromWhat As Integer
    Dim StatusUpdate As StatusUpdateType
    ''' <summary>
    ''' Unassigned DateTime fields hold DateTime.MinValue, not null. Comparing one to Nothing in VB
    ''' is True only because Nothing converts to MinValue.
    ''' </summary>
    Dim Exdate As DateTime
    Dim Extime As DateTime
    Dim CompleteActionStatus As String
    Public oTasksAddActionData As TaskAddActionData
    Dim ActionType As String

    Private _retired As String
    Private _Code As String

#Region "NDM-287 Diary values"
    ' AC-281
    ''' <summary>
    ''' Date and DateTime are the same type in VB.NET, so DiaryDate and DueDate both carry a time of
    ''' day as well as a date.
    ''' </summary>
    Dim DiaryDate As DateTime
    Dim DueDate As Date

#End Region

    Friend WithEvents TasksAddAction As DiaryActionWindow
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents bPrecedentAccess As System.Windows.Controls.Grid
    Friend WithEvents oDlg As DialogControl
    ''' <summary>
    ''' Controls are written with their full namespace because names such as Label, Button, TextBox
    ''' and ContextMenu exist in both System.Windows.Forms and System.Windows.Controls, and both are
    ''' imported. A bare name would not compile because it is ambiguous.
    ''' </summary>
    Friend WithEvents lblActionid As System.Windows.Controls.Label
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents dpActionGenerateDoc As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionOpenAttachment As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionPlay As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionPostTime As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dpActionUpdate As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents Cundertaking As System.Windows.Controls.RadioButton
    Friend WithEvents CStatute As System.Windows.Controls.RadioButton
    Friend WithEvents CCritical As System.Windows.Controls.RadioButton
    Friend WithEvents CCourt As System.Windows.Controls.RadioButton
    Friend WithEvents CScanned As System.Windows.Controls.RadioButton
    Friend WithEvents CCheque As System.Windows.Controls.RadioButton
    Friend WithEvents CPhotoID As System.Windows.Controls.RadioButton
    Friend WithEvents CNonPhotoID As System.Windows.Controls.RadioButton
    Friend WithEvents CCorporateID As System.Windows.Controls.RadioButton
    Friend WithEvents tabAttachment As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents AttachmentView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents bEmailAtt As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bEmailAttPDF As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bEmailAttBoth As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bEmailAttEncryptedPDF As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bPrintAsPDF As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bConvertToPDF As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' This field holds an item link, which is one placement of a bar item, rather than the
    ''' BarButtonItem itself.
    ''' </summary>
    Friend WithEvents bLinkLogRegisteredPost As DevExpress.Xpf.Bars.BarButtonItemLink
    Friend WithEvents bCompare As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bCompareword As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bCompareLitera As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents TabAction As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gAssignments_parent As System.Windows.Controls.Grid
    Friend WithEvents ActionView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents TabOtherNotes As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gTabOtherNotes As System.Windows.Controls.Grid
    Friend WithEvents ctxMenu2 As System.Windows.Controls.ContextMenu
    Friend WithEvents lblErrorMessage As System.Windows.Controls.Label
    Friend WithEvents btnSave As System.Windows.Controls.Button
    Friend WithEvents btnCancel As System.Windows.Controls.Button
    Friend WithEvents PopDelete As System.Windows.Controls.MenuItem
    Friend WithEvents PopupSDLT As System.Windows.Controls.Primitives.Popup
    Friend WithEvents lkSDLTParameter As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents btnSDLTOk As System.Windows.Controls.Button
    Friend WithEvents btnSDLTCancel As System.Windows.Controls.Button
    Friend WithEvents PopupNotes As System.Windows.Controls.Primitives.Popup
    Friend WithEvents txtExtraNotes As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnNotesOk As System.Windows.Controls.Button
    Friend WithEvents btnNotesCancel As System.Windows.Controls.Button

End Class
