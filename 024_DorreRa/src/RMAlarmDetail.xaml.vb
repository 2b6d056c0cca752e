' Shows one alarm item in a dialog, lets the user edit it or act on it, and for performance alarms
' lists the results of a performance run in a grid. The constructor stores the item and sizes the
' window, and AfterLoad copies the item into the controls and locks every type except Generic
' Alarm and Case Related. Each button first calls SaveAlarm, then snoozes the alarm or hands an
' action to RMAlarmHandler, sets CloseAlarmDialogs and closes the dialog. For performance alarms
' the shared handler from the main window runs in the background, and its completion event swaps
' the wait overlay for the results grid. The matter selector switches the type text between Case
' Related and Generic Alarm and refreshes the matter description label.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid

Partial Public Class AlarmDetailDialog
    Implements IDialog, IDisposable

    ''' <summary>
    ''' The item is stored before InitializeComponent so the type check below can use it; only
    ''' performance alarms get the taller window, the results container and the wait overlay.
    ''' </summary>
    Public Sub New(oAlarmItem As RMAlarmItem)
        mbLoading = True
        Me.moAlarmItem = oAlarmItem
        InitializeComponent()

        If Me.moAlarmItem.TypeDescription = "Performance" Then
            Me.Height = 700
            Me.MinHeight = 350
            gPerformanceAlarmsContainer.Visibility = Windows.Visibility.Visible
            gWait.Visibility = Windows.Visibility.Visible
        End If

        dcLoad.DoLoaded(Me)
    End Sub

    Dim mbLoading As Boolean
    Public Sub AfterLoad() Implements IDialog.AfterLoad

        dpDate.EditValue = moAlarmItem.DeferredDate.Date
        ' The time editor holds minutes since midnight, so a DeferredDate at 14:30 gives
        ' DateDiff(...) = 870; SaveAlarm adds these minutes back onto the picked date.
        mteTime.ValueInMinutes = DateDiff(DateInterval.Minute, moAlarmItem.DeferredDate.Date, moAlarmItem.DeferredDate)
        tbType.Text = moAlarmItem.TypeDescription
        tbTitle.Text = moAlarmItem.Title
        tbMessage.Text = moAlarmItem.Message
        msMatter.CurrentMatter = moAlarmItem.MatterRef
        tbMatterCode.Text = moAlarmItem.MatterRef
        ' Assigning the selector's inner text box to this WithEvents field wires up
        ' oMatterCodeText_TextChanged, so clearing the code can reset the matter.
        oMatterCodeText = msMatter.txtCaseCode
        GetMatterDescription()

        If moAlarmItem.TypeDescription = "Performance" Then
            Dim iLinkNumber As Integer = 0
            ' Any failure reading LinkID leaves iLinkNumber at 0, so no performance run starts and
            ' the wait overlay stays visible.
            Try
                iLinkNumber = moAlarmItem.LinkID
            Catch

            End Try

            If iLinkNumber <> 0 Then
                ' The main window's handler goes into the WithEvents field so that its
                ' PerformanceAlarmRunComplete event reaches this dialog.
                moAlarmHandler = oMainWindow.moRMAlarmHandler
                moAlarmHandler.StartPerformanceAlarmThread(iLinkNumber)
            End If
        End If

        ' Only Generic Alarm and Case Related stay editable, matching the types SaveAlarm writes.
        ' Every other type gets read-only fields on the info background, shows the matter as plain
        ' text and hides Save.
        Select Case moAlarmItem.TypeDescription
            Case "Generic Alarm", "Case Related"
            Case Else
                tbMessage.IsHitTestVisible = False
                tbMessage.Focusable = False
                tbMessage.IsReadOnly = True
                tbMessage.Background = SystemColors.InfoBrush
                tbTitle.IsHitTestVisible = False
                tbTitle.Focusable = False
                tbTitle.IsReadOnly = True
                tbTitle.Background = SystemColors.InfoBrush
                dpDate.IsHitTestVisible = False
                dpDate.DateDisplay.IsHitTestVisible = False
                dpDate.DateDisplay.Focusable = False
                dpDate.DateDisplay.IsReadOnly = True
                dpDate.DateDisplay.Background = SystemColors.InfoBrush
                dpDate.PopUpCalendarButton.IsHitTestVisible = False
                dpDate.PopUpCalendarButton.Focusable = False
                dpDate.PopUpCalendarButton.IsEnabled = False
                dpDate.Focusable = False
                dpDate.IsReadOnly = True
                mteTime.IsHitTestVisible = False
                mteTime.Focusable = False
                mteTime.IsReadOnly = True
                tbMatterCode.Visibility = Windows.Visibility.Visible
                msMatter.Visibility = Windows.Visibility.Collapsed
                btnSave.Visibility = Windows.Visibility.Collapsed

        End Select

        mbLoading = False
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Property CloseAlarmDialogs() As Boolean = False

    ''' <summary>
    ''' Cancelled records the outcome before the close, so callers can read it afterwards.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private WithEvents moAlarmHandler As RMAlarmHandler = Nothing

    Private moAlarmItem As RMAlarmItem

    Private Sub SaveAlarm()
        ' A blank title or message keeps the stored value. The date is always rebuilt from the
        ' picker plus the minute count, so 870 minutes on a chosen day gives 14:30 on that day.
        If moAlarmItem.TypeDescription = "Generic Alarm" Or moAlarmItem.TypeDescription = "Case Related" Then
            If tbMessage.Text.Trim <> "" Then
                moAlarmItem.Message = tbMessage.Text
            End If
            If tbTitle.Text.Trim <> "" Then
                moAlarmItem.Title = tbTitle.Text
            End If

            moAlarmItem.DeferredDate = DateAdd(DateInterval.Minute, mteTime.ValueInMinutes, dpDate.DateTime.Value)
            moAlarmItem.MatterRef = msMatter.CurrentMatter.ToString.Trim()
            moAlarmItem.Save()
        End If
    End Sub

    Private Sub btnSnooze_Click(sender As Object, e As RoutedEventArgs) Handles btnSnooze.Click
        ' Saving first means the snooze applies to the item with the user's edits included.
        SaveAlarm()
        RMAlarmHandler.SnoozeAlarm(moAlarmItem, CInt(spSnoozeMinutes.EditValue))
        CloseAlarmDialogs = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Dismiss, Disable, Hold and Action all come through here. Edits are saved, then the alarm ID
    ''' and the action name go to the handler, and CloseAlarmDialogs is set before the close.
    ''' </summary>
    Private Sub PerformAlarmAction(sAlarmID As String, sAction As String)
        SaveAlarm()
        RMAlarmHandler.PerformAlarmAction(sAlarmID, sAction)
        CloseAlarmDialogs = True
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        SaveAlarm()

        CloseAlarmDialogs = True
        Me.Close()
    End Sub

    Private Sub btnDismiss_Click(sender As Object, e As RoutedEventArgs) Handles btnDismiss.Click
        PerformAlarmAction(moAlarmItem.ID, "Dismiss")
    End Sub

    Private Sub btnDisable_Click(sender As Object, e As RoutedEventArgs) Handles btnDisable.Click
        PerformAlarmAction(moAlarmItem.ID, "Disable")
    End Sub

    Private Sub btnHold_Click(sender As Object, e As RoutedEventArgs) Handles btnHold.Click
        PerformAlarmAction(moAlarmItem.ID, "Hold")
    End Sub

    Private Sub btnAction_Click(sender As Object, e As RoutedEventArgs) Handles btnAction.Click
        PerformAlarmAction(moAlarmItem.ID, "Action")
    End Sub

    Private Sub moAlarmHandler_PerformanceAlarmRunComplete() Handles moAlarmHandler.PerformanceAlarmRunComplete
        ' The grid takes over the handler's result list and the handler's field is then cleared,
        ' so the next run starts without the old list. The grid then replaces the wait overlay.
        gPerformanceAlarms.ItemsSource = moAlarmHandler.moRunPerformanceAlarms
        moAlarmHandler.moRunPerformanceAlarms = Nothing
        gPerformanceAlarms.Visibility = Windows.Visibility.Visible
        gWait.Visibility = Windows.Visibility.Collapsed
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing only drops this dialog's references to the handler and the item; the handler
        ' object itself is left alone.
        If Not Me.disposedValue Then
            If disposing Then
                If Me.moAlarmHandler IsNot Nothing Then
                    Me.moAlarmHandler = Nothing
                End If
                Me.moAlarmItem = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'DO NOT CHANGE THIS CODE. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' No selection, a selection of another type or an empty AlarmMatter disables both menu
    ''' commands. Go To Case needs only a matter, while Go To Action also needs a nonzero
    ''' AlarmActionID.
    ''' </summary>
    Private Sub gPerformanceAlarms_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles gPerformanceAlarms.SelectedItemChanged
        If gPerformanceAlarms.SelectedItem Is Nothing Then
            cmGoToAction.IsEnabled = False
            cmGoToCase.IsEnabled = False
            Exit Sub
        End If

        Dim oPerformanceAlarmItem As RMPerformanceAlarmItem = Nothing
        oPerformanceAlarmItem = TryCast(gPerformanceAlarms.SelectedItem, RMPerformanceAlarmItem)

        If oPerformanceAlarmItem Is Nothing Then
            cmGoToCase.IsEnabled = False
            cmGoToAction.IsEnabled = False
            Exit Sub
        End If

        If oPerformanceAlarmItem.AlarmMatter = "" Then
            cmGoToCase.IsEnabled = False
            cmGoToAction.IsEnabled = False
            Exit Sub
        End If

        cmGoToCase.IsEnabled = True

        If oPerformanceAlarmItem.AlarmActionID = 0 Then
            cmGoToAction.IsEnabled = False
            Exit Sub
        End If

        cmGoToAction.IsEnabled = True
    End Sub

    Private Sub cmGoToCase_Click(sender As Object, e As RoutedEventArgs) Handles cmGoToCase.Click
        ' These checks repeat the enablement rules, so the command does nothing if it is invoked
        ' while invalid.
        If gPerformanceAlarms.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim oPerformanceAlarmItem As RMPerformanceAlarmItem = Nothing
        oPerformanceAlarmItem = TryCast(gPerformanceAlarms.SelectedItem, RMPerformanceAlarmItem)

        If oPerformanceAlarmItem Is Nothing Then
            Exit Sub
        End If

        If oPerformanceAlarmItem.AlarmMatter = "" Then
            Exit Sub
        End If

        ' If the main window's load screen is up, it is dropped, the center page is emptied and
        ' the ribbon is shown before the case opens.
        If oMainWindow.moLoadScreen IsNot Nothing Then
            oMainWindow.moLoadScreen = Nothing
            oMainWindow.MainCenterForm.gCenterPage.Children.Clear()
            oMainWindow.MainRibbonBar.Visibility = Windows.Visibility.Visible
        End If

        DoOpenCase(oPerformanceAlarmItem.AlarmMatter)
    End Sub

    Private Sub cmGoToAction_Click(sender As Object, e As RoutedEventArgs) Handles cmGoToAction.Click
        ' These are the same checks as the enablement rules, including the nonzero action ID.
        If gPerformanceAlarms.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim oPerformanceAlarmItem As RMPerformanceAlarmItem = Nothing
        oPerformanceAlarmItem = TryCast(gPerformanceAlarms.SelectedItem, RMPerformanceAlarmItem)

        If oPerformanceAlarmItem Is Nothing Then
            Exit Sub
        End If

        If oPerformanceAlarmItem.AlarmMatter = "" Then
            Exit Sub
        End If

        If oPerformanceAlarmItem.AlarmActionID = 0 Then
            Exit Sub
        End If

        ' If the main window's load screen is up, it is cleared here as in cmGoToCase_Click.
        If oMainWindow.moLoadScreen IsNot Nothing Then
            oMainWindow.moLoadScreen = Nothing
            oMainWindow.MainCenterForm.gCenterPage.Children.Clear()
            oMainWindow.MainRibbonBar.Visibility = Windows.Visibility.Visible
        End If

        ' The matter becomes current and the current action is reset. The bottom menu then
        ' switches to the ClientCase page, which is told to select this action ID once it has
        ' fetched its data.
        SetCurrentMatterAndFormFields(oPerformanceAlarmItem.AlarmMatter)
        oMainWindow.moCurrentAction = New CurrentAction()
        Dim oCaseDiaryPage As CaseDiaryPage = DirectCast(oMainWindow.MainBottomMenu.SetActive("ClientCase"), CaseDiaryPage)
        oCaseDiaryPage.mnAfterFetchAction = CaseDiaryPage.AfterFetchAction.SelectID
        oCaseDiaryPage.mnAfterFetchActionID = oPerformanceAlarmItem.AlarmActionID

    End Sub

    Private Sub GetMatterDescription()
        Dim oDS As DataSet = Nothing

        ' The label is cleared first, so an empty matter, an empty result or a failed query leaves
        ' it blank.
        lblMatterDescription.Text = ""

        If String.IsNullOrEmpty(msMatter.CurrentMatter) = False Then
            Try
                oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterDatailsForTimeDayBook", New String() {msMatter.CurrentMatter})
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    ' The first row gives "Name / MatterDecription"; any exception from the query
                    ' or the column lookup is swallowed.
                    lblMatterDescription.Text = oDS.Tables(0).Rows(0)("Name").ToString.Trim & " / " & oDS.Tables(0).Rows(0)("MatterDecription").ToString.Trim
                End If

            Catch

            End Try

            If oDS IsNot Nothing Then
                oDS.Dispose()
                oDS = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Choosing a matter turns the alarm into a Case Related one and refreshes the description.
    ''' </summary>
    Private Sub msMatter_NewMatterSelected(sMatterCode As String) Handles msMatter.NewMatterSelected
        NewMatterSelected()
        tbType.Text = "Case Related"
        GetMatterDescription()
    End Sub

    Private WithEvents oMatterCodeText As System.Windows.Controls.TextBox
    Private Sub oMatterCodeText_TextChanged(sender As Object, e As TextChangedEventArgs) Handles oMatterCodeText.TextChanged
        ' Only an emptied code text has an effect here: it clears the matter, reverts the type to
        ' Generic Alarm and blanks the description.
        If oMatterCodeText.Text = "" Then
            msMatter.CurrentMatter = ""
            tbType.Text = "Generic Alarm"
            GetMatterDescription()
        End If
    End Sub


End Class
