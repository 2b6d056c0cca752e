''' <summary>
''' An item's size as the tree shows it, in the text that FileSystemItemModelBase.Size holds.
''' </summary>
Public Class FileSystemItemSize
    Public Property Size As String
End Class
