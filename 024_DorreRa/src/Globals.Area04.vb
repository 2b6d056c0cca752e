Imports System.Windows
Imports System.Windows.Threading

' Members of Globals that area 04 (tasks, calendar, time, reminders, overview) calls and no file holds.
Partial Public Class Globals

    ''' <summary>
    ''' The message with one default, the first button, and no tooltips (KHTasksMain, TasksMain.7,
    ''' ManageTimeEntry, MyDayBookPage, TasksCalenderView and others call it with five arguments).
    ''' </summary>
    Public Shared Function ShowMessage(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String)) As Integer
        Return ShowMessage(oOwner, sMessage, sTitle, nIcon, sButtons, Nothing, 1)
    End Function

    ''' <summary>
    ''' "GridView" or "CalendarView", the task view that shows: the side menu's value under the name
    ''' the task pages, the bottom menu and My Overview read (SideMenuTasks, BottomMenu,
    ''' Tasks_CalendarView, MyOverviewLink.2).
    ''' </summary>
    Public Shared Property CurrentTaskViewType As String
        Get
            Return SideMenuTasks.CurrentTaskViewType
        End Get
        Set(ByVal value As String)
            SideMenuTasks.CurrentTaskViewType = value
        End Set
    End Property

    ''' <summary>
    ''' Binds a data object of its own to the logged-on handler, as the shared one is at logon
    ''' (NewTimerPopup, Timer, TaskManager).
    ''' </summary>
    Public Shared Sub SetCurrentHandler(ByVal oData As EvlavelData.KHData)
        oData.CurrentHandlerCode = CurrentUser.msCurrentHandler
    End Sub

    ''' <summary>Lets the dispatcher run the work queued before it, layout and rendering included.</summary>
    Public Shared Sub FWDoEvents()
        Dim oFrame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf EndFrame), oFrame)
        Dispatcher.PushFrame(oFrame)
    End Sub

    Private Shared Function EndFrame(ByVal oFrame As Object) As Object
        CType(oFrame, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>Does nothing: invoked at a priority, it waits for the work queued above that priority.</summary>
    Public Shared Sub DummySub()
    End Sub

    ''' <summary>The weekdays (Monday to Friday) from dFrom to dTo, both days counted (MyOverviewLink's targets).</summary>
    Public Shared Function WorkingDays(ByVal dFrom As Date, ByVal dTo As Date) As Integer
        Dim nDays As Integer = 0
        Dim dDay As Date = dFrom.Date
        While dDay <= dTo.Date
            If dDay.DayOfWeek <> DayOfWeek.Saturday AndAlso dDay.DayOfWeek <> DayOfWeek.Sunday Then nDays += 1
            dDay = dDay.AddDays(1)
        End While
        Return nDays
    End Function

End Class
