''' <summary>
''' Holds one bill header and turns database rows into bill objects. ListAllBillsForHandler and
''' GetBill run named queries through DBCode and copy each row's columns into properties. NULLs
''' become 0, Nothing or "N", and the addressee text is split into a name line and an address.
''' Detail lines and the fee-earner breakdown are fetched only when first read, and the fee, outlay
''' and misc totals are summed from those detail lines each time. Save sends a serialized clone's
''' header fields to the database and then reloads the saved bill through GetBill using the returned
''' ID.
''' </summary>
<Serializable>
Public Class BillListItem
    Implements ICloneable
    Public Property Matter As String
    Public Property ActualAddressee As String
    Public Property Addressee As String
    Public Property Address As String
    Public Property Type As String
    Public Property DraftNo As Integer
    Public Property InvoiceNo As Integer
    Public Property BillDate As Date
    Public Property TotalNet As Decimal
    Public Property TotalVat As Decimal
    Public Property Total As Decimal
    Public Property Message As String
    Public Property RequestedByCode As String
    Public Property RequestedBy As String
    ''' <summary>
    ''' Starts as an empty string, unlike the other string properties, so it is not Nothing until a
    ''' load or caller sets it.
    ''' </summary>
    Public Property FECode As String = ""
    Public Property WriteDown As Date
    Public Property Description As String
    Public Property TransferToPay As String
    Public Property OpenInvoice As String
    Public Property OurRef As String
    Public Property YourRef As String
    Public Property Released As String
    Public Property BillNo As Integer
    Public Property CreditInvoiceNo As Integer
    Public Property BillSent As String
    Public Property DefaultBillReportLayoutID As Integer
    Public Property BGControlID As Integer

    'Computed Columns
    Public Property TotalFees As Decimal
        Get
            ' Recomputed on every read from BillDetails, so the first read triggers the lazy
            ' detail load. Only lines whose Type is exactly "F" count, and the setter below
            ' discards any assigned value.
            Dim res As Decimal = 0
            For Each itm As BillDetailItem In BillDetails
                If itm.Type = "F" Then
                    res += itm.Net
                End If
            Next
            Return res
        End Get
        Set(value As Decimal)
        End Set
    End Property
    ''' <summary>
    ''' Same summation as TotalFees but over detail lines typed "O". Assignments are ignored.
    ''' </summary>
    Public Property TotalOutlay As Decimal
        Get
            Dim res As Decimal = 0
            For Each itm As BillDetailItem In BillDetails
                If itm.Type = "O" Then
                    res += itm.Net
                End If
            Next
            Return res
        End Get
        Set(value As Decimal)
        End Set
    End Property
    ''' <summary>
    ''' Same summation over detail lines typed "M". Lines with any other Type code fall into none of
    ''' the three totals.
    ''' </summary>
    Public Property TotalMisc As Decimal
        Get
            Dim res As Decimal = 0
            For Each itm As BillDetailItem In BillDetails
                If itm.Type = "M" Then
                    res += itm.Net
                End If
            Next
            Return res
        End Get
        Set(value As Decimal)
        End Set
    End Property
    ''' <summary>
    ''' Backing field for BillDetails. Nothing means the lines have not been loaded yet.
    ''' </summary>
    Private moBillDetails As List(Of BillDetailItem)
    ''' <summary>
    ''' Loads the detail lines on first read by passing this bill to BillDetailItem.ListBillDetails
    ''' and caches the list. Assigning a list, even Nothing, replaces the cache, and Nothing makes
    ''' the next read load again.
    ''' </summary>
    Public Property BillDetails As List(Of BillDetailItem)
        Get
            If moBillDetails Is Nothing Then moBillDetails = BillDetailItem.ListBillDetails(Me)
            Return moBillDetails
        End Get
        Set(value As List(Of BillDetailItem))
            moBillDetails = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for FeeEarnerBreakdown, left Nothing until first read.
    ''' </summary>
    Private moFeeEarnerBreakdown As List(Of FeeEarnerBreakdownItem)
    ''' <summary>
    ''' Lazily filled from FeeEarnerBreakdownItem.GetFeeEarnerBreakdown(Me) and cached the same way
    ''' as BillDetails.
    ''' </summary>
    Public Property FeeEarnerBreakdown As List(Of FeeEarnerBreakdownItem)
        Get
            If moFeeEarnerBreakdown Is Nothing Then moFeeEarnerBreakdown = FeeEarnerBreakdownItem.GetFeeEarnerBreakdown(Me)
            Return moFeeEarnerBreakdown
        End Get
        Set(value As List(Of FeeEarnerBreakdownItem))
            moFeeEarnerBreakdown = value
        End Set
    End Property

    ''' <summary>
    ''' Returns every bill row for the given handler code. On a query exception, a table without
    ''' columns or zero rows it returns an empty list, never Nothing.
    ''' </summary>
    Public Shared Function ListAllBillsForHandler(sHandler As String) As List(Of BillListItem)
        Dim bHasBGControl As Boolean = False
        Dim res As New List(Of BillListItem)
        Dim oTbl As DataTable = Nothing
        Try
            oTbl = DBCode.FillDataSetWithoutTransactionStayConnected("HandlerBillsAll", {sHandler}).Tables(0)
        Catch
            Return res
        End Try
        ' Each early exit disposes the table it was given before returning the empty list.
        If oTbl Is Nothing Then Return res
        If oTbl.Columns Is Nothing Then
            oTbl.Dispose()
            oTbl = Nothing
            Return res
        End If
        Try
            ' BGControlID is an optional column. When it is absent the loop below leaves
            ' BGControlID at its default 0 instead of reading a missing column.
            If oTbl.Columns.Contains("BGControlID") Then bHasBGControl = True
        Catch
        End Try
        If oTbl.Rows.Count = 0 Then
            oTbl.Dispose()
            oTbl = Nothing
            Return res
        End If
        For Each row As DataRow In oTbl.Rows
            'Address bit
            Dim sAddressee As String = row("Addressee").ToString
            Dim sAddress As String = ""
            Try
                ' The first line of Addressee becomes the name and the rest becomes Address. For
                ' example "Mr A\r\n1 High St\r\n\r\nTown" gives Addressee "Mr A" and, after the
                ' replacements below, Address "1 High St Town".
                sAddress = If(sAddressee.IndexOf(vbNewLine) > -1, sAddressee.Substring(sAddressee.IndexOf(vbNewLine) + 2), "")
                ' With no line break, IndexOf is -1 and Substring throws. The Catch then leaves
                ' sAddressee as the whole text and sAddress as "".
                sAddressee = sAddressee.Substring(0, sAddressee.IndexOf(vbNewLine))
                'Replace vbnewline with blanks
                sAddress = sAddress.Replace(vbNewLine, " ")
                ' Repeats until no double space is left, since one Replace pass can leave new
                ' pairs. For example "a    b" becomes "a  b", then "a b".
                While sAddress.IndexOf("  ") > -1
                    sAddress = sAddress.Replace("  ", " ")
                End While
                sAddress = sAddress.Trim
            Catch
            End Try
            Dim oNewItm As New BillListItem
            ' ActualAddressee keeps the untouched column text, line breaks included, alongside the
            ' split parts.
            oNewItm.ActualAddressee = row("Addressee").ToString
            oNewItm.Addressee = sAddressee
            oNewItm.Address = sAddress
            ' A NULL date becomes Nothing, which for Date is 01/01/0001.
            If Not IsDBNull(row("BILLDATE")) Then
                oNewItm.BillDate = row("BILLDATE")
            Else
                oNewItm.BillDate = Nothing
            End If
            If Not IsDBNull(row("DRAFTNO")) Then
                oNewItm.DraftNo = row("DRAFTNO")
            Else : oNewItm.DraftNo = 0
            End If
            If Not IsDBNull(row("INVOICENO")) Then
                oNewItm.InvoiceNo = row("INVOICENO")
            Else : oNewItm.InvoiceNo = 0
            End If
            oNewItm.Matter = row("MATTER").ToString
            If Not IsDBNull(row("TOTAL")) Then
                oNewItm.Total = row("TOTAL")
            Else : oNewItm.Total = 0
            End If
            If Not IsDBNull(row("TOTALNET")) Then
                oNewItm.TotalNet = row("TOTALNET")
            Else : oNewItm.TotalNet = 0
            End If
            If Not IsDBNull(row("TOTALVAT")) Then
                oNewItm.TotalVat = row("TOTALVAT")
            Else : oNewItm.TotalVat = 0
            End If
            oNewItm.Type = row("TYPE").ToString
            oNewItm.Message = row("MESSAGE").ToString
            oNewItm.RequestedBy = row("Requested By").ToString
            oNewItm.RequestedByCode = row("Requested Code").ToString
            oNewItm.FECode = row("FECode").ToString
            If Not IsDBNull(row("WriteDown")) Then
                oNewItm.WriteDown = row("WriteDown")
            Else : oNewItm.WriteDown = Nothing
            End If
            oNewItm.Description = row("Description").ToString
            oNewItm.TransferToPay = row("TransferToPay").ToString
            oNewItm.OpenInvoice = row("OpenInvoice").ToString
            oNewItm.OurRef = row("Our Ref").ToString
            oNewItm.YourRef = row("Your Ref").ToString
            If Not IsDBNull(row("CreditInvoiceNo")) Then
                oNewItm.CreditInvoiceNo = row("CreditInvoiceNo")
            Else : oNewItm.CreditInvoiceNo = 0
            End If
            ' In this list, BillNo is taken from the same INVOICENO column as InvoiceNo.
            If Not IsDBNull(row("INVOICENO")) Then
                oNewItm.BillNo = row("INVOICENO")
            Else : oNewItm.BillNo = 0
            End If
            oNewItm.Released = row("Released").ToString
            ' Only the exact text "Y" gives "Y". NULL, "y" or any other value is stored as "N".
            If IsDBNull(row("Bill Sent")) Then
                oNewItm.BillSent = "N"
            Else
                If row("Bill Sent").ToString = "Y" Then
                    oNewItm.BillSent = "Y"
                Else
                    oNewItm.BillSent = "N"
                End If
            End If
            'Bill Sent
            'Report Layout
            If IsDBNull(row("DefaultBillLayoutReportID")) Then
                oNewItm.DefaultBillReportLayoutID = 0
            Else
                oNewItm.DefaultBillReportLayoutID = row("DefaultBillLayoutReportID")
            End If
            ' Read only when the column check above found BGControlID in the result.
            If bHasBGControl Then
                'BG Control ID
                If IsDBNull(row("BGControlID")) Then
                    oNewItm.BGControlID = 0
                Else
                    oNewItm.BGControlID = row("BGControlID")
                End If
            End If
            res.Add(oNewItm)
        Next
        oTbl.Dispose()
        oTbl = Nothing
        Return res
    End Function

    ''' <summary>
    ''' Loads a single bill through the GetDraftBill query by draft number. It returns Nothing on a
    ''' query exception, a table without columns or no rows.
    ''' </summary>
    Public Shared Function GetBill(nDraftNo As Integer) As BillListItem
        Dim oTbl As DataTable = Nothing
        Dim bHasBGControl As Boolean = False
        Try
            oTbl = DBCode.FillDataSetWithoutTransactionStayConnected("GetDraftBill", {nDraftNo.ToString}).Tables(0)
        Catch
            Return Nothing
        End Try
        If oTbl Is Nothing Then Return Nothing
        If oTbl.Columns Is Nothing Then
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        End If
        Try
            If oTbl.Columns.Contains("BGControlID") Then bHasBGControl = True
        Catch
        End Try
        If oTbl.Rows.Count = 0 Then
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        End If
        ' Only the first returned row is read, and any further rows are ignored.
        Dim row As DataRow = oTbl.Rows(0)
        'Address bit
        Dim sAddressee As String = row("Addressee").ToString
        Dim sAddress As String = ""
        Try
            ' Same name/address split as the list method, except that line breaks inside the
            ' remainder are kept. Only runs of spaces are collapsed and the ends trimmed.
            sAddress = If(sAddressee.IndexOf(vbNewLine) > -1, sAddressee.Substring(sAddressee.IndexOf(vbNewLine) + 2), "")
            sAddressee = sAddressee.Substring(0, sAddressee.IndexOf(vbNewLine))
            ' Collapses repeated spaces until none are left, as in the list method.
            While sAddress.IndexOf("  ") > -1
                sAddress = sAddress.Replace("  ", " ")
            End While
            sAddress = sAddress.Trim
        Catch
        End Try
        Dim oNewItm As New BillListItem
        oNewItm.ActualAddressee = row("Addressee").ToString
        oNewItm.Addressee = sAddressee
        oNewItm.Address = sAddress
        If Not IsDBNull(row("BILLDATE")) Then
            oNewItm.BillDate = row("BILLDATE")
        Else
            oNewItm.BillDate = Nothing
        End If
        If Not IsDBNull(row("DRAFTNO")) Then
            oNewItm.DraftNo = row("DRAFTNO")
        Else : oNewItm.DraftNo = 0
        End If
        If Not IsDBNull(row("INVOICENO")) Then
            oNewItm.InvoiceNo = row("INVOICENO")
        Else : oNewItm.InvoiceNo = 0
        End If
        oNewItm.Matter = row("MATTER").ToString
        If Not IsDBNull(row("TOTAL")) Then
            oNewItm.Total = row("TOTAL")
        Else : oNewItm.Total = 0
        End If
        If Not IsDBNull(row("TOTALNET")) Then
            oNewItm.TotalNet = row("TOTALNET")
        Else : oNewItm.TotalNet = 0
        End If
        If Not IsDBNull(row("TOTALVAT")) Then
            oNewItm.TotalVat = row("TOTALVAT")
        Else : oNewItm.TotalVat = 0
        End If
        oNewItm.Type = row("TYPE").ToString
        oNewItm.Message = row("MESSAGE").ToString
        oNewItm.RequestedBy = row("Requested By").ToString
        oNewItm.RequestedByCode = row("Requested Code").ToString
        oNewItm.FECode = row("FeCode").ToString
        If Not IsDBNull(row("WriteDown")) Then
            oNewItm.WriteDown = row("WriteDown")
        Else : oNewItm.WriteDown = Nothing
        End If
        oNewItm.Description = row("Description").ToString
        oNewItm.TransferToPay = row("TransferToPay").ToString
        oNewItm.OpenInvoice = row("OpenInvoice").ToString
        oNewItm.OurRef = row("Our Ref").ToString
        oNewItm.YourRef = row("Your Ref").ToString
        If Not IsDBNull(row("CreditInvoiceNo")) Then
            oNewItm.CreditInvoiceNo = row("CreditInvoiceNo")
        Else : oNewItm.CreditInvoiceNo = 0
        End If
        ' Here BillNo comes from a "Bill Number" column rather than from INVOICENO.
        If Not IsDBNull(row("Bill Number")) Then
            oNewItm.BillNo = row("Bill Number")
        Else : oNewItm.BillNo = 0
        End If
        oNewItm.Description = row("Description").ToString
        oNewItm.Released = row("Released").ToString
        If IsDBNull(row("Bill Sent")) Then
            oNewItm.BillSent = "N"
        Else
            If row("Bill Sent").ToString = "Y" Then
                oNewItm.BillSent = "Y"
            Else
                oNewItm.BillSent = "N"
            End If
        End If
        'Bill Sent
        'Report Layout
        If IsDBNull(row("DefaultBillLayoutReportID")) Then
            oNewItm.DefaultBillReportLayoutID = 0
        Else
            oNewItm.DefaultBillReportLayoutID = row("DefaultBillLayoutReportID")
        End If
        If bHasBGControl Then
            'BG Control ID
            If IsDBNull(row("BGControlID")) Then
                oNewItm.BGControlID = 0
            Else
                oNewItm.BGControlID = row("BGControlID")
            End If
        End If
        oTbl.Dispose()
        oTbl = Nothing
        Return oNewItm
    End Function

    ''' <summary>
    ''' Makes a deep copy by binary-serializing the whole object, including any cached detail and
    ''' breakdown lists, then deserializing it. Returns Nothing if either step throws.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim ms As IO.MemoryStream = Nothing
        Try
            ms = New IO.MemoryStream
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Serialize(ms, Me)
            ' Rewinds the stream, because Deserialize reads from the current position, which is at
            ' the end after Serialize.
            ms.Seek(0, IO.SeekOrigin.Begin)
            Dim res As BillListItem = TryCast(bf.Deserialize(ms), BillListItem)
            ms.Dispose()
            ms = Nothing
            Return res
        Catch
        End Try
        If Not ms Is Nothing Then
            ms.Dispose()
            ms = Nothing
        End If
        ' Reached only after an exception, once the stream is disposed.
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes the header through SetDraftBillHeader using a clone's values, so this instance is not
    ''' changed. Returns a freshly loaded bill, or Nothing when the call throws, returns no row, or
    ''' yields no usable ID.
    ''' </summary>
    Public Function Save() As BillListItem
        Dim oBill As BillListItem = CType(Clone(), BillListItem)
        Dim oTbl As DataTable = Nothing
        Dim sDraftNo As String = oBill.DraftNo.ToString
        ' A DraftNo of 0 is sent as an empty string rather than "0".
        If sDraftNo = "0" Then sDraftNo = ""
        Try
            ' Dates go as yyyyMMdd text, so an unset BillDate or WriteDown (Nothing) is sent as
            ' "00010101". The current handler comes from CurrentUser.msCurrentHandler, not from
            ' the bill.
            oTbl = DBCode.FillDataSetStayConnected("SetDraftBillHeader", {sDraftNo, CurrentUser.msCurrentHandler, oBill.Matter, oBill.Addressee, oBill.Address, oBill.BillDate.ToString("yyyyMMdd"), oBill.WriteDown.ToString("yyyyMMdd"), oBill.Description, oBill.RequestedByCode, oBill.FECode, oBill.Type, oBill.OurRef, oBill.YourRef, oBill.OpenInvoice, oBill.Message, oBill.TransferToPay, oBill.CreditInvoiceNo.ToString, oBill.Released, oBill.BillSent, oBill.DefaultBillReportLayoutID.ToString}).Tables(0)

        Catch
            Return Nothing
        End Try
        ' Only the first row's ID column is used as the result of the save.
        If oTbl.Rows.Count = 0 Then
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        End If
        Dim nID As Integer = 0
        Try
            ' A NULL ID leaves nID at 0, and a value that cannot convert to Integer returns
            ' Nothing after disposing the table.
            If IsDBNull(oTbl.Rows(0)("ID")) = False Then
                nID = CInt(oTbl.Rows(0)("ID"))
            End If
        Catch ex As Exception
            oTbl.Dispose()
            oTbl = Nothing
            Return Nothing
        End Try
        oTbl.Dispose()
        oTbl = Nothing
        ' An ID of 0 is treated as a failed save.
        If nID = 0 Then Return Nothing
        ' The returned ID is passed to GetBill as a draft number, so the caller gets the bill as
        ' stored rather than the clone.
        Return GetBill(nID)
    End Function
End Class
