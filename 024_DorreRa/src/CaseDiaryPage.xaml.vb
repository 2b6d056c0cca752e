' Holds the per-page state of a WPF user control that takes part in the host's centre-form,
' dispose and go-back contracts. The members are simple stores: properties read and write their
' backing fields with no checks, and class-level flags and a table are shared by every instance of
' the page.
Imports EvlavelCOM
Imports KHCommonControls
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports System.Threading
Imports System.Windows.Threading
Imports KHMoveinout
Imports KHWPFMatSearch
Imports KHCaseImport
Imports System.Windows.Markup
Imports KHType
Imports KHFiltering


Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable, ICanGoBack

    ''' <summary>
    ''' WithEvents lets methods marked Handles on this field receive its events; creating the
    ''' handler in the declaration means it exists before any such event can fire.
    ''' </summary>
    Private WithEvents moDBSortingAndFilteringHandler As DBSortingAndFilteringHandler = New DBSortingAndFilteringHandler()

    ''' <summary>
    ''' Only reads and writes its backing field, so it does no range check and a new page starts at
    ''' zero.
    ''' </summary>
    Private Property TaskAddActionOriginalActionID() As Integer
        Get
            Return _TaskAddActionOriginalActionID
        End Get
        Set(ByVal value As Integer)
            _TaskAddActionOriginalActionID = value
        End Set
    End Property

    Private Property TaskAddActionFromAction() As String
        Get
            Return _TaskAddActionFromAction
        End Get
        Set(ByVal value As String)
            _TaskAddActionFromAction = value
        End Set
    End Property

    'global variables and constants
    Public Shared Property _NextActionDt As New DataTable
    ''' <summary>
    ''' Shared, so this flag and the next keep their values across every instance of the page for
    ''' the whole process, not just one instance.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    Private Shared bLoadedBeforeAttachment As Boolean = False
#Region "Local Variables"

    ''' <summary>
    ''' Stored as Object with no type check, so the reader must cast it to the type the writer used.
    ''' </summary>
    Public Property GoBackData() As Object Implements ICanGoBack.GoBackData
        Get
            Return _GoBackData
        End Get
        Set(ByVal value As Object)
            _GoBackData = value
        End Set
    End Property

    ''' <summary>
    ''' Kept together with GoBackData under the same go-back contract.
    ''' </summary>
    Public Property GoBackTo() As String Implements ICanGoBack.GoBackTo
        Get
            Return _GoBackTo
        End Get
        Set(ByVal value As String)
            _GoBackTo = value
        End Set
    End Property

    ''' <summary>
    ''' Plain storage with no validation; an unset value stays Nothing.
    ''' </summary>
    Public Property TemplateActionCode() As String
        Get
            Return _TemplateActionCode
        End Get
        Set(ByVal value As String)
            _TemplateActionCode = value
        End Set
    End Property

    ''' <summary>
    ''' Plain storage like TemplateActionCode, and also starts as Nothing.
    ''' </summary>
    Public Property TemplateWorkCode() As String
        Get
            Return _TemplateWorkCode
        End Get
        Set(ByVal value As String)
            _TemplateWorkCode = value
        End Set
    End Property

#End Region

End Class
