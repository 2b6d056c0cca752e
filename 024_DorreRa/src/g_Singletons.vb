''' <summary>
''' Each list-item class has a shared loader that runs a named query through
''' DBCode.FillDataSetWithoutTransactionStayConnected, takes the first table of the result and
''' copies each row into a new typed item, keeping the rows' order. If the fetch throws, returns
''' Nothing or returns no rows, the loader hands back the list as built so far. For outlay codes
''' that list holds a blank entry; for the others it is empty. Only the fetch sits inside the Try,
''' so a missing column or a bad conversion inside the loop still throws to the caller.
''' </summary>
Public Class VATCodeListItem
    Public Property Code As String
    Public Property Rate As Double

    ''' <summary>
    ''' Builds one item per row of the ListAllVATCodes query.
    ''' </summary>
    Public Shared Function ListAllVATCodes() As List(Of VATCodeListItem)
        Dim Result As New List(Of VATCodeListItem)

        Dim oData As DataTable = Nothing
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListAllVATCodes").Tables(0)
        Catch
            ' A failed fetch gives the same empty list as a query with no rows, so callers cannot
            ' tell the two apart.
            Return Result
        End Try

        If oData Is Nothing Then Return Result
        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return Result
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oItem As New VATCodeListItem

            oItem.Code = oRow("Code").ToString
            ' A DBNull rate becomes 0. Any other value goes through CDbl, which throws on
            ' non-numeric text.
            If Not IsDBNull(oRow("Rate")) Then
                oItem.Rate = CDbl(oRow("Rate"))
            Else
                oItem.Rate = 0
            End If

            Result.Add(oItem)
        Next

        oData.Dispose()
        oData = Nothing

        Return Result

    End Function

End Class

Public Class OutlayCodeListItem

    Public Property Code As String
    Public Property Description As String

    ''' <summary>
    ''' The list is seeded with an item whose Code and Description are both "". It is present even
    ''' when the fetch fails or returns no rows.
    ''' </summary>
    Public Shared Function ListOutlayCodes() As List(Of OutlayCodeListItem)
        Dim Result As New List(Of OutlayCodeListItem)

        Dim NewItem As New OutlayCodeListItem
        NewItem.Code = ""
        NewItem.Description = ""
        Result.Add(NewItem)

        Dim Dt As DataTable = Nothing
        Try
            Dt = DBCode.FillDataSetWithoutTransactionStayConnected("OutlayCodes").Tables(0)
        Catch
            Return Result
        End Try

        If Dt Is Nothing Then Return Result
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Return Result
        End If

        For Each row As DataRow In Dt.Rows
            NewItem = New OutlayCodeListItem
            NewItem.Code = row("Code").ToString
            NewItem.Description = row("Description").ToString
            ' Rows with an empty Code are dropped, so the seeded item is the only blank entry. For
            ' example, rows with codes "A", "" and "B" give "", "A", "B".
            If NewItem.Code = "" Then Continue For
            Result.Add(NewItem)
        Next

        Return Result
    End Function

End Class

Public Class NarrativeListItem

    Public Property Code As String
    Public Property Narrative As String

    ''' <summary>
    ''' Reads Code and Narrative from the ListNarratives query. Null columns become "" through
    ''' ToString.
    ''' </summary>
    Public Shared Function ListNarratives() As List(Of NarrativeListItem)
        Dim Result As New List(Of NarrativeListItem)

        Dim Dt As DataTable = Nothing
        Try
            Dt = DBCode.FillDataSetWithoutTransactionStayConnected("ListNarratives").Tables(0)
        Catch
            Return Result
        End Try

        If Dt Is Nothing Then Return Result
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Return Result
        End If

        For Each row As DataRow In Dt.Rows
            Dim NewListItem As New NarrativeListItem
            NewListItem.Code = row("Code").ToString
            NewListItem.Narrative = row("Narrative").ToString
            Result.Add(NewListItem)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Identical mapping to ListNarratives, but it reads from the ListBillNarratives query.
    ''' </summary>
    Public Shared Function ListBillNarratives() As List(Of NarrativeListItem)
        Dim Result As New List(Of NarrativeListItem)

        Dim Dt As DataTable = Nothing
        Try
            Dt = DBCode.FillDataSetWithoutTransactionStayConnected("ListBillNarratives").Tables(0)
        Catch
            Return Result
        End Try

        If Dt Is Nothing Then Return Result
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Return Result
        End If

        For Each row As DataRow In Dt.Rows
            Dim NewListItem As New NarrativeListItem
            NewListItem.Code = row("Code").ToString
            NewListItem.Narrative = row("Narrative").ToString
            Result.Add(NewListItem)
        Next

        Return Result
    End Function
End Class

Public Class SupplierListItem

    Public Property Code As String
    Public Property Name As String
    Public Property Address As String
    Public Property Nominal As String
    Public Property Retired As String
    Public Property ThirdParty As String

    ''' <summary>
    ''' Filters the ListSuppliers rows in memory using the two flags.
    ''' </summary>
    Public Shared Function ListSuppliersForChequeRequest(bShowRetired As Boolean, bShowThirdPartyOnly As Boolean) As List(Of SupplierListItem)
        Dim Result As New List(Of SupplierListItem)

        Dim dt As DataTable = Nothing
        Try
            dt = DBCode.FillDataSetWithoutTransactionStayConnected("ListSuppliers").Tables(0)
        Catch
            Return Result
        End Try

        If dt Is Nothing Then Return Result
        If dt.Rows.Count = 0 Then
            dt.Dispose()
            dt = Nothing
            Return Result
        End If

        For Each row As DataRow In dt.Rows
            Dim NewListItem As New SupplierListItem
            NewListItem.Code = row("Code").ToString
            NewListItem.Name = row("Name").ToString
            NewListItem.Address = row("Address").ToString
            NewListItem.Nominal = row("Nominal").ToString
            ' The column name contains a space, so it must match the query's result exactly.
            NewListItem.ThirdParty = row("Third Party").ToString
            NewListItem.Retired = row("Retired").ToString

            ' The check is an exact, case-sensitive match on "Y". With bShowRetired False and
            ' bShowThirdPartyOnly True, a row with Retired "N" and Third Party "Y" is kept. A row
            ' with Retired "y" is also kept, while one with Third Party "y" is dropped.
            If (Not bShowRetired And NewListItem.Retired = "Y") Or (bShowThirdPartyOnly And NewListItem.ThirdParty <> "Y") Then
                NewListItem = Nothing
            Else
                Result.Add(NewListItem)
            End If
        Next
        dt.Dispose()
        dt = Nothing
        Return Result
    End Function
End Class

''' <summary>
''' Holds one string value and no other members.
''' </summary>
Public Class SearchItem
    Public Property Value As String
End Class
