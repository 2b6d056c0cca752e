' Loads Outlook field mappings from the database into OutlookFields objects and writes single
' mappings back. GetActiveFields reads the stored mappings with their ids. GetAvailableFields
' reads table, column and type choices that have no id or mapping name yet. Save and Delete each
' run one stored procedure for the current instance. Both loaders return an empty list rather than
' throw when the fill fails or yields no rows.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class OutlookFields
    Public Property id As Integer
    Public Property OutlookName As String
    Public Property Table As String
    Public Property column As String
    Public Property type As String
    Public Property deleted As Boolean

    Public Shared Function GetActiveFields() As List(Of OutlookFields)
        Dim lResults As New List(Of OutlookFields)
        Dim oData As DataTable = Nothing

        ' Any exception is swallowed and an empty list comes back, including the one Tables(0)
        ' throws when the result has no tables, so callers cannot tell a failure from no data.
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetActiveOutlookFields").Tables(0)
        Catch
            Return lResults
        End Try

        If oData Is Nothing Then
            Return lResults
        ElseIf oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return lResults
        End If

        For Each odr As DataRow In oData.Rows
            Dim temp As New OutlookFields
            temp.id = odr("id")
            temp.OutlookName = odr("OutlookName").ToString
            temp.Table = odr("Table").ToString
            temp.column = odr("column").ToString
            temp.type = odr("type").ToString
            ' Loaded rows always start as not deleted; deleted lives only in memory and is neither
            ' read nor written by the database calls here.
            temp.deleted = False

            lResults.Add(temp)
        Next

        Return lResults
    End Function

    Public Shared Function GetAvailableFields() As List(Of OutlookFields)
        Dim lResults As New List(Of OutlookFields)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListAvailableOutlookFields").Tables(0)
        Catch
            Return lResults
        End Try

        If oData Is Nothing Then
            Return lResults
        ElseIf oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return lResults
        End If

        For Each odr As DataRow In oData.Rows
            Dim temp As New OutlookFields
            ' An id of 0 and a blank OutlookName mark a choice that has not been saved; Save sends
            ' OutlookName, Table, column and type but no id.
            temp.id = 0
            temp.OutlookName = ""
            temp.Table = odr("Table").ToString
            temp.column = odr("column").ToString
            temp.type = odr("type").ToString
            temp.deleted = False

            lResults.Add(temp)
        Next

        Return lResults
    End Function

    Public Function Save() As Boolean
        Dim iResult As Integer = DBCode.ExecuteNonQueryStayConnected("SaveOutlookFields", OutlookName, Table, column, type)
        If iResult = 0 Then
            Return False
        End If

        Return True
    End Function

    Public Function Delete() As Boolean
        ' Delete keys only on id, so an instance from GetAvailableFields sends "0"; a zero count
        ' from the call gives False.
        Dim iResult As Integer = DBCode.ExecuteNonQueryStayConnected("DeleteOutlookFields", id.ToString)
        If iResult = 0 Then
            Return False
        End If

        Return True
    End Function

End Class
