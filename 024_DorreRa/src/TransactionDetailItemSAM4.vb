' Holds the detail of one transaction, read from the database by its transaction id, and exposes
' it read-only along with values ready for display binding. FetchTransaction is the only code that
' fills the private backing properties. It runs the "FetchTransactionDetailSAM4" statement with
' the id as its one parameter, returns Nothing when DataSetSafeToUse reports anything but zero,
' and otherwise copies the first row of the first table. BranchName and TransTypeTitle consult
' shared Globals data each time they are read, so their results depend on what Globals holds at
' that moment.
Imports System.Data.OleDb

''' <summary>
''' Transaction Detail for SAM4
''' </summary>
Public Class TransactionDetailItemSAM4
    ''' <summary>
    ''' The backing values have private setters, so outside code can only read them through the
    ''' public properties below.
    ''' </summary>
    Private Property nBatchNo As Integer
    Private Property nPostRef As Integer
    Private Property nXnID As Integer
    Private Property dtTransDate As Date
    Private Property sTransRef As String
    Private Property sXnType As String
    Private Property sTypeCode As String
    Private Property sNarrative As String
    Private Property dNetValue As Decimal
    Private Property dVATValue As Decimal
    Private Property sNominalCode As String
    Private Property sTransferFrom As String
    Private Property sNominalCodeDescription As String
    Private Property sTransferFromDescription As String
    Private Property sMatterCode As String
    Private Property sBranch As String

    Public ReadOnly Property BatchNo As Integer
        Get
            Return Me.nBatchNo
        End Get
    End Property
    Public ReadOnly Property PostRef As Integer
        Get
            Return Me.nPostRef
        End Get
    End Property
    Public ReadOnly Property XnID As Integer
        Get
            Return Me.nXnID
        End Get
    End Property
    Public ReadOnly Property TransDate As Date
        Get
            Return Me.dtTransDate
        End Get
    End Property
    Public ReadOnly Property TransRef As String
        Get
            Return Me.sTransRef
        End Get
    End Property
    Public ReadOnly Property XnType As String
        Get
            Return Me.sXnType
        End Get
    End Property
    Public ReadOnly Property Narrative As String
        Get
            Return Me.sNarrative
        End Get
    End Property
    Public ReadOnly Property NetValue As Decimal
        Get
            Return Me.dNetValue
        End Get
    End Property
    Public ReadOnly Property VATValue As Decimal
        Get
            Return Me.dVATValue
        End Get
    End Property
    Public ReadOnly Property NominalCode As String
        Get
            Return Me.sNominalCode
        End Get
    End Property
    Public ReadOnly Property TransferFrom As String
        Get
            Return Me.sTransferFrom
        End Get
    End Property
    Public ReadOnly Property NominalCodeDescription As String
        Get
            Return Me.sNominalCodeDescription
        End Get
    End Property
    Public ReadOnly Property TransferFromDescription As String
        Get
            Return Me.sTransferFromDescription
        End Get
    End Property
    Public ReadOnly Property MatterCode As String
        Get
            Return Me.sMatterCode
        End Get
    End Property
    Public ReadOnly Property Branch As String
        Get
            Return Me.sBranch
        End Get
    End Property
    Public ReadOnly Property BranchName As String
        Get
            ' The stored branch code is trimmed before it is matched against each branch's Code,
            ' and an empty string is returned when no branch matches.
            Dim oOneBranch As BranchItem = Globals.Branches.Find(Function(p) p.Code = Me.sBranch.Trim)
            If oOneBranch IsNot Nothing Then
                Return oOneBranch.Description
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property TransTypeTitle As String
        Get
            Return Globals.GetSAM4TransactionType(Me.sXnType, Me.sTypeCode)
        End Get
    End Property
    Public ReadOnly Property IsTransferVisibility As System.Windows.Visibility
        Get
            ' In VB string comparison Nothing equals "", so a transfer source that is either empty
            ' or Nothing collapses the transfer display.
            Return If(Me.sTransferFrom = "", System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
        End Get
    End Property
    Public ReadOnly Property TransDateStr As String
        Get
            ' FetchTransaction stores Nothing, which is Date.MinValue, for a null TransDate, and
            ' that value shows as an empty string rather than a formatted minimum date; other
            ' dates use day/month/year with two-digit day and month.
            Return If(Me.dtTransDate = Nothing, "", Me.dtTransDate.ToString("dd/MM/yyyy"))
        End Get
    End Property
    Public ReadOnly Property ValueStr As String
        Get
            ' Shows the gross amount, for example a net of 100.00 plus VAT of 20.00 gives
            ' "120.00", formatted with the current culture.
            Return (Me.NetValue + Me.VATValue).ToString
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Shared Function FetchTransaction(nXnID As Integer) As TransactionDetailItemSAM4
        ' Parameters(0) gives an array of exactly one element. OleDb matches parameters by
        ' position, so the name "@XNID" is only a label.
        Dim Parameters(0) As OleDbParameter
        Parameters(0) = New OleDbParameter("@XNID", nXnID)
        Dim dsData As System.Data.DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchTransactionDetailSAM4"), Parameters, True)

        ' A single result is expected, so only the first row is read and any further rows are
        ' ignored.
        If DataSetSafeToUse(dsData, 0) <> 0 Then
            Return Nothing
        End If

        Dim oOne As New TransactionDetailItemSAM4
        With dsData.Tables(0).Rows(0)
            ' Columns are assigned straight to typed fields, which relies on implicit conversion
            ' from the column values.
            oOne.nXnID = .Item("XnID")
            oOne.nPostRef = .Item("PostRef")
            oOne.nBatchNo = .Item("BatchNo")
            ' A null date becomes Date.MinValue, which TransDateStr then renders as an empty
            ' string.
            If IsDBNull(.Item("TransDate")) = False Then
                oOne.dtTransDate = CDate(.Item("TransDate"))
            Else
                oOne.dtTransDate = Nothing
            End If
            oOne.sTransRef = .Item("TransRef")
            oOne.sXnType = .Item("XnType")
            oOne.sTypeCode = .Item("TypeCode")
            oOne.sNarrative = .Item("Narrative")
            oOne.dNetValue = .Item("NetValue")
            oOne.dVATValue = .Item("VATValue")
            oOne.sNominalCode = .Item("NominalCode")
            oOne.sNominalCodeDescription = .Item("NominalCodeDescription")
            oOne.sTransferFrom = .Item("TransferFrom")
            oOne.sTransferFromDescription = .Item("TransferFromDescription")
            oOne.sMatterCode = .Item("MatterCode")
            oOne.sBranch = .Item("Branch")
        End With

        Return oOne

    End Function
End Class
