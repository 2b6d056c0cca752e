''' <summary>
''' Holds one fee earner's share of a bill (percentages, value and VAT figures) and loads lists of
''' these shares from the database. Both shared loaders run a named query keyed by the bill's draft
''' number and turn each result row into an item. They attach the same bill reference to every item,
''' so each item points back at its bill. Both return an empty list instead of throwing when the
''' query fails or yields nothing. Clone gives a copy whose value fields are separate but whose Bill
''' still refers to the original bill object.
''' </summary>
<Serializable>
Public Class FeeEarnerBreakdownItem
    Implements ICloneable
    ''' <summary>
    ''' Back-reference to the owning bill. It is shared by reference and never copied, and that
    ''' includes Clone.
    ''' </summary>
    Private m_oBill As BillListItem
    Dim _ID As Integer
    Dim _FeeEarnerCode As String
    Dim _FeeEarner As String
    Dim _ShortPercent As Decimal
    Dim _Percent As Decimal
    Dim _Value As Decimal
    Dim _VATCode As String
    Dim _VATAmount As Decimal
    ''' <summary>
    ''' Read from the "VAT Calculation" column and left at 0 when that column is null.
    ''' </summary>
    Dim _VATCalculation As Decimal

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property FeeEarnerCode As String
        Get
            Return _FeeEarnerCode
        End Get
        Set(ByVal value As String)
            _FeeEarnerCode = value
        End Set
    End Property

    Public Property FeeEarner As String
        Get
            Return _FeeEarner
        End Get
        Set(ByVal value As String)
            _FeeEarner = value
        End Set
    End Property

    Public Property ShortPercent As Decimal
        Get
            Return _ShortPercent
        End Get
        Set(ByVal value As Decimal)
            _ShortPercent = value
        End Set
    End Property

    Public Property Percent As Decimal
        Get
            Return _Percent
        End Get
        Set(ByVal value As Decimal)
            _Percent = value
        End Set
    End Property

    Public Property Value As Decimal
        Get
            Return _Value
        End Get
        Set(ByVal value As Decimal)
            _Value = value
        End Set
    End Property

    Public Property VATCode As String
        Get
            Return _VATCode
        End Get
        Set(ByVal value As String)
            _VATCode = value
        End Set
    End Property

    Public Property VATAmount As Decimal
        Get
            Return _VATAmount
        End Get
        Set(ByVal value As Decimal)
            _VATAmount = value
        End Set
    End Property

    Public Property VATCalculation As Decimal
        Get
            Return _VATCalculation
        End Get
        Set(ByVal value As Decimal)
            _VATCalculation = value
        End Set
    End Property


    Public Property Bill() As BillListItem
        Get
            Return m_oBill
        End Get
        Set(ByVal value As BillListItem)
            m_oBill = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the bill's draft number, as text, to the "GetFeeEarnerBreakdown" query and maps the
    ''' first returned table to items. The list keeps the table's row order.
    ''' </summary>
    Public Shared Function GetFeeEarnerBreakdown(ByVal oBill As BillListItem) As List(Of FeeEarnerBreakdownItem)
        Dim arRet As New List(Of FeeEarnerBreakdownItem)

        Dim oData As DataTable = Nothing
        ' Any exception in the Try returns an empty list. That covers reading oBill.DraftNo and
        ' Tables(0), so a Nothing bill or a result with no tables gives zero items. Callers cannot
        ' tell a failure from an empty breakdown.
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetFeeEarnerBreakdown", {oBill.DraftNo.ToString}).Tables(0)
        Catch
            Return arRet
        End Try
        If oData Is Nothing Then
            Return arRet
        End If

        ' The loop would add nothing to an empty table, so it is disposed here and the new, empty
        ' list is returned.
        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return arRet
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oItem As New FeeEarnerBreakdownItem
            ' Rows with a null RECORDID are skipped, so the list can be shorter than the table. A
            ' missing column name throws outside the Try and reaches the caller.
            If Not IsDBNull(oRow.Item("RECORDID")) Then
                oItem.ID = CInt(oRow.Item("RECORDID"))
                oItem.Bill = oBill
                ' ToString turns a null FeeEarner or FeeEarnerCode into an empty string, not
                ' Nothing.
                oItem.FeeEarner = oRow.Item("FeeEarner").ToString
                oItem.FeeEarnerCode = oRow.Item("FeeEarnerCode").ToString
                ' Each numeric column is null-checked on its own. For example, RECORDID 7, PERCENT
                ' null and VALUE 250 gives ID 7, Percent 0 and Value 250.
                If Not IsDBNull(oRow.Item("SHORTPERCENT")) Then
                    oItem.ShortPercent = CDec(oRow.Item("SHORTPERCENT"))
                Else
                    oItem.ShortPercent = 0
                End If
                If Not IsDBNull(oRow.Item("PERCENT")) Then
                    oItem.Percent = CDec(oRow.Item("PERCENT"))
                Else
                    oItem.Percent = 0
                End If
                If Not IsDBNull(oRow.Item("VALUE")) Then
                    oItem.Value = CDec(oRow.Item("VALUE"))
                Else
                    oItem.Value = 0
                End If
                ' These column names contain spaces and must match the query's output exactly.
                If Not IsDBNull(oRow.Item("VAT Amount")) Then
                    oItem.VATAmount = CDec(oRow.Item("VAT Amount"))
                Else
                    oItem.VATAmount = 0
                End If
                If Not IsDBNull(oRow.Item("VAT Calculation")) Then
                    oItem.VATCalculation = CDec(oRow.Item("VAT Calculation"))
                Else
                    oItem.VATCalculation = 0
                End If
                oItem.VATCode = oRow.Item("VATCode").ToString()
                arRet.Add(oItem)
            End If
        Next

        oData.Dispose()
        oData = Nothing
        Return arRet
    End Function

    ''' <summary>
    ''' Maps rows exactly as GetFeeEarnerBreakdown does but runs the "GetDefaultFeeEarnerBreakdown"
    ''' query. A change to the column mapping must be made in both methods.
    ''' </summary>
    Public Shared Function GetDefaultFeeEarnerBreakdown(ByVal oBill As BillListItem) As List(Of FeeEarnerBreakdownItem)
        Dim arRet As New List(Of FeeEarnerBreakdownItem)

        Dim oData As DataTable = Nothing
        ' Failures are handled as in GetFeeEarnerBreakdown: any exception, including a Nothing
        ' bill, yields an empty list.
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetDefaultFeeEarnerBreakdown", {oBill.DraftNo.ToString}).Tables(0)
        Catch
            Return arRet
        End Try
        If oData Is Nothing Then
            Return arRet
        End If

        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return arRet
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oItem As New FeeEarnerBreakdownItem
            If Not IsDBNull(oRow.Item("RECORDID")) Then
                oItem.ID = CInt(oRow.Item("RECORDID"))
                oItem.Bill = oBill
                oItem.FeeEarner = oRow.Item("FeeEarner").ToString
                oItem.FeeEarnerCode = oRow.Item("FeeEarnerCode").ToString
                If Not IsDBNull(oRow.Item("SHORTPERCENT")) Then
                    oItem.ShortPercent = CDec(oRow.Item("SHORTPERCENT"))
                Else
                    oItem.ShortPercent = 0
                End If
                If Not IsDBNull(oRow.Item("PERCENT")) Then
                    oItem.Percent = CDec(oRow.Item("PERCENT"))
                Else
                    oItem.Percent = 0
                End If
                If Not IsDBNull(oRow.Item("VALUE")) Then
                    oItem.Value = CDec(oRow.Item("VALUE"))
                Else
                    oItem.Value = 0
                End If
                If Not IsDBNull(oRow.Item("VAT Amount")) Then
                    oItem.VATAmount = CDec(oRow.Item("VAT Amount"))
                Else
                    oItem.VATAmount = 0
                End If
                If Not IsDBNull(oRow.Item("VAT Calculation")) Then
                    oItem.VATCalculation = CDec(oRow.Item("VAT Calculation"))
                Else
                    oItem.VATCalculation = 0
                End If
                oItem.VATCode = oRow.Item("VATCode").ToString
                arRet.Add(oItem)
            End If
        Next

        oData.Dispose()
        oData = Nothing
        Return arRet
    End Function

    ''' <summary>
    ''' Returns a shallow copy whose Bill is the same BillListItem instance as this item's, not a
    ''' copy of it.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        'All fields are value types or strings, so copying them across gives a full copy
        Dim oFeeEarner As BillListItem = m_oBill
        ' m_oBill is cleared before MemberwiseClone and put back right after. The copy therefore
        ' starts with no bill and is then given the original reference explicitly.
        m_oBill = Nothing
        Try
            Dim oClonedFeeEarner As FeeEarnerBreakdownItem = TryCast(Me.MemberwiseClone(), FeeEarnerBreakdownItem)
            oClonedFeeEarner.Bill = oFeeEarner
            m_oBill = oFeeEarner
            Return oClonedFeeEarner
        Catch
            ' If cloning throws, this item's bill is restored before Nothing is returned, so a
            ' failed Clone leaves the item as it was.
            If m_oBill Is Nothing Then
                m_oBill = oFeeEarner
            End If
            Return Nothing
        End Try
    End Function
End Class
