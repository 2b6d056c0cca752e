' Chooses the tree-list icon for each row from its file-system model: a disk for drives, a page
' for files, and an open or closed folder for folders. No image is returned when
' MainWindow.Crashed is set or when the row is not a FileSystemItemModelBase.
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Grid

Public Class FileSystemImageSelector
    Inherits TreeListNodeImageSelector

    Public Overrides Function [Select](ByVal rowData As DevExpress.Xpf.Grid.TreeList.TreeListRowData) As System.Windows.Media.ImageSource
        If (MainWindow.Crashed) Then
            Return Nothing
        Else
            Dim model As FileSystemItemModelBase = TryCast(CType(rowData, RowData).Row, FileSystemItemModelBase)
            If model Is Nothing Then
                Return Nothing
            Else
                Return GetImageByFileItemType(model.ItemType, rowData.Node.IsExpanded, model.HasChildren)
            End If
        End If
    End Function

    Private Function GetImageByFileItemType(ByVal type As String, ByVal isExpanded As Boolean, ByVal hasChildren As Boolean) As System.Windows.Media.Imaging.BitmapImage
        If (MainWindow.Crashed) Then
            Return Nothing
        Else
            Dim image As System.Windows.Media.Imaging.BitmapImage = Nothing
            ' The type strings must match exactly. Any other value falls through and leaves the
            ' image as Nothing.
            Select Case type
                Case "File"
                    image = FileSystemImages.FileImage
                Case ("Folder")
                    ' An expanded folder with no children still shows the closed icon.
                    If isExpanded AndAlso hasChildren Then
                        image = FileSystemImages.OpenedFolderImage
                    Else
                        image = FileSystemImages.ClosedFolderImage
                    End If
                Case ("Drive")
                    image = FileSystemImages.DiskImage
            End Select
            Return image
        End If
    End Function
End Class
