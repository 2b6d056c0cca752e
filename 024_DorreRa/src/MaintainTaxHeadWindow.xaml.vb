''' <summary>
''' The tax heads (master Tax Head), opened from the Maintenance ribbon's Tax Head.
''' </summary>
Public Class MaintainTaxHeadWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Tax Head", gvTaxHeads, "Tax Head")
    End Sub

End Class
