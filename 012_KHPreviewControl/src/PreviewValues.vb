''' <summary>
''' What a preview's copy worker needs. PreviewFile files it in ThreadPreviewDataSet under the
''' worker's thread before starting it; oCurrentThread is the newest worker, the only one whose copy
''' may reach a pane.
''' </summary>
Friend Class PreviewValues
    Public Shared ThreadPreviewDataSet As New Dictionary(Of Threading.Thread, PreviewValues)
    Public Shared oCurrentThread As Threading.Thread
    Public msPreviewSource As String = String.Empty
    Public msPreviewDoc As String = String.Empty
    Public mnTrackReference As Integer
    Public mnVersion As Integer
    Public msType As String = String.Empty
End Class
