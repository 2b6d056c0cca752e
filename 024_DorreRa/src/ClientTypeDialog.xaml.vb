''' <summary>
''' The client types (master ClientType), opened from the Maintenance ribbon's Client Types.
''' </summary>
Public Class ClientTypeDialog

    Public Sub New()
        InitializeComponent()
        SetUp("ClientType", gvClientTypes)
    End Sub

End Class
