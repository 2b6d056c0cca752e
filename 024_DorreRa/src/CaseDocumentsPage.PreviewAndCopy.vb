' Handles the case documents page's preview pane, keyboard-style stepping through the document
' grid, brief selection, copy/paste of documents between matters and actions, document list
' refresh and CSV import. The preview appears either as the in-page column (gPageColumnPreview
' with pvPreview) or as the floating moPreviewDialog, and both raise the same events, which route
' to shared helpers such as ShowNextDocument, ShowPreviousDocument and DockToggle. The preview
' state is kept in mbPreviewHidden and mirrored to the app registry key, so HidePreview,
' ShowPreview and the dialog's Closed handler must keep those two in step. Paste commands read
' per-user settings from the database before deciding whether to show the document class dialog.
Imports DorreRa.Globals
Imports System.Data.SqlClient
Imports System.Threading
Imports KHSecurity.Security
Imports System.IO
Imports System.Data
Imports System.ServiceModel
Imports EvlavelData
Imports System.Timers
Imports KHNetworkSecurity
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CaseDocumentsPage
    Inherits UserControl
    Implements ICenterForm

    ''' <summary>
    ''' Moves the grid selection up one row, replacing any multi-selection with that single row. The
    ''' last selected handle is the starting point. With nothing selected the start is 1, so the
    ''' step lands on row 0 and the first row is selected.
    ''' </summary>
    Private Sub ShowPreviousDocument()
        Dim nRow As Integer
        Dim nRows As Integer

        ' GetSelectedRowHandles is read in selection order, so its last entry is the most recently
        ' selected row.
        If grdDocuments58.SelectedItems.Count = 0 Then
            nRow = 1
        Else
            nRow = grdDocuments58.GetSelectedRowHandles()(grdDocuments58.GetSelectedRowHandles().Count - 1)
        End If

        nRows = 0
        ' ItemsSource may be Nothing or may not expose Count, so any failure leaves nRows at 0 and
        ' the method exits without touching the selection.
        Try
            nRows = grdDocuments58.ItemsSource.Count
        Catch
        End Try

        If nRows = 0 Then Exit Sub

        ' Row 0 is already the top, so nothing changes there. For example, a selected handle of 3
        ' becomes 2.
        If nRow > 0 Then
            nRow -= 1
            ' SelectedItems is cleared one item at a time from the front until it is empty, so
            ' only the new row remains selected.
            Do While grdDocuments58.SelectedItems.Count > 0
                grdDocuments58.SelectedItems.Remove(grdDocuments58.SelectedItems(0))
            Loop
            grdDocuments58.SelectItem(nRow)
            grdDocuments58.View.Focus()
            ' Focusing the view first and then setting FocusedRowHandle keeps the focus marker on
            ' the same row as the selection, which the preview follows.
            grdDocuments58.View.FocusedRowHandle = nRow
        End If
    End Sub
    ''' <summary>
    ''' Selects the first visible row matching one search key, in priority order. A non-zero nAction
    ''' matches ActionID; otherwise a non-zero nTrackReference matches TrackReference; otherwise a
    ''' non-empty sIMDocID matches RowIMDocID. For example, nAction=0 with nTrackReference=42
    ''' selects the first visible row whose TrackReference is 42. If nothing matches, the current
    ''' selection is left as it was.
    ''' </summary>
    Private Sub ShowDocument(nAction As Integer, nTrackReference As Integer, sIMDocID As String)
        If Not CType(grdDocuments58.ItemsSource, List(Of DocumentListItem)) Is Nothing AndAlso grdDocuments58.VisibleRowCount >= 1 Then
            Dim nRow As Integer
            Dim bGotIt As Boolean
            Dim oDLI As DocumentListItem

            nRow = 0
            bGotIt = False
            ' Only visible row handles 0 to VisibleRowCount-1 are scanned, so rows hidden by
            ' filtering or collapsed groups are never matched.
            Do While nRow < grdDocuments58.VisibleRowCount
                oDLI = grdDocuments58.GetRow(nRow)
                If nAction = 0 Then
                    If nTrackReference = 0 Then
                        ' With both numeric keys at zero and sIMDocID Nothing or empty, no row can
                        ' match and the loop runs to the end.
                        If Not sIMDocID Is Nothing AndAlso Not sIMDocID = "" Then
                            If oDLI.RowIMDocID = sIMDocID Then
                                bGotIt = True
                                Exit Do
                            End If
                        End If
                    Else
                        If oDLI.TrackReference = nTrackReference Then
                            bGotIt = True
                            Exit Do
                        End If
                    End If
                Else
                    If oDLI.ActionID = nAction Then
                        bGotIt = True
                        Exit Do
                    End If
                End If
                nRow += 1
            Loop

            ' When the loop runs out, nRow equals VisibleRowCount, so the flag is what keeps that
            ' out-of-range handle from being selected.
            If bGotIt = True Then
                grdDocuments58.UnselectAll()
                grdDocuments58.SelectItem(nRow)
                grdDocuments58.View.Focus()
                grdDocuments58.View.FocusedRowHandle = nRow
            End If
        End If
    End Sub

    Private Sub pvPreview_DockToggle() Handles pvPreview.DockToggle
        DockToggle()
    End Sub

    Private Sub pvPreview_PinThis() Handles pvPreview.PinThis
        oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = True
    End Sub

    ''' <summary>
    ''' Fills the ByRef msPreviewDoc with the local file fetched into msTempFolder. Any failure
    ''' gives String.Empty instead of letting the exception reach the preview control.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            msPreviewDoc = String.Empty
        End Try
    End Sub

    Private Sub pvPreview_UnpinThis() Handles pvPreview.UnpinThis
        oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = False
    End Sub

    ''' <summary>
    ''' Puts keyboard focus back on the grid only when exactly one row is selected, so a
    ''' multi-selection is not collapsed onto a single focused row.
    ''' </summary>
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        If grdDocuments58.SelectedItems.Count = 1 Then
            grdDocuments58.View.Focus()
            grdDocuments58.View.FocusedRowHandle = grdDocuments58.GetSelectedRowHandles()(0)
        End If
    End Sub

    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        ShowNextDocument()
    End Sub

    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        ShowPreviousDocument()
    End Sub

    ''' <summary>
    ''' Wraps the single document from the preview into a one-item list and hands it to the document
    ''' processor. Errors are swallowed so a failed open does not break the preview.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvPreview.OpenDocument
        Dim oDocs As New List(Of NSDocItem)
        Dim oDoc As New NSDocItem

        oDoc.IMDocID = sIMDocID
        oDoc.FilePath = sFilePath
        oDoc.Type = sType
        oDoc.DocumentName = sDocName
        oDoc.TrackReference = nTrackReference
        oDocs.Add(oDoc)

        Try
            ' Called before moDocumentProcessor is used, so the processor is prepared before
            ' Documents is assigned.
            CheckDocumentProcessor()
            moDocumentProcessor.Documents = oDocs
            moDocumentProcessor.DocumentOpen()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the floating preview is closed. Disposing the dialog and clearing the field first
    ''' means later checks of moPreviewDialog Is Nothing see the preview as docked. The in-page
    ''' column then takes its saved width when the preview is meant to be visible, or is collapsed
    ''' to zero when it was hidden.
    ''' </summary>
    Private Sub moPreviewDialog_Closed(sender As Object, e As System.EventArgs) Handles moPreviewDialog.Closed
        Dim oReg As Microsoft.Win32.RegistryKey

        oReg = RegCode.GetAppRegistryKey()
        moPreviewDialog.Dispose()
        moPreviewDialog = Nothing

        If mbPreviewHidden = False Then
            gPageColumnPreview.MinWidth = 200
            ' The width comes from the CaseDocumentsPagePreviewWidth registry value through
            ' GetPreviewWidth. MinWidth 200 stops the splitter from dragging the column shut.
            gPageColumnPreview.Width = New GridLength(RegCode.GetPreviewWidth(oReg, "CaseDocumentsPagePreviewWidth"))
            gSplitterPreview.Visibility = Windows.Visibility.Visible
        Else
            gPageColumnPreview.MinWidth = 0
            gPageColumnPreview.Width = New GridLength(0)
            gSplitterPreview.Visibility = Windows.Visibility.Hidden
        End If
        ' Refreshes the preview content after the layout change, whichever branch ran.
        DoPreview()
    End Sub

    Private Sub moPreviewDialog_DockToggle() Handles moPreviewDialog.DockToggle
        DockToggle()
    End Sub

    Private Sub moPreviewDialog_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles moPreviewDialog.OpenDocument
        Dim oDocs As New List(Of NSDocItem)
        Dim oDoc As New NSDocItem

        oDoc.IMDocID = sIMDocID
        oDoc.FilePath = sFilePath
        oDoc.Type = sType
        oDoc.DocumentName = sDocName
        oDoc.TrackReference = nTrackReference
        oDocs.Add(oDoc)

        Try
            CheckDocumentProcessor()
            moDocumentProcessor.Documents = oDocs
            moDocumentProcessor.DocumentOpen()
        Catch
        End Try
    End Sub

    Private Sub moPreviewDialog_Refocus() Handles moPreviewDialog.Refocus
        If grdDocuments58.SelectedItems.Count = 1 Then
            grdDocuments58.View.Focus()
            grdDocuments58.View.FocusedRowHandle = grdDocuments58.GetSelectedRowHandles()(0)
        End If
    End Sub

    Private Sub moPreviewDialog_ShowNextDocument() Handles moPreviewDialog.ShowNextDocument
        ShowNextDocument()
    End Sub

    Private Sub moPreviewDialog_ShowPreviousDocument() Handles moPreviewDialog.ShowPreviousDocument
        ShowPreviousDocument()
    End Sub

    ''' <summary>
    ''' Hide the preview pane
    ''' </summary>
    Public Sub HidePreview()
        ' Setting mbPreviewHidden before closing the dialog matters. The Closed handler reads it
        ' and therefore collapses the column instead of restoring it.
        Dim oReg As Microsoft.Win32.RegistryKey

        oReg = RegCode.GetAppRegistryKey()
        mbPreviewHidden = True
        pvPreview.Pinned = False
        pvPreview.ShowDockIcon = False
        ' Shows the hover strip that gPreviewToggle_MouseEnter uses to pop the preview up
        ' temporarily.
        gPreviewToggle.Visibility = Windows.Visibility.Visible
        If Not moPreviewDialog Is Nothing Then
            ' A floating dialog being open at hide time records the preview as not docked.
            ' ShowPreview reads this value to decide whether to go through DockToggle.
            oReg.SetValue("CaseDocumentsPagePreviewDocked", "False")
            moPreviewDialog.Close()
        Else
            gPageColumnPreview.MinWidth = 0
            gPageColumnPreview.Width = New GridLength(0)
            gSplitterPreview.Visibility = Windows.Visibility.Hidden
        End If

        oReg.SetValue("CaseDocumentsPagePreviewVisible", "False")
    End Sub
    ''' <summary>
    ''' Show the preview pane thus pinning it
    ''' </summary>
    Public Sub ShowPreview()
        Dim oReg As Microsoft.Win32.RegistryKey

        ' Skipped while the page is loading, so registry state and layout are not changed by
        ' initial checkbox binding.
        If mbLoading = True Then Exit Sub

        oReg = RegCode.GetAppRegistryKey()
        mbPreviewHidden = False
        pvPreview.Pinned = True
        pvPreview.ShowDockIcon = True
        gPreviewToggle.Visibility = Windows.Visibility.Collapsed
        oReg.SetValue("CaseDocumentsPagePreviewVisible", "True")

        ' A missing value defaults to "True", meaning docked. When the preview was last left
        ' floating, control goes to DockToggle instead of sizing the in-page column.
        If oReg.GetValue("CaseDocumentsPagePreviewDocked", "True") = "False" Then
            DockToggle()
            Exit Sub
        End If

        gPageColumnPreview.MinWidth = 200
        gPageColumnPreview.Width = New GridLength(RegCode.GetPreviewWidth(oReg, "CaseDocumentsPagePreviewWidth"))
        gSplitterPreview.Visibility = Windows.Visibility.Visible
        DoPreview()
    End Sub
    ''' <summary> 
    ''' Show the preview pane without pinning it
    ''' </summary>
    Public Sub ShowPreviewUnpinned()
        ' Opens the in-page column temporarily from a hover. mbPreviewHidden and the registry are
        ' left unchanged, so gPreviewer_MouseLeave can collapse it again when the mouse leaves.
        Dim oReg As Microsoft.Win32.RegistryKey

        If mbLoading = True Then Exit Sub

        oReg = RegCode.GetAppRegistryKey()
        gPreviewToggle.Visibility = Windows.Visibility.Collapsed
        gPageColumnPreview.MinWidth = 200
        gPageColumnPreview.Width = New GridLength(RegCode.GetPreviewWidth(oReg, "CaseDocumentsPagePreviewWidth"))
        gSplitterPreview.Visibility = Windows.Visibility.Visible
        pvPreview.ShowDockIcon = False
        DoPreview()
    End Sub
    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter
        ' With no selection there is nothing to preview, so no timer is started.
        If grdDocuments58.SelectedItems  Is Nothing OrElse grdDocuments58.SelectedItems.Count = 0 Then Exit Sub
        ' Any pending hover timer is discarded so repeated MouseEnter events restart the 250 ms
        ' delay instead of stacking timers.
        If Not dtUnpinnedPreview Is Nothing Then
            dtUnpinnedPreview.Stop()
            dtUnpinnedPreview.Enabled = False
            dtUnpinnedPreview = Nothing
        End If

        ' dtUnpinnedPreview is wired through a Handles clause, so assigning a new timer to the
        ' field attaches dtUnpinnedPreview_Tick to it automatically.
        dtUnpinnedPreview = New Windows.Forms.Timer
        dtUnpinnedPreview.Interval = 250
        dtUnpinnedPreview.Start()
    End Sub
    ''' <summary>
    ''' Leaving the strip before the 250 ms elapse cancels the pending pop-up.
    ''' </summary>
    Private Sub gPreviewToggle_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewToggle.MouseLeave
        If Not dtUnpinnedPreview Is Nothing Then
            dtUnpinnedPreview.Stop()
            dtUnpinnedPreview.Enabled = False
            dtUnpinnedPreview = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The timer is stopped and cleared on its first tick, so the unpinned preview opens once per
    ''' hover.
    ''' </summary>
    Private Sub dtUnpinnedPreview_Tick(sender As Object, e As System.EventArgs) Handles dtUnpinnedPreview.Tick
        If Not dtUnpinnedPreview Is Nothing Then
            dtUnpinnedPreview.Stop()
            dtUnpinnedPreview.Enabled = False
            dtUnpinnedPreview = Nothing
        End If
        ShowPreviewUnpinned()
    End Sub

    Private Sub gPreviewer_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewer.MouseLeave
        ' Collapses only the temporary preview, so a pinned preview is never touched. Collapsing
        ' also requires the mouse to still be over this page or the main window. Leaving the
        ' application window therefore keeps the pop-up open.
        If (Me.IsMouseOver Or oMainWindow.IsMouseOver) AndAlso mbPreviewHidden = True Then
            pvPreview.Clear()
            gPageColumnPreview.MinWidth = 0
            gPageColumnPreview.Width = New GridLength(0)
            gSplitterPreview.Visibility = Windows.Visibility.Hidden
            gPreviewToggle.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ShowPreviousDocument. It moves the single selection one row down and stops at the
    ''' last row, nRows-1.
    ''' </summary>
    Private Sub ShowNextDocument()
        Dim nRow As Integer
        Dim nRows As Integer

        If grdDocuments58.SelectedItems.Count = 0 Then
            nRow = 0
        Else
            nRow = grdDocuments58.GetSelectedRowHandles()(grdDocuments58.GetSelectedRowHandles().Count - 1)
        End If

        nRows = 0
        Try
            nRows = grdDocuments58.ItemsSource.Count
        Catch
        End Try

        If nRows = 0 Then Exit Sub

        ' For example, with 5 rows and handle 3 selected, the selection moves to 4; at handle 4
        ' nothing changes.
        If nRow < nRows - 1 Then
            nRow += 1
            Do While grdDocuments58.SelectedItems.Count > 0
                grdDocuments58.SelectedItems.Remove(grdDocuments58.SelectedItems(0))
            Loop
            grdDocuments58.SelectItem(nRow)
            grdDocuments58.View.Focus()
            grdDocuments58.View.FocusedRowHandle = nRow
        End If
    End Sub
    ''' <summary>
    ''' Routes to one of three outcomes: a new brief wizard, opening an existing brief, or opening
    ''' it with regeneration. The dialog is disposed before any follow-up window opens.
    ''' </summary>
    Public Sub SelectBrief()
        Dim oForm As BriefSelectionDialog
        Dim oBrief As BriefInfo

        oForm = New BriefSelectionDialog()
        ' NewBrief is checked before the dialog is shown. When the dialog already reports it on
        ' construction, it is never displayed and the wizard opens straight away.
        If oForm.NewBrief = True Then
            oForm.Dispose()
            oForm = Nothing

            NewBrief()
            Exit Sub
        End If
        oForm.Owner = Window.GetWindow(Me)
        oForm.ShowDialog()
        If oForm.Cancelled = True Then
            oForm.Dispose()
            oForm = Nothing
            Exit Sub
        End If
        If oForm.NewBrief = True Then
            oForm.Dispose()
            oForm = Nothing

            NewBrief()
        Else
            oBrief = oForm.SelectedBrief
            ' BriefOpen takes precedence over Regenerate. If neither is set, the dialog closes
            ' without any action.
            If oForm.BriefOpen = True Then
                oForm.Dispose()
                oForm = Nothing

                OpenBrief(False, oBrief)
            ElseIf oForm.Regenerate = True Then
                oForm.Dispose()
                oForm = Nothing

                OpenBrief(True, oBrief)
            Else
                oForm.Dispose()
                oForm = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' oBrief stays Nothing when the wizard is cancelled, so OpenBrief is only reached with a brief
    ''' the wizard produced.
    ''' </summary>
    Public Sub NewBrief()
        Dim oBrief As BriefInfo = Nothing
        Dim oForm As DocManagerNewBriefWizardWindow

        oForm = New DocManagerNewBriefWizardWindow()
        oForm.Owner = Window.GetWindow(Me)
        oForm.ShowDialog()
        If oForm.Cancelled = False Then
            oBrief = oForm.SelectedBrief
        End If
        oForm.Dispose()
        oForm = Nothing
        If Not oBrief Is Nothing Then
            OpenBrief(False, oBrief)
        End If
    End Sub
    ''' <summary>
    ''' Switches the main window to the brief page for oBrief: it fetches that page, marks the UI
    ''' busy, selects the CaseDocumentsBrief view on the Home tab and makes the ribbon visible.
    ''' Regeneration is started only after the view switch, on the page instance that was fetched.
    ''' </summary>
    Public Sub OpenBrief(bRegenerate As Boolean, oBrief As BriefInfo)
        Dim oMW As DatabaseWindow
        Dim oCDBP As CaseDocumentsBriefPage

        oMW = oMainWindow
        oCDBP = oMW.MainCenterForm.GetCaseDocumentsBriefPage(oBrief)
        BusyOrNot.SetBusy()
        oMW.MainRibbonBar.grbHome.SetView("CaseDocumentsBrief")
        oMW.MainRibbonBar.SetCurrentTab("Home")
        oMW.MainRibbonBar.Visibility = Windows.Visibility.Visible
        If bRegenerate = True Then oCDBP.RegenerateBrief()
    End Sub

    ''' <summary>
    ''' Re-arms a 500 ms timer that is handled elsewhere. Any timer still pending is stopped and
    ''' dropped first, so rapid repeated calls lead to a single delayed open.
    ''' </summary>
    Private Sub OpenCase()
        If Not dtGoToCase Is Nothing Then
            dtGoToCase.Stop()
            dtGoToCase.Enabled = False
            dtGoToCase = Nothing
        End If

        dtGoToCase = New Windows.Forms.Timer
        dtGoToCase.Interval = 500
        dtGoToCase.Enabled = True
    End Sub

#Region "DocMan Search"
    Private Sub grdDocuments58_Search_PinChanged() Handles grdDocuments58_Search.PinChanged
        ' Persists the search panel's pin state in the shared view settings so it is restored next
        ' time.
        ViewPinningSettings.CaseDocumentsViewPinned = grdDocuments58_Search.Pinned
    End Sub

    Private Sub m_oRefresh_RefreshClick() Handles moDBSortingAndFilteringHandler.Refresh
        ' The sorting and filtering handler is shared between grids. The owner name check keeps
        ' this page from reloading when another grid asked for a refresh.
        If moDBSortingAndFilteringHandler.OwnerGrid = "CaseDocumentsPage_grdDocuments58" Then
            RefreshDocumentList()
        End If
    End Sub

    ''' <summary>
    ''' Restarts the background fetch of the document list for the current matter and folder. It
    ''' exits early when NeedToRefresh says the data is current. Both threaded fetchers held in
    ''' Threaders are released before a new one starts. Their Finished handlers are removed first,
    ''' so a fetch finishing late cannot write into the list being rebuilt.
    ''' </summary>
    Public Sub RefreshDocumentList()
        If NeedToRefresh(oMainWindow.moCurrentMatter.MatterCode, mnCurrentDocFolder) = False Then Exit Sub

        If Not Threaders.moTDCP Is Nothing Then
            RemoveHandler Threaders.moTDCP.Finished, AddressOf moTDCP_Finished
            Try
                Threaders.moTDCP.Dispose()
            Catch
            End Try
            Threaders.moTDCP = Nothing
        End If

        If Not Threaders.moTDCPRefresh Is Nothing Then
            RemoveHandler Threaders.moTDCPRefresh.Finished, AddressOf moTDCPRefresh_Finished
            Try
                Threaders.moTDCPRefresh.Dispose()
            Catch ex As Exception
            End Try
            Threaders.moTDCPRefresh = Nothing
        End If

        ' Clearing ItemsSource empties the grid immediately while the new fetch runs.
        grdDocuments58.ItemsSource = Nothing

        gWait.Visibility = Windows.Visibility.Collapsed
        ' Invoking an empty delegate at Render priority waits until queued layout and render work
        ' has run, so the cleared grid is drawn before the fetch begins.
        Me.Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)

        ' mnLastTrackReferenceSelected is passed along so the fetcher knows which document was
        ' last selected.
        Threaders.moTDCPRefresh = New ThreadedDocumentPage(oMainWindow.moCurrentMatter.MatterCode, mnCurrentDocFolder, mnLastTrackReferenceSelected)

        ' mbFullFetch is a one-shot request. It is reset as soon as it is applied, so only this
        ' refresh asks for the full page.
        If mbFullFetch = True Then
            mbFullFetch = False
            Threaders.moTDCPRefresh.GetFullPage = True
        End If

        gWait.Visibility = Windows.Visibility.Visible
        ' Settings are applied and the Finished handler attached before Start, so the completion
        ' event cannot be missed.
        SETTDCPSettings(Threaders.moTDCPRefresh)

        AddHandler Threaders.moTDCPRefresh.Finished, AddressOf moTDCPRefresh_Finished
        Threaders.moTDCPRefresh.Start()

    End Sub

    Private Sub m_oME_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles HostWindow.SizeChanged
        ' Limits the preview column to the host window width minus 725, floored at zero. A
        ' 1200-wide window allows at most 475; a 600-wide window allows 0.
        gPageColumnPreview.MaxWidth = Math.Max(0, HostWindow.ActualWidth - 725)
    End Sub

#End Region

    Private Sub cmCompareWithWord_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CompareWithWord()
    End Sub

    Private Sub cmCompareWithWorkshare_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CompareWithWorkshare()
    End Sub

    Private Sub cmCompareWithLitera_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CompareWithLitera()
    End Sub


#Region "Copy Documents To"

    Private Sub cmCopyDocs_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Builds the copy list from the current grid selection. The paste handlers below read it
        ' back through the clipboard.
        DocumentListItem.CreateCopyList(grdDocuments58.SelectedItems)
    End Sub

    Private Sub cmCopyDocPath_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Copies a path only for a single selected row. TryCast leaves oDoc Nothing for any other
        ' row type, so the clipboard is left alone in that case.
        If grdDocuments58.SelectedItems IsNot Nothing AndAlso grdDocuments58.SelectedItems.Count = 1 Then
            Dim oDoc As DocumentListItem = Nothing
            oDoc = TryCast(grdDocuments58.SelectedItem, DocumentListItem)
            If Not oDoc Is Nothing Then
                Clipboard.Clear()
                Clipboard.SetText(oDoc.FilePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected documents into another matter chosen through the matter search dialog.
    ''' The copy list is built first, then CopyDocuments reads it from the clipboard. Afterwards the
    ''' page is reset and reloaded for the current matter.
    ''' </summary>
    Private Sub cmCopyDocsToCase_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim oReturnMatterSummary As KHWPFMatSearch.MatterListEntry
        DocumentListItem.CreateCopyList(grdDocuments58.SelectedItems)
        ' Timers are stopped before the modal search opens, so background ticks do not run while
        ' the dialog is up.
        oMainWindow.KillMyTimers(True)
        oReturnMatterSummary = Nothing
        DoMatterSearch(Window.GetWindow(Me), oReturnMatterSummary)
        ' A cancelled search leaves oReturnMatterSummary Nothing, and nothing is copied.
        If Not oReturnMatterSummary Is Nothing Then
            DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject, oReturnMatterSummary.Matter, DocumentListItem.GoToWhere.DocManager, String.Empty)
            SetCurrentMatterAndFormFields(oMainWindow.moCurrentMatter.MatterCode)
            InitialPageLoad()
        End If
    End Sub

    ''' <summary>
    ''' Pastes clipboard documents into the diary action of the single selected row. Rows with
    ''' ActionID 0 have no action and are ignored. The document class defaults to "GEN" unless a
    ''' stored user setting overrides it.
    ''' </summary>
    Private Sub cmPasteDocsToAction_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim sProposedActionSubject As String = ""
        Dim nProposedAction As Integer
        If grdDocuments58.SelectedItems IsNot Nothing AndAlso grdDocuments58.SelectedItems.Count = 1 Then
            Dim oDoc As DocumentListItem = DirectCast(grdDocuments58.SelectedItem, DocumentListItem)
            If oDoc.ActionID = 0 Then Exit Sub
            If Not oDoc Is Nothing AndAlso oDoc.ActionID <> 0 Then
                sProposedActionSubject = oDoc.Subject
                nProposedAction = oDoc.ActionID
            End If


            Dim sDocClass As String = "GEN"
            Dim bAsk As Boolean = False
            Dim bChecked As Boolean = False
            Dim oData As DataSet = Nothing
            ' Any failure or empty result while reading either user setting abandons the paste
            ' entirely, rather than guessing a class.
            Try
                oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTADocClassPicked")
            Catch
                Exit Sub
            End Try
            If oData Is Nothing Then Exit Sub

            If oData.Tables.Count = 0 Then
                oData.Dispose()
                oData = Nothing
                Exit Sub
            End If

            If oData.Tables(0).Rows.Count > 0 Then sDocClass = oData.Tables(0).Rows(0).Item("Value").ToString

            oData.Dispose()
            oData = Nothing

            Try
                oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTADocClassAsk")
            Catch
                Exit Sub
            End Try
            If oData Is Nothing Then Exit Sub

            If oData.Tables.Count = 0 Then
                oData.Dispose()
                oData = Nothing
                Exit Sub
            End If

            If oData.Tables(0).Rows.Count > 0 Then
                Dim sTmp As String = oData.Tables(0).Rows(0).Item("Value").ToString
                ' A stored "False" for the ask setting sets bAsk, and the documents are then
                ' pasted straight away with the saved class. Any other value, or no row at all,
                ' leads to the class selection dialog.
                If sTmp = "False" Then bAsk = True
            End If
            oData.Dispose()
            oData = Nothing

            ' In the dialog branch bAsk starts False. The settings are saved only if the dialog
            ' call changes bAsk.
            If bAsk Then
                DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject(), nProposedAction, DocumentListItem.GoToWhere.CaseDiary, sDocClass)
            Else
                Dim oButtons As New List(Of String)
                Dim nAnswer As Integer

                oButtons.Add(ResCode.GetResourceString("PasteDocumentsAction"))
                oButtons.Add(KHSkin.GetResourceString("CancelButton"))

                ' A result of 1 means the first button, the paste button, was pressed. Cancel or
                ' closing the dialog gives any other value, and nothing is pasted.
                nAnswer = ShowMessageWithDocumentClassSelector(Window.GetWindow(Me),
                                                               ResCode.GetResourceString("PasteDocumentsActionQuestion", oMainWindow.moCurrentMatter.MatterDescription, sProposedActionSubject, CaseLabel),
                                                               ResCode.GetResourceString("PasteDocumentsQuestionHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 1, False, True, bChecked, bAsk, False, sDocClass)

                'Action selection then continue  
                If nAnswer = 1 Then

                    'If checkbox is check then set database settings value of DontAskOnPaste to False and save new doc class to UserSettings.
                    If bAsk Then

                        ' Storing "False" makes later pastes skip the dialog. The class chosen
                        ' here is stored as the default for those pastes.
                        DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTADocClassAsk", "False")
                        DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTADocClassPicked", sDocClass)

                    End If

                    DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject(), nProposedAction, DocumentListItem.GoToWhere.CaseDiary, sDocClass)

                End If


            End If


        End If
    End Sub

    ''' <summary>
    ''' Same flow as the action paste, but it uses the PTC settings pair and targets the current
    ''' matter's documents instead of a diary action. It needs no grid selection.
    ''' </summary>
    Private Sub cmPasteDocsToCase_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim sDocClass As String

        Dim bAsk As Boolean = False
        Dim bChecked As Boolean = False
        Dim oData As DataSet = Nothing
        ' "GEN" is used only when no row exists for the picked-class setting.
        sDocClass = "GEN"
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassPicked")
        Catch
            Exit Sub
        End Try
        If oData Is Nothing Then Exit Sub

        If oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If

        If oData.Tables(0).Rows.Count > 0 Then sDocClass = oData.Tables(0).Rows(0).Item("Value").ToString

        oData.Dispose()
        oData = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassAsk")
        Catch
            Exit Sub
        End Try
        If oData Is Nothing Then Exit Sub

        If oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Exit Sub
        End If

        If oData.Tables(0).Rows.Count > 0 Then
            Dim sTmp As String = oData.Tables(0).Rows(0).Item("Value").ToString
            ' As in the action paste, a stored "False" means the class dialog is skipped.
            If sTmp = "False" Then bAsk = True
        End If
        oData.Dispose()
        oData = Nothing

        If bAsk Then
            DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject(), oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.DocManager, sDocClass)
        Else
            Dim oButtons As New List(Of String)
            Dim nAnswer As Integer

            oButtons.Add(ResCode.GetResourceString("PasteDocumentsCase", CaseLabel))
            oButtons.Add(KHSkin.GetResourceString("CancelButton"))

            ' The same dialog and answer rule apply here: 1 is the paste button, anything else
            ' cancels.
            nAnswer = ShowMessageWithDocumentClassSelector(Window.GetWindow(Me),
                                                           ResCode.GetResourceString("PasteDocumentsCaseQuestion", oMainWindow.moCurrentMatter.MatterDescription, CaseLabel),
                                                           ResCode.GetResourceString("PasteDocumentsQuestionHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 1, False, True, bChecked, bAsk, False, sDocClass)
            'Action selection then continue 
            If nAnswer = 1 Then

                'If checkbox is check then set database settings value of DontAskOnPaste to False and save new doc class to UserSettings.
                If bAsk Then

                    ' Saved only when the dialog call changed bAsk from False, so declining to
                    ' remember leaves the stored settings as they were.
                    DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassAsk", "False")
                    DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassPicked", sDocClass)

                End If

                DocumentListItem.CopyDocuments(Clipboard.GetText, Clipboard.GetDataObject(), oMainWindow.moCurrentMatter.MatterCode, DocumentListItem.GoToWhere.DocManager, sDocClass)

            End If


        End If

    End Sub


#End Region

#Region "Import Menu Items"
    Private Sub cmImportCSV_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        LoadCSVFiles()
    End Sub
    ''' <summary>
    ''' Lets the user pick a single .csv file, reads it into a DataTable and opens the import dialog
    ''' for its rows. The page reloads only if the import dialog returns True. All exceptions are
    ''' logged rather than shown.
    ''' </summary>
    Private Sub LoadCSVFiles()
        Try

            BrowseFiles = New System.Windows.Forms.OpenFileDialog
            BrowseFiles.Filter = "txt files (*.csv)|*.csv"
            BrowseFiles.Multiselect = False
            BrowseFiles.FilterIndex = 1
            BrowseFiles.RestoreDirectory = True
            If BrowseFiles.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                selectedFileName = BrowseFiles.SafeFileName
                ' The folder is everything before the last backslash, so "C:\Data\list.csv" yields
                ' "C:\Data". The text driver below needs the folder and the file name separately.
                selectedFolder = BrowseFiles.FileName.Substring(0, BrowseFiles.FileName.LastIndexOf("\"))
                dtImportAttachments = GetCsvData(selectedFolder, selectedFileName)
                ' An empty file produces no rows and a message asking the user to choose documents
                ' instead of opening the import dialog.
                If dtImportAttachments.Rows.Count > 0 Then

                    Dim oDlg As DocManagerImportFromCSV = New DocManagerImportFromCSV(dtImportAttachments, selectedFolder, False)
                    oDlg.Owner = Window.GetWindow(Me)
                    If oDlg.ShowDialog() = True Then
                        InitialPageLoad()
                    End If
                Else
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkin.GetResourceString("OkButton"))

                    ShowMessage(Window.GetWindow(Me), "Please select documents to Import.", CaseLabel & " Document", MessageDialog.IconType.Question,
                               oButtons, Nothing, 1)

                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Get CSV Data"
    'public function to get csv file data
    Private Function GetCsvData(strFolderPath As String, strFileName As String) As DataTable
        'open the connection for the required folder
        Dim oBuilder As New OleDb.OleDbConnectionStringBuilder()
        ' The Jet text driver treats the folder as the database and each file in it as a table, so
        ' DataSource is the folder and the file name becomes the table name in the query.
        oBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
        ' A Nothing folder becomes an empty data source.
        oBuilder.DataSource = If(strFolderPath, "")
        oBuilder("Extended Properties") = "Text"
        Dim strConntext As String = oBuilder.ConnectionString
        Dim objConn As New OleDb.OleDbConnection(strConntext)
        Dim objAdp As OleDb.OleDbDataAdapter

        Try
            objConn.Open()
            ' Doubling any "]" in the file name keeps it inside the bracketed identifier, so a
            ' name such as "a]b.csv" is queried as [a]]b.csv].
            Dim objCmdSelect As New OleDb.OleDbCommand("SELECT * FROM [" & strFileName.Replace("]", "]]") & "]", objConn)
            objAdp = New OleDb.OleDbDataAdapter With {.SelectCommand = objCmdSelect}
            Dim objDS As New DataSet
            objAdp.Fill(objDS)
            objAdp.Dispose()
            ' Only the first table is returned. Any failure returns Nothing, and the Finally block
            ' closes the connection on both paths.
            Return objDS.Tables(0)
        Catch
            Return Nothing
        Finally
            objConn.Close()
        End Try

    End Function
#End Region

End Class
