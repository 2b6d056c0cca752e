''' <summary>
''' The undertaking statuses (master Undertaking), opened from the Maintenance ribbon's Undertaking
''' Status. The entry window edits the status text (its ustatus argument) and keeps the code as the key.
''' </summary>
Public Class MaintainUndertakingStatusWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Undertaking", gvUndertakingStatus)
    End Sub

    Protected Overrides Sub ChangeCode()
        Edit(New MaintenanceEntryWindow(Cell("Code"), "Undertaking", Cell("Description"), Cell("Description"), Cell("Retired"), "", -1, 0, 0D, 0D), Cell("Code"))
    End Sub

End Class
