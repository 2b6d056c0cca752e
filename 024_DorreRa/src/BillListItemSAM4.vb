' Represents one draft bill header. It is loaded from stored procedures and saved back through
' them. ListAllBillsForHandler and GetBill build items from result rows. The detail lines and the
' fee-earner breakdown are fetched lazily on first access, by passing the item itself to the
' detail classes. The fee, outlay and misc totals are recomputed from the detail lines on every
' read. Save sends the header fields of a binary-serialized copy to the database, then reloads the
' stored bill by its returned ID through GetBill, so callers get a fresh object rather than the
' instance they saved.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Serializable is required because Clone round-trips the object through BinaryFormatter. Once the
''' lazy lists are loaded, their item types are serialized too. Any field that cannot be serialized
''' makes Clone return Nothing.
''' </summary>
<Serializable()> Public Class BillListItemSAM4
    Implements ICloneable

    Public Property Matter As String
    ''' <summary>
    ''' Both loaders fill ActualAddressee from the same Addressee column as Addressee.
    ''' </summary>
    Public Property ActualAddressee As String
    ''' <summary>
    ''' ListAddressee and ListAddress are single-line copies for list display. Only
    ''' ListAllBillsForHandler sets them; GetBill leaves them Nothing.
    ''' </summary>
    Public Property ListAddressee As String
    Public Property Addressee As String
    Public Property ListAddress As String
    Public Property Address As String
    Public Property Type As String
    ''' <summary>
    ''' A DraftNo of 0 marks a bill not yet stored. Save sends it as an empty string instead of "0".
    ''' </summary>
    Public Property DraftNo As Integer
    Public Property InvoiceNo As Integer
    ''' <summary>
    ''' When loaded, BillNo always mirrors InvoiceNo. Save sends neither of them.
    ''' </summary>
    Public Property BillNo As Integer
    ''' <summary>
    ''' A null BILLDATE loads as Nothing, which is Date.MinValue. Save then formats it as
    ''' "00010101". WriteDown behaves the same way.
    ''' </summary>
    Public Property BillDate As Date
    Public Property TotalNet As Decimal
    Public Property TotalVat As Decimal
    Public Property Total As Decimal
    Public Property Message As String
    Public Property RequestedByCode As String
    Public Property RequestedBy As String
    ''' <summary>
    ''' FECode starts as an empty string rather than Nothing, so a new unsaved item still passes a
    ''' string to Save.
    ''' </summary>
    Public Property FECode As String = ""
    Public Property WriteDown As Date
    Public Property Description As String
    Public Property TransferToPay As String
    Public Property OpenInvoice As String
    Public Property Released As String
    Public Property CreditInvoiceNo As Integer
    ''' <summary>
    ''' The loaders normalise Proforma to exactly "Y" or "N".
    ''' </summary>
    Public Property Proforma As String = String.Empty
    ''' <summary>
    ''' Neither loader fills Branch. A bill that is loaded and then saved sends String.Empty unless
    ''' the caller sets Branch first.
    ''' </summary>
    Public Property Branch As String = String.Empty
    Public Property DefaultBillReportLayoutID As Integer
    ''' <summary>
    ''' Only GetBill sets CompositeBill and MatterClosed, and only when the result has those
    ''' columns. Otherwise both stay False.
    ''' </summary>
    Public Property CompositeBill As Boolean = False
    Public Property MatterClosed As Boolean = False
    ''' <summary>
    ''' Sums Net over the detail lines whose Type is "F". For example, lines F 100, O 20 and F 50
    ''' give 150. Reading it loads BillDetails if they are not loaded yet. The setter discards the
    ''' value, so assigning this property has no effect.
    ''' </summary>
    Public Property TotalFees As Decimal
        Get
            Dim oDecimal As Decimal = 0

            For Each oItem As BillDetailItemSAM4 In BillDetails
                If oItem.Type = "F" Then
                    oDecimal += oItem.Net
                End If
            Next

            Return oDecimal
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' Same as TotalFees but for detail lines of Type "O". In the example above it gives 20.
    ''' </summary>
    Public Property TotalOutlay As Decimal
        Get
            Dim oDecimal As Decimal = 0

            For Each oItem As BillDetailItemSAM4 In BillDetails
                If oItem.Type = "O" Then
                    oDecimal += oItem.Net
                End If
            Next

            Return oDecimal
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property

    ''' <summary>
    ''' Same as TotalFees but for detail lines of Type "M". The setter again ignores assignments.
    ''' </summary>
    Public Property TotalMisc As Decimal
        Get
            Dim oDecimal As Decimal = 0

            For Each oItem As BillDetailItemSAM4 In BillDetails
                If oItem.Type = "M" Then
                    oDecimal += oItem.Net
                End If
            Next

            Return oDecimal
        End Get
        Set(ByVal value As Decimal)
        End Set
    End Property


    ''' <summary>
    ''' Nothing means the details have not been fetched yet. The BillDetails getter fills this field
    ''' on first read.
    ''' </summary>
    Private moBillDetails As List(Of BillDetailItemSAM4)

    ''' <summary>
    ''' Assigning Nothing forces the next read to fetch the details from the database again.
    ''' Assigning a list replaces the cached details without a database call.
    ''' </summary>
    Public Property BillDetails As List(Of BillDetailItemSAM4)
        Get
            If moBillDetails Is Nothing Then
                moBillDetails = BillDetailItemSAM4.ListBillDetails(Me)
            End If

            Return moBillDetails
        End Get
        Set(ByVal value As List(Of BillDetailItemSAM4))
            moBillDetails = value
        End Set
    End Property

    Private moFeeEarnerBreakdown As List(Of FeeEarnerBreakdownItemSAM4)
    ''' <summary>
    ''' Lazily fetched and cached like BillDetails. Setting it to Nothing makes the next read fetch
    ''' it again.
    ''' </summary>
    Public Property FeeEarnerBreakdown As List(Of FeeEarnerBreakdownItemSAM4)
        Get
            If moFeeEarnerBreakdown Is Nothing Then
                moFeeEarnerBreakdown = FeeEarnerBreakdownItemSAM4.GetFeeEarnerBreakdown(Me)
            End If
            Return moFeeEarnerBreakdown
        End Get
        Set(value As List(Of FeeEarnerBreakdownItemSAM4))
            moFeeEarnerBreakdown = value
        End Set
    End Property

    ''' <summary>
    ''' Returns every bill for a handler code as one item per result row. It returns an empty list,
    ''' never Nothing, when the query throws, yields no table, or has no rows. It does not load
    ''' detail lines here.
    ''' </summary>
    Public Shared Function ListAllBillsForHandler(ByVal sHandler As String) As List(Of BillListItemSAM4)
        Dim oReturn As New List(Of BillListItemSAM4)

        Dim oTbl As DataTable = Nothing

        Try
            ' The handler code is the only parameter, and only the first result table is read.
            oTbl = DBCode.FillDataSetWithoutTransactionStayConnected("HandlerBillsAllSAM4", _
                New String() {sHandler}).Tables(0)
        Catch
            Return oReturn
        End Try

        If oTbl Is Nothing Then
            Return oReturn
        ElseIf oTbl.Columns Is Nothing Then
            oTbl.Dispose()
            oTbl = Nothing
            Return oReturn
        ElseIf oTbl.Rows.Count = 0 Then
            oTbl.Dispose()
            oTbl = Nothing
            Return oReturn
        End If

        For Each oRow As DataRow In oTbl.Rows
            Dim oItem As New BillListItemSAM4

            oItem.ActualAddressee = oRow("Addressee").ToString
            oItem.Addressee = oRow("Addressee").ToString
            ' CR LF pairs become single spaces, so "A Ltd" CR LF "1 High St" becomes "A Ltd 1 High
            ' St". Lone CR or LF characters are left as they are.
            oItem.ListAddressee = oItem.Addressee.Replace(Chr(13) & Chr(10), " ")

            oItem.Address = oRow("ClientAddress").ToString
            oItem.ListAddress = oItem.Address.Replace(Chr(13) & Chr(10), " ")

            ' Numeric and date columns map DBNull to 0 or Nothing. String columns go through
            ' ToString, which turns DBNull into an empty string.
            If Not IsDBNull(oRow("BILLDATE")) Then
                oItem.BillDate = oRow("BILLDATE")
            Else
                oItem.BillDate = Nothing
            End If

            If Not IsDBNull(oRow("DRAFTNO")) Then
                oItem.DraftNo = oRow("DRAFTNO")
            Else
                oItem.DraftNo = 0
            End If

            ' One INVOICENO column feeds both InvoiceNo and BillNo.
            If Not IsDBNull(oRow("INVOICENO")) Then
                oItem.InvoiceNo = oRow("INVOICENO")
                oItem.BillNo = oRow("INVOICENO")
            Else
                oItem.InvoiceNo = 0
                oItem.BillNo = 0
            End If

            oItem.Matter = oRow("MATTER").ToString

            If Not IsDBNull(oRow("TOTAL")) Then
                oItem.Total = oRow("TOTAL")
            Else
                oItem.Total = 0
            End If

            If Not IsDBNull(oRow("TOTALNET")) Then
                oItem.TotalNet = oRow("TOTALNET")
            Else
                oItem.TotalNet = 0
            End If

            If Not IsDBNull(oRow("TOTALVAT")) Then
                oItem.TotalVat = oRow("TOTALVAT")
            Else
                oItem.TotalVat = 0
            End If

            oItem.Type = oRow("TYPE").ToString

            oItem.Message = oRow("MESSAGE").ToString()

            ' These column names contain spaces and must match the procedure's output exactly, or
            ' the indexer throws.
            oItem.RequestedBy = oRow("Requested By").ToString()
            oItem.RequestedByCode = oRow("Requested Code").ToString()
            oItem.FECode = oRow("FeCode").ToString()
            If Not IsDBNull(oRow("WriteDown")) Then
                oItem.WriteDown = oRow("WriteDown")
            Else
                oItem.WriteDown = Nothing
            End If

            oItem.Description = oRow("Description").ToString()

            oItem.TransferToPay = oRow("TransferToPay").ToString()
            oItem.OpenInvoice = oRow("OpenInvoice").ToString()
            If Not IsDBNull(oRow("CreditInvoiceNo")) Then
                oItem.CreditInvoiceNo = oRow("CreditInvoiceNo")
            Else
                oItem.CreditInvoiceNo = 0
            End If

            oItem.Description = oRow("Description").ToString()
            oItem.Released = oRow("Released").ToString()
            ' Only the exact text "Y" yields "Y". Null, "y" or any other value becomes "N".
            If IsDBNull(oRow("ProForma")) Then
                oItem.Proforma = "N"
            ElseIf oRow("ProForma").ToString = "Y" Then
                oItem.Proforma = "Y"
            Else
                oItem.Proforma = "N"
            End If
            If IsDBNull(oRow("DefaultBillLayoutReportID")) Then
                oItem.DefaultBillReportLayoutID = 0
            Else
                oItem.DefaultBillReportLayoutID = oRow("DefaultBillLayoutReportID")
            End If

            oReturn.Add(oItem)
        Next

        oTbl.Dispose()
        oTbl = Nothing

        Return oReturn
    End Function

    ''' <summary>
    ''' Loads one bill by draft number from the first row of the result. It returns Nothing if the
    ''' query throws or returns no table or no rows. Unlike the list loader, it does not fill
    ''' ListAddressee or ListAddress.
    ''' </summary>
    Public Shared Function GetBill(ByVal nDraftNo As Integer) As BillListItemSAM4
        Dim oTbl As DataTable = Nothing

        Try
            oTbl = DBCode.FillDataSetWithoutTransactionStayConnected("GetDraftBillSAM4",
                                                             New String() {nDraftNo.ToString}).Tables(0)
        Catch
            Return Nothing
        End Try

        If oTbl Is Nothing Then
            Return Nothing
        ElseIf oTbl.Columns Is Nothing Then
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        ElseIf oTbl.Rows.Count = 0 Then
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        End If

        Dim oRow As DataRow = oTbl.Rows(0)
        Dim sClientName As String = oRow("Addressee").ToString()
        Dim sClientAddress As String = oRow("ClientAddress").ToString()

        Dim oItem As New BillListItemSAM4

        oItem.ActualAddressee = oRow("Addressee").ToString
        oItem.Addressee = sClientName
        oItem.Address = sClientAddress
        If Not IsDBNull(oRow("BILLDATE")) Then
            oItem.BillDate = oRow("BILLDATE")
        Else
            oItem.BillDate = Nothing
        End If

        If Not IsDBNull(oRow("DRAFTNO")) Then
            oItem.DraftNo = oRow("DRAFTNO")
        Else
            oItem.DraftNo = 0
        End If

        If Not IsDBNull(oRow("INVOICENO")) Then
            oItem.InvoiceNo = oRow("INVOICENO")
            oItem.BillNo = oRow("INVOICENO")
        Else
            oItem.InvoiceNo = 0
            oItem.BillNo = 0
        End If


        oItem.Matter = oRow("MATTER").ToString

        If Not IsDBNull(oRow("TOTAL")) Then
            oItem.Total = oRow("TOTAL")
        Else
            oItem.Total = 0
        End If

        If Not IsDBNull(oRow("TOTALNET")) Then
            oItem.TotalNet = oRow("TOTALNET")
        Else
            oItem.TotalNet = 0
        End If

        If Not IsDBNull(oRow("TOTALVAT")) Then
            oItem.TotalVat = oRow("TOTALVAT")
        Else
            oItem.TotalVat = 0
        End If


        oItem.Type = oRow("TYPE").ToString

        oItem.Message = oRow("MESSAGE").ToString()

        oItem.RequestedBy = oRow("Requested By").ToString()
        oItem.RequestedByCode = oRow("Requested Code").ToString()
        oItem.FECode = oRow("FeCode").ToString()
        If Not IsDBNull(oRow("WriteDown")) Then
            oItem.WriteDown = oRow("WriteDown")
        Else
            oItem.WriteDown = Nothing
        End If

        oItem.Description = oRow("Description").ToString()

        oItem.TransferToPay = oRow("TransferToPay").ToString()
        oItem.OpenInvoice = oRow("OpenInvoice").ToString()
        If Not IsDBNull(oRow("CreditInvoiceNo")) Then
            oItem.CreditInvoiceNo = oRow("CreditInvoiceNo")
        Else
            oItem.CreditInvoiceNo = 0
        End If

        oItem.Description = oRow("Description").ToString()
        oItem.Released = oRow("Released").ToString()
        If IsDBNull(oRow("ProForma")) Then
            oItem.Proforma = "N"
        ElseIf oRow("ProForma").ToString = "Y" Then
            oItem.Proforma = "Y"
        Else
            oItem.Proforma = "N"
        End If
        If IsDBNull(oRow("DefaultBillLayoutReportID")) Then
            oItem.DefaultBillReportLayoutID = 0
        Else
            oItem.DefaultBillReportLayoutID = oRow("DefaultBillLayoutReportID")
        End If
        ' These checks let the procedure omit the two columns. If a column is absent or null, the
        ' property keeps False.
        If oRow.Table.Columns.Contains("CompositeBill") Then
            If IsDBNull(oRow("CompositeBill")) Then
                oItem.CompositeBill = False
            Else
                oItem.CompositeBill = Convert.ToBoolean(oRow("CompositeBill"))
            End If
        End If
        If oRow.Table.Columns.Contains("MatterClosed") Then
            If IsDBNull(oRow("MatterClosed")) Then
                oItem.MatterClosed = False
            Else
                oItem.MatterClosed = Convert.ToBoolean(oRow("MatterClosed"))
            End If
        End If
        oTbl.Dispose()
        oTbl = Nothing

        Return oItem
    End Function

    ''' <summary>
    ''' Makes a deep copy by serializing this object to memory and deserializing it. Detail lists
    ''' that are already loaded are copied as well; unloaded ones stay Nothing. Any exception is
    ''' swallowed after the stream is disposed, and Nothing is returned.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim oStr As MemoryStream = Nothing

        Try
            oStr = New MemoryStream
            Dim oFormatter As New BinaryFormatter
            oFormatter.Serialize(oStr, Me)
            ' The stream must be rewound before deserializing, because reading from the end
            ' position would fail.
            oStr.Seek(0, SeekOrigin.Begin)


            Dim oReturn As BillListItemSAM4 = _
                TryCast(oFormatter.Deserialize(oStr), BillListItemSAM4)

            oStr.Dispose()
            oStr = Nothing

            Return oReturn
        Catch
            If Not oStr Is Nothing Then
                oStr.Dispose()
                oStr = Nothing
            End If

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the header through SetDraftBillHeaderSAM4, using a clone's field values. The parameter
    ''' order below must match the procedure. It returns a freshly loaded bill, or Nothing on a
    ''' database error, an empty result, or a null or zero ID. The current instance is not updated,
    ''' so callers should use the returned object.
    ''' </summary>
    Public Function Save() As BillListItemSAM4
        Dim oClone As BillListItemSAM4 = DirectCast(Clone(), BillListItemSAM4)

        Dim oTbl As DataTable = Nothing
        Dim nRID As Integer

        Dim sDraftNo As String = oClone.DraftNo.ToString
        If sDraftNo = "0" Then
            sDraftNo = ""
        End If

        Try
            ' The current user's handler is inserted as the second parameter and is not taken from
            ' the bill. Dates are sent as yyyyMMdd text.
            oTbl = DBCode.FillDataSetStayConnected("SetDraftBillHeaderSAM4", _
                                                   New String() {sDraftNo, _
                                                   CurrentUser.msCurrentHandler, _
                                                   oClone.Matter, _
                                                   oClone.Addressee, _
                                                   oClone.Address, _
                                                   oClone.BillDate.ToString("yyyyMMdd"), _
                                                   oClone.WriteDown.ToString("yyyyMMdd"), _
                                                   oClone.Description, _
                                                   oClone.RequestedByCode, _
                                                   oClone.FECode, _
                                                   oClone.Type, _
                                                   oClone.OpenInvoice, _
                                                   oClone.Message, _
                                                   oClone.TransferToPay, _
                                                   oClone.CreditInvoiceNo.ToString, _
                                                   oClone.Released, _
                                                   oClone.Proforma, _
                                                   oClone.DefaultBillReportLayoutID.ToString, _
                                                   oClone.Branch
                                                   }).Tables(0)
        Catch ex As Exception
            ' Any database error is logged and reported to the caller as Nothing.
            Application.LogHandledError(ex)
            Return Nothing
        End Try

        If oTbl.Rows.Count = 0 Then

            oTbl.Dispose()
            oTbl = Nothing

            Return Nothing
        Else
            nRID = 0

            Try
                ' A missing ID column throws, and the catch below turns that into Nothing. A null
                ' ID leaves nRID at 0.
                If Not IsDBNull(oTbl.Rows(0)("ID")) Then
                    nRID = oTbl.Rows(0)("ID")
                End If
            Catch
                oTbl.Dispose()
                oTbl = Nothing
                Return Nothing
            End Try

            oTbl.Dispose()
            oTbl = Nothing

            If nRID = 0 Then
                Return Nothing
            Else
                ' The returned ID is passed to GetBill as the draft number.
                Return GetBill(nRID)
            End If
        End If
    End Function
End Class
