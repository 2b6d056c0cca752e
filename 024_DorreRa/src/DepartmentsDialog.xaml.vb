''' <summary>
''' The departments (master Departments), opened from the Maintenance ribbon's Departments.
''' </summary>
Public Class DepartmentsDialog

    Public Sub New()
        InitializeComponent()
        SetUp("Departments", gvDepartments)
    End Sub

End Class
