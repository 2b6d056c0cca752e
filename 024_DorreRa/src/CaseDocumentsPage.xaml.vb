' Shows the current matter's documents in a DevExpress grid, with a document folder tree and a PDF
' preview pane whose zoom, docking, visibility and width are kept in the application registry key.
' The constructor maps grid columns to sort and filter nodes, restores zoom settings and
' subscribes to matter changes. When the page becomes visible, ReloadPage or a new matter
' selection starts a one-shot timer; its tick calls InitialPageLoad. InitialPageLoad replaces any
' earlier background ThreadedDocumentPage with a new one, copies the search, filters and sort into
' it through SETTDCPSettings, and starts it. When the page is hidden, ReloadPage saves the preview
' state and closes any floating preview dialog.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data.Filtering
Imports KHPreviewControl
Imports System.Management
Imports KHLitera.WOPIHost.Azure

Partial Public Class CaseDocumentsPage
	Inherits System.Windows.Controls.UserControl
	Implements ICenterForm, IDisposable

	''' <summary>
	''' One-shot flag: the next InitialPageLoad asks its loader for the full page, then resets this
	''' to False.
	''' </summary>
	Private mbFullFetch As Boolean = False

	''' <summary>
	''' If any of these three has a value (non-zero or non-empty), dtInitialLoad_Tick starts
	''' dtSelectDocument after the page load begins.
	''' </summary>
	Public PreselectTrackReference As Integer = 0
	Public PreselectAction As Integer = 0
	Public PreselectIMDocID As String = String.Empty

	''' <summary>
	''' Zero means the "All" folder (see SetCurrentFolder); the value is passed to the loader and to
	''' the pinned folder tree.
	''' </summary>
	Private mnCurrentDocFolder As Integer = 0

	''' <summary>
	''' The eight columns of this table are added at the end of the constructor.
	''' </summary>
	Private DocumentSynTable As New DataTable()
	Private DocumentSync As New DataSet()
	''' <summary>
	''' Holds the column header filters and sort for the grid; SETTDCPSettings copies them into
	''' every loader.
	''' </summary>
	Private WithEvents moDBSortingAndFilteringHandler As DBSortingAndFilteringHandler = New DBSortingAndFilteringHandler()

	' documents screen remembers the last matter it displayed
	' documents screen's last-selected precedent client-matter
	' if msLastCaseviewed = msLastClientViewed, this is the last-selected docfolderid
	' remember if we 'refetched' the tracking screen recently

	Public Sub New()

		' Clears the page's temp subfolder before the page is built.
		Globals.ClearTempSubfolder("KHCaseDocsPage")

		CheckDocumentProcessor()

		' This call is required by the designer.
		InitializeComponent()

		' With an Azure handler configured, the file path column is hidden and left out of the
		' column chooser, but sorting and grouping stay allowed; the same settings are applied
		' again after a view reset in ReloadPage and on each matter change.
		If [String].IsNullOrEmpty(Globals.AzureHandler) = False Then
			colDocumentFilePath.Visible = False
			colDocumentFilePath.ShowInColumnChooser = False
			colDocumentFilePath.AllowSorting = DevExpress.Utils.DefaultBoolean.[True]
			colDocumentFilePath.AllowGrouping = DevExpress.Utils.DefaultBoolean.[True]
		End If

		' Each AddColumnNode takes a grid field name plus two node names. SETTDCPSettings later
		' reads back these same field names with KHColumnHeaderFilter, so a new filterable column
		' needs an entry here and there.
		moDBSortingAndFilteringHandler.OwnerGrid = "CaseDocumentsPage_grdDocuments58"
		moDBSortingAndFilteringHandler.DefaultSortColumnName = "khDiaryDate"
		moDBSortingAndFilteringHandler.AddColumnNode("khDiaryDate", "DiaryDates", "DiaryDate")
		moDBSortingAndFilteringHandler.AddColumnNode("khDocumentDate", "DocumentDates", "DocumentDate")
		moDBSortingAndFilteringHandler.AddColumnNode("khDocumentType", "Types", "Type")
		moDBSortingAndFilteringHandler.AddColumnNode("khAttachments", "Attachments", "Attachments")
		moDBSortingAndFilteringHandler.AddColumnNode("khDocClass", "DocClasses", "DocumentClass")
		moDBSortingAndFilteringHandler.AddColumnNode("khFolderSetting", "FolderSetting", "FolderSetting")
		moDBSortingAndFilteringHandler.AddColumnNode("khSource", "DocumentSources", "DocumentSource")
		moDBSortingAndFilteringHandler.AddColumnNode("khPrecedent", "Names", "Name")

		' The table view's VisibleColumns is a dependency property, so a property descriptor is
		' used to be told when it changes. ScrollChanged is a routed event raised by the grid's
		' inner ScrollViewer, so it is added on the grid itself.
		VisibilityChangedDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(DevExpress.Xpf.Grid.GridViewBase.VisibleColumnsProperty, grdDocuments58TableView.[GetType]())
		VisibilityChangedDescriptor.AddValueChanged(grdDocuments58TableView, AddressOf moVCPD_ValueChanged)
		grdDocuments58.AddHandler(ScrollViewer.ScrollChangedEvent, New ScrollChangedEventHandler(AddressOf gDocuments_ScrollChanged))

#Region "Preview"

		Dim bPDFZoomFit As Boolean = True
		Dim oVersionKey As RegistryKey = RegCode.GetAppRegistryKey()

		' We use this to remember the document zoom settings.
		Try
			' A missing value reads as "True". If the stored text is not a Boolean, fit-to-width
			' is kept.
			If Not Boolean.TryParse(oVersionKey.GetValue("CaseDocumentsPageZoomFit", "True"), bPDFZoomFit) Then bPDFZoomFit = True
			pvPreview.PDFFitToWidth = bPDFZoomFit
		Catch
			' In case the registry key has a silly value let's recover by setting it to automatic zoom.
			bPDFZoomFit = True
			pvPreview.PDFFitToWidth = bPDFZoomFit
		End Try

		' A stored factor is used only when fit-to-width is off. For example, a stored "150" sets
		' a zoom of 150, while "abc" fails TryParse and falls back to fit-to-width.
		If bPDFZoomFit = False Then
			Dim dPDFZoomFactor As Double = 100.0
			Try
				If Double.TryParse(oVersionKey.GetValue("CaseDocumentsPageZoomFactor", "100"), dPDFZoomFactor) Then
					' For a Double, Nothing is 0, so a stored "0" also falls back to fit-to-width
					' and never becomes a zero zoom.
					If dPDFZoomFactor <> Nothing Then
						pvPreview.PDFZoomFactor = dPDFZoomFactor
					Else
						pvPreview.PDFFitToWidth = True
					End If
				Else
					pvPreview.PDFFitToWidth = True
				End If
			Catch
				'in case the registry key has a silly value let's recover by setting it to automatic zoom.
				pvPreview.PDFFitToWidth = True
			End Try
		End If
		' Each zoom change made in the preview is written back to the registry by
		' PDFZoomSettingChanged.
		AddHandler pvPreview.PDFZoomSettingChanged, New KHPreviewControl.PreviewControl.PDFZoomSettingChangedEventHandler(AddressOf PDFZoomSettingChanged)

#End Region

		' Event handler to check for a new matter having been selected. We need to update the documents page with the current matter information.
		AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged

		dfControl.DefaultRootName = Globals.DocFolderDefaultRootName

		mbLoading = True

		grdDocuments58_Search.oGrid = grdDocuments58
		grdDocuments58_Search.oOwner = Me
		AdvancedSearcher = New AdvancedDocumentSearchPanel()
		AddHandler AdvancedSearcher.CanShowWordList, AddressOf AdvancedSearcher_CanShowWordList
		grdDocuments58_Search.SetAdvancedControl(AdvancedSearcher)
		AdvancedSearcher.LoadData()

		DocumentSynTable.Columns.Add("Handler", GetType(String))
		DocumentSynTable.Columns.Add("TrackReference", GetType(Integer))
		DocumentSynTable.Columns.Add("FileName", GetType(String))
		DocumentSynTable.Columns.Add("BriefPath", GetType(String))
		DocumentSynTable.Columns.Add("OldFilePath", GetType(String))
		DocumentSynTable.Columns.Add("NewFilePath", GetType(String))
		DocumentSynTable.Columns.Add("ModifyDate", GetType(DateTime))
		DocumentSynTable.Columns.Add("Version", GetType(Integer))

	End Sub

	''' <summary>
	''' Saves the fit flag as "True" or "False" text, which the constructor reads back with
	''' Boolean.TryParse. The factor is saved only when it is not zero, so a zero factor leaves the
	''' stored value as it was.
	''' </summary>
	Private Sub PDFZoomSettingChanged()

		Dim oVersionKey As RegistryKey = RegCode.GetAppRegistryKey()

		oVersionKey.SetValue("CaseDocumentsPageZoomFit", pvPreview.PDFFitToWidth.ToString())
		If pvPreview.PDFZoomFactor <> Nothing Then
			oVersionKey.SetValue("CaseDocumentsPageZoomFactor", pvPreview.PDFZoomFactor.ToString())
		End If

	End Sub

	''' <summary>
	''' Clears the grid and starts a new background fetch for the current matter and folder; the
	''' grid is filled later through the Finished handler.
	''' </summary>
	Public Sub InitialPageLoad()

		BusyOrNot.SetBusy()

		mbLoading = True

		' When the folder tree is pinned, the folder-change handler is removed before the tree is
		' rebuilt, so building the tree cannot set off a folder change during the load.
		If mbDocFoldersPinned = True Then
			RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
			Globals.FWDoEvents()

			dfControl.SelectionOnlyMode = False
			dfControl.MultiSelectMode = False
			dfControl.IncludeAllNode = True
			dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
			dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.None
			dfControl.FolderID = 0
			dfControl.KeyValue = Globals.oMainWindow.moCurrentMatter.MatterCode

			dfControl.FileSharingEnabled = FileSharingGlobals.FileSharingEnabled

			dfControl.ReloadTreeview()
		End If


		' Earlier loaders are shared through Threaders. Finished is removed before Dispose so that
		' a stale result cannot reach the page. Each step has its own Try, so one failure does not
		' stop the next steps or the reset to Nothing.
		If Not Threaders.moTDCP Is Nothing Then
			Try
				RemoveHandler Threaders.moTDCP.Finished, AddressOf moTDCP_Finished
			Catch
			End Try
			Try
				Threaders.moTDCP.Dispose()
			Catch
			End Try
			Threaders.moTDCP = Nothing
		End If

		If Not Threaders.moTDCPRefresh Is Nothing Then
			Try
				RemoveHandler Threaders.moTDCPRefresh.Finished, AddressOf moTDCPRefresh_Finished
			Catch
			End Try
			Try
				Threaders.moTDCPRefresh.Dispose()
			Catch ex4 As Exception
			End Try
			Threaders.moTDCPRefresh = Nothing
		End If

		' Clearing ItemsSource first stops the grid from showing the previous matter's rows while
		' the new fetch runs.
		Me.grdDocuments58.ItemsSource = Nothing

		gWait.Visibility = Visibility.Collapsed
		' Invoking a no-op at Render priority lets pending layout and rendering run before the new
		' loader is built.
		Me.Dispatcher.Invoke(Sub() Globals.DummySub(), DispatcherPriority.Render)

		' The last selected track reference goes to the loader with the matter and folder.
		Threaders.moTDCP = New ThreadedDocumentPage(Globals.oMainWindow.moCurrentMatter.MatterCode, mnCurrentDocFolder, mnLastTrackReferenceSelected)
		If mbFullFetch = True Then
			mbFullFetch = False
			Threaders.moTDCP.GetFullPage = True
		End If
		gWait.Visibility = Visibility.Visible

		SETTDCPSettings(Threaders.moTDCP)

		' Records which matter and folder were fetched and when, for use by later refresh checks.
		msLastCaseViewed = Globals.oMainWindow.moCurrentMatter.MatterCode
		mnLastDocFolderViewed = mnCurrentDocFolder

		mdLastTimeRefreshed = DateTime.Now

		' The handler is attached before Start, so a fetch that finishes at once still raises it.
		AddHandler Threaders.moTDCP.Finished, AddressOf moTDCP_Finished

		Threaders.moTDCP.Start()

	End Sub

	''' <summary>
	''' Resets the view to the "All" folder, whose ID is 0.
	''' </summary>
	Private Sub SetCurrentFolder()
		tbCurrentFolder.Text = "All"
		mnCurrentDocFolder = 0
	End Sub

	Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext

		CurrentUser.SetControlAccess(Me)

	End Sub

	''' <summary>
	''' Copies the search box text, the eight column header filters and the current sort into the
	''' loader. If the search text cannot be read, the search is empty. With no current sort, SortBy
	''' is empty and SortDown is True.
	''' </summary>
	Private Sub SETTDCPSettings(ByVal oTDCP As ThreadedDocumentPage)

		Dim sMatterCode As String = String.Empty
		Dim sSearch As String = String.Empty

		Try
			sMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
		Catch
		End Try
		Try
			sSearch = grdDocuments58_Search.txtSearch.Text
		Catch
		End Try
		With oTDCP
			.Search = sSearch

			.DiaryDatesRange = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDiaryDate")
			.DocumentDatesRange = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDocumentDate")
			.DocumentTypeFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDocumentType")
			.AttachmentsFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khAttachments")
			.DocClassFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khDocClass")
			.FolderSettingFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khFolderSetting")
			.SourceFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khSource")
			.PrecedentFilter = moDBSortingAndFilteringHandler.KHColumnHeaderFilter("khPrecedent")

			Dim oSort As DBSortingAndFilteringSort = Nothing
			oSort = moDBSortingAndFilteringHandler.GetCurrentSort()
			If oSort IsNot Nothing Then
				.SortBy = oSort.SortBy
				.SortDown = oSort.SortDesc
			Else
				.SortBy = String.Empty
				.SortDown = True
			End If
		End With
	End Sub
	''' <summary>
	''' If a background thread is still running after the please-wait step, the method returns and
	''' leaves the page unchanged.
	''' </summary>
	Public Sub ReloadPage() Implements ICenterForm.ReloadPage

		If Threaders.IsThreading Then
			ThreadingPleaseWait.DoThreadingPleaseWait()
			If Threaders.IsThreading Then
				Exit Sub
			End If
		End If

		Me.grdDocuments58.ItemsSource = Nothing

		Dim oVersionKey As RegistryKey = RegCode.GetAppRegistryKey()

		If Me.Visibility = Visibility.Visible Then

			SetCurrentFolder()

			If Globals.UseDocFolders = True Then
				gDocFolders.Visibility = Visibility.Visible
				gCurrentFolder.Visibility = Visibility.Visible
				' A missing value reads as "False", so the folder tree starts unpinned.
				If oVersionKey.GetValue("CaseDocumentsPageDocFoldersPinned", "False") = "False" Then
					mbDocFoldersPinned = False
					iDocFolderTreeUnPin.Visibility = Visibility.Collapsed
					iDocFolderTreePinSet.Visibility = Visibility.Visible
					SetDocFolderToggle()
				Else
					' In the pinned case, the handler is removed while the tree is set up and the
					' current folder is selected, then added back, so SelectFolderId does not
					' trigger a reload.
					RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged

					mbDocFoldersPinned = True
					iDocFolderTreeUnPin.Visibility = Visibility.Visible
					iDocFolderTreePinSet.Visibility = Visibility.Collapsed
					gDocFolderTree.Visibility = Visibility.Visible
					SetDocFolderToggle()
					Globals.FWDoEvents()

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

				End If
			Else
				gDocFolders.Visibility = Visibility.Collapsed
				gCurrentFolder.Visibility = Visibility.Collapsed
			End If

			' Unpinned views go back to the default layout with filters and sorts reset, and the
			' handler's saved search text is put back into the search box. If pinning is not
			' allowed, the view is forced to pinned and the pin button is hidden.
			If ViewPinningSettings.AllowCaseDocumentsViewPin = True Then
				grdDocuments58_Search.ShowPinButton = True
				grdDocuments58_Search.Pinned = ViewPinningSettings.CaseDocumentsViewPinned
				If grdDocuments58_Search.Pinned = False Then
					grdDocuments58_Search.SetDefaultView()
					If [String].IsNullOrEmpty(Globals.AzureHandler) = False Then
						colDocumentFilePath.Visible = False
						colDocumentFilePath.ShowInColumnChooser = False
						colDocumentFilePath.AllowSorting = DevExpress.Utils.DefaultBoolean.[True]
						colDocumentFilePath.AllowGrouping = DevExpress.Utils.DefaultBoolean.[True]
					End If
					moDBSortingAndFilteringHandler.ResetColumnHeaderFiltersAndSorts()
					Dim sSearchText As String = String.Empty
					Try
						sSearchText = moDBSortingAndFilteringHandler.GetCurrentSearch()
					Catch
					End Try
					If String.IsNullOrEmpty(sSearchText) = False Then
						grdDocuments58_Search.txtSearch.Text = moDBSortingAndFilteringHandler.GetCurrentSearch()
					End If
					grdDocuments58_Search.StoreCurrentView()
				End If
			Else
				grdDocuments58_Search.ShowPinButton = False
				grdDocuments58_Search.Pinned = True
				ViewPinningSettings.CaseDocumentsViewPinned = True
			End If

			' The "email as PDF" menu items are hidden when Outlook already converts to PDF by
			' itself.
			If Globals.OutlookAutomaticallyConvertsToPDF Then
				cmEmailAsPDF.Visibility = Visibility.Collapsed
				cmEmailOriginalAndAsPDF.Visibility = Visibility.Collapsed
			Else
				cmEmailAsPDF.Visibility = Visibility.Visible
				cmEmailOriginalAndAsPDF.Visibility = Visibility.Visible
			End If

			m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
			Try
				If Not m_oMatterSelector Is Nothing Then
					' Removing the handler before adding it keeps ReloadPage from subscribing more
					' than once.
					RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
					AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
				End If
			Catch
			End Try

			' A 1 ms Windows Forms timer delays the load until this method has returned and the
			' message loop runs; dtInitialLoad_Tick does the real load.
			dtInitialLoad = New Windows.Forms.Timer
			dtInitialLoad.Interval = 1
			dtInitialLoad.Enabled = True

#Region "Preview"
			' A missing value reads as "True", so the preview is shown by default.
			If oVersionKey.GetValue("CaseDocumentsPagePreviewVisible", "True") = "False" Then
				Globals.oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = False
				HidePreview()
			Else
				gPreviewToggle.Visibility = Visibility.Collapsed
				gSplitterPreview.Visibility = Visibility.Visible
				pvPreview.Pinned = True
				pvPreview.ShowDockIcon = True
				Globals.oMainWindow.MainRibbonBar.grbHome.chkShowPreview.IsChecked = True
				If oVersionKey.GetValue("CaseDocumentsPagePreviewDocked", "True") = "False" Then
					DockToggle()
				Else
					' Leaves at least 725 px for the grid. The host width is used, or the main
					' window width while the host has not been measured (ActualWidth 0). For
					' example, a host 1500 wide with a stored 900 gives 1500 - 900 = 600 < 725, so
					' the width becomes 775.
					Dim iPreviewWidth As Integer = RegCode.GetPreviewWidth(oVersionKey, "CaseDocumentsPagePreviewWidth")
					CheckDocumentProcessor()
					If Not HostWindow Is Nothing AndAlso Not Globals.oMainWindow Is Nothing Then
						If HostWindow.ActualWidth = 0 Then
							If (Globals.oMainWindow.ActualWidth - iPreviewWidth) < 725 Then
								iPreviewWidth = Globals.oMainWindow.ActualWidth - 725
							End If
						Else
							If (HostWindow.ActualWidth - iPreviewWidth) < 725 Then
								iPreviewWidth = HostWindow.ActualWidth - 725
							End If
						End If
						If Not gPageColumnPreview Is Nothing Then
							gPageColumnPreview.MinWidth = 200
							' Math.Max keeps the width and MaxWidth from going negative when the
							' window is narrower than 725 px.
							gPageColumnPreview.Width = New System.Windows.GridLength(Math.Max(0, iPreviewWidth))
							gPageColumnPreview.MaxWidth = Math.Max(0.0, Globals.oMainWindow.ActualWidth - 725)
						End If
					End If
				End If
			End If
#End Region
		Else
			' In the hidden branch, the selector is unhooked and the preview's visibility is
			' saved. If the preview floats in a dialog, "not docked" is saved, the grid selection
			' is cleared, and the dialog is closed and disposed. If it is docked, its width is
			' saved instead.
			Try
				If Not m_oMatterSelector Is Nothing Then
					RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
				End If
			Catch
			End Try
			m_oMatterSelector = Nothing
			If mbPreviewHidden = True Then
				oVersionKey.SetValue("CaseDocumentsPagePreviewVisible", "False")
			Else
				oVersionKey.SetValue("CaseDocumentsPagePreviewVisible", "True")
			End If
			If Not moPreviewDialog Is Nothing Then
				If mbPreviewHidden = False Then
					oVersionKey.SetValue("CaseDocumentsPagePreviewDocked", "False")
				End If
				If Not Me.grdDocuments58 Is Nothing Then
					If Not Me.grdDocuments58.SelectedItems Is Nothing Then
						Try
							Me.grdDocuments58.UnselectAll()
						Catch
						End Try
					End If
					Try
						Me.grdDocuments58.CurrentItem = Nothing
					Catch
					End Try
				End If
				Try
					moPreviewDialog.Close()
				Catch
				End Try
				Try
					moPreviewDialog.Dispose()
				Catch
				End Try
				moPreviewDialog = Nothing
			Else
				If mbPreviewHidden = False Then
					oVersionKey.SetValue("CaseDocumentsPagePreviewWidth", gPageColumnPreview.Width.ToString())
					oVersionKey.SetValue("CaseDocumentsPagePreviewDocked", "True")
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Each selection stops any pending load timer and starts a new one, so only the last selection
	''' in a quick run triggers a load. The 500 ms delay with cycle buttons lets the user click
	''' through several matters before a fetch starts.
	''' </summary>
	Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)

		If Not m_oMatterSelector Is Nothing Then
			If Me.Visibility = Visibility.Visible Then
				If Not dtInitialLoad Is Nothing Then
					dtInitialLoad.Stop()
					dtInitialLoad.Enabled = False
					dtInitialLoad = Nothing
				End If
				dtInitialLoad = New Windows.Forms.Timer
				If m_oMatterSelector Is Nothing Then
					Try
						m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
						AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
					Catch
					End Try
				End If
				If Not m_oMatterSelector Is Nothing Then
					If m_oMatterSelector.UsingCycleButtons Then
						dtInitialLoad.Interval = 500
					Else
						dtInitialLoad.Interval = 1
					End If
				End If
				dtInitialLoad.Enabled = True

				CheckDocumentProcessor()


				msLastCaseViewed = Globals.oMainWindow.moCurrentMatter.MatterCode
				If grdDocuments58_Search.Pinned = True Then
					grdDocuments58_Search.SetCurrentView()
				End If

				If [String].IsNullOrEmpty(Globals.AzureHandler) = False Then
					colDocumentFilePath.Visible = False
					colDocumentFilePath.ShowInColumnChooser = False
					colDocumentFilePath.AllowSorting = DevExpress.Utils.DefaultBoolean.[True]
					colDocumentFilePath.AllowGrouping = DevExpress.Utils.DefaultBoolean.[True]
				End If

				' The ribbon's document manager button is hidden for a closed matter; otherwise it
				' follows this page's visibility.
				If Globals.oMainWindow.moCurrentMatter.Closed Then
					Globals.oMainWindow.MainRibbonBar.grbHome.bdrDocumentManagerDocument.Visibility = Visibility.Collapsed
				Else
					Globals.oMainWindow.MainRibbonBar.grbHome.bdrDocumentManagerDocument.Visibility = Me.Visibility
				End If

				' Fills the advanced search with the new matter. Text holds the name or
				' description, Tag holds the code, and the tooltip shows both.
				AdvancedSearcher.txtClientname.Text = Globals.oMainWindow.moCurrentMatter.ClientName
				AdvancedSearcher.txtClientname.Tag = Globals.oMainWindow.moCurrentMatter.ClientCode
				AdvancedSearcher.txtClientname.ToolTip = Globals.oMainWindow.moCurrentMatter.ClientCode & " - " & Globals.oMainWindow.moCurrentMatter.ClientName
				AdvancedSearcher.txtMatterdescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription
				AdvancedSearcher.txtMatterdescription.Tag = Globals.oMainWindow.moCurrentMatter.MatterCode
				AdvancedSearcher.txtMatterdescription.ToolTip = Globals.oMainWindow.moCurrentMatter.MatterCode & " - " & Globals.oMainWindow.moCurrentMatter.MatterDescription
			End If
		End If

	End Sub

	''' <summary>
	''' The timer runs only once: it is stopped and released before the load, so a new selection can
	''' start a fresh one.
	''' </summary>
	Private Sub dtInitialLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtInitialLoad.Tick
		dtInitialLoad.Stop()
		dtInitialLoad.Enabled = False
		dtInitialLoad = Nothing

		msTempFolder = Globals.CreateATempFolder(True)

		CheckDocumentProcessor()

		SetCurrentFolder()
		InitialPageLoad()

		' Selecting a preset document happens on a separate 1 ms timer, after the page load has
		' started.
		If Me.PreselectTrackReference <> 0 Or Me.PreselectAction <> 0 Or Not String.IsNullOrEmpty(PreselectIMDocID) Then
			dtSelectDocument = New Windows.Forms.Timer
			dtSelectDocument.Interval = 1
			dtSelectDocument.Enabled = True
		End If

	End Sub

	''' <summary>
	''' Keeps running until the grid view has focus. While exactly one row is selected, it moves
	''' focus to the view and sets the focused row to that row.
	''' </summary>
	Private Sub mdtRefocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtRefocusTimer.Tick

		If Not mdtRefocusTimer Is Nothing Then
			If grdDocuments58.View.IsFocused Then
				mdtRefocusTimer.Enabled = False
				mdtRefocusTimer.Stop()
			Else
				If grdDocuments58.SelectedItems.Count = 1 Then
					grdDocuments58.View.Focus()
					grdDocuments58.View.FocusedRowHandle = grdDocuments58.GetSelectedRowHandles()(0)
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Stops the document processor's timers, passing on whether to clear the preview, and then
	''' stops and releases the refocus timer and resets its counter. Each step is guarded, so a
	''' failure does not stop the rest.
	''' </summary>
	Private Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
		Try
			If moDocumentProcessor IsNot Nothing Then
				moDocumentProcessor.KillMyTimers(bClearPreview)
			End If
		Catch ex2 As Exception
			' oh well
		End Try
		If Not mdtRefocusTimer Is Nothing Then
			mnRefocusCounter = 0
			Try
				mdtRefocusTimer.Stop()
			Catch
			End Try
			Try
				mdtRefocusTimer.Enabled = False
			Catch
			End Try
			Try
				mdtRefocusTimer = Nothing
			Catch
			End Try
		End If
	End Sub

End Class
