''' <summary>
''' One line of a draft bill is held here, together with the bill it belongs to, and it is read from
''' and written to the database through stored procedures. The shared ListBillDetails runs
''' GetBillDetails for a bill's draft number and turns each row into an item linked to that bill,
''' building a cut-down ShortNarrative for display. Save sends the item's codes, narrative and
''' amounts back through SetDraftBillDetail and reports the outcome as one of three results. Clone
''' copies the item and keeps the bill link on both the copy and the original.
''' </summary>
<Serializable()> Public Class BillDetailItem
    Implements ICloneable


    ''' <summary>
    ''' Callers can tell a write that changed nothing (Fail, when the call returns zero or less)
    ''' from one that threw an exception (ErrorRaised).
    ''' </summary>
    Public Enum BillDetailItemSaveResult
        Success
        Fail
        ErrorRaised
    End Enum

    ''' <summary>
    ''' Backing field for Bill; Save reads its DraftNo, so the bill must be set before Save is
    ''' called.
    ''' </summary>
    Private m_oBill As BillListItem

    Public Property ID As Integer
    Public Property Type As String
    Public Property FeeEarnerCode As String
    Public Property FeeEarner As String
    Public Property NominalCode As String
    Public Property Nominal As String
    Public Property Narrative As String
    Public Property ShortNarrative As String
    Public Property Net As Double
    Public Property VATCode As String
    Public Property VATRate As Double
    Public Property VATValue As Double
    Public Property Sequence As Integer
    Public Property OverrideVATValue As Boolean = False


    ''' <summary>
    ''' Only the codes (FeeEarnerCode, NominalCode, VATCode) are written, not the display names,
    ''' VATRate or ShortNarrative; Net and VATValue are sent as text from Double.ToString, which
    ''' formats them under the current culture.
    ''' </summary>
    Public Function Save() As BillDetailItemSaveResult
        ' The override flag is passed to the procedure as the text "1" or "0" rather than as a
        ' Boolean.
        Dim sOverrideVAT As String = "0"

        If OverrideVATValue Then
            sOverrideVAT = "1"
        End If

        Try
            ' The DraftNo lookup sits inside the Try, so an unset Bill gives ErrorRaised rather
            ' than an unhandled exception; a returned count above zero is taken as success.
            If DBCode.ExecuteNonQueryStayConnected("SetDraftBillDetail",
                                                   ID.ToString(),
                                                   m_oBill.DraftNo.ToString(),
                                                   Type,
                                                   FeeEarnerCode,
                                                   NominalCode,
                                                   Narrative,
                                                   Net.ToString(),
                                                   VATCode,
                                                   VATValue.ToString(),
                                                   sOverrideVAT) > 0 Then
                Return BillDetailItemSaveResult.Success
            End If
        Catch
            Return BillDetailItemSaveResult.ErrorRaised
        End Try

        Return BillDetailItemSaveResult.Fail

    End Function

    Public Property Bill As BillListItem
        Get
            Return m_oBill
        End Get
        Set(value As BillListItem)
            m_oBill = value
        End Set
    End Property


    ''' <summary>
    ''' A bill with no rows gives an empty list, while query errors are rethrown; rows whose ID is
    ''' null are skipped, and null Net, VAT rate, VAT value and line number become 0.
    ''' </summary>
    Public Shared Function ListBillDetails(oBill As BillListItem) As List(Of BillDetailItem)
        Dim oBillDetails As New List(Of BillDetailItem)
        Dim tbl As DataTable = Nothing

        Try
            ' A failed query is passed on to the caller, so an error is not mistaken for a bill
            ' with no lines.
            tbl = DBCode.FillDataSetWithoutTransactionStayConnected("GetBillDetails", oBill.DraftNo.ToString()).Tables(0)
        Catch
            Throw
        End Try

        If tbl Is Nothing Then
            Return oBillDetails
        End If

        If tbl.Rows.Count = 0 Then
            tbl.Dispose()
            tbl = Nothing
            Return oBillDetails
        End If

        For Each oRow As DataRow In tbl.Rows
            Dim oBillDetail As New BillDetailItem()
            If IsDBNull(oRow("ID")) Then
                Continue For
            End If

            oBillDetail.ID = oRow("ID")
            oBillDetail.Bill = oBill
            oBillDetail.FeeEarner = oRow("FeeEarner").ToString()
            oBillDetail.FeeEarnerCode = oRow("FeeEarnerCode").ToString()
            oBillDetail.Narrative = oRow("Narrative").ToString()

            ' Newlines are replaced after the cut, so each CRLF pair shortens the text by one
            ' character, and a single pass turns a run of four spaces into two, not one.
            If oBillDetail.Narrative.Length > 110 Then
                oBillDetail.ShortNarrative = oBillDetail.Narrative.Substring(0, 110).Replace(vbNewLine, " ").Replace("  ", " ")
            Else
                oBillDetail.ShortNarrative = oBillDetail.Narrative.Replace(vbNewLine, " ").Replace("  ", " ")
            End If


            ' If the last space is past position 90, the text is cut there so no word is split.
            ' For example, 110 characters with the last space at 104 leave 104 characters. This
            ' only applies to narratives that were cut; shorter ones are left whole.
            If oBillDetail.Narrative.Length > 110 AndAlso oBillDetail.ShortNarrative.LastIndexOf(" ") > 90 Then
                oBillDetail.ShortNarrative = oBillDetail.ShortNarrative.Substring(0, oBillDetail.ShortNarrative.LastIndexOf(" "))
            End If

            oBillDetail.Nominal = oRow("Nominal").ToString()
            oBillDetail.NominalCode = oRow("NominalCode").ToString()

            If Not IsDBNull(oRow("Net Value")) Then
                oBillDetail.Net = oRow("Net Value")
            Else
                oBillDetail.Net = 0
            End If

            If Not IsDBNull(oRow("VAT Rate")) Then
                oBillDetail.VATRate = oRow("VAT Rate")
            Else
                oBillDetail.VATRate = 0
            End If

            If Not IsDBNull(oRow("VAT Value")) Then
                oBillDetail.VATValue = oRow("VAT Value")
            Else
                oBillDetail.VATValue = 0
            End If

            oBillDetail.VATCode = oRow("VAT Code").ToString()

            oBillDetail.Type = oRow("RecordType").ToString

            If Not IsDBNull(oRow("LINENO")) Then
                oBillDetail.Sequence = oRow("LINENO")
            Else
                oBillDetail.Sequence = 0
            End If

            oBillDetail.OverrideVATValue = oRow("OverriddenVAT")

            oBillDetails.Add(oBillDetail)
        Next

        tbl.Dispose()
        tbl = Nothing

        Return oBillDetails
    End Function




    ''' <summary>
    ''' The copy shares the same BillListItem instance as the original; the other fields are copied
    ''' member by member.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim oBillList As BillListItem = m_oBill

        ' The bill reference is cleared before MemberwiseClone and put back afterwards on both
        ' objects, so the original ends with its link whether or not the copy succeeds.
        m_oBill = Nothing

        Try
            Dim oBillDetail As BillDetailItem = TryCast(Me.MemberwiseClone(), BillDetailItem)

            oBillDetail.Bill = oBillList
            m_oBill = oBillList

            Return oBillDetail
        Catch
        End Try

        ' Reached only if the copy failed; the bill link is restored and Nothing is returned, so
        ' callers must check for Nothing.
        If m_oBill Is Nothing Then
            m_oBill = oBillList
        End If

        Return Nothing

    End Function

End Class
