' Provides the time-costing side menu: navigation to the day book and overview pages, plus report
' launches for time, WIP and dashboard figures. Each report click marks the UI busy and starts a
' fresh 100 ms WinForms timer. Its Tick handler stops and discards that timer, then runs the
' report, so the work happens after the click handler has returned. The dashboard item's
' visibility follows the "ShowDashboard" configuration setting, which is checked again on
' construction, on refresh, on visibility change and when the dashboard tick fires.
Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.Windows.Input
Imports KHCommonControls
Imports KHSkins

Public Class SideMenuTimeCosting
    Implements ISideBar

    ''' <summary>
    ''' WithEvents fields: assigning a new timer moves the Tick handler to it and unhooks it from
    ''' the previous one.
    ''' </summary>
    Dim WithEvents dtTimeReport As System.Windows.Forms.Timer
    Dim WithEvents dtWIPByBillDate As System.Windows.Forms.Timer
    Dim WithEvents dtTOPWIP As System.Windows.Forms.Timer
    Dim WithEvents dtDashboard As System.Windows.Forms.Timer
    Dim WithEvents dtMyOverview As System.Windows.Forms.Timer

    ''' <summary>
    ''' Applies user control access first, then sets the dashboard item's visibility, so the
    ''' configuration setting decides that item last. Only the exact string "False" hides the item.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ISideBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If SharedProc.GetConfigurationSetting("ShowDashboard") = "False" Then
            smDashboard.IsVisible = False
        Else
            smDashboard.IsVisible = True
        End If

    End Sub

    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        ' The host window is converted implicitly to DatabaseWindow; a different kind of host
        ' window fails the conversion.
        Dim oParent As DatabaseWindow = Window.GetWindow(Me)
        ' Flips the resizable flag and then saves the window state so that the change persists.
        oParent.oWindowBarHandler.SideMenuResizable = Not oParent.oWindowBarHandler.SideMenuResizable
        oParent.SaveWindowState()
    End Sub

    Private Sub Button_Click_11(sender As Object, e As RoutedEventArgs)
        Dim oParent As DatabaseWindow = Window.GetWindow(Me)
        oParent.oWindowBarHandler.SideMenuVisible = False
        oParent.SaveWindowState()
    End Sub


    ''' <summary>
    ''' Loads the day book page, then sets the ribbon to the TimeCosting view on the Home tab, shows
    ''' it, and refreshes the main window.
    ''' </summary>
    Private Sub smMyDayBook_Click(sender As Object, e As EventArgs) Handles smMyDayBook.Click
        With Globals.oMainWindow
            .MainCenterForm.GetMyDayBookPage()
            .MainRibbonBar.grbHome.SetView("TimeCosting")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub ClickTimeReport(sender As Object, e As MouseButtonEventArgs)
        BusyOrNot.SetBusy()
        ' If the user clicks again before the previous tick, the old timer is stopped and
        ' replaced, so only one report run follows.
        If dtTimeReport IsNot Nothing Then
            dtTimeReport.Stop()
            dtTimeReport.Enabled = False
            dtTimeReport = Nothing
        End If
        dtTimeReport = New System.Windows.Forms.Timer
        ' A 100 ms interval delays the report until the UI has had a chance to handle the busy
        ' state set above.
        dtTimeReport.Interval = 100
        dtTimeReport.Enabled = True
        ' Marks the mouse event handled so it does not route further.
        e.Handled = True
    End Sub
    Private Sub ClickWIPByBillDate(sender As Object, e As MouseButtonEventArgs)
        BusyOrNot.SetBusy()
        If dtWIPByBillDate IsNot Nothing Then
            dtWIPByBillDate.Stop()
            dtWIPByBillDate.Enabled = False
            dtWIPByBillDate = Nothing
        End If
        dtWIPByBillDate = New System.Windows.Forms.Timer
        dtWIPByBillDate.Interval = 100
        dtWIPByBillDate.Enabled = True
        e.Handled = True
    End Sub
    Private Sub ClickMyTopWIP(sender As Object, e As MouseButtonEventArgs)
        BusyOrNot.SetBusy()
        If dtTOPWIP IsNot Nothing Then
            dtTOPWIP.Stop()
            dtTOPWIP.Enabled = False
            dtTOPWIP = Nothing
        End If
        dtTOPWIP = New System.Windows.Forms.Timer
        dtTOPWIP.Interval = 100
        dtTOPWIP.Enabled = True
        e.Handled = True
    End Sub
    Private Sub ClickDashboard(sender As Object, e As MouseButtonEventArgs)
        BusyOrNot.SetBusy()
        If dtDashboard IsNot Nothing Then
            dtDashboard.Stop()
            dtDashboard.Enabled = False
            dtDashboard = Nothing
        End If
        dtDashboard = New System.Windows.Forms.Timer
        dtDashboard.Interval = 100
        dtDashboard.Enabled = True
        e.Handled = True
    End Sub
    Private Sub ClickMyOverview(sender As Object, e As MouseButtonEventArgs)
        BusyOrNot.SetBusy()
        If dtMyOverview IsNot Nothing Then
            dtMyOverview.Stop()
            dtMyOverview.Enabled = False
            dtMyOverview = Nothing
        End If
        dtMyOverview = New System.Windows.Forms.Timer
        dtMyOverview.Interval = 100
        dtMyOverview.Enabled = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Clearing the timer first makes each click produce a single run, even though WinForms timers
    ''' repeat.
    ''' </summary>
    Private Sub dtDashboard_Tick(sender As Object, e As EventArgs) Handles dtDashboard.Tick
        If Not dtDashboard Is Nothing Then
            dtDashboard.Stop()
            dtDashboard.Enabled = False
            dtDashboard = Nothing
        End If
        ' The setting is read again at tick time. When it is "False", the item is hidden and no
        ' report runs, although the click had already set the busy state.
        If SharedProc.GetConfigurationSetting("ShowDashboard") = "False" Then
            smDashboard.IsVisible = False
        Else
            Try
                BusyOrNot.SetBusy()
                Dim oParent As Window = Window.GetWindow(Me)
                RunReport(oParent, "KPI By Fee Earner", "Handler;" & CurrentUser.msCurrentHandler, True, True)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    Private Sub dtTimeReport_Tick(sender As Object, e As EventArgs) Handles dtTimeReport.Tick
        If Not dtTimeReport Is Nothing Then
            dtTimeReport.Stop()
            dtTimeReport.Enabled = False
            dtTimeReport = Nothing
        End If
        Try

            BusyOrNot.SetBusy()
            Dim bAllowChangingOthers As Boolean = False
            ' Uses Or, so every condition is evaluated; any one of them lets the report allow
            ' changes to other handlers' entries.
            If KHSkin.IsSupervisor = Windows.Visibility.Visible Or CanChangeOtherHandlerDaybook Or CanMaintainOtherHandlerTimeEntries Then bAllowChangingOthers = True
            Dim oParent As Window = Window.GetWindow(Me)
            ' Parameters alternate names and values, separated by semicolons, e.g.
            ' "Handler;ABC;FromDate;" followed by the date and time exactly seven days before now,
            ' formatted by the current culture's default conversion.
            RunReport(oParent, "Time Ledger for Fe between dates", "Handler;" & CurrentUser.msCurrentHandler & ";FromDate;" & DateTime.Now.AddDays(-7), False, bAllowChangingOthers)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub dtTOPWIP_Tick(sender As Object, e As EventArgs) Handles dtTOPWIP.Tick
        If Not dtTOPWIP Is Nothing Then
            dtTOPWIP.Stop()
            dtTOPWIP.Enabled = False
            dtTOPWIP = Nothing
        End If
        Try
            BusyOrNot.SetBusy()
            Dim oParent As Window = Window.GetWindow(Me)
            ' Both this report and the WIP-by-bill-date report pass the current handler under the
            ' name FeCode rather than Handler.
            RunReport(oParent, "Top WIP For FE", "FeCode;" & CurrentUser.msCurrentHandler, True, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub dtWIPByBillDate_Tick(sender As Object, e As EventArgs) Handles dtWIPByBillDate.Tick
        If Not dtWIPByBillDate Is Nothing Then
            dtWIPByBillDate.Stop()
            dtWIPByBillDate.Enabled = False
            dtWIPByBillDate = Nothing
        End If
        Try
            BusyOrNot.SetBusy()
            Dim oParent As Window = Window.GetWindow(Me)
            RunReport(oParent, "WIP by F/e Last Billed", "FeCode;" & CurrentUser.msCurrentHandler, True, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub dtMyOverview_Tick(sender As Object, e As EventArgs) Handles dtMyOverview.Tick
        If Not dtMyOverview Is Nothing Then
            dtMyOverview.Stop()
            dtMyOverview.Enabled = False
            dtMyOverview = Nothing
        End If
        ' Rebuilds the main window for the overview: it clears the centre page and switches the
        ' bottom menu to Tasks, only if Tasks is not already active.
        With Globals.oMainWindow
            .moLoadScreen = Nothing
            .MainCenterForm.gCenterPage.Children.Clear()
            If .MainBottomMenu.msCurrentActive <> "Tasks" Then
                .MainBottomMenu.SetActive("Tasks")
            End If
            .MainRibbonBar.grbHome.SetView("MyOverview")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible

            .MainRibbonBar.SetCurrentTab("Home")
            ' Selects the first navigation group and its overview item before the overview page
            ' loads.
            .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuTasks.navBar.Groups(0)
            .MainSideMenu.ctrSideMenuTasks.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuTasks.nbMyOverview
            .MainCenterForm.GetMyOverviewPage()


            .MainWindow.SearchText.Visibility = Windows.Visibility.Visible
            ' Pumps pending UI messages so that the layout changes above are processed right away.
            FWDoEvents()
        End With

    End Sub


    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        If SharedProc.GetConfigurationSetting("ShowDashboard") = "False" Then
            smDashboard.IsVisible = False
        Else
            smDashboard.IsVisible = True
        End If

    End Sub

    ''' <summary>
    ''' Reapplies the dashboard setting every time this menu is shown or hidden.
    ''' </summary>
    Private Sub SideMenuTimeCosting_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If SharedProc.GetConfigurationSetting("ShowDashboard") = "False" Then
            smDashboard.IsVisible = False
        Else
            smDashboard.IsVisible = True
        End If
    End Sub
End Class
