Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid

''' <summary>
''' What the document page's code calls and its view raises but no file held: the preview's dock
''' and refresh, the folder tree's toggle, pin and host events, the refresh fetch's end, the column
''' headers, the compare verbs, the filters the column headers ask for and the export menu.
''' </summary>
Partial Public Class CaseDocumentsPage

#Region "Preview"

    ''' <summary>
    ''' Previews the selected document in the docked panel, or in the undocked dialog when it is open.
    ''' </summary>
    Private Sub DoPreview()
        If mbLoading OrElse mbPreviewHidden Then Exit Sub
        If moPreviewDialog IsNot Nothing Then
            moPreviewDialog.Clear()
        ElseIf pvPreview IsNot Nothing Then
            pvPreview.Clear()
        End If
        If grdDocuments58.SelectedItems Is Nothing OrElse grdDocuments58.SelectedItems.Count <> 1 Then Exit Sub
        Dim oDoc As DocumentListItem = TryCast(grdDocuments58.SelectedItem, DocumentListItem)
        If oDoc Is Nothing Then Exit Sub
        mnLastTrackReferenceSelected = oDoc.TrackReference
        If oDoc.TrackReference <> 0 Then DocumentListItem.LogAccess(oDoc.TrackReference, "Preview")
        If moPreviewDialog IsNot Nothing Then
            moPreviewDialog.PreviewTempSubfolder = "KHCaseDocsPage"
            moPreviewDialog.PreviewFile(oDoc.DocumentName, oDoc.FilePath, oDoc.RowFileType, oDoc.RowIMDocID, oDoc.TrackReference)
        Else
            pvPreview.PreviewTempSubfolder = "KHCaseDocsPage"
            pvPreview.PreviewFile(oDoc.DocumentName, oDoc.FilePath, oDoc.RowFileType, oDoc.RowIMDocID, oDoc.TrackReference)
        End If
    End Sub

    Private Sub grdDocuments58_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs)
        DoPreview()
    End Sub

    ''' <summary>
    ''' Undocks the preview into its own dialog, or docks it again by closing the dialog (its Closed
    ''' handler restores the column).
    ''' </summary>
    Private Sub DockToggle()
        If moPreviewDialog Is Nothing Then
            pvPreview.Clear()
            gPageColumnPreview.MinWidth = 0
            gPageColumnPreview.Width = New GridLength(0)
            gSplitterPreview.Visibility = Visibility.Hidden
            RegCode.GetAppRegistryKey().SetValue("CaseDocumentsPagePreviewDocked", "False")
            If mbPreviewHidden = False Then
                moPreviewDialog = New PreviewDialog
                moPreviewDialog.Owner = Window.GetWindow(Me)
                moPreviewDialog.Show()
            End If
            DoPreview()
        Else
            RegCode.GetAppRegistryKey().SetValue("CaseDocumentsPagePreviewDocked", "True")
            moPreviewDialog.Close()
        End If
    End Sub

#End Region

#Region "Folders"

    ''' <summary>
    ''' Pinned, the tree stands open beside the list; unpinned, only the Folders tab shows until it is
    ''' clicked.
    ''' </summary>
    Private Sub SetDocFolderToggle()
        If mbDocFoldersPinned Then
            gDocFoldersToggle.Visibility = Visibility.Collapsed
            gDocFolderTree.Visibility = Visibility.Visible
            tbDocFoldersToggleAngle.Angle = 90
        Else
            gDocFoldersToggle.Visibility = Visibility.Visible
            gDocFolderTree.Visibility = Visibility.Collapsed
            tbDocFoldersToggleAngle.Angle = 90
        End If
    End Sub

    Private Sub LoadDocFolderTree()
        RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
        dfControl.SelectionOnlyMode = False
        dfControl.MultiSelectMode = False
        dfControl.IncludeAllNode = True
        dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
        dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.None
        dfControl.FolderID = 0
        dfControl.KeyValue = Globals.oMainWindow.moCurrentMatter.MatterCode
        dfControl.FileSharingEnabled = FileSharingGlobals.FileSharingEnabled
        dfControl.ReloadTreeview()
        dfControl.SelectFolderId(mnCurrentDocFolder)
        AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
    End Sub

    Private Sub gDocFoldersToggle_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        gDocFoldersToggle.Visibility = Visibility.Collapsed
        gDocFolderTree.Visibility = Visibility.Visible
        LoadDocFolderTree()
    End Sub

    Private Sub gDocFolderTree_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        If mbDocFoldersPinned = False Then SetDocFolderToggle()
    End Sub

    Private Sub gDocFolderTreePin_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        mbDocFoldersPinned = Not mbDocFoldersPinned
        iDocFolderTreeUnPin.Visibility = If(mbDocFoldersPinned, Visibility.Visible, Visibility.Collapsed)
        iDocFolderTreePinSet.Visibility = If(mbDocFoldersPinned, Visibility.Collapsed, Visibility.Visible)
        RegCode.GetAppRegistryKey().SetValue("CaseDocumentsPageDocFoldersPinned", mbDocFoldersPinned.ToString)
        SetDocFolderToggle()
    End Sub

    Private Sub btnDocFolderMaintenance_Click(sender As Object, e As RoutedEventArgs)
        oDFM = New DocFolderMaintenanceWindow(KHDocFolderTree.DocFolderMaintenanceMode.MATTER, Globals.oMainWindow.moCurrentMatter.MatterCode)
        oDFM.Owner = Window.GetWindow(Me)
        oDFM.ShowDialog()
        oDFM = Nothing
    End Sub

    ''' <summary>
    ''' A folder chosen in the tree lists its documents (folder 0 is All).
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(ByVal FolderID As Integer, ByVal FolderName As String, ByVal FolderPath As String)
        mnCurrentDocFolder = FolderID
        tbCurrentFolder.Text = If(FolderID = 0, "All", If(String.IsNullOrEmpty(FolderPath), FolderName, FolderPath))
        If NeedToRefresh(Globals.oMainWindow.moCurrentMatter.MatterCode, FolderID.ToString) Then InitialPageLoad()
        If mbDocFoldersPinned = False Then SetDocFolderToggle()
    End Sub

    ''' <summary>
    ''' The documents pasted into a folder show when that folder is listed again.
    ''' </summary>
    Private Sub UpdateDocFolderCount(ByVal nID As Integer)
        If mnCurrentDocFolder = nID Then RefreshDocumentList()
    End Sub

    Private Sub dfControl_GetTreeView(ByVal MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterDocFolderTree", sKey)
    End Sub

    Private Sub dfControl_GetFolderIcon(ByVal nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        Globals.GetFolderIcon(nID, oImg)
    End Sub

    Private Sub dfControl_CopyDocsToFolder(ByVal sXML As String) Handles dfControl.CopyDocsToFolder
        DBCode.ExecuteNonQueryStayConnected("CopyDocsToDocFolder", sXML)
        RefreshDocumentList()
    End Sub

    Private Sub dfControl_GetDocsType(ByRef oType As System.Type) Handles dfControl.GetDocsType
        oType = GetType(List(Of DocumentListItem))
    End Sub

    Private Sub dfControl_GetDraggedDocumentListCount(ByVal oDocs As Object, ByRef nItems As Integer) Handles dfControl.GetDraggedDocumentListCount
        Dim oDocList As List(Of DocumentListItem) = TryCast(oDocs, List(Of DocumentListItem))
        If oDocList IsNot Nothing Then nItems = oDocList.Count
    End Sub

    Private Sub dfControl_GetTrackReference(ByVal oDocs As Object, ByVal nItem As Integer, ByRef nTrackReference As Integer) Handles dfControl.GetTrackReference
        Dim oDocList As List(Of DocumentListItem) = TryCast(oDocs, List(Of DocumentListItem))
        If oDocList IsNot Nothing AndAlso oDocList.Count > nItem Then nTrackReference = oDocList(nItem).TrackReference
    End Sub

#End Region

#Region "List"

    ''' <summary>
    ''' The refresh fetch shows its list like the first load does, keeping the selection.
    ''' </summary>
    Private Sub moTDCPRefresh_Finished()
        If Threaders.moTDCPRefresh Is Nothing Then Exit Sub
        mbLoading = True
        grdDocuments58.ItemsSource = Threaders.moTDCPRefresh.oList
        gWait.Visibility = Visibility.Collapsed
        If Me.Resources.Contains("cdPageIssues") Then
            Dim oPageIssues As CaseDocumentsPageIssues = TryCast(Me.Resources("cdPageIssues"), CaseDocumentsPageIssues)
            If oPageIssues IsNot Nothing Then oPageIssues.Issues = Threaders.moTDCPRefresh.oIssues
        End If
        If Threaders.moTDCPRefresh.SelectedItem IsNot Nothing Then
            grdDocuments58.SelectedItem = Threaders.moTDCPRefresh.SelectedItem
            grdDocuments58.CurrentItem = grdDocuments58.SelectedItem
        End If
        mdLastTimeRefreshed = DateTime.Now
        mbLoading = False
        DoPreview()
        Try
            RemoveHandler Threaders.moTDCPRefresh.Finished, AddressOf moTDCPRefresh_Finished
            Threaders.moTDCPRefresh.Dispose()
        Catch
        End Try
        Threaders.moTDCPRefresh = Nothing
    End Sub

    ''' <summary>
    ''' The list ends in a Nothing placeholder while more documents exist: scrolling to its end
    ''' fetches the full list.
    ''' </summary>
    Private Sub gDocuments_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        Dim oDocs As List(Of DocumentListItem) = TryCast(grdDocuments58.ItemsSource, List(Of DocumentListItem))
        If oDocs IsNot Nothing AndAlso e.VerticalChange > 0 AndAlso e.VerticalOffset + e.ViewportHeight > e.ExtentHeight - 1 AndAlso
           oDocs.Count > 0 AndAlso oDocs(oDocs.Count - 1) Is Nothing Then
            mbFullFetch = True
            RefreshDocumentList()
        End If
    End Sub

    Private Sub moVCPD_ValueChanged(sender As Object, e As EventArgs)
        StartSetColumnChooserHeaders()
    End Sub

    ''' <summary>
    ''' A burst of column changes gives one header update, 100 ms after the last.
    ''' </summary>
    Private Sub StartSetColumnChooserHeaders() Handles moDBSortingAndFilteringHandler.StartSetColumnChooserHeaders
        If dtSetColumnChooserHeaders IsNot Nothing Then
            dtSetColumnChooserHeaders.Stop()
            dtSetColumnChooserHeaders = Nothing
        End If
        dtSetColumnChooserHeaders = New DispatcherTimer()
        dtSetColumnChooserHeaders.Interval = TimeSpan.FromMilliseconds(100)
        dtSetColumnChooserHeaders.Start()
    End Sub

    ''' <summary>
    ''' A visible icon column's filter header shows no text; hidden, it shows its name in the chooser.
    ''' </summary>
    Private Sub dtSetColumnChooserHeaders_Tick(sender As Object, e As EventArgs) Handles dtSetColumnChooserHeaders.Tick
        If dtSetColumnChooserHeaders IsNot Nothing Then
            dtSetColumnChooserHeaders.Stop()
            dtSetColumnChooserHeaders = Nothing
        End If
        SetColumnChooserHeader("khDocumentType", colDocumentType, "Type")
        SetColumnChooserHeader("khAttachments", colDocumentAtt, "Attachments")
    End Sub

    Private Sub SetColumnChooserHeader(ByVal sHeader As String, ByVal oColumn As GridColumn, ByVal sText As String)
        Dim oHeader = moDBSortingAndFilteringHandler.KHColumnHeader(sHeader)
        If oHeader Is Nothing Then Exit Sub
        If oColumn.Visible Then
            oHeader.Header = String.Empty
            oHeader.Margin = New Thickness(-4, 0, 0, 0)
        Else
            oHeader.Header = sText
            oHeader.Margin = New Thickness(0)
        End If
    End Sub

    ''' <summary>
    ''' A column header with no picker of its own (PromptType Other) asks the page for its filter:
    ''' the page's picker for that column, then the list again.
    ''' </summary>
    Private Sub moDBSortingAndFilteringHandler_PromptFilter(ByVal oMe As FilterColumnHeaderControl) Handles moDBSortingAndFilteringHandler.PromptFilter
        Dim sMatter As String = Globals.oMainWindow.moCurrentMatter.MatterCode
        Dim oDialog As Object
        Select Case oMe.HeaderName
            Case "khDocClass"
                oDialog = New DocClassFilterDialog("Diary", sMatter, oMe.Filter)
            Case "khPrecedent"
                oDialog = New PrecedentFilterDialog("Diary", sMatter, oMe.Filter)
            Case "khSource"
                oDialog = New SourceFilterDialog("Diary", sMatter, oMe.Filter)
            Case Else
                Exit Sub
        End Select
        oDialog.Owner = Window.GetWindow(Me)
        oDialog.ShowDialog()
        If Not oDialog.Cancelled Then
            oMe.Filter = If(String.IsNullOrEmpty(oDialog.Filter), String.Empty, oDialog.Filter)
            RefreshDocumentList()
        End If
    End Sub

#End Region

#Region "Compare"

    Private Function ToDocItem(ByVal oItem As DocumentListItem) As NSDocItem
        Dim oDoc As New NSDocItem
        oDoc.IMDocID = oItem.RowIMDocID
        oDoc.FilePath = oItem.FilePath
        oDoc.Type = oItem.RowFileType
        oDoc.DocumentName = oItem.DocumentName
        oDoc.TrackReference = oItem.TrackReference
        oDoc.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        Return oDoc
    End Function

    ''' <summary>
    ''' The two selected documents, the first selected as the original.
    ''' </summary>
    Private Function SelectedPair(ByRef oDoc1 As NSDocItem, ByRef oDoc2 As NSDocItem) As Boolean
        If grdDocuments58.SelectedItems Is Nothing OrElse grdDocuments58.SelectedItems.Count <> 2 Then Return False
        Dim aDocs As New List(Of NSDocItem)
        For Each oItem As DocumentListItem In grdDocuments58.SelectedItems
            aDocs.Add(ToDocItem(oItem))
        Next
        oDoc1 = aDocs(0)
        oDoc2 = aDocs(1)
        If String.IsNullOrEmpty(msTempFolder) Then msTempFolder = Globals.CreateATempFolder(True)
        Return True
    End Function

    Public Sub CompareWithWord()
        Dim oDoc1 As NSDocItem = Nothing, oDoc2 As NSDocItem = Nothing
        If SelectedPair(oDoc1, oDoc2) Then DocumentProcessor.CompareWithWord(oDoc1, oDoc2, msTempFolder, Window.GetWindow(Me))
    End Sub

    Public Sub CompareWithWorkshare()
        Dim oDoc1 As NSDocItem = Nothing, oDoc2 As NSDocItem = Nothing
        If SelectedPair(oDoc1, oDoc2) Then DocumentProcessor.CompareWithWorkshare(oDoc1, oDoc2, msTempFolder, Window.GetWindow(Me))
    End Sub

    Public Sub CompareWithLitera()
        Dim oDoc1 As NSDocItem = Nothing, oDoc2 As NSDocItem = Nothing
        If SelectedPair(oDoc1, oDoc2) Then DocumentProcessor.CompareWithLitera(oDoc1, oDoc2, msTempFolder, Window.GetWindow(Me))
    End Sub

#End Region

#Region "Export to"

    Private Function SelectedDocuments() As List(Of DocumentListItem)
        Dim oDocs As New List(Of DocumentListItem)
        If grdDocuments58.SelectedItems IsNot Nothing Then
            For Each oItem As DocumentListItem In grdDocuments58.SelectedItems
                If oItem IsNot Nothing Then oDocs.Add(oItem)
            Next
        End If
        Return oDocs
    End Function

    ''' <summary>
    ''' The selected documents' files (a stored copy is fetched first); those that cannot be had are
    ''' named in sMissing.
    ''' </summary>
    Private Function SelectedFiles(ByRef sMissing As String) As List(Of String)
        CheckDocumentProcessor()
        Dim oFiles As New List(Of String)
        sMissing = String.Empty
        For Each oItem As DocumentListItem In SelectedDocuments()
            Dim sError As String = String.Empty
            Dim sFile As String = moDocumentProcessor.GetDocument(ToDocItem(oItem), True, sError)
            If Not String.IsNullOrEmpty(sFile) AndAlso File.Exists(sFile) Then
                oFiles.Add(sFile)
            Else
                sMissing &= "'" & Path.GetFileName(oItem.FilePath) & "' File Not Found" & vbCrLf
            End If
        Next
        Return oFiles
    End Function

    Private Sub ShowExportMessage(ByVal sMessage As String, ByVal nIcon As MessageDialog.IconType)
        Dim oButtons As New List(Of String)
        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        Globals.ShowMessage(Window.GetWindow(Me), sMessage, Globals.CaseLabel & " Document", nIcon, oButtons, Nothing, 1)
    End Sub

    Private Function ChooseFolder() As String
        Using oChooser As New System.Windows.Forms.FolderBrowserDialog()
            If oChooser.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return String.Empty
            Return oChooser.SelectedPath
        End Using
    End Function

    ''' <summary>
    ''' Copies the files into sFolder; True when every selected document was copied.
    ''' </summary>
    Private Function CopySelectedTo(ByVal sFolder As String, ByVal bTrackSync As Boolean) As Boolean
        Dim sMissing As String = String.Empty
        For Each oItem As DocumentListItem In SelectedDocuments()
            If KHNetworkSecurity.NetworkSecurity.FileExists(oItem.FilePath) Then
                Try
                    KHNetworkSecurity.NetworkSecurity.FileCopy(oItem.FilePath, Path.Combine(sFolder, Path.GetFileName(oItem.FilePath)), True)
                    If bTrackSync Then DocumentSynAdd(oItem, sFolder)
                Catch ex As Exception
                    sMissing &= "You don't have permission to write the file '" & Path.GetFileName(oItem.FilePath) & "' on the path '" & sFolder & "'" & vbCrLf
                End Try
            Else
                sMissing &= "'" & Path.GetFileName(oItem.FilePath) & "' File Not Found" & vbCrLf
            End If
        Next
        If sMissing <> String.Empty Then
            ShowExportMessage(sMissing, MessageDialog.IconType.Warning)
            Return False
        End If
        Return True
    End Function

    Private Sub cmWindowsFolder_Click(sender As Object, e As RoutedEventArgs) Handles cmWindowsFolder.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        Dim sFolder As String = ChooseFolder()
        If sFolder = String.Empty Then Exit Sub
        If CopySelectedTo(sFolder, False) Then ShowExportMessage("Selected file(s) from the " & Globals.CaseLabel & " '" & Globals.oMainWindow.moCurrentMatter.MatterCode & "' copied to '" & sFolder & "'", MessageDialog.IconType.Information)
    End Sub

    ''' <summary>
    ''' The briefcase copy is recorded (DocumentSynAdd) so that its changes can be synchronised back.
    ''' </summary>
    Private Sub cmMyBriefCase_Click(sender As Object, e As RoutedEventArgs) Handles cmMyBriefCase.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        Dim sFolder As String = ChooseFolder()
        If sFolder = String.Empty Then Exit Sub
        If CopySelectedTo(sFolder, True) Then ShowExportMessage("Selected file(s) from the " & Globals.CaseLabel & " '" & Globals.oMainWindow.moCurrentMatter.MatterCode & "' copied to the briefcase '" & sFolder & "'", MessageDialog.IconType.Information)
    End Sub

    ''' <summary>
    ''' Zips the selected documents into sZipFile; False when none could be had.
    ''' </summary>
    Private Function ZipSelected(ByVal sZipFile As String) As Boolean
        Dim sMissing As String = String.Empty
        Dim oFiles As List(Of String) = SelectedFiles(sMissing)
        If sMissing <> String.Empty Then ShowExportMessage(sMissing, MessageDialog.IconType.Warning)
        If oFiles.Count = 0 Then Return False
        Using oZip As New Ionic.Zip.ZipFile()
            For Each sFile As String In oFiles
                If Not oZip.ContainsEntry(Path.GetFileName(sFile)) Then oZip.AddFile(sFile, String.Empty)
            Next
            oZip.Save(sZipFile)
        End Using
        Return True
    End Function

    Private Sub cmZipFileMnu_Click(sender As Object, e As RoutedEventArgs) Handles cmZipFileMnu.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        Dim oSave As New Microsoft.Win32.SaveFileDialog
        oSave.Filter = "Zip files (*.zip)|*.zip"
        oSave.FileName = Globals.oMainWindow.moCurrentMatter.MatterCode.Replace("/", "-").Replace("\", "-") & ".zip"
        If oSave.ShowDialog(Window.GetWindow(Me)) <> True Then Exit Sub
        If ZipSelected(oSave.FileName) Then ShowExportMessage("Selected file(s) zipped to '" & oSave.FileName & "'", MessageDialog.IconType.Information)
    End Sub

    ''' <summary>
    ''' The selected documents zipped into the temp folder and attached to a new e-mail.
    ''' </summary>
    Private Sub cmMailZip_Click(sender As Object, e As RoutedEventArgs) Handles cmMailZip.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        If String.IsNullOrEmpty(msTempFolder) Then msTempFolder = Globals.CreateATempFolder(True)
        Dim sZip As String = Path.Combine(msTempFolder, Globals.oMainWindow.moCurrentMatter.MatterCode.Replace("/", "-").Replace("\", "-") & ".zip")
        If Not ZipSelected(sZip) Then Exit Sub
        Dim oDoc As New NSDocItem
        oDoc.FilePath = sZip
        oDoc.Type = "ZIP"
        oDoc.DocumentName = Path.GetFileName(sZip)
        oDoc.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        CheckDocumentProcessor()
        moDocumentProcessor.Documents = New List(Of NSDocItem) From {oDoc}
        moDocumentProcessor.MatterCode = oDoc.MatterCode
        moDocumentProcessor.DocumentEmail()
    End Sub

    ''' <summary>
    ''' Each selected document converted to PDF into a chosen folder.
    ''' </summary>
    Private Sub cmPDFExport_Click(sender As Object, e As RoutedEventArgs) Handles cmPDFExport.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        Dim sFolder As String = ChooseFolder()
        If sFolder = String.Empty Then Exit Sub
        Dim sMissing As String = String.Empty
        Dim sFailed As String = String.Empty
        For Each sFile As String In SelectedFiles(sMissing)
            Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(sFile, sFolder)
            If oResult.Response <> LanneVan.Pose.ConverterResponse.ok Then sFailed &= "'" & Path.GetFileName(sFile) & "' could not be converted to PDF" & vbCrLf
        Next
        If sMissing & sFailed <> String.Empty Then
            ShowExportMessage(sMissing & sFailed, MessageDialog.IconType.Warning)
        Else
            ShowExportMessage("Selected file(s) exported as PDF to '" & sFolder & "'", MessageDialog.IconType.Information)
        End If
    End Sub

#End Region

#Region "IDisposable"

    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Exit Sub
        KillMyTimers(True)
        If moDocumentProcessor IsNot Nothing Then moDocumentProcessor.Dispose()
        moDocumentProcessor = Nothing
        If moPreviewDialog IsNot Nothing Then
            moPreviewDialog.Close()
            moPreviewDialog = Nothing
        End If
        If VisibilityChangedDescriptor IsNot Nothing Then VisibilityChangedDescriptor.RemoveValueChanged(grdDocuments58TableView, AddressOf moVCPD_ValueChanged)
        Try
            If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
                RemoveHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
            End If
        Catch
        End Try
        disposedValue = True
    End Sub

#End Region

#Region "Print"

    ''' <summary>
    ''' The selected documents sent to the printer (the ribbon's Print while this page shows, and the
    ''' grid's Print menu item).
    ''' </summary>
    Public Sub printDocument() Handles cmPrint.Click
        Dim oDocs As New List(Of NSDocItem)
        For Each oItem As DocumentListItem In SelectedDocuments()
            oDocs.Add(ToDocItem(oItem))
        Next
        If oDocs.Count = 0 Then Exit Sub
        CheckDocumentProcessor()
        moDocumentProcessor.Documents = oDocs
        moDocumentProcessor.DocumentPrint()
    End Sub

#End Region

End Class
