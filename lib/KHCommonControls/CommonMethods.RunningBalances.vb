Imports DevExpress.Xpf.Grid

Partial Public Class CommonMethods

    ''' <summary>
    ''' Fills the running-balance columns of a ledger grid as the grid asks for their cells (024's
    ''' account, print and time ledgers). A running-balance column is an unbound column named after the
    ''' value column it adds up, with "RunningBalance" behind it (CHARGERunningBalance adds up CHARGE):
    ''' its cell holds the sum of that column over the rows in the grid's order, up to and including
    ''' the cell's own row. Values that are empty or not numbers count as nothing.
    ''' </summary>
    Public Shared Sub CalculatingGridRunningBalances(ByVal sender As Object, ByVal e As GridColumnDataEventArgs, ByVal oGrid As GridControl)
        Const sSuffix As String = "RunningBalance"
        If Not e.IsGetData OrElse Not e.Column.FieldName.EndsWith(sSuffix, StringComparison.OrdinalIgnoreCase) Then Exit Sub

        Dim sValueField As String = e.Column.FieldName.Substring(0, e.Column.FieldName.Length - sSuffix.Length)
        Dim nLastIndex As Integer = oGrid.GetRowVisibleIndexByHandle(oGrid.GetRowHandleByListIndex(e.ListSourceRowIndex))
        Dim nBalance As Decimal = 0
        For nIndex As Integer = 0 To nLastIndex
            Dim nRowHandle As Integer = oGrid.GetRowHandleByVisibleIndex(nIndex)
            If nRowHandle < 0 Then Continue For ' a group row: its data rows are counted themselves
            Dim oValue As Object = oGrid.GetCellValue(nRowHandle, sValueField)
            If oValue IsNot Nothing AndAlso Not IsDBNull(oValue) AndAlso IsNumeric(oValue) Then nBalance += CDec(oValue)
        Next
        e.Value = nBalance
    End Sub

End Class
