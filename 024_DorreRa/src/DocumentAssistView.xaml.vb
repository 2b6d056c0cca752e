' Dialog that compares the stored values for a file prefix and field name with values from an
' imported row, and shows each pair with a match status in a grid. The constructor keeps the
' inputs. AfterLoad then runs LoadGrid, which queries the database and pairs its rows with the
' imported values by position. Accept, cancel and the Cancel button close the window and set
' Cancelled.
Imports System.Windows

Public Class DocumentAssistView
    Implements IDialog
    Private _FieldName As String
    Private _FilePrefix As String
    Private _DataRow As Object
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New(ByVal Fieldname As String, ByVal Fileprefix As String, ByVal dtDatarow As Object)
        _FieldName = Fieldname
        _FilePrefix = Fileprefix
        _DataRow = dtDatarow
        ' Bind datacontext
        Me.SetBinding(FrameworkElement.DataContextProperty, "DorreRa.KHSkin")

        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        ' A caller that opened the window with ShowDialog sees this cancel as False.
        DialogResult = False
        Me.Close()
    End Sub
    Private Sub LoadGrid()
        Dim oParams(1) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@FILEPREFIX", _FilePrefix)
        oParams(1) = New OleDb.OleDbParameter("@FIELDNAME", _FieldName)

        ' Result rows are paired with _DataRow by index, so the first row is compared with item 0,
        ' the second with item 1, and so on.
        Dim odt As DataTable = moKHD.FillDataTable(ResCode.GetSQLStatement("CompareDocumentAssist"), oParams, True)
        odt.Columns.Add("ImportValue", GetType(System.String))
        odt.Columns.Add("Status", GetType(System.String))
        Dim iCount As Integer = 0
        For Each odr As DataRow In odt.Rows
            ' Both sides are trimmed first, so "Smith " and "Smith" count as equal and get "=".
            If odr("CurrentValue").ToString.Trim = _DataRow(iCount).ToString.Trim Then
                odr("Status") = "="
                odr("ImportValue") = _DataRow(iCount).ToString.Trim
            ElseIf Not odr("CurrentValue").ToString.Trim = _DataRow(iCount).ToString.Trim Then
                odr("Status") = "<>"
                odr("ImportValue") = _DataRow(iCount).ToString.Trim
            End If

            iCount += 1
        Next
        GridValidate.ItemsSource = odt
    End Sub
End Class
