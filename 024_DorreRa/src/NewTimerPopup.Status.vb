' Drives the timer popup's running and stopped states, its on-screen clock, and the posting of the
' current handler's unposted day book entries. Setting TimerStatus is the hub. Starting shows the
' stop button, spins the rotator and creates a one-second DispatcherTimer whose ticks redraw the
' clock through SetTimeLabel. It then either restarts the current record in the database or hands
' off to AddTimer or RestartSelectedTimer. Stopping reverses this: it folds the elapsed time into
' the saved total and pauses the record in the database. Elapsed time is held as two tick counts,
' the total from earlier runs and the start of the current run, which SetTimeLabel and AddSeconds
' adjust. The shared entry points CheckUnpostDaybook, RequestStopTimer, GlobalPostDaybook and
' MakeTimerTopmost return early, or report True, when no popup instance exists.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml

Partial Public Class NewTimerPopup
    Inherits Window
    Implements INotifyPropertyChanged


#Region "Variables"

    ''' <summary>
    ''' Backing value for TimerStatus. It starts as Stopped, so the first set to Started runs the
    ''' full start path instead of the same-value early exit.
    ''' </summary>
    Private mnTimerStatus As NewTimerStatus = NewTimerStatus.Stopped

    Private mnLastMainTimerMouseDown As Int64 = 0

#End Region 'Variables

#Region "Properties"


#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Returns True when the caller may go on, and False only when the user picks Cancel. It is
    ''' skipped (returns True) when there is no popup or during auto log-off. It counts the current
    ''' handler's day book rows whose Post flag is "N". With rows, Yes posts everything and returns
    ''' True, No returns True and leaves them unposted, and Cancel returns False. Any other dialog
    ''' result falls through to bRet, which is False.
    ''' </summary>
    Public Shared Function CheckUnpostDaybook(oOwner As Window) As Boolean
        Dim bRet As Boolean = False
        If oNewTimerPopup Is Nothing = True Then
            Return True
        End If
        If IsAutoLoggingOff Then
            Return True
        End If
        Dim nMyDayBookNumberUnposted As Integer = 0
        Try
            Dim oMyDayBookDs As DataSet = Nothing
            Dim oFeCodePara As New OleDbParameter("FECode", OleDbType.VarChar, 10)
            Dim oPostPara As New OleDbParameter("Post", OleDbType.VarChar, 1)
            oFeCodePara.Value = CurrentUser.msCurrentHandler
            oPostPara.Value = "N"
            ' OleDb binds parameters by position, so the order in oParams must match the
            ' placeholders in the GetMyDayBook statement.
            Dim oParams() As OleDbParameter = {oFeCodePara, oPostPara}
            Try
                ' Without the shared data object, a temporary KHData is given the application name
                ' and the current handler before querying, so the count still works.
                If moKHD Is Nothing Then
                    Dim data = New EvlavelData.KHData
                    data.ApplicationName(GetMyAppName())
                    SetCurrentHandler(data)
                    oMyDayBookDs = data.FillDataSetWithoutTransaction(GetSQLStatement("GetMyDayBook"), oParams, True)
                Else
                    oMyDayBookDs = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetMyDayBook"), oParams, True)
                End If
            Catch
            End Try
            ' A failed query is swallowed and leaves the count at 0, so the method then returns
            ' True without asking.
            nMyDayBookNumberUnposted = 0
            If Not oMyDayBookDs Is Nothing Then
                If Not oMyDayBookDs.Tables Is Nothing Then
                    If oMyDayBookDs.Tables.Count > 0 Then
                        If Not oMyDayBookDs.Tables(0).Rows Is Nothing Then
                            nMyDayBookNumberUnposted = oMyDayBookDs.Tables(0).Rows.Count
                        End If
                    End If
                End If
                Try
                    oMyDayBookDs.Dispose()
                Catch
                End Try
                oMyDayBookDs = Nothing
            End If
        Catch ex As Exception
        End Try
        ' The cases follow the order the buttons are added in: 1 Yes, 2 No, 3 Cancel.
        If Not nMyDayBookNumberUnposted = 0 Then
            Dim oDayOptions As New List(Of String)
            oDayOptions.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oDayOptions.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            oDayOptions.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            Select Case Globals.ShowMessage(oOwner, GetResourceString("UnPostItemsText"), GetResourceString("MyDayBook"), MessageDialog.IconType.Question, oDayOptions, Nothing, 1)
            Case 1
                SetBusy()
                GlobalPostDaybook(oOwner)
                Return True
            Case 2
                Return True
            Case 3
                Return False
            End Select
        Else
            Return True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Marshals the redraw onto the popup's dispatcher at Render priority, and Invoke waits until
    ''' the label is set. False means the running total is only displayed, not folded into the saved
    ''' ticks.
    ''' </summary>
    Private Sub mdTimerTimer_Tick(sender As Object, e As EventArgs)
        If oNewTimerPopup Is Nothing = True Then
            Exit Sub
        End If
        oNewTimerPopup.Dispatcher.Invoke(New Action(Sub() SetTimeLabel(False)),
                     Windows.Threading.DispatcherPriority.Render)
    End Sub

    ''' <summary>
    ''' Discards any pending raise timer first. It arms a new 500 ms timer only when the popup
    ''' exists, has an owner, is visible and is not minimized. Calls that repeat within half a
    ''' second therefore collapse into one raise, done in dtTimerTopmost_Tick.
    ''' </summary>
    Public Shared Sub MakeTimerTopmost()
        Try
            If dtTimerTopmost Is Nothing = False Then
                Try
                    dtTimerTopmost.[Stop]()
                Catch
                End Try
                Try
                    dtTimerTopmost.Dispose()
                Catch
                End Try
                dtTimerTopmost = Nothing
            End If
            If oNewTimerPopup Is Nothing = True Then
                Exit Sub
            End If
            If oNewTimerPopup.Owner Is Nothing = True Then
                Exit Sub
            End If
            If oNewTimerPopup.Visibility = Visibility.Visible AndAlso Not oNewTimerPopup.WindowState = WindowState.Minimized Then
                ' Assigning to the field named in the Handles clause wires dtTimerTopmost_Tick
                ' automatically, and Enabled = True starts the countdown.
                dtTimerTopmost = New System.Windows.Forms.Timer
                dtTimerTopmost.Interval = 500
                dtTimerTopmost.Enabled = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One-shot handler: the timer is stopped and disposed before anything else, so each
    ''' MakeTimerTopmost call fires at most once.
    ''' </summary>
    Private Shared Sub dtTimerTopmost_Tick(sender As Object, e As EventArgs) Handles dtTimerTopmost.Tick
        If dtTimerTopmost Is Nothing = False Then
            Try
                dtTimerTopmost.[Stop]()
            Catch
            End Try
            Try
                dtTimerTopmost.Dispose()
            Catch
            End Try
            dtTimerTopmost = Nothing
        End If
        ' Topmost is flipped false, then true, then false. After each change a synchronous Invoke
        ' of an empty action at Render priority lets the dispatcher apply it before the next flip.
        ' The window is raised above others without staying topmost.
        oNewTimerPopup.Topmost = False
        If oNewTimerPopup.Dispatcher Is Nothing = False Then
            Try
                If oNewTimerPopup.Dispatcher.HasShutdownStarted = True OrElse oNewTimerPopup.Dispatcher.HasShutdownFinished = True Then
                Else
                    oNewTimerPopup.Dispatcher.Invoke(New Action(Sub() Globals.DummySub()), Windows.Threading.DispatcherPriority.Render)
                End If
            Catch
            End Try
        End If
        ' The raise is skipped while a modal loop runs on this thread. It is also skipped within
        ' 10 seconds after dGenerateOrLaunchFinished; an unset Date equals Nothing, so no wait
        ' applies then.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal = False Then
            If dGenerateOrLaunchFinished = Nothing OrElse DateDiff(DateInterval.Second, dGenerateOrLaunchFinished, DateTime.Now) >= 10 Then
                oNewTimerPopup.Topmost = True
                If oNewTimerPopup.Dispatcher Is Nothing = False Then
                    Try
                        If oNewTimerPopup.Dispatcher.HasShutdownStarted = True OrElse oNewTimerPopup.Dispatcher.HasShutdownFinished = True Then
                        Else
                            oNewTimerPopup.Dispatcher.Invoke(New Action(Sub() Globals.DummySub()), Windows.Threading.DispatcherPriority.Render)
                        End If
                    Catch
                    End Try
                End If
                oNewTimerPopup.Topmost = False
                ' Pulls the popup back inside the working area of the screen that holds its
                ' top-left corner, with a 5-unit margin, correcting only the bottom and right
                ' edges. Example: working area top 0, height 1040, popup Height 200 at Top 900.
                ' Then 1100 >= 1035, so Top becomes 1040 - 5 - 200 = 835.
                Dim oScreens As System.Windows.Forms.Screen() = System.Windows.Forms.Screen.AllScreens
                For Each oScreen As System.Windows.Forms.Screen In oScreens
                    If oNewTimerPopup.Left >= oScreen.WorkingArea.Left - 5 And
                        oNewTimerPopup.Left < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And
                        oNewTimerPopup.Top >= oScreen.WorkingArea.Top - 5 And
                        oNewTimerPopup.Top < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                        If oNewTimerPopup.Top + oNewTimerPopup.Height >= oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                            oNewTimerPopup.Top = oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 - oNewTimerPopup.Height
                        End If
                        If oNewTimerPopup.Left + oNewTimerPopup.Width >= oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 Then
                            oNewTimerPopup.Left = oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 - oNewTimerPopup.Width
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The shown time is mnTimerStartTicks (earlier runs) plus the ticks since mdTimerStart. With
    ''' bResetStartSeconds True, the elapsed part is also folded into mnTimerStartTicks.
    ''' </summary>
    Private Sub SetTimeLabel(bResetStartSeconds As Boolean)
        If oNewTimerPopup Is Nothing Then
            Exit Sub
        End If
        Dim nTotalTicks As Int64 = mnTimerStartTicks + (DateTime.Now.Ticks - mdTimerStart)
        ' Record ID 0 means no timer is attached, so the clock shows zero whatever the tick counts
        ' hold.
        If mnTimerRecordID = 0 Then
            lblTimer.Text = "00:00:00"
        Else
            ' Assigning the Double TotalSeconds to an Integer rounds to the nearest whole second
            ' rather than truncating.
            Dim nTotalSeconds As Integer = TimeSpan.FromTicks(nTotalTicks).TotalSeconds
            Try
                If nTotalSeconds < 0 Then
                    lblTimer.Text = "00:00:00"
                Else
                    ' Seconds are added to a midnight date, so hours wrap at 24: 3725 seconds
                    ' shows 01:02:05, while 90000 seconds shows 01:00:00.
                    lblTimer.Text = DateAdd(DateInterval.Second, nTotalSeconds, CDate("00:00:00")).ToString("HH:mm:ss")
                End If
            Catch
                lblTimer.Text = "00:00:00"
            End Try
            ' Whole minutes elapsed. SetTimerMinutes and the day book refresh run only when this
            ' passes mnLastMinuteValue. For example, going from 119 to 120 seconds moves the
            ' minute from 1 to 2 and saves once.
            Dim nMinuteValue As Integer = nTotalSeconds \ 60
            If nMinuteValue > mnLastMinuteValue Then
                SetTimerMinutes(mnTimerRecordID, nTotalSeconds, bResetStartSeconds)
                mnLastMinuteValue = nMinuteValue
                SetSystemDayBookValues(Nothing)
            End If
            ' The fold leaves mdTimerStart unchanged. The next run must reset it, as the Started
            ' branch of TimerStatus does, or the same elapsed time would be counted twice.
            If bResetStartSeconds = True Then
                nTotalTicks = mnTimerStartTicks + (DateTime.Now.Ticks - mdTimerStart)
                mnTimerStartTicks = nTotalTicks
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moving the current run's start back makes the elapsed time grow by nSeconds; a negative
    ''' value shortens it. A second is 10,000,000 ticks. The L suffix forces Long multiplication, so
    ''' 300 seconds (3,000,000,000 ticks) does not overflow Integer.
    ''' </summary>
    Public Shared Sub AddSeconds(nSeconds As Integer)
        Dim nSecondsTicks As Int64 = nSeconds * 10000000L
        mdTimerStart -= nSecondsTicks
    End Sub

    Public Shared Function RequestStopTimer() As Boolean
        Return RequestStopTimer(False)
    End Function

    ''' <summary>
    ''' Returns True when no timer is running or the user agrees to stop it. Returns False when the
    ''' user declines, so the caller should abandon its action. With bForClose,
    ''' DeleteZeroRunningTimer runs before the stop.
    ''' </summary>
    Public Shared Function RequestStopTimer(bForClose As Boolean) As Boolean
        If oNewTimerPopup Is Nothing Then
            Return True
        End If
        If oNewTimerPopup.TimerStatus = NewTimerStatus.Started Then
            Dim oPossibleValues As New List(Of String)
            oPossibleValues.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oPossibleValues.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim nReturnValue As Integer = Globals.ShowMessage(GetOwnerWindow(), GetResourceString("AboutToStopCurrentTimer"), GetResourceString("MyDayBook"), MessageDialog.IconType.Question, oPossibleValues, Nothing, 2)
            If nReturnValue = 1 Then    'Yes
                SetBusy()
                If bForClose = True Then
                    DeleteZeroRunningTimer()
                End If
                StopCurrentlyRunningTimer()
            Else    'no, cancel
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' If the attached record ID no longer appears in DayBook, the ribbon's StartTimer is called.
    ''' Nothing happens when no popup or record exists.
    ''' </summary>
    Public Sub ReStartExistingTimer()
        If oNewTimerPopup Is Nothing Then
            Exit Sub
        End If
        If mnTimerRecordID = 0 Then
            Exit Sub
        End If
        Dim bCurrentTimerInDaybook As Boolean = False
        For Each oItem In DayBook
            If oItem.RecordID = mnTimerRecordID Then
                bCurrentTimerInDaybook = True
                Exit For
            End If
        Next
        If bCurrentTimerInDaybook = False Then
            Globals.oMainWindow.MainRibbonBar.grbHome.StartTimer()
        End If
    End Sub

#End Region 'Methods


    ''' <summary>
    ''' The setter does the start and stop work; the getter only reads the backing field.
    ''' </summary>
    Public Property TimerStatus As NewTimerStatus
        Get
            Return mnTimerStatus
        End Get
        Set(value As NewTimerStatus)
            If oNewTimerPopup Is Nothing = True Then
                Exit Property
            End If
            ' Setting the current value again does nothing, except that Stopped still calls
            ' KillMyTimer.
            If mnTimerStatus = value Then
                If value = NewTimerStatus.Stopped Then
                    KillMyTimer()
                End If
                Exit Property
            End If
            ' When starting with no record and exactly one day book item selected, that item is
            ' restarted through HandleNonRunningItem and RestartSelectedTimer. The property is
            ' then left, so nothing below runs for that case, including the status write.
            If value = NewTimerStatus.Started Then
                ' Comparing the record ID with Nothing is a comparison with 0.
                If mnTimerRecordID = Nothing Then
                    Dim oTimerListItem As TimerPopupDaybookItem = Nothing
                    If lvDaybook.SelectedItems Is Nothing = False Then
                        If lvDaybook.SelectedItems.Count = 1 Then
                            Try
                                oTimerListItem = TryCast(lvDaybook.SelectedItems(0), TimerPopupDaybookItem)
                            Catch
                            End Try
                            If oTimerListItem Is Nothing = False Then
                                HandleNonRunningItem(oTimerListItem)
                                RestartSelectedTimer(oTimerListItem)
                                Exit Property
                            End If
                        End If
                    End If
                End If
            End If
            mnTimerStatus = value
            If mnTimerStatus = NewTimerStatus.Started Then
                gStartTimer.Visibility = Visibility.Collapsed
                gStopTimer.Visibility = Visibility.Visible
                oRotator.angle = 270
                If DisableHardwareAcceleration = False Then
                    oRotator.StartRotating()
                End If
                ' At ApplicationIdle priority, ticks come about once per second, only when the
                ' dispatcher is idle. The timer is created only if none exists, so repeated starts
                ' do not stack Tick handlers.
                If mdTimerTimer Is Nothing = True Then
                    mdTimerTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    mdTimerTimer.Interval = TimeSpan.FromSeconds(1)
                    mdTimerTimer.Start()
                    AddHandler mdTimerTimer.Tick, AddressOf mdTimerTimer_Tick
                End If
                ' The new run starts now; the shown total continues from mnTimerStartTicks.
                mdTimerStart = Date.Now.Ticks
                If mnTimerRecordID = Nothing Then
                    Dim oTimerListItem As TimerPopupDaybookItem = Nothing
                    If lvDaybook.SelectedItems Is Nothing = True Then
                        AddTimer("", False)
                    Else
                        If lvDaybook.SelectedItems.Count = 1 Then
                            Try
                                oTimerListItem = TryCast(lvDaybook.SelectedItems(0), TimerPopupDaybookItem)
                            Catch
                            End Try
                            If oTimerListItem Is Nothing = False Then
                                HandleNonRunningItem(oTimerListItem)
                                RestartSelectedTimer(oTimerListItem)
                            Else
                                AddTimer("", False)
                            End If
                        Else
                            AddTimer("", False)
                        End If
                    End If
                Else
                    ' With a record already attached, the matching DayBook item decides the
                    ' outcome.
                    Dim oCol = oNewTimerPopup.DayBook
                    If oCol Is Nothing = False Then
                        For Each oItem As TimerPopupDaybookItem In oCol
                            If oItem.RecordID = mnTimerRecordID Then
                                ' A negative minutes value cannot be restarted. The tick timer is
                                ' torn down, the user is told, and the record is paused in the
                                ' database. The UI is reset to stopped and the record ID cleared.
                                ' mnTimerStatus is written directly, so the setter is not entered
                                ' again.
                                If oItem.TimeInMinutes < 0 Then
                                    If Not (mdTimerTimer Is Nothing) Then
                                        RemoveHandler mdTimerTimer.Tick, AddressOf mdTimerTimer_Tick
                                        Try
                                            mdTimerTimer.[Stop]()
                                        Catch
                                        End Try
                                        Try
                                            mdTimerTimer.IsEnabled = False
                                        Catch
                                        End Try
                                        mdTimerTimer = Nothing
                                    End If
                                    Dim oAlertValues As New List(Of String)
                                    oAlertValues.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                    Globals.ShowMessage(oNewTimerPopup, GetResourceString("CannotRestartNegativeTimer"), GetResourceString("CannotRestartNegativeTimerHeader"), MessageDialog.IconType.Exclamation, oAlertValues, Nothing, 1)
                                    SetBusy()
                                    Dim oRecordIDParam As New OleDbParameter("@RecordID", OleDbType.Integer)
                                    oRecordIDParam.Value = oItem.RecordID
                                    Dim oparams() As OleDbParameter = {oRecordIDParam}
                                    moKHD.ExecuteNonQuery(GetSQLStatement("PauseDayBookEntry"), oparams, True)
                                    oItem.StopwatchStatus = 1
                                    '1 = paused
                                    oRotator.StopRotating()
                                    gStopTimer.Visibility = Visibility.Collapsed
                                    gStartTimer.Visibility = Visibility.Visible
                                    mnTimerStatus = NewTimerStatus.Stopped
                                    oNewTimerPopup.lTimerMatter.Text = String.Empty
                                    oNewTimerPopup.lblTimer.Text = "00:00:00"
                                    KillMyTimer()
                                    mnTimerRecordID = 0
                                    Exit Property
                                Else
                                    ' The restart result marks the item running (0) only when the
                                    ' first row's NewStopwatchStatus is 0. A failed or empty
                                    ' result leaves the item's status unchanged, even though the
                                    ' UI already shows running.
                                    SetBusy()
                                    Dim oRecordIDParam As New OleDbParameter("@RecordID", OleDbType.Integer)
                                    oRecordIDParam.Value = oItem.RecordID
                                    Dim oparams() As OleDbParameter = {oRecordIDParam}
                                    Dim oRet As DataSet = Nothing
                                    Try
                                        oRet = moKHD.FillDataSet(GetSQLStatement("RestartDayBookEntry"), oparams, True)
                                    Catch
                                    End Try
                                    If Not oRet Is Nothing Then
                                        If Not oRet.Tables Is Nothing Then
                                            If oRet.Tables.Count > 0 Then
                                                If Not oRet.Tables(0).Columns Is Nothing Then
                                                    If oRet.Tables(0).Columns.Contains("NewStopwatchStatus") Then
                                                        If Not oRet.Tables(0).Rows Is Nothing Then
                                                            If oRet.Tables(0).Rows.Count > 0 Then
                                                                If oRet.Tables(0).Rows(0)("NewStopwatchStatus") = 0 Then
                                                                    oItem.StopwatchStatus = 0
                                                                    SetSystemDayBookValues(Nothing)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        Try
                                            oRet.Dispose()
                                        Catch
                                        End Try
                                        oRet = Nothing
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                ' Stopping. The Tick handler is removed before the timer stops, so no redraw
                ' follows the fold.
                SetBusy()
                oRotator.StopRotating()
                gStopTimer.Visibility = Visibility.Collapsed
                gStartTimer.Visibility = Visibility.Visible
                If Not (mdTimerTimer Is Nothing) Then
                    RemoveHandler mdTimerTimer.Tick, AddressOf mdTimerTimer_Tick
                    Try
                        mdTimerTimer.[Stop]()
                    Catch
                    End Try
                    Try
                        mdTimerTimer.IsEnabled = False
                    Catch
                    End Try
                    mdTimerTimer = Nothing
                End If
                ' This must run before SavedSeconds is read, because it folds the current run into
                ' mnTimerStartTicks. Example: 120 s saved plus a 45 s run gives SavedSeconds 165.
                SetTimeLabel(True)
                If DayBook Is Nothing = False Then
                    For Each oItem As TimerPopupDaybookItem In DayBook
                        If oItem.RecordID = mnTimerRecordID Then
                            SetBusy()
                            oItem.SavedSeconds = TimeSpan.FromTicks(mnTimerStartTicks).TotalSeconds
                            Dim oRecordIDParam As New OleDbParameter("@RecordID", OleDbType.Integer)
                            oRecordIDParam.Value = oItem.RecordID
                            Dim oparams() As OleDbParameter = {oRecordIDParam}
                            moKHD.ExecuteNonQuery(GetSQLStatement("PauseDayBookEntry"), oparams, True)
                            oItem.StopwatchStatus = 1
                        End If
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A press does not start a drag at once. A timer set to a quarter of the system double-click
    ''' time checks later whether the button is still held, so a 500 ms setting gives 125 ms. Clicks
    ''' released sooner never become drags, and any earlier pending timer is discarded.
    ''' </summary>
    Private Sub gMain_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Not (dtDragMove Is Nothing) Then
            RemoveHandler dtDragMove.Tick, AddressOf dtDragMove_Tick
            Try
                dtDragMove.[Stop]()
            Catch
            End Try
            dtDragMove = Nothing
        End If
        dtDragMove = New System.Windows.Threading.DispatcherTimer
        dtDragMove.Interval = TimeSpan.FromMilliseconds(System.Windows.Forms.SystemInformation.DoubleClickTime / 4)
        dtDragMove.Start()
        AddHandler dtDragMove.Tick, AddressOf dtDragMove_Tick
    End Sub

    Private Sub dtDragMove_Tick(sender As Object, e As EventArgs)
        If Not (dtDragMove Is Nothing) Then
            RemoveHandler dtDragMove.Tick, AddressOf dtDragMove_Tick
            Try
                dtDragMove.[Stop]()
            Catch
            End Try
            dtDragMove = Nothing
        End If
        ' DragMove requires the left button to be down, hence this check.
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            oNewTimerPopup.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Parses the value as Decimal (0 if it does not parse), divides it by the current minutes
    ''' since midnight minus 540, and multiplies by 100. Example at 14:00 (840 minutes): a value of
    ''' 300 gives 100, so Normal; 150 gives 50, so Error. Exactly 75 also gives Error. Conversion
    ''' errors are logged, not thrown.
    ''' </summary>
    Private Shared Sub SetProgressBarColor(sProgressValue As String)
        Try
            Dim dProgress As Decimal = Nothing
            Decimal.TryParse(sProgressValue, dProgress)
            Dim nrProgress As Integer = (CDbl(dProgress) / (Now.TimeOfDay.TotalMinutes - 540) * 100)
            If nrProgress > 75 Then
                Globals.oMainWindow.TaskbarItemInfo.ProgressState = System.Windows.Shell.TaskbarItemProgressState.Normal
            Else
                Globals.oMainWindow.TaskbarItemInfo.ProgressState = System.Windows.Shell.TaskbarItemProgressState.Error
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup is hidden before posting. If the query throws, oDs stays Nothing, the error is
    ''' logged and its message is shown.
    ''' </summary>
    Public Shared Sub GlobalPostDaybook(oOwner As Window)
        ' oDs stays Nothing when posting fails, which skips the result handling below.
        Dim oDs As DataSet
        Dim oErr As Exception
        Try
            If oNewTimerPopup Is Nothing = True Then
                Exit Sub
            End If
            oNewTimerPopup.Hide()
            SetBusy()
            oDs = Nothing
            Try
                ' Builds one PostDayBook element. Its handler and updbyhandler attributes both
                ' hold the current handler, and its user attribute holds the Windows account name.
                ' The XML is sent as a single VarWChar parameter of size -1.
                Dim oAxleXML As New XmlDocument()
                Dim oTrans As XmlNode = Nothing
                Dim nAttribute As XmlAttribute

                oTrans = oAxleXML.CreateElement("PostDayBook")
                oAxleXML.AppendChild(oTrans)

                nAttribute = oAxleXML.CreateAttribute("handler")
                nAttribute.Value = CurrentUser.msCurrentHandler
                oTrans.Attributes.SetNamedItem(nAttribute)

                nAttribute = oAxleXML.CreateAttribute("updbyhandler")
                nAttribute.Value = CurrentUser.msCurrentHandler
                oTrans.Attributes.SetNamedItem(nAttribute)

                Dim oUser As WindowsIdentity = WindowsIdentity.GetCurrent()
                nAttribute = oAxleXML.CreateAttribute("user")
                nAttribute.Value = oUser.Name
                oTrans.Attributes.SetNamedItem(nAttribute)

                Dim oP1 As OleDbParameter = New OleDbParameter("@XML", OleDbType.VarWChar, -1)
                oP1.Value = oAxleXML.OuterXml

                Dim oparamarray() As OleDbParameter = {oP1}
                oDs = moKHD.FillDataSet(GetSQLStatement("PostMyDayBook"), oparamarray, True)

            Catch ex As Exception
                oErr = ex
                Application.LogHandledError(oErr)
                Dim oErrVals As List(Of String) = New List(Of String)
                oErrVals.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(oOwner, oErr.Message, GetResourceString("MyDayBook"), MessageDialog.IconType.Exclamation, oErrVals, Nothing, 1)
            End Try
            ' Two result shapes are handled. If the first column is TOTAL, a positive count of
            ' still-unposted entries raises one warning. Otherwise each row carries an AxleError
            ' text, shown in one dialog per row.
            If oDs Is Nothing = False Then
                If oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0 Then
                    If oDs.Tables(0).Columns(0).ColumnName = "TOTAL" Then
                        If oDs.Tables(0).Rows(0)("TOTAL") > 0 Then
                            Dim oVals As List(Of String) = New List(Of String)
                            oVals.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(oOwner, GetResourceString("UnpostedTimeEntry"), GetResourceString("MyDayBook"), MessageDialog.IconType.Warning, oVals, Nothing, 1)
                        End If
                    Else
                        For Each oRow As DataRow In oDs.Tables(0).Rows
                            Dim oVals As List(Of String) = New List(Of String)
                            oVals.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(oOwner, oRow("AxleError").ToString, GetResourceString("MyDayBook"), MessageDialog.IconType.Exclamation, oVals, Nothing, 1)
                        Next
                    End If
                End If
                ' The popup is not shown again here; it stays hidden after posting.
                oDs.Dispose()
                oDs = Nothing
            End If
        Catch e As Exception
            Application.LogHandledError(e)
        End Try
    End Sub

#Region "CloseButton"

#End Region 'CloseButton

    ''' <summary>
    ''' The rotator resource is looked up only after InitializeComponent has loaded the resources;
    ''' FindResource throws if the key is missing. The starting angle of 270 matches the one the
    ''' Started branch resets to.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        oRotator = TryCast(Me.FindResource("oRotator"), Rotator)
        oRotator.angle = 270
        oRotator.Increment = 6
        oRotator.Interval = 100
    End Sub

End Class
