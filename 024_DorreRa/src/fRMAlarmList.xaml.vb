' A WPF dialog that lists remote-monitoring alarms for one handler and lets the user disable,
' hold, snooze or open selected alarms. The constructor's mode picks which query ListAlarms runs:
' active alarms only, or all alarms filtered by four status checkboxes. After every action the
' list is reloaded with ListAlarms(True), so the window closes as soon as the reload returns no
' alarms. mbLoading stays True until AfterLoad finishes, which keeps the control events raised
' during setup from reloading the list. Opening an alarm's details is put off through a short
' one-shot WinForms timer instead of running inside the click handler.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports KHSkins

Public Class RMAlarmListWindow
    Implements IDialog
    Implements IDisposable

    ''' <summary>
    ''' Starts True so the Checked and SelectionChanged events raised while AfterLoad fills the
    ''' controls do not each reload the list; AfterLoad lists once itself and then clears the flag.
    ''' </summary>
    Private mbLoading As Boolean = True

    ''' <summary>
    ''' One-shot timer, created fresh for each detail request and stopped and released on its first
    ''' tick.
    ''' </summary>
    Private WithEvents mdtShowAlarmDetail As System.Windows.Forms.Timer
    Enum Whatlist
        Active
        Complete
    End Enum
    ''' <summary>
    ''' Set by the constructor; ListAlarms treats Active, or any value other than Complete, as the
    ''' active-only query.
    ''' </summary>
    Private mnWhat As Whatlist = Whatlist.Active
    Public Sub AfterLoad() Implements IDialog.AfterLoad

        ' The handler whose code matches the current user's handler is preselected, so the first
        ' listing is for that handler.
        Dim dalHandlerList As List(Of HandlerListItem) = HandlerListItem.GetActiveHandlers(False)

        cmHandler.ItemsSource = dalHandlerList
        For Each dalItem As HandlerListItem In dalHandlerList
            If dalItem.Code = CurrentUser.msCurrentHandler Then
                cmHandler.SelectedItem = dalItem
            End If
            ' For supervisors the handler combo is made non-interactive, so they cannot switch
            ' away from the preselected handler.
            If KHSkin.IsSupervisor Then
                cmHandler.IsHitTestVisible = False
                cmHandler.IsEditable = False
                cmHandler.Focusable = False
                cmHandler.IsReadOnly = True
            End If
        Next

        ' All four filters start on, and their Checked events are ignored because mbLoading is
        ' still True; only Complete mode reads them.
        cbShowActioned.IsChecked = True
        cbShowActive.IsChecked = True
        cbShowHold.IsChecked = True
        cbShowDisabled.IsChecked = True

        ListAlarms(False)

        mbLoading = False
    End Sub

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Public Sub New(nWhat As Whatlist)

        InitializeComponent()

        mnWhat = nWhat
        dcLoad.DoLoaded(Me)

    End Sub
    ''' <summary>
    ''' The handler code comes from the combo selection, or from the current user when nothing is
    ''' selected. Complete mode also shows the filter border and passes the four checkbox states.
    ''' When bCloseWhenEmpty is True, a Nothing or zero-count result closes the window without
    ''' binding. For example, if the last remaining alarm is disabled and the reload returns 0
    ''' items, the window closes.
    ''' </summary>
    Private Sub ListAlarms(bCloseWhenEmpty As Boolean)

        Dim sHandler As String

        If cmHandler.SelectedItem Is Nothing Then
            sHandler = CurrentUser.msCurrentHandler
        Else
            sHandler = CType(cmHandler.SelectedItem, HandlerListItem).Code
        End If

        Dim dalAlarms As List(Of RMAlarmItem)
        Select Case mnWhat
            Case Whatlist.Active
                dalAlarms = RMAlarmItem.ListActiveAlarms(sHandler)
            Case Whatlist.Complete
                bdrAlarmTypes.Visibility = Visibility.Visible
                dalAlarms = RMAlarmItem.ListAllAlarms(sHandler, cbShowActive.IsChecked.Value, cbShowActioned.IsChecked.Value, cbShowDisabled.IsChecked.Value, cbShowHold.IsChecked.Value)
            Case Else
                dalAlarms = RMAlarmItem.ListActiveAlarms(sHandler)
        End Select
        If bCloseWhenEmpty Then
            If dalAlarms Is Nothing Then
                Me.Close()
                Exit Sub
            End If
            If dalAlarms.Count = 0 Then
                Me.Close()
                Exit Sub
            End If
        End If
        gActiveAlarms.ItemsSource = dalAlarms
    End Sub

    ''' <summary>
    ''' Shared by the Checked and Unchecked events of all four filter boxes; any change reloads the
    ''' list but never closes the window.
    ''' </summary>
    Private Sub ChangeListSelection(sender As Object, e As RoutedEventArgs) Handles cbShowActive.Checked, cbShowActive.Unchecked, cbShowHold.Checked, cbShowHold.Unchecked, cbShowDisabled.Checked, cbShowDisabled.Unchecked, cbShowActioned.Checked, cbShowActioned.Unchecked
        If mbLoading Then
            Exit Sub
        End If
        ListAlarms(False)
    End Sub

    Private Sub cmHandler_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmHandler.SelectionChanged
        If Not mbLoading Then
            ListAlarms(False)
        End If
    End Sub

    ''' <summary>
    ''' Performance alarms are skipped and only flagged, and every other selected alarm gets the
    ''' "Disable" action. The information message appears once after the loop, however many
    ''' Performance items were selected. For example, selecting two Performance alarms and one other
    ''' alarm disables one alarm and shows one message.
    ''' </summary>
    Private Sub btnDisable_Click(sender As Object, e As RoutedEventArgs) Handles btnDisable.Click
        Dim rmItem As RMAlarmItem
        Dim bDidPerfDisable As Boolean = False
        If gActiveAlarms.SelectedItems Is Nothing Then
            Exit Sub
        End If
        If gActiveAlarms.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        For rowdex As Integer = 0 To gActiveAlarms.SelectedItems.Count - 1
            rmItem = TryCast(gActiveAlarms.SelectedItems(rowdex), RMAlarmItem)
            If rmItem IsNot Nothing Then
                Select Case rmItem.TypeDescription
                    Case "Performance"
                        bDidPerfDisable = True
                    Case Else
                        RMAlarmHandler.PerformAlarmAction(rmItem.ID, "Disable")
                End Select
            End If

        Next
        If bDidPerfDisable Then
            Dim dalButtonList As New List(Of String)
            dalButtonList.Add(KHSkin.GetResourceString("OkButton"))

            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RMNotApplicable"), ResCode.GetResourceString("UpdateScriptNote"), MessageDialog.IconType.Information, dalButtonList, Nothing, 1)

        End If
        ListAlarms(True)
    End Sub

    ''' <summary>
    ''' Same pattern as Disable, but both Performance and Action alarms are skipped here, which
    ''' matches the Hold button rules in ProcessSelectionChange.
    ''' </summary>
    Private Sub btnOnHold_Click(sender As Object, e As RoutedEventArgs) Handles btnOnHold.Click

        Dim rmItem As RMAlarmItem
        Dim bDidPerfWarn As Boolean = False
        If gActiveAlarms.SelectedItems Is Nothing Then
            Exit Sub
        End If
        If gActiveAlarms.SelectedItems.Count = 0 Then
            Exit Sub
        End If


        For rowdex As Integer = 0 To gActiveAlarms.SelectedItems.Count - 1
            rmItem = TryCast(gActiveAlarms.SelectedItems(rowdex), RMAlarmItem)

            If rmItem IsNot Nothing Then
                Select Case rmItem.TypeDescription
                    Case "Performance", "Action"
                        bDidPerfWarn = True
                    Case Else
                        RMAlarmHandler.PerformAlarmAction(rmItem.ID, "Hold")
                End Select
            End If
        Next
        If bDidPerfWarn Then
            Dim dalButtonList As New List(Of String)
            dalButtonList.Add(KHSkin.GetResourceString("OkButton"))

            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RMNotApplicable"), ResCode.GetResourceString("UpdateScriptNote"), MessageDialog.IconType.Information, dalButtonList, Nothing, 1)

        End If
        ListAlarms(True)

    End Sub
    ''' <summary>
    ''' Snoozes every selected RMAlarmItem with no type check, using the spinner value converted
    ''' with CInt as the number of minutes.
    ''' </summary>
    Private Sub btnSnooze_Click(sender As Object, e As RoutedEventArgs) Handles btnSnooze.Click
        Dim rmItem As RMAlarmItem
        If gActiveAlarms.SelectedItems Is Nothing Then
            Exit Sub
        End If
        If gActiveAlarms.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        For rowdex As Integer = 0 To gActiveAlarms.SelectedItems.Count - 1
            rmItem = TryCast(gActiveAlarms.SelectedItems(rowdex), RMAlarmItem)

            If rmItem IsNot Nothing Then
                RMAlarmHandler.SnoozeAlarm(rmItem, CInt(spSnoozeMinutes.EditValue))
            End If

        Next
        ListAlarms(True)

    End Sub

    ''' <summary>
    ''' Re-evaluates the button states whenever the window regains focus, for example after a detail
    ''' window opened from here is closed.
    ''' </summary>
    Private Sub RMAlarmList_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ProcessSelectionChange()
    End Sub
    Private Sub gActiveAlarms_SelectionChanged(sender As Object, e As GridSelectionChangedEventArgs) Handles gActiveAlarms.SelectionChanged
        If mbLoading Then
            Exit Sub
        End If
        ProcessSelectionChange()

    End Sub
    ''' <summary>
    ''' Every button is disabled first and then switched on by each selected item, so a button is
    ''' enabled if any selected item allows it. For example, with one Performance alarm and one
    ''' other alarm selected, Hold is enabled, but clicking it still skips the Performance alarm.
    ''' Details needs exactly one selected row.
    ''' </summary>
    Private Sub ProcessSelectionChange()
        btnDisable.IsEnabled = False
        btnOnHold.IsEnabled = False
        btnSnooze.IsEnabled = False
        cmDetails.IsEnabled = False
        If gActiveAlarms.SelectedItems Is Nothing Then
            Exit Sub
        End If
        If gActiveAlarms.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Dim rmItem As RMAlarmItem

        For rowdex As Integer = 0 To gActiveAlarms.SelectedItems.Count - 1
            rmItem = TryCast(gActiveAlarms.SelectedItems(rowdex), RMAlarmItem)
            If rmItem Is Nothing Then
                Continue For
            End If
            btnSnooze.IsEnabled = True
            Select Case rmItem.TypeDescription
                ' Performance alarms enable only Snooze, which was already set above.
                Case "Performance"
                ' Action alarms can be disabled but not put on hold.
                Case "Action"
                    btnDisable.IsEnabled = True
                Case Else
                    btnDisable.IsEnabled = True
                    btnOnHold.IsEnabled = True
            End Select

        Next
        If gActiveAlarms.SelectedItems.Count = 1 Then
            cmDetails.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Double-click and the Details button both start the same 10 ms timer. Any pending timer is
    ''' stopped and dropped first, so only one tick leads to a detail window.
    ''' </summary>
    Private Sub gActiveAlarmsView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gActiveAlarmsView.RowDoubleClick
        If mdtShowAlarmDetail IsNot Nothing Then
            mdtShowAlarmDetail.Stop()
            mdtShowAlarmDetail = Nothing
        End If
        mdtShowAlarmDetail = New Windows.Forms.Timer
        mdtShowAlarmDetail.Interval = 10
        mdtShowAlarmDetail.Start()
    End Sub

    Private Sub cmDetails_Click(sender As Object, e As RoutedEventArgs) Handles cmDetails.Click
        If mdtShowAlarmDetail IsNot Nothing Then
            mdtShowAlarmDetail.Stop()
            mdtShowAlarmDetail = Nothing
        End If
        mdtShowAlarmDetail = New Windows.Forms.Timer
        mdtShowAlarmDetail.Interval = 10
        mdtShowAlarmDetail.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped and released on its first tick so it acts once. The selection is
    ''' checked again because it may have changed since the request, and it must still be exactly
    ''' one RMAlarmItem. After the detail window returns, the list reloads and the window closes if
    ''' the reload is empty.
    ''' </summary>
    Private Sub mdtShowAlarmDetail_Tick(sender As Object, e As EventArgs) Handles mdtShowAlarmDetail.Tick

        If mdtShowAlarmDetail IsNot Nothing Then
            mdtShowAlarmDetail.Stop()
            mdtShowAlarmDetail = Nothing
        End If
        If gActiveAlarms.SelectedItems Is Nothing Then
            Exit Sub
        End If
        If gActiveAlarms.SelectedItems.Count <> 1 Then
            Exit Sub
        End If
        Dim rmItem As RMAlarmItem = TryCast(gActiveAlarms.SelectedItems(0), RMAlarmItem)
        If rmItem Is Nothing Then
            Exit Sub
        End If
        RMAlarmHandler.ShowAlarm(rmItem, Window.GetWindow(Me), False)
        ListAlarms(True)

    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mdtShowAlarmDetail IsNot Nothing Then
                    mdtShowAlarmDetail.Stop()
                    mdtShowAlarmDetail = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
