' The load screen offers three starting views: a recent matter page, tasks, or the overview page.
' The user can save the pick as the StartupScreen user setting. A tile click stops and drops all
' three shared timers, then starts a fresh 250 ms Windows Forms timer that carries the "don't
' show" checkbox in its Tag. That timer's Tick handler stops every timer, saves the choice if the
' box is checked, and rebuilds the main window's layout. On Loaded, a saved StartupScreen value
' drives the same layout directly, and BypassLoadTimers cancels any pending choice from outside.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Data.OleDb
Imports KHDTSearchS.Constants
Imports KHDTSearchS.Globals
Imports KHWPFMatSearch
#End Region

Public Class LoadScreen
#Region "Event Handler Declarations"
#End Region

#Region "Variable Declarations"
    Public Shared IsTimerRunning As Boolean = False

    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Shared so the Shared Tick handlers and BypassLoadTimers can reach them without an instance;
    ''' because they are WithEvents, assigning a new Timer rewires the matching Handles clause
    ''' automatically, so each fresh timer raises its Tick handler.
    ''' </summary>
    Public Shared WithEvents dtRecentMatters As System.Windows.Forms.Timer
    Public Shared WithEvents dtTaskManager As System.Windows.Forms.Timer
    Public Shared WithEvents dtMyOverview As System.Windows.Forms.Timer
#End Region

#Region "Control Events"

    ''' <summary>
    ''' Stops and discards every pending timer before starting its own, so after two quick clicks on
    ''' different tiles only the last one's Tick runs. The work is deferred to the Tick, so the page
    ''' switch happens after this mouse handler has returned.
    ''' </summary>
    Private Sub Image_MouseUp_1(sender As Object, e As MouseButtonEventArgs)


        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If

        dtRecentMatters = New System.Windows.Forms.Timer()
        ' The Tick handlers are Shared and have no instance to read the checkbox from, so it
        ' travels in the timer's Tag.
        dtRecentMatters.Tag = chkdontshow
        dtRecentMatters.Interval = 250
        dtRecentMatters.Start()
    End Sub

    ''' <summary>
    ''' Same sequence as the first tile, but arms the tasks timer.
    ''' </summary>
    Private Sub Image_MouseUp_2(sender As Object, e As MouseButtonEventArgs)

        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If

        dtTaskManager = New System.Windows.Forms.Timer()
        dtTaskManager.Tag = chkdontshow
        dtTaskManager.Interval = 250
        dtTaskManager.Start()
    End Sub

    ''' <summary>
    ''' Same sequence again, arming the overview timer.
    ''' </summary>
    Private Sub Image_MouseUp_3(sender As Object, e As MouseButtonEventArgs)


        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If

        dtMyOverview = New System.Windows.Forms.Timer()
        dtMyOverview.Tag = chkdontshow
        dtMyOverview.Interval = 250
        dtMyOverview.Start()
    End Sub

    ''' <summary>
    ''' Applies access rules, then reads the saved StartupScreen value through
    ''' Ky_NETGetUserSettings. Each of the three known values reproduces the layout step of the
    ''' matching Tick handler, without writing the setting back. Any other value leaves the load
    ''' screen in place for a click.
    ''' </summary>
    Private Sub LoadScreen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        CurrentUser.SetControlAccess(Me)

        Try

            Globals.GetRevenueClientCode()

            ' VB array bounds are upper indexes, so olp(1) holds two parameters here, while the
            ' Tick handlers' olp(2) holds three.
            Dim olp(1) As OleDbParameter

            olp(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            olp(1) = New OleDbParameter("@key", "StartupScreen")

            Dim value As Object = DBCode.moKHD.ExecuteScalar("Ky_NETGetUserSettings", olp, True)

            ' The saved RecentMatter choice reads StartupMatterList, as the tile's Tick handler
            ' does, and opens "SearchOpenRecent" when that setting has no row.
            If value = "RecentMatter" Then

                Dim asCenterPage As String = "SearchOpenRecent"
                Dim asaParams(1) As String
                asaParams(0) = CurrentUser.msCurrentHandler
                asaParams(1) = "StartupMatterList"
                Dim oDs As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", asaParams)
                If oDs IsNot Nothing Then
                    If oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0 Then
                        asCenterPage = oDs.Tables(0).Rows(0)("Value").ToString
                    End If
                    oDs.Dispose() : oDs = Nothing
                End If

                Globals.FWDoEvents() : With Globals.oMainWindow
                    ' Clearing the main window's reference and the center grid removes the load
                    ' screen before the chosen page is activated.
                    .moLoadScreen = Nothing
                    .MainCenterForm.gCenterPage.Children.Clear()
                    .MainBottomMenu.SetActive(asCenterPage)
                    .MainWindow.SearchText.Visibility = Visibility.Visible
                    .MainRibbonBar.Visibility = Visibility.Visible
                End With

            ElseIf value = "Tasks" Then

                Globals.FWDoEvents() : With Globals.oMainWindow
                    .moLoadScreen = Nothing
                    .MainCenterForm.gCenterPage.Children.Clear()
                    .MainBottomMenu.SetActive("Tasks")
                    .MainWindow.SearchText.Visibility = Visibility.Visible
                    .MainRibbonBar.Visibility = Visibility.Visible
                End With

            ElseIf value = "MyOverview" Then

                Globals.FWDoEvents() : With Globals.oMainWindow
                    .moLoadScreen = Nothing
                    .MainCenterForm.gCenterPage.Children.Clear()
                    ' SetActive is only called when Tasks is not already the current bottom menu
                    ' item.
                    If .MainBottomMenu.msCurrentActive <> "Tasks" Then
                        .MainBottomMenu.SetActive("Tasks")
                    End If

                    .MainRibbonBar.grbHome.SetView("MyOverview")
                    .MainRibbonBar.Visibility = Visibility.Visible
                    .MainRibbonBar.SetCurrentTab("Home")
                    ' Selects the first navigation group and then its overview item before
                    ' GetMyOverviewPage loads the page, so the side menu matches the page shown.
                    .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups(0)

                    .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbMyOverview
                    .MainCenterForm.GetMyOverviewPage()
                    .MainWindow.SearchText.Visibility = Visibility.Visible
                    Globals.FWDoEvents()
                End With

            End If

            ' Only reached when no exception was thrown above.
            tbUserName.Text = CurrentUser.msCurrentHandlerName

        Catch ex As Exception

            ' For InvalidOperationException, the process ends at once if the application is
            ' closing down or the main window is no longer loaded. If reading IsLoaded itself
            ' throws, the process also ends.
            If TypeOf ex Is InvalidOperationException Then
                If Globals.ClosingDown = True Then
                    End : Exit Sub
                Else
                    Try
                        If Globals.oMainWindow.IsLoaded = False Then : End : Exit Sub : End If
                    Catch exx As Exception
                        End : Exit Sub
                    End Try
                End If
            End If

            ' XamlParseException gets the same treatment; any other exception, or one raised while
            ' the main window is still loaded, is only logged.
            If TypeOf ex Is Markup.XamlParseException Then
                If Globals.ClosingDown = True Then
                    End : Exit Sub
                Else
                    Try
                        If Globals.oMainWindow.IsLoaded = False Then : End : Exit Sub : End If
                    Catch exx As Exception
                        End : Exit Sub
                    End Try
                End If
            End If

            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub QuickTest(sender As Object, e As MouseButtonEventArgs)
        Dim boInIDE As Boolean = Globals.InIDE

    End Sub

#End Region

#Region "Code to execute immediately default new button event"
    ''' <summary>
    ''' A Windows Forms timer keeps firing until stopped, so the handler reads the checkbox from Tag
    ''' and then stops and nulls every timer first. This makes the page switch below run once per
    ''' click.
    ''' </summary>
    Private Shared Sub dtRecentMatters_Tick(ByVal sender As System.Object,
                                            ByVal e As System.EventArgs) Handles dtRecentMatters.Tick

        Dim chk As CheckBox = Nothing

        Dim asCenterPage As String = "SearchOpenRecent"
        If dtRecentMatters IsNot Nothing Then
            chk = TryCast(dtRecentMatters.Tag, CheckBox)
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        'Kill any other timers  
        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If


        BusyOrNot.SetBusy()
        Dim oDs As DataSet = Nothing
        Try
            Dim asaParams(1) As String
            asaParams(0) = CurrentUser.msCurrentHandler
            asaParams(1) = "StartupMatterList"


            oDs = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", asaParams)
        Catch ex As Exception
            ' If the settings query throws, the error is logged and the default page is used.
            Application.LogHandledError(ex)
            ' With one empty table added, the table check below passes and the zero-row check
            ' fails. For example, Tables.Count is 1 and Rows.Count is 0, so asCenterPage stays
            ' "SearchOpenRecent" and the switch still happens.
            oDs = New DataSet()
            oDs.Tables.Add()
        End Try

        If oDs IsNot Nothing Then

            ' A result with no tables exits here, leaving the load screen up and the setting
            ' unsaved.
            If oDs.Tables.Count = 0 Then
                oDs.Dispose() : oDs = Nothing : Exit Sub
            End If

            If oDs.Tables(0).Rows.Count > 0 Then
                ' The first row's Value column names the bottom menu page to open; extra rows are
                ' ignored.
                asCenterPage = oDs.Tables(0).Rows(0)("Value").ToString
            End If

            oDs.Dispose() : oDs = Nothing
            Try

                ' GetValueOrDefault turns an indeterminate (Nothing) checkbox state into False, so
                ' only an explicit check saves the choice.
                If chk IsNot Nothing AndAlso chk.IsChecked.GetValueOrDefault() = True Then

                    Dim olp(2) As OleDbParameter
                    olp(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    olp(1) = New OleDbParameter("@key", "StartupScreen")
                    olp(2) = New OleDbParameter("@value", "RecentMatter")

                    ' The save runs inside the same Try as the layout change, so if it throws, the
                    ' page switch below is skipped and only the log entry remains.
                    DBCode.moKHD.ExecuteNonQuery("Ky_NETSetUserSettings", olp, True)
                End If

                With Globals.oMainWindow
                    .moLoadScreen = Nothing
                    .MainCenterForm.gCenterPage.Children.Clear()
                    .MainBottomMenu.SetActive(asCenterPage)
                    .MainWindow.SearchText.Visibility = Visibility.Visible
                    .MainRibbonBar.Visibility = Visibility.Visible
                End With
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            Globals.FWDoEvents()

            ' After the switch, each advanced search page in the center grid is searched for its
            ' matter search control, and focus is moved into that control's search box.
            For Each oCenterPage In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                If TypeOf (oCenterPage) Is CaseSearchAdvancedPage Then
                    For Each oControl In TryCast(oCenterPage, CaseSearchAdvancedPage).SearchHost.Children
                        If TypeOf (oControl) Is AdvancedMatterSearchFmw Then
                            TryCast(oControl, AdvancedMatterSearchFmw).FocusOnSearch()
                        End If
                    Next
                End If
            Next


        End If
    End Sub
    ''' <summary>
    ''' Same timer teardown as the recent matter tick, but no settings query is needed because the
    ''' target page is always Tasks.
    ''' </summary>
    Private Shared Sub dtTaskManager_Tick(ByVal sender As System.Object,
                                          ByVal e As System.EventArgs) Handles dtTaskManager.Tick
        Dim chk As CheckBox = Nothing
        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            chk = TryCast(dtTaskManager.Tag, CheckBox)
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If

        BusyOrNot.SetBusy()

        Try

            ' Saves "Tasks" as the StartupScreen value, which LoadScreen_Loaded reads on the next
            ' start.
            If chk IsNot Nothing AndAlso chk.IsChecked.GetValueOrDefault() = True Then

                Dim olp(2) As OleDbParameter
                olp(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                olp(1) = New OleDbParameter("@key", "StartupScreen")
                olp(2) = New OleDbParameter("@value", "Tasks")

                DBCode.moKHD.ExecuteNonQuery("Ky_NETSetUserSettings", olp, True)
            End If

            With Globals.oMainWindow
                .moLoadScreen = Nothing
                .MainCenterForm.gCenterPage.Children.Clear()
                .MainBottomMenu.SetActive("Tasks")
                .MainWindow.SearchText.Visibility = Visibility.Visible
                .MainRibbonBar.Visibility = Visibility.Visible
            End With

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Tears down the timers like the other ticks, then saves "MyOverview" if requested and builds
    ''' the overview layout.
    ''' </summary>
    Private Shared Sub dtMyOverview_Tick(ByVal sender As System.Object,
                                         ByVal e As System.EventArgs) Handles dtMyOverview.Tick

        Dim chk As CheckBox = Nothing
        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager = Nothing
        End If

        If dtMyOverview IsNot Nothing Then
            chk = TryCast(dtMyOverview.Tag, CheckBox)
            dtMyOverview.Stop()
            dtMyOverview = Nothing
        End If

        BusyOrNot.SetBusy()

        Try

            If chk IsNot Nothing AndAlso chk.IsChecked.GetValueOrDefault() = True Then

                Dim olp(2) As OleDbParameter
                olp(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                olp(1) = New OleDbParameter("@key", "StartupScreen")
                olp(2) = New OleDbParameter("@value", "MyOverview")

                DBCode.moKHD.ExecuteNonQuery("Ky_NETSetUserSettings", olp, True)
            End If

            With Globals.oMainWindow
                .moLoadScreen = Nothing
                .MainCenterForm.gCenterPage.Children.Clear()
                ' Same sequence as the MyOverview branch in LoadScreen_Loaded; keep the two in
                ' step when changing either.
                If .MainBottomMenu.msCurrentActive <> "Tasks" Then
                    .MainBottomMenu.SetActive("Tasks")
                End If

                .MainRibbonBar.grbHome.SetView("MyOverview")
                .MainRibbonBar.Visibility = Visibility.Visible
                .MainRibbonBar.SetCurrentTab("Home")
                .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups(0)

                .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbMyOverview
                .MainCenterForm.GetMyOverviewPage()
                .MainWindow.SearchText.Visibility = Visibility.Visible
                Globals.FWDoEvents()
            End With

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Functions / Sub Routines"

    ''' <summary>
    ''' The quick-test panel is made visible only when Globals.InIDE is True. The tooltips and
    ''' button text are built from resource strings filled with the case/matter label.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        If Globals.InIDE = True Then

            gQuickTest.Visibility = Visibility.Visible
        End If

        gOpenCaseMatter.ToolTip = ResCode.GetResourceString("OpenMostRecentCMTooltip", Globals.CaseMatterLabel)
        gOpenCaseMatter2.ToolTip = ResCode.GetResourceString("OpenMostRecentCMTooltip", Globals.CaseMatterLabel)
        tbOpenCM.Text = ResCode.GetResourceString("OpenCaseMatter", Globals.CaseMatterLabel)

    End Sub

    ''' <summary>
    ''' Shared, so other code can cancel a pending tile choice without a LoadScreen instance. With
    ''' every timer stopped and nulled, no Tick runs, so neither the saved setting nor the main
    ''' window layout changes.
    ''' </summary>
    Public Shared Sub BypassLoadTimers()
        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview.Enabled = False
            dtMyOverview = Nothing
        End If
        If dtRecentMatters IsNot Nothing Then
            dtRecentMatters.Stop()
            dtRecentMatters.Enabled = False
            dtRecentMatters = Nothing
        End If

        If dtTaskManager IsNot Nothing Then
            dtTaskManager.Stop()
            dtTaskManager.Enabled = False
            dtTaskManager = Nothing
        End If

    End Sub
#End Region

End Class
