' Loads the billing guide groups for one draft bill and exposes each one as an object that is
' mostly read-only. GetBillingGuideGroup runs the GetBillingGuideGroupsSAM4 statement with the
' draft number. It copies each result row straight into the private backing properties of a new
' instance and returns the instances in row order. Only NetValue can be changed afterwards, and
' its setter raises a change notification through the base class. Each group carries a Children
' list of BillingGuideItemSAM4 that starts empty and is not filled by this code.
Imports System.Data.OleDb
Public Class BillingGuideGroupSAM4
    Inherits BillingGuideBaseItem

#Region "Variables"
    ''' <summary>
    ''' These backing values are set either by the full constructor or directly by
    ''' GetBillingGuideGroup, which can reach them because it is a member of the same class.
    ''' </summary>
    Private Property mnDraftNo As Integer
    Private Property msRecordType As String
    Private Property msFeCode As String
    Private Property mdNetValue As Decimal
    Private Property msNarrative As String
    Private Property msFeeEarner As String
    Private Property msOutlayCode As String
    Private Property msOutlayDescription As String
    Private Property msVatCode As String
    Private Property msMatterCode As String
    Private Property mdOriginalValue As Decimal

    ''' <summary>
    ''' Created empty in the constructor, so Children is never Nothing for instances built here.
    ''' </summary>
    Private Property moChildren As List(Of BillingGuideItemSAM4)

#End Region

#Region "Getters"
    Public ReadOnly Property DraftNo As Integer
        Get
            Return mnDraftNo
        End Get
    End Property

    Public ReadOnly Property RecordType As String
        Get
            Return msRecordType
        End Get
    End Property

    Public ReadOnly Property FeCode As String
        Get
            Return msFeCode
        End Get
    End Property

    ''' <summary>
    ''' The only writable property. Setting it raises NotifyPropertyChanged("NetValue"), while
    ''' OriginalValue keeps the loaded amount unchanged.
    ''' </summary>
    Public Property NetValue As Decimal
        Get
            Return mdNetValue
        End Get
        Set(value As Decimal)
            mdNetValue = value
            NotifyPropertyChanged("NetValue")
        End Set
    End Property

    Public ReadOnly Property Narrative As String
        Get
            Return msNarrative
        End Get
    End Property

    Public ReadOnly Property FeeEarner As String
        Get
            Return msFeeEarner
        End Get
    End Property

    Public ReadOnly Property OutlayCode As String
        Get
            Return msOutlayCode
        End Get
    End Property

    Public ReadOnly Property OutlayDescription As String
        Get
            Return msOutlayDescription
        End Get
    End Property

    Public ReadOnly Property VatCode As String
        Get
            Return msVatCode
        End Get
    End Property

    Public ReadOnly Property MatterCode As String
        Get
            Return msMatterCode
        End Get
    End Property

    Public ReadOnly Property OriginalValue As Decimal
        Get
            Return mdOriginalValue
        End Get
    End Property

    Public ReadOnly Property Children As List(Of BillingGuideItemSAM4)
        Get
            Return moChildren
        End Get
    End Property

#End Region

#Region "constructors"
    ''' <summary>
    ''' Delegates to the full constructor with zero and empty-string defaults, which also creates
    ''' the empty Children list for the instances GetBillingGuideGroup builds.
    ''' </summary>
    Public Sub New()
        MyClass.New(0, 0, "", "", "", "", "", "", 0, "", "", 0)
    End Sub

    ''' <summary>
    ''' Argument order differs from field order: dNetValue comes after sVatCode and before
    ''' sNarrative, so positional callers must follow this signature and not the property layout.
    ''' </summary>
    Public Sub New(ByVal nRecordID As Integer, ByVal nDraftNo As Integer, ByVal sRecordType As String, ByVal sFeCode As String, ByVal sFeeEarner As String, _
                   ByVal sOutlayCode As String, ByVal sOutlayDescription As String, ByVal sVatCode As String, ByVal dNetValue As Decimal, ByVal sNarrative As String _
                   , ByVal sMatterCode As String, ByVal dOriginalValue As Decimal)
        MyBase.New()
        mnRecordID = nRecordID
        mnDraftNo = nDraftNo
        msRecordType = sRecordType
        msFeCode = sFeCode
        mdNetValue = dNetValue
        msNarrative = sNarrative
        msFeeEarner = sFeeEarner
        msOutlayCode = sOutlayCode
        msOutlayDescription = sOutlayDescription
        msVatCode = sVatCode
        msMatterCode = sMatterCode
        mdOriginalValue = dOriginalValue
        moChildren = New List(Of BillingGuideItemSAM4)

    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty list when the data set fails the DataSetSafeToUse check
    ''' and also when the query returns no rows, so callers must test for Nothing before iterating.
    ''' </summary>
    Public Shared Function GetBillingGuideGroup(ByVal nDraftNo As Integer) As List(Of BillingGuideGroupSAM4)
        Dim moPrams(0) As OleDbParameter
        Dim oData As DataSet = Nothing

        Dim oGroups As New List(Of BillingGuideGroupSAM4)

        moPrams(0) = New OleDbParameter("@DRAFTNO", nDraftNo)

        ' The statement text is looked up by name through ResCode and run with the single
        ' draft-number parameter.
        oData = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("GetBillingGuideGroupsSAM4"), moPrams, True)
        If CommonMethods.DataSetSafeToUse(oData, 0) <> 0 Then
            Return Nothing
        ElseIf oData.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If

        For Each oRow As DataRow In oData.Tables(0).Rows
            Dim oGroup As New BillingGuideGroupSAM4
            With oGroup
                ' Columns are assigned through implicit conversion, so a DBNull in any of them
                ' raises an exception instead of giving an empty value. The draft number is taken
                ' from the argument, not from the row.
                .mnRecordID = oRow("RecordID")
                .mnDraftNo = nDraftNo
                .msRecordType = oRow("RecordType")
                .msFeCode = oRow("FeCode")
                .msFeeEarner = oRow("FeeEarner")
                .msOutlayCode = oRow("OutlayCode")
                .msOutlayDescription = oRow("OutlayDescription")
                .msVatCode = oRow("VatCode")
                .mdNetValue = oRow("NetValue")
                .msNarrative = oRow("Narrative")
                .msMatterCode = oRow("MatterCode")
                .mdOriginalValue = oRow("OriginalValue")
            End With

            oGroups.Add(oGroup)
        Next

        Return oGroups
    End Function

#End Region

End Class
