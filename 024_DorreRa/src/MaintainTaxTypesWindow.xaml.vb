''' <summary>
''' The PPS tax types (master TaxType), opened from the Maintenance ribbon's PPS Tax Types.
''' </summary>
Public Class MaintainTaxTypesWindow

    Public Sub New()
        InitializeComponent()
        SetUp("TaxType", gvTaxTypes)
    End Sub

End Class
