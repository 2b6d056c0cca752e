''' <summary>
''' The current handler's privileges, which the task list's parameters carry (TasksMainLoadTasksSettings);
''' the program's CurrentUser holds a WPF control, which Mono cannot load.
''' </summary>
Public Class CurrentUser
    Public Shared Property mnCurrentHandlerPrivileges As Int64
End Class
