Imports System.IO
Imports System.Drawing.Icon
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports System.Windows.Threading
Imports KHNetworkSecurity

Public Class FolderSystemItemModel
    Inherits FileSystemItemModelBase
    ''' <summary>
    ''' Shared start time for the current load. At MinValue no limit applies. LoadFolder sets it
    ''' to Now before the walk and back to MinValue after it; a stale start left here would stop
    ''' the next walk at its first check.
    ''' </summary>
    Public Shared dTimeoutStart As DateTime = DateTime.MinValue
    Public Shared bTimeout As Boolean = False

    Public Sub New(folderPath As String)
        ' name
        Name = System.IO.Path.GetFileName(folderPath)

        Dim n As New List(Of FileSystemItemModelBase)()

        ' subfolders and files
        Try

            ' An exception while listing, or from a child constructor, ends both loops; this
            ' folder keeps the children collected up to that point.
            For Each f In NetworkSecurity.GetDirectories(folderPath)
                If dTimeoutStart <> DateTime.MinValue Then

                    ' DateDiff by seconds counts whole second boundaries. With a start at
                    ' 0 s, any check at 20 s or later stops the walk.
                    If DateDiff(DateInterval.Second, dTimeoutStart, Date.Now) > 19 Then

                        ' Returning here leaves this folder's Items and dates unset.
                        ' Folders higher up stop at their next check as well, because the
                        ' elapsed time stays past the limit.
                        bTimeout = True
                        n.Clear()
                        Return
                    End If
                End If
                n.Add(New FolderSystemItemModel(f))
            Next
            For Each f In NetworkSecurity.GetFiles(folderPath)
                If dTimeoutStart <> DateTime.MinValue Then

                    If DateDiff(DateInterval.Second, dTimeoutStart, Date.Now) > 19 Then

                        bTimeout = True
                        n.Clear()
                        Return
                    End If
                End If

                n.Add(New FileSystemItemModel(f))
            Next
        Catch ex As Exception

        End Try

        ' you can customize 'Items' (override dp.PropertyChanged)
        Items = n

        ' folder properties
        CreatedOn = NetworkSecurity.GetDirectoryCreationTime(folderPath)
        ModifyDate = NetworkSecurity.GetDirectoryLastWriteTime(folderPath)
        LastAccessedOn = NetworkSecurity.GetDirectoryLastAccessTime(folderPath)
    End Sub

    ' folder icon
    Public Overrides ReadOnly Property Icon() As ImageSource
        Get
            Return FileSystem.LoadFromIcon(System.Drawing.SystemIcons.WinLogo, New System.Windows.Size(16, 16))
        End Get
    End Property

    ''' <summary>
    ''' "Folder" and "File" are compared as literal strings in MainWindow, so the two values
    ''' must stay in step.
    ''' </summary>
    Public Overrides ReadOnly Property ItemType() As String
        Get
            Return "Folder"
        End Get
    End Property
End Class

Public Class FileSystemItemModel
    Inherits FileSystemItemModelBase

    Public Sub New(filePath As String)
        ' name
        Name = System.IO.Path.GetFileName(filePath)


        Dim n As New List(Of FileSystemItemModelBase)()
        Items = n

        ' file properties
        CreatedOn = NetworkSecurity.GetFileCreationTime(filePath)
        ModifyDate = NetworkSecurity.GetFileLastWriteTime(filePath)
        LastAccessedOn = NetworkSecurity.GetFileLastAccessTime(filePath)
        Size = NetworkSecurity.GetFileSize(filePath)
        ' The leading dot is kept, e.g. "scan.pdf" gives ".PDF". ChangeDocumentName appends
        ' this value as is to the new base name.
        FileType = System.IO.Path.GetExtension(filePath).ToUpper()
    End Sub

    ' file icon
    Public Overrides ReadOnly Property Icon() As ImageSource
        Get
            Return FileSystem.LoadFromIcon(System.Drawing.Icon.ExtractAssociatedIcon(If(Me.FullName, "NO")), New System.Windows.Size(16, 16))
        End Get
    End Property

    Public Overrides ReadOnly Property ItemType() As String
        Get
            Return "File"
        End Get
    End Property
End Class

''' <summary>
''' The data the tree binds (its Items): the chosen folder as one root node holding its subfolders
''' and files, or the chosen files side by side.
''' </summary>
Public Class FileSystem
    Public Property selectedPath As String
    Public Property selectedFiles As String()
    Public Property Items As List(Of FileSystemItemModelBase)

    ''' <summary>
    ''' Walks selectedPath. A walk stopped by FolderSystemItemModel's time limit leaves the folders
    ''' built so far.
    ''' </summary>
    Public Sub LoadFolders()
        Dim oRoot As New FolderSystemItemModel(selectedPath)
        oRoot.FullName = selectedPath
        Items = New List(Of FileSystemItemModelBase) From {oRoot}
    End Sub

    Public Sub LoadFiles()
        Dim n As New List(Of FileSystemItemModelBase)()
        For Each sFile As String In selectedFiles
            Dim oFile As New FileSystemItemModel(sFile)
            oFile.FullName = sFile
            n.Add(oFile)
        Next
        Items = n
    End Sub

    ''' <summary>
    ''' The icon at the size asked for, as a frozen WPF image.
    ''' </summary>
    Public Shared Function LoadFromIcon(ByVal oIcon As System.Drawing.Icon, ByVal oSize As System.Windows.Size) As BitmapImage
        Using oBitmap As System.Drawing.Bitmap = New System.Drawing.Icon(oIcon, CInt(oSize.Width), CInt(oSize.Height)).ToBitmap()
            Using oStream As New MemoryStream()
                oBitmap.Save(oStream, System.Drawing.Imaging.ImageFormat.Png)
                oStream.Position = 0
                Dim oImage As New BitmapImage()
                oImage.BeginInit()
                oImage.CacheOption = BitmapCacheOption.OnLoad
                oImage.StreamSource = oStream
                oImage.EndInit()
                oImage.Freeze()
                Return oImage
            End Using
        End Using
    End Function
End Class
