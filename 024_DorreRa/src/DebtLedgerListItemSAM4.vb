''' <summary>
''' Holds one debt ledger transaction for a matter: its posting details, a set of billed amounts,
''' and a matching set of amounts whose names end in OS. The two public shared functions differ only
''' in the stored procedure they name, and both hand it to FetchData. FetchData runs that procedure
''' for one matter code and builds one instance per row of the first result table. Each property is
''' filled from the column of exactly the same name.
''' </summary>
Public Class DebtLedgerListItemSAM4
    Public Property XnID As Integer

    Public Property MatterCode As String
    Public Property Type As String
    Public Property ClientCode As String
    Public Property TransDate As Date
    Public Property TransRef As String
    Public Property BatchNo As Integer
    Public Property PostRef As Integer
    Public Property Narrative As String
    Public Property VATRate As String
    Public Property PostingPeriod As Integer
    Public Property PostingYear As Integer

    ''' <summary>
    ''' Billed amounts for the transaction, split into fees, the two outlay kinds, miscellaneous
    ''' items and the VAT on each.
    ''' </summary>
    Public Property DebtorsValue As Double
    Public Property FeesBilled As Double
    Public Property OutlayNV As Double
    Public Property OutlayV As Double
    Public Property MiscBilled As Double
    Public Property VATonFees As Double
    Public Property VATonOutlay As Double
    Public Property VATonMisc As Double

    ''' <summary>
    ''' Each property here pairs with a billed property above. The names are not uniform
    ''' (VATOutlayOS beside VATonOutlay), so each must stay spelled exactly as its result column.
    ''' </summary>
    Public Property DebtorsValueOS As Double
    Public Property FeesOS As Double
    Public Property OutlayNVOS As Double
    Public Property OutlayVOS As Double
    Public Property MiscOS As Double
    Public Property VATonFeesOS As Double
    Public Property VATOutlayOS As Double
    Public Property VATMiscOS As Double


    ''' <summary>
    ''' Runs sProc with the matter code as its only argument and maps the first result table. Any
    ''' failure is logged and then rethrown, so a returned list is always complete, never Nothing.
    ''' </summary>
    Private Shared Function FetchData(sMatter As String, sProc As String) As List(Of DebtLedgerListItemSAM4)
        Dim oReturn As New List(Of DebtLedgerListItemSAM4)

        Dim odt As DataTable = Nothing
        Try
            ' The matter code is passed as the only element of the argument array, so the
            ' procedure must take exactly that one value. Only the first table of the returned set
            ' is read.
            odt = DBCode.FillDataSetWithoutTransactionStayConnected(sProc, {sMatter}).Tables(0)
            If odt Is Nothing Then Return oReturn
            ' An empty result table is disposed at once and an empty list comes back, so callers
            ' never see a partial list.
            If odt.Rows.Count = 0 Then
                odt.Dispose()
                odt = Nothing
                Return oReturn
            End If

            ' Populate invoice list object
            For Each o As DataRow In odt.Rows
                Dim oItem As New DebtLedgerListItemSAM4
                With o
                    ' CStr, CInt, CDbl and CDate throw on a DBNull column. One null or missing
                    ' column in any row therefore ends the whole fetch in the Catch block, not
                    ' with a skipped row.
                    oItem.MatterCode = CStr(.Item("MatterCode"))
                    oItem.Type = CStr(.Item("Type"))
                    oItem.ClientCode = CStr(.Item("ClientCode"))
                    oItem.TransDate = CDate(.Item("TransDate"))
                    oItem.TransRef = CStr(.Item("TransRef"))
                    oItem.BatchNo = CInt(.Item("BatchNo"))
                    oItem.PostRef = CInt(.Item("PostRef"))
                    oItem.Narrative = CStr(.Item("Narrative"))
                    oItem.VATRate = CStr(.Item("VATRate"))
                    oItem.PostingPeriod = CInt(.Item("PostingPeriod"))
                    oItem.PostingYear = CInt(.Item("PostingYear"))
                    oItem.XnID = CInt(.Item("XnID"))

                    oItem.DebtorsValue = CDbl(.Item("DebtorsValue"))
                    oItem.FeesBilled = CDbl(.Item("FeesBilled"))
                    oItem.OutlayNV = CDbl(.Item("OutlayNV"))
                    oItem.OutlayV = CDbl(.Item("OutlayV"))
                    oItem.MiscBilled = CDbl(.Item("MiscBilled"))
                    oItem.VATonFees = CDbl(.Item("VATonFees"))
                    oItem.VATonOutlay = CDbl(.Item("VATonOutlay"))
                    oItem.VATonMisc = CDbl(.Item("VATonMisc"))

                    oItem.DebtorsValueOS = CDbl(.Item("DebtorsValueOS"))
                    oItem.FeesOS = CDbl(.Item("FeesOS"))
                    oItem.OutlayNVOS = CDbl(.Item("OutlayNVOS"))
                    oItem.OutlayVOS = CDbl(.Item("OutlayVOS"))
                    oItem.MiscOS = CDbl(.Item("MiscOS"))
                    oItem.VATonFeesOS = CDbl(.Item("VATonFeesOS"))
                    oItem.VATOutlayOS = CDbl(.Item("VATOutlayOS"))
                    oItem.VATMiscOS = CDbl(.Item("VATMiscOS"))


                End With
                oReturn.Add(oItem)
            Next
            odt.Dispose()
            odt = Nothing

        Catch ex As Exception
            ' The bare Throw rethrows the same exception with its stack trace intact after
            ' logging. Callers get the failure, not an empty list.
            Application.LogHandledError(ex)
            Throw
        End Try

        Return oReturn

    End Function

    ''' <summary>
    ''' Uses the GetAllInvoicesSAM4 procedure. The result has one item per row that procedure
    ''' returns for the matter.
    ''' </summary>
    Public Shared Function GetAllInvoices(sMatter As String) As List(Of DebtLedgerListItemSAM4)
        Return FetchData(sMatter, "GetAllInvoicesSAM4")
    End Function
    ''' <summary>
    ''' Same mapping as GetAllInvoices, but the rows come from the OutstandingInvoicesSAM4
    ''' procedure.
    ''' </summary>
    Public Shared Function GetOutstandingInvoices(sMatter As String) As List(Of DebtLedgerListItemSAM4)
        Return FetchData(sMatter, "OutstandingInvoicesSAM4")
    End Function

End Class
