''' <summary>
''' Event arguments that carry a FileSystemItemSize to size-change handlers.
''' </summary>
Public Class ItemSizeChangedEventArgs
    Inherits EventArgs
    Public Property Size As FileSystemItemSize

    Public Sub New(ByVal itemSize As FileSystemItemSize)
        Me.Size = itemSize
    End Sub
End Class
