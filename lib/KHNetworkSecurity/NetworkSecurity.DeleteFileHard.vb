''' <summary>
''' Members that 024's diary files call (DiaryItem.MoveActionsTo: a moved attachment's old file).
''' </summary>
Partial Public Class NetworkSecurity

    ''' <summary>The matter's document version: in blob storage, with a track reference, its blob under the matter nMatterUniqueID; else the file at sPath, deleted as DeleteFileHard(sPath) does.</summary>
    Public Shared Sub DeleteFileHard(ByVal nMatterUniqueID As Integer, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String, ByVal bClearAttributes As Boolean)
        If UseAzureBlobStorage AndAlso nTrackReference <> 0 Then
            DeleteBlob(MatterDocumentBlob(nMatterUniqueID, nTrackReference, nVersion))
        Else
            DeleteFileHard(sPath, bClearAttributes)
        End If
    End Sub

End Class
