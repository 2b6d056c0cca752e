Imports System.Windows.Threading

''' <summary>
''' The one size updater of the file tree: it keeps the window's dispatcher, through which work
''' for the tree's items reaches the window, and the work still queued, which ClearTasks drops
''' when the window unloads.
''' </summary>
Public NotInheritable Class SizeUpdater
    Private Shared ReadOnly instanceCore As New SizeUpdater()
    Private ReadOnly moTasks As New List(Of DispatcherOperation)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As SizeUpdater
        Get
            Return instanceCore
        End Get
    End Property

    Public Property WindowDispatcher As Dispatcher

    Public Sub ClearTasks()
        SyncLock moTasks
            For Each oTask As DispatcherOperation In moTasks
                oTask.Abort()
            Next
            moTasks.Clear()
        End SyncLock
    End Sub
End Class
