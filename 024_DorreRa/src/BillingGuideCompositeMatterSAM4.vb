''' <summary>
''' One matter of a draft bill in the billing guide, with its groups in Children (the groups whose
''' MatterCode is this matter's).
''' </summary>
Public Class BillingGuideCompositeMatterSAM4
    Inherits BillingGuideBaseItem

    Public ReadOnly Property MatterCode As String
    Public ReadOnly Property User1 As String
    Public ReadOnly Property Description As String
    Public ReadOnly Property TotalValue As Decimal
    Public ReadOnly Property FeesValue As Decimal
    Public ReadOnly Property OutlayValue As Decimal
    Public ReadOnly Property BillingNo As Integer
    Public ReadOnly Property TotalOriginal As Decimal
    Public ReadOnly Property FeesOriginal As Decimal
    Public ReadOnly Property OutlayOriginal As Decimal
    Public ReadOnly Property Children As New List(Of BillingGuideGroupSAM4)

    Public Sub New(ByVal nRecordID As Integer, ByVal sMatterCode As String, ByVal sUser1 As String, ByVal sDescription As String, _
                   ByVal dTotalValue As Decimal, ByVal dFeesValue As Decimal, ByVal dOutlayValue As Decimal, ByVal nBillingNo As Integer, _
                   ByVal dTotalOriginal As Decimal, ByVal dFeesOriginal As Decimal, ByVal dOutlayOriginal As Decimal)
        mnRecordID = nRecordID
        MatterCode = sMatterCode
        User1 = sUser1
        Description = sDescription
        TotalValue = dTotalValue
        FeesValue = dFeesValue
        OutlayValue = dOutlayValue
        BillingNo = nBillingNo
        TotalOriginal = dTotalOriginal
        FeesOriginal = dFeesOriginal
        OutlayOriginal = dOutlayOriginal
    End Sub
End Class
