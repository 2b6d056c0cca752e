' Provides the bottom navigation strip of the host DatabaseWindow, with Client/Case, Search/Open,
' Tasks and Time Costing buttons that switch the main working area. Each button handler ends in
' SetActive. SetActive takes a view name, marks the matching button through its Tag, selects an
' item in the side menu and fetches or builds the centre page from MainCenterForm. It then updates
' skin, bar states and ribbon tab, and returns the page. msCurrentActive keeps the last view name
' so mouse-leave can restore the highlight. mnCurrentSearchPage remembers which matter list the
' search button reopens; it is seeded from a stored user setting and written back whenever a
' matter list is chosen. After a search-button click, a one-shot 500 ms timer pushes keyboard
' focus into the advanced matter search control if that page is loaded.
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports DorreRa.Globals
Imports System.Deployment
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.Data
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.NavBar


Partial Public Class BottomMenu
	Inherits System.Windows.Controls.UserControl

	''' <summary>
	''' View name last passed to SetActive. AnyGrid_MouseLeave matches it by prefix to decide which
	''' button to re-highlight.
	''' </summary>
	Public msCurrentActive As String
	''' <summary>
	''' Declared WithEvents so its Tick is wired to dtAMFocusOnSearch_Tick whenever a new timer is
	''' assigned. It is created per search click and stopped, disposed and cleared on its first
	''' Tick, so it acts as a one-shot delay.
	''' </summary>
	WithEvents dtAMFocusOnSearch As System.Windows.Forms.Timer
	''' <summary>
	''' Matter lists the search button can reopen. Code maps them with Select Case, never by their
	''' numeric values, so the numbers can change freely.
	''' </summary>
	Public Enum SearchOpenMattersPage
		AllMatters = 0
		MyMatters
		RecentMatters
		Advanced
		MyView
	End Enum
	''' <summary>
	''' Field initialisers run inside the constructor before InitializeComponent, so every new
	''' BottomMenu queries the database here. Any failure yields RecentMatters rather than an
	''' exception.
	''' </summary>
	Dim mnCurrentSearchPage As SearchOpenMattersPage = GetCurrentMatterList()

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
	End Sub

	''' <summary>
	''' Reads the current handler's "StartupMatterList" setting and maps the stored string to a
	''' page. A failed query, a missing table, no row or an unknown string all give RecentMatters.
	''' For example, a stored "SearchOpenAll" gives AllMatters, while no row leaves sCurrentValue
	''' empty and falls to the final RecentMatters.
	''' </summary>
	Private Function GetCurrentMatterList() As SearchOpenMattersPage

		Dim sCurrentValue As String = String.Empty
		Dim oData As DataSet = Nothing

		Try
			' Any exception from the query is swallowed and treated as "use the default list".
			oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "StartupMatterList")
		Catch ex As Exception
			Return SearchOpenMattersPage.RecentMatters
		End Try

		If oData Is Nothing Then
			Return SearchOpenMattersPage.RecentMatters
		End If

		If oData.Tables.Count = 0 Then
			oData.Dispose()
			oData = Nothing
			Return SearchOpenMattersPage.RecentMatters
		End If

		' Only the first row's Value column is read. With zero rows sCurrentValue stays empty and
		' matches none of the tests below.
		If oData.Tables(0).Rows.Count > 0 Then sCurrentValue = oData.Tables(0).Rows(0).Item("Value").ToString

		oData.Dispose()
		oData = Nothing

		' MyView is only honoured while at least one UDF view exists. Otherwise the stored choice
		' is ignored and Recent is used.
		If sCurrentValue = "SearchOpenMyView" Then
			If UDFView.ListUDFViews.Count > 0 Then
				Return SearchOpenMattersPage.MyView
			Else
				Return SearchOpenMattersPage.RecentMatters
			End If
		End If

		If sCurrentValue = "SearchOpenAll" Then
			Return SearchOpenMattersPage.AllMatters
		End If

		If sCurrentValue = "SearchOpenMyMatter" Then
			Return SearchOpenMattersPage.MyMatters
		End If

		If sCurrentValue = "SearchOpenRecent" Then
			Return SearchOpenMattersPage.RecentMatters
		End If

		If sCurrentValue = "SearchOpenAdvanced" Then
			Return SearchOpenMattersPage.Advanced
		End If

		Return SearchOpenMattersPage.RecentMatters

	End Function

	''' <summary>
	''' Paints the hovered grid AliceBlue. The matching MouseLeave handler resets button Tags, not
	''' grid backgrounds.
	''' </summary>
	Private Sub GridButton_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gBottomMenuSearchOpenOptions.MouseEnter, gBottomMenuTimeCostingOptions.MouseEnter, gBottomMenuTasksOptions.MouseEnter, gBottomMenuClientCaseOptions.MouseEnter
		Dim gCurrent As Grid = TryCast(sender, Grid)
		If gCurrent IsNot Nothing Then
			gCurrent.Background = New SolidColorBrush(ColorConverter.ConvertFromString("AliceBlue"))
		End If
	End Sub

	''' <summary>
	''' Clears all four button Tags, then re-marks the one whose prefix starts msCurrentActive. For
	''' example, "TasksMain" starts with "Tasks" and lights the tasks button. A name with none of
	''' these prefixes leaves all four unmarked.
	''' </summary>
	Private Sub AnyGrid_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gBottomMenuTimeCostingOptions.MouseLeave, gBottomMenuTasksOptions.MouseLeave, gBottomMenuSearchOpenOptions.MouseLeave, gBottomMenuClientCaseOptions.MouseLeave
		SetItemInactive(btnBottomMenuClientCaseOptions)
		SetItemInactive(btnBottomMenuSearchOpenOptions)
		SetItemInactive(btnBottomMenuTasksOptions)
		SetItemInactive(btnBottomMenuTimeCostingOptions)

		' With no view chosen yet, this runs a full SetActive("SearchOpenAll"): page load, ribbon
		' change and a settings write, not just a highlight.
		If String.IsNullOrEmpty(msCurrentActive) Then
			SetActive("SearchOpenAll")
		End If

		' Select Case True runs the first case whose test is True. "Accounts" names light the
		' search button, not a button of their own.
		Dim bx As Boolean = True
		Select Case bx
			Case msCurrentActive.IndexOf("Accounts") = 0
				SetItemActive(btnBottomMenuSearchOpenOptions)
			Case msCurrentActive.IndexOf("ClientCase") = 0
				SetItemActive(btnBottomMenuClientCaseOptions)
			Case msCurrentActive.IndexOf("SearchOpen") = 0
				SetItemActive(btnBottomMenuSearchOpenOptions)
			Case msCurrentActive.IndexOf("Tasks") = 0
				SetItemActive(btnBottomMenuTasksOptions)
			Case msCurrentActive.IndexOf("TimeCosting") = 0
				SetItemActive(btnBottomMenuTimeCostingOptions)
		End Select
	End Sub

	''' <summary>
	''' Has no As clause, so it returns Object: the centre page now shown. The result is Nothing
	''' when sName matches no case below, "Setup" included. The control must be hosted in a
	''' DatabaseWindow, because the cast and wWin are used unchecked.
	''' </summary>
	Public Function SetActive(ByVal sName As String)
		' Opened before navigation and handed to ReadAllBarStates once the new view is in place.
		Dim poRegistry As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()

		' Stored first, so the mouse-leave highlight follows sName even if a later step throws.
		msCurrentActive = sName
		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Entered SetActive", Nothing)

		' All four are cleared here; at most one case below marks one again.
		SetItemInactive(btnBottomMenuClientCaseOptions)
		SetItemInactive(btnBottomMenuSearchOpenOptions)
		SetItemInactive(btnBottomMenuTasksOptions)
		SetItemInactive(btnBottomMenuTimeCostingOptions)

		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Set Other Items Inactive", Nothing)

		Dim wWin As DatabaseWindow = CType(Window.GetWindow(Me), DatabaseWindow)
		Dim centerPage As Object = Nothing

		wWin.MainCenterForm.HideLoadedControls(sName)
		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Hid Loaded Controls", Nothing)

		' When "CalendarViewVisible" is off (the default is False), task view is forced to
		' GridView. This decides both the page fetched and the cast used in the Tasks branches
		' further down.
		If Not CommonMethods.GetUserSettingsBool(CurrentUser.msCurrentHandler, "CalendarViewVisible", False) Then
			Globals.CurrentTaskViewType = "GridView"
		End If
		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Checked Calendar View", Nothing)

		Dim bx As Boolean = True
		' First True case wins. "ClientCase", "Tasks" and "TimeCosting" are prefix tests, while
		' search views need an exact name. A "SearchOpen" name not listed falls through, leaving
		' centerPage Nothing, yet it still gets the Case ribbon tab below.
		Select Case bx
			Case sName.IndexOf("ClientCase") = 0
				SetItemActive(btnBottomMenuClientCaseOptions)

				wWin.MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuClientCase.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuClientCase.smCaseDiary

				' Reads moCurrentMatter.Closed when a current matter is set. With no matter the
				' closed image is hidden.
				wWin.ctrTopBar.ctrTopBarClientCase.ImgCaseClosed.Visibility = If(Globals.oMainWindow.moCurrentMatter IsNot Nothing AndAlso Globals.oMainWindow.moCurrentMatter.Closed, Visibility.Visible, Visibility.Collapsed)
				LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "About to Get Case Diary Page (no remove)", Nothing)

				' An existing case diary page is reused when found: it is shown, reloaded and the
				' top bar tinted. Otherwise GetCaseDiaryPage supplies one. This branch goes
				' through Globals.oMainWindow rather than wWin.
				centerPage = Globals.oMainWindow.MainCenterForm.GetCaseDiaryPageNoRemove()

				LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Got Case Diary Page (no remove)", Nothing)

				If centerPage Is Nothing Then
					centerPage = Globals.oMainWindow.MainCenterForm.GetCaseDiaryPage()
				Else
					' centerPage is typed Object, so Visibility and ReloadPage are late-bound and
					' resolved at run time. A page without them throws MissingMemberException.
					centerPage.Visibility = Visibility.Visible
					centerPage.ReloadPage()
					Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE8FFD0"))
				End If

			Case sName = "SearchOpenAll"
				SetItemActive(btnBottomMenuSearchOpenOptions)
				LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "After Set Item Active", Nothing)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smAllMatters

				Try
					Dim oGenParam(2) As System.Data.OleDb.OleDbParameter
					' OleDb binds parameters by position, so the order handler, key, value must
					' match the SetUserSettings statement.
					oGenParam(0) = New System.Data.OleDb.OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
					oGenParam(1) = New System.Data.OleDb.OleDbParameter("@key", "StartupMatterList")
					oGenParam(2) = New System.Data.OleDb.OleDbParameter("@value", "SearchOpenAll")

					' Saves the choice as the next startup list. A failed write is swallowed, so
					' mnCurrentSearchPage still changes below even when the stored setting does
					' not.
					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oGenParam, True)
				Catch ex As Exception
				End Try

				' Remembered so the search button reopens this list. The index passed to
				' GetCaseSearchPage is 0 here, 2 for Recent and 1 for My Matters.
				mnCurrentSearchPage = SearchOpenMattersPage.AllMatters
				LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "After Setting Active Groups", Nothing)

				centerPage = wWin.MainCenterForm.GetCaseSearchPage(0)
				LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "After Get Case Search Page", Nothing)

			Case sName = "SearchOpenRecent"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smRecentMatters

				Try
					Dim oGenParam(2) As System.Data.OleDb.OleDbParameter
					oGenParam(0) = New System.Data.OleDb.OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
					oGenParam(1) = New System.Data.OleDb.OleDbParameter("@key", "StartupMatterList")
					oGenParam(2) = New System.Data.OleDb.OleDbParameter("@value", "SearchOpenRecent")

					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oGenParam, True)
				Catch ex As Exception
				End Try

				mnCurrentSearchPage = SearchOpenMattersPage.RecentMatters
				centerPage = wWin.MainCenterForm.GetCaseSearchPage(2)

			Case sName = "SearchOpenMyMatter"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyMatters

				Try
					Dim oGenParam(2) As System.Data.OleDb.OleDbParameter
					oGenParam(0) = New System.Data.OleDb.OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
					oGenParam(1) = New System.Data.OleDb.OleDbParameter("@key", "StartupMatterList")
					oGenParam(2) = New System.Data.OleDb.OleDbParameter("@value", "SearchOpenMyMatter")

					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oGenParam, True)
				Catch ex As Exception
				End Try

				mnCurrentSearchPage = SearchOpenMattersPage.MyMatters
				centerPage = wWin.MainCenterForm.GetCaseSearchPage(1)

			Case sName = "SearchOpenMyView"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyView

				Try
					Dim oGenParam(2) As System.Data.OleDb.OleDbParameter
					oGenParam(0) = New System.Data.OleDb.OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
					oGenParam(1) = New System.Data.OleDb.OleDbParameter("@key", "StartupMatterList")
					oGenParam(2) = New System.Data.OleDb.OleDbParameter("@value", "SearchOpenMyView")

					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oGenParam, True)
				Catch ex As Exception
				End Try

				mnCurrentSearchPage = SearchOpenMattersPage.MyView
				centerPage = wWin.MainCenterForm.GetMyViewPage()

			Case sName = "SearchOpenAdvanced"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smAdvancedSearch

				Try
					Dim oGenParam(2) As System.Data.OleDb.OleDbParameter
					oGenParam(0) = New System.Data.OleDb.OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
					oGenParam(1) = New System.Data.OleDb.OleDbParameter("@key", "StartupMatterList")
					oGenParam(2) = New System.Data.OleDb.OleDbParameter("@value", "SearchOpenAdvanced")

					DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oGenParam, True)
				Catch ex As Exception
				End Try

				mnCurrentSearchPage = SearchOpenMattersPage.Advanced
				centerPage = wWin.MainCenterForm.GetCaseSearchAdvancedPage()

			' Documents, bills, cheques, phone log, contacts, associates and templates change
			' neither mnCurrentSearchPage nor the stored setting. The search button therefore
			' still returns to the last matter list.
			Case sName = "SearchOpenDocuments"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smDocumentSearch

				centerPage = wWin.MainCenterForm.GetDocumentSearchPage()

			Case sName = "SearchOpenBills"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyBills

				' The IsSAM4 flag selects which bills page variant is fetched.
				If Globals.IsSAM4 = True Then
					centerPage = wWin.MainCenterForm.GetMyBillsPageSAM4
				Else
					centerPage = wWin.MainCenterForm.GetMyBillsPage()
				End If

			Case sName = "SearchOpenCheques"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyCheques

				centerPage = wWin.MainCenterForm.GetMyChequesPage()

			Case sName = "SearchOpenPhoneLog"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smPhoneLog

				centerPage = wWin.MainCenterForm.GetPhoneLog()

			Case sName = "SearchOpenMyContactPage"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyContact

				centerPage = wWin.MainCenterForm.GetMyContactPage()

			Case sName = "SearchOpenProfessionalAssociates"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smMyProfessionalAssociates

				centerPage = wWin.MainCenterForm.GetMyProfessionalAssociate()

			Case sName = "SearchOpenTemplateLibary"
				SetItemActive(btnBottomMenuSearchOpenOptions)

				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuSearchOpen.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuSearchOpen.smTemplateLibrary

				centerPage = wWin.MainCenterForm.GetTemplateLibraryPage()

			Case sName.IndexOf("Tasks") = 0
				SetItemActive(btnBottomMenuTasksOptions)
				wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuTasks.navBar.Groups(0)

				' With no current matter, Overdue is always selected. Otherwise TaskCurrentType
				' picks the item, and any unlisted value also falls back to Overdue.
				If Globals.oMainWindow.moCurrentMatter Is Nothing Then
					wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbOverdueTask
				Else

					Select Case TasksMainLoadTasksSettings.TaskCurrentType
						Case "ALL"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbAllTask
						Case "LASTMONTH"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbLastMonthTask
						Case "LASTWEEK"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbLastWeekTask
						Case "OUTSTANDING"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbOutstandingTask
						Case "OVERDUE"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbOverdueTask
						Case "NEXTMONTH"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbNextMonthTask
						Case "NEXTWEEK"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbNextWeekTask
						Case "DAYTASK"
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbDayTask
						Case Else
							wWin.MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTasks.nbOverdueTask
					End Select

				End If

				' CalendarView can only be set here if the user setting allowed it, since GridView
				' was forced earlier otherwise.
				If Globals.CurrentTaskViewType = "CalendarView" Then
					centerPage = wWin.MainCenterForm.GetTasksCalendarView()
				Else
					centerPage = wWin.MainCenterForm.GetTasksMain(False)
				End If

			Case sName.IndexOf("TimeCosting") = 0
				SetItemActive(btnBottomMenuTimeCostingOptions)

				wWin.MainSideMenu.ctrSideMenuTimeCosting.navBar.ActiveGroup = wWin.MainSideMenu.ctrSideMenuTimeCosting.navBar.Groups(0)
				wWin.MainSideMenu.ctrSideMenuTimeCosting.navBar.ActiveGroup.SelectedItem = wWin.MainSideMenu.ctrSideMenuTimeCosting.smMyDayBook

				centerPage = wWin.MainCenterForm.GetMyDayBookPage()

		End Select

		' From here on the steps run for every sName, including names no case above matched.
		KHSkins.KHSkin.SetView(KHSkins.KHSkin.CurrentSkin, sName)

		wWin.oWindowBarHandler.ReadAllBarStates(poRegistry)
		wWin.RefreshDataContext()
		wWin.MainRibbonBar.grbHome.SetView(sName)

		' Exact names must come before the "SearchOpen" prefix test, or they would all get the
		' Case tab. For example, "SearchOpenBills" gets Home, "SearchOpenAll" gets Case, "Setup"
		' gets Setup with centerPage Nothing, and "TasksMain" falls to Home.
		Select Case True

			Case sName = "SearchOpenDocuments", sName = "SearchOpenBills", sName = "SearchOpenCheques"
				wWin.MainRibbonBar.SetCurrentTab("Home")

			Case sName = "SearchOpenPhoneLog"

				wWin.MainRibbonBar.SetCurrentTab("Phone Log")
			Case sName = "SearchOpenMyContactPage"
				wWin.MainRibbonBar.SetCurrentTab("Case")
			Case sName.IndexOf("SearchOpen") = 0
				wWin.MainRibbonBar.SetCurrentTab("Case")
			Case sName = "Setup"
				wWin.MainRibbonBar.SetCurrentTab("Setup")
			Case Else
				wWin.MainRibbonBar.SetCurrentTab("Home")
		End Select

		wWin.MainRibbonBar.Visibility = Visibility.Visible
		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "After Setting Ribbon Bar Tab for " & sName, Nothing)

		' The cast repeats the CurrentTaskViewType test that chose the page earlier, so the two
		' must stay in step or the CType throws.
		If sName.IndexOf("Tasks") = 0 Then
			If Globals.CurrentTaskViewType = "CalendarView" Then
				CType(centerPage, TasksCalenderView).LoadLayout()
			Else
				CType(centerPage, TasksMain).LoadLayout()
			End If
		End If
		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "After Load Layout", Nothing)

		Return centerPage
	End Function


	''' <summary>
	''' Reapplies the current user's access rules to this control's elements.
	''' </summary>
	Public Sub RefreshDataContext()
		CurrentUser.SetControlAccess(Me)
	End Sub

	''' <summary>
	''' Active state lives only in Tag: "Active" when on, and SetItemInactive sets it back to the
	''' empty string.
	''' </summary>
	Public Sub SetItemActive(gActive As System.Windows.Controls.Button)
		gActive.Tag = "Active"
	End Sub
	Public Sub SetItemInactive(gInactive As System.Windows.Controls.Button)
		gInactive.Tag = ""
	End Sub

	''' <summary>
	''' Each button handler calls FWDoEvents and BusyOrNot.SetBusy before navigating. The page
	''' returned by SetActive is discarded.
	''' </summary>
	Private Sub btnBottomMenuTasksOptions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBottomMenuTasksOptions.Click
		FWDoEvents()
		BusyOrNot.SetBusy()
		SetActive("TasksMain")
	End Sub


	''' <summary>
	''' While a background thread runs, the wait prompt is shown first. If the thread is still
	''' running afterwards, the click is dropped.
	''' </summary>
	Private Sub btnBottomMenuClientCaseOptions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBottomMenuClientCaseOptions.Click
		If Threaders.IsThreading Then
			ThreadingPleaseWait.DoThreadingPleaseWait()
			If Threaders.IsThreading Then
				Exit Sub
			End If
		End If
		FWDoEvents()
		BusyOrNot.SetBusy()
		SetActive("ClientCaseMain")
	End Sub

	''' <summary>
	''' Reopens the remembered matter list. mnCurrentSearchPage always holds one of the five enum
	''' values, so exactly one SetActive call runs.
	''' </summary>
	Private Sub btnBottomMenuSearchOpenOptions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBottomMenuSearchOpenOptions.Click
		FWDoEvents()
		BusyOrNot.SetBusy()

		Select Case mnCurrentSearchPage
			Case SearchOpenMattersPage.Advanced
				SetActive("SearchOpenAdvanced")
			Case SearchOpenMattersPage.AllMatters
				SetActive("SearchOpenAll")
			Case SearchOpenMattersPage.MyMatters
				SetActive("SearchOpenMyMatter")
			Case SearchOpenMattersPage.RecentMatters
				SetActive("SearchOpenRecent")
			Case SearchOpenMattersPage.MyView
				SetActive("SearchOpenMyView")
		End Select

		FWDoEvents()

		' Any pending focus timer is stopped and disposed first, so repeated clicks leave only one
		' tick queued.
		If dtAMFocusOnSearch IsNot Nothing Then
			Try
				dtAMFocusOnSearch.Stop()
			Catch
			End Try
			Try
				dtAMFocusOnSearch.Dispose()
			Catch
			End Try
		End If
		' Assigning to the WithEvents field hooks Tick to dtAMFocusOnSearch_Tick. The timer fires
		' about half a second after this click has returned.
		dtAMFocusOnSearch = New System.Windows.Forms.Timer
		dtAMFocusOnSearch.Interval = 500
		dtAMFocusOnSearch.Start()
	End Sub

	''' <summary>
	''' Exposes the matter list the search button will reopen, as set by GetCurrentMatterList or the
	''' last matter-list SetActive.
	''' </summary>
	Public ReadOnly Property CurrentSearchPage As SearchOpenMattersPage
		Get
			Return mnCurrentSearchPage
		End Get
	End Property

	Private Sub btnBottomMenuTimeCostingOptions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnBottomMenuTimeCostingOptions.Click
		FWDoEvents()
		BusyOrNot.SetBusy()
		SetActive("TimeCostingMain")
	End Sub

	''' <summary>
	''' Returns the shared Globals value through this control, as does ClientLabel below.
	''' </summary>
	Public ReadOnly Property CaseLabel As String
		Get
			Return Globals.CaseLabel
		End Get
	End Property


	Public ReadOnly Property ClientLabel As String
		Get
			Return Globals.ClientLabel
		End Get
	End Property

	''' <summary>
	''' Stops, disposes and clears the timer before doing anything else, so it never fires twice. It
	''' then looks for a CaseSearchAdvancedPage among the centre page's children and focuses every
	''' AdvancedMatterSearchFmw in its SearchHost grid. If the advanced page is not loaded, nothing
	''' is focused.
	''' </summary>
	Private Sub dtAMFocusOnSearch_Tick(sender As Object, e As System.EventArgs) Handles dtAMFocusOnSearch.Tick
		If dtAMFocusOnSearch IsNot Nothing Then
			Try
				dtAMFocusOnSearch.Stop()
			Catch ex As Exception
			End Try

			Try
				dtAMFocusOnSearch.Dispose()
			Catch ex As Exception
			End Try
		End If
		dtAMFocusOnSearch = Nothing

		For Each oChild In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
			If TypeOf oChild Is CaseSearchAdvancedPage Then
				Dim gCur As Grid = TryCast(TryCast(oChild, CaseSearchAdvancedPage).SearchHost, Grid)
				For Each gChild In gCur.Children
					If TypeOf gChild Is KHWPFMatSearch.AdvancedMatterSearchFmw Then
						TryCast(gChild, KHWPFMatSearch.AdvancedMatterSearchFmw).Focus()
						' Focus() gives the control keyboard focus, then FocusOnSearch(True) is
						' called on the same instance.
						TryCast(gChild, KHWPFMatSearch.AdvancedMatterSearchFmw).FocusOnSearch(True)
					End If
				Next
			End If
		Next
	End Sub
End Class
