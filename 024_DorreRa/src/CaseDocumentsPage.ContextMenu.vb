' Context-menu and grid handlers for the case documents page that act on the rows selected in
' grdDocuments58, reading each DocumentListItem or cell value through row handles and passing the
' documents to dialogs, the document processor, stored procedures or file copies, with several
' handlers refreshing the list afterwards. DocumentSynAdd keeps a table of moved documents per
' handler in an XML file in the temp folder, building on the schema held in the DocumentSynTable
' member. Two one-shot timers carry deferred work: dtSelectDocument consumes the Preselect fields
' once, and dtGoToCase switches to the case diary page for the selected document's action.
' Advanced search results arrive as an XML document, are stamped onto the list items, and the grid
' is then rebound. The date column headers cycle their sort order, and the Excel import reads
' every sheet through OLE DB before handing the first one to the import window.
Option Strict Off
Imports System.ComponentModel
Imports System.Xml
Imports Microsoft.Win32
Imports DevExpress.Xpf.Grid

Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Partial Public Class CaseDocumentsPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable


    'DocumentSync

    Private Sub DocumentSynAdd(ByVal oItem As DocumentListItem, briefpath As String)
        ' Clone copies only the columns of the member table, so Me.DocumentSynTable must already
        ' carry its schema. The new row holds, in column order, the handler, track reference, file
        ' name, brief path, old path, brief path plus file name, the current time and the version.
        Dim DocumentSynTable As New DataTable
        DocumentSynTable = Me.DocumentSynTable.Clone()
        DocumentSynTable.Rows.Add(CurrentUser.msCurrentHandler, oItem.TrackReference, System.IO.Path.GetFileName(oItem.FilePath), briefpath, oItem.FilePath, briefpath & "\" & System.IO.Path.GetFileName(oItem.FilePath), DateTime.Now, oItem.CurrentVersion)

        ' One sync file serves every handler, each with its own table named after the handler;
        ' when the file is missing, an empty DataSet is used.
        Dim SynfileName = IO.Path.Combine(Globals.EvlavelTempFolderPath, "DocumentSyn.xml")
        DocumentSync = New DataSet
        If KHNetworkSecurity.NetworkSecurity.FileExists(SynfileName) Then
            DocumentSync.ReadXml(SynfileName)
        End If

        Dim nFlag As Integer = 0
        If DocumentSync.Tables.Count <> 0 Then
            For Each objectTable As Object In DocumentSync.Tables
                If CType(objectTable, DataTable).TableName = "Document Sync - " + CurrentUser.msCurrentHandler Then
                    ' A row matches on track reference, brief path and old file path. Single
                    ' quotes are doubled for the filter expression, so a path like O'Brien\a.doc
                    ' is compared as O''Brien\a.doc, while TrackReference is written unquoted as a
                    ' number.
                    Dim dResults = objectTable.Select("TrackReference = " + oItem.TrackReference.ToString() + " AND BriefPath = '" + Replace(briefpath, "'", "''") + "' AND OldFilePath = '" + Replace(oItem.FilePath, "'", "''") + "'")
                    ' An existing record is updated in place rather than duplicated: only its
                    ' Version and ModifyDate change, and nFlag keeps the new row from being merged
                    ' below.
                    If Not dResults.length = 0 Then
                        nFlag = 1
                        dResults(0)("Version") = oItem.CurrentVersion
                        dResults(0)("ModifyDate") = DateTime.Now
                    End If
                    DocumentSync.AcceptChanges()
                    dResults = Nothing
                End If
            Next
        End If
        ' With no match, or no table yet for this handler, the clone is renamed to the handler's
        ' table name and merged, so its row joins that table or creates it.
        If nFlag = 0 Then
            Me.DocumentSynTable = DocumentSynTable
            Me.DocumentSynTable.TableName = "Document Sync - " + CurrentUser.msCurrentHandler
            DocumentSync.Merge(Me.DocumentSynTable)
        End If
        ' Writing with the schema lets the next ReadXml restore the column types as well as the
        ' rows.
        DocumentSync.WriteXml(SynfileName, XmlWriteMode.WriteSchema)
        ' The member now refers to the clone; clearing it and blanking its name leaves an empty
        ' schema for the next call, while the written file keeps the row.
        Me.DocumentSynTable.Clear()
        Me.DocumentSynTable.TableName = ""
        DocumentSync = Nothing
    End Sub

    ''' <summary>
    ''' Copies the selected documents' files into a folder that starts at the location read from
    ''' Dropbox's host.db under ApplicationData, and which the user can change in a folder dialog.
    ''' </summary>
    Private Sub cmMyDropbox_Click(sender As Object, e As RoutedEventArgs) Handles cmMyDropbox.Click
        Try
            If grdDocuments58.VisibleRowCount = 0 Then Exit Sub
            If grdDocuments58.SelectedItem Is Nothing Then Exit Sub
            Dim messages As System.Text.StringBuilder = New System.Text.StringBuilder()
            Dim dropboxPath As Byte()
            ' The file's text is Base64-decoded and read as ASCII; any failure here, such as a
            ' missing file, falls through to the outer Catch and is only logged.
            dropboxPath = Convert.FromBase64String(KHNetworkSecurity.NetworkSecurity.FileReadAllText(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Dropbox\\host.db")))
            Dim DropboxfolderLocn As String
            Dim sdropboxPath As String = System.Text.Encoding.ASCII.GetString(dropboxPath)
            ' The folder is taken from one character before the last colon to the end, which keeps
            ' a drive letter. For the text abcD:\Box, the last colon is at 4, so the copy starts
            ' at 3 and takes 9 - 3 = 6 characters, giving D:\Box.
            Dim nPathLength = sdropboxPath.LastIndexOf(":") - 1
            Dim ncopy = sdropboxPath.Length - nPathLength
            DropboxfolderLocn = sdropboxPath.Substring(nPathLength, ncopy)
            If DropboxfolderLocn = "" Then
                Exit Sub
            End If
            Dim fileChooser As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
            fileChooser.SelectedPath = DropboxfolderLocn

            If fileChooser.ShowDialog() Then
                If fileChooser.SelectedPath = "" Then
                    Exit Sub
                End If
                DropboxfolderLocn = fileChooser.SelectedPath
            End If

            ' Each selected row handle is read by cell value. An existing file is copied under its
            ' own name with overwrite on; a missing one is noted in messages and skipped.
            For Each objectItem As Integer In grdDocuments58.GetSelectedRowHandles()
                If KHNetworkSecurity.NetworkSecurity.FileExists(grdDocuments58.GetCellValue(objectItem, "FilePath")) Then
                    Try
                        KHNetworkSecurity.NetworkSecurity.FileCopy(grdDocuments58.GetCellValue(objectItem, "FilePath"), DropboxfolderLocn & "\" & System.IO.Path.GetFileName(grdDocuments58.GetCellValue(objectItem, "FilePath")), True)
                    Catch ex As Exception
                        ' A failed copy gets its own warning for that file and the loop goes on;
                        ' the failure is not added to messages.
                        Dim buttons1 As New List(Of String)
                        buttons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), "You don't have permission to write the file '" & System.IO.Path.GetFileName(grdDocuments58.GetCellValue(objectItem, "FilePath")) & "' on the path '" & DropboxfolderLocn & "'", Globals.CaseLabel & " Document",
                                                                  MessageDialog.IconType.Warning, buttons1, Nothing, 1)
                        Continue For
                    End Try

                Else
                    messages.AppendLine("'" & System.IO.Path.GetFileName(grdDocuments58.GetCellValue(objectItem, "FilePath")) & "' File Not Found")
                End If
            Next

            ' Any missing file ends the click with the list of those files, so the success message
            ' appears only when every selected file existed.
            If Not messages.ToString() = "" Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), messages.ToString(), Globals.CaseLabel & " Document",
                                    MessageDialog.IconType.Warning, buttons, Nothing, 1)
                Exit Sub
            End If

            Dim buttons2 As New List(Of String)
            buttons2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), "Selected file(s) from the " & Globals.CaseLabel & " '" & Globals.oMainWindow.moCurrentMatter.MatterCode & "' successfully moved to dropbox on '" & DropboxfolderLocn.ToString() & "'", Globals.CaseLabel & " Document",
                MessageDialog.IconType.Information, buttons2, Nothing, 1)


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The timer is stopped and released at its first tick, so this handler runs once.
    ''' </summary>
    Private Sub dtSelectDocument_Tick(sender As Object, e As EventArgs) Handles dtSelectDocument.Tick

        Me.dtSelectDocument.Stop()
        Me.dtSelectDocument = Nothing


        ' The preselect values are copied out and reset before ShowDocument runs, so they are
        ' consumed once and the fields are already clear during that call.
        Dim nTrackReference As Integer = PreselectTrackReference
        Dim nActionID As Integer = PreselectAction
        Dim sPreselectImDocID As String = PreselectIMDocID

        PreselectTrackReference = 0
        PreselectAction = 0
        PreselectIMDocID = String.Empty

        Me.ShowDocument(nActionID, nTrackReference, sPreselectImDocID)

    End Sub
    ''' <summary>
    ''' Reports through the ByRef flag whether the advanced search popup is open.
    ''' </summary>
    Private Sub AdvancedSearcher_CanShowWordList(ByRef bCan As Boolean)
        If Me.grdDocuments58_Search.gAdvanced.IsOpen = True Then
            bCan = True
        Else
            bCan = False
        End If
    End Sub
    ''' <summary>
    ''' Takes the advanced search results, marks every listed document as matching or not, then
    ''' rebinds the grid so the marks and the search string apply.
    ''' </summary>
    Public Sub AdvancedSearcher_DoAdvancedSearch(ByVal oXML As XmlDocument, bForDTSearch As Boolean)

        Me.grdDocuments58_Search.gAdvanced.IsOpen = False

        Dim oDocs = Me.grdDocuments58.ItemsSource

        Dim mlist_DocList As List(Of DocumentListItem)
        mlist_DocList = oDocs
        ' With no results outside a dtSearch run, the grid is emptied and the wait overlay hidden;
        ' when bForDTSearch is True, the grid is left as it was.
        If oXML Is Nothing Then
            If bForDTSearch = False Then
                Me.grdDocuments58.ItemsSource = Nothing
                Me.gWait.Visibility = Windows.Visibility.Collapsed
            End If
            Exit Sub
        End If
        ' With no list in the grid (still loading, or emptied by a search with no result) there is
        ' nothing to mark.
        If mlist_DocList Is Nothing Then Exit Sub

        Dim nTR As Integer
        For Each objectItem As DocumentListItem In mlist_DocList
            nTR = objectItem.TrackReference
            ' A document matches when a results Item carries its track reference under UserFields;
            ' for TrackReference 42, the path ends in [UserFields/TrackReference="42"].
            Dim oEL As XmlElement = oXML.SelectSingleNode("dtSearchResults/Item[UserFields/TrackReference=""" & nTR.ToString & """]")
            If oEL Is Nothing = False Then
                ' A match is marked with the ***AdvancedSearch*** marker when there is no search
                ' text or chkOption is checked, and otherwise with the text itself; a non-match
                ' gets an empty string. The view's SearchString below follows the same rule.
                If Me.AdvancedSearcher.txtSearch.Text = "" Then
                    grdDocuments58_Search.txtSearch.Text = ""
                    objectItem.DTSearchMatch = "***AdvancedSearch***"
                Else
                    grdDocuments58_Search.txtSearch.Text = Me.AdvancedSearcher.txtSearch.Text
                    If grdDocuments58_Search.chkOption.IsChecked = True Then
                        objectItem.DTSearchMatch = "***AdvancedSearch***"
                    Else
                        objectItem.DTSearchMatch = Me.AdvancedSearcher.txtSearch.Text
                    End If
                End If
            Else
                objectItem.DTSearchMatch = ""
            End If
        Next

        pvPreview.Clear()

        ' Setting ItemsSource to Nothing first makes the grid take the same list again. mbLoading
        ' stays True from here until the SearchString has been set.
        Me.grdDocuments58.ItemsSource = Nothing
        mbLoading = True
        Me.grdDocuments58.ItemsSource = mlist_DocList
        mdLastTimeRefreshed = DateTime.Now
        Me.gWait.Visibility = Windows.Visibility.Collapsed
        If Me.AdvancedSearcher.txtSearch.Text = "" Then
            Me.grdDocuments58TableView.SearchString = "***AdvancedSearch***"
        Else
            If grdDocuments58_Search.chkOption.IsChecked = True Then
                Me.grdDocuments58TableView.SearchString = "***AdvancedSearch***"
            Else
                Me.grdDocuments58TableView.SearchString = Me.AdvancedSearcher.txtSearch.Text
            End If
        End If
        mbLoading = False

    End Sub

    ''' <summary>
    ''' With the preview set to hide, moving the mouse anywhere off the previewer while the splitter
    ''' shows collapses the preview column and brings back the toggle.
    ''' </summary>
    Private Sub CaseDocumentsPage_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseMove

        If mbPreviewHidden = True AndAlso gPreviewer.IsMouseOver = False AndAlso gSplitterPreview.Visibility = Windows.Visibility.Visible Then
            pvPreview.Clear()
            ' MinWidth is cleared first because a column's width can't drop below its MinWidth.
            gPageColumnPreview.MinWidth = 0
            gPageColumnPreview.Width = New GridLength(0)
            gSplitterPreview.Visibility = Windows.Visibility.Hidden
            gPreviewToggle.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Selects and focuses the first visible non-group row whose TrackReference equals nTrackno. No
    ''' match, no visible rows or no source leave the selection unchanged, and any exception is
    ''' swallowed.
    ''' </summary>
    Public Sub SelectDocumentItem(nTrackno As Integer)
        Try
            If grdDocuments58.ItemsSource Is Nothing Then Exit Sub

            If grdDocuments58.VisibleRowCount = 0 Then Exit Sub
            Dim index As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            ' Each visible index is turned into a row handle for GetCellValue. The matched handle
            ' is then selected and focused.
            For index = 0 To (grdDocuments58.VisibleRowCount - 1)

                nHandle = grdDocuments58.GetRowHandleByVisibleIndex(index)
                ' GetCellValue returns Object, so the comparison with nTrackno is late-bound under
                ' Option Strict Off.
                If Not grdDocuments58.IsGroupRowHandle(nHandle) AndAlso grdDocuments58.GetCellValue(nHandle, "TrackReference") = nTrackno Then
                    bFound = True
                    Exit For
                End If

            Next
            If bFound = False Then
                Exit Sub
            Else

                ' Selected items are removed one at a time until none remain, so only the found
                ' row ends up selected.
                Do Until grdDocuments58.SelectedItems.Count <= 0

                    grdDocuments58.SelectedItems.Remove(grdDocuments58.SelectedItems(0))

                Loop
                grdDocuments58.SelectItem(nHandle)

                grdDocuments58.View.Focus()
                grdDocuments58.View.FocusedRowHandle = nHandle
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Works like SelectDocumentItem, but matches the first visible document with the given
    ''' ActionID and clears the selection with UnselectAll.
    ''' </summary>
    Public Sub SelectDocumentItemForAction(nActionID As Integer)
        Try
            If grdDocuments58.ItemsSource Is Nothing Then Exit Sub

            If grdDocuments58.VisibleRowCount = 0 Then Exit Sub
            Dim index As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0


            For index = 0 To (grdDocuments58.VisibleRowCount - 1)
                Dim oDocument As DocumentListItem

                ' The on-screen position is mapped to a row handle, and the document is read
                ' through that handle. A group row holds no document.
                nHandle = grdDocuments58.GetRowHandleByVisibleIndex(index)
                oDocument = TryCast(grdDocuments58.GetRow(nHandle), DocumentListItem)


                If oDocument IsNot Nothing AndAlso oDocument.ActionID = nActionID Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound = False Then
                Exit Sub
            Else

                grdDocuments58.UnselectAll()
                grdDocuments58.SelectItem(nHandle)

                grdDocuments58.View.Focus()
                grdDocuments58.View.FocusedRowHandle = nHandle
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub dtGoToCase_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtGoToCase.Tick

        ' The timer is stopped, disabled and released at its first tick, so the jump runs once.
        If Me.dtGoToCase IsNot Nothing Then
            Me.dtGoToCase.Stop()
            Me.dtGoToCase.Enabled = False
            Me.dtGoToCase = Nothing
        End If

        Dim oDocumentListItem As DocumentListItem

        ' Only a single selected document can be followed; with none or several selected, the tick
        ' does nothing, and any error in the jump is swallowed.
        If grdDocuments58.SelectedItems.Count = 1 Then
            Try

                oDocumentListItem = grdDocuments58.SelectedItem

                Me.grdDocuments58.ContextMenu.IsOpen = False

                ' The document's matter becomes current, and a fresh CurrentAction replaces the
                ' old one before the ClientCase page is activated.
                Globals.SetCurrentMatterAndFormFields(oDocumentListItem.MatterCode)


                Globals.oMainWindow.moCurrentAction = New CurrentAction

                Dim oCaseDiaryPage As CaseDiaryPage = Globals.oMainWindow.MainBottomMenu.SetActive("ClientCase")
                ' These two fields, set on the page that SetActive returns, tell it to select the
                ' document's action once it has fetched.
                oCaseDiaryPage.mnAfterFetchAction = CaseDiaryPage.AfterFetchAction.SelectID
                oCaseDiaryPage.mnAfterFetchActionID = oDocumentListItem.ActionID

            Catch
            End Try

        End If

    End Sub


    Private Sub cmOpenCase_Click(sender As Object, e As RoutedEventArgs)
        Me.OpenCase()
    End Sub

    ''' <summary>
    ''' The grid menu's document verbs: the selected documents handed to the document processor.
    ''' </summary>
    Private Sub cmDocumentVerb_Click(sender As Object, e As RoutedEventArgs) Handles cmPrintAsPDF.Click, cmConvertToPDF.Click, cmEmail.Click, cmEmailAsPDF.Click, cmEmailOriginalAndAsPDF.Click, cmEmailAsEncryptedPDF.Click
        Dim oDocs As List(Of NSDocItem) = SelectedDocuments().ConvertAll(AddressOf ToDocItem)
        If oDocs.Count = 0 Then Exit Sub
        CheckDocumentProcessor()
        moDocumentProcessor.Documents = oDocs
        ' The verb is chosen by the menu item's Name, so each Case string must match a handled
        ' item's name; the documents have already been set by this point, whatever the name.
        Select Case CType(sender, MenuItem).Name
            Case "cmPrintAsPDF" : moDocumentProcessor.DocumentPrintAsPDF()
            Case "cmConvertToPDF" : moDocumentProcessor.DocumentConvertToPDF()
            Case "cmEmail" : moDocumentProcessor.DocumentEmail()
            Case "cmEmailAsPDF" : moDocumentProcessor.DocumentEmailPDF()
            Case "cmEmailOriginalAndAsPDF" : moDocumentProcessor.DocumentEmailBoth()
            Case "cmEmailAsEncryptedPDF" : moDocumentProcessor.DocumentEmailEncryptedPDF()
        End Select
    End Sub

    ''' <summary>
    ''' The selected document's properties; the list is fetched again once they are saved.
    ''' </summary>
    Private Sub cmProperties_Click(sender As Object, e As RoutedEventArgs) Handles cmProperties.Click
        ' Only SelectedItem is edited, even when several rows are selected.
        Dim oItem As DocumentListItem = TryCast(grdDocuments58.SelectedItem, DocumentListItem)
        If oItem Is Nothing Then Exit Sub
        Dim sSubject As String = oItem.Subject
        If CACommon.ModifyDocument(oItem.TrackReference, oItem.RowFileType, oItem.FilePath, oItem.ActionID, sSubject, String.Empty, Window.GetWindow(Me)) Then RefreshDocumentList()
    End Sub

    ''' <summary>
    ''' The stored text of the selected documents read again from their files.
    ''' </summary>
    Private Sub cmDocumentText_Click(sender As Object, e As RoutedEventArgs) Handles cmDocumentText.Click
        For Each oItem As DocumentListItem In SelectedDocuments()
            ' Items with TrackReference 0 are skipped.
            If oItem.TrackReference <> 0 Then Globals.UpdateDocumentText(oItem.TrackReference)
        Next
    End Sub

    Private Sub cmHistory_Click(sender As Object, e As RoutedEventArgs) Handles cmHistory.Click
        Dim oItem As DocumentListItem = TryCast(grdDocuments58.SelectedItem, DocumentListItem)
        If oItem Is Nothing Then Exit Sub
        ' The window gets a newly created temp folder and is disposed by Using; the list is
        ' refreshed however the dialog was closed.
        Using oHistory As New DocumentHistoryWindow(oItem) With {.Owner = Window.GetWindow(Me), .msTempFolder = Globals.CreateATempFolder(False)}
            oHistory.ShowDialog()
        End Using
        RefreshDocumentList()
    End Sub

    ''' <summary>
    ''' The selected documents get the class chosen; iManage documents keep theirs.
    ''' </summary>
    Private Sub cmClassify_Click(sender As Object, e As RoutedEventArgs) Handles cmClassify.Click
        If SelectedDocuments().Count = 0 Then Exit Sub
        Using oAf As New CategoriseDialog With {.Owner = Window.GetWindow(Me)}
            oAf.ShowDialog()
            ' Closed without a choice, the dialog leaves Cancelled False and no class.
            If oAf.Cancelled OrElse String.IsNullOrEmpty(oAf.SelectedClassCode) Then Exit Sub
            Dim bIManageDoc As Boolean = False
            For Each oItem As DocumentListItem In SelectedDocuments()
                ' Each document without an iManage ID is reclassified with its own
                ' stored-procedure call. Any document with an ID only raises the flag, and a
                ' single message about those follows the refresh.
                If String.IsNullOrEmpty(oItem.RowIMDocID) Then DBCode.ExecuteNonQueryStayConnected("ReclassifyDocManagerDoc", oItem.TrackReference.ToString, oAf.SelectedClassCode) Else bIManageDoc = True
            Next
            RefreshDocumentList()
            If bIManageDoc Then ShowExportMessage(ResCode.GetResourceString("ImanageDocsCannotBeReclassified"), MessageDialog.IconType.Exclamation)
        End Using
    End Sub

    ''' <summary>
    ''' The selected documents taken out of the folder listed (All is no folder).
    ''' </summary>
    Private Sub cmRemoveFromDocFolder_Click(sender As Object, e As RoutedEventArgs) Handles cmRemoveFromDocFolder.Click
        If mnCurrentDocFolder = 0 OrElse SelectedDocuments().Count = 0 Then Exit Sub
        ' One XML batch goes to RemoveDocsFromDocFolder; for one document 12 in folder 5, that is
        ' <removedocsfromfolders><remove trackreference="12"
        ' fromfolder="5"/></removedocsfromfolders>.
        Dim oDoc As New XmlDocument
        oDoc.AppendChild(oDoc.CreateElement("removedocsfromfolders"))
        For Each oItem As DocumentListItem In SelectedDocuments()
            Dim oRemove As XmlElement = oDoc.CreateElement("remove")
            oRemove.SetAttribute("trackreference", oItem.TrackReference.ToString)
            oRemove.SetAttribute("fromfolder", mnCurrentDocFolder.ToString)
            oDoc.DocumentElement.AppendChild(oRemove)
        Next
        DBCode.ExecuteNonQueryStayConnected("RemoveDocsFromDocFolder", oDoc.OuterXml)
        RefreshDocumentList()
    End Sub

    Private Sub gcDiaryDate_Sort(sender As Object, e As Input.MouseButtonEventArgs)
        'Changed so if you 2nd-click on the diary date topic, it REVERSES the ordering
        Dim IsCurrentDescending As Boolean = False
        Dim IsCurrentAscending As Boolean = False

        ' Only the first sort entry is checked. DiaryDate ascending becomes descending, DiaryDate
        ' descending becomes no sort at all, and anything else becomes ascending, so successive
        ' clicks cycle through ascending, descending and unsorted.
        If grdDocuments58.SortInfo.Count > 0 Then
            'We have sortings...
            Dim sortInfo As GridSortInfo = grdDocuments58.SortInfo(0)
            If sortInfo.FieldName = "DiaryDate" Then
                If sortInfo.SortOrder = ListSortDirection.Ascending Then
                    IsCurrentDescending = True
                Else
                    IsCurrentAscending = True
                End If
            End If
        End If

        ' Every existing sort, including sorts on other columns, is removed before the new pair is
        ' added.
        While grdDocuments58.SortInfo.Count > 0
            grdDocuments58.SortInfo.RemoveAt(0)
        End While


        If IsCurrentDescending Then
            ' DiaryTime follows as a second key in the same direction, so entries on one date are
            ' ordered by time.
            grdDocuments58.SortInfo.Add(New GridSortInfo("DiaryDate", System.ComponentModel.ListSortDirection.Descending))
            grdDocuments58.SortInfo.Add(New GridSortInfo("DiaryTime", System.ComponentModel.ListSortDirection.Descending))
        ElseIf Not IsCurrentAscending Then
            grdDocuments58.SortInfo.Add(New GridSortInfo("DiaryDate", System.ComponentModel.ListSortDirection.Ascending))
            grdDocuments58.SortInfo.Add(New GridSortInfo("DiaryTime", System.ComponentModel.ListSortDirection.Ascending))
        End If

    End Sub
    ''' <summary>
    ''' Follows the same three-step cycle as gcDiaryDate_Sort, on DocumentDate with DocumentTime as
    ''' the second key.
    ''' </summary>
    Private Sub gcDocumentDate_Sort(sender As Object, e As Input.MouseButtonEventArgs)
        Dim IsCurrentDescending As Boolean = False
        Dim IsCurrentAscending As Boolean = False

        If grdDocuments58.SortInfo.Count > 0 Then
            'We have sortings...
            Dim sortInfo As GridSortInfo = grdDocuments58.SortInfo(0)
            If sortInfo.FieldName = "DocumentDate" Then
                If sortInfo.SortOrder = ListSortDirection.Ascending Then
                    IsCurrentDescending = True
                Else
                    IsCurrentAscending = True
                End If
            End If
        End If

        While grdDocuments58.SortInfo.Count > 0
            grdDocuments58.SortInfo.RemoveAt(0)
        End While


        If IsCurrentDescending Then
            grdDocuments58.SortInfo.Add(New GridSortInfo("DocumentDate", System.ComponentModel.ListSortDirection.Descending))
            grdDocuments58.SortInfo.Add(New GridSortInfo("DocumentTime", System.ComponentModel.ListSortDirection.Descending))
        ElseIf Not IsCurrentAscending Then
            grdDocuments58.SortInfo.Add(New GridSortInfo("DocumentDate", System.ComponentModel.ListSortDirection.Ascending))
            grdDocuments58.SortInfo.Add(New GridSortInfo("DocumentTime", System.ComponentModel.ListSortDirection.Ascending))
        End If

    End Sub

    Private Sub cmCaseCapture_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing happens for a closed matter.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            Exit Sub
        Else
            CaptureDocuments()
        End If
    End Sub

    ''' <summary>
    ''' Opens scan capture for the current matter. When multiple windows are allowed, each call
    ''' opens a new window owned by this page's window; otherwise, one shared window in
    ''' RibbonBarHome is created once and later switched with ChangeMatter.
    ''' </summary>
    Public Sub CaptureDocuments()
        Globals.FWDoEvents()

        If Globals.AllowMultipleCaptureWindows Then
            Dim oCaptureWindow As New ScanCapture.MainWindow(Globals.oMainWindow.moCurrentMatter.MatterCode)
            AddHandler oCaptureWindow.RaiseOnScanCaptureWindowCloseEvent, AddressOf RibbonBarHome.ScanCaptureWindow_Closed
            oCaptureWindow.Owner = Window.GetWindow(Me)
            oCaptureWindow.Show()
        Else
            If RibbonBarHome.goScanCaptureMain Is Nothing Then
                RibbonBarHome.goScanCaptureMain = New ScanCapture.MainWindow(Globals.oMainWindow.moCurrentMatter.MatterCode)
                AddHandler RibbonBarHome.goScanCaptureMain.RaiseOnScanCaptureWindowCloseEvent, AddressOf RibbonBarHome.ScanCaptureWindow_Closed
                RibbonBarHome.goScanCaptureMain.Owner = Window.GetWindow(Me)
            Else

                RibbonBarHome.goScanCaptureMain.ChangeMatter(Globals.oMainWindow.moCurrentMatter.MatterCode)

            End If
            ' Restoring and showing sit in separate Try blocks, so a failure in one still lets the
            ' other run, and neither failure stops the capture call.
            Try
                'Bring window to foreground if minimized
                If RibbonBarHome.goScanCaptureMain.WindowState = Windows.WindowState.Minimized Then
                    RibbonBarHome.goScanCaptureMain.WindowState = Windows.WindowState.Normal
                End If
            Catch
            End Try
            Try
                If RibbonBarHome.goScanCaptureMain.Visibility <> Windows.Visibility.Visible Then
                    RibbonBarHome.goScanCaptureMain.Show()
                End If
            Catch
            End Try
        End If

    End Sub

    Private Sub cmNuix_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmNuix.Click
        'Open Case Diary Document
        OpenCaseDiaryDocument()
    End Sub

    ''' <summary>
    ''' Lets the user pick an Excel diary, reads it, and passes its first table and its folder to
    ''' the import window; a True result reloads the page.
    ''' </summary>
    Private Sub OpenCaseDiaryDocument()
        Dim ExcelDataTables As DataSet = Nothing
        Dim fileChooser As New System.Windows.Forms.OpenFileDialog
        fileChooser.DefaultExt = ".xls|.xlsx"
        fileChooser.Filter = "Excel documents (*.xls, *.xlsx)|*.xls;*.xlsx"
        fileChooser.Title = "Open " & Globals.CaseLabel & " Diary Spreadsheet"
        Dim fileChooserResult As System.Windows.Forms.DialogResult = fileChooser.ShowDialog()


        If CBool(fileChooserResult) = True Then
            If fileChooser.FileName <> "" Then
                ExcelDataTables = ReadDataFromExcel(fileChooser.FileName)
                ' selectedFolder is the path before the last backslash, so C:\Data\diary.xlsx
                ' gives C:\Data.
                selectedFolder = fileChooser.FileName.Substring(0, fileChooser.FileName.LastIndexOf("\"))
                ' A failed read returns an empty DataSet, so when there is no table, nothing is
                ' shown here beyond what ReadDataFromExcel already showed.
                If ExcelDataTables.Tables.Count > 0 Then
                    ' Only the first sheet is imported; when it has no rows, the user gets the
                    ' prompt instead.
                    If ExcelDataTables.Tables(0).Rows.Count > 0 Then
                        Dim nuixWindow As Window = New DocManagerImportFromCSV(ExcelDataTables.Tables(0), selectedFolder, True)
                        nuixWindow.Owner = Window.GetWindow(Me)
                        Dim recordsImported = nuixWindow.ShowDialog()
                        If recordsImported = True Then
                            'Redraw cases after import
                            InitialPageLoad()
                        End If
                    Else
                        Dim buttons As New List(Of String)
                        buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), "Please select documents to Import.", Globals.CaseLabel & " Document",
            MessageDialog.IconType.Question, buttons, Nothing, 1)
                        Exit Sub
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads every sheet listed by the OLE DB schema into its own DataTable named after the sheet,
    ''' and always returns the DataSet, which may be empty.
    ''' </summary>
    Private Function ReadDataFromExcel(ByVal _filepath As String) As DataSet
        BusyOrNot.SetBusy()
        Dim spreadsheetDataSet As New DataSet()
        ' HDR=YES takes the first row as column names, and IMEX=1 reads mixed columns as text.
        Dim Provider = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + _filepath + ";Extended Properties=""Excel 12.0 Xml;HDR=YES;IMEX=1;"""

        'create basic connection
        Dim oledbConn As New System.Data.OleDb.OleDbConnection(Provider)
        Try
            oledbConn.Open()

            Dim dtlSchema As New System.Data.DataTable
            dtlSchema = oledbConn.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, Nothing)
            If (dtlSchema IsNot Nothing OrElse dtlSchema.Rows.Count > 0) Then


                For i As Integer = 0 To (dtlSchema.Rows.Count - 1)
                    ' A sheet that fails to load is written to the console and skipped, so the
                    ' other sheets still load.
                    Try
                        Dim sheetname As String = dtlSchema.Rows(i)("table_name").ToString()
                        Dim oledbDA As New System.Data.OleDb.OleDbDataAdapter("SELECT * FROM [" + sheetname + "]", oledbConn)
                        oledbDA.Fill(spreadsheetDataSet, sheetname)
                    Catch ex As DataException
                        Console.WriteLine(ex.Message)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next


            End If
            oledbConn.Close()
        Catch ex As System.Data.OleDb.OleDbException

            ' An OleDbException, such as one raised when opening the file fails, is reported as
            ' the file being in use.
            Dim Messages = New List(Of String)()
            Messages = New List(Of String)()
            Messages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileInUseException"), ResCode.GetResourceString("ImportCaseDiary", {Globals.CaseLabel}),
                      MessageDialog.IconType.Warning, Messages, Nothing, 1)
        Catch ex As InvalidOperationException

            ' An InvalidOperationException is reported as missing drivers, as happens when the ACE
            ' provider isn't registered.
            Dim Messages = New List(Of String)()
            Messages = New List(Of String)
            Messages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InstallDrivers"), ResCode.GetResourceString("ImportCaseDiary", {Globals.CaseLabel}),
                        MessageDialog.IconType.Warning, Messages, Nothing, 1)

        Catch ex As Exception
            ' Any other error is only logged, and the DataSet is still returned.
            Application.LogHandledError(ex)
        End Try
        Return spreadsheetDataSet
    End Function

End Class
