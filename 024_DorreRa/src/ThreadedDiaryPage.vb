''' <summary>
''' Loads a case diary page on background threads and hands the results to the UI thread. Setup
''' creates three worker threads (notifications, action types, diary actions) and adds one to a
''' pending count per chain; Start runs them with a wait cursor. Each worker queries the database,
''' closes its connection and marshals the result back with Dispatcher.Invoke, then arms a 10 ms
''' WinForms timer whose tick raises that chain's event and calls SetFinished. The action-types tick
''' also starts a fourth thread for the matter work type, and its completion stands in for that
''' chain, so three SetFinished calls bring the count to zero and raise Finished. Threads and timers
''' live in Shared fields, so a new instance, KillStale or Dispose replaces or clears them, and any
''' older worker whose thread no longer matches its field exits without delivering results.
''' </summary>
Public Class ThreadedDiaryPage
    Implements IThreadedData
    Implements IDisposable
    ''' <summary>
    ''' Shared across all instances and written only on the UI thread by SetMatterWorkType. It holds
    ''' the CSWKTCODE of the last matter whose work type was fetched, or an empty string when the
    ''' query failed or found no row.
    ''' </summary>
    Public Shared MatterWorkType As String = String.Empty
#Region "Public Properties"
    ''' <summary>
    ''' When False, GetActions requests page 1 with 200 rows and may append a Nothing marker for
    ''' more rows; when True, no Paging element is sent and no marker is added.
    ''' </summary>
    Public Property GetFullPage As Boolean = False
    Public Property RetrievalMode As CaseDiaryPage.CaseDiaryRetrievalMode
    Public Property NewMatterPreselectedItem As Integer = 0
    Public Property TaskAddActionOriginalActionID As Integer = 0
    Public Property TaskAddActionFromAction As String = String.Empty
#End Region
#Region "Private Variables"
    ''' <summary>
    ''' Read by all four queries on their worker threads, so it must be set before Start.
    ''' </summary>
    Private msMatterCode As String
    Private msSearch As String
    Private msDateRange As String
    Private msHandlerFilter As String
    Private msTeamFilter As String
    Private msCompletionFilter As String
    Private msActionTypeFilter As String
    Private msPriorityFilter As String
    Private msDelegationStatusFilter As String
    Private msFlagFilter As String
    Private msAttachmentsFilter As String
    Private msHighlightedsFilter As String
    Private msWorkflowFilter As String
    ''' <summary>
    ''' Sent as the SortBy attribute of the Sorting element; mbSortDown becomes SortDesc "1" or "0"
    ''' and defaults to True in the constructor.
    ''' </summary>
    Private msSortBy As String
    Private mbSortDown As Boolean
#End Region
    ''' <summary>
    ''' Tears down a load that has run too long: kills every database connection, pumps pending
    ''' WinForms messages, stops and disposes the shared timers, then interrupts and aborts the
    ''' shared threads. It returns False without doing anything while the instance is younger than
    ''' 10 seconds, and True once it has acted.
    ''' </summary>
    Public Function KillStale() As Boolean
        ' mdLastRun is set only at construction, so the age is counted from New. Called 4 seconds
        ' after construction it returns False; called 30 seconds after, it proceeds.
        If DateDiff(DateInterval.Second, mdLastRun, DateTime.Now) < 10 Then
            Return False
        End If
        'Close all connections and kill other threads
        DBCode.KillAllConnections()
        ' DoEvents runs synchronously on the dispatcher thread at Render priority, so queued
        ' window messages are processed before the timers are torn down. Any failure is ignored.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            Try
                Application.Current.Dispatcher.Invoke(Sub()
                                                          System.Windows.Forms.Application.DoEvents()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Render)
            Catch
            End Try
        End If
        ' Each handler is removed before Stop and Dispose, so a tick already queued cannot
        ' re-enter a tick method. A tick would otherwise raise an event or call SetFinished during
        ' teardown.
        If mtFinished IsNot Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If
        If mtActionTypesFinished IsNot Nothing Then
            RemoveHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
            Try
                mtActionTypesFinished.Stop()
            Catch
            End Try
            Try
                mtActionTypesFinished.Dispose()
            Catch
            End Try
            mtActionTypesFinished = Nothing
        End If
        If mtActionsFinished IsNot Nothing Then
            RemoveHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
            Try
                mtActionsFinished.Stop()
            Catch
            End Try
            Try
                mtActionsFinished.Dispose()
            Catch
            End Try
            mtActionsFinished = Nothing
        End If
        If mtWorkTypeFinished IsNot Nothing Then
            RemoveHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
            Try
                mtWorkTypeFinished.Stop()
            Catch
            End Try
            Try
                mtWorkTypeFinished.Dispose()
            Catch
            End Try
            mtWorkTypeFinished = Nothing
        End If
        If mtNotificationFinished IsNot Nothing Then
            RemoveHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
            Try
                mtNotificationFinished.Stop()
            Catch
            End Try
            Try
                mtNotificationFinished.Dispose()
            Catch
            End Try
            mtNotificationFinished = Nothing
        End If
        ' A worker blocked in a wait is first interrupted, then aborted. Each step has its own
        ' Try, so a failure in one does not skip the other or the threads that follow.
        If moWorkTypeThread IsNot Nothing Then
            Try
                If moWorkTypeThread.IsAlive Then
                    Try
                        moWorkTypeThread.Interrupt()
                    Catch
                    End Try
                    Try
                        moWorkTypeThread.Abort()
                    Catch
                    End Try
                End If
            Catch
            End Try
            Try
                moWorkTypeThread = Nothing
            Catch
            End Try
        End If
        If moActionsThread IsNot Nothing Then
            Try
                If moActionsThread.IsAlive Then
                    Try
                        moActionsThread.Interrupt()
                    Catch
                    End Try
                    Try
                        moActionsThread.Abort()
                    Catch
                    End Try
                End If
            Catch
            End Try
            Try
                moActionsThread = Nothing
            Catch
            End Try
        End If
        If moActionTypesThread IsNot Nothing Then
            Try
                If moActionTypesThread.IsAlive Then
                    Try
                        moActionTypesThread.Interrupt()
                    Catch
                    End Try
                    Try
                        moActionTypesThread.Abort()
                    Catch
                    End Try
                End If
            Catch
            End Try
            Try
                moActionTypesThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moNotificationThread IsNot Nothing Then
            Try
                If moNotificationThread.IsAlive Then
                    Try
                        moNotificationThread.Interrupt()
                    Catch
                    End Try
                    Try
                        moNotificationThread.Abort()
                    Catch
                    End Try
                End If
            Catch
            End Try
            Try
                moNotificationThread = Nothing
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Because the thread and timer fields are Shared, constructing a new page tears down any
    ''' timers and threads left by an earlier instance. Its workers then fail their identity checks
    ''' or are aborted, and their results never reach this object.
    ''' </summary>
    Public Sub New()
        ' Set all private variables to their default values
        msMatterCode = String.Empty
        msSearch = String.Empty
        msDateRange = String.Empty
        msHandlerFilter = String.Empty
        msTeamFilter = String.Empty
        msCompletionFilter = String.Empty
        msActionTypeFilter = String.Empty
        msPriorityFilter = String.Empty
        msDelegationStatusFilter = String.Empty
        msFlagFilter = String.Empty
        msAttachmentsFilter = String.Empty
        msHighlightedsFilter = String.Empty
        msWorkflowFilter = String.Empty
        msSortBy = String.Empty
        mbSortDown = True
        moDSNotification = Nothing
        moDiaryItems = Nothing
        moDSListOfActionTypes = Nothing
        mnToDoCount = 0
        ' This is the start point for the 10-second age check in KillStale.
        mdLastRun = DateTime.Now
        'Kill lost timers
        If mtFinished IsNot Nothing Then
            ' The earlier instance's pending tick is unhooked before disposal, so it cannot call
            ' SetFinished and change this instance's count.
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If
        If mtActionTypesFinished IsNot Nothing Then
            RemoveHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
            Try
                mtActionTypesFinished.Stop()
            Catch
            End Try
            Try
                mtActionTypesFinished.Dispose()
            Catch
            End Try
            mtActionTypesFinished = Nothing
        End If
        If mtActionsFinished IsNot Nothing Then
            RemoveHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
            Try
                mtActionsFinished.Stop()
            Catch
            End Try
            Try
                mtActionsFinished.Dispose()
            Catch
            End Try
            mtActionsFinished = Nothing
        End If
        If mtWorkTypeFinished IsNot Nothing Then
            RemoveHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
            Try
                mtWorkTypeFinished.Stop()
            Catch
            End Try
            Try
                mtWorkTypeFinished.Dispose()
            Catch
            End Try
            mtWorkTypeFinished = Nothing
        End If
        If mtNotificationFinished IsNot Nothing Then
            RemoveHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
            Try
                mtNotificationFinished.Stop()
            Catch
            End Try
            Try
                mtNotificationFinished.Dispose()
            Catch
            End Try
            mtNotificationFinished = Nothing
        End If
        'Kill lost threads
        If moWorkTypeThread IsNot Nothing Then
            ' Unlike KillStale, this pass aborts without interrupting first. Errors are swallowed
            ' so construction always completes.
            Try
                If moWorkTypeThread.IsAlive Then
                    moWorkTypeThread.Abort()
                End If
            Catch
            End Try
            Try
                moWorkTypeThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moActionsThread IsNot Nothing Then
            Try
                If moActionsThread.IsAlive Then
                    moActionsThread.Abort()
                End If
            Catch
            End Try
            Try
                moActionsThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moActionTypesThread IsNot Nothing Then
            Try
                If moActionTypesThread.IsAlive Then
                    moActionTypesThread.Abort()
                End If
            Catch
            End Try
            Try
                moActionTypesThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moNotificationThread IsNot Nothing Then
            Try
                If moNotificationThread.IsAlive Then
                    moNotificationThread.Abort()
                End If
            Catch
            End Try
            Try
                moNotificationThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moWorkTypeThread IsNot Nothing Then
            Try
                If moWorkTypeThread.IsAlive Then
                    moWorkTypeThread.Abort()
                End If
            Catch
            End Try
            Try
                moWorkTypeThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moActionsThread IsNot Nothing Then
            Try
                If moActionsThread.IsAlive Then
                    moActionsThread.Abort()
                End If
            Catch
            End Try
            Try
                moActionsThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moActionTypesThread IsNot Nothing Then
            Try
                If moActionTypesThread.IsAlive Then
                    moActionTypesThread.Abort()
                End If
            Catch
            End Try
            Try
                moActionTypesThread = Nothing
            Catch ex As Exception
            End Try
        End If
        If moNotificationThread IsNot Nothing Then
            Try
                If moNotificationThread.IsAlive Then
                    moNotificationThread.Abort()
                End If
            Catch
            End Try
            Try
                moNotificationThread = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub
#Region "Public Properties"
    ''' <summary>
    ''' The filter and criteria properties are write-only. Their values are read only by GetActions
    ''' on the actions worker thread, so they must be assigned before Start.
    ''' </summary>
    Public WriteOnly Property MatterCode As String
        Set(ByVal value As String)
            msMatterCode = value
        End Set
    End Property
    Public WriteOnly Property Search As String
        Set(ByVal value As String)
            msSearch = value
        End Set
    End Property
    Public WriteOnly Property DateRange As String
        Set(ByVal value As String)
            msDateRange = value
        End Set
    End Property
    Public WriteOnly Property SortBy As String
        Set(ByVal value As String)
            msSortBy = value
        End Set
    End Property
    Public WriteOnly Property SortDown As Boolean
        Set(ByVal value As Boolean)
            mbSortDown = value
        End Set
    End Property
    ''' <summary>
    ''' The filter strings are inserted as InnerXml, not as text, so each must be a well-formed XML
    ''' fragment. A malformed one makes GetActions return Nothing.
    ''' </summary>
    Public WriteOnly Property HandlerFilter As String
        Set(ByVal value As String)
            msHandlerFilter = value
        End Set
    End Property
    Public WriteOnly Property TeamFilter As String
        Set(ByVal value As String)
            msTeamFilter = value
        End Set
    End Property
    Public WriteOnly Property CompletionFilter As String
        Set(ByVal value As String)
            msCompletionFilter = value
        End Set
    End Property
    Public WriteOnly Property ActionTypeFilter As String
        Set(ByVal value As String)
            msActionTypeFilter = value
        End Set
    End Property
    Public WriteOnly Property PriorityFilter As String
        Set(ByVal value As String)
            msPriorityFilter = value
        End Set
    End Property
    Public WriteOnly Property DelegationStatusFilter As String
        Set(ByVal value As String)
            msDelegationStatusFilter = value
        End Set
    End Property
    Public WriteOnly Property FlagFilter As String
        Set(ByVal value As String)
            msFlagFilter = value
        End Set
    End Property
    Public WriteOnly Property AttachmentsFilter As String
        Set(ByVal value As String)
            msAttachmentsFilter = value
        End Set
    End Property
    Public WriteOnly Property HighlightedsFilter As String
        Set(ByVal value As String)
            msHighlightedsFilter = value
        End Set
    End Property
    Public WriteOnly Property WorkflowFilter As String
        Set(ByVal value As String)
            msWorkflowFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Must run before Start, because Start calls methods on the three thread fields and would fail
    ''' on Nothing. Each Thread object here replaces the previous shared one, which makes any older
    ''' worker still running fail its identity check.
    ''' </summary>
    Public Sub Setup()
        'Diary Notifications
        mnToDoCount += 1
        ' One pending count per completion chain: notifications, action types followed by work
        ' type, and diary actions. This gives 3, matching the three SetFinished calls the ticks
        ' make.
        moNotificationThread = New System.Threading.Thread(AddressOf FetchDiaryNotifications)
        'Handler Action Types
        mnToDoCount += 1
        moActionTypesThread = New System.Threading.Thread(AddressOf FetchActionTypes)
        'Diary Pages
        mnToDoCount += 1
        moActionsThread = New System.Threading.Thread(AddressOf FetchActions)
    End Sub
#End Region
    ''' <summary>
    ''' Contains any thrown exception or a null value if the thread ran without any errors
    ''' </summary>
    Public Property ex As System.Exception Implements IThreadedData.ex
#Region "Diary Notifications"
    Public Event NotificationFinished()
    ''' <summary>
    ''' Filled on the UI thread by SetNotifications and disposed right after NotificationFinished is
    ''' raised. Handlers must read it during the event.
    ''' </summary>
    Public moDSNotification As DataSet = Nothing
    ''' <summary>
    ''' Shared, so only the most recently created notification thread is treated as current.
    ''' </summary>
    Private Shared moNotificationThread As System.Threading.Thread
    Private Shared mtNotificationFinished As System.Windows.Forms.Timer
    ''' <summary>
    ''' Runs on the notification worker thread. It checks that it is still the current thread,
    ''' queries alarm notifications for the matter and handler, closes the connection, and checks
    ''' again. It then passes the DataSet to the UI thread and finally schedules the completion tick
    ''' there.
    ''' </summary>
    Private Sub FetchDiaryNotifications()
        Try
            Dim oDSNotification As DataSet = Nothing
            'ensure that this function runs in the correct thread.
            If Not System.Threading.Thread.CurrentThread Is moNotificationThread AndAlso "True" Then
                Exit Sub
            Else
                'do Nothing
            End If

            Try
                ' OleDb binds parameters by position, so the array order (matter code, then
                ' handler) must match the placeholders in the statement.
                Dim oParamMatterCode As New System.Data.OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
                Dim oParamUser As New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
                oParamMatterCode.Value = msMatterCode
                oParamUser.Value = CurrentUser.msCurrentHandler
                Dim oParamsAlarmNote(1) As System.Data.OleDb.OleDbParameter
                oParamsAlarmNote(0) = oParamMatterCode
                oParamsAlarmNote(1) = oParamUser
                ' A failed query is swallowed and leaves oDSNotification as Nothing. The tick
                ' method then treats that as no notifications and only calls SetFinished.
                oDSNotification = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchAlarmNotification"), oParamsAlarmNote, True)
            Catch
            End Try
            ' Closed on the worker before the UI handoff, whether or not the query succeeded.
            DBCode.CloseDBConnection()
            'ensure that this function runs in the correct thread.
            If Not System.Threading.Thread.CurrentThread Is moNotificationThread Then
                ' The thread was replaced while querying, so the result is disposed here instead
                ' of being handed to an object that no longer owns the thread.
                If Not oDSNotification Is Nothing Then
                    Try
                        oDSNotification.Dispose()
                    Catch
                    End Try
                    oDSNotification = Nothing
                End If
                Exit Sub
            End If

            ' Dispatcher.Invoke blocks this worker until SetNotifications has run on the UI
            ' thread. That guarantees moDSNotification is set before the finishing Invoke below
            ' schedules the tick.
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              SetNotifications(oDSNotification)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                Catch
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            'do nothing
        Catch ex As Exception
            ' Any other error is logged and sent to the application exception handler on the UI
            ' thread. Control then still falls through to the finishing step, so the pending count
            ' is decremented.
            Application.LogDebugError(ex, System.Reflection.MethodBase.GetCurrentMethod.Name, String.Empty)
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Application.ApplicationExceptionHandler(Nothing, ex)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Catch
                End Try
            End If
        End Try

        ' Reached after success or after a non-abort exception. The runtime re-raises
        ' ThreadAbortException at the end of its Catch, so an aborted worker does not get here.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            Try
                Application.Current.Dispatcher.Invoke(Sub()
                                                          SetNotificationFinished()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Disposes any DataSet left from a previous fetch before taking ownership of the new one,
    ''' which may be Nothing.
    ''' </summary>
    Private Sub SetNotifications(ByVal oDSNotification As DataSet)
        If Not moDSNotification Is Nothing Then
            Try
                moDSNotification.Dispose()
            Catch
            End Try
            moDSNotification = Nothing
        End If
        moDSNotification = oDSNotification
    End Sub
    ''' <summary>
    ''' Replaces any pending timer with a fresh 10 ms one. The event is then raised on a later UI
    ''' message, after the worker's Invoke has returned.
    ''' </summary>
    Private Sub SetNotificationFinished()
        If Not mtNotificationFinished Is Nothing Then
            RemoveHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
            Try
                mtNotificationFinished.Stop()
            Catch
            End Try
            Try
                mtNotificationFinished.Dispose()
            Catch
            End Try
            mtNotificationFinished = Nothing
        End If
        ' When Dispose or KillStale has cleared the thread field, no timer is created.
        ' NotificationFinished is not raised and SetFinished is not called for this chain.
        If Not moNotificationThread Is Nothing Then
            mtNotificationFinished = New System.Windows.Forms.Timer
            AddHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
            mtNotificationFinished.Interval = 10
            mtNotificationFinished.Start()
        End If
    End Sub
    ''' <summary>
    ''' Unhooks and disposes its own timer first, so it runs once per fetch.
    ''' </summary>
    Private Sub mtNotificationFinished_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not mtNotificationFinished Is Nothing Then
            RemoveHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
            Try
                mtNotificationFinished.Stop()
            Catch
            End Try
            Try
                mtNotificationFinished.Dispose()
            Catch
            End Try
            mtNotificationFinished = Nothing
        End If

        Dim bSuccess As Boolean = False
        If Not moDSNotification Is Nothing Then
            bSuccess = True
        End If

        ' An empty result still counts as a completed chain. SetFinished is called but no
        ' NotificationFinished event is raised.
        If bSuccess = False Then
            SetFinished()
            Exit Sub
        End If
        RaiseEvent NotificationFinished()
        ' The DataSet is released right after the event, so data needed later must be copied
        ' inside the handler.
        Try
            moDSNotification.Dispose()
        Catch
        End Try
        moDSNotification = Nothing
        SetFinished()
    End Sub
#End Region
#Region "Diary Action Types"
    Public Event ActionTypesFinished()
    ''' <summary>
    ''' Holds the action types table for the current handler and matter after ActionTypesFinished.
    ''' Unlike the notifications, it is not disposed by the tick and stays until the next
    ''' SetActionTypes replaces it.
    ''' </summary>
    Public moDSListOfActionTypes As Data.DataTable = Nothing
    Private Shared moActionTypesThread As System.Threading.Thread
    Private Shared mtActionTypesFinished As System.Windows.Forms.Timer
    ''' <summary>
    ''' Same worker pattern as FetchDiaryNotifications, but the data comes from
    ''' StaticData.ActionTypes. On a successful run, its completion starts the work type fetch
    ''' instead of decrementing the pending count.
    ''' </summary>
    Private Sub FetchActionTypes()
        Try
            Dim oDSListOfActionTypes As Data.DataTable = Nothing
            'ensure that this function runs in the correct thread.
            If Not System.Threading.Thread.CurrentThread Is moActionTypesThread AndAlso "True" Then
                Exit Sub
            Else
                'do Nothing
            End If

            Try
                ' A failure here is swallowed and hands Nothing to SetActionTypes, which then
                ' clears any previous table.
                oDSListOfActionTypes = StaticData.ActionTypes(CurrentUser.msCurrentHandler, msMatterCode)
            Catch
            End Try

            DBCode.CloseDBConnection()

            'ensure that this function runs in the correct thread.
            If Not System.Threading.Thread.CurrentThread Is moActionTypesThread Then
                If Not oDSListOfActionTypes Is Nothing Then
                    Try
                        oDSListOfActionTypes.Dispose()
                    Catch
                    End Try
                    oDSListOfActionTypes = Nothing
                End If
                Exit Sub
            End If

            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              SetActionTypes(oDSListOfActionTypes)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                Catch
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            'do nothing
        Catch ex As Exception
            Application.LogDebugError(ex, System.Reflection.MethodBase.GetCurrentMethod.Name, String.Empty)
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Application.ApplicationExceptionHandler(Nothing, ex)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Catch
                End Try
            End If
        End Try

        ' Reached after success or a logged error, so the work type step still starts when loading
        ' action types fails.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            Try
                Application.Current.Dispatcher.Invoke(Sub()
                                                          SetActionTypesFinished()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Disposes the previous table before storing the new one, so no older reference to it may be
    ''' used after this call.
    ''' </summary>
    Private Sub SetActionTypes(ByVal oDSListOfActionTypes As Data.DataTable)
        If Not moDSListOfActionTypes Is Nothing Then
            Try
                moDSListOfActionTypes.Dispose()
            Catch
            End Try
            moDSListOfActionTypes = Nothing
        End If
        moDSListOfActionTypes = oDSListOfActionTypes
    End Sub
    ''' <summary>
    ''' Same timer handoff as SetNotificationFinished. If the thread field has been cleared, no tick
    ''' runs, so the work type fetch never starts and this chain never calls SetFinished.
    ''' </summary>
    Private Sub SetActionTypesFinished()
        If Not mtActionTypesFinished Is Nothing Then
            RemoveHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
            Try
                mtActionTypesFinished.Stop()
            Catch
            End Try
            Try
                mtActionTypesFinished.Dispose()
            Catch
            End Try
            mtActionTypesFinished = Nothing
        End If
        If Not moActionTypesThread Is Nothing Then
            mtActionTypesFinished = New System.Windows.Forms.Timer
            AddHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
            mtActionTypesFinished.Interval = 10
            mtActionTypesFinished.Start()
        End If
    End Sub
    ''' <summary>
    ''' Raises ActionTypesFinished, then starts the work type thread. That fetch therefore always
    ''' follows the action types load, and its tick makes the SetFinished call that Setup counted
    ''' for this chain.
    ''' </summary>
    Private Sub mtActionTypesFinished_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not mtActionTypesFinished Is Nothing Then
            RemoveHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
            Try
                mtActionTypesFinished.Stop()
            Catch
            End Try
            Try
                mtActionTypesFinished.Dispose()
            Catch
            End Try
            mtActionTypesFinished = Nothing
        End If
        RaiseEvent ActionTypesFinished()
        ' Created here rather than in Setup, so it is not counted separately in mnToDoCount.
        moWorkTypeThread = New System.Threading.Thread(AddressOf FetchWorkType)
        moWorkTypeThread.SetApartmentState(Threading.ApartmentState.STA)
        moWorkTypeThread.Start()
    End Sub
#End Region
#Region "Matter Work Type"
    Public Event WorkTypeFinished()
    Private Shared moWorkTypeThread As System.Threading.Thread
    Private Shared mtWorkTypeFinished As System.Windows.Forms.Timer
    ''' <summary>
    ''' Runs on the work type thread. It reads the first row's CSWKTCODE for the matter and
    ''' publishes it through the shared MatterWorkType on the UI thread, then schedules its
    ''' completion tick.
    ''' </summary>
    Private Sub FetchWorkType()
        Try
            Dim oDT As Data.DataTable = Nothing
            Dim sWorkType As String

            If Not System.Threading.Thread.CurrentThread Is moWorkTypeThread AndAlso "True" Then
                Exit Sub
            End If

            oDT = Nothing
            ' It stays empty if the query fails or returns no rows, so MatterWorkType is then
            ' cleared to an empty string, not left at the previous matter's value.
            sWorkType = ""

            Try
                Dim oParamMatterCode As New System.Data.OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
                oParamMatterCode.Value = msMatterCode
                Dim oParams(0) As System.Data.OleDb.OleDbParameter
                oParams(0) = oParamMatterCode
                oDT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseWorkType"), oParams)
            Catch
            End Try
            If Not oDT Is Nothing Then
                If Not oDT.Rows Is Nothing AndAlso oDT.Rows.Count > 0 Then
                    ' Only the first row is used, and Convert.ToString turns a DBNull value into
                    ' an empty string.
                    sWorkType = Convert.ToString(oDT.Rows(0).Item("CSWKTCODE"))
                End If
                Try
                    oDT.Dispose()
                Catch
                End Try
                oDT = Nothing
            End If

            DBCode.CloseDBConnection()

            ' A superseded thread exits here without setting MatterWorkType and without scheduling
            ' a tick.
            If Not System.Threading.Thread.CurrentThread Is moWorkTypeThread AndAlso "True" Then
                Exit Sub
            End If

            ' Synchronous, so MatterWorkType is set before WorkTypeFinished is scheduled.
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              SetMatterWorkType(sWorkType)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                Catch
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            'do nothing
        Catch ex As Exception
            Application.LogDebugError(ex, System.Reflection.MethodBase.GetCurrentMethod.Name, String.Empty)
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Application.ApplicationExceptionHandler(Nothing, ex)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Catch
                End Try
            End If
        End Try

        ' Reached after success or a logged error, so the chain's SetFinished still happens when
        ' the lookup fails.
        If Not Application.Current Is Nothing AndAlso Not Application.Current.Dispatcher Is Nothing Then
            Try
                Application.Current.Dispatcher.Invoke(Sub()
                                                          SetWorkTypeFinished()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes the Shared field, so every instance and caller sees the latest matter's work type.
    ''' </summary>
    Private Sub SetMatterWorkType(ByVal sMatterWorkType As String)
        ThreadedDiaryPage.MatterWorkType = sMatterWorkType
    End Sub
    ''' <summary>
    ''' Schedules the work type tick only while the work type thread field is set. Dispose and
    ''' KillStale clear it, which stops this chain from finishing.
    ''' </summary>
    Private Sub SetWorkTypeFinished()
        If Not mtWorkTypeFinished Is Nothing Then
            RemoveHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
            Try
                mtWorkTypeFinished.Stop()
            Catch
            End Try
            Try
                mtWorkTypeFinished.Dispose()
            Catch
            End Try
            mtWorkTypeFinished = Nothing
        End If
        If Not moWorkTypeThread Is Nothing Then
            mtWorkTypeFinished = New System.Windows.Forms.Timer
            AddHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
            mtWorkTypeFinished.Interval = 10
            mtWorkTypeFinished.Start()
        End If
    End Sub
    ''' <summary>
    ''' The last link of the action types chain: raises WorkTypeFinished, then makes that chain's
    ''' single SetFinished call.
    ''' </summary>
    Private Sub mtWorkTypeFinished_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not mtWorkTypeFinished Is Nothing Then
            RemoveHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
            Try
                mtWorkTypeFinished.Stop()
            Catch
            End Try
            Try
                mtWorkTypeFinished.Dispose()
            Catch
            End Try
            mtWorkTypeFinished = Nothing
        End If
        RaiseEvent WorkTypeFinished()
        SetFinished()
    End Sub
#End Region
#Region "Diary Pages"
    ''' <summary>
    ''' Builds an XML criteria document from the stored matter, search, sort and filter values, then
    ''' runs FetchDiaryByMatterCode with it as the only parameter. The result's first table gives
    ''' TotalRecords and its second table gives the rows. It returns Nothing if anything before the
    ''' row loop fails, an empty list when there are no rows, or the mapped items. It is public and
    ''' may be called directly, for example with a nonzero action ID.
    ''' </summary>
    Public Function GetActions(ByVal nActionID As Integer) As Generic.List(Of CaseDiaryItem)
        ' Fixed page size. Only page 1 is ever requested, so the list holds at most 200 items plus
        ' the possible trailing Nothing.
        Dim nPageSize As Integer = 200
        Dim oDiaryItems As Generic.List(Of CaseDiaryItem) = New Generic.List(Of CaseDiaryItem)
        Dim oDS As DataSet = Nothing
        Dim oDT As DataTable = Nothing
        Dim nTotalRecordCount As Integer = 0
        Try
            ' The whole criteria XML is sent as this one wide-string parameter.
            Dim oParamMatterCode As New System.Data.OleDb.OleDbParameter("Criteria", OleDb.OleDbType.VarWChar, -1)
            Dim myXmlDocument As New System.Xml.XmlDocument
            Dim rootNode As Xml.XmlElement
            Dim xmlAttribute As Xml.XmlAttribute
            rootNode = myXmlDocument.CreateElement("Criteria")
            myXmlDocument.AppendChild(rootNode)
            Dim childNode As Xml.XmlElement
            childNode = myXmlDocument.CreateElement("MatterCode")
            childNode.InnerText = msMatterCode
            rootNode.AppendChild(childNode)
            childNode = myXmlDocument.CreateElement("Search")
            childNode.InnerText = msSearch
            rootNode.AppendChild(childNode)
            childNode = myXmlDocument.CreateElement("Sorting")
            rootNode.AppendChild(childNode)
            xmlAttribute = myXmlDocument.CreateAttribute("SortBy")
            xmlAttribute.Value = msSortBy
            childNode.Attributes.SetNamedItem(xmlAttribute)
            xmlAttribute = myXmlDocument.CreateAttribute("SortDesc")
            If mbSortDown Then
                xmlAttribute.Value = "1"
            Else
                xmlAttribute.Value = "0"
            End If
            childNode.Attributes.SetNamedItem(xmlAttribute)
            ' The elements are appended in order: MatterCode, Search, then Sorting with SortBy and
            ' SortDesc attributes. Paging with PageNumber 1 and PageSize 200 follows, unless a
            ' full page was requested.
            If GetFullPage = False Then
                childNode = myXmlDocument.CreateElement("Paging")
                rootNode.AppendChild(childNode)
                xmlAttribute = myXmlDocument.CreateAttribute("PageNumber")
                xmlAttribute.Value = "1"
                childNode.Attributes.SetNamedItem(xmlAttribute)
                xmlAttribute = myXmlDocument.CreateAttribute("PageSize")
                xmlAttribute.Value = nPageSize.ToString
                childNode.Attributes.SetNamedItem(xmlAttribute)
            End If
            ' Zero means no ActionID element. FetchActions always passes 0.
            If nActionID <> 0 Then
                childNode = myXmlDocument.CreateElement("ActionID")
                childNode.InnerText = nActionID.ToString
                rootNode.AppendChild(childNode)
            End If
            ' Each filter element is added only when its string is non-empty, so an empty filter
            ' puts no element into the criteria at all.
            If Not String.IsNullOrEmpty(msHandlerFilter) Then
                childNode = myXmlDocument.CreateElement("FNCodes")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msHandlerFilter
            End If
            If Not String.IsNullOrEmpty(msTeamFilter) Then
                childNode = myXmlDocument.CreateElement("TMCodes")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msTeamFilter
            End If
            If Not String.IsNullOrEmpty(msCompletionFilter) Then
                childNode = myXmlDocument.CreateElement("Completions")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msCompletionFilter
            End If
            If Not String.IsNullOrEmpty(msActionTypeFilter) Then
                childNode = myXmlDocument.CreateElement("ActionTypes")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msActionTypeFilter
            End If
            If Not String.IsNullOrEmpty(msPriorityFilter) Then
                childNode = myXmlDocument.CreateElement("Priorities")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msPriorityFilter
            End If
            If Not String.IsNullOrEmpty(msDelegationStatusFilter) Then
                childNode = myXmlDocument.CreateElement("DelegationStatuses")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msDelegationStatusFilter
            End If
            If Not String.IsNullOrEmpty(msFlagFilter) Then
                childNode = myXmlDocument.CreateElement("Flags")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msFlagFilter
            End If
            If Not String.IsNullOrEmpty(msAttachmentsFilter) Then
                childNode = myXmlDocument.CreateElement("Attachments")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msAttachmentsFilter
            End If
            If Not String.IsNullOrEmpty(msHighlightedsFilter) Then
                childNode = myXmlDocument.CreateElement("Highlighteds")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msHighlightedsFilter
            End If
            If Not String.IsNullOrEmpty(msWorkflowFilter) Then
                childNode = myXmlDocument.CreateElement("Workflows")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msWorkflowFilter
            End If
            If Not String.IsNullOrEmpty(msDateRange) Then
                childNode = myXmlDocument.CreateElement("Dates")
                rootNode.AppendChild(childNode)
                childNode.InnerXml = msDateRange
            End If
            ' OuterXml serialises the whole document, including the inserted filter fragments.
            oParamMatterCode.Value = myXmlDocument.OuterXml
            Dim oParams(0) As System.Data.OleDb.OleDbParameter
            oParams(0) = oParamMatterCode
            ' Any exception from here to Tables(1), such as no result sets or no TotalRecords row,
            ' is swallowed by the empty Catch. That leaves oDT Nothing only if the failure came
            ' before Tables(0) was read.
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchDiaryByMatterCode"), oParams, True)
            oDT = oDS.Tables(0)
            ' Implicitly converted to Integer. It feeds the more-rows check after the loop.
            nTotalRecordCount = oDT.Rows(0).Item("TotalRecords")
            Try
                oDT.Dispose()
            Catch
            End Try
            ' The first table is disposed once its count has been read, and the rows are then read
            ' from the second result set.
            oDT = oDS.Tables(1)
        Catch
        End Try
        If Not oDT Is Nothing Then
            If Not oDT.Rows Is Nothing AndAlso oDT.Rows.Count > 0 Then
                ' Null number columns read as 0, null text columns as an empty string, and null
                ' date columns are left unset.
                For Each row As Data.DataRow In oDT.Rows
                    Dim oCaseDiaryItem As New CaseDiaryItem
                    oCaseDiaryItem.CASECODE = Convert.ToString(row("CASECODE"))
                    If Not IsDBNull(row("DATE")) Then
                        ' The stored value is converted through Globals.GetLocalTime, and Time
                        ' holds the same converted moment as a 24-hour clock string, for example
                        ' 14:05.
                        oCaseDiaryItem.DATE1 = Globals.GetLocalTime(CDate(row("DATE")))
                        oCaseDiaryItem.Time = Format(Globals.GetLocalTime(CDate(row("DATE"))), "HH:mm")
                    End If
                    oCaseDiaryItem.ACTIONTYPE = Convert.ToString(row("ACTIONTYPE"))
                    oCaseDiaryItem.PROCESSTYPE = Convert.ToString(row("PROCESSTYPE"))
                    oCaseDiaryItem.FNCODE = Convert.ToString(row("FNCODE"))
                    oCaseDiaryItem.FNNAME = Convert.ToString(row("FNNAME"))
                    oCaseDiaryItem.TEAMCODE = Convert.ToString(row("TEAMCODE"))
                    oCaseDiaryItem.TEXT1 = Convert.ToString(row("TEXT1"))
                    oCaseDiaryItem.HIGHLIGHTED = Convert.ToString(row("HIGHLIGHTED"))
                    oCaseDiaryItem.ORGINALACTIONID = TasksMain.ToInt64OrZero(row("ORGINALACTIONID"))
                    oCaseDiaryItem.PRIORITY = Convert.ToString(row("PRIORITY"))
                    oCaseDiaryItem.SUBJECT = Convert.ToString(row("SUBJECT"))
                    oCaseDiaryItem.ACTIONCODE = Convert.ToString(row("ACTIONCODE"))
                    oCaseDiaryItem.ACTIONID = TasksMain.ToInt64OrZero(row("ACTIONID"))
                    oCaseDiaryItem.ATTACHMENTS = Convert.ToString(row("ATTACHMENTS"))
                    oCaseDiaryItem.BILLABLE = TasksMain.ToInt64OrZero(row("BILLABLE"))
                    oCaseDiaryItem.COMPELETEORGENERATE = Convert.ToString(row("COMPELETEORGENERATE"))
                    oCaseDiaryItem.DELEGATIONSTATUS = TasksMain.ToInt64OrZero(row("DELEGATIONSTATUS"))
                    oCaseDiaryItem.CHEQUEREQNO = TasksMain.ToInt64OrZero(row("CHEQUEREQNO"))
                    oCaseDiaryItem.DRAFTBILLNO = TasksMain.ToInt64OrZero(row("DRAFTBILLNO"))
                    oCaseDiaryItem.DYSTARTTIME = TasksMain.ToInt64OrZero(row("DYSTARTTIME"))
                    oCaseDiaryItem.DYENDTIME = TasksMain.ToInt64OrZero(row("DYENDTIME"))
                    oCaseDiaryItem.EMAIL = Convert.ToString(row("EMAIL"))
                    oCaseDiaryItem.EMAILADDRESS = Convert.ToString(row("EMAILADDRESS"))
                    oCaseDiaryItem.ADDRESSTO = Convert.ToString(row("ADDRESSTO"))
                    oCaseDiaryItem.Synopsis = Convert.ToString(row("Synopsis"))
                    oCaseDiaryItem.WORKPROCESS = TasksMain.ToInt64OrZero(row("WORKPROCESS"))
                    oCaseDiaryItem.Flag = TasksMain.ToInt64OrZero(row("Flag"))
                    oCaseDiaryItem.DStatus = TasksMain.ToInt64OrZero(row("DStatus"))
                    oCaseDiaryItem.PROCESSSTATUS = TasksMain.ToInt64OrZero(row("PROCESSSTATUS"))
                    oCaseDiaryItem.COMPELETEORGENERATEDD = Convert.ToString(row("COMPELETEORGENERATEDD"))
                    oCaseDiaryItem.ActionTitle = Convert.ToString(row("ActionTitle"))
                    oCaseDiaryItem.WorkFlow = Convert.ToString(row("WorkFlow"))
                    oCaseDiaryItem.NeedsAttention = Convert.ToString(row("Needs Attention"))
                    If Not IsDBNull(row("CreationDate")) Then oCaseDiaryItem.CreationDate = CDate(row("CreationDate")) ' returned as is
                    ' DUEDATE uses the same conversion with an extra True argument, while
                    ' CreationDate is not converted.
                    If Not IsDBNull(row("DUEDATE")) Then oCaseDiaryItem.DUEDATE = Globals.GetLocalTime(CDate(row("DUEDATE")), True)
                    oCaseDiaryItem.DelegatedFE = Convert.ToString(row("DelegatedFE"))
                    oCaseDiaryItem.Arrangement = Convert.ToString(row("Arrangement"))
                    oCaseDiaryItem.ChargeArrangement = Convert.ToString(row("ChargeArrangement"))
                    oDiaryItems.Add(oCaseDiaryItem)
                Next
            End If
            ' A trailing Nothing marks that more rows exist than were returned. For example, with
            ' 350 total records and 200 rows returned, the list has 201 entries. With exactly 200
            ' total there is no marker, and with GetFullPage True there is never one.
            If GetFullPage = False AndAlso nTotalRecordCount > nPageSize AndAlso oDiaryItems.Count = nPageSize Then
                oDiaryItems.Add(Nothing)
            End If
            Try
                oDT.Dispose()
            Catch
            End Try
            oDT = Nothing
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
            ' The list is handed to the caller, and the tables and DataSet are disposed first.
            Return oDiaryItems
        End If
        ' Nothing tells the caller the query failed. An empty result still returns an empty list.
        Return Nothing
    End Function
    Public Event ActionsFinished()
    Private Shared moActionsThread As System.Threading.Thread
    Private Shared mtActionsFinished As System.Windows.Forms.Timer
    ''' <summary>
    ''' Runs on the actions thread: fetches the first page through GetActions(0), closes the
    ''' connection, and checks again that it is still the current thread. It then stores the list on
    ''' the UI thread and schedules ActionsFinished.
    ''' </summary>
    Private Sub FetchActions()
        Try
            Dim oDiaryItems As Generic.List(Of CaseDiaryItem) = Nothing
            If Not System.Threading.Thread.CurrentThread Is moActionsThread AndAlso "True" Then
                Exit Sub
            End If
            Try
                ' GetActions already returns Nothing on its own errors. This Catch also covers
                ' exceptions raised while mapping rows.
                oDiaryItems = GetActions(0)
            Catch
                oDiaryItems = Nothing
            End Try
            DBCode.CloseDBConnection()
            ' A superseded thread drops its list and exits without scheduling a tick.
            If Not System.Threading.Thread.CurrentThread Is moActionsThread AndAlso "True" Then
                oDiaryItems = Nothing
                Exit Sub
            End If
            ' Synchronous, so moDiaryItems is set before SetActionsFinished runs.
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              SetDiaryItems(oDiaryItems)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                Catch
                End Try
            End If
        Catch ex As Threading.ThreadAbortException
            'do nothing
        Catch ex As Exception
            Application.LogDebugError(ex, System.Reflection.MethodBase.GetCurrentMethod.Name, String.Empty)
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                Try
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              Application.ApplicationExceptionHandler(Nothing, ex)
                                                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Catch
                End Try
            End If
        End Try

        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            Try
                Application.Current.Dispatcher.Invoke(Sub()
                                                          SetActionsFinished()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces the list reference without disposing anything. It may be Nothing after a failed
    ''' fetch.
    ''' </summary>
    Private Sub SetDiaryItems(ByVal oDiaryItems As Generic.List(Of CaseDiaryItem))
        moDiaryItems = oDiaryItems
    End Sub
    Private Sub SetActionsFinished()
        If Not mtActionsFinished Is Nothing Then
            RemoveHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
            Try
                mtActionsFinished.Stop()
            Catch
            End Try
            Try
                mtActionsFinished.Dispose()
            Catch
            End Try
            mtActionsFinished = Nothing
        End If
        ' Like the other chains, no tick and no SetFinished occur if the thread field was cleared.
        If Not moActionsThread Is Nothing Then
            mtActionsFinished = New System.Windows.Forms.Timer
            AddHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
            mtActionsFinished.Interval = 10
            mtActionsFinished.Start()
        End If
    End Sub
    ''' <summary>
    ''' Completes the diary actions chain: raises ActionsFinished, then calls SetFinished.
    ''' </summary>
    Private Sub mtActionsFinished_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not mtActionsFinished Is Nothing Then
            RemoveHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
            Try
                mtActionsFinished.Stop()
            Catch
            End Try
            Try
                mtActionsFinished.Dispose()
            Catch
            End Try
            mtActionsFinished = Nothing
        End If
        ' Exceptions from ActionsFinished handlers are swallowed, so SetFinished still runs and
        ' Finished can still fire.
        Try
            RaiseEvent ActionsFinished()
        Catch
        End Try
        SetFinished()
    End Sub
    ''' <summary>
    ''' Holds the result of the last GetActions(0) run, possibly ending in a Nothing more-rows
    ''' marker, or Nothing after a failed query.
    ''' </summary>
    Public moDiaryItems As Generic.List(Of CaseDiaryItem) = Nothing
#End Region
#Region "Managment"
    ''' <summary>
    ''' The number of completion chains not yet finished. Setup adds 3, and each chain's tick
    ''' subtracts 1 through SetFinished.
    ''' </summary>
    Private mnToDoCount As Integer = 0
    Private mdLastRun As Date = DateTime.Now
    Public Event Finished() Implements IThreadedData.Finished
    ''' <summary>
    ''' Decrements the pending count and, once it reaches zero or below, arms a 10 ms timer that
    ''' raises Finished. For example, after Setup the count is 3, and the notification, actions and
    ''' work type ticks take it to 2, 1 and 0. An extra call after that takes it to -1 and arms the
    ''' timer again.
    ''' </summary>
    Public Sub SetFinished() Implements IThreadedData.SetFinished
        If Not mtFinished Is Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If
        mnToDoCount -= 1
        ' Any timer already pending was disposed above, so several calls in quick succession raise
        ' Finished once.
        If mnToDoCount <= 0 Then
            mtFinished = New System.Windows.Forms.Timer
            AddHandler mtFinished.Tick, AddressOf mtFinished_Tick
            mtFinished.Interval = 10
            mtFinished.Start()
        End If
    End Sub
    ''' <summary>
    ''' Requires Setup first. It sets the wait cursor and starts the three worker threads as STA.
    ''' They run concurrently and finish in any order.
    ''' </summary>
    Public Sub Start() Implements IThreadedData.Start
        ' This override stays in place until mtFinished_Tick clears it when Finished is raised.
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        moNotificationThread.SetApartmentState(Threading.ApartmentState.STA)
        moNotificationThread.Start()
        moActionTypesThread.SetApartmentState(Threading.ApartmentState.STA)
        moActionTypesThread.Start()
        moActionsThread.SetApartmentState(Threading.ApartmentState.STA)
        moActionsThread.Start()
    End Sub
    Public Property Success As Boolean Implements IThreadedData.Success
    Private Shared mtFinished As System.Windows.Forms.Timer
    ''' <summary>
    ''' Clears the cursor override and disposes its own timer before raising Finished, so Finished
    ''' handlers run with the normal cursor.
    ''' </summary>
    Private Sub mtFinished_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        System.Windows.Input.Mouse.OverrideCursor = Nothing
        If Not mtFinished Is Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If
        RaiseEvent Finished()
    End Sub
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Stops and disposes the chain timers and clears the shared thread references without stopping
    ''' the threads. A running worker then fails its identity check and discards its result.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clearing these Shared fields affects every instance, not only this one.
                If Not moNotificationThread Is Nothing Then
                    moNotificationThread = Nothing
                End If
                If Not mtNotificationFinished Is Nothing Then
                    RemoveHandler mtNotificationFinished.Tick, AddressOf mtNotificationFinished_Tick
                    Try
                        mtNotificationFinished.Stop()
                    Catch
                    End Try
                    Try
                        mtNotificationFinished.Dispose()
                    Catch
                    End Try
                    mtNotificationFinished = Nothing
                End If
                If Not moWorkTypeThread Is Nothing Then
                    moWorkTypeThread = Nothing
                End If
                If Not mtWorkTypeFinished Is Nothing Then
                    RemoveHandler mtWorkTypeFinished.Tick, AddressOf mtWorkTypeFinished_Tick
                    Try
                        mtWorkTypeFinished.Stop()
                    Catch
                    End Try
                    Try
                        mtWorkTypeFinished.Dispose()
                    Catch
                    End Try
                    mtWorkTypeFinished = Nothing
                End If
                If Not moActionsThread Is Nothing Then
                    moActionsThread = Nothing
                End If
                If Not mtActionsFinished Is Nothing Then
                    RemoveHandler mtActionsFinished.Tick, AddressOf mtActionsFinished_Tick
                    Try
                        mtActionsFinished.Stop()
                    Catch
                    End Try
                    Try
                        mtActionsFinished.Dispose()
                    Catch
                    End Try
                    mtActionsFinished = Nothing
                End If
                If Not moActionTypesThread Is Nothing Then
                    moActionTypesThread = Nothing
                End If
                If Not mtActionTypesFinished Is Nothing Then
                    RemoveHandler mtActionTypesFinished.Tick, AddressOf mtActionTypesFinished_Tick
                    Try
                        mtActionTypesFinished.Stop()
                    Catch
                    End Try
                    Try
                        mtActionTypesFinished.Dispose()
                    Catch
                    End Try
                    mtActionTypesFinished = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Standard dispose pattern: disposes managed state and tells the garbage collector no
    ''' finalizer call is needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
