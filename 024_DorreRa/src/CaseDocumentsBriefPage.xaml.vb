' Hosts the brief maintenance page for a case's documents: a list of brief sections beside a
' documents grid, with a preview that is docked in a page column, floated in a separate dialog, or
' hidden. ReloadPage branches on the page's visibility. When the page is shown it prepares a temp
' folder and the DocumentProcessor, subscribes to matter changes, restores the preview and pin
' layout from the app registry key, and then opens the brief. When hidden it unsubscribes and
' writes the preview layout back. Dispose repeats that save and teardown, and also releases the
' processor, the preview control and the temp subfolder.
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Grid
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Linq

Partial Public Class CaseDocumentsBriefPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Reused across shows and released only in Dispose, which stops its timers before disposing
    ''' it.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor

    ''' <summary>
    ''' Captured each time the page is shown, so its SizeChanged can resize the section list; it is
    ''' cleared on hide and dispose, which detaches that WithEvents handler.
    ''' </summary>
    Private WithEvents OwnerWindow As Window

    ''' <summary>
    ''' Kept so that NewMatterSelected can be unsubscribed when the page hides or is disposed.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector
    Public Property oBrief As BriefInfo
    ''' <summary>
    ''' Saved as CaseDocumentsBriefPagePreviewVisible ("False" when True) on both hide and dispose.
    ''' </summary>
    Private mbPreviewHidden As Boolean
    ''' <summary>
    ''' Not Nothing only while the preview floats in its own dialog; the save logic treats its
    ''' presence as the undocked state.
    ''' </summary>
    Private WithEvents moPreviewDialog As PreviewDialog ' Preview Dialog widget

    Private msTempFolder As String
    ''' <summary>
    ''' True only while ReloadPage restores the layout and opens the brief.
    ''' </summary>
    Private mbLoading As Boolean
    Private WithEvents mdtProcessDocument As Forms.Timer
    Private mbFixSectionDocumentsGrouping As Boolean
    Private mbSectionListPinned As Boolean
    ''' <summary>
    ''' Whenever this is not Nothing, the section context menu offers Paste.
    ''' </summary>
    Private moCopyList As List(Of BriefDocInfo)


#Region " IDisposable Support "
    ''' <summary>
    ''' Guards against a second teardown; it is set even when Dispose is called with disposing
    ''' False.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' Detached first, so that emptying the grid selection further down does not
                    ' reach gSectionDocuments_SelectionChanged.
                    RemoveHandler gSectionDocuments.SelectionChanged, AddressOf gSectionDocuments_SelectionChanged
                Catch
                End Try

                Try
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try

                gSectionDocuments_Search.StoreCurrentView()
                If moDocumentProcessor IsNot Nothing Then
                    ' Timers are stopped before Dispose so that none fires against a released
                    ' processor.
                    moDocumentProcessor.KillMyTimers(True)
                    moDocumentProcessor.Dispose()
                    moDocumentProcessor = Nothing
                End If
                Dim oSettingsKey = RegCode.GetAppRegistryKey()
                Try
                    If m_oMatterSelector IsNot Nothing Then RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                Catch
                End Try
                If m_oMatterSelector IsNot Nothing Then m_oMatterSelector = Nothing
                If OwnerWindow IsNot Nothing Then OwnerWindow = Nothing
                ' Visibility is saved in every dock mode so that ReloadPage can restore it.
                If mbPreviewHidden = True Then
                    oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "False")
                Else
                    oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "True")
                End If

                ' A live dialog means the preview is floating. It is recorded as undocked only
                ' while visible, so a hidden preview keeps its earlier dock flag; then the
                ' selection is emptied and the dialog is closed and disposed.
                If moPreviewDialog IsNot Nothing Then
                    If mbPreviewHidden = False Then
                        oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewDocked", "False")
                    End If
                    ' now we need to service the selected items so we don't get another update in the future with the dialog becoming docked and trying to reshow the preview dialog
                    While gSectionDocuments.SelectedItems.Count > 0
                        gSectionDocuments.SelectedItems.Remove(gSectionDocuments.SelectedItems(0))
                    End While
                    Try
                        moPreviewDialog.Close()
                    Catch
                    End Try
                    If moPreviewDialog IsNot Nothing Then
                        Try
                            moPreviewDialog.Dispose()
                        Catch
                        End Try
                    End If

                    moPreviewDialog = Nothing
                Else
                    If mbPreviewHidden = False Then
                        ' Column 1 of gPage holds the docked preview; its width is read back
                        ' through RegCode.GetPreviewWidth on the next show.
                        oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewWidth", gPage.ColumnDefinitions(1).Width.ToString)
                        oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewDocked", "True")
                    End If
                End If
                pvPreview.Dispose()
                ' Removes the KHDocBriefPage temporary subfolder.
                ClearTempSubfolder("KHDocBriefPage")

            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Managed teardown runs here, and finalization is suppressed because nothing remains for a
        ' finalizer to do.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Reapplies the current user's access rules to this page's controls.
        CurrentUser.SetControlAccess(Me)
    End Sub

    Private Shared bLoadedBefore As Boolean = False

    ''' <summary>
    ''' Serves both show and hide by branching on Visibility, so it must be called after Visibility
    ''' has changed.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        Dim oSettingsKey = RegCode.GetAppRegistryKey()

        Me.tbBriefTitle.Text = oBrief.TITLE

        If Me.Visibility = Windows.Visibility.Visible Then

            ' A new temp folder is made on each show and handed to the processor.
            msTempFolder = CreateATempFolder(False)
            OwnerWindow = Window.GetWindow(Me)

            ' The processor is created once; its matter code is refreshed on every show and on a
            ' matter change in m_oMatterSelector_NewMatterSelected.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
            End If
            moDocumentProcessor.MatterCode = oMainWindow.moCurrentMatter.MatterCode
            moDocumentProcessor.OwnerWindow = OwnerWindow

            moDocumentProcessor.msTempFolder = msTempFolder

            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector

            Try
                If m_oMatterSelector IsNot Nothing Then
                    ' Removing before adding keeps exactly one subscription however often the page
                    ' is shown; removing a handler that is not attached has no effect.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            mbLoading = True

            ' Missing keys default to visible and docked. When visible is "False", the ribbon Show
            ' Preview box is unchecked and the preview is hidden. Otherwise the box is checked,
            ' and the preview either floats through DockToggle or its column is sized from the
            ' saved width.
            If oSettingsKey.GetValue("CaseDocumentsBriefPagePreviewVisible", "True") = "False" Then
                oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = False
                HidePreview()
            Else
                oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = True
                If oSettingsKey.GetValue("CaseDocumentsBriefPagePreviewDocked", "True") = "False" Then
                    DockToggle()
                Else
                    ShowPreviewColumn(RegCode.GetPreviewWidth(oSettingsKey, "CaseDocumentsBriefPagePreviewWidth"))
                End If
            End If

            ' Unpinned by default. Pinning shows the section list permanently and hides the
            ' expander; unpinned leaves the list's visibility as it is and shows the expander.
            If oSettingsKey.GetValue("CaseDocumentsBriefPageSectionListPinned", "False") = "True" Then
                gBriefMaintenanceListPinImage.Source = ResCode.GetPNGBitmapImage("PinOn11", Globalization.CultureInfo.CurrentCulture.Name)
                gBriefMaintenanceListPin.ToolTip = ResCode.GetResourceString("AutoHideBriefSections")
                gBriefMaintenanceList.Visibility = Windows.Visibility.Visible
                gBriefMaintenanceExpander.Visibility = Windows.Visibility.Hidden
                mbSectionListPinned = True
            Else
                gBriefMaintenanceListPinImage.Source = ResCode.GetPNGBitmapImage("PinOff11", Globalization.CultureInfo.CurrentCulture.Name)
                gBriefMaintenanceListPin.ToolTip = ResCode.GetResourceString("AutoHideBriefSectionsOff")
                mbSectionListPinned = False
                gBriefMaintenanceExpander.Visibility = Windows.Visibility.Visible
            End If

            ' Runs last, after the processor, the matter handler and the layout are ready.
            OpenBrief(False, True)

            mbLoading = False

        Else
            ' Mirrors the save logic in Dispose, but keeps the processor and the temp folder for
            ' the next show.
            OwnerWindow = Nothing
            Try
                If m_oMatterSelector IsNot Nothing Then RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
            Catch
            End Try
            m_oMatterSelector = Nothing

            If mbPreviewHidden = True Then
                oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "False")
            Else
                oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewVisible", "True")
            End If

            If moPreviewDialog IsNot Nothing Then
                If mbPreviewHidden = False Then
                    oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewDocked", "False")
                End If
                ' now we need to service the selected items so we don't get another update in the future with the dialog becoming docked and trying to reshow the preview dialog
                While gSectionDocuments.SelectedItems.Count > 0
                    gSectionDocuments.SelectedItems.Remove(gSectionDocuments.SelectedItems(0))
                End While
                Try
                    moPreviewDialog.Close()
                Catch
                End Try
                moPreviewDialog.Dispose()
                moPreviewDialog = Nothing
            Else
                If mbPreviewHidden = False Then
                    oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewWidth", gPage.ColumnDefinitions(1).Width.ToString)
                    oSettingsKey.SetValue("CaseDocumentsBriefPagePreviewDocked", "True")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only while the page is visible and a selector is held. It switches the main window to
    ''' the CaseDocuments view on the Home tab, then gives the processor the current matter's code.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)
        Dim oWnd As DatabaseWindow

        If m_oMatterSelector IsNot Nothing Then
            If Me.Visibility = Windows.Visibility.Visible Then
                NewMatterSelected()
                oWnd = oMainWindow
                oWnd.MainCenterForm.GetCaseDocumentsPage()
                oWnd.MainRibbonBar.grbHome.SetView("CaseDocuments")
                oWnd.MainRibbonBar.SetCurrentTab("Home")
                oWnd.MainRibbonBar.Visibility = Windows.Visibility.Visible
                If moDocumentProcessor IsNot Nothing Then
                    moDocumentProcessor.MatterCode = oMainWindow.moCurrentMatter.MatterCode
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stops and drops the page's own timer, then stops the processor's timers, always passing
    ''' True.
    ''' </summary>
    Private Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If mdtProcessDocument IsNot Nothing Then
            Try
                mdtProcessDocument.Stop()
            Catch ex As Exception

            End Try
            Try
                mdtProcessDocument = Nothing
            Catch ex As Exception

            End Try
        End If
        If moDocumentProcessor IsNot Nothing Then
            moDocumentProcessor.KillMyTimers(True)
        End If
    End Sub

    Private Sub SetBriefMaintenanceListViewColumns()
        If gBriefMaintenanceList.Visibility = Windows.Visibility.Visible Then
            ' OwnerWindow must be set, which ReloadPage does on show. The list is capped at half
            ' of the window height minus 100; for example, a 900-high window gives (900 - 100) / 2
            ' = 400.
            Dim nMaxHeight As Integer = CInt((OwnerWindow.Height - 100) / 2)
            lvBriefMaintenance.MaxHeight = nMaxHeight

            ' If the list has not been laid out yet, pending UI messages are pumped once; if the
            ' width is still 0, the column is left as it is.
            If (lvBriefMaintenance.ActualWidth = 0.0) Then
                FWDoEvents()
            End If
            If (lvBriefMaintenance.ActualWidth <> 0.0) Then
                ' Reserves 28 px when a vertical scroll bar shows and 10 px otherwise, for both
                ' the pin margin and the section column; for example, a width of 300 with a scroll
                ' bar gives a column of 272.
                If (WPFControlHelper.IsListviewVerticalScrollBarVisible(lvBriefMaintenance)) Then
                    gBriefMaintenanceListPin.Margin = New Thickness(0, 6, 28, 0)
                    lvBM_Section.Width = (lvBriefMaintenance.ActualWidth - 28)
                Else
                    gBriefMaintenanceListPin.Margin = New Thickness(0, 6, 10, 0)
                    lvBM_Section.Width = (lvBriefMaintenance.ActualWidth - 10)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every resize of the owner window reruns the section list sizing.
    ''' </summary>
    Private Sub m_oME_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles OwnerWindow.SizeChanged
        SetBriefMaintenanceListViewColumns()
    End Sub

    Private Sub lvBriefMaintenance_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles lvBriefMaintenance.ContextMenuOpening
        Globals.StopGrabbing()

        ' The menu is rebuilt on every opening, starting from Add alone, and items are revealed as
        ' the selection allows.
        cmSName.Visibility = Windows.Visibility.Collapsed
        cmSDelete.Visibility = Windows.Visibility.Collapsed
        cmSProperties.Visibility = Windows.Visibility.Collapsed
        cmSAdd.Visibility = Windows.Visibility.Visible
        cmSToggle.Visibility = Windows.Visibility.Collapsed

        cmMoveSTop.Visibility = Windows.Visibility.Collapsed
        cmMoveSUp.Visibility = Windows.Visibility.Collapsed
        cmMoveSDown.Visibility = Windows.Visibility.Collapsed
        cmMoveSBottom.Visibility = Windows.Visibility.Collapsed
        cmSPaste.Visibility = Windows.Visibility.Collapsed

        ' For a closed matter the menu is suppressed entirely.
        If oMainWindow.moCurrentMatter.Closed = True Then
            lvBriefMaintenance.ContextMenu.IsOpen = False
            e.Handled = True
            Exit Sub
        End If

        ' Exactly one selected item is needed; with none or several, only Add remains.
        If lvBriefMaintenance.SelectedItems IsNot Nothing AndAlso lvBriefMaintenance.SelectedItems.Count = 1 Then
            Dim oBriefSection As BriefSectionItem = Nothing
            Try
                ' A failed cast is swallowed, and the menu stays at Add.
                oBriefSection = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
            Catch
            End Try
            If oBriefSection Is Nothing Then Exit Sub

            ' Paste depends only on the copy list, so it also appears for a section whose
            ' SectionID is 0.
            If moCopyList IsNot Nothing Then
                cmSPaste.Visibility = Windows.Visibility.Visible
            End If

            ' A SectionID of 0 gets no section commands, only Add and possibly Paste.
            If oBriefSection.SectionID <> 0 Then

                ' The toggle text offers the opposite of the section's current cover or main role.
                If oBriefSection.IsCoverPage = True Then
                    cmSToggle.Header = ResCode.GetResourceString("MakeSectionMain", oBriefSection.Section)
                    cmSToggle.ToolTip = ResCode.GetResourceString("MakeSectionMainTT", oBriefSection.Section)
                Else
                    cmSToggle.Header = ResCode.GetResourceString("MakeSectionCover", oBriefSection.Section)
                    cmSToggle.ToolTip = ResCode.GetResourceString("MakeSectionCoverTT", oBriefSection.Section)
                End If
                cmSToggle.Visibility = Windows.Visibility.Visible

                cmSDelete.Header = ResCode.GetResourceString("DeleteSection", {oBriefSection.Section})
                cmSDelete.Visibility = Windows.Visibility.Visible
                cmSName.Visibility = Windows.Visibility.Visible
                cmSProperties.Visibility = Windows.Visibility.Visible

                cmMoveSTop.Visibility = Windows.Visibility.Visible
                cmMoveSUp.Visibility = Windows.Visibility.Visible
                cmMoveSDown.Visibility = Windows.Visibility.Visible
                cmMoveSBottom.Visibility = Windows.Visibility.Visible

            End If

        End If


    End Sub

    Private Sub lvBriefMaintenance_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lvBriefMaintenance.MouseMove
        'hmm this gets called lots and lots, but doesn't do anything now (we removed the search code that was here)
    End Sub


End Class
