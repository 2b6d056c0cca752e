''' <summary>
''' Holds one ledger entry for a matter, together with the matter and client details returned
''' alongside it, as a flat set of private fields behind plain get/set properties. Items are built
''' only by the shared FetchData. It runs a named stored procedure with a matter code and copies
''' each returned row's columns into a new item. GetAllInvoices and GetOutstandingInvoices are the
''' public entry points and differ only in the procedure name they pass. Properties store whatever
''' they are given without checks, and items share no state with each other or between calls.
''' </summary>
Public Class DebtLedgerListItem
#Region "Declarations"
    ''' <summary>
    ''' ID is loaded from the RecordID column and PRef from the PRef column. Period and Year are
    ''' kept as the integers returned, with no range check, so any bounds depend on the procedure's
    ''' data.
    ''' </summary>
    Private _ID, _BatchNo, _PRef, _Period, _Year As Integer
    ''' <summary>
    ''' String fields stay Nothing until set. FetchData assigns every one of them, but an item
    ''' created directly with New has Nothing here until the caller fills it in.
    ''' </summary>
    Private _ClientCode, _LedgerType, _MatterCode, _Ref, _Narrative, _VATCode As String

    ''' <summary>
    ''' Loaded from the columns Original, Original Fees, Original Outlay and Original VAT. Each is
    ''' copied separately, and the class never checks that fees, outlay and VAT add up to the value.
    ''' They are Doubles, so sums of many amounts can carry small binary rounding differences.
    ''' </summary>
    Private _OriginalValue, _OriginalFees, _OriginalOutlay, _OriginalVAT As Double
    ''' <summary>
    ''' OutstandingValue comes from the OSValue column, while the other three come from Outstanding
    ''' Fees, Outstanding Outlay and Outstanding VAT. Nothing here works out outstanding amounts
    ''' from original ones; both sets are taken as returned.
    ''' </summary>
    Private _OutstandingValue, _OutstandingFees, _OutstandingOutlay, _OutstandingVAT As Double

    ''' <summary>
    ''' Filled from the Date column. An item that never had it set holds the Date default of 1
    ''' January year 1.
    ''' </summary>
    Private _LedgerDate As Date

    'Matter properties
    Private _DLFeeEarnerCode, _DLFeeEarnerName, _MatterFeeEarnerCode, _MatterFeeEarnerName As String
    ''' <summary>
    ''' Loaded from the Dept, WType and Branch columns, whose names differ from the property names.
    ''' </summary>
    Private _MatterDept, _MatterWType, _MatterBranch As String
    ''' <summary>
    ''' Converted with CInt, which rounds a fractional number to the nearest even integer, so 2.5
    ''' would load as 2 and 3.5 as 4.
    ''' </summary>
    Private _MatterFileNum As Integer
    ''' <summary>
    ''' Loaded from the ThirdPart, ThPartSol, OldRef and PCODE columns respectively.
    ''' </summary>
    Private _MatterThirdPart, _MatterThirdPartSOL, _MatterOldRef, _MatterPCode As String
    ''' <summary>
    ''' The P fee earner pair comes from PFeeEarnerCode and PFeeEarner, and the three user fields
    ''' from User1, User2 and User3.
    ''' </summary>
    Private _MatterPFeeEarnerCode, _MatterPFeeEarnerName, _MatterUser1, _MatterUser2, _MatterUser3 As String
    Private _MatterFileColour As String
    Private _MatterOutFileNo As Integer

    'Client Properties
    Private _ClientName, _ClientFeeEarnerCode, _ClientFeeEarnerName, _ClientIsClient, _ClientOtherRef, _ClientOpsisRef As String
    Private _ClientContactNo As Integer
    ''' <summary>
    ''' CompBillOnOff is also held as text, so on/off tests depend on the exact values the procedure
    ''' returns.
    ''' </summary>
    Private _ClientCompBillOnOff, _ClientGroup, _ClientTaxType As String
#End Region
#Region "Accessors"
    'Ledger Properties
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    ''' <summary>
    ''' FetchData copies the row's MatterCode column as returned and never compares it with the
    ''' sMatter argument used for the query.
    ''' </summary>
    Public Property MatterCode() As String
        Get
            Return _MatterCode
        End Get
        Set(ByVal Value As String)
            _MatterCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the Type column of the result.
    ''' </summary>
    Public Property LedgerType() As String
        Get
            Return _LedgerType
        End Get
        Set(ByVal Value As String)
            _LedgerType = Value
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
    ''' <summary>
    ''' The date is converted with CDate. A DateTime column passes straight through, but a text
    ''' value would be parsed using the current culture's date format.
    ''' </summary>
    Public Property LedgerDate() As Date
        Get
            Return _LedgerDate
        End Get
        Set(ByVal Value As Date)
            _LedgerDate = Value
        End Set
    End Property
    Public Property Ref() As String
        Get
            Return _Ref
        End Get
        Set(ByVal Value As String)
            _Ref = Value
        End Set
    End Property
    Public Property BatchNo() As Integer
        Get
            Return _BatchNo
        End Get
        Set(ByVal Value As Integer)
            _BatchNo = Value
        End Set
    End Property
    Public Property PRef() As Integer
        Get
            Return _PRef
        End Get
        Set(ByVal Value As Integer)
            _PRef = Value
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
    ''' <summary>
    ''' OriginalValue comes from the column named Original, not Original Value.
    ''' </summary>
    Public Property OriginalValue() As Double
        Get
            Return _OriginalValue
        End Get
        Set(ByVal Value As Double)
            _OriginalValue = Value
        End Set
    End Property
    Public Property OriginalFees() As Double
        Get
            Return _OriginalFees
        End Get
        Set(ByVal Value As Double)
            _OriginalFees = Value
        End Set
    End Property
    Public Property OriginalOutlay() As Double
        Get
            Return _OriginalOutlay
        End Get
        Set(ByVal Value As Double)
            _OriginalOutlay = Value
        End Set
    End Property
    Public Property OriginalVAT() As Double
        Get
            Return _OriginalVAT
        End Get
        Set(ByVal Value As Double)
            _OriginalVAT = Value
        End Set
    End Property
    Public Property OutstandingValue() As Double
        Get
            Return _OutstandingValue
        End Get
        Set(ByVal Value As Double)
            _OutstandingValue = Value
        End Set
    End Property
    Public Property OutstandingFees() As Double
        Get
            Return _OutstandingFees
        End Get
        Set(ByVal Value As Double)
            _OutstandingFees = Value
        End Set
    End Property
    Public Property OutstandingOutlay() As Double
        Get
            Return _OutstandingOutlay
        End Get
        Set(ByVal Value As Double)
            _OutstandingOutlay = Value
        End Set
    End Property
    Public Property OutstandingVAT() As Double
        Get
            Return _OutstandingVAT
        End Get
        Set(ByVal Value As Double)
            _OutstandingVAT = Value
        End Set
    End Property
    Public Property VATCode() As String
        Get
            Return _VATCode
        End Get
        Set(ByVal Value As String)
            _VATCode = Value
        End Set
    End Property
    Public Property Period() As Integer
        Get
            Return _Period
        End Get
        Set(ByVal Value As Integer)
            _Period = Value
        End Set
    End Property
    Public Property Year() As Integer
        Get
            Return _Year
        End Get
        Set(ByVal Value As Integer)
            _Year = Value
        End Set
    End Property
    'Matter informaiton
    Public Property DLFeeEarnerCode() As String
        Get
            Return _DLFeeEarnerCode
        End Get
        Set(ByVal Value As String)
            _DLFeeEarnerCode = Value
        End Set
    End Property
    ''' <summary>
    ''' The DL fee earner pair comes from the Ledger FeeEarnerCode and Ledger FeeEarner columns. The
    ''' matter fee earner comes from FeeEarnerCode and FeeEarner, so one item can carry two
    ''' different fee earners.
    ''' </summary>
    Public Property DLFeeEarnerName() As String
        Get
            Return _DLFeeEarnerName
        End Get
        Set(ByVal Value As String)
            _DLFeeEarnerName = Value
        End Set
    End Property
    Public Property MatterFeeEarnerCode() As String
        Get
            Return _MatterFeeEarnerCode
        End Get
        Set(ByVal Value As String)
            _MatterFeeEarnerCode = Value
        End Set
    End Property
    Public Property MatterFeeEarnerName() As String
        Get
            Return _MatterFeeEarnerName
        End Get
        Set(ByVal Value As String)
            _MatterFeeEarnerName = Value
        End Set
    End Property
    Public Property MatterDept() As String
        Get
            Return _MatterDept
        End Get
        Set(ByVal Value As String)
            _MatterDept = Value
        End Set
    End Property
    Public Property MatterWType() As String
        Get
            Return _MatterWType
        End Get
        Set(ByVal Value As String)
            _MatterWType = Value
        End Set
    End Property
    Public Property MatterBranch() As String
        Get
            Return _MatterBranch
        End Get
        Set(ByVal Value As String)
            _MatterBranch = Value
        End Set
    End Property
    Public Property MatterFileNum() As Integer
        Get
            Return _MatterFileNum
        End Get
        Set(ByVal Value As Integer)
            _MatterFileNum = Value
        End Set
    End Property
    Public Property MatterThirdPart() As String
        Get
            Return _MatterThirdPart
        End Get
        Set(ByVal Value As String)
            _MatterThirdPart = Value
        End Set
    End Property
    Public Property MatterThirdPartSOL() As String
        Get
            Return _MatterThirdPartSOL
        End Get
        Set(ByVal Value As String)
            _MatterThirdPartSOL = Value
        End Set
    End Property
    Public Property MatterOldRef() As String
        Get
            Return _MatterOldRef
        End Get
        Set(ByVal Value As String)
            _MatterOldRef = Value
        End Set
    End Property
    Public Property MatterPCode() As String
        Get
            Return _MatterPCode
        End Get
        Set(ByVal Value As String)
            _MatterPCode = Value
        End Set
    End Property
    Public Property MatterPFeeEarnerCode() As String
        Get
            Return _MatterPFeeEarnerCode
        End Get
        Set(ByVal Value As String)
            _MatterPFeeEarnerCode = Value
        End Set
    End Property
    Public Property MatterPFeeEarnerName() As String
        Get
            Return _MatterPFeeEarnerName
        End Get
        Set(ByVal Value As String)
            _MatterPFeeEarnerName = Value
        End Set
    End Property
    Public Property MatterUser1() As String
        Get
            Return _MatterUser1
        End Get
        Set(ByVal Value As String)
            _MatterUser1 = Value
        End Set
    End Property
    Public Property MatterUser2() As String
        Get
            Return _MatterUser2
        End Get
        Set(ByVal Value As String)
            _MatterUser2 = Value
        End Set
    End Property
    Public Property MatterUser3() As String
        Get
            Return _MatterUser3
        End Get
        Set(ByVal Value As String)
            _MatterUser3 = Value
        End Set
    End Property
    Public Property MatterFileColour() As String
        Get
            Return _MatterFileColour
        End Get
        Set(ByVal Value As String)
            _MatterFileColour = Value
        End Set
    End Property
    Public Property MatterOutFileNo() As Integer
        Get
            Return _MatterOutFileNo
        End Get
        Set(ByVal Value As Integer)
            _MatterOutFileNo = Value
        End Set
    End Property
    'Client Information
    Public Property ClientName() As String
        Get
            Return _ClientName
        End Get
        Set(ByVal value As String)
            _ClientName = value
        End Set
    End Property
    ''' <summary>
    ''' The client fee earner name is read from the ClientFeeEarner column, and the code from
    ''' ClientFeeEarnerCode.
    ''' </summary>
    Public Property ClientFeeEarnerCode() As String
        Get
            Return _ClientFeeEarnerCode
        End Get
        Set(ByVal value As String)
            _ClientFeeEarnerCode = value
        End Set
    End Property
    Public Property ClientFeeEarnerName() As String
        Get
            Return _ClientFeeEarnerName
        End Get
        Set(ByVal value As String)
            _ClientFeeEarnerName = value
        End Set
    End Property
    Public Property ClientIsClient() As String
        Get
            Return _ClientIsClient
        End Get
        Set(ByVal value As String)
            _ClientIsClient = value
        End Set
    End Property
    Public Property ClientOtherRef() As String
        Get
            Return _ClientOtherRef
        End Get
        Set(ByVal value As String)
            _ClientOtherRef = value
        End Set
    End Property
    Public Property ClientOpsisRef() As String
        Get
            Return _ClientOpsisRef
        End Get
        Set(ByVal value As String)
            _ClientOpsisRef = value
        End Set
    End Property
    Public Property ClientContactNo() As Integer
        Get
            Return _ClientContactNo
        End Get
        Set(ByVal value As Integer)
            _ClientContactNo = value
        End Set
    End Property
    Public Property ClientCompBillOnOff() As String
        Get
            Return _ClientCompBillOnOff
        End Get
        Set(ByVal value As String)
            _ClientCompBillOnOff = value
        End Set
    End Property
    Public Property ClientGroup() As String
        Get
            Return _ClientGroup
        End Get
        Set(ByVal value As String)
            _ClientGroup = value
        End Set
    End Property
    Public Property ClientTaxType() As String
        Get
            Return _ClientTaxType
        End Get
        Set(ByVal Value As String)
            _ClientTaxType = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Runs the stored procedure sProc with sMatter as its only argument and maps each returned row
    ''' to an item. Any failure is logged and then rethrown, so a returned list is always complete
    ''' and an empty result means no entries.
    ''' </summary>
    Private Shared Function FetchData(ByVal sMatter As String, ByVal sProc As String) As List(Of DebtLedgerListItem)
        ' The list is created before the Try, so both early-exit paths for a missing or empty
        ' table return an empty list rather than Nothing.
        Dim oList As New List(Of DebtLedgerListItem)
        Dim oTable As DataTable
        Dim oDT As DebtLedgerListItem
        Try
            ' The matter code is passed as the single element of the parameter array. Only the
            ' first table of the returned set is read, and any further tables are ignored.
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected(sProc, New String() {sMatter}).Tables(0)
            ' A missing table is treated the same as no rows, giving an empty list.
            If oTable Is Nothing Then Return oList
            ' When there are no rows, the table is disposed before the early return, so this path
            ' skips the loop and the disposal after it.
            If oTable.Rows.Count = 0 Then
                oTable.Dispose()
                oTable = Nothing
                Return oList
            End If
            ' One item is produced per row, in the order the procedure returns them. There is no
            ' sorting or de-duplication, so duplicate rows give duplicate items.
            For Each dr As DataRow In oTable.Rows
                ' A fresh item is created for every row, so no field values carry over from the
                ' previous row.
                oDT = New DebtLedgerListItem
                With dr
                    ' Every CInt, CStr, CDbl and CDate below throws on DBNull, so the procedure
                    ' must return a value for every column in every row. One null in any row or a
                    ' column missing from the result stops the load and the error is raised to
                    ' the caller.
                    oDT.BatchNo = CInt(.Item("BatchNo"))
                    oDT.ClientCode = CStr(.Item("ClientCode"))
                    oDT.ClientCompBillOnOff = CStr(.Item("CompBillOnOff"))
                    oDT.ClientContactNo = CInt(.Item("ContactNo"))
                    oDT.ClientFeeEarnerCode = CStr(.Item("ClientFeeEarnerCode"))
                    oDT.ClientFeeEarnerName = CStr(.Item("ClientFeeEarner"))
                    oDT.ClientGroup = CStr(.Item("ClientGroup"))
                    oDT.ClientIsClient = CStr(.Item("Client"))
                    oDT.ClientName = CStr(.Item("ClientName"))
                    oDT.ClientOpsisRef = CStr(.Item("OpsisRef"))
                    oDT.ClientOtherRef = CStr(.Item("OtherRef"))
                    oDT.ClientTaxType = CStr(.Item("TaxType"))
                    ' These columns have spaces in their names and must be returned under exactly
                    ' these names for the lookup to succeed.
                    oDT.DLFeeEarnerCode = CStr(.Item("Ledger FeeEarnerCode"))
                    oDT.DLFeeEarnerName = CStr(.Item("Ledger FeeEarner"))
                    oDT.ID = CInt(.Item("RecordID"))
                    oDT.LedgerDate = CDate(.Item("Date"))
                    oDT.LedgerType = CStr(.Item("Type"))
                    oDT.MatterBranch = CStr(.Item("Branch"))
                    oDT.MatterCode = CStr(.Item("MatterCode"))
                    oDT.MatterDept = CStr(.Item("Dept"))
                    oDT.MatterFeeEarnerCode = CStr(.Item("FeeEarnerCode"))
                    oDT.MatterFeeEarnerName = CStr(.Item("FeeEarner"))
                    oDT.MatterFileColour = CStr(.Item("FileColour"))
                    ' CInt rounds here as described for the field, and a value outside the Integer
                    ' range raises an overflow that aborts the whole load.
                    oDT.MatterFileNum = CInt(.Item("FileNum"))
                    oDT.MatterOldRef = CStr(.Item("OldRef"))
                    oDT.MatterOutFileNo = CInt(.Item("OutFileNo"))
                    oDT.MatterPCode = CStr(.Item("PCODE"))
                    oDT.MatterPFeeEarnerCode = CStr(.Item("PFeeEarnerCode"))
                    oDT.MatterPFeeEarnerName = CStr(.Item("PFeeEarner"))
                    oDT.MatterThirdPart = CStr(.Item("ThirdPart"))
                    oDT.MatterThirdPartSOL = CStr(.Item("ThPartSol"))
                    oDT.MatterUser1 = CStr(.Item("User1"))
                    oDT.MatterUser2 = CStr(.Item("User2"))
                    oDT.MatterUser3 = CStr(.Item("User3"))
                    oDT.MatterWType = CStr(.Item("WType"))
                    oDT.Narrative = CStr(.Item("Narrative"))
                    ' CDbl accepts any numeric column type. A text value would be parsed with the
                    ' current culture's decimal separator.
                    oDT.OriginalFees = CDbl(.Item("Original Fees"))
                    oDT.OriginalOutlay = CDbl(.Item("Original Outlay"))
                    oDT.OriginalValue = CDbl(.Item("Original"))
                    oDT.OriginalVAT = CDbl(.Item("Original VAT"))
                    oDT.OutstandingFees = CDbl(.Item("Outstanding Fees"))
                    oDT.OutstandingOutlay = CDbl(.Item("Outstanding Outlay"))
                    ' The outstanding total is read from OSValue, unlike the other outstanding
                    ' columns, which use spelled-out names.
                    oDT.OutstandingValue = CDbl(.Item("OSValue"))
                    oDT.OutstandingVAT = CDbl(.Item("Outstanding VAT"))
                    oDT.Period = CInt(.Item("Period"))
                    oDT.Year = CInt(.Item("Year"))
                    oDT.PRef = CInt(.Item("PRef"))
                    oDT.Ref = CStr(.Item("Ref"))
                    oDT.VATCode = CStr(.Item("VAT Code"))
                End With
                ' The item is added only after all of its fields are assigned, so a row that fails
                ' part way is never put in the list.
                oList.Add(oDT)
            Next
            ' On the normal path the table is released here, after every row has been copied into
            ' an item.
            oTable.Dispose()
            oTable = Nothing
        Catch ex As Exception
            ' Errors are logged and rethrown so a partial ledger is never returned as complete.
            ' The catch also covers the Dispose calls, which is why the table may not be released
            ' on an error path.
            Application.LogHandledError(ex)
            ' A bare Throw rethrows the original exception with its stack trace intact, so callers
            ' see where the conversion or query actually failed.
            Throw
        End Try
        ' When no error occurs the list is returned, never Nothing, so callers can rely on it.
        Return oList
    End Function

    ''' <summary>
    ''' Runs the GetAllInvoices procedure for the matter. Nothing is cached, so each call queries
    ''' the database again and returns a new list.
    ''' </summary>
    Public Shared Function GetAllInvoices(ByVal sMatter As String) As List(Of DebtLedgerListItem)
        Return FetchData(sMatter, "GetAllInvoices")
    End Function
    ''' <summary>
    ''' Runs the OutstandingInvoices procedure through the same row mapping, so that procedure must
    ''' return the same set of columns as GetAllInvoices. Which entries count as outstanding is
    ''' decided by the procedure, not here.
    ''' </summary>
    Public Shared Function GetOutstandingInvoices(ByVal sMatter As String) As List(Of DebtLedgerListItem)
        Return FetchData(sMatter, "OutstandingInvoices")
    End Function
End Class
