' Holds appointment data for the task calendar and wraps the scheduler's own date navigation
' service so that some navigation also refreshes the calendar view. Each navigation member ends by
' calling the wrapped service. "Go to today" and "go to a date with a view type" first look for a
' TasksCalenderView among the main window's center page children. If one is found, they limit its
' scheduler to the target day and reload its side menu for that day. The other members only pass
' the call through.
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Services

Partial Public Class TasksCalenderView
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Plain property bag for one appointment, with no validation: EndTime may come before
    ''' StartTime, and the string fields stay Nothing until they are set.
    ''' </summary>
    Public Class CustomEvent
        Private start As DateTime
        Private [end] As DateTime
        Private subject_Renamed As String
        Private status_Renamed As Integer
        Private description_Renamed As String
        Private label_Renamed As Long
        Private location_Renamed As String
        Private allday_Renamed As Boolean
        Private eventType_Renamed As Integer
        Private recurrenceInfo_Renamed As String
        Private reminderInfo_Renamed As String
        Private AppointmentId_Renamed As Integer
        Private UniqueId_Renamed As Integer
        Private CaseCode_Renamed As String

        Public Sub New()
        End Sub

        Public Property StartTime() As DateTime
            Get
                Return start
            End Get
            Set(ByVal value As DateTime)
                start = value
            End Set
        End Property

        Public Property EndTime() As DateTime
            Get
                Return [end]
            End Get
            Set(ByVal value As DateTime)
                [end] = value
            End Set
        End Property

        Public Property Subject() As String
            Get
                Return subject_Renamed
            End Get
            Set(ByVal value As String)
                subject_Renamed = value
            End Set
        End Property

        Public Property Status() As Integer
            Get
                Return status_Renamed
            End Get
            Set(ByVal value As Integer)
                status_Renamed = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return description_Renamed
            End Get
            Set(ByVal value As String)
                description_Renamed = value
            End Set
        End Property

        Public Property Label() As Long
            Get
                Return label_Renamed
            End Get
            Set(ByVal value As Long)
                label_Renamed = value
            End Set
        End Property

        Public Property Location() As String
            Get
                Return location_Renamed
            End Get
            Set(ByVal value As String)
                location_Renamed = value
            End Set
        End Property

        Public Property AllDay() As Boolean
            Get
                Return allday_Renamed
            End Get
            Set(ByVal value As Boolean)
                allday_Renamed = value
            End Set
        End Property

        Public Property EventType() As Integer
            Get
                Return eventType_Renamed
            End Get
            Set(ByVal value As Integer)
                eventType_Renamed = value
            End Set
        End Property

        Public Property RecurrenceInfo() As String
            Get
                Return recurrenceInfo_Renamed
            End Get
            Set(ByVal value As String)
                recurrenceInfo_Renamed = value
            End Set
        End Property

        Public Property ReminderInfo() As String
            Get
                Return reminderInfo_Renamed
            End Get
            Set(ByVal value As String)
                reminderInfo_Renamed = value
            End Set
        End Property

        Public Property UniqueID() As Integer
            Get
                Return UniqueId_Renamed
            End Get
            Set(ByVal value As Integer)
                UniqueId_Renamed = value
            End Set
        End Property

        Public Property CaseCode() As String
            Get
                Return CaseCode_Renamed
            End Get
            Set(ByVal value As String)
                CaseCode_Renamed = value
            End Set
        End Property
    End Class
End Class

Public Class CustomDateTimeNavigationService
    Implements IDateTimeNavigationService

    Private provider As IServiceProvider
    ''' <summary>
    ''' The service being wrapped; each navigation call here ends by delegating to it.
    ''' </summary>
    Private oldService As IDateTimeNavigationService

    ''' <summary>
    ''' No null check is made, so passing Nothing as the service makes each navigation member throw.
    ''' </summary>
    Public Sub New(ByVal provider As IServiceProvider, ByVal service As IDateTimeNavigationService)
        MyBase.New()
        Me.provider = provider
        Me.oldService = service
    End Sub
    Private Sub IDateTimeNavigationService_GoToToday() Implements IDateTimeNavigationService.GoToToday
        Dim tasksCalendarView As TasksCalenderView = Nothing
        ' The loop always scans every child but keeps only the first TasksCalenderView. If there
        ' is none, the view is left alone and only the wrapped service runs.
        For Each c As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If tasksCalendarView Is Nothing Then
                tasksCalendarView = TryCast(c, TasksCalenderView)
            End If
        Next

        ' Dropping the time part gives midnight, so 14:30 on a given day becomes 00:00 of that
        ' day.
        Dim dateFromTo = DateTime.Now.Date
        If tasksCalendarView IsNot Nothing Then
            ' Start and End are the same midnight value, so the limit covers the target day only
            ' as that single instant.
            Dim oTimeInterval = New DevExpress.XtraScheduler.TimeInterval()
            oTimeInterval.Start = dateFromTo
            oTimeInterval.End = dateFromTo
            tasksCalendarView.scTasks.LimitInterval = oTimeInterval
            ' Only this member moves the scheduler's Start. The view-type overload of GoToDate
            ' leaves Start to the wrapped call.
            tasksCalendarView.scTasks.Start = dateFromTo
            tasksCalendarView.LoadSidemenu(dateFromTo, dateFromTo)
        End If

        ' This runs whether or not a view was found, and it uses the date-only overload, so the
        ' current view type is kept.
        oldService.GoToDate(dateFromTo)
    End Sub
    ''' <summary>
    ''' A pure pass-through. Any LimitInterval set earlier by the other members stays in force.
    ''' </summary>
    Private Sub IDateTimeNavigationService_GoToDate(ByVal [date] As Date) Implements IDateTimeNavigationService.GoToDate
        oldService.GoToDate([date])
    End Sub
    ''' <summary>
    ''' Unlike GoToToday, the date is not cut to its date part. A value with a time gives an
    ''' interval at that exact time, and the side menu is loaded with it.
    ''' </summary>
    Private Sub IDateTimeNavigationService_GoToDate(ByVal [date] As Date, ByVal viewType As SchedulerViewType) Implements IDateTimeNavigationService.GoToDate
        Dim tasksCalendarView As TasksCalenderView = Nothing
        For Each c As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If tasksCalendarView Is Nothing Then
                tasksCalendarView = TryCast(c, TasksCalenderView)
            End If
        Next

        If tasksCalendarView IsNot Nothing Then
            Dim oTimeInterval = New DevExpress.XtraScheduler.TimeInterval()
            oTimeInterval.Start = [date]
            oTimeInterval.End = [date]
            tasksCalendarView.scTasks.LimitInterval = oTimeInterval
            tasksCalendarView.LoadSidemenu([date], [date])
        End If

        ' The view-type overload is called even when no calendar view was found.
        oldService.GoToDate([date], viewType)
    End Sub
    ''' <summary>
    ''' Moves by the wrapped service's own step and does not update LimitInterval or the side menu.
    ''' </summary>
    Private Sub IDateTimeNavigationService_NavigateForward() Implements IDateTimeNavigationService.NavigateForward
        oldService.NavigateForward()
    End Sub
    ''' <summary>
    ''' Like NavigateForward, the call is passed on unchanged and the view's limit and side menu are
    ''' not refreshed.
    ''' </summary>
    Private Sub IDateTimeNavigationService_NavigateBackward() Implements IDateTimeNavigationService.NavigateBackward
        oldService.NavigateBackward()
    End Sub
End Class
