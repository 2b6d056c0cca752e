''' <summary>
''' The undertaking categories (master Undertaking Category), opened from the Maintenance ribbon's
''' Undertaking Categories.
''' </summary>
Public Class MaintainUndertakingCategoryWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Undertaking Category", gvUndertakingCategories)
    End Sub

End Class
