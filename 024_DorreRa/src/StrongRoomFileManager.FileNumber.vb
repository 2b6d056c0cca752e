''' <summary>
''' The number of the strong-room item saved last. Set and read by DiaryAttachmentWindow's save (InsertFileItems and
''' the diary rows it then writes) and likewise by MaintainStrongRoomManageFileWindow's save; the rest of the
''' strong-room file manager page is in StrongRoomFileManager.xaml.vb.
''' </summary>
Partial Public Class StrongRoomFileManager

    Public Shared oFileNumber As Integer

End Class
