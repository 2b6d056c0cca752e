' Holds one cheque request as a serializable object, with two shared factories that build such
' objects from database rows. ListChequeRequestsForHandler runs the "HandlerRequestedCheques"
' query for a handler and maps every row. GetCheque runs "GetCheque" for one ID and maps only the
' first row. Both use the same column-to-property mapping: text columns go through ToString, so
' DBNull becomes an empty string, and ID, Date and Value fall back to 0 or Date.MinValue. A failed
' or empty fetch makes the list factory return an empty list and GetCheque return Nothing, instead
' of throwing. Clone makes a member-by-member copy.
Imports System.Data.SqlClient

<Serializable()> Public Class ChequeListItemSAM4
    Implements ICloneable

    ''' <summary>
    ''' Every field starts at its type default: 0 for numbers, Nothing for strings and Date.MinValue
    ''' for the date. A row with NULL ID, Date or Value therefore looks the same as an item that was
    ''' never loaded.
    ''' </summary>
    Private _ID As Integer
    Private _RequestDate As DateTime

    Private _RequestedByCode As String

    Private _RequestedBy As String

    Private _Bank As String
    Private _Narrative As String
    Private _LedgerNarrative As String
    ''' <summary>
    ''' Held as Double and converted with CDbl, so a decimal amount such as 125.50 becomes 125.5 and
    ''' may lose exactness on large or many-digit values.
    ''' </summary>
    Private _Value As Double
    Private _Supplier As String
    Private _Payee As String
    Private _FeeEarner As String
    Private _FeeEarnerCode As String
    Private _MatterCode As String

    Private _ChequeTypeCode As String


    Private _NominalCode As String
    Private _Nominal As String
    Private _ThirdParty As String
    Private _Notes As String
    Private _ClientOrOfficeAccount As String
    Private _OutlayCode As String
    Private _MatterFecode As String
    Private _Status As String
    ''' <summary>
    ''' Copied as raw text from the "EFTYorN" column. No conversion to Boolean happens here, so
    ''' callers must interpret the string themselves.
    ''' </summary>
    Private _EFTyorN As String
    Private _ClientCode As String
    Private _CaseAssCode As String
    Private _Payclient As String
    Private _OnceOffPayment As String

    ''' <summary>
    ''' Used by both factories, which fill in every property afterwards through the setters.
    ''' </summary>
    Public Sub New()

    End Sub
#Region " Properties "
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property RequestDate() As DateTime
        Get
            Return _RequestDate
        End Get
        Set(ByVal Value As DateTime)
            _RequestDate = Value

        End Set
    End Property

    Public Property RequestedByCode() As String
        Get
            Return _RequestedByCode
        End Get
        Set(ByVal Value As String)
            _RequestedByCode = Value

        End Set
    End Property

    Public Property RequestedBy() As String
        Get
            Return _RequestedBy
        End Get
        Set(ByVal Value As String)
            _RequestedBy = Value
        End Set
    End Property

    Public Property Bank() As String
        Get
            Return _Bank
        End Get
        Set(ByVal Value As String)
            _Bank = Value
        End Set
    End Property

    Public Property Narrative() As String
        Get
            Return _Narrative
        End Get
        Set(ByVal Value As String)
            _Narrative = Value
        End Set
    End Property

    Public Property LedgerNarrative() As String
        Get
            Return _LedgerNarrative
        End Get
        Set(ByVal Value As String)
            _LedgerNarrative = Value
        End Set
    End Property

    ''' <summary>
    ''' A NULL Value column and a real zero both end up as 0 here, so the two cannot be told apart.
    ''' </summary>
    Public Property Value() As Double
        Get
            Return _Value
        End Get
        Set(ByVal Value As Double)
            _Value = Value
        End Set
    End Property

    Public Property Supplier() As String
        Get
            Return _Supplier
        End Get
        Set(ByVal Value As String)
            _Supplier = Value
        End Set
    End Property

    Public Property Payee() As String
        Get
            Return _Payee
        End Get
        Set(ByVal Value As String)
            _Payee = Value
        End Set
    End Property

    Public Property FeeEarner() As String
        Get
            Return _FeeEarner
        End Get
        Set(ByVal Value As String)
            _FeeEarner = Value
        End Set
    End Property

    Public Property FeeEarnerCode() As String
        Get
            Return _FeeEarnerCode
        End Get
        Set(ByVal Value As String)
            _FeeEarnerCode = Value
        End Set
    End Property

    Public Property MatterCode() As String
        Get
            Return _MatterCode
        End Get
        Set(ByVal Value As String)
            _MatterCode = Value
        End Set
    End Property

    Public Property ChequeTypeCode() As String
        Get
            Return _ChequeTypeCode
        End Get
        Set(ByVal Value As String)
            _ChequeTypeCode = Value
        End Set
    End Property

    Public Property NominalCode() As String
        Get
            Return _NominalCode
        End Get
        Set(ByVal Value As String)
            _NominalCode = Value
        End Set
    End Property

    Public Property Nominal() As String
        Get
            Return _Nominal
        End Get
        Set(ByVal Value As String)
            _Nominal = Value
        End Set
    End Property

    Public Property ThirdParty() As String
        Get
            Return _ThirdParty
        End Get
        Set(ByVal Value As String)
            _ThirdParty = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal Value As String)
            _Notes = Value
        End Set
    End Property

    Public Property ClientOrOfficeAccount() As String
        Get
            Return _ClientOrOfficeAccount
        End Get
        Set(ByVal Value As String)
            _ClientOrOfficeAccount = Value
        End Set
    End Property

    Public Property OutlayCode() As String
        Get
            Return _OutlayCode
        End Get
        Set(ByVal Value As String)
            _OutlayCode = Value
        End Set
    End Property

    Public Property MatterFecode() As String
        Get
            Return _MatterFecode
        End Get
        Set(ByVal Value As String)
            _MatterFecode = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            _Status = Value
        End Set
    End Property

    Public Property EFTyorN() As String
        Get
            Return _EFTyorN
        End Get
        Set(ByVal Value As String)
            _EFTyorN = Value
        End Set
    End Property

    Public Property ClientCode() As String
        Get
            Return _ClientCode
        End Get
        Set(ByVal Value As String)
            _ClientCode = Value
        End Set
    End Property

    Public Property CaseAssCode() As String
        Get
            Return _CaseAssCode
        End Get
        Set(ByVal Value As String)
            _CaseAssCode = Value
        End Set
    End Property

    Public Property Payclient() As String
        Get
            Return _Payclient
        End Get
        Set(ByVal Value As String)
            _Payclient = Value
        End Set
    End Property

    Public Property OnceOffPayment() As String
        Get
            Return _OnceOffPayment
        End Get
        Set(ByVal Value As String)
            _OnceOffPayment = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns a new list in the order the query yields its rows. The result is never Nothing:
    ''' fetch failures and empty results both give an empty list.
    ''' </summary>
    Public Shared Function ListChequeRequestsForHandler(ByVal sHandler As String) As List(Of ChequeListItemSAM4)
        Dim oReturn As New List(Of ChequeListItemSAM4)
        Dim oTable As DataTable = Nothing

        Dim sl1 As String
        Dim sl2 As String


        Dim oChequeItem As ChequeListItemSAM4
        Dim oDBRow As DataRow
        Try
            ' Tables(0) is inside the Try, so a result with no tables (IndexOutOfRangeException)
            ' is caught the same way as a database error, and an empty list is returned.
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("HandlerRequestedCheques", sHandler).Tables(0)
        Catch
            Return oReturn
        End Try

        If oTable Is Nothing Then Return oReturn
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return oReturn
        End If

        ' These two column names contain spaces and are used the same way in GetCheque. Both must
        ' match the query's result set exactly.
        sl2 = "Fee Earner"
        sl1 = "Fee Earner Code"
        ' Columns are read by name outside any Try block. If a named column is missing,
        ' DataRow.Item throws ArgumentException, which reaches the caller instead of giving an
        ' empty list.
        For Each oDBRow In oTable.Rows
            oChequeItem = New ChequeListItemSAM4
            oChequeItem.Bank = oDBRow.Item("Bank").ToString
            oChequeItem.FeeEarner = oDBRow.Item(sl2).ToString
            oChequeItem.FeeEarnerCode = oDBRow.Item(sl1).ToString
            If Not IsDBNull(oDBRow.Item("ID")) Then
                ' CInt rounds fractional values to the nearest even integer, so a stored 2.5 would
                ' become 2. A NULL ID becomes 0.
                oChequeItem.ID = CInt(oDBRow.Item("ID"))
            Else
                oChequeItem.ID = 0
            End If
            oChequeItem.Narrative = oDBRow.Item("Narrative").ToString
            oChequeItem.LedgerNarrative = oDBRow.Item("Ledger Narrative").ToString
            oChequeItem.Supplier = oDBRow.Item("Supplier").ToString
            oChequeItem.Payee = oDBRow.Item("Payee").ToString
            If Not IsDBNull(oDBRow.Item("Date")) Then
                ' A NULL date becomes Date.MinValue, the same value as an unset RequestDate.
                oChequeItem.RequestDate = CDate(oDBRow.Item("Date"))
            Else
                oChequeItem.RequestDate = Date.MinValue
            End If
            oChequeItem.RequestedBy = oDBRow.Item("Requested By").ToString
            oChequeItem.RequestedByCode = oDBRow.Item("Requested Code").ToString

            If Not IsDBNull(oDBRow.Item("Value")) Then
                oChequeItem.Value = CDbl(oDBRow.Item("Value"))
            Else
                oChequeItem.Value = 0
            End If


            oChequeItem.MatterCode = oDBRow.Item("Matter Code").ToString


            oChequeItem.ChequeTypeCode = oDBRow.Item("TYPE").ToString


            oChequeItem.NominalCode = oDBRow.Item("Nominal Code").ToString
            oChequeItem.Nominal = oDBRow.Item("Nominal").ToString

            oChequeItem.ThirdParty = oDBRow.Item("ThirdParty").ToString
            ' The "Client Account" column feeds ClientOrOfficeAccount as raw text, with no check
            ' of its value.
            oChequeItem.ClientOrOfficeAccount = oDBRow.Item("Client Account").ToString
            oChequeItem.Notes = oDBRow.Item("Notes").ToString
            oChequeItem.OutlayCode = oDBRow.Item("OutlayCode").ToString
            oChequeItem.MatterFecode = oDBRow.Item("MATTERFECODE").ToString
            oChequeItem.Status = oDBRow.Item("STATUS").ToString
            oChequeItem.EFTyorN = oDBRow.Item("EFTYorN").ToString
            oChequeItem.ClientCode = oDBRow.Item("ClientCode").ToString
            oChequeItem.Payclient = oDBRow.Item("PayClient").ToString
            oChequeItem.OnceOffPayment = oDBRow.Item("OnceOffPayment").ToString
            ' The "CaseAssociate" column maps to CaseAssCode. Its name differs from the property,
            ' so keep the two in step if either changes.
            oChequeItem.CaseAssCode = oDBRow.Item("CaseAssociate").ToString


            oReturn.Add(oChequeItem)
        Next
        ' The items hold only copied values and strings, not DataRow references, so disposing the
        ' table after mapping does not affect the returned list.
        oTable.Dispose()
        oTable = Nothing

        Return oReturn
    End Function

    ''' <summary>
    ''' Returns Nothing when the fetch throws, yields no table or yields no rows. Callers must test
    ''' for Nothing before using the result.
    ''' </summary>
    Public Shared Function GetCheque(ByVal nID As Integer) As ChequeListItemSAM4
        Dim oTable As DataTable = Nothing

        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("GetCheque", nID).Tables(0)
        Catch
            Return Nothing
        End Try

        If oTable Is Nothing Then Return Nothing
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Return Nothing
        End If

        Dim oChequeItem As ChequeListItemSAM4


        ' If the query returns several rows for the ID, only the first is mapped and the others
        ' are ignored.
        Dim oRow As DataRow = oTable.Rows(0)
        Dim sl2 As String = "Fee Earner"
        Dim sl1 As String = "Fee Earner Code"
        oChequeItem = New ChequeListItemSAM4
        oChequeItem.Bank = oRow.Item("Bank").ToString
        oChequeItem.FeeEarner = oRow.Item(sl2).ToString
        oChequeItem.FeeEarnerCode = oRow.Item(sl1).ToString
        If Not IsDBNull(oRow.Item("ID")) Then
            oChequeItem.ID = CInt(oRow.Item("ID"))
        Else
            oChequeItem.ID = 0
        End If
        oChequeItem.Narrative = oRow.Item("Narrative").ToString
        oChequeItem.LedgerNarrative = oRow.Item("Ledger Narrative").ToString
        oChequeItem.Supplier = oRow.Item("Supplier").ToString
        oChequeItem.Payee = oRow.Item("Payee").ToString
        If Not IsDBNull(oRow.Item("Date")) Then
            oChequeItem.RequestDate = CDate(oRow.Item("Date"))
        Else
            oChequeItem.RequestDate = Date.MinValue
        End If
        oChequeItem.RequestedBy = oRow.Item("Requested By").ToString
        oChequeItem.RequestedByCode = oRow.Item("Requested Code").ToString

        If Not IsDBNull(oRow.Item("Value")) Then
            oChequeItem.Value = CDbl(oRow.Item("Value"))
        Else
            oChequeItem.Value = 0
        End If


        oChequeItem.MatterCode = oRow.Item("Matter Code").ToString


        oChequeItem.ChequeTypeCode = oRow.Item("TYPE").ToString


        oChequeItem.NominalCode = oRow.Item("Nominal Code").ToString
        oChequeItem.Nominal = oRow.Item("Nominal").ToString

        oChequeItem.ThirdParty = oRow.Item("ThirdParty").ToString
        oChequeItem.ClientOrOfficeAccount = oRow.Item("Client Account").ToString
        oChequeItem.Notes = oRow.Item("Notes").ToString
        oChequeItem.OutlayCode = oRow.Item("OutlayCode").ToString
        oChequeItem.MatterFecode = oRow.Item("MATTERFECODE").ToString
        oChequeItem.Status = oRow.Item("STATUS").ToString
        oChequeItem.EFTyorN = oRow.Item("EFTYorN").ToString
        oChequeItem.ClientCode = oRow.Item("ClientCode").ToString
        oChequeItem.Payclient = oRow.Item("PayClient").ToString
        oChequeItem.OnceOffPayment = oRow.Item("OnceOffPayment").ToString
        oChequeItem.CaseAssCode = oRow.Item("CaseAssociate").ToString

        ' The table is disposed only on this success path. The early returns for a Nothing or
        ' empty table dispose it, or have nothing to dispose, before leaving.
        oTable.Dispose()
        oTable = Nothing

        Return oChequeItem
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Every field is a value type or an immutable String, so
    ''' changing a property on the copy does not affect the original. The result comes back typed as
    ''' Object, and callers must cast it to ChequeListItemSAM4.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Try
            Dim oResultItem As ChequeListItemSAM4 = Nothing
            oResultItem = TryCast(Me.MemberwiseClone(), ChequeListItemSAM4)
            Return oResultItem
        Catch ex As Exception
            ' Any exception during copying is swallowed, and Nothing is returned in place of a
            ' clone.
            Return Nothing
        End Try
    End Function
End Class
