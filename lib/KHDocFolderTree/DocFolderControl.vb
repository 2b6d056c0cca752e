Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xml

''' <summary>
''' The document folder tree of a matter, a case plan or a folder. The control holds no data of its
''' own: ReloadTreeview asks its host for the tree (GetTreeView, a DataSet holding the tree's XML, see
''' DocFolderItem), SaveChanges hands the edited tree's XML back (SaveDocFolderTree), and icons,
''' display settings and dragged documents come through the other events.
''' <para>In CasePlan and Matter mode (unless SelectionOnlyMode) folders can be added, renamed,
''' deleted and given an icon, which marks the tree dirty (DirtyStatusChanged) until it is saved or
''' reloaded. Options mode offers the document manager's actions: pasting documents, resetting the
''' tree and, with FileSharingEnabled, the file-sharing actions on a folder. Documents dropped on a
''' saved folder are copied into it (CopyDocsToFolder).</para>
''' </summary>
Public Class DocFolderControl
    Inherits UserControl

    Public Event SelectedFolderChanged(ByVal FolderID As Integer, ByVal FolderName As String, ByVal FolderPath As String)
    Public Event GetTreeView(ByVal MaintenanceMode As DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As DataSet)
    Public Event SaveDocFolderTree(ByVal sXML As String, ByRef oDS As DataSet)
    Public Event GetFolderIcon(ByVal nID As Integer, ByRef oImg() As Byte)
    Public Event StoreFolderIcon(ByVal oImg() As Byte, ByRef NewId As Integer)
    Public Event GetDisplaySettings(ByRef oFontFamily As FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As SolidColorBrush)
    Public Event DirtyStatusChanged(ByVal bDirty As Boolean)
    Public Event CopyDocsToFolder(ByVal sXML As String)
    Public Event GetDocsType(ByRef oType As Type)
    Public Event GetDraggedDocumentListCount(ByVal oDraggedDocs As Object, ByRef nItems As Integer)
    Public Event GetTrackReference(ByVal oDocs As Object, ByVal nItem As Integer, ByRef nTrackReference As Integer)
    Public Event CheckResetRequest(ByRef bGoAhead As Boolean)
    Public Event DoReset()
    Public Event DocumentsPasted(ByVal nID As Integer)
    Public Event ShareFolderID(ByVal oFolder As DocFolderItem)
    Public Event LinkFolderID(ByVal oFolder As DocFolderItem)
    Public Event LinkInviteFolderID(ByVal oFolder As DocFolderItem)
    Public Event ViewFolderInBrowser(ByVal oFolder As DocFolderItem)
    Public Event MaintainFolderPrivilegesInBrowser(ByVal oFolder As DocFolderItem)
    Public Event RequestFiles(ByVal oFolder As DocFolderItem)
    Public Event NotifyUsers(ByVal oFolder As DocFolderItem)
    Public Event FolderShareSync()

    Public Property KeyValue As String = String.Empty
    Public Property FolderID As Integer
    Public Property MaintenanceMode As DocFolderMaintenanceMode = DocFolderMaintenanceMode.None
    ''' <summary>The name of the root folder of a tree that has none yet.</summary>
    Public Property DefaultRootName As String = "Documents"
    Public Property SelectionOnlyMode As Boolean
    ''' <summary>Folders carry tick boxes; MultiSelect lists the ticked ones.</summary>
    Public Property MultiSelectMode As Boolean
    ''' <summary>An "All" node (folder 0) heads the tree.</summary>
    Public Property IncludeAllNode As Boolean
    Public Property FileSharingEnabled As Boolean

    Private WithEvents tvFolders As New TreeView With {.BorderThickness = New Thickness(0)}
    Private moFolders As New List(Of DocFolderItem)
    Private ReadOnly moTicked As New HashSet(Of DocFolderItem)
    Private ReadOnly moIcons As New Dictionary(Of Integer, ImageSource)
    Private mbDirty As Boolean
    Private mnNewId As Integer
    Private mnTextBoxHeight As Integer = 25

    Public Sub New()
        Content = tvFolders
        AllowDrop = True
        tvFolders.ContextMenu = New ContextMenu
    End Sub

    Private ReadOnly Property CanEdit As Boolean
        Get
            Return Not SelectionOnlyMode AndAlso (MaintenanceMode = DocFolderMaintenanceMode.CasePlan OrElse MaintenanceMode = DocFolderMaintenanceMode.Matter)
        End Get
    End Property

    Private ReadOnly Property SelectedFolder As DocFolderItem
        Get
            Dim oNode As TreeViewItem = TryCast(tvFolders.SelectedItem, TreeViewItem)
            If oNode Is Nothing Then Return Nothing
            Return TryCast(oNode.Tag, DocFolderItem)
        End Get
    End Property

    ''' <summary>
    ''' The ticked folders in MultiSelectMode, otherwise the selected folder, as
    ''' &lt;selectedfolders&gt;&lt;folder id="7"/&gt;...&lt;/selectedfolders&gt;; Nothing when none is chosen.
    ''' </summary>
    Public ReadOnly Property MultiSelect As XmlDocument
        Get
            Dim oChosen As IEnumerable(Of DocFolderItem) = If(MultiSelectMode, moTicked.ToList, New List(Of DocFolderItem)({SelectedFolder}).Where(Function(f) f IsNot Nothing).ToList)
            If Not oChosen.Any Then Return Nothing
            Dim oDoc As New XmlDocument
            Dim oRoot As XmlElement = oDoc.CreateElement("selectedfolders")
            oDoc.AppendChild(oRoot)
            For Each oFolder As DocFolderItem In oChosen
                Dim oElement As XmlElement = oDoc.CreateElement("folder")
                oElement.SetAttribute("id", oFolder.id.ToString)
                oRoot.AppendChild(oElement)
            Next
            Return oDoc
        End Get
    End Property

    Private Sub SetDirty(ByVal bDirty As Boolean)
        If mbDirty = bDirty Then Exit Sub
        mbDirty = bDirty
        RaiseEvent DirtyStatusChanged(bDirty)
    End Sub

    ''' <summary>Loads the tree from the host again, dropping unsaved edits.</summary>
    Public Sub ReloadTreeview()
        Dim oFontFamily As FontFamily = FontFamily
        Dim dFontSize As Double = FontSize
        Dim oBackground As SolidColorBrush = TryCast(Background, SolidColorBrush)
        RaiseEvent GetDisplaySettings(oFontFamily, dFontSize, mnTextBoxHeight, oBackground)
        tvFolders.FontFamily = oFontFamily
        tvFolders.FontSize = dFontSize
        If oBackground IsNot Nothing Then tvFolders.Background = oBackground

        Dim oDS As DataSet = Nothing
        RaiseEvent GetTreeView(MaintenanceMode, KeyValue, FolderID, oDS)
        Try
            moFolders = DocFolderItem.FromDataSet(oDS)
        Catch
            moFolders = New List(Of DocFolderItem)
        End Try
        If oDS IsNot Nothing Then oDS.Dispose()
        mnNewId = 0
        If moFolders.Count = 0 Then moFolders.Add(New DocFolderItem With {.id = NextNewId(), .foldername = DefaultRootName})
        moTicked.Clear()
        FillTree()
        SetDirty(False)
    End Sub

    Private Function NextNewId() As Integer
        mnNewId -= 1
        Return mnNewId
    End Function

    Private Sub FillTree()
        tvFolders.Items.Clear()
        If IncludeAllNode Then tvFolders.Items.Add(New TreeViewItem With {.Header = "All", .Tag = Nothing})
        For Each oFolder As DocFolderItem In moFolders
            tvFolders.Items.Add(NewNode(oFolder))
        Next
    End Sub

    Private Function NewNode(ByVal oFolder As DocFolderItem) As TreeViewItem
        Dim oNode As New TreeViewItem With {.Tag = oFolder, .IsExpanded = True}
        SetHeader(oNode)
        For Each oChild As DocFolderItem In oFolder.Children
            oNode.Items.Add(NewNode(oChild))
        Next
        Return oNode
    End Function

    Private Sub SetHeader(ByVal oNode As TreeViewItem)
        Dim oFolder As DocFolderItem = CType(oNode.Tag, DocFolderItem)
        Dim oHeader As New StackPanel With {.Orientation = Orientation.Horizontal}
        If MultiSelectMode Then
            Dim oTick As New CheckBox With {.IsChecked = moTicked.Contains(oFolder), .VerticalAlignment = VerticalAlignment.Center}
            AddHandler oTick.Checked, Sub() moTicked.Add(oFolder)
            AddHandler oTick.Unchecked, Sub() moTicked.Remove(oFolder)
            oHeader.Children.Add(oTick)
        End If
        Dim oIcon As ImageSource = FolderIcon(oFolder.iconid)
        If oIcon IsNot Nothing Then oHeader.Children.Add(New Image With {.Source = oIcon, .Width = 16, .Height = 16, .Margin = New Thickness(2, 0, 2, 0)})
        oHeader.Children.Add(New TextBlock With {.Text = oFolder.foldername, .VerticalAlignment = VerticalAlignment.Center})
        oNode.Header = oHeader
    End Sub

    Private Function FolderIcon(ByVal nID As Integer) As ImageSource
        If nID = 0 Then Return Nothing
        If Not moIcons.ContainsKey(nID) Then
            Dim oBytes() As Byte = Nothing
            RaiseEvent GetFolderIcon(nID, oBytes)
            Try
                moIcons(nID) = If(oBytes Is Nothing, Nothing, ImageFromBytes(oBytes, 0))
            Catch
                moIcons(nID) = Nothing
            End Try
        End If
        Return moIcons(nID)
    End Function

    Private Shared Function ImageFromBytes(ByVal oBytes() As Byte, ByVal nWidth As Integer) As BitmapImage
        Dim oImage As New BitmapImage
        Using oStream As New MemoryStream(oBytes)
            oImage.BeginInit()
            oImage.CacheOption = BitmapCacheOption.OnLoad
            If nWidth > 0 Then oImage.DecodePixelWidth = nWidth
            oImage.StreamSource = oStream
            oImage.EndInit()
        End Using
        oImage.Freeze()
        Return oImage
    End Function

    Private Iterator Function AllNodes(ByVal oItems As ItemCollection) As IEnumerable(Of TreeViewItem)
        For Each oNode As TreeViewItem In oItems
            Yield oNode
            For Each oChild As TreeViewItem In AllNodes(oNode.Items)
                Yield oChild
            Next
        Next
    End Function

    ''' <summary>The tree node that holds the element.</summary>
    Private Shared Function NodeOf(ByVal oElement As DependencyObject) As TreeViewItem
        Do While oElement IsNot Nothing AndAlso Not TypeOf oElement Is TreeViewItem
            oElement = If(TypeOf oElement Is Visual, VisualTreeHelper.GetParent(oElement), LogicalTreeHelper.GetParent(oElement))
        Loop
        Return CType(oElement, TreeViewItem)
    End Function

    ''' <summary>Selects the folder (0: the "All" node), which raises SelectedFolderChanged.</summary>
    Public Sub SelectFolderId(ByVal nID As Integer)
        Dim oNode As TreeViewItem = AllNodes(tvFolders.Items).FirstOrDefault(Function(n) If(n.Tag Is Nothing, 0, CType(n.Tag, DocFolderItem).id) = nID)
        If oNode IsNot Nothing Then oNode.IsSelected = True
    End Sub

    Private Sub tvFolders_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvFolders.SelectedItemChanged
        Dim oNode As TreeViewItem = TryCast(e.NewValue, TreeViewItem)
        If oNode Is Nothing Then Exit Sub
        Dim oFolder As DocFolderItem = TryCast(oNode.Tag, DocFolderItem)
        If oFolder Is Nothing Then
            RaiseEvent SelectedFolderChanged(0, "All", String.Empty)
        Else
            RaiseEvent SelectedFolderChanged(oFolder.id, oFolder.foldername, oFolder.FolderPath)
        End If
    End Sub

    ''' <summary>Hands the tree's XML to the host to save, when it has edits.</summary>
    Public Sub SaveChanges()
        If Not mbDirty Then Exit Sub
        Dim oDS As DataSet = Nothing
        RaiseEvent SaveDocFolderTree(DocFolderItem.ToXml(moFolders, MaintenanceMode, KeyValue, FolderID), oDS)
        If oDS IsNot Nothing Then oDS.Dispose()
        SetDirty(False)
    End Sub

#Region "Folder menu"

    Private Sub AddMenuItem(ByVal sCaption As String, ByVal oAction As Action)
        Dim oItem As New MenuItem With {.Header = sCaption}
        AddHandler oItem.Click, Sub() oAction()
        tvFolders.ContextMenu.Items.Add(oItem)
    End Sub

    ''' <summary>A right click selects the folder under the mouse, which the menu then acts on.</summary>
    Private Sub tvFolders_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles tvFolders.PreviewMouseRightButtonDown
        Dim oNode As TreeViewItem = NodeOf(TryCast(e.OriginalSource, DependencyObject))
        If oNode IsNot Nothing Then oNode.IsSelected = True
    End Sub

    Private Sub tvFolders_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs) Handles tvFolders.ContextMenuOpening
        tvFolders.ContextMenu.Items.Clear()
        Dim oNode As TreeViewItem = TryCast(tvFolders.SelectedItem, TreeViewItem)
        Dim oFolder As DocFolderItem = SelectedFolder
        If CanEdit AndAlso oFolder IsNot Nothing Then
            AddMenuItem("New Folder", Sub() AddFolder(oNode))
            AddMenuItem("Rename", Sub() StartRename(oNode))
            If oFolder.Parent IsNot Nothing Then AddMenuItem("Delete", Sub() DeleteFolder(oNode))
            AddMenuItem("Change Icon...", Sub() ChangeIcon(oNode))
        End If
        If Not SelectionOnlyMode AndAlso (MaintenanceMode = DocFolderMaintenanceMode.Matter OrElse MaintenanceMode = DocFolderMaintenanceMode.Options) Then
            AddMenuItem("Reset Folders", AddressOf ResetFolders)
        End If
        If Not SelectionOnlyMode AndAlso MaintenanceMode = DocFolderMaintenanceMode.Options Then
            If oFolder IsNot Nothing AndAlso oFolder.id > 0 Then
                AddMenuItem("Paste Documents", Sub() RaiseEvent DocumentsPasted(oFolder.id))
                If FileSharingEnabled Then
                    AddMenuItem(If(oFolder.FolderIsShared = "Yes", "Stop Sharing Folder", "Share Folder"), Sub() RaiseEvent ShareFolderID(oFolder))
                    AddMenuItem("Link Folder", Sub() RaiseEvent LinkFolderID(oFolder))
                    AddMenuItem("Link Folder and Invite", Sub() RaiseEvent LinkInviteFolderID(oFolder))
                    AddMenuItem("View Folder in Browser", Sub() RaiseEvent ViewFolderInBrowser(oFolder))
                    AddMenuItem("Maintain Folder Privileges in Browser", Sub() RaiseEvent MaintainFolderPrivilegesInBrowser(oFolder))
                    AddMenuItem("Request Files", Sub() RaiseEvent RequestFiles(oFolder))
                    AddMenuItem("Notify Users", Sub() RaiseEvent NotifyUsers(oFolder))
                End If
            End If
            If FileSharingEnabled Then AddMenuItem("Synchronise Shared Folders", Sub() RaiseEvent FolderShareSync())
        End If
        If tvFolders.ContextMenu.Items.Count = 0 Then e.Handled = True
    End Sub

    Private Sub ResetFolders()
        Dim bGoAhead As Boolean = True
        RaiseEvent CheckResetRequest(bGoAhead)
        If bGoAhead Then RaiseEvent DoReset()
    End Sub

    Private Sub AddFolder(ByVal oParentNode As TreeViewItem)
        Dim oParent As DocFolderItem = CType(oParentNode.Tag, DocFolderItem)
        Dim oFolder As New DocFolderItem With {.id = NextNewId(), .foldername = "New Folder", .Parent = oParent}
        oParent.Children.Add(oFolder)
        Dim oNode As TreeViewItem = NewNode(oFolder)
        oParentNode.Items.Add(oNode)
        oParentNode.IsExpanded = True
        oNode.IsSelected = True
        SetDirty(True)
        StartRename(oNode)
    End Sub

    Private Sub DeleteFolder(ByVal oNode As TreeViewItem)
        Dim oFolder As DocFolderItem = CType(oNode.Tag, DocFolderItem)
        oFolder.Parent.Children.Remove(oFolder)
        moTicked.Remove(oFolder)
        CType(oNode.Parent, ItemsControl).Items.Remove(oNode)
        SetDirty(True)
    End Sub

    ''' <summary>Edits the name in place; Enter or leaving the box keeps it, Escape drops it.</summary>
    Private Sub StartRename(ByVal oNode As TreeViewItem)
        Dim oFolder As DocFolderItem = CType(oNode.Tag, DocFolderItem)
        Dim oBox As New TextBox With {.Text = oFolder.foldername, .MinWidth = 120, .Height = mnTextBoxHeight}
        Dim bDone As Boolean = False
        Dim oFinish As Action(Of Boolean) =
            Sub(bKeep As Boolean)
                If bDone Then Exit Sub
                bDone = True
                If bKeep AndAlso oBox.Text.Trim.Length > 0 AndAlso oBox.Text.Trim <> oFolder.foldername Then
                    oFolder.foldername = oBox.Text.Trim
                    SetDirty(True)
                End If
                SetHeader(oNode)
            End Sub
        AddHandler oBox.LostFocus, Sub() oFinish(True)
        AddHandler oBox.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                     If e.Key = Key.Enter Then oFinish(True)
                                     If e.Key = Key.Escape Then oFinish(False)
                                 End Sub
        oNode.Header = oBox
        oBox.Dispatcher.BeginInvoke(Sub()
                                        oBox.Focus()
                                        oBox.SelectAll()
                                    End Sub, Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>An image file, made 16 pixels wide, is stored by the host and becomes the folder's icon.</summary>
    Private Sub ChangeIcon(ByVal oNode As TreeViewItem)
        Dim oDialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Images|*.png;*.bmp;*.jpg;*.jpeg;*.gif;*.ico"}
        If oDialog.ShowDialog(Window.GetWindow(Me)) <> True Then Exit Sub
        Dim oEncoder As New PngBitmapEncoder
        oEncoder.Frames.Add(BitmapFrame.Create(ImageFromBytes(File.ReadAllBytes(oDialog.FileName), 16)))
        Dim oBytes() As Byte
        Using oStream As New MemoryStream
            oEncoder.Save(oStream)
            oBytes = oStream.ToArray
        End Using
        Dim nNewId As Integer = 0
        RaiseEvent StoreFolderIcon(oBytes, nNewId)
        If nNewId = 0 Then Exit Sub
        moIcons(nNewId) = ImageFromBytes(oBytes, 0)
        CType(oNode.Tag, DocFolderItem).iconid = nNewId
        SetHeader(oNode)
        SetDirty(True)
    End Sub

#End Region

#Region "Dropped documents"

    ''' <summary>The saved folder under the mouse, when the dragged data are the host's documents.</summary>
    Private Function DropTarget(ByVal e As DragEventArgs, ByRef oDocs As Object) As DocFolderItem
        Dim oType As Type = Nothing
        RaiseEvent GetDocsType(oType)
        If oType Is Nothing OrElse Not e.Data.GetDataPresent(oType) Then Return Nothing
        Dim oNode As TreeViewItem = NodeOf(TryCast(e.OriginalSource, DependencyObject))
        If oNode Is Nothing Then Return Nothing
        Dim oFolder As DocFolderItem = TryCast(oNode.Tag, DocFolderItem)
        If oFolder Is Nothing OrElse oFolder.id <= 0 Then Return Nothing
        oDocs = e.Data.GetData(oType)
        Return oFolder
    End Function

    Private Sub DocFolderControl_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragOver
        e.Effects = If(DropTarget(e, Nothing) Is Nothing, DragDropEffects.None, DragDropEffects.Copy)
        e.Handled = True
    End Sub

    ''' <summary>Copies the dropped documents into the folder: &lt;copydocstofolders&gt;&lt;copy trackreference="..." tofolder="..."/&gt;...</summary>
    Private Sub DocFolderControl_Drop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.Drop
        Dim oDocs As Object = Nothing
        Dim oFolder As DocFolderItem = DropTarget(e, oDocs)
        If oFolder Is Nothing Then Exit Sub
        Dim nItems As Integer = 0
        RaiseEvent GetDraggedDocumentListCount(oDocs, nItems)
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement("copydocstofolders")
        oDoc.AppendChild(oRoot)
        For nItem As Integer = 0 To nItems - 1
            Dim nTrackReference As Integer = 0
            RaiseEvent GetTrackReference(oDocs, nItem, nTrackReference)
            If nTrackReference <> 0 Then
                Dim oCopy As XmlElement = oDoc.CreateElement("copy")
                oCopy.SetAttribute("trackreference", nTrackReference.ToString)
                oCopy.SetAttribute("tofolder", oFolder.id.ToString)
                oRoot.AppendChild(oCopy)
            End If
        Next
        If oRoot.HasChildNodes Then RaiseEvent CopyDocsToFolder(oDoc.OuterXml)
        e.Handled = True
    End Sub

#End Region

End Class
