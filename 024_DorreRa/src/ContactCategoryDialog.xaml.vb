''' <summary>
''' The contact categories (master Contact Category), opened from the Maintenance ribbon's Contact
''' Categories.
''' </summary>
Public Class ContactCategoryDialog

    Public Sub New()
        InitializeComponent()
        SetUp("Contact Category", gvContactCategories)
    End Sub

End Class
