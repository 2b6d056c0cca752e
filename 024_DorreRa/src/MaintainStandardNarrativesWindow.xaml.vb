''' <summary>
''' The standard narratives (master Standard Narratives), opened from the Maintenance ribbon's
''' Standard Narratives.
''' </summary>
Public Class MaintainStandardNarrativesWindow

    Public Sub New()
        InitializeComponent()
        SetUp("Standard Narratives", gvNarratives)
    End Sub

End Class
