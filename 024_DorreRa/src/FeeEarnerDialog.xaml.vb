''' <summary>
''' The fee earners (master FeeEarners), opened from the Maintenance ribbon's Fee Earners; the title
''' takes the practice's fee earner label, as the ribbon's caption does.
''' </summary>
Public Class FeeEarnerDialog

    Public Sub New()
        InitializeComponent()
        Title = KHCommonControls.SharedProc.FeeEarnerLabel & "s"
        SetUp("FeeEarners", gvFeeEarners)
    End Sub

End Class
