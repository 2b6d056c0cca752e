''' <summary>
''' Appends an item by growing the array one slot and replacing the caller's reference.
''' </summary>
Public Module MyExtensions
    Public Sub Add(Of T)(ByRef arr As T(), item As T)
        Array.Resize(arr, arr.Length + 1)
        arr(arr.Length - 1) = item
    End Sub
End Module
