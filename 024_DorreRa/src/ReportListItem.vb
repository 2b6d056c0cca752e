' Loads the billing layout reports into a list, each with its id, name and file name. A failed
' fill or an empty result gives an empty list.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class ReportListItem
    Public Property reportid As Integer
    Public Property name As String
    Public Property filename As String

    Public Shared Function BillLayoutReports() As List(Of ReportListItem)
        Dim oResults As New List(Of ReportListItem)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetBillingReports").Tables(0)
        Catch
            Return oResults
        End Try

        If oData Is Nothing Then
            Return oResults
        ElseIf oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return oResults
        End If

        For Each odRow As DataRow In oData.Rows
            Dim oListItem As New ReportListItem
            ' CType throws on a null column value, and these casts sit outside the Try, so such an
            ' exception reaches the caller.
            oListItem.reportid = CType(odRow("reportid"), Integer)
            oListItem.name = CType(odRow("name"), String)
            oListItem.filename = CType(odRow("filename"), String)
            oResults.Add(oListItem)
        Next

        ' The table is disposed once the rows are copied; the returned items hold no reference to
        ' it.
        oData.Dispose()
        oData = Nothing

        Return oResults
    End Function
End Class
