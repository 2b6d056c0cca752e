Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports KHSkins

''' <summary>
''' The main window (Globals.oMainWindow): the ribbon, the top bar, the side menu, the centre pages
''' and the bottom menu, around the logon page. Logging on sets the current user, leaves the logon
''' view and shows the start screen (LoadScreen), which opens the user's chosen section. The window
''' also holds the open matter and action, the reminder alarms and the activity monitor that logs an
''' idle user off.
''' </summary>
Partial Public Class DatabaseWindow

#Region "Shared flags"
    ''' <summary>While True, the task, case and calendar pages restore their saved layout once.</summary>
    Public Shared TaskLoadLayout As Boolean = True
    Public Shared CaseLoadLayout As Boolean = True
    Public Shared TaskCalendarLoadLayout As Boolean = True
    ''' <summary>Set by a quick search so that a search grid searches at once.</summary>
    Public Shared IsQuickSearch As Boolean = False
#End Region

#Region "State"
    Public moCurrentMatter As New CurrentMatter
    Public moCurrentAction As CurrentAction
    ''' <summary>The start screen while it shows; Nothing once a section has been opened.</summary>
    Public moLoadScreen As LoadScreen
    Public WithEvents moRMAlarmHandler As RMAlarmHandler
    Public oWindowBarHandler As WindowBarHandler
    ''' <summary>When True, closing the window starts the program again.</summary>
    Public Restart As Boolean = False

    ''' <summary>
    ''' Set by Globals.WndProc (messages from other programs) and the brief picker: half a second
    ''' later the window opens the diary item mnGoToDiaryID (and its document mnGoToTrackReference).
    ''' </summary>
    Public WithEvents dtGoToCase As System.Windows.Forms.Timer
    Public WithEvents dtGoToDoc As System.Windows.Forms.Timer
    Public mnGoToDiaryID As Integer
    Public mnGoToTrackReference As Integer

    Private oFormHandler As FormHandler
    Private WithEvents mdtActivityMonitor As System.Windows.Forms.Timer
    Private mdLastActivity As DateTime = DateTime.Now
    Private mbSavingWindowState As Boolean = False
    Private mbDoNotMakeTimerTopmost As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
        oWindowBarHandler = New WindowBarHandler(Me)

        With MainCenterForm.khLogonPage
            AddHandler .btnLogonWithWindowsID.Click, AddressOf btnLogonWithWindowsID_Click
            AddHandler .btnLogonAsHandler.Click, AddressOf btnLogonAsHandler_Click
            AddHandler .btnLogonAsHandlerOk.Click, AddressOf btnLogonAsHandlerOk_Click
            If Globals.HideLinkToWindowsLogin Then .chkLogonLinkToWindowsLogin.Visibility = Visibility.Collapsed
        End With
        AddHandler Globals.LogonAzureHandler, AddressOf LogonAzureHandler
        AddHandler InputManager.Current.PostProcessInput, AddressOf ProcessActivity
        EventManager.RegisterClassHandler(GetType(Window), Keyboard.GotKeyboardFocusEvent, New KeyboardFocusChangedEventHandler(AddressOf Window_GotKeyboardFocus), True)
    End Sub

#Region "Window events"

    Private Sub DatabaseWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' Other programs (and the Outlook add-in) send their navigation messages to this window.
        HwndSource.FromHwnd(New WindowInteropHelper(Me).Handle).AddHook(AddressOf Globals.WndProc)
    End Sub

    Private Sub DatabaseWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        oFormHandler = New FormHandler(Me, FormHeaderCaption, SizeButtonImg, FormHeader, FormSubHeaderCaption, FormTopLeft, xButton, SizeButton, MinButton)
        RefreshDataContext()
        oWindowBarHandler.ReadAllBarStates(RegCode.GetAppRegistryKey())
    End Sub

    Private Sub DatabaseWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If mbDoNotMakeTimerTopmost Then
            mbDoNotMakeTimerTopmost = False
        Else
            NewTimerPopup.MakeTimerTopmost()
        End If
    End Sub

    Private Sub DatabaseWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Globals.ClosingDown = True
        Try
            If Not String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then SaveWindowState()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        KillMyTimers(True)
    End Sub

    Private Sub DatabaseWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler InputManager.Current.PostProcessInput, AddressOf ProcessActivity
        DBCode.KillAllConnections()
        If Restart Then
            Process.Start(Reflection.Assembly.GetExecutingAssembly.Location)
        End If
        Application.Current.Shutdown()
    End Sub

#End Region

#Region "Logon"

    ''' <summary>
    ''' The handler linked to this Windows user (ComponentLogon's LogonHandler) logs on without a
    ''' password, when that handler is active.
    ''' </summary>
    Private Sub btnLogonWithWindowsID_Click(sender As Object, e As RoutedEventArgs)
        If ComponentLogon.LogonHandler.LogonToEvlavel(Globals.GetMyAppName) Then
            Dim oLogon As DataRow = GetHandlerLogon(ComponentLogon.LogonHandler.sHandler)
            If oLogon IsNot Nothing AndAlso LogonActive(ComponentLogon.LogonHandler.sHandler, oLogon) Then
                LogonAs(ComponentLogon.LogonHandler.sHandler, oLogon)
            End If
        Else
            ShowLogonMessage("LogonProblems", "LogonProblemsHeader", MessageDialog.IconType.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Handler and password, checked against the handler's stored logon (GetHandlerNETLogon): the
    ''' password, the active flag and the supervisor flag are kept as hashes keyed by the handler
    ''' code. "supportdesk" and "admin" are ADM. An ADM whose logon was reset (AdminPage) gives a new
    ''' password twice, then OK.
    ''' </summary>
    Private Sub btnLogonAsHandler_Click(sender As Object, e As RoutedEventArgs)
        Dim sHandler As String = LogonHandlerCode()
        If LogonInsufficientData(sHandler) Then Exit Sub

        Dim oLogon As DataRow = GetHandlerLogon(sHandler)
        If oLogon Is Nothing Then
            If sHandler = "ADM" Then
                ShowNewPasswordFields(True)
            Else
                ShowLogonMessage("LogonProblems", "LogonProblemsHeader", MessageDialog.IconType.Exclamation)
            End If
            Exit Sub
        End If

        If Not LogonActive(sHandler, oLogon) Then Exit Sub
        If CStr(oLogon("Password")) <> Globals.HashString(MainCenterForm.khLogonPage.txtLogonPassword.Password, sHandler) Then
            MainCenterForm.khLogonPage.txtLogonPassword.Password = ""
            ShowLogonMessage("LogonProblems", "LogonProblemsHeader", MessageDialog.IconType.Exclamation)
            Exit Sub
        End If
        ' "Link to Windows login": this Windows user logs on as the handler from now on
        ' (GetHandlerFromWindowsLogon reads the link).
        If MainCenterForm.khLogonPage.chkLogonLinkToWindowsLogin.IsChecked = True Then
            DBCode.ExecuteNonQueryStayConnected("SetHandlerWindowsLogon", sHandler, DBCode.moKHD.CurrentLogon)
        End If
        LogonAs(sHandler, oLogon)
    End Sub

    ''' <summary>
    ''' Stores the ADM's new password (active, supervisor), then logs on with it.
    ''' </summary>
    Private Sub btnLogonAsHandlerOk_Click(sender As Object, e As RoutedEventArgs)
        Dim sHandler As String = LogonHandlerCode()
        If LogonInsufficientData(sHandler) Then Exit Sub
        With MainCenterForm.khLogonPage
            If .txtLogonPassword.Password <> .txtLogonConfirmPassword.Password Then
                .txtLogonConfirmPassword.Password = ""
                ShowLogonMessage("LogonProblems", "LogonProblemsHeader", MessageDialog.IconType.Exclamation)
                Exit Sub
            End If
            DBCode.ExecuteNonQueryStayConnected("ChangeHandlerActivation", sHandler, Globals.HashString("Yes", sHandler), Globals.HashString(.txtLogonPassword.Password, sHandler), Globals.HashString("Yes", sHandler & "Supervisor"))
        End With
        ShowNewPasswordFields(False)
        btnLogonAsHandler_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Raised by the logon page when the program was started for a cloud handler
    ''' (Globals.SetAzureHandler): that handler logs on without a password, when active.
    ''' </summary>
    Private Sub LogonAzureHandler()
        Dim oLogon As DataRow = GetHandlerLogon(Globals.AzureHandler)
        If oLogon IsNot Nothing AndAlso LogonActive(Globals.AzureHandler, oLogon) Then
            LogonAs(Globals.AzureHandler, oLogon)
        Else
            MainCenterForm.khLogonPage.gLogonGrid.Visibility = Visibility.Visible
        End If
    End Sub

    Private Function LogonHandlerCode() As String
        Dim sHandler As String = MainCenterForm.khLogonPage.txtLogonHandler.Text.Trim
        If sHandler.ToLower = "supportdesk" OrElse sHandler.ToLower = "admin" Then sHandler = "ADM"
        Return sHandler.ToUpper
    End Function

    Private Function LogonInsufficientData(ByVal sHandler As String) As Boolean
        If sHandler = "" OrElse MainCenterForm.khLogonPage.txtLogonPassword.Password.Trim = "" Then
            ShowLogonMessage("PasswordBlank", "PasswordBlankHeader", MessageDialog.IconType.Question)
            If sHandler = "" Then
                MainCenterForm.khLogonPage.txtLogonHandler.Focus()
            Else
                MainCenterForm.khLogonPage.txtLogonPassword.Focus()
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>The handler's stored logon row; Nothing where the handler has none.</summary>
    Private Shared Function GetHandlerLogon(ByVal sHandler As String) As DataRow
        If String.IsNullOrEmpty(sHandler) Then Return Nothing
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerNETLogon", sHandler)
        If Not DBCode.HasDataSetTables(oDS) OrElse Not DBCode.HasTableRows(oDS.Tables(0)) Then Return Nothing
        Return oDS.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' False, with the reason shown, while the handler's activation is pending or the handler is not
    ''' active (ADM is always active).
    ''' </summary>
    Private Function LogonActive(ByVal sHandler As String, ByVal oLogon As DataRow) As Boolean
        Dim sActive As String = oLogon("Active").ToString
        If sActive = Globals.HashString("No", sHandler) Then
            ShowLogonMessage("HandlerActivationPending", "HandlerActivationPendingHeader", MessageDialog.IconType.Exclamation)
            Return False
        End If
        If sHandler <> "ADM" AndAlso sActive <> Globals.HashString("Yes", sHandler) Then
            ShowLogonMessage("LogonProblems", "LogonProblemsHeader", MessageDialog.IconType.Exclamation)
            Return False
        End If
        Return True
    End Function

    Private Sub ShowNewPasswordFields(ByVal bShow As Boolean)
        Dim nShow As Visibility = If(bShow, Visibility.Visible, Visibility.Collapsed)
        With MainCenterForm.khLogonPage
            .lblLogonConfirmPasswordLabel.Visibility = nShow
            .txtLogonConfirmPassword.Visibility = nShow
            .btnLogonAsHandlerOk.Visibility = nShow
            .btnLogonAsHandler.Visibility = If(bShow, Visibility.Collapsed, Visibility.Visible)
            If bShow Then .txtLogonConfirmPassword.Focus()
        End With
    End Sub

    Private Sub ShowLogonMessage(ByVal sMessage As String, ByVal sHeader As String, ByVal nIcon As MessageDialog.IconType)
        Dim oButtons As New List(Of String)
        oButtons.Add(KHSkin.GetResourceString("OkButton"))
        Globals.ShowMessage(Me, ResCode.GetResourceString(sMessage), ResCode.GetResourceString(sHeader), nIcon, oButtons, Nothing, 1)
    End Sub

    ''' <summary>
    ''' Makes sHandler the current user, leaves the logon view and shows the start screen, which
    ''' opens the section the user chose last (its StartupScreen setting).
    ''' </summary>
    Private Sub LogonAs(ByVal sHandler As String, ByVal oLogon As DataRow)
        CurrentUser.msCurrentHandler = sHandler
        For Each oHandler As HandlerListItem In HandlerListItem.GetAllHandlers(False)
            If oHandler.Code = sHandler Then
                CurrentUser.msCurrentHandlerName = oHandler.Name
                CurrentUser.msCurrentHandlerTeam = oHandler.Team
                CurrentUser.msCurrentHandlerEmail = oHandler.Email
                CurrentUser.mbIsPartner = oHandler.IsPartner
                CurrentUser.msCurrentHandlerType = If(oHandler.IsPartner, "P", If(oHandler.IsFeeEarner, "F", "S"))
            End If
        Next
        If oLogon.Table.Columns.Contains("BitWiseID") AndAlso Not IsDBNull(oLogon("BitWiseID")) Then CurrentUser.mnCurrentHandlerPrivileges = CLng(oLogon("BitWiseID"))
        DBCode.moKHD.CurrentHandlerCode = sHandler

        KHSkin.IsSupervisor = If(oLogon("Supervisor").ToString = Globals.HashString("Yes", sHandler & "Supervisor"), Visibility.Visible, Visibility.Collapsed)
        KHSkin.SetView(KHSkin.CurrentSkin, "")

        FormSubHeaderCaption.Content = CurrentUser.msCurrentHandler & " - " & CurrentUser.msCurrentHandlerName
        MainCenterForm.khLogonPage.txtLogonPassword.Password = ""

        moLoadScreen = New LoadScreen
        MainCenterForm.gCenterPage.Children.Add(moLoadScreen)
        oWindowBarHandler.ReadAllBarStates(RegCode.GetAppRegistryKey())
        RefreshDataContext()

        moRMAlarmHandler = New RMAlarmHandler
        CheckActivityMonitor()
    End Sub

#End Region

#Region "Quick search"

    ''' <summary>
    ''' The header's quick search: Enter sends the text to the search bar of the centre page showing,
    ''' which searches at once (IsQuickSearch) also where searches wait for Enter; on the matter
    ''' lists it searches them.
    ''' </summary>
    Private Sub SearchText_KeyDown(sender As Object, e As KeyEventArgs) Handles SearchText.KeyDown
        If e.Key <> Key.Enter Then Exit Sub
        e.Handled = True
        For Each oPage As UIElement In MainCenterForm.gCenterPage.Children
            If Not oPage.IsVisible Then Continue For
            Dim oBar As GridSearchBar = FindSearchBar(oPage)
            If oBar IsNot Nothing Then
                IsQuickSearch = True
                oBar.ForceSearch(SearchText.Text)
            ElseIf TypeOf oPage Is CaseSearchPage Then
                CType(oPage, CaseSearchPage).txtSearch.Text = SearchText.Text
                CType(oPage, CaseSearchPage).ReloadPage()
            End If
        Next
    End Sub

    ''' <summary>The first visible search bar in oElement's logical tree; Nothing where there is none.</summary>
    Private Shared Function FindSearchBar(ByVal oElement As Object) As GridSearchBar
        If TypeOf oElement Is GridSearchBar AndAlso CType(oElement, GridSearchBar).IsVisible Then Return CType(oElement, GridSearchBar)
        If Not TypeOf oElement Is DependencyObject Then Return Nothing
        For Each oChild As Object In LogicalTreeHelper.GetChildren(CType(oElement, DependencyObject))
            Dim oBar As GridSearchBar = FindSearchBar(oChild)
            If oBar IsNot Nothing Then Return oBar
        Next
        Return Nothing
    End Function

#End Region

#Region "Refresh, timers and window state"

    ''' <summary>
    ''' Refreshes the ribbon, the bars, the side menu, the centre pages and the bottom menu for the
    ''' current view and user.
    ''' </summary>
    Public Sub RefreshDataContext()
        MainRibbonBar.RefreshDataContext()
        ctrTopBar.RefreshDataContext()
        ctrLeftBar.RefreshDataContext()
        ctrRightBar.RefreshDataContext()
        MainSideMenu.RefreshDataContext()
        MainCenterForm.RefreshDataContext()
        MainBottomMenu.RefreshDataContext()
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Stops the window's own timers and those of the centre pages.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean)
        For Each oTimer As System.Windows.Forms.Timer In {dtGoToCase, dtGoToDoc, mdtActivityMonitor}
            If oTimer IsNot Nothing Then oTimer.Stop()
        Next
        dtGoToCase = Nothing
        dtGoToDoc = Nothing
        mdtActivityMonitor = Nothing
        For Each oPage As Object In MainCenterForm.gCenterPage.Children
            Dim oCenterForm As Pages.ICenterForm = TryCast(oPage, Pages.ICenterForm)
            If oCenterForm IsNot Nothing Then oCenterForm.KillMyTimers(bClearPreview)
        Next
    End Sub

    ''' <summary>
    ''' Saves the bars of the current view and the window's place. The bar handler calls back here
    ''' once it has written the bars, which returns at once.
    ''' </summary>
    Public Sub SaveWindowState()
        If mbSavingWindowState Then Exit Sub
        mbSavingWindowState = True
        Try
            oWindowBarHandler.SaveWindowState()
            If oFormHandler IsNot Nothing Then oFormHandler.SaveWindowState()
        Finally
            mbSavingWindowState = False
        End Try
    End Sub

    ''' <summary>Stores one of the current user's settings (statement SetUserSettings).</summary>
    Public Shared Sub UpdateUserSettings(ByVal sKey As String, ByVal sValue As String)
        DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, sKey, sValue)
    End Sub

    Public Sub RestoreMainWindow()
        If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
        Activate()
    End Sub

    ''' <summary>A window shown beside the main one has closed: the main window takes the focus back.</summary>
    Public Sub RemoveNonModalWindow(ByVal sName As String)
        If IsVisible AndAlso Not Globals.ClosingDown Then Activate()
    End Sub

    ''' <summary>The next activation of this window leaves the timer popup where it is.</summary>
    Public Sub DoNotAllowMakeTimerTopmost()
        mbDoNotMakeTimerTopmost = True
    End Sub

    Private Sub dtGoToCase_Tick(sender As Object, e As EventArgs) Handles dtGoToCase.Tick
        dtGoToCase.Stop()
        dtGoToCase = Nothing
        GoToDiaryItem(mnGoToDiaryID, 0)
    End Sub

    Private Sub dtGoToDoc_Tick(sender As Object, e As EventArgs) Handles dtGoToDoc.Tick
        dtGoToDoc.Stop()
        dtGoToDoc = Nothing
        GoToDiaryItem(mnGoToDiaryID, mnGoToTrackReference)
    End Sub

    ''' <summary>
    ''' Opens the case of diary item nActionID (statement GetCaseAction, column CaseCode) on its case
    ''' diary with the item selected, and its document nTrackReference where one is given.
    ''' </summary>
    Private Sub GoToDiaryItem(ByVal nActionID As Integer, ByVal nTrackReference As Integer)
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetCaseAction", nActionID.ToString)
        If Not DBCode.HasDataSetTables(oDS) OrElse Not DBCode.HasTableRows(oDS.Tables(0)) Then Exit Sub
        Dim sCase As String = oDS.Tables(0).Rows(0)("CaseCode").ToString

        If moLoadScreen IsNot Nothing Then
            moLoadScreen = Nothing
            MainCenterForm.gCenterPage.Children.Clear()
        End If
        Globals.SetCurrentMatterAndFormFields(sCase)
        moCurrentAction = New CurrentAction
        Dim oCaseDiaryPage As CaseDiaryPage = MainBottomMenu.SetActive("ClientCase")
        If oCaseDiaryPage IsNot Nothing Then
            oCaseDiaryPage.mnAfterFetchAction = CaseDiaryPage.AfterFetchAction.SelectID
            oCaseDiaryPage.mnAfterFetchActionID = nActionID
            If nTrackReference > 0 Then oCaseDiaryPage.mnAfterFetchTrackReference = nTrackReference
        End If
    End Sub

#End Region

#Region "Reminder alarms"

    Private Sub moRMAlarmHandler_AlarmWasTriggered() Handles moRMAlarmHandler.AlarmWasTriggered
        StartRMAlarmNotify()
    End Sub

    ''' <summary>
    ''' Shows a pop-up for each alarm that the last check found; the alarm system resumes checking
    ''' when the pop-ups are dealt with (ResumeRMAlarmSystem).
    ''' </summary>
    Public Sub StartRMAlarmNotify()
        If moRMAlarmHandler Is Nothing OrElse moRMAlarmHandler.moTriggeredAlarms Is Nothing OrElse moRMAlarmHandler.moTriggeredAlarms.Count = 0 Then
            ResumeRMAlarmSystem()
            Exit Sub
        End If
        For Each oAlarm As RMAlarmItem In moRMAlarmHandler.moTriggeredAlarms
            Dim oAlert As New RMAlertWindow(oAlarm)
            oAlert.Show()
        Next
    End Sub

    Public Sub ResumeRMAlarmSystem()
        If moRMAlarmHandler IsNot Nothing Then moRMAlarmHandler.ResumeMonitor()
    End Sub

#End Region

#Region "Activity monitor"

    ''' <summary>
    ''' Runs the idle check every minute while automatic log-off is on (the user's or the firm's);
    ''' stops it otherwise.
    ''' </summary>
    Public Sub CheckActivityMonitor()
        If Globals.AutoLogoff OrElse Globals.GlobalAutoLogoff Then
            If mdtActivityMonitor Is Nothing Then
                mdtActivityMonitor = New System.Windows.Forms.Timer With {.Interval = 60000}
                mdtActivityMonitor.Start()
            End If
        ElseIf mdtActivityMonitor IsNot Nothing Then
            mdtActivityMonitor.Stop()
            mdtActivityMonitor = Nothing
        End If
    End Sub

    ''' <summary>Any input (or the log-off countdown's Cancel) counts as activity.</summary>
    Public Sub ProcessActivity(ByVal sender As Object, ByVal e As EventArgs)
        mdLastActivity = DateTime.Now
    End Sub

    ''' <summary>
    ''' After AutoLogoffTime idle minutes the log-off countdown (LogoutTimeWindow) shows; it closes
    ''' and restarts the program unless the user cancels it.
    ''' </summary>
    Private Sub mdtActivityMonitor_Tick(sender As Object, e As EventArgs) Handles mdtActivityMonitor.Tick
        If DateTime.Now.Subtract(mdLastActivity).TotalMinutes < Globals.AutoLogoffTime Then Exit Sub
        mdtActivityMonitor.Stop()
        Dim oLogout As New LogoutTimeWindow With {.Owner = Me}
        oLogout.ShowDialog()
        mdLastActivity = DateTime.Now
        If mdtActivityMonitor IsNot Nothing Then mdtActivityMonitor.Start()
    End Sub

#End Region

End Class
