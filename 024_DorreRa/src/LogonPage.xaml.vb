Imports EvlavelData
Imports KHCommonControls
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Security.Cryptography
Partial Public Class LogonPage
    Implements ICenterForm

#Region "Public methods"

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub
#End Region

#Region "Private methods"
#Region "Controls"
    Private WithEvents dtFocus As System.Windows.Forms.Timer

    Private dtLastGotfocusLogonWithWindowsID As DateTime = DateTime.MinValue
    Private dtLastFocus As DateTime = DateTime.MinValue
    Private dtAzureLogon As DispatcherTimer
#End Region

    Private Sub LogonPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        Call InitializeComponent()

        ' When a cloud handler is set, the manual sign-in fields are hidden and the busy state is
        ' shown until the automatic sign-in started below takes over.
        If Not String.IsNullOrEmpty(Globals.AzureHandler) Then
            lblPleaseLogon.Content = "Logging on, please wait"
            BusyOrNot.SetBusy()
            gLogonGrid.Visibility = Visibility.Collapsed
        End If

        If DBCode.moKHD Is Nothing Then
            ' If the database cannot be opened, End stops the whole application, so nothing after
            ' this runs without a connection.
            If DBCode.OpenDBConnection() = False Then
                End
            End If
        End If

        Dim sLogonWebPage As String = SharedProc.GetConfigurationSetting("logonwebpage")

        Globals.HideLinkToWindowsLogin = CommonMethods.GetSystemSettingsBool("HideLinkWindowsLogin", False)
        Globals.ApplyPasswordPolicy = CommonMethods.GetSystemSettingsBool("ApplyPasswordPolicy", False)

        'set whether regkey was found so can bypass the get done using windows logon id 
        Dim rkMyRegKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            rkMyRegKey = RegCode.GetAppRegistryKey()
        Catch
        End Try
        ' Registry failures are swallowed so the screen still opens. The value written is the
        ' encrypted machine name plus the link setting, e.g. machine "PC01" with linking hidden
        ' stores Encrypt("PC01_No").
        If rkMyRegKey IsNot Nothing Then
            Try
                If Globals.HideLinkToWindowsLogin = True Then
                    rkMyRegKey.SetValue("RM", Encryption.Encrypt(System.Environment.MachineName & "_" & "No"))
                Else
                    rkMyRegKey.SetValue("RM", Encryption.Encrypt(System.Environment.MachineName & "_" & "Yes"))
                End If
            Catch
            End Try
        End If

        If Not String.IsNullOrEmpty(sLogonWebPage) Then
            Try
                LogonWebPage.Navigate(sLogonWebPage)
            Catch ex As Exception
                ' Any navigation error on the configured address falls back to the fixed page
                ' rather than leaving the browser blank.
                LogonWebPage.Navigate("http://www.vendor.example/")
            End Try
            ' Collapsing the first star column pushes the sign-in panel to the left edge so the
            ' web page fills the remaining width.
            cSplit.Width = New GridLength(0)
        End If

        If Not String.IsNullOrEmpty(Globals.AzureHandler) Then
            ' The sign-in is deferred to a 10 ms tick so it runs from the dispatcher after
            ' construction has finished, not inside the constructor.
            dtAzureLogon = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}
            AddHandler dtAzureLogon.Tick, AddressOf AzureHandlerLogon
            dtAzureLogon.Start()
        End If

    End Sub

    Private Sub btnLogonWithWindowsID_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles btnLogonWithWindowsID.GotKeyboardFocus
        dtLastGotfocusLogonWithWindowsID = DateTime.Now
    End Sub
    Private Sub btnLogonWithWindowsID_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles btnLogonWithWindowsID.KeyUp
        ''causes problems when focus set to somewhere else (ie other buttons) 
        ''Hence the date check - When focus moves back it sets focus to the next available control
        If DateDiff(DateInterval.Second, dtLastGotfocusLogonWithWindowsID, DateTime.Now) >= 1 Then
            If (e.Key = Key.Tab) Then
                ' Only one deferred refocus is pending at a time; any earlier timer is stopped and
                ' dropped first.
                If Not (dtFocus Is Nothing) Then
                    dtFocus.Stop()
                    dtFocus.Enabled = False
                    dtFocus = Nothing
                End If
                dtFocus = New System.Windows.Forms.Timer()
                'Store the control to be focused in the tag and start the timer.
                dtFocus.Tag = btnLogonWithWindowsID
                dtFocus.Interval = 100
                dtFocus.Enabled = True
                dtFocus.Start()
            End If
        End If
    End Sub
    Private Sub dtFocus_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtFocus.Tick
        Dim ctlToFocus As Object = Nothing
        'Get the control to focus from the tag.
        ctlToFocus = dtFocus.Tag
        dtFocus.Stop()
        dtFocus.Enabled = False
        dtFocus = Nothing
        Dim win = Window.GetWindow(Me)
        If win Is Nothing Then Return
        Dim focusedElement = FocusManager.GetFocusedElement(win)
        'Check if the same control have the focus.
        If ctlToFocus Is focusedElement Then
            ' Focus stuck on the Windows button goes to the first visible control, searching from
            ' the OK button back up to the handler box.
            If ctlToFocus Is btnLogonWithWindowsID Then
                If btnLogonAsHandlerOk.Visibility = Visibility.Visible Then
                    btnLogonAsHandlerOk.Focus()
                ElseIf btnLogonAsHandler.Visibility = Visibility.Visible Then
                    btnLogonAsHandler.Focus()
                ElseIf chkLogonLinkToWindowsLogin.Visibility = Visibility.Visible Then
                    chkLogonLinkToWindowsLogin.Focus()
                ElseIf txtLogonConfirmPassword.Visibility = Visibility.Visible Then
                    txtLogonConfirmPassword.Focus()
                ElseIf txtLogonPassword.Visibility = Visibility.Visible Then
                    txtLogonPassword.Focus()
                ElseIf txtLogonHandler.Visibility = Visibility.Visible Then
                    txtLogonHandler.Focus()
                End If
            Else
                ' Focus stuck on either handler button goes back to the Windows button, so Tab
                ' cycles between the sign-in buttons.
                btnLogonWithWindowsID.Focus()
            End If
        End If
    End Sub
    Private Sub btnLogonAsHandler_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnLogonAsHandler.GotFocus
        ' This time stamp is shared with the OK button, so one key-up delay covers both buttons.
        dtLastFocus = DateTime.Now
    End Sub
    Private Sub btnLogonAsHandlerOk_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnLogonAsHandlerOk.GotFocus
        dtLastFocus = DateTime.Now
    End Sub
    Private Sub btnLogonAsHandler_KeyUp(sender As Object, e As KeyEventArgs) Handles btnLogonAsHandler.KeyUp
        ''causes problems when focus set to somewhere else (ie Hard logon window button) 
        ''Hence the date check - When focus moves back it sets focus to the next available control
        If DateDiff(DateInterval.Second, dtLastFocus, DateTime.Now) >= 1 Then
            If (e.Key = Key.Tab) Then
                If Not (dtFocus Is Nothing) Then
                    dtFocus.Stop()
                    dtFocus.Enabled = False
                    dtFocus = Nothing
                End If
                dtFocus = New System.Windows.Forms.Timer()
                'Store the control to be focused in the tag and start the timer.
                dtFocus.Tag = btnLogonAsHandler
                dtFocus.Interval = 100
                dtFocus.Enabled = True
                dtFocus.Start()
            End If
        End If
    End Sub
    Private Sub btnLogonAsHandlerOk_KeyUp(sender As Object, e As KeyEventArgs) Handles btnLogonAsHandlerOk.KeyUp
        ''causes problems when focus set to somewhere else (ie Hard logon window button) 
        ''Hence the date check - When focus moves back it sets focus to the next available control
        If DateDiff(DateInterval.Second, dtLastFocus, DateTime.Now) >= 1 Then
            If (e.Key = Key.Tab) Then
                If Not (dtFocus Is Nothing) Then
                    dtFocus.Stop()
                    dtFocus.Enabled = False
                    dtFocus = Nothing
                End If
                dtFocus = New System.Windows.Forms.Timer()
                'Store the control to be focused in the tag and start the timer.
                dtFocus.Tag = btnLogonAsHandlerOk
                dtFocus.Interval = 100
                dtFocus.Enabled = True
                dtFocus.Start()
            End If
        End If
    End Sub

    Private Sub AzureHandlerLogon(sender As Object, e As EventArgs)
        ' One-shot: the timer is stopped and cleared on its first tick so the cloud sign-in is
        ' raised only once.
        If dtAzureLogon IsNot Nothing Then
            Try
                dtAzureLogon.Stop()
            Catch
            End Try
            dtAzureLogon = Nothing
        End If
        Call Globals.RaiseLogonAzureHandler()
    End Sub
#End Region


End Class
