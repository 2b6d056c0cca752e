''' <summary>
''' The code of the client that the new-client dialog (MaintainNewClientDialog) has
''' just saved, kept for the screens that go on with that client.
''' </summary>
Partial Public Class ContactSelectionDialog

    Public Shared Property NewClientCode As String = String.Empty

End Class
