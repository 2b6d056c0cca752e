' Partial WPF window holding a WithEvents field of its own type, so methods can handle that
' instance's events.
Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

    Friend WithEvents MaintainStrongRoomManageFileWin As DorreRa.MaintainStrongRoomManageFileWindow
End Class
