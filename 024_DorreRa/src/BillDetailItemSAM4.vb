' A draft bill line for the SAM4 variant is held here, with the same read, save and clone path as
' BillDetailItem plus display extras. ListBillDetails runs GetBillDetailsSAM4 for a bill's draft
' number and builds one item per row, reading Indent, OutlayCode, PreBilledOutlay and Style only
' when the result has those columns, and prefixing ShortNarrative with tabs by indent level. Two
' read-only properties turn Type and Style into a WPF Visibility and FontWeight for display. Save
' writes through SetDraftBillDetailSAM4, and Clone keeps the bill link on both copy and original.
Imports System.Windows

<Serializable()> Public Class BillDetailItemSAM4
    Implements ICloneable

    Public Enum BillDetailItemSaveResultSAM4
        Success
        Fail
        ErrorRaised
    End Enum

    ''' <summary>
    ''' Backing field for Bill; Save reads its DraftNo inside its Try, so an unset bill gives
    ''' ErrorRaised.
    ''' </summary>
    Private m_oBill As BillListItemSAM4

    Public Property ID As Integer
    Public Property Type As String
    Public Property FeeEarnerCode As String
    Public Property FeeEarner As String
    Public Property NominalCode As String
    Public Property Nominal As String
    Public Property Narrative As String
    Public Property ShortNarrative As String
    ''' <summary>
    ''' Nesting level from the optional Indent column; it stays 0 when the column is absent, and
    ''' levels of 2 and up add tabs to ShortNarrative.
    ''' </summary>
    Public Property Indent As Integer
    Public Property Net As Double
    Public Property VATCode As String
    Public Property VATRate As Double
    Public Property VATValue As Double
    Public Property Sequence As Integer
    ''' <summary>
    ''' Stays empty when the column is missing or when its value is empty or null.
    ''' </summary>
    Public Property OutlayCode As String = String.Empty
    Public Property PreBilledOutlay As Boolean = False
    ''' <summary>
    ''' Only the value 1 has a meaning here, giving a bold narrative; any other value gives regular
    ''' weight.
    ''' </summary>
    Public Property Style As Integer = 0


    ''' <summary>
    ''' Only a Type of "n" or "N" hides the comment; null, empty and any other type leave it
    ''' visible.
    ''' </summary>
    Public ReadOnly Property CommentVisibility As Visibility
        Get
            If String.IsNullOrEmpty(Type) Then
                Return Visibility.Visible
            ElseIf Type.ToLower = "n" Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property NarrativeFontWeight As FontWeight
        Get
            If Style = 1 Then
                Return FontWeights.Bold
            Else
                Return FontWeights.Regular
            End If
        End Get
    End Property


    ''' <summary>
    ''' Same call shape as BillDetailItem.Save, but OutlayCode and the pre-billed flag (sent as "Y"
    ''' or "N") replace the VAT override flag; a count above zero is success, and an exception gives
    ''' ErrorRaised.
    ''' </summary>
    Public Function Save() As BillDetailItemSaveResultSAM4

        Try
            If DBCode.ExecuteNonQueryStayConnected("SetDraftBillDetailSAM4",
                                                   ID.ToString(),
                                                   m_oBill.DraftNo.ToString(),
                                                   Type,
                                                   FeeEarnerCode,
                                                   NominalCode,
                                                   Narrative,
                                                   Net.ToString(),
                                                   VATCode,
                                                   VATValue.ToString(),
                                                   OutlayCode,
                                                   CStr(IIf(PreBilledOutlay, "Y", "N"))) > 0 Then
                Return BillDetailItemSaveResultSAM4.Success
            End If
        Catch
            Return BillDetailItemSaveResultSAM4.ErrorRaised
        End Try

        Return BillDetailItemSaveResultSAM4.Fail

    End Function

    Public Property Bill As BillListItemSAM4
        Get
            Return m_oBill
        End Get
        Set(value As BillListItemSAM4)
            m_oBill = value
        End Set
    End Property


    ''' <summary>
    ''' Query errors are rethrown, while an empty result gives an empty list; rows with a null ID
    ''' are skipped, and null numeric values become 0.
    ''' </summary>
    Public Shared Function ListBillDetails(oBill As BillListItemSAM4) As List(Of BillDetailItemSAM4)
        Dim oBillDetails As New List(Of BillDetailItemSAM4)
        Dim tbl As DataTable = Nothing

        Try
            ' A failed query is passed on to the caller, so an error is not mistaken for a bill
            ' with no lines.
            tbl = DBCode.FillDataSetWithoutTransactionStayConnected("GetBillDetailsSAM4", oBill.DraftNo.ToString()).Tables(0)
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
            Dim oBillDetail As New BillDetailItemSAM4()
            If IsDBNull(oRow("ID")) Then
                Continue For
            End If

            oBillDetail.ID = oRow("ID")
            oBillDetail.Bill = oBill
            oBillDetail.FeeEarner = oRow("FeeEarner").ToString()
            oBillDetail.FeeEarnerCode = oRow("FeeEarnerCode").ToString()
            oBillDetail.Narrative = oRow("Narrative").ToString()

            ' The newline and double-space replacements run after the 110-character cut, so the
            ' text may already be shorter than 110 before the word-boundary trim.
            If oBillDetail.Narrative.Length > 110 Then
                oBillDetail.ShortNarrative = oBillDetail.Narrative.Substring(0, 110).Replace(vbNewLine, " ").Replace("  ", " ")
            Else
                oBillDetail.ShortNarrative = oBillDetail.Narrative.Replace(vbNewLine, " ").Replace("  ", " ")
            End If

            ' The short narrative is cut at 110 characters, then at the last space past position
            ' 90, as in BillDetailItem. Narratives that were not cut are left whole.
            If oBillDetail.Narrative.Length > 110 AndAlso oBillDetail.ShortNarrative.LastIndexOf(" ") > 90 Then
                oBillDetail.ShortNarrative = oBillDetail.ShortNarrative.Substring(0, oBillDetail.ShortNarrative.LastIndexOf(" "))
            End If

            ' Indent is read only if the column exists, so the same code handles results with or
            ' without it.
            If oRow.Table.Columns.Contains("Indent") Then
                oBillDetail.Indent = oRow("Indent")
            End If

            ' The loop counts down from Indent to 2, so Indent 3 adds two tabs, Indent 2 adds one,
            ' and 0 or 1 add none; the tabs are added after the word trim, so they do not count
            ' toward the 110 characters.
            For intCount As Integer = oBillDetail.Indent To 2 Step -1
                oBillDetail.ShortNarrative = vbTab + oBillDetail.ShortNarrative
            Next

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

            ' ToString turns a null value into an empty string, so a null OutlayCode leaves the
            ' default String.Empty.
            If oRow.Table.Columns.Contains("OutlayCode") AndAlso Not String.IsNullOrEmpty(oRow("OutlayCode").ToString()) Then
                oBillDetail.OutlayCode = CStr(oRow("OutlayCode"))
            End If

            ' Any value other than "Y" in either case, including null, gives False; without the
            ' column the default False stands.
            If oRow.Table.Columns.Contains("PreBilledOutlay") Then
                Dim bPreBilledOutlay As Boolean = False
                If Not String.IsNullOrEmpty(oRow("PreBilledOutlay").ToString()) AndAlso
                    oRow("PreBilledOutlay").ToString.ToUpper = "Y" Then

                    bPreBilledOutlay = True
                End If
                oBillDetail.PreBilledOutlay = bPreBilledOutlay
            End If

            ' Style is taken as it stands when the column is present; only 1 changes
            ' NarrativeFontWeight.
            If oRow.Table.Columns.Contains("Style") Then
                oBillDetail.Style = oRow("Style")
            End If

            oBillDetails.Add(oBillDetail)
        Next

        tbl.Dispose()
        tbl = Nothing

        Return oBillDetails
    End Function

    ''' <summary>
    ''' Works as BillDetailItem.Clone does: the bill reference is cleared for MemberwiseClone, then
    ''' set on both the copy and the original, so both share one BillListItemSAM4.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim oBillList As BillListItemSAM4 = m_oBill

        m_oBill = Nothing

        Try
            Dim oBillDetail As BillDetailItemSAM4 = TryCast(Me.MemberwiseClone(), BillDetailItemSAM4)

            oBillDetail.Bill = oBillList
            m_oBill = oBillList

            Return oBillDetail
        Catch
        End Try

        ' Reached only when the copy failed; the link is restored and Nothing is returned.
        If m_oBill Is Nothing Then
            m_oBill = oBillList
        End If

        Return Nothing

    End Function
End Class
