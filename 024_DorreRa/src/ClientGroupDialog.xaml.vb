''' <summary>
''' The client groups (master Client Group), opened from the Maintenance ribbon's Client Groups.
''' </summary>
Public Class ClientGroupDialog

    Public Sub New()
        InitializeComponent()
        SetUp("Client Group", gvClientGroups)
    End Sub

End Class
