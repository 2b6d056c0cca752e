' Window for viewing or editing one diary item with its attachments, identified by a number. Both
' constructors load the record through FetchFileItemByNumber with mbLoading raised, limit the
' matter code length, choose tab visibility from a view mode string, and create a
' DocumentProcessor owned by this window with its own temp folder. The IDialog members are
' implemented with empty bodies.
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Core
Imports System.Linq
Imports EvlavelData
Imports DevExpress.Xpf.Editors
Imports EvlavelCOM
Imports Microsoft.Win32
Imports obdanor.ReportRecordData

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window
    Implements IDialog

    Private WithEvents m_oME As System.Windows.Window
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' IDialog requires these members; their bodies are empty, so calling them has no effect.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private _number As Integer
    Private _itemCode As String
    Private _IsEdit As Boolean = False
    Private _Date As String
    Private _Complete As String
    Private _Details As String
    Private _RecordId As String
    Private _IsHistory As String
    Private _matterCode As String
    Private _clientCode As String
    Private _AccessType As String
    Private _ViewMode As String
    ''' <summary>
    ''' Shared, so every instance of this window uses the same table.
    ''' </summary>
    Public Shared dtDiary As New DataTable
    Private mbLoading As Boolean = False


    Public Sub New(ByVal fmiNumber As Integer, ByVal bReadOnly As Boolean, ByVal AccessType As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _number = fmiNumber
        _IsEdit = True
        ' mbLoading stays True only while the record is fetched and the attachment grid is bound.
        mbLoading = True
        FetchFileItemByNumber()
        If _ActionID <> Nothing Then
            DiaryAttachmentgridbind(_ActionID)
        End If
        mbLoading = False

        txtItemCode.IsEnabled = False
        txtMatterCode.MaxLength = MatterCodeSize

        ' bReadOnly True gives "ViewMode", False gives "EditMode"; the same string is stored in
        ' _ViewMode and passed to SetVisibilityTabs.
        If (bReadOnly) Then
            _ViewMode = "ViewMode"
            Call SetVisibilityTabs("ViewMode")
        Else
            _ViewMode = "EditMode"
            Call SetVisibilityTabs("EditMode")
        End If

        ' Only the exact value "FileManager" disables the matter code field, its clear button and
        ' contact selection.
        If (AccessType = "FileManager") Then
            txtMatterCode.IsEnabled = False
            btnMatterCodeClear.IsEnabled = False
            btnSelectContact.IsEnabled = False
        End If

        moDocumentProcessor = New DocumentProcessor
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)

        tabAttachment.Visibility = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' The ViewMode string is stored as both _IsHistory and _ViewMode; this path leaves _IsEdit
    ''' False and does not bind the attachment grid.
    ''' </summary>
    Public Sub New(ByVal fmiNumber As Integer, ByVal ViewMode As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _number = fmiNumber
        _IsHistory = ViewMode
        mbLoading = True
        FetchFileItemByNumber()
        mbLoading = False
        txtMatterCode.MaxLength = MatterCodeSize
        _ViewMode = ViewMode
        Call SetVisibilityTabs(ViewMode)

        moDocumentProcessor = New DocumentProcessor
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        tabAttachment.Visibility = System.Windows.Visibility.Visible
    End Sub
End Class
