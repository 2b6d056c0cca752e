Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

' The timer popup's own members that its code calls and no file held: the timer states, the first load,
' restarting an entry, and the handlers of the window and of the elements of its view.
Partial Public Class NewTimerPopup
    Inherits Window

    Public Enum NewTimerStatus
        Stopped
        Started
    End Enum

    ''' <summary>
    ''' Called once, when the shared popup is made: loads the day book, shows the auto-post and sync
    ''' settings, and carries on counting an entry that the day book still has running.
    ''' </summary>
    Private Sub InitialiseContent()
        ReloadDaybookGrid(True)
        SetAPT()
        RemoveHandler chkSyncRequired.Checked, AddressOf chkSyncRequired_CheckChanged
        RemoveHandler chkSyncRequired.Unchecked, AddressOf chkSyncRequired_CheckChanged
        chkSyncRequired.IsChecked = SyncRequired
        AddHandler chkSyncRequired.Checked, AddressOf chkSyncRequired_CheckChanged
        AddHandler chkSyncRequired.Unchecked, AddressOf chkSyncRequired_CheckChanged
        For Each oItem As TimerPopupDaybookItem In DayBook
            If oItem.StopwatchStatus = 0 Then
                TrackEntry(oItem, True)
                TimerStatus = NewTimerStatus.Started
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Restarts the day book entry with this record ID (My Day Book's restart).</summary>
    Public Shared Sub RestartTimer(ByVal nRecordID As Integer)
        If oNewTimerPopup Is Nothing Then Exit Sub
        For Each oItem As TimerPopupDaybookItem In oNewTimerPopup.DayBook
            If oItem.RecordID = nRecordID Then
                oNewTimerPopup.RestartSelectedTimer(oItem)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes an entry the running timer: the one running before is paused first. The count goes on from
    ''' the seconds saved when the entry was paused, or from its day book minutes when
    ''' bFromDaybookMinutes is set or nothing was saved. An entry from an earlier day is refused by
    ''' TimerStatus.
    ''' </summary>
    Public Sub RestartSelectedTimer(ByVal oItem As TimerPopupDaybookItem, Optional ByVal bFromDaybookMinutes As Boolean = False)
        If oItem Is Nothing Then Exit Sub
        If TimerStatus = NewTimerStatus.Started AndAlso mnTimerRecordID <> oItem.RecordID Then StopCurrentlyRunningTimer()
        TrackEntry(oItem, bFromDaybookMinutes)
        TimerStatus = NewTimerStatus.Started
    End Sub

    Private Sub TrackEntry(ByVal oItem As TimerPopupDaybookItem, ByVal bFromDaybookMinutes As Boolean)
        Dim nSeconds As Integer = oItem.SavedSeconds
        If bFromDaybookMinutes OrElse nSeconds = 0 Then nSeconds = Math.Max(oItem.TimeInMinutes, 0) * 60
        mnTimerRecordID = oItem.RecordID
        mnTimerStartTicks = TimeSpan.FromSeconds(nSeconds).Ticks
        mnLastMinuteValue = nSeconds \ 60
        mdTimerStart = Date.Now.Ticks
        If String.IsNullOrEmpty(oItem.MATTER) OrElse oItem.MATTER = "~" Then
            lTimerMatter.Text = "(Blank Timer)"
            gTimerName.ToolTip = Nothing
        Else
            lTimerMatter.Text = oItem.DisplayMatter
            gTimerName.ToolTip = oItem.MatterDetails
        End If
    End Sub

    ''' <summary>
    ''' Before a paused entry is restarted from the popup: while the timer keeps in step with the case
    ''' (SyncRequired), the entry's matter becomes the current matter.
    ''' </summary>
    Private Sub HandleNonRunningItem(ByVal oItem As TimerPopupDaybookItem)
        If oItem.StopwatchStatus = 0 OrElse Not SyncRequired Then Exit Sub
        If String.IsNullOrEmpty(oItem.MATTER) OrElse oItem.MATTER = "~" Then Exit Sub
        If oItem.MATTER <> oMainWindow.moCurrentMatter.MatterCode Then
            oMainWindow.moCurrentMatter.SetCurrentMatter(oItem.MATTER)
            Globals.SetTopBarClientCase()
        End If
    End Sub

    Private Function SelectedEntry() As TimerPopupDaybookItem
        If lvDaybook.SelectedItems.Count <> 1 Then Return Nothing
        Return TryCast(lvDaybook.SelectedItems(0), TimerPopupDaybookItem)
    End Function

    ''' <summary>Lets the window take the height of its content again (after the list or the panel below changes).</summary>
    Private Sub FitHeight()
        If ResizeMode <> ResizeMode.CanResize Then Exit Sub
        MinHeight = 0
        MaxHeight = Double.PositiveInfinity
        SizeToContent = SizeToContent.Height
    End Sub

#Region "Window events"

    Private Sub NewTimerPopup_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        MakeTimerTopmost()
    End Sub

    Private Sub NewTimerPopup_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        KillMyTimer()
        If oRotator IsNot Nothing Then oRotator.StopRotating()
        ' The next use makes a new popup.
        If moNewTimerPopup Is Me Then ClearPopup()
    End Sub

    ''' <summary>The turning stopwatch only turns while the popup shows and a timer runs.</summary>
    Private Sub NewTimerPopup_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If oRotator Is Nothing Then Exit Sub
        If IsVisible AndAlso mnTimerStatus = NewTimerStatus.Started AndAlso DisableHardwareAcceleration = False Then
            oRotator.StartRotating()
        Else
            oRotator.StopRotating()
        End If
    End Sub

    ''' <summary>
    ''' Some displays report a height that cuts the content off; half a second after the height changes
    ''' the window is fitted to its content again.
    ''' </summary>
    Private Sub NewTimerPopup_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If Not e.HeightChanged Then Exit Sub
        If dtSizeToHeightForBadDisplays Is Nothing Then
            dtSizeToHeightForBadDisplays = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
        End If
        dtSizeToHeightForBadDisplays.Stop()
        dtSizeToHeightForBadDisplays.Start()
    End Sub

    Private Sub dtSizeToHeightForBadDisplays_Tick(sender As Object, e As EventArgs) Handles dtSizeToHeightForBadDisplays.Tick
        dtSizeToHeightForBadDisplays.Stop()
        gMain.Measure(New Size(gMain.ActualWidth, Double.PositiveInfinity))
        If Math.Abs(gMain.DesiredSize.Height - gMain.ActualHeight) > 1 Then FitHeight()
    End Sub

#End Region

#Region "Element events"

    Private Sub chkSyncRequired_CheckChanged(sender As Object, e As RoutedEventArgs)
        SyncRequired = (chkSyncRequired.IsChecked = True)
    End Sub

    ''' <summary>Closes the popup once a running timer may stop (CloseIfNothingLeft calls it with no arguments).</summary>
    Private Sub xButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If RequestStopTimer(True) Then Close()
    End Sub

    Private Sub minButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub gStartTimer_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        TimerStatus = NewTimerStatus.Started
    End Sub

    Private Sub gStopTimer_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        RequestStopTimer()
    End Sub

    Private Sub ViewAllButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        oMainWindow.MainBottomMenu.SetActive("TimeCostingMain")
    End Sub

    Private Sub bEmptyTimer_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        AddTimer(String.Empty, 0, 0, True, False)
    End Sub

    Private Sub bShowButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        gOthers.Visibility = Visibility.Visible
        bShowButton.Visibility = Visibility.Collapsed
        bHideButton.Visibility = Visibility.Visible
        FitHeight()
    End Sub

    Private Sub bHideButton_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        gOthers.Visibility = Visibility.Collapsed
        bHideButton.Visibility = Visibility.Collapsed
        bShowButton.Visibility = Visibility.Visible
        FitHeight()
    End Sub

    Private Sub tbLetterA_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        AutoPostTimerOnCaseChange = Not AutoPostTimerOnCaseChange
    End Sub

    ''' <summary>The time slip of the running timer: its day book entry to fill in.</summary>
    Private Sub btnPopupTimeSlip_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If CurrentTimerID <> 0 Then UpdateDayBookEntry(CurrentTimerID, Me)
    End Sub

    Private Sub mAddTimer_Click(sender As Object, e As RoutedEventArgs)
        AddTimer(oMainWindow.moCurrentMatter.MatterCode, False)
    End Sub

    Private Sub mChangeTimer_Click(sender As Object, e As RoutedEventArgs)
        Dim oItem As TimerPopupDaybookItem = SelectedEntry()
        If oItem IsNot Nothing Then UpdateDayBookEntry(oItem.RecordID, Me)
    End Sub

    Private Sub mDeleteTimer_Click(sender As Object, e As RoutedEventArgs)
        DeleteDaybook()
    End Sub

    Private Sub mStartTimer_Click(sender As Object, e As RoutedEventArgs)
        Dim oItem As TimerPopupDaybookItem = SelectedEntry()
        If oItem Is Nothing Then Exit Sub
        HandleNonRunningItem(oItem)
        RestartSelectedTimer(oItem)
    End Sub

#End Region

End Class
