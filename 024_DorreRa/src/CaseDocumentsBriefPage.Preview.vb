' Lets the user finalise or reopen the current brief, build its table of contents, edit its
' properties and check that its documents' files exist. It also previews the document selected in
' the section grid. The preview is either docked in a grid column (pvPreview) or floating in a
' PreviewDialog (moPreviewDialog), and while the dialog exists it takes every preview request.
' Both preview hosts raise the same dock-toggle, open, refocus and next/previous events, and these
' are routed to shared helpers so navigation behaves the same in either host. mbPreviewHidden
' decides whether anything is shown at all. Visibility, docked state and panel width are kept in
' the application registry key so ShowPreview can restore the last layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports KHDocManager
Imports KHNetworkSecurity.NetworkSecurity
Imports Microsoft.Win32
Imports KHDocTextHandler

Partial Public Class CaseDocumentsBriefPage
    Inherits System.Windows.Controls.UserControl

    ' Document viewing support

    ' Preview support
    Private msPDVerb As String = ""

#Region "Private methods"
    ''' <summary>
    ''' Finalise the current brief
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FinaliseBrief()

        Dim sMsgList As List(Of String)
        Dim nRetVal As Integer

        ' Only a brief whose Finalised flag is 0 can be finalised. A brief that was never
        ' generated only gets a warning, and the method ends whichever button is returned because
        ' nothing follows that branch.
        If oBrief.Finalised = 0 Then

            If oBrief.Generated = False Then
                sMsgList = New List(Of String)
                sMsgList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                nRetVal = DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotFinaliseIncompleteBrief"), ResCode.GetResourceString("CannotFinaliseIncompleteBriefHeader"), MessageDialog.IconType.Exclamation, sMsgList, Nothing, 1)
                If nRetVal <> 0 Then
                    Exit Sub
                End If
            Else
                sMsgList = New List(Of String)
                sMsgList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                sMsgList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                nRetVal = DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToFinaliseBrief"), ResCode.GetResourceString("AboutToFinaliseBriefHeader"), MessageDialog.IconType.Question, sMsgList, Nothing, 2)
                ' Return values 0 and 2 abandon the action, and 2 is the second button in sMsgList
                ' (No). Any other value goes on to lock the brief.
                If nRetVal = 0 OrElse nRetVal = 2 Then
                    Exit Sub
                Else
                    ' ToggleBriefLock flips the lock, so the same call is used to finalise and to
                    ' reopen. The refresh only happens if the database reports at least one
                    ' affected row.
                    If DBCode.ExecuteNonQueryStayConnected("ToggleBriefLock", {oBrief.ID.ToString}) > 0 Then
                        ' The ID is captured first because oBrief is replaced inside the loop. If
                        ' no brief with that ID comes back from the reloaded list, oBrief keeps
                        ' its old object and its old Finalised value.
                        Dim nBriefID As Integer = oBrief.ID
                        For Each oBrf In BriefSelectionDialog.LoadBriefList(BriefSelectionDialog.ReadBriefList)
                            If oBrf.ID = nBriefID Then
                                oBrief = oBrf
                                Exit For
                            End If
                        Next
                        ' Reopening the page with the refreshed brief lets the new finalised state
                        ' show.
                        OpenBrief(False, False)
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reopen the current brief (if finalised)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReopenBrief()

        Dim sMsgList As List(Of String)
        Dim nRetVal As Integer

        ' Finalised is tested as a Boolean here, so any non-zero value counts as finalised.
        ' FinaliseBrief, by contrast, acts only on exactly 0.
        If oBrief.Finalised Then

            sMsgList = New List(Of String)
            sMsgList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            sMsgList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            nRetVal = DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ReopenFinalisedBrief"), ResCode.GetResourceString("ReopenFinalisedBriefHeader"), MessageDialog.IconType.Question, sMsgList, Nothing, 2)

            If nRetVal = 0 OrElse nRetVal = 2 Then
                Exit Sub
            Else
                If DBCode.ExecuteNonQueryStayConnected("ToggleBriefLock", {oBrief.ID.ToString}) > 0 Then
                    Dim nBriefID As Integer = oBrief.ID
                    For Each oBrf In BriefSelectionDialog.LoadBriefList(BriefSelectionDialog.ReadBriefList)
                        If oBrf.ID = nBriefID Then
                            oBrief = oBrf
                            Exit For
                        End If
                    Next
                    OpenBrief(False, False)
                End If
            End If

        End If

    End Sub
#End Region

#Region "Preview support"
    ''' <summary>
    ''' Show a preview of the current selected item (assuming this is allowed)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DoPreview()

        ' Starts as Nothing so a failed or non-matching cast leaves nothing to preview.
        Dim oDocSelected As BriefDocInfo = Nothing

        ' A hidden preview skips both clearing and loading, so the hosts keep whatever they last
        ' showed.
        If mbPreviewHidden = False Then

            ' Only one host is cleared, and the floating dialog takes precedence over the docked
            ' panel.
            If moPreviewDialog IsNot Nothing Then
                moPreviewDialog.Clear()
            Else
                If pvPreview IsNot Nothing Then
                    pvPreview.Clear()
                End If
            End If

            If gSectionDocuments.SelectedItem IsNot Nothing Then
                Try
                    ' TryCast gives Nothing for rows that are not BriefDocInfo, which makes the
                    ' block below do nothing.
                    oDocSelected = TryCast(gSectionDocuments.SelectedItem, BriefDocInfo)
                Catch ex As Exception

                End Try

                If oDocSelected IsNot Nothing Then
                    ' Log access (if appropriate)
                    If oDocSelected.TrackReference <> 0 Then
                        ' A TrackReference of 0 means there is no tracked record, so no access is
                        ' logged.
                        DocumentListItem.LogAccess(oDocSelected.TrackReference, "Preview")
                    End If

                    If moPreviewDialog IsNot Nothing Then
                        ' This is the same subfolder the constructor clears at startup, so preview
                        ' copies land in a folder that is emptied on each new page.
                        moPreviewDialog.PreviewTempSubfolder = "KHDocBriefPage"
                        moPreviewDialog.PreviewFile(oDocSelected.DocumentName, oDocSelected.FileLocation, oDocSelected.DocumentType.ToString.ToUpper, oDocSelected.IMDocID, oDocSelected.TrackReference)

                        ' Leaving here stops the docked panel from loading the same document
                        ' behind the floating dialog.
                        Exit Sub
                    End If
                    pvPreview.PreviewTempSubfolder = "KHDocBriefPage"
                    pvPreview.PreviewFile(oDocSelected.DocumentName, oDocSelected.FileLocation, oDocSelected.DocumentType.ToString.ToUpper, oDocSelected.IMDocID, oDocSelected.TrackReference)
                End If
            End If
        End If

    End Sub
#End Region


    Private Sub DockToggle()

        Dim oMainWin As DatabaseWindow
        Dim oMatter As CurrentMatter

        ' No dialog means the preview is currently docked, so this call undocks it.
        If moPreviewDialog Is Nothing Then
            ' Undocking the preview
            pvPreview.Clear()
            HidePreviewColumn()
            ' While the preview is hidden no dialog is created. The column stays collapsed and the
            ' DoPreview call below returns at once.
            If mbPreviewHidden = False Then
                moPreviewDialog = New PreviewDialog
                moPreviewDialog.Owner = Window.GetWindow(Me)
                moPreviewDialog.Show()
            End If

            ' Loads the current selection into the new dialog, because DoPreview prefers
            ' moPreviewDialog when it exists.
            DoPreview()
        Else
            ' Docking the preview
            moPreviewDialog.Close()
        End If

    End Sub

    Private Sub ShowNextDocument()

        Dim nCurrIndex As Integer
        Dim nCount As Integer

        ' Get the index of the current selected item
        If gSectionDocuments.SelectedItems.Count = 0 Then
            nCurrIndex = -1
        Else
            ' The last selected row handle is taken as the current position, and handles are used
            ' as indices 0..count-1. With 5 rows and handle 2 selected, row 3 is selected next.
            ' With handle 4, 4 < 4 fails and nothing moves. With no selection, -1 becomes 0, the
            ' first row.
            nCurrIndex = gSectionDocuments.GetSelectedRowHandles(gSectionDocuments.GetSelectedRowHandles().Count - 1)
        End If

        nCount = 0
        Try
            ' ItemsSource is read late-bound, and a failure leaves nCount at 0. Then -1 < -1
            ' fails, so nothing is selected.
            nCount = gSectionDocuments.ItemsSource.Count
        Catch ex As Exception

        End Try

        If nCurrIndex < nCount - 1 Then
            nCurrIndex = nCurrIndex + 1
            ' Deselect all other selected items
            While gSectionDocuments.SelectedItems.Count > 0
                ' Removing item 0 until the collection is empty leaves only the newly chosen row
                ' selected.
                gSectionDocuments.SelectedItems.Remove(gSectionDocuments.SelectedItems.Item(0))
            End While
            ' And select the next one
            gSectionDocuments.SelectItem(nCurrIndex)
            ' Focusing the view and setting FocusedRowHandle keeps keyboard navigation on the row
            ' just selected.
            gSectionDocuments.View.Focus()
            gSectionDocuments.View.FocusedRowHandle = nCurrIndex
        End If

    End Sub

    Private Sub ShowPreviousDocument()

        Dim nCurrIndex As Integer
        Dim nCount As Integer

        ' Get the index of the current selected item
        If gSectionDocuments.SelectedItems.Count = 0 Then
            ' With no selection the start is 1, so the decrement below selects the first row.
            nCurrIndex = 1
        Else
            nCurrIndex = gSectionDocuments.GetSelectedRowHandles(gSectionDocuments.GetSelectedRowHandles().Count - 1)
        End If

        nCount = 0
        Try
            nCount = gSectionDocuments.ItemsSource.Count
        Catch ex As Exception

        End Try

        ' An empty or unreadable list selects nothing. At handle 0, the first row, the selection
        ' stays put, and handle 3 moves to row 2.
        If nCount <> 0 Then
            If nCurrIndex > 0 Then
                nCurrIndex = nCurrIndex - 1
                ' Deselect all other selected items
                While gSectionDocuments.SelectedItems.Count > 0
                    gSectionDocuments.SelectedItems.Remove(gSectionDocuments.SelectedItems.Item(0))
                End While
                ' And select the previous one
                gSectionDocuments.SelectItem(nCurrIndex)
                gSectionDocuments.View.Focus()
                gSectionDocuments.View.FocusedRowHandle = nCurrIndex
            End If
        End If

    End Sub

#Region "Preview Event Handlers"
    Private Sub pvPreview_DockToggle() Handles pvPreview.DockToggle
        DockToggle()
    End Sub

    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            ' The document path is returned through the ByRef argument. An empty string tells the
            ' preview that nothing was fetched.
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch ex As Exception
            ' Set to an empty string should the above call fail
            msPreviewDoc = ""
        End Try


    End Sub

    Private Sub pvPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvPreview.OpenDocument
        ' The processor works on a list, so the single document is wrapped in one and replaces any
        ' earlier list at the Documents assignment below.
        Dim oDocList As New List(Of NSDocItem)
        Dim oDocument As New NSDocItem
        Dim msDocumentPath As String

        oDocument.IMDocID = sIMDocID
        oDocument.FilePath = sFilePath
        oDocument.Type = sType
        oDocument.DocumentName = sDocName
        oDocument.TrackReference = nTrackReference
        oDocList.Add(oDocument)

        ' Open the document
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor()
            moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            moDocumentProcessor.OwnerWindow = Me.OwnerWindow
            moDocumentProcessor.msTempFolder = msTempFolder
        End If
        moDocumentProcessor.Documents = oDocList
        moDocumentProcessor.DocumentOpen()
    End Sub

    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        Try
            ' Refocusing needs exactly one selected row. Any error while focusing the grid is
            ' swallowed.
            If gSectionDocuments.SelectedItems Is Nothing Then Exit Sub
            If gSectionDocuments.SelectedItems.Count <> 1 Then Exit Sub
            gSectionDocuments.View.Focus()
            gSectionDocuments.View.FocusedRowHandle = gSectionDocuments.GetSelectedRowHandles()(0)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        ShowNextDocument()
    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        ShowPreviousDocument()
    End Sub
#End Region

#Region "Preview Dialog Event Handlers"
    ''' <summary>
    ''' Runs whenever the floating dialog closes, whether the user closed it, DockToggle docked it
    ''' or HidePreview hid it.
    ''' </summary>
    Private Sub moPreviewDialog_Closed(sender As Object, e As System.EventArgs) Handles moPreviewDialog.Closed

        ' Determine the width of the preview panel
        Dim oWidthKey As RegistryKey
        Dim nWidth As Integer

        oWidthKey = RegCode.GetAppRegistryKey()

        ' The field is cleared before relaying out so the DoPreview call below targets the docked
        ' pvPreview.
        moPreviewDialog.Dispose()
        moPreviewDialog = Nothing

        ' If the preview is still meant to be visible, the docked column comes back at its saved
        ' width. If HidePreview caused the close, the column stays collapsed.
        If mbPreviewHidden = False Then
            nWidth = RegCode.GetPreviewWidth(oWidthKey, "CaseDocumentsBriefPagePreviewWidth")
            ShowPreviewColumn(nWidth)
        Else
            HidePreviewColumn()
        End If

        ' Reloads the selection into the docked panel. Nothing loads if the preview is hidden.
        DoPreview()
    End Sub

    Private Sub moPreviewDialog_DockToggle() Handles moPreviewDialog.DockToggle
        DockToggle()
    End Sub

    ''' <summary>
    ''' Mirrors the docked panel's handler so a document opens the same way from either host.
    ''' </summary>
    Private Sub moPreviewDialog_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles moPreviewDialog.OpenDocument
        Dim oDocList As New List(Of NSDocItem)
        Dim oDocument As New NSDocItem
        Dim msDocumentPath As String

        oDocument.IMDocID = sIMDocID
        oDocument.FilePath = sFilePath
        oDocument.Type = sType
        oDocument.DocumentName = sDocName
        oDocument.TrackReference = nTrackReference
        oDocList.Add(oDocument)

        ' Open the document
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor()
            moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            moDocumentProcessor.OwnerWindow = Me.OwnerWindow
            moDocumentProcessor.msTempFolder = msTempFolder
        End If
        moDocumentProcessor.Documents = oDocList
        moDocumentProcessor.DocumentOpen()
    End Sub

    Private Sub moPreviewDialog_Refocus() Handles moPreviewDialog.Refocus
        ' Same rule as the docked handler, but without its exception guard.
        If gSectionDocuments.SelectedItems.Count = 1 Then
            gSectionDocuments.View.Focus()
            gSectionDocuments.View.FocusedRowHandle = gSectionDocuments.GetSelectedRowHandles()(0)
        End If
    End Sub

    Private Sub moPreviewDialog_ShowNextDocument() Handles moPreviewDialog.ShowNextDocument
        ShowNextDocument()
    End Sub

    Private Sub moPreviewDialog_ShowPreviousDocument() Handles moPreviewDialog.ShowPreviousDocument
        ShowPreviousDocument()
    End Sub
#End Region


#Region "public methods"
    ''' <summary>
    ''' Hide the preview
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub HidePreview()
        Dim oWidthKey As RegistryKey
        Dim oPreviewDockedKey As RegistryKey

        ' Determine the width of the preview panel
        oWidthKey = RegCode.GetAppRegistryKey()

        ' The flag is set before closing the dialog so its Closed handler collapses the column
        ' instead of restoring it.
        mbPreviewHidden = True
        If moPreviewDialog IsNot Nothing Then
            ' Go back to docked state
            oWidthKey.SetValue("CaseDocumentsBriefPagePreviewDocked", "False")
            moPreviewDialog.Close()
        Else
            HidePreviewColumn()
        End If
        oWidthKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "False")
    End Sub

    ''' <summary>
    ''' Show the preview
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowPreview()
        Dim oWidthKey As RegistryKey
        Dim oPreviewDockedKey As RegistryKey
        Dim nWidth As Integer

        ' Ignored while the page is still loading.
        If mbLoading Then Exit Sub

        ' Determine the width of the preview panel
        oWidthKey = RegCode.GetAppRegistryKey()

        mbPreviewHidden = False
        oWidthKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "True")
        ' A missing value defaults to "True", so the preview is docked unless a floating state was
        ' saved. DockToggle undocks only while no dialog exists and would close an open one
        ' instead.
        If oWidthKey.GetValue("CaseDocumentsBriefPagePreviewDocked", "True") = "False" Then
            DockToggle()
        Else
            ' The saved width is read by a name that must match the value moPreviewDialog_Closed
            ' reads.
            nWidth = RegCode.GetPreviewWidth(oWidthKey, "CaseDocumentsBriefPagePreviewWidth")
            ShowPreviewColumn(nWidth)
            DoPreview()
        End If
    End Sub

    Private Sub HidePreviewColumn()
        ' Column 1 of gPage holds the preview. A zero width collapses it, and the hidden splitter
        ' stops it from being dragged open.
        gPage.ColumnDefinitions(1).Width = New System.Windows.GridLength(0)
        gSplitterPreview.Visibility = Visibility.Hidden
    End Sub

    Private Sub ShowPreviewColumn(nWidth As Integer)
        ' The width is a fixed value in device-independent units and is not restored as a star
        ' size.
        gPage.ColumnDefinitions(1).Width = New System.Windows.GridLength(nWidth)
        gSplitterPreview.Visibility = Visibility.Visible
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Insert any initialization after the InitializeComponent() call.
        ' Giving the row calculator its listview
        gSectionDocuments_Search.oGrid = gSectionDocuments
        ' Giving the main windows the search control
        gSectionDocuments_Search.oOwner = Me
        ' Clear the temporary folder (if set to clear at startup)
        Globals.ClearTempSubfolder("KHDocBriefPage")

        ' Initialise document processor
        moDocumentProcessor = New DocumentProcessor()
        ' The matter code comes from the main window's current matter at construction time.
        moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode

        ' Wired in code after InitializeComponent, so the grid already exists when the handler is
        ' attached.
        AddHandler gSectionDocuments.SelectionChanged, AddressOf gSectionDocuments_SelectionChanged

    End Sub

#End Region
    'menu stuff



    Private Sub cmTOC_Click(sender As Object, e As RoutedEventArgs) Handles cmTOC.Click, cmTOCS.Click
        ' Generate the table of contents for the selected brief
        Dim oTOCForm As DocManagerBriefTocDialog
        Dim sMsgList As List(Of String)
        Dim nRetVal As Integer
        ' Handles both the cmTOC and cmTOCS menu items. A brief whose Finalised flag is 1 only
        ' gets an information message and no table of contents.
        If oBrief.Finalised = 1 Then
            sMsgList = New List(Of String)
            sMsgList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            nRetVal = DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, sMsgList, Nothing, 1)
        Else
            oTOCForm = New DocManagerBriefTocDialog
            With oTOCForm
                .oBrief = oBrief
                .Owner = Window.GetWindow(Me)
            End With
            oTOCForm.ShowDialog()

            ' The brief is reloaded however the dialog was closed, so any table of contents
            ' changes show on the page.
            OpenBrief(False, False)
        End If
    End Sub

    Private Sub ShowBriefProperties()

        Dim oSF As BriefPropertiesDialog

        oSF = New BriefPropertiesDialog
        oSF.oBrf = oBrief
        oSF.Owner = Window.GetWindow(Me)
        oSF.ShowDialog()
        ' Only a confirmed edit refreshes the page. The dialog is disposed on both paths.
        If oSF.Cancelled = False Then
            oSF.Dispose()
            oSF = Nothing
            ' The refresh goes through the main window's brief page accessor with OpenBrief(True,
            ' False), unlike the (False, False) reloads elsewhere here.
            Globals.oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove().OpenBrief(True, False)
        Else
            oSF.Dispose()
            oSF = Nothing
        End If

    End Sub

    Private Sub cmSProperties_Click(sender As Object, e As RoutedEventArgs)
        ShowBriefProperties()
    End Sub

    Private Function VerifyDocuments(oDocs As List(Of BriefDocInfo)) As Boolean
        Dim bVerified As Boolean
        Dim bRetVal As Boolean
        Dim sMsgList As List(Of String)
        Dim nRetVal As Integer
        Dim sNotVerifiedMsg As String
        Dim sTmp As String

        bVerified = True
        sNotVerifiedMsg = ""
        ' A Nothing list counts as not verified, and no message is shown.
        If oDocs Is Nothing Then
            VerifyDocuments = False
            Exit Function
        End If

        For Each oDoc In oDocs
            If oDoc IsNot Nothing Then
                ' Documents without a FileLocation are skipped, so they never appear in the
                ' missing list.
                If oDoc.FileLocation IsNot Nothing Then
                    bRetVal = FileExists(oDoc.TrackReference, 0, oDoc.FileLocation)
                    If bRetVal = False Then
                        If sNotVerifiedMsg <> "" Then
                            sNotVerifiedMsg = sNotVerifiedMsg & vbNewLine
                        End If
                        ' Missing names build up one per line with a "* " prefix. Documents A and
                        ' B give "* A", a newline, then "* B".
                        sNotVerifiedMsg = sNotVerifiedMsg & "* " & oDoc.DocumentName
                    End If
                End If
            End If
        Next
        If sNotVerifiedMsg <> "" Then
            sMsgList = New List(Of String)
            sMsgList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            sMsgList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            sTmp = ResCode.GetResourceString("CouldNotVerifyDocsContent", {vbNewLine & sNotVerifiedMsg & vbNewLine}) & vbNewLine & vbNewLine & ResCode.GetResourceString("CouldNotVerifyDocsContinue")
            nRetVal = DorreRa.Globals.ShowMessage(Window.GetWindow(Me), sTmp, ResCode.GetResourceString("CouldNotVerifyDocsHeader"), MessageDialog.IconType.Critical, sMsgList, Nothing, 1)
            ' Only the second button (No) turns the result False. Any other return, including 0,
            ' lets the caller continue as verified.
            If nRetVal = 2 Then
                bVerified = False
            End If
        End If
        VerifyDocuments = bVerified

    End Function


End Class
