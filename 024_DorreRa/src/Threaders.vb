Imports System.Windows

Public Class Threaders

    'Member variables-For Matter switching when threaded, all threaded functions exit immediately and return; when
    '   the threaded subs finish, they test the bCancel status and return (i.e. don't update window) if True.
    'When an action (file open etc) determines that it needs to throw an event which will cause a view switch,
    '   it sets this value to true before throwing the event.
    'These member vars are in the same class as the function they refer to.

    Public Shared moTDP As ThreadedDiaryPage
    Public Shared moTDCP As ThreadedDocumentPage
    Public Shared moTDCPRefresh As ThreadedDocumentPage

    ''' <summary>
    ''' A slot is cleared only when its own KillStale returns True; the other slots are left as they
    ''' are.
    ''' </summary>
    Public Shared Sub KillStalemoTDPs()
        If moTDP IsNot Nothing Then
            If moTDP.KillStale = True Then moTDP = Nothing
        End If
        If moTDCP IsNot Nothing Then
            If moTDCP.KillStale = True Then moTDCP = Nothing
        End If
        If moTDCPRefresh IsNot Nothing Then
            If moTDCPRefresh.KillStale = True Then moTDCPRefresh = Nothing
        End If
    End Sub

    Public Shared ReadOnly Property IsThreading As Boolean
        Get
            Dim bGotAThread As Boolean = False
            If moTDP IsNot Nothing Then
                ' Without a running application no cleanup happens, but the slot still counts as
                ' threading.
                If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                    ' Dispatcher.Invoke blocks until the cleanup has run on the UI thread, and
                    ' each call checks all three slots, not just this one.
                    Application.Current.Dispatcher.Invoke(Sub() KillStalemoTDPs(), Windows.Threading.DispatcherPriority.Render)
                End If
                ' The flag reflects the slot before cleanup, so this call reports True even if
                ' KillStalemoTDPs has just cleared it.
                bGotAThread = True
            End If
            If moTDCP IsNot Nothing Then
                If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                    Application.Current.Dispatcher.Invoke(Sub() KillStalemoTDPs(), Windows.Threading.DispatcherPriority.Render)
                End If
                bGotAThread = True
            End If
            If moTDCPRefresh IsNot Nothing Then
                If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                    Application.Current.Dispatcher.Invoke(Sub() KillStalemoTDPs(), Windows.Threading.DispatcherPriority.Render)
                End If
                bGotAThread = True
            End If
            Return bGotAThread
        End Get
    End Property

End Class
