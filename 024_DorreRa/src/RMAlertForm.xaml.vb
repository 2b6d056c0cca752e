' Shows one alarm item as a popup with its title, message and optional matter details, and lets
' the user snooze, dismiss, disable, hold or action it, view its details, or jump to the linked
' case or diary action. The constructor fills in the text and swaps some buttons for disabled
' placeholders based on the alarm's type description. It also keeps the item and a reference to
' the global main window. Once rendered, the popup moves to the bottom-right of the working area
' of the screen holding the main window, scaled by that screen's DPI. When the main window moves,
' the popup takes it as owner, hides, and reappears through a short timer. The snooze, hide,
' dismiss, disable, hold and actioned paths resume the main window's alarm system and then close
' the popup.
Imports System.Threading
Imports System.Windows.Documents
Imports DevExpress.Xpf.Grid
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows
Imports System.Windows.Controls
Imports HandlerCalendarItemDetails
Imports obdanor
Imports System.Data.SqlClient
Imports EvlavelData
Imports KHDocTextHandler
Imports TelleVia
Imports Ionic.Zip
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.linq
Imports System.Runtime.InteropServices

Partial Public Class RMAlertWindow

    ''' <summary>
    ''' Declared WithEvents so the main window's LocationChanged reaches this popup; it is set in
    ''' the constructor and cleared on close.
    ''' </summary>
    Private WithEvents oMain As DatabaseWindow
    ''' <summary>
    ''' A new timer is created for each move of the main window and discarded on its first tick, so
    ''' each one fires at most once.
    ''' </summary>
    Private WithEvents dtRedisplay As System.Windows.Forms.Timer
    Private moAlarmItem As RMAlarmItem
    ''' <summary>
    ''' Set in the Closed handler so that a timer tick still pending cannot make a closed window
    ''' visible again.
    ''' </summary>
    Private mbClosed As Boolean = False

    ''' <summary>
    ''' Gets a device context for a named display so its DPI can be read; every context obtained
    ''' here is released through DeleteDC.
    ''' </summary>
    Private Declare Ansi Function CreateDCA Lib "gdi32.dll" (ByVal lpszDriver As String, ByVal lpszDevice As String, ByVal lpszOutput As String, ByVal lpInitData As IntPtr) As IntPtr
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hDC As IntPtr) As Integer

    Private Sub RMAlertForm_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Stops a pending redisplay before the window is flagged closed.
        If (Not Me.dtRedisplay Is Nothing) Then
            Me.dtRedisplay.Stop()
            Me.dtRedisplay = Nothing
        End If
        Me.mbClosed = True
        Me.oMain = Nothing

    End Sub

    ''' <summary>
    ''' Positioning happens after rendering because ActualHeight and ActualWidth are used to place
    ''' the window's bottom-right corner.
    ''' </summary>
    Private Sub RMAlertForm_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Dim bFound As Boolean = False

        'Position to bottom right of monitor containing the main application
        For Each oScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens()

            ' A screen matches when its working area contains the main window's bounds, with a
            ' 5-unit allowance on the top and left edges. The loop does not exit on a match, so if
            ' several screens match, the last one sets the position.
            If oScreen.WorkingArea.Top <= Globals.oMainWindow.Top + 5 AndAlso
                oScreen.WorkingArea.Left <= Globals.oMainWindow.Left + 5 AndAlso
                oScreen.WorkingArea.Bottom >= Globals.oMainWindow.Top + Globals.oMainWindow.Height AndAlso
                oScreen.WorkingArea.Right >= Globals.oMainWindow.Left + Globals.oMainWindow.Width Then

                Dim hDC As IntPtr = IntPtr.Zero
                Dim dScaleX As Double = 1
                Dim dScaleY As Double = 1

                'Try and get the DPI scaling for the relevant screen
                hDC = IntPtr.Zero
                dScaleX = 1
                dScaleY = 1

                ' Any failure here is ignored and leaves the scale at 1, so the window is placed
                ' as if at 96 DPI.
                Try
                    'Get a device context for the screen
                    hDC = CreateDCA("DISPLAY", oScreen.DeviceName, Nothing, Nothing)
                Catch
                End Try

                If hDC <> IntPtr.Zero Then
                    Try
                        'Get Graphics object from DC and get the current DPI
                        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(hDC)
                        ' The scale is relative to 96 DPI, so a 120 DPI screen gives 1.25 and a 96
                        ' DPI screen gives 1.
                        dScaleX = g.DpiX / 96
                        dScaleY = g.DpiY / 96
                        g.Dispose()

                    Catch ex As Exception
                    End Try

                    'Clean up the device context
                    DeleteDC(hDC)
                End If


                ' WorkingArea is in device pixels, so its edge is divided by the screen's scale
                ' before the window size is subtracted.
                ' For example, at 144 DPI the scale is 1.5, so Bottom 1040 with ActualHeight 200
                ' gives Top 1040 / 1.5 - 200 = 493.33.
                Me.Top = oScreen.WorkingArea.Bottom / dScaleY - Me.ActualHeight
                Me.Left = oScreen.WorkingArea.Right / dScaleX - Me.ActualWidth

                bFound = True
            End If
        Next

        'If we didn't find a screen that the main window is on, position on primary screen
        If Not bFound Then
            ' This fallback repeats the DPI lookup and positioning steps for the primary screen.
            Dim oScreen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen

            Dim hDC As IntPtr = IntPtr.Zero

            Dim dScaleX As Double = 1
            Dim dScaleY As Double = 1

            hDC = IntPtr.Zero
            dScaleX = 1
            dScaleY = 1

            Try
                'Get a device context for the screen
                hDC = CreateDCA("DISPLAY", oScreen.DeviceName, Nothing, Nothing)
            Catch
            End Try

            If hDC <> IntPtr.Zero Then
                Try
                    'Get Graphics object from DC and get the current DPI
                    Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(hDC)
                    dScaleX = g.DpiX / 96
                    dScaleY = g.DpiY / 96
                    g.Dispose()

                Catch ex As Exception
                End Try

                'Clean up the device context
                DeleteDC(hDC)
            End If

            Me.Top = oScreen.WorkingArea.Bottom / dScaleY - Me.ActualHeight
            Me.Left = oScreen.WorkingArea.Right / dScaleX - Me.ActualWidth
        End If

        ' The constructor made the window topmost so it first appears above other windows;
        ' clearing it now stops it staying above them.
        Me.Topmost = False

    End Sub

    Public Sub New(oAlarmItem As RMAlarmItem)

        '  This call is required by the designer.
        InitializeComponent()

        Me.tbTitle.Text = oAlarmItem.Title
        Me.tbMessage.Text = oAlarmItem.Message

        ' The matter label and details are only shown when matter text is present; otherwise they
        ' keep their XAML visibility.
        If (oAlarmItem.MatterInfo <> "") Then
            Me.lblMatter.Visibility = Visibility.Visible
            Me.lblMatterDetails.Text = oAlarmItem.MatterInfo
            lblMatterDetails.Visibility = Visibility.Visible
        End If

        ' Each disabled placeholder gets the same default tooltip, and the Action case below
        ' replaces three of them.
        Dim sNotAvailableToolTip As String = ResCode.GetResourceString("RMActionNotAvailable")
        Me.gActionedDisabled.ToolTip = sNotAvailableToolTip
        Me.gDetailDisabled.ToolTip = sNotAvailableToolTip
        Me.gDisableDisabled.ToolTip = sNotAvailableToolTip
        Me.gDismissDisabled.ToolTip = sNotAvailableToolTip
        Me.gHoldDisabled.ToolTip = sNotAvailableToolTip
        Me.gSnoozeDisabled.ToolTip = sNotAvailableToolTip

        ' Type descriptions other than these two leave every button as defined in the XAML.
        Select Case oAlarmItem.TypeDescription
            ' Performance alarms lose Actioned, Disable and Hold, but Dismiss and Snooze stay
            ' available.
            Case "Performance"
                '24 Aug 2017, prevent performance alarms from being closed immediately
                Me.btnActioned.Visibility = Visibility.Collapsed
                Me.gActionedDisabled.Visibility = Visibility.Visible

                Me.btnDisable.Visibility = Visibility.Collapsed
                Me.gDisableDisabled.Visibility = Visibility.Visible

                Me.btnHold.Visibility = Visibility.Collapsed
                Me.gHoldDisabled.Visibility = Visibility.Visible

            ' Action alarms lose Actioned, Dismiss and Hold, get diary-specific tooltips, and show
            ' the go-to-action button instead.
            Case "Action"
                Me.gActionedDisabled.ToolTip = ResCode.GetResourceString("RMCannotActionDiary")
                Me.btnActioned.Visibility = Visibility.Collapsed
                Me.gActionedDisabled.Visibility = Visibility.Visible

                Me.gDismissDisabled.ToolTip = ResCode.GetResourceString("RMCannotActionDiary")
                Me.btnDismiss.Visibility = Visibility.Collapsed
                Me.gDismissDisabled.Visibility = Visibility.Visible

                Me.gHoldDisabled.ToolTip = ResCode.GetResourceString("RMCannotHoldDiary")
                Me.btnHold.Visibility = Visibility.Collapsed
                Me.gHoldDisabled.Visibility = Visibility.Visible

                Me.btnGoToAction.Visibility = Visibility.Visible
        End Select

        'Add go to case button if the alarm is linked to a case
        If oAlarmItem.MatterRef <> "" Then Me.btnGoToCase.Visibility = Visibility.Visible

        ' Assigning the WithEvents field is what starts the LocationChanged handling.
        Me.oMain = Globals.oMainWindow
        Me.moAlarmItem = oAlarmItem

        Me.Topmost = True

    End Sub

    Private Sub oMain_LocationChanged(sender As Object, e As EventArgs) Handles oMain.LocationChanged
        ' This only acts while no owner is set, so after the first qualifying move later moves do
        ' nothing.
        If Me.oMain.WindowState <> WindowState.Minimized AndAlso Me.Owner Is Nothing Then

            'Assume this means the main window has come off a maximized state
            'set appropriate owner and redisplay this form
            Me.Owner = Me.oMain
            ' The window stays collapsed until the timer tick makes it visible again.
            Me.Visibility = Visibility.Collapsed

            'Delay is to give main app window time to get sorted
            If Not Me.dtRedisplay Is Nothing Then
                ' Any earlier timer is dropped first so that only one redisplay is ever pending.
                Me.dtRedisplay.Stop()
                Me.dtRedisplay = Nothing
            End If

            Me.dtRedisplay = New System.Windows.Forms.Timer
            Me.dtRedisplay.Interval = 10
            Me.dtRedisplay.Start()
        End If
    End Sub

    Private Sub dtRedisplay_Tick(sender As Object, e As EventArgs) Handles dtRedisplay.Tick

        ' The timer is stopped and released before anything else, so the window reappears only
        ' once per move.
        If Not Me.dtRedisplay Is Nothing Then
            Me.dtRedisplay.Stop()
            Me.dtRedisplay = Nothing
        End If

        If Not Me.mbClosed Then Me.Visibility = Visibility.Visible

    End Sub

    Private Sub gHideForm_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gHideForm.MouseUp

        ' Hiding leaves the alarm unchanged and only resumes the alarm system before closing.
        Globals.oMainWindow.ResumeRMAlarmSystem()

        Me.Close()

    End Sub

    Private Sub MenuGrid_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gHideForm.MouseEnter
        Dim oItem As Grid = CType(((CType(sender, Grid))), Grid)

        ' Highlights the hide area while the mouse is over it; the MouseLeave handler below clears
        ' the highlight.
        oItem.Background = Brushes.LightCyan
    End Sub

    Private Sub MenuGrid_(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gHideForm.MouseLeave
        Dim oItem As Grid = CType(((CType(sender, Grid))), Grid)

        oItem.Background = Brushes.Transparent
    End Sub

    Private Sub btnSnooze_Click(sender As Object, e As RoutedEventArgs) Handles btnSnooze.Click

        ' The snooze length is the spin editor's EditValue, passed through unchanged.
        RMAlarmHandler.SnoozeAlarm(Me.moAlarmItem, spSnoozeMinutes.EditValue)

        Globals.oMainWindow.ResumeRMAlarmSystem()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opening the case leaves this popup open and does not resume the alarm system.
    ''' </summary>
    Private Sub btnGoToCase_Click(sender As Object, e As RoutedEventArgs) Handles btnGoToCase.Click

        'Going straight to a case from the side alarm panel

        'Close any existing modules other than case list and load matter
        If Globals.oMainWindow.moLoadScreen IsNot Nothing Then
            Globals.oMainWindow.moLoadScreen = Nothing
            Globals.oMainWindow.MainCenterForm.gCenterPage.Children.Clear()
            Globals.oMainWindow.MainRibbonBar.Visibility = Visibility.Visible
        End If

        Globals.DoOpenCase(Me.moAlarmItem.MatterRef)

    End Sub
    Private Sub btnGoToAction_Click(sender As Object, e As RoutedEventArgs) Handles btnGoToAction.Click

        Dim nActionID As Integer

        'Close any existing modules other than case list and load matter
        If Globals.oMainWindow.moLoadScreen IsNot Nothing Then
            Globals.oMainWindow.moLoadScreen = Nothing
            Globals.oMainWindow.MainCenterForm.gCenterPage.Children.Clear()
            Globals.oMainWindow.MainRibbonBar.Visibility = Visibility.Visible
        End If

        'Set the matter fields to the correct matter
        Globals.SetCurrentMatterAndFormFields(Me.moAlarmItem.MatterRef)

        ' A fresh CurrentAction is set before switching the bottom menu to ClientCase, whose
        ' returned page is used as the case diary.
        Globals.oMainWindow.moCurrentAction = New CurrentAction
        Dim oDiaryForm As CaseDiaryPage = Globals.oMainWindow.MainBottomMenu.SetActive("ClientCase")

        ' If reading LinkID throws, nActionID stays 0 and that value is passed to the diary page.
        Try
            nActionID = Me.moAlarmItem.LinkID
        Catch ex As Exception
        End Try

        ' Tells the diary page to select this action ID once its fetch finishes, rather than
        ' selecting it right away.
        oDiaryForm.mnAfterFetchAction = CaseDiaryPage.AfterFetchAction.SelectID
        oDiaryForm.mnAfterFetchActionID = nActionID

    End Sub
    ''' <summary>
    ''' Shared by the Dismiss, Disable, Hold and Actioned buttons, which differ only in the action
    ''' string passed to the handler.
    ''' </summary>
    Private Sub PerformAlarmAction(sAlarmID As String, sAction As String)

        RMAlarmHandler.PerformAlarmAction(sAlarmID, sAction)

        Globals.oMainWindow.ResumeRMAlarmSystem()
        Me.Close()
    End Sub

    Private Sub btnDismiss_Click(sender As Object, e As RoutedEventArgs) Handles btnDismiss.Click
        PerformAlarmAction(Me.moAlarmItem.ID, "Dismiss")

    End Sub

    Private Sub btnDisable_Click(sender As Object, e As RoutedEventArgs) Handles btnDisable.Click
        PerformAlarmAction(Me.moAlarmItem.ID, "Disable")
    End Sub

    Private Sub btnHold_Click(sender As Object, e As RoutedEventArgs) Handles btnHold.Click
        PerformAlarmAction(Me.moAlarmItem.ID, "Hold")
    End Sub

    Private Sub btnActioned_Click(sender As Object, e As RoutedEventArgs) Handles btnActioned.Click
        PerformAlarmAction(Me.moAlarmItem.ID, "Action")
    End Sub

    Private Sub btnDetail_Click(sender As Object, e As RoutedEventArgs) Handles btnDetail.Click

        ' Showing the details keeps this popup open and does not resume the alarm system.
        RMAlarmHandler.ShowAlarm(Me.moAlarmItem, Nothing, True)
    End Sub

End Class
