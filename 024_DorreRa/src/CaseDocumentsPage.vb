Imports System.Windows.Forms
Imports System.Windows.Threading
Imports EvlavelData

Imports DorreRa.MatSearchSelector

Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Grid
Imports Microsoft.Win32

Imports BelnoRen
Imports KHIManageIntegration
Imports EvlavelHead
Imports KHDocManager

Imports DevExpress.Xpf.Printing

''' <summary>
''' User Control that contains DevExpress grid control, used for Document tab.
''' </summary>
Partial Public Class CaseDocumentsPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable

#Region " Declarations "

    ''' <summary>
    ''' Shared fields belong to the class, not the instance. Their values outlive any one page and
    ''' are seen by every CaseDocumentsPage.
    ''' </summary>
    Private Shared msLastCaseViewed As String = String.Empty
    Private Shared mnLastTrackReferenceSelected As Integer = 0
    Private Shared mnLastDocFolderViewed As Integer = 0
    ''' <summary>
    ''' MinValue stands for no refresh yet, so any real timestamp compares as later than it.
    ''' </summary>
    Private Shared mdLastTimeRefreshed As DateTime = DateTime.MinValue
    ''' <summary>
    ''' This is public and shared, so any code can set it before a load. Every page instance reads
    ''' the same value.
    ''' </summary>
    Public Shared SelectTrackReferenceAfterLoad As Integer = 0

    Private VisibilityChangedDescriptor As System.ComponentModel.DependencyPropertyDescriptor

    Private WithEvents HostWindow As System.Windows.Window 'Main Window

    Private m_oMatterSelector As MatterSelector

    ''' <summary>
    ''' These are Windows Forms timers (the program's own Timer window shares the name). Each Tick
    ''' is raised through the message loop of the creating thread, not a pool thread.
    ''' </summary>
    Private WithEvents dtInitialLoad As System.Windows.Forms.Timer
    Private WithEvents dtSelectDocument As System.Windows.Forms.Timer
    Private WithEvents dtUnpinnedPreview As System.Windows.Forms.Timer
    Private AdvancedSearcher As AdvancedDocumentSearchPanel
    Private WithEvents dtGoToCase As System.Windows.Forms.Timer
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer
    Private mnRefocusCounter As Integer

    Private mbLoading As Boolean
    Private mbPreviewHidden As Boolean
    Private mdLastTimeDragged As DateTime

    ''' <summary>
    ''' As a WithEvents field, replacing the dialog moves its event handlers to the new instance.
    ''' </summary>
    Private WithEvents moPreviewDialog As PreviewDialog
    Private msTempFolder As String

    Private mbDocFoldersLoading As Boolean
    Private mbDocFoldersPinned As Boolean
    Private WithEvents oDFM As DocFolderMaintenanceWindow

    Private miMouseDownTime As Long

#End Region

#Region "Initialization Code"

    Private disposedValue As Boolean    ' To detect redundant calls

    Private moDocumentProcessor As DocumentProcessor
    Private BrowseFiles As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' All four strings start as Nothing, not String.Empty, until assigned.
    ''' </summary>
    Private docNamingMethod, clientCode, caseCode, privateSelectedActionCode As String
    Private selectedFileName, selectedFolder As String
    Private dtImportAttachments As DataTable
    ''' <summary>
    ''' DispatcherTimer ticks on the dispatcher it was created on, unlike the Windows Forms timers
    ''' above.
    ''' </summary>
    Friend WithEvents dtSetColumnChooserHeaders As DispatcherTimer

#End Region



#Region "Methods"

    ''' <summary>
    ''' Refires the load function.
    ''' </summary>
    Private Sub CurrentMatterChanged()
        ' This runs before the search reset and the reload, so the processor is checked on every
        ' matter change, even when the page is hidden.
        CheckDocumentProcessor()
        'Reset search when matter changes
        Me.grdDocuments58_Search.txtSearch.Text = ""
        Me.grdDocuments58.View.SearchString = ""
        ' This runs only after both the text box and the view search string are cleared, so it
        ' sees an empty search in both places.
        Me.grdDocuments58_Search.StoreCurrentView()


        ' When the page is hidden or the selector does not exist yet, the search is still cleared
        ' but no reload happens here. Loading is left for a later path.
        If Me.Visibility = Windows.Visibility.Visible AndAlso Not m_oMatterSelector Is Nothing Then
            ' This dereferences Globals.oMainWindow.moCurrentMatter without a Nothing check, so a
            ' current matter must already be set whenever the page is visible. Otherwise this
            ' throws NullReferenceException.
            m_oMatterSelector_NewMatterSelected(Globals.oMainWindow.moCurrentMatter.MatterCode)
        End If

    End Sub
#End Region

End Class
