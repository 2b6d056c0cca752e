''' <summary>
''' Loads item locations through the ListItemLocations call into Code, Description and FULLYN
''' strings, converting each column with ToString. A failed load, or a missing or empty table, gives
''' an empty list.
''' </summary>
Public Class ItemLocation

    Public Property Code As String
    Public Property Description As String
    Public Property FULLYN As String

    Public Shared Function ListItemLocations() As List(Of ItemLocation)
        Dim aRet As New List(Of ItemLocation)
        Dim oDT As DataTable = Nothing
        Try
            oDT = DBCode.FillDataSetWithoutTransactionStayConnected("ListItemLocations").Tables(0)
        Catch
            Return aRet
        End Try

        If oDT Is Nothing Then
            Return aRet
        ElseIf oDT.Rows.Count = 0 Then
            oDT.Dispose()
            oDT = Nothing
            Return aRet
        End If

        For Each oRow As DataRow In oDT.Rows
            Dim oIL As New ItemLocation
            oIL.Code = oRow.Item("Code").ToString()
            oIL.Description = oRow.Item("Description").ToString()
            ' FULLYN is kept as the stored text, with no conversion to a Boolean.
            oIL.FULLYN = oRow.Item("FULLYN").ToString()
            aRet.Add(oIL)
        Next

        Return aRet
    End Function
End Class
