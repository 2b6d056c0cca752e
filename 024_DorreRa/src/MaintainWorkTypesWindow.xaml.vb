''' <summary>
''' The work types (master Worktypes), opened from the Maintenance ribbon's Work Types. A change also
''' passes the ChildCare flag, in the entry window's childcare argument.
''' </summary>
Public Class MaintainWorkTypesWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Worktypes", gvWorkTypes)
    End Sub

    Protected Overrides Sub ChangeCode()
        Edit(New MaintenanceEntryWindow(Cell("Code"), "Worktypes", Cell("Description"), "", Cell("Retired"), Cell("ChildCare"), -1, 0, 0D, 0D), Cell("Code"))
    End Sub

End Class
