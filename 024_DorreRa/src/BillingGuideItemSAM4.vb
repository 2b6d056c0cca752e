' Represents one line of a draft bill's billing guide, loaded per group and written back one
' record at a time. GetBillingGuideDetails queries the lines for a draft number and a group,
' copying each row into a new instance along with an optional PreviouslyBilled flag held by the
' base class. Description, ChargeValue, VatCode and Tag can be edited and raise change
' notifications, and BillNow derives the amount to bill from Tag and ChargeValue. Save puts the
' record identity and three of the editable values into an XML document and passes it as the
' single parameter of the UpdateBillingGuideDetailsSAM4 statement.
Imports System.Xml
Imports System.Data.OleDb
Public Class BillingGuideItemSAM4
    Inherits BillingGuideBaseItem

#Region "Variables"

    Private Property mnDraftNo As Integer
    Private Property msMatterCode As String
    ''' <summary>
    ''' Holds a DateTime. The default constructor sets DateTime.MinValue, and GetBillingGuideDetails
    ''' fills it from the Date column.
    ''' </summary>
    Private Property msItemDATE As DateTime
    Private Property msDescription As String
    Private Property mdChargeValue As Decimal
    Private Property msFeCode As String
    Private Property msFeeEarner As String
    Private Property msOutlayCode As String
    Private Property msOutlayDescription As String
    Private Property msVatCode As String
    ''' <summary>
    ''' BillNow compares this value with "Y" to decide whether the line's charge counts now.
    ''' </summary>
    Private Property msTag As String
    Private Property msBilled As String
    Private Property msType As String
    Private Property mdOutLayBilled As Decimal
    Private Property mdOriginalValue As Decimal
    Private Property mnSelectionID As Integer

#End Region

#Region "Setters"

    ''' <summary>
    ''' Builds a BillingGuideDetails element with DraftNo and GetBillingGuide="1" attributes,
    ''' wrapping one Record element that carries RecordID, ChargeValue, Description and VatCode. Tag
    ''' and the other fields are not sent, so edits to Tag do not reach the database through this
    ''' call.
    ''' </summary>
    Public Sub Save()
        Dim oXMLDoc As New XmlDocument
        Dim oXMLElement, oRecord As XmlElement
        Dim mnParamCount As Integer
        ' With mnParamCount at zero, this declares a one-element array, which holds the single XML
        ' parameter.
        Dim moPrams(mnParamCount) As OleDbParameter

        With oXMLDoc
            oXMLElement = .CreateElement("BillingGuideDetails")
            CommonMethods.SimpleXMLAttribute(oXMLDoc, oXMLElement, "DraftNo", mnDraftNo.ToString.Trim)

            CommonMethods.SimpleXMLAttribute(oXMLDoc, oXMLElement, "GetBillingGuide", "1")

            oRecord = .CreateElement("Record")
            CommonMethods.SimpleXMLAttribute(oXMLDoc, oRecord, "RecordID", RecordID.ToString)
            CommonMethods.SimpleXMLAttribute(oXMLDoc, oRecord, "ChargeValue", mdChargeValue)
            CommonMethods.SimpleXMLAttribute(oXMLDoc, oRecord, "Description", msDescription)
            CommonMethods.SimpleXMLAttribute(oXMLDoc, oRecord, "VatCode", msVatCode)

            oXMLElement.AppendChild(oRecord)
            .AppendChild(oXMLElement)
        End With
        ' OuterXml serialises the whole document, root element included, into the parameter value.
        moPrams(mnParamCount) = New OleDbParameter("XML", oXMLDoc.OuterXml)
        ' Nothing is read back after the update, so the in-memory object is not refreshed from the
        ' database.
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateBillingGuideDetailsSAM4"), moPrams, True)
    End Sub

#End Region

#Region "Getters"

    Public ReadOnly Property DraftNo As Integer
        Get
            Return mnDraftNo
        End Get
    End Property

    Public ReadOnly Property MatterCode As String
        Get
            Return msMatterCode
        End Get
    End Property

    Public ReadOnly Property ItemDATE As DateTime
        Get
            Return msItemDATE
        End Get
    End Property

    Public Property Description As String
        Get
            Return msDescription
        End Get
        Set(value As String)
            msDescription = value
            NotifyPropertyChanged("Description")
        End Set
    End Property

    Public Property ChargeValue As Decimal
        Get
            Return mdChargeValue
        End Get
        Set(value As Decimal)
            mdChargeValue = value
            NotifyPropertyChanged("ChargeValue")
        End Set
    End Property

    Public ReadOnly Property FeCode As String
        Get
            Return msFeCode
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

    Public Property VatCode As String
        Get
            Return msVatCode
        End Get
        Set(value As String)
            msVatCode = value
            NotifyPropertyChanged("VatCode")
        End Set
    End Property

    Public Property Tag As String
        Get
            Return msTag
        End Get
        Set(value As String)
            msTag = value
            NotifyPropertyChanged("Tag")
        End Set
    End Property

    Public ReadOnly Property Billed As String
        Get
            Return msBilled
        End Get
    End Property

    Public ReadOnly Property Type As String
        Get
            Return msType
        End Get
    End Property

    Public ReadOnly Property OutlayBilled As Decimal
        Get
            Return mdOutLayBilled
        End Get
    End Property

    Public ReadOnly Property OriginalValue As Decimal
        Get
            Return mdOriginalValue
        End Get
    End Property

    ''' <summary>
    ''' For Tag "Y" and ChargeValue 150.00 this returns 150.00. For any other Tag, including an
    ''' empty string, it returns 0. It raises no notification of its own when Tag or ChargeValue
    ''' changes.
    ''' </summary>
    Public ReadOnly Property BillNow As Decimal
        Get
            If msTag = "Y" Then
                Return mdChargeValue
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property SelectionID As Integer
        Get
            Return mnSelectionID
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Starts from empty strings, zeros, DateTime.MinValue, False for PreviouslyBilled and a zero
    ''' SelectionID. GetBillingGuideDetails overwrites these field by field.
    ''' </summary>
    Public Sub New()
        MyClass.New(0, 0, "", DateTime.MinValue, "", 0, "", "", "", "", "", "", "", "", 0, 0, False, 0)
    End Sub

    ''' <summary>
    ''' The record ID and bPreviouslyBilled go to fields declared in BillingGuideBaseItem, and the
    ''' rest go to this class's backing properties.
    ''' </summary>
    Public Sub New(ByVal nRecordID As Integer, ByVal nDraftNo As Integer, ByVal sMatterCode As String, ByVal sItemDATE As DateTime, ByVal sDescription As String, _
                   ByVal dChargeValue As Decimal, ByVal sFeCode As String, ByVal sFeeEarner As String, ByVal sOutlayCode As String, ByVal sOutlayDescription As String, ByVal sVatCode As String, _
                    ByVal sTag As String, ByVal sBilled As String, ByVal sType As String, ByVal dOutLayBilled As Decimal, ByVal dOriginalValue As Decimal, bPreviouslyBilled As Boolean, nSelectionID As Integer)
        MyBase.New()
        mnRecordID = nRecordID
        mnDraftNo = nDraftNo
        msMatterCode = sMatterCode
        msItemDATE = sItemDATE
        msDescription = sDescription
        mdChargeValue = dChargeValue
        msFeCode = sFeCode
        msFeeEarner = sFeeEarner
        msOutlayCode = sOutlayCode
        msOutlayDescription = sOutlayDescription
        msVatCode = sVatCode
        msTag = sTag
        msBilled = sBilled
        msType = sType
        mdOutLayBilled = dOutLayBilled
        mdOriginalValue = dOriginalValue
        mbPreviouslyBilled = bPreviouslyBilled
        mnSelectionID = nSelectionID
    End Sub

    ''' <summary>
    ''' Reads only oBill.DraftNo and does not change oBill, even though it is passed ByRef. Returns
    ''' Nothing when DataSetSafeToUse reports a problem or no rows come back, and otherwise one item
    ''' per row in query order.
    ''' </summary>
    Public Shared Function GetBillingGuideDetails(ByRef oBill As BillListItemSAM4, ByVal nSelectionId As Integer) As List(Of BillingGuideItemSAM4)
        Dim moPrams(1) As OleDbParameter
        Dim oData As DataSet = Nothing

        Dim oList As New List(Of BillingGuideItemSAM4)

        ' OleDb binds parameters by position, so the draft number must stay first and the group ID
        ' second to match the statement.
        moPrams(0) = New OleDbParameter("@DRAFTNO", oBill.DraftNo)

        moPrams(1) = New OleDbParameter("@GROUPID", nSelectionId)

        oData = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("GetBillingGuideDetailsSAM4"), moPrams, True)
        If CommonMethods.DataSetSafeToUse(oData, 0) <> 0 Then
            Return Nothing
        ElseIf oData.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If

        For Each oRow As DataRow In oData.Tables(0).Rows
            Dim oItem As New BillingGuideItemSAM4
            With oItem
                .mnRecordID = oRow("RecordID")
                .mnDraftNo = oBill.DraftNo
                .msMatterCode = oRow("MatterCode")
                ' A DBNull in the Date column or in any other column assigned here, apart from
                ' PreviouslyBilled, raises an exception during conversion.
                .msItemDATE = Convert.ToDateTime(oRow("Date"))
                .msDescription = oRow("Description")
                .mdChargeValue = oRow("ChargeValue")
                .msFeCode = oRow("FeCode")
                .msFeeEarner = oRow("FeeEarner")
                .msOutlayCode = oRow("OutlayCode")
                .msOutlayDescription = oRow("OutlayDescription")
                .msVatCode = oRow("VatCode")
                .msTag = oRow("Tag")
                .msBilled = oRow("Billed")
                .msType = oRow("Type")
                .mdOutLayBilled = oRow("OutLayBilled")
                .mdOriginalValue = oRow("OriginalValue")
                .mnSelectionID = oRow("SelectionID")

                ' PreviouslyBilled is optional. If the column is missing, the flag keeps the False
                ' set by the default constructor, and a null or blank value also gives False.
                ' Otherwise Convert.ToBoolean applies, so a numeric 1 gives True and 0 gives
                ' False.
                If oData.Tables(0).Columns.Contains("PreviouslyBilled") Then
                    If oRow.IsNull("PreviouslyBilled") OrElse String.IsNullOrEmpty(oRow("PreviouslyBilled").ToString) Then
                        .mbPreviouslyBilled = False
                    Else
                        .mbPreviouslyBilled = Convert.ToBoolean(oRow("PreviouslyBilled"))
                    End If
                End If

            End With

            oList.Add(oItem)
        Next

        Return oList
    End Function

#End Region

End Class
