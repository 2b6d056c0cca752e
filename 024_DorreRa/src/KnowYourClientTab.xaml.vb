' A WPF user control that keeps per-instance fields for a data table, a document processor and an
' action ID, and search view strings shared across instances.
Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    Private oMoneyLanderingTab As Boolean
    ''' <summary>
    ''' These four fields are Shared, so one value is held for all instances of the control, not one
    ''' per instance.
    ''' </summary>
    Private Shared msgcCategories_SearchView As String
    Private Shared msgcActivityGrid_SearchView As String
    Private Shared msgcDiaryRecord_SearchView As String
    Private Shared msdxgClientContact_SearchView As String

    Private dtOtherCaseDetails As DataTable

    Private moDocumentProcessor As DocumentProcessor

    Private _ActionID As Integer

#Region "Preview"

    Private Const mnPreviewColumn As Integer = 1
#End Region

    Private disposedValue As Boolean


End Class
