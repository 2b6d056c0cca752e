''' <summary>
''' The charge types (master Charge Type), opened from the Maintenance ribbon's Charge Types. A charge
''' type's tax head goes to the entry window in its retired argument.
''' </summary>
Public Class ChargeTypeDialog

    Public Sub New()
        InitializeComponent()
        SetUp("Charge Type", gvChargeTypes)
    End Sub

    Protected Overrides Sub ChangeCode()
        Edit(New MaintenanceEntryWindow(Cell("Code"), "Charge Type", Cell("Description"), "", Cell("Tax Head"), "", -1, 0, 0D, 0D), Cell("Code"))
    End Sub

End Class
