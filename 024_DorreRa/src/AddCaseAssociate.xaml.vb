' Lets the user pick a case associate type code from a grid and hands it back through
' AssociateTypevalue. AfterLoad fills the grid with the short list, which is queried with the name
' code given to the constructor and a status of 1. The More/Less button switches between that
' short list in a compact window and the unfiltered list in a taller one, and both lists come from
' the same SQL statement. Choosing a row with OK or a double-click stores its trimmed CODE and
' sets DialogResult to True. Cancel and Escape close the window without changing the value, so
' callers should check DialogResult before reading it.
Imports DorreRa.DBCode
Imports System.Data.OleDb
Imports System.Data
Imports System.Windows

''' <summary>
''' Interaction logic for AddCaseAssociate.xaml
''' </summary>
Partial Public Class AddCaseAssociateWindow
    Implements IDialog

    ''' <summary>
    ''' Starts out empty, so a dialog closed without a choice returns an empty code rather than
    ''' Nothing.
    ''' </summary>
    Private _AssociateTypevalue As String = String.Empty

    Public Property AssociateTypevalue As String
        Get
            Return _AssociateTypevalue
        End Get
        Set(value As String)
            _AssociateTypevalue = value
        End Set
    End Property

    Dim dtAssociate As DataTable
    Private _Code As String

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        AddCaseAssociates()
    End Sub
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub New(ByVal code As String)
        InitializeComponent()
        _Code = code
    End Sub


    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' If the focused row has no CODE value, the click does nothing and the dialog stays open.
    ''' </summary>
    Private Sub btnAllOk_Click(sender As Object, e As RoutedEventArgs) Handles btnAllOk.Click
        If Not grdAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then
            Me.AssociateTypevalue = grdAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btnAllCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnAllCancel.Click
        Me.Close()
    End Sub

    Private Sub btnMore_Click(sender As Object, e As RoutedEventArgs) Handles btnMore.Click
        ' The button caption also serves as the mode flag. "More" means the short list is showing,
        ' so a click expands the grid, and any other caption returns to the filtered list.
        If btnMore.Content = "More" Then
            btnMore.Content = "Less"
            GridMore()
        Else
            btnMore.Content = "More"
            AddCaseAssociates()
        End If
    End Sub

    Private Sub dxgAssociateTypeView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgAssociateTypeView.RowDoubleClick
        If Not grdAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then
            AssociateTypevalue = grdAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
            DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub AddCaseAssociate_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Sub AddCaseAssociates()

        Me.Height = 310
        grdAssociateTypes.Height = 150
        Dim params(0 To 1) As OleDbParameter

        params(0) = New OleDbParameter("@NAMECODE", _Code)
        params(1) = New OleDbParameter("@Status", 1)

        grdAssociateTypes.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchCaseAssociateType"), params)

    End Sub

    ''' <summary>
    ''' Runs the same statement with no parameters, so every associate type is shown, in the taller
    ''' 500/340 layout.
    ''' </summary>
    Private Sub GridMore()
        Me.Height = 500
        grdAssociateTypes.Height = 340
        grdAssociateTypes.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchCaseAssociateType"))

    End Sub

End Class
