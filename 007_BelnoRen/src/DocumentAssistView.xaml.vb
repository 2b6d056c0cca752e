' A WPF dialog compares imported values against current values that a database query returns for a
' file prefix and field name, and shows each pair with a status in a grid. The constructor stores
' the prefix, field name and import row, and AfterLoad then runs the query and fills the grid. The
' cancel paths set Cancelled to True before closing.
Imports System.Windows
Imports EvlavelData
Public Class DocumentAssistView
    Implements IDialog

    Private _FieldName As String
    Private _FilePrefix As String
    Private _DataRow As Object
    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New(Fieldname As String, Fileprefix As String, dtDatarow As Object)
        Me._FieldName = Fieldname
        Me._FilePrefix = Fileprefix
        Me._DataRow = dtDatarow
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub MaintainWindowTemplate_KeyDown(ByVal sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MaintainWindowTemplate.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            ' Escape closes the window without setting Cancelled, so Cancelled keeps whatever
            ' value it had.
            Me.Close()
        End If
    End Sub

    Private Sub LoadGrid()
        ' An array bound of 1 gives two slots, indices 0 and 1, one for each named parameter.
        Dim _Params(1) As System.Data.OleDb.OleDbParameter
        _Params(0) = New System.Data.OleDb.OleDbParameter("@FILEPREFIX", Me._FilePrefix)
        _Params(1) = New System.Data.OleDb.OleDbParameter("@FIELDNAME", Me._FieldName)
        Dim dtValidate As DataTable = New KHData().FillDataTable(ResCode.GetSQLStatement("CompareDocumentAssist"), _Params, True)
        dtValidate.Columns.Add("ImportValue", GetType(String))
        dtValidate.Columns.Add("Status", GetType(String))
        Dim ClauseIndex As Integer = 0
        ' Query rows are matched to _DataRow by position, so row i is compared with _DataRow(i),
        ' and the query's row order must line up with the import row.
        For Each r As DataRow In dtValidate.Rows
            ' Both sides are trimmed, so "ABC " against "ABC" is marked "=".
            If r("CurrentValue").ToString.Trim = _DataRow(ClauseIndex).ToString.Trim Then
                r("Status") = "="
                r("ImportValue") = _DataRow(ClauseIndex).ToString.Trim
            ElseIf r("CurrentValue").ToString.Trim <> _DataRow(ClauseIndex).ToString.Trim Then
                r("Status") = "<>"
                r("ImportValue") = _DataRow(ClauseIndex).ToString.Trim
            End If
            ClauseIndex = ClauseIndex + 1
        Next
        GridValidate.ItemsSource = dtValidate
    End Sub
End Class
