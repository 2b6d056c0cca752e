Imports DevExpress.Xpo
Imports KHSkins.KHStyles
Imports EvlavelData.GlobalsData
Imports KHWPFMatSearch
Imports DevExpress.Xpf.Grid
Imports EvlavelData
Imports Ionic.Zip
Imports DevExpress.Xpf.Core
Imports <xmlns:dxdo="http://schemas.devexpress.com/winfx/2008/xaml/docking">

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window
End Class
