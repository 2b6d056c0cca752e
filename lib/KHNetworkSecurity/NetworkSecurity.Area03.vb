''' <summary>
''' Members that 024's diary files call (DiaryItem.MoveActionsTo: a moved attachment's old file).
''' </summary>
Partial Public Class NetworkSecurity

    ''' <summary>The matter's document version at sPath, deleted as DeleteFileHard(sPath) does.</summary>
    Public Shared Sub DeleteFileHard(ByVal nMatterUniqueID As Integer, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String, ByVal bClearAttributes As Boolean)
        DeleteFileHard(sPath, bClearAttributes)
    End Sub

End Class
