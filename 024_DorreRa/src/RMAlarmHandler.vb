''' <summary>
''' Runs alarm checks on worker threads and hands their results back to the thread that created the
''' handler. The constructor captures that thread's Dispatcher and starts a DispatcherTimer; each
''' tick starts AlarmLoop on a fresh STA thread, which opens its own connection, runs two statements
''' and fills moTriggeredAlarms. A non-empty list queues DoPassOnAlarm on the Dispatcher, which sets
''' mbAlarmBeingHandled and raises AlarmWasTriggered; later checks are skipped until ResumeMonitor
''' clears that flag. StartPerformanceAlarmThread follows the same path for one statement, filling
''' moRunPerformanceAlarms and raising PerformanceAlarmRunComplete. The shared methods show dialogs
''' owned by the main window and write alarm status through DBCode.
''' </summary>
Public Class RMAlarmHandler
    Implements IDisposable

    ''' <summary>
    ''' The thread started by the latest tick, kept so the next tick or Dispose can abort it if it
    ''' is still running.
    ''' </summary>
    Private moAlarmLoop As System.Threading.Thread
    ''' <summary>
    ''' Read on the worker thread and written on the Dispatcher thread by DoPassOnAlarm and by
    ''' PauseMonitor and ResumeMonitor; while it is True each tick still starts a thread, but that
    ''' thread returns without touching the database.
    ''' </summary>
    Private mbAlarmBeingHandled As Boolean = False
    Private Event LaunchAlarm()
    Public Event AlarmWasTriggered()
    Public Event PerformanceAlarmRunComplete()
    ''' <summary>
    ''' Events queued through this run on whichever thread built the handler, so handlers can touch
    ''' WPF objects only if the handler was built on the UI thread.
    ''' </summary>
    Private myDispatcher As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' Replaced by each check that gets as far as the attention query and read by AlarmWasTriggered
    ''' handlers; if a check throws before the assignment, the list from the previous check stays.
    ''' </summary>
    Public moTriggeredAlarms As List(Of RMAlarmItem)
    ''' <summary>
    ''' Set on the performance thread and read by PerformanceAlarmRunComplete handlers; it is
    ''' Nothing after a run whose query threw, and it is left as it was when no connection could be
    ''' opened.
    ''' </summary>
    Public moRunPerformanceAlarms As List(Of RMPerformanceAlarmItem)
    ''' <summary>
    ''' Shared, so clearing it stops checks for every handler instance from their next tick on.
    ''' </summary>
    Public Shared mbAlarmSystemActive As Boolean = True

    Public Sub New()
        mdtAlarmLoop = New System.Windows.Threading.DispatcherTimer
        ' Only the first tick waits 30 seconds, because the tick handler widens the interval to 15
        ' minutes: a handler built at time 0 checks at 0:30, 15:30, 30:30 and so on.
        mdtAlarmLoop.Interval = System.TimeSpan.FromSeconds(30)
        mdtAlarmLoop.Start()
        myDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
    End Sub

    ''' <summary>
    ''' A check is skipped while closing down, while the alarm system is inactive, or while an alarm
    ''' is being handled. That flag is set by DoPassOnAlarm or PauseMonitor and cleared only by
    ''' ResumeMonitor. The check's own connection is closed and disposed only when a check actually ran.
    ''' </summary>
    Private Sub AlarmLoop()

        If Globals.ClosingDown = True Then Exit Sub

        'pdb 3307, 3308 - only process if the alarm system is active
        If mbAlarmSystemActive = True AndAlso
           mbAlarmBeingHandled = False Then

            ' Each check uses a connection of its own for the worker thread; if none is returned,
            ' the tick does nothing.
            Dim omKHD As EvlavelData.KHData = Globals.GetThreadConnection()
            If omKHD IsNot Nothing Then
            ProcessThreadData(omKHD)

            'kill the RENTARA data connection
            Try
                ' Close and Dispose run even when ProcessThreadData left early on an error, and
                ' their own errors are ignored so the thread ends without raising anything.
                omKHD.CloseConnection()
            Catch
            End Try

            'now get rid of the datbase object to release the database NOT closing or unloading it
            Try
                omKHD.Dispose()
            Catch
            End Try
            End If


        End If


    End Sub

    ''' <summary>
    ''' Each call starts a separate thread. Concurrent runs share moRunPerformanceAlarms, so the
    ''' field holds whichever run wrote it last.
    ''' </summary>
    Public Sub StartPerformanceAlarmThread(nStatementID As Integer)
        Dim oThread As New System.Threading.Thread(
            Sub()
                PerformanceAlarm(nStatementID)
            End Sub)
        oThread.SetApartmentState(System.Threading.ApartmentState.STA)
        oThread.Start()
    End Sub

    Private Sub PerformanceAlarm(nStatementID As Integer)
        'USE THIS FOR THREADED QUERIES
        Dim omKHD As EvlavelData.KHData = Nothing
        ' A separate connection per thread, not the shared DBCode.moKHD.
        omKHD = Globals.GetThreadConnection()

        If omKHD IsNot Nothing Then
            Me.ProcessPerformanceAlarm(omKHD, nStatementID)
        End If

        If omKHD IsNot Nothing Then
            Try
                omKHD.CloseConnection()
            Catch
            End Try
            Try
                omKHD.Dispose()
            Catch
            End Try
            Try
                omKHD = Nothing
            Catch
            End Try
        End If

        ' Queued on the captured Dispatcher whether or not the run succeeded, so
        ' PerformanceAlarmRunComplete handlers run on the creating thread and must check
        ' moRunPerformanceAlarms for Nothing.
        Dim oPassOnAlarmDelegate As New PassOnAlarm(AddressOf RaisePerformanceAlarmRunComplete)
        Me.myDispatcher.BeginInvoke(oPassOnAlarmDelegate, New Object() {})

    End Sub

    Private Sub ProcessPerformanceAlarm(omKHD As EvlavelData.KHData, nStatementID As Integer)
        Dim oRunPerformanceAlarmData As List(Of RMPerformanceAlarmItem)
        ' Cleared before the query, so a run that throws leaves Nothing rather than the previous
        ' run's list. RunPerformanceAlarm returns an empty list on the failures it handles itself,
        ' so Nothing here means an exception escaped it.
        moRunPerformanceAlarms = Nothing
        oRunPerformanceAlarmData = Nothing

        Try
            oRunPerformanceAlarmData = RMPerformanceAlarmItem.RunPerformanceAlarm(omKHD, nStatementID)
        Catch
        End Try

        If oRunPerformanceAlarmData IsNot Nothing Then
            moRunPerformanceAlarms = oRunPerformanceAlarmData
        End If

    End Sub

    Private Sub RaisePerformanceAlarmRunComplete()
        RaiseEvent PerformanceAlarmRunComplete()
    End Sub

    Private Sub ProcessThreadData(ByVal omKHD As EvlavelData.KHData)

        Try
            ' Both statements get the current handler, and the second also gets a localized
            ' message. Their scalar results are ignored, and both run before the attention list is
            ' read.
            Dim params() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)}
            omKHD.ExecuteScalar(ResCode.GetSQLStatement("OrphanedAlarmCleanup"), params, True)

            'performance alarms
            params = {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                      New OleDb.OleDbParameter("@Message", ResCode.GetResourceString("RMPerformanceAlarmAlertMessage"))}
            omKHD.ExecuteScalar(ResCode.GetSQLStatement("AnyPerformanceAlarms"), params, True)


            'do the work
            moTriggeredAlarms = RMAlarmItem.ListAttentionAlarms(omKHD, CurrentUser.msCurrentHandler)
        Catch
            ' An error in any of the three steps ends the check with no event and leaves
            ' mbAlarmBeingHandled False, so the next tick tries again.
            Exit Sub
        End Try

        ' An empty list raises nothing, so checking simply continues on the 15-minute cycle.
        If moTriggeredAlarms IsNot Nothing AndAlso
            moTriggeredAlarms.Count > 0 Then
            If myDispatcher IsNot Nothing Then
                Dim oPassOnAlarmDelegate As New PassOnAlarm(AddressOf DoPassOnAlarm)
                ' BeginInvoke returns at once, so the worker thread finishes and closes its
                ' connection while the Dispatcher raises the event later.
                myDispatcher.BeginInvoke(oPassOnAlarmDelegate, New Object() {})
            End If
        End If

    End Sub

    Public Delegate Sub PassOnAlarm()
    ''' <summary>
    ''' Runs on the Dispatcher thread. The flag is set before the event is raised, so any check that
    ''' starts while handlers are still running is skipped until something calls ResumeMonitor.
    ''' </summary>
    Private Sub DoPassOnAlarm()
        'this way of doing it is critical to ensure that other processing has the chance to fire
        'if an alarm blocks use of the WPF objects no further processing can take place
        mbAlarmBeingHandled = True
        RaiseEvent AlarmWasTriggered()
    End Sub

    Public Sub ResumeMonitor()
        mbAlarmBeingHandled = False
    End Sub

    Public Sub PauseMonitor()
        ' Uses the same flag as a raised alarm, so one ResumeMonitor call undoes either.
        mbAlarmBeingHandled = True
    End Sub

    Public Shared Sub ShowAlarmMaintenanceDialog()
        Dim oAMD As RMAlarmMaintenanceDialog

        ' Each dialog method restores the main window first, shows the dialog modally with that
        ' window as owner, and disposes the dialog after ShowDialog returns.
        Globals.oMainWindow.RestoreMainWindow()

        oAMD = New RMAlarmMaintenanceDialog
        oAMD.Owner = Globals.oMainWindow

        oAMD.ShowDialog()
        oAMD.Dispose()

    End Sub

    Public Shared Sub ShowActiveAlarms()
        Dim oAL As RMAlarmListWindow

        Globals.oMainWindow.RestoreMainWindow()

        oAL = New RMAlarmListWindow(RMAlarmListWindow.Whatlist.Active)
        oAL.Owner = Globals.oMainWindow
        oAL.ShowDialog()
        oAL.Dispose()

    End Sub
    Public Shared Sub ShowCompleteAlarmList()
        Dim oAL As RMAlarmListWindow

        Globals.oMainWindow.RestoreMainWindow()

        oAL = New RMAlarmListWindow(RMAlarmListWindow.Whatlist.Complete)
        oAL.Owner = Globals.oMainWindow
        oAL.ShowDialog()
        oAL.Dispose()
    End Sub

    Public Shared Function SetAlarm() As Boolean
        Dim oSA As RMSetAlarmDialog
        Dim bOK As Boolean = False

        Globals.oMainWindow.RestoreMainWindow()

        oSA = New RMSetAlarmDialog
        oSA.Owner = Globals.oMainWindow
        oSA.ShowDialog()
        ' True unless the dialog reports Cancelled.
        bOK = Not (oSA.Cancelled)

        oSA.Dispose()

        Return bOK
    End Function


    Public Shared Sub ShowAlarm(oAlarm As RMAlarmItem, ByVal oOwner As Object, bRestartOnClose As Boolean)
        Dim oSA As AlarmDetailDialog
        oSA = New AlarmDetailDialog(oAlarm)
        ' Nothing selects the main window as owner; any other value must be a WPF Window, or CType
        ' throws.
        If oOwner Is Nothing Then
            'main window showing
            Globals.oMainWindow.RestoreMainWindow()
            oSA.Owner = Globals.oMainWindow
        Else
            'docinterface showing
            oSA.Owner = CType(oOwner, System.Windows.Window)
        End If
        oSA.ShowDialog()

        ' Notification is restarted only when the caller asked for it and the dialog reports
        ' CloseAlarmDialogs.
        If bRestartOnClose AndAlso oSA.CloseAlarmDialogs = True Then
            Globals.oMainWindow.StartRMAlarmNotify()
        End If

        oSA.Dispose()
        oSA = Nothing

    End Sub

    Public Shared Sub PerformAlarmAction(sAlarmID As String, sAction As String)
        Dim sSetting As String
        ' Both keys come from the action text: for sAction "Hold" the prompt resource is
        ' "RMAlarmPromptHold" and the stored setting is "ShowHoldQuestion".
        Dim sResource As String = "RMAlarmPrompt" + sAction
        sSetting = "Show" + sAction + "Question"

        ' The stored value is upper-cased before comparing, so "No", "NO" or "no" suppresses the
        ' prompt and any other value shows it.
        If DBCode.moKHD.GetSAMValue("Alarms", sSetting).ToUpper <> "NO" Then
            Dim sDefaultAndDNS As String
            Dim oActionList As List(Of String) = New List(Of String)
            Dim nResp As Integer

            sDefaultAndDNS = KHSkins.KHSkin.GetResourceString("YesButton")
            sDefaultAndDNS = ResCode.GetResourceString("DefaultAndDoNotShowAgain", sDefaultAndDNS)

            oActionList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oActionList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            oActionList.Add(sDefaultAndDNS)

            Globals.oMainWindow.RestoreMainWindow()


            nResp = Globals.ShowMessage(Globals.oMainWindow, ResCode.GetResourceString(sResource),
                ResCode.GetResourceString("RMAlarmPromptTitle", sAction), MessageDialog.IconType.Question, oActionList, Nothing, 1)
            ' A response of 2 returns without changing the status. A response of 3 stores "No" for
            ' this action and then goes on to the update. Any other response goes straight to the
            ' update.
            If nResp = 2 Then Exit Sub
            If nResp = 3 Then
                DBCode.moKHD.SetSAMValue("Alarms", sSetting, "No")
            End If

        End If

        ' Reached when the prompt is suppressed or was answered with anything but 2.
        DBCode.ExecuteNonQueryStayConnected("SetAlarmStatus", sAlarmID, sAction)


    End Sub

    Public Shared Sub ResetAlarmPromptQuestions()
        ' Only the six actions named here are reset; a setting stored for any other action text
        ' keeps its value.
        DBCode.moKHD.SetSAMValue("Alarms", "ShowDismissQuestion", "Yes")  'AlarmDismiss
        DBCode.moKHD.SetSAMValue("Alarms", "ShowHoldQuestion", "Yes")  'AlarmHold
        DBCode.moKHD.SetSAMValue("Alarms", "ShowActionedQuestion", "Yes")  'AlarmActioned
        DBCode.moKHD.SetSAMValue("Alarms", "ShowDisableQuestion", "Yes")  'AlarmDisable
        DBCode.moKHD.SetSAMValue("Alarms", "ShowStartQuestion", "Yes")  'AlarmStart
        DBCode.moKHD.SetSAMValue("Alarms", "ShowCloseQuestion", "Yes")  'AlarmClose
    End Sub

    Public Shared Sub SnoozeAlarm(oAlarmItem As RMAlarmItem, nMinutes As Integer)
        DBCode.ExecuteNonQueryStayConnected("SnoozeAlarm", oAlarmItem.ID, nMinutes.ToString)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The timer is stopped before the thread is handled, so no tick can start a new
                ' worker afterwards.
                If mdtAlarmLoop IsNot Nothing Then
                    mdtAlarmLoop.Stop()
                End If
                If moAlarmLoop IsNot Nothing Then
                    If moAlarmLoop.IsAlive Then
                        moAlarmLoop.Abort()
                    End If
                    moAlarmLoop = Nothing
                End If
            End If

        End If
        ' Set on every call, so later calls do nothing whatever the disposing argument was.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' WithEvents lets the Handles clause below attach to Tick. A DispatcherTimer ticks on the
    ''' Dispatcher of the thread that created it, here the constructor's thread.
    ''' </summary>
    Private WithEvents mdtAlarmLoop As System.Windows.Threading.DispatcherTimer

    Private Sub mdtAlarmLoop_Tick(sender As Object, e As EventArgs) Handles mdtAlarmLoop.Tick
        Dim oThread As Threading.ThreadStart

        mdtAlarmLoop.Interval = System.TimeSpan.FromMinutes(15)
        ' A worker still running from the previous tick is aborted before the new one starts.
        If moAlarmLoop IsNot Nothing Then
            If moAlarmLoop.IsAlive Then
                moAlarmLoop.Abort()
            End If
            moAlarmLoop = Nothing
        End If
        oThread =
            Sub()
                AlarmLoop()
            End Sub
        moAlarmLoop = New Threading.Thread(oThread)
        ' Each worker is an STA thread, as are the performance threads.
        moAlarmLoop.SetApartmentState(Threading.ApartmentState.STA)
        moAlarmLoop.Start()
    End Sub
End Class
