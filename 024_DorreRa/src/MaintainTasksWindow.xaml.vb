''' <summary>
''' The tasks (master Tasks), opened from the Maintenance ribbon's Tasks. The entry window takes a
''' task's default value in its retired argument and its charge level, Axle flag, department and
''' retired flag packed with "**" in its childcare argument.
''' </summary>
Public Class MaintainTasksWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Tasks", gvTasks)
    End Sub

    Protected Overrides Sub ChangeCode()
        Dim sRetired As String = If(Cell("IsRetired") = "1" OrElse Cell("IsRetired").ToLower = "true", "1", "0")
        Dim sPacked As String = Cell("ChargeLevel") & "**" & Cell("Axle") & "**" & Cell("Department") & "**" & sRetired
        Edit(New MaintenanceEntryWindow(Cell("Code"), "Tasks", Cell("Description"), "", Cell("Default"), sPacked, -1, 0, 0D, 0D), Cell("Code"))
    End Sub

End Class
