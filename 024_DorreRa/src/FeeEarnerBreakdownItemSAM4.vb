''' <summary>
''' Holds one fee earner's share of a SAM4 bill and loads lists of these shares from SAM4-specific
''' queries keyed by the bill's draft number. Each loaded item takes its ID from the "BreakNO"
''' column and gets a reference back to the bill it was loaded for. Unlike FeeEarnerBreakdownItem,
''' it has no VAT calculation figure. Failed or empty queries give an empty list, and Clone shares
''' the bill reference with the copy.
''' </summary>
<Serializable>
Public Class FeeEarnerBreakdownItemSAM4
    Implements ICloneable
    ''' <summary>
    ''' Back-reference to the owning SAM4 bill. Loaders and Clone share it by reference.
    ''' </summary>
    Private m_oBill As BillListItemSAM4
    Dim _ID As Integer
    Dim _FeeEarnerCode As String
    Dim _FeeEarner As String
    Dim _ShortPercent As Decimal
    Dim _Percent As Decimal
    Dim _Value As Decimal
    Dim _VATCode As String
    Dim _VATAmount As Decimal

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

    Public Property Bill() As BillListItemSAM4
        Get
            Return m_oBill
        End Get
        Set(ByVal value As BillListItemSAM4)
            m_oBill = value
        End Set
    End Property

    ''' <summary>
    ''' Runs "GetFeeEarnerBreakdownSAM4" with the draft number as text and maps the first returned
    ''' table, keeping its row order.
    ''' </summary>
    Public Shared Function GetFeeEarnerBreakdown(ByVal oBill As BillListItemSAM4) As List(Of FeeEarnerBreakdownItemSAM4)
        Dim arRet As New List(Of FeeEarnerBreakdownItemSAM4)

        Dim oData As DataTable = Nothing
        ' Any exception here returns an empty list, so a Nothing bill or a result with no tables
        ' looks the same as a bill with no breakdown.
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetFeeEarnerBreakdownSAM4", {oBill.DraftNo.ToString}).Tables(0)
        Catch
            Return arRet
        End Try
        If oData Is Nothing Then
            Return arRet
        End If

        ' An empty table is disposed and the new, empty list is returned without entering the
        ' loop.
        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return arRet
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oItem As New FeeEarnerBreakdownItemSAM4
            ' Rows with a null BreakNO are dropped, so item count can be below row count. A column
            ' missing from the result throws past the Try to the caller.
            If Not IsDBNull(oRow.Item("BreakNO")) Then
                oItem.ID = CInt(oRow.Item("BreakNO"))
                oItem.Bill = oBill
                ' A null FeeEarner or FeeEarnerCode becomes an empty string through ToString.
                oItem.FeeEarner = oRow.Item("FeeEarner").ToString
                oItem.FeeEarnerCode = oRow.Item("FeeEarnerCode").ToString
                ' Each numeric column falls back to 0 on its own. For example, BreakNO 3,
                ' SHORTPERCENT null and PERCENT 40 gives ID 3, ShortPercent 0 and Percent 40.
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
                ' Only "VAT Amount" is read; this class has no field for a "VAT Calculation"
                ' column, so any such column is ignored.
                If Not IsDBNull(oRow.Item("VAT Amount")) Then
                    oItem.VATAmount = CDec(oRow.Item("VAT Amount"))
                Else
                    oItem.VATAmount = 0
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
    ''' Same mapping as GetFeeEarnerBreakdown, fed instead by the "GetDefaultFeeEarnerBreakdownSAM4"
    ''' query. Edits to the mapping belong in both methods.
    ''' </summary>
    Public Shared Function GetDefaultFeeEarnerBreakdown(ByVal oBill As BillListItemSAM4) As List(Of FeeEarnerBreakdownItemSAM4)
        Dim arRet As New List(Of FeeEarnerBreakdownItemSAM4)

        Dim oData As DataTable = Nothing
        Try
            ' Here too any exception, including from a Nothing bill, yields an empty list.
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetDefaultFeeEarnerBreakdownSAM4", {oBill.DraftNo.ToString}).Tables(0)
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
            Dim oItem As New FeeEarnerBreakdownItemSAM4
            If Not IsDBNull(oRow.Item("BreakNO")) Then
                oItem.ID = CInt(oRow.Item("BreakNO"))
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
                oItem.VATCode = oRow.Item("VATCode").ToString
                arRet.Add(oItem)
            End If
        Next

        oData.Dispose()
        oData = Nothing
        Return arRet
    End Function

    ''' <summary>
    ''' Returns a shallow copy that shares this item's BillListItemSAM4 instance.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        'All fields are value types or strings, so copying them across gives a full copy
        Dim oFeeEarner As BillListItemSAM4 = m_oBill
        ' The bill is detached during MemberwiseClone and reattached afterwards, and the copy
        ' receives the same reference through its Bill property.
        m_oBill = Nothing
        Try
            Dim oClonedFeeEarner As FeeEarnerBreakdownItemSAM4 = TryCast(Me.MemberwiseClone(), FeeEarnerBreakdownItemSAM4)
            oClonedFeeEarner.Bill = oFeeEarner
            m_oBill = oFeeEarner
            Return oClonedFeeEarner
        Catch
            ' On failure the original bill reference is restored and Nothing is returned, leaving
            ' this item unchanged.
            If m_oBill Is Nothing Then
                m_oBill = oFeeEarner
            End If
            Return Nothing
        End Try
    End Function
End Class
