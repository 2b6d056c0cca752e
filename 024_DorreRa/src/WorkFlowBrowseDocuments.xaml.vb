Imports System.Data.OleDb

''' <summary>
''' Browses the workflow documents (FetchWorkflowDocuments: code, description ...) and hands the one
''' picked back through ActionCode and ActionDescription; both are empty after Cancel.
''' </summary>
Public Class WorkFlowBrowseDocuments
    Implements IDialog

    Public Shared Property ActionCode As String = String.Empty
    Public Shared Property ActionDescription As String = String.Empty

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Private msCasePlan As String
    Private moDocuments As DataView

    ''' <param name="sCasePlan">the case plan whose documents are listed; empty for all</param>
    Public Sub New(ByVal sCasePlan As String)
        InitializeComponent()
        msCasePlan = sCasePlan
        ActionCode = String.Empty
        ActionDescription = String.Empty
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Dim oParams() As OleDbParameter = {New OleDbParameter("@CasePlan", msCasePlan)}
        Dim oTable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchWorkflowDocuments"), oParams)
        If oTable Is Nothing Then Exit Sub
        moDocuments = oTable.DefaultView
        dgDocuments.ItemsSource = moDocuments
        txtFilter.Focus()
    End Sub

    ''' <summary>
    ''' Rows whose code or description contains the typed text.
    ''' </summary>
    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        If moDocuments Is Nothing OrElse moDocuments.Table.Columns.Count < 2 Then Exit Sub
        Dim sText As String = txtFilter.Text.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If sText = String.Empty Then
            moDocuments.RowFilter = String.Empty
        Else
            moDocuments.RowFilter = "[" & moDocuments.Table.Columns(0).ColumnName & "] LIKE '%" & sText & "%' OR [" & moDocuments.Table.Columns(1).ColumnName & "] LIKE '%" & sText & "%'"
        End If
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Dim oRow As DataRowView = TryCast(dgDocuments.SelectedItem, DataRowView)
        If oRow Is Nothing Then Exit Sub
        ActionCode = oRow.Row(0).ToString.Trim
        ActionDescription = If(oRow.Row.Table.Columns.Count > 1, oRow.Row(1).ToString.Trim, String.Empty)
        Cancelled = False
        DialogResult = True
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub WorkFlowBrowseDocuments_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub dgDocuments_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

End Class
