' A dialog window that gathers case associate details, with one constructor for a new entry and
' one that takes an edit flag and an associate code. After the window loads, the dialog host calls
' AfterLoad. AfterLoad fills the lookups, builds a data table, loads existing data when in edit
' mode, then loads UDFs and attaches field handlers. The IDialog members let the host drive
' cancel, accept, timer and window-state handling, and read the Cancelled result.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports EvlavelLibWPF.KHDialogControlService
Imports EvlavelLibWPF
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CaseAssociateWindow
    Inherits Window
    Implements IDialog

    Private WithEvents tmrClickedRibbonBarItem As System.Windows.Forms.Timer

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private m_oGrid As Grid

    ''' <summary>
    ''' Only an OnEdit value of exactly 1 loads existing data. The flag constructor sets 0, so that
    ''' path always behaves as a new entry. LoadMaritalStatus receives an empty string here.
    ''' </summary>
    Private Sub IDialogAfterLoad() Implements IDialog.AfterLoad
        LoadMaritalStatus("")
        LoadAddProfessional()
        ConstructDataTable()
        If OnEdit = 1 Then
            LoadDataOnEdit()
        End If

        LoadUDF()
        AddFieldHandlers()

    End Sub

    ''' <summary>
    ''' Holds the edit mode, which is 0 from the optional-flag constructor and whatever the caller
    ''' passes to the two-argument constructor.
    ''' </summary>
    Dim OnEdit As Integer
    Dim AssociateCode As String
    Private dtOtherCaseType As New DataTable
    Private EditCaseType As Integer = 0
    Dim TempTradingAddress As String = String.Empty
    Dim TempLegalAddress As String = String.Empty

    Private _FromAddAssociate As Boolean = False
    Private msOtherType As String = String.Empty
    Public msCmbType As String = String.Empty

    Private _oAssociateCode As String = String.Empty

    Public Property oAssociateCode As String
        Get
            Return _oAssociateCode
        End Get
        Set(value As String)
            _oAssociateCode = value
        End Set
    End Property

    Private Oldbankname As String = ""
    Private Oldbankaddress As String = ""
    Private oldsortcode As String = ""
    Private oldaccount As String = ""
    Private oldbic As String = ""
    Private oldeftemailaddress As String = ""
    Private oldbanktype As String = ""
    Private oldiban As String = ""

    Private NewBanktype As String = ""
    Private _bFieldChanged As Boolean = False
    Private Property bFieldChanged As Boolean
        Get
            Return _bFieldChanged
        End Get
        Set(value As Boolean)
            _bFieldChanged = value
        End Set
    End Property

    ''' <summary>
    ''' The title is built from the Globals labels before the window is sized from the app skin.
    ''' </summary>
    Public Sub New(Optional ByVal Fromaddassociate As Boolean = False)
        OnEdit = 0
        AssociateCode = ""
        InitializeComponent()
        Me.Title = "Add " + Globals.CaseLabel + " " + Globals.AssociateLabel
        _FromAddAssociate = Fromaddassociate
        Me.SetSizeFromAppSkin()

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' On closing, the IDialog timer hook is called with bClearPreview set to True.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' This overload leaves _FromAddAssociate at its False default.
    ''' </summary>
    Public Sub New(ByVal _edit As Integer,
                   ByVal _AssociateCode As String)
        InitializeComponent()
        Me.Title = "Add " + Globals.CaseLabel + " " + Globals.AssociateLabel

        OnEdit = _edit
        AssociateCode = _AssociateCode
        Me.SetSizeFromAppSkin()

    End Sub
    Dim _Cancelled As Boolean
    ''' <summary>
    ''' Exposed through IDialog so the host can read the outcome. It starts as False because the
    ''' backing field is never set in either constructor.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Friend WithEvents CaseAssociatesAdd As CaseAssociateWindow
End Class
