' Holds one cheque request row as a serializable, cloneable record, with a private field behind
' each property, and builds such records from database queries. ListChequeRequestsForHandler runs
' the "HandlerRequestedCheques" query for one handler and maps every row into a list, while
' GetCheque runs the "GetCheque" query for one ID and maps only the first row. Both methods use
' the same column-to-property mapping, including the null defaults and the translation of the
' client and deposit account flags, so a change to one mapping has to be made in the other as
' well. Query failures end quietly: the list method returns an empty list and GetCheque returns
' Nothing. Clone gives a shallow copy of a record.
Imports System.Windows.Forms

''' <summary>
''' Store details of each CLR
''' </summary>
<Serializable()> _
Public Class ChequeListItem
    Implements ICloneable

    ''' <summary>
    ''' Backing fields for the public properties. Each is an Integer, Date, Double or String, which
    ''' matters for Clone below.
    ''' </summary>
    Private _ID As Integer
    Private _RequestNo As Integer
    Private _RequestDate As Date
    Private _RequestedByCode As String
    Private _RequestedBy As String
    Private _Bank As String
    Private _Narrative As String
    Private _LedgerNarrative As String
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
    Private _DepositAccount As String
    Private _OutlayCode As String
    Private _MatterFecode As String
    Private _Status As String
    Private _EFTyorN As String
    Private _ClientCode As String
    Private _CaseAssCode As String
    Private _Payclient As String
    Private _OnceOffPayment As String
    ''' <summary>
    ''' Filled only by GetCheque, and only when its result has an ActionID column with a value.
    ''' Records built by ListChequeRequestsForHandler keep the default 0.
    ''' </summary>
    Private _ActionID As Integer

    ''' <summary>
    ''' ID from ChequeListReq
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Request Number
    ''' </summary>
    Public Property RequestNo() As Integer
        Get
            Return _RequestNo
        End Get
        Set(ByVal value As Integer)
            _RequestNo = value
        End Set
    End Property

    ''' <summary>
    ''' Request Date
    ''' </summary>
    Public Property RequestDate() As Date
        Get
            Return _RequestDate
        End Get
        Set(ByVal value As Date)
            _RequestDate = value
        End Set
    End Property

    ''' <summary>
    ''' Requested By (Initials)
    ''' </summary>
    Public Property RequestedByCode() As String
        Get
            Return _RequestedByCode
        End Get
        Set(ByVal value As String)
            _RequestedByCode = value
        End Set
    End Property

    ''' <summary>
    ''' Requested By (Full Name)
    ''' </summary>
    Public Property RequestedBy() As String
        Get
            Return _RequestedBy
        End Get
        Set(ByVal value As String)
            _RequestedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Bank Account
    ''' </summary>
    Public Property Bank() As String
        Get
            Return _Bank
        End Get
        Set(ByVal value As String)
            _Bank = value
        End Set
    End Property

    ''' <summary>
    ''' Narrative
    ''' </summary>
    Public Property Narrative() As String
        Get
            Return _Narrative
        End Get
        Set(ByVal value As String)
            _Narrative = value
        End Set
    End Property

    ''' <summary>
    ''' Ledger Narrative
    ''' </summary>
    Public Property LedgerNarrative() As String
        Get
            Return _LedgerNarrative
        End Get
        Set(ByVal value As String)
            _LedgerNarrative = value
        End Set
    End Property

    ''' <summary>
    ''' Value
    ''' </summary>
    Public Property Value() As Double
        Get
            Return _Value
        End Get
        Set(ByVal value As Double)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' Supplier
    ''' </summary>
    Public Property Supplier() As String
        Get
            Return _Supplier
        End Get
        Set(ByVal value As String)
            _Supplier = value
        End Set
    End Property

    ''' <summary>
    ''' Payee
    ''' </summary>
    Public Property Payee() As String
        Get
            Return _Payee
        End Get
        Set(ByVal value As String)
            _Payee = value
        End Set
    End Property

    ''' <summary>
    ''' Fee Earner
    ''' </summary>
    Public Property FeeEarner() As String
        Get
            Return _FeeEarner
        End Get
        Set(ByVal value As String)
            _FeeEarner = value
        End Set
    End Property

    ''' <summary>
    ''' Fee Earner Code
    ''' </summary>
    Public Property FeeEarnerCode() As String
        Get
            Return _FeeEarnerCode
        End Get
        Set(ByVal value As String)
            _FeeEarnerCode = value
        End Set
    End Property

    ''' <summary>
    ''' Matter Code
    ''' </summary>
    Public Property MatterCode() As String
        Get
            Return _MatterCode
        End Get
        Set(ByVal value As String)
            _MatterCode = value
        End Set
    End Property

    ''' <summary>
    ''' Cheque TypeS
    ''' </summary>
    Public Property ChequeTypeCode() As String
        Get
            Return _ChequeTypeCode
        End Get
        Set(ByVal value As String)
            _ChequeTypeCode = value
        End Set
    End Property

    ''' <summary>
    ''' Nominal Code
    ''' </summary>
    Public Property NominalCode() As String
        Get
            Return _NominalCode
        End Get
        Set(ByVal value As String)
            _NominalCode = value
        End Set
    End Property

    ''' <summary>
    ''' Nominal
    ''' </summary>
    Public Property Nominal() As String
        Get
            Return _Nominal
        End Get
        Set(ByVal value As String)
            _Nominal = value
        End Set
    End Property

    ''' <summary>
    ''' Third Party
    ''' </summary>
    Public Property ThirdParty() As String
        Get
            Return _ThirdParty
        End Get
        Set(ByVal value As String)
            _ThirdParty = value
        End Set
    End Property

    ''' <summary>
    ''' Notes
    ''' </summary>
    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(ByVal value As String)
            _Notes = value
        End Set
    End Property

    ''' <summary>
    ''' Client or Office Account
    ''' </summary>
    Public Property ClientOrOfficeAccount() As String
        Get
            Return _ClientOrOfficeAccount
        End Get
        Set(ByVal value As String)
            _ClientOrOfficeAccount = value
        End Set
    End Property

    ''' <summary>
    ''' Deposit Account
    ''' </summary>
    Public Property DepositAccount() As String
        Get
            Return _DepositAccount
        End Get
        Set(ByVal value As String)
            _DepositAccount = value
        End Set
    End Property

    ''' <summary>
    ''' DisbursementCode
    ''' </summary>
    Public Property OutlayCode() As String
        Get
            Return _OutlayCode
        End Get
        Set(ByVal value As String)
            _OutlayCode = value
        End Set
    End Property

    ''' <summary>
    ''' MatterFeeCode
    ''' </summary>
    Public Property MatterFecode() As String
        Get
            Return _MatterFecode
        End Get
        Set(ByVal value As String)
            _MatterFecode = value
        End Set
    End Property

    ''' <summary>
    ''' Cheque Status
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' EFTYorN
    ''' </summary>
    Public Property EFTyorN() As String
        Get
            Return _EFTyorN
        End Get
        Set(ByVal value As String)
            _EFTyorN = value
        End Set
    End Property
    ''' <summary>
    ''' Client Code
    ''' </summary>
    Public Property ClientCode() As String
        Get
            Return _ClientCode
        End Get
        Set(ByVal value As String)
            _ClientCode = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the "CaseAssociate" column in both loader methods.
    ''' </summary>
    Public Property CaseAssCode() As String
        Get
            Return _CaseAssCode
        End Get
        Set(ByVal value As String)
            _CaseAssCode = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the "PayClient" column in both loader methods.
    ''' </summary>
    Public Property Payclient() As String
        Get
            Return _Payclient
        End Get
        Set(ByVal value As String)
            _Payclient = value
        End Set
    End Property

    ''' <summary>
    ''' OnceOffPayment
    ''' </summary>
    Public Property OnceOffPayment() As String
        Get
            Return _OnceOffPayment
        End Get
        Set(ByVal value As String)
            _OnceOffPayment = value
        End Set
    End Property

    ''' <summary>
    ''' ActionID
    ''' </summary>
    Public Property ActionID() As Integer
        Get
            Return _ActionID
        End Get
        Set(ByVal value As Integer)
            _ActionID = value
        End Set
    End Property

    ''' <summary>
    ''' Get all the cheque requests for the given handler.
    ''' </summary>
    ''' <param name="sHandler">Initials to filter.</param>
    ''' <returns>List of relevant cheque requests.</returns>
    Public Shared Function ListChequeRequestsForHandler(ByVal sHandler As String) As List(Of ChequeListItem)
        ' Created before the query so that every early exit still returns a non-null list. The
        ' list is empty when the query throws, yields no table, or yields no rows.
        Dim ListCqReq As New List(Of ChequeListItem)
        Dim oDS As DataTable = Nothing

        Try
            ' The handler string is the query's only parameter, and only the first table of the
            ' result is used. Any exception from the call or from indexing Tables(0) is caught and
            ' ends the method with the empty list. This includes a result with no tables, where
            ' the indexer throws.
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("HandlerRequestedCheques", _
                                 {sHandler}).Tables(0)
        Catch
            Return ListCqReq
        End Try

        If oDS Is Nothing Then
            Return ListCqReq
        End If

        ' An empty result is disposed here because this path returns before the disposal at the
        ' end of the method.
        If oDS.Rows.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            Return ListCqReq
        End If

        ' Column names containing spaces are held in locals and used by the first two lookups in
        ' the loop.
        Dim sFeeEarnerField As String = "Fee Earner"
        Dim sFeeEarnerCodeField As String = "Fee Earner Code"

        For Each dtr As DataRow In oDS.Rows
            Dim srq As New ChequeListItem
            srq.Bank = dtr("Bank").ToString
            srq.FeeEarner = dtr(sFeeEarnerField).ToString
            srq.FeeEarnerCode = dtr(sFeeEarnerCodeField).ToString

            ' A null ID or RequestNo becomes 0. A non-null value is converted to Integer by late
            ' binding on assignment.
            If Not IsDBNull(dtr("ID")) Then
                srq.ID = dtr("ID")
            Else
                srq.ID = 0
            End If


            If Not IsDBNull(dtr("RequestNo")) Then
                srq.RequestNo = dtr("RequestNo")
            Else
                srq.RequestNo = 0
            End If

            srq.Narrative = dtr("Narrative").ToString
            srq.LedgerNarrative = dtr("Ledger Narrative").ToString
            srq.Supplier = dtr("Supplier").ToString
            srq.Payee = dtr("Payee").ToString


            ' Assigning Nothing to a Date gives its default value (Date.MinValue), not a null.
            ' Callers therefore see that value for a request with no date.
            If Not IsDBNull(dtr("Date")) Then
                srq.RequestDate = dtr("Date")
            Else
                srq.RequestDate = Nothing
            End If

            srq.RequestedBy = dtr("Requested By").ToString
            srq.RequestedByCode = dtr("Requested Code").ToString
            ' A null Value becomes 0. Otherwise the boxed column value is converted to Double on
            ' assignment.
            If Not IsDBNull(dtr("Value")) Then
                srq.Value = dtr("Value")
            Else
                srq.Value = 0
            End If

            srq.MatterCode = dtr("Matter Code").ToString
            srq.ChequeTypeCode = dtr("TYPE").ToString
            srq.NominalCode = dtr("Nominal Code").ToString
            srq.Nominal = dtr("Nominal").ToString
            srq.ThirdParty = dtr("ThirdParty").ToString

            ' Only the exact text "N" maps to "O". Any other value maps to "C", including a null
            ' column, because DBNull.ToString returns an empty string. For example, "Y" and an
            ' empty value both give "C".
            If dtr("Client Account").ToString = "N" Then
                srq.ClientOrOfficeAccount = "O"
            Else
                srq.ClientOrOfficeAccount = "C"
            End If


            ' Only "N" stays "N". Every other value becomes "Y", so a null Deposit Account column
            ' is read as "Y".
            If dtr("Deposit Account").ToString = "N" Then
                srq.DepositAccount = "N"
            Else
                srq.DepositAccount = "Y"
            End If

            srq.Notes = dtr("Notes").ToString

            ' The remaining text columns are copied as strings. A null column becomes an empty
            ' string rather than Nothing.
            srq.OutlayCode = dtr("OutlayCode").ToString
            srq.MatterFecode = dtr("MATTERFECODE").ToString
            srq.Status = dtr("STATUS").ToString
            srq.EFTyorN = dtr("EFTYorN").ToString
            srq.ClientCode = dtr("ClientCode").ToString
            srq.Payclient = dtr("PayClient").ToString
            srq.OnceOffPayment = dtr("OnceOffPayment").ToString
            srq.CaseAssCode = dtr("CaseAssociate").ToString
            ' Records are added in the order of the result rows, so the list keeps whatever order
            ' the query returns.
            ListCqReq.Add(srq)

        Next

        ' Disposing the table is safe after the loop. Each record holds only strings and value
        ' types copied out of the rows, not references to the rows themselves.
        oDS.Dispose()
        oDS = Nothing
        Return ListCqReq
    End Function

    ''' <summary>
    ''' Get one particular cheque request.
    ''' </summary>
    ''' <param name="nID">ID of cheque request.</param>
    ''' <returns>The cheque request object.</returns>
    Public Shared Function GetCheque(ByVal nID As Integer) As ChequeListItem
        ' Unlike the list method, this method signals every failure or missing request by
        ' returning Nothing, not an empty object.
        Dim oDS As DataTable = Nothing

        Try
            ' The ID is turned into text so it can be passed in the same string-array parameter
            ' form the list query uses. An exception from the call, including a result with no
            ' tables, returns Nothing.
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetCheque", {CStr(nID)}).Tables(0)
        Catch
            Return Nothing
        End Try

        If oDS Is Nothing Then
            Return Nothing
        End If

        ' No matching row means no request. The table is disposed before Nothing is returned.
        If oDS.Rows.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            Return Nothing
        End If

        ' Only the first row is read. Any further rows the query returns are ignored.
        Dim dtr As DataRow = oDS.Rows(0)

        ' The mapping from here to CaseAssCode repeats the one in ListChequeRequestsForHandler,
        ' including the same null defaults.
        Dim srq As New ChequeListItem
        Dim sFeeEarnerField As String = "Fee Earner"
        Dim sFeeEarnerCodeField As String = "Fee Earner Code"

        srq.Bank = dtr("Bank").ToString
        srq.FeeEarner = dtr(sFeeEarnerField).ToString
        srq.FeeEarnerCode = dtr(sFeeEarnerCodeField).ToString

        If Not IsDBNull(dtr("ID")) Then
            srq.ID = dtr("ID")
        Else
            srq.ID = 0
        End If


        If Not IsDBNull(dtr("RequestNo")) Then
            srq.RequestNo = dtr("RequestNo")
        Else
            srq.RequestNo = 0
        End If

        srq.Narrative = dtr("Narrative").ToString
        srq.LedgerNarrative = dtr("Ledger Narrative").ToString
        srq.Supplier = dtr("Supplier").ToString
        srq.Payee = dtr("Payee").ToString

        If Not IsDBNull(dtr("Date")) Then
            srq.RequestDate = dtr("Date")
        Else
            srq.RequestDate = Nothing
        End If

        srq.RequestedBy = dtr("Requested By").ToString
        srq.RequestedByCode = dtr("Requested Code").ToString
        If Not IsDBNull(dtr("Value")) Then
            srq.Value = dtr("Value")
        Else
            srq.Value = 0
        End If

        srq.MatterCode = dtr("Matter Code").ToString
        srq.ChequeTypeCode = dtr("TYPE").ToString
        srq.NominalCode = dtr("Nominal Code").ToString
        srq.Nominal = dtr("Nominal").ToString
        srq.ThirdParty = dtr("ThirdParty").ToString

        ' Same flag rule as the list method. "N" gives "O", and anything else, including null,
        ' gives "C".
        If dtr("Client Account").ToString = "N" Then
            srq.ClientOrOfficeAccount = "O"
        Else
            srq.ClientOrOfficeAccount = "C"
        End If

        ' "N" stays "N", and anything else, including null, gives "Y".
        If dtr("Deposit Account").ToString = "N" Then
            srq.DepositAccount = "N"
        Else
            srq.DepositAccount = "Y"
        End If

        srq.Notes = dtr("Notes").ToString
        srq.OutlayCode = dtr("OutlayCode").ToString
        srq.MatterFecode = dtr("MATTERFECODE").ToString
        srq.Status = dtr("STATUS").ToString
        srq.EFTyorN = dtr("EFTYorN").ToString
        srq.ClientCode = dtr("ClientCode").ToString
        srq.Payclient = dtr("PayClient").ToString
        srq.OnceOffPayment = dtr("OnceOffPayment").ToString
        srq.CaseAssCode = dtr("CaseAssociate").ToString

        ' The Contains check comes first because indexing a DataRow by a column name the table
        ' lacks throws an ArgumentException. When the column is absent or null, ActionID keeps its
        ' default of 0.
        If dtr.Table.Columns.Contains("ActionID") AndAlso Not IsDBNull(dtr("ActionID")) Then
            srq.ActionID = dtr("ActionID")
        End If

        ' The returned record does not depend on the table, so the table can be disposed before
        ' returning.
        oDS.Dispose()
        oDS = Nothing

        Return srq
    End Function

    ''' <summary>
    ''' Duplicate the cheque request.
    ''' </summary>
    ''' <returns>The new cheque request.</returns>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies each field as it stands. Every field is an Integer, Date, Double
        ' or String, so setting a property on the copy does not change the original. TryCast
        ' succeeds here because MemberwiseClone returns an object of the same runtime type.
        Try
            Return TryCast(Me.MemberwiseClone(), ChequeListItem)

        Catch
        End Try

        ' Reached only when the clone attempt throws. Callers of Clone must allow for Nothing as
        ' well as a copy.
        Return Nothing
    End Function

End Class
