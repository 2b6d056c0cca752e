Imports System.Windows.Media.Imaging

''' <summary>
''' The tree's node images, made once from the system icons that the file system models show.
''' </summary>
Public NotInheritable Class FileSystemImages
    Private Shared ReadOnly mFolderImage As BitmapImage = FileSystem.LoadFromIcon(System.Drawing.SystemIcons.WinLogo, New System.Windows.Size(16, 16))

    Public Shared ReadOnly Property FileImage As BitmapImage = FileSystem.LoadFromIcon(System.Drawing.SystemIcons.Application, New System.Windows.Size(16, 16))

    Public Shared ReadOnly Property OpenedFolderImage As BitmapImage
        Get
            Return mFolderImage
        End Get
    End Property

    Public Shared ReadOnly Property ClosedFolderImage As BitmapImage
        Get
            Return mFolderImage
        End Get
    End Property

    Public Shared ReadOnly Property DiskImage As BitmapImage
        Get
            Return mFolderImage
        End Get
    End Property
End Class
