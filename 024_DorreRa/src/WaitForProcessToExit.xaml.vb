' A WPF window stays open while an external process runs and closes itself once that process
' exits. Loaded subscribes to the process's Exited event, whose handler passes the close to the UI
' dispatcher. Activated closes at once if the process has already ended; otherwise it starts a
' two-second timer that polls the process as a backup. Every close path first stops and disposes
' that timer through KillProcChecker. The shared DoWaitForProcessToExit skips the window and
' simply blocks its caller until the process ends.
Imports System.ComponentModel
Imports System.Windows

Public Class WaitForProcessToExit
    Friend oProc As Process
    Private WithEvents dtProcChecker As System.Windows.Forms.Timer


    ''' <summary>
    ''' Blocks the calling thread until poProc ends; any exception from the wait is logged and
    ''' swallowed, so the caller carries on either way.
    ''' </summary>
    Public Shared Sub DoWaitForProcessToExit(ByVal poProc As Process, oOwner As Window)
        'wait for the process to exit using the standard WaitForExit

        Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Fallback to standard WaitForExit")
            poProc.WaitForExit()
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Fallback - Process Exited")
        Catch ex As Exception
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "WaitForExit failed in process", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the field to Nothing at the end, so later calls from the other close paths find no
    ''' timer and do nothing.
    ''' </summary>
    Friend Sub KillProcChecker()
        If dtProcChecker Is Nothing = False Then
            Try
                dtProcChecker.Stop()
            Catch
            End Try

            Try
                dtProcChecker.Stop()
            Catch
            End Try

            Try
                dtProcChecker.Dispose()
            Catch
            End Try

            dtProcChecker = Nothing
        End If
    End Sub

    Private Sub WaitForProcessToExit_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        Try
            ' If reading HasExited throws, the Catch below closes the window the same way it does
            ' for an exited process.
            If oProc.HasExited = True Then
                KillProcChecker()
                Try
                    RemoveHandler oProc.Exited, AddressOf oProc_Exited
                Catch ex As Exception
                End Try
                Close()
                Exit Sub
            End If
        Catch
            Try
                KillProcChecker()
                Try
                    RemoveHandler oProc.Exited, AddressOf oProc_Exited
                Catch ex As Exception
                End Try
                Close()
                Exit Sub
            Catch
            End Try
        End Try

        'start a watcher anyway
        If dtProcChecker Is Nothing = True Then

            ' This is a Windows Forms timer, so Tick runs on the UI thread and can call Close
            ' directly; the interval is 2000 ms.
            dtProcChecker = New System.Windows.Forms.Timer()
            dtProcChecker.Interval = 2000
            dtProcChecker.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer here keeps Tick from running against a window that is already shutting.
    ''' </summary>
    Private Sub WaitForProcessToExit_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillProcChecker()
    End Sub

    Private Sub dtProcChecker_Tick(sender As Object, e As EventArgs) Handles dtProcChecker.Tick

        'if our process has gone then stop the timer
        If oProc Is Nothing = True Then
            'something went wrong - we shouldnt have raised tick wihtou the process being set up 
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Process finished, HasExited must not have fired")
            KillProcChecker()
            Close()
            Exit Sub
        End If

        'this catches the process once it disappears after a 'search terminates' call
        Try
            ' A process object that reports no thread collection or zero threads is treated as
            ' dead: it gets a kill attempt, and then the window closes.
            If oProc.Threads Is Nothing = True Then
                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Process still active but Threads object is nothing")
                Try
                    oProc.Kill()
                Catch
                End Try
                KillProcChecker()
                Close()
            End If

            If oProc.Threads.Count = 0 Then
                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Process still active but no Threads left")
                Try
                    oProc.Kill()
                Catch
                End Try
                KillProcChecker()
                Close()
            End If

            'exit here if were just waiting
            If oProc.HasExited = False Then Exit Sub

        Catch ex As Exception
            ' Any error while inspecting the process is logged, the timer is stopped and a kill is
            ' tried; control then falls through to the final close below.
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Error while checking process", ex)

            KillProcChecker()
            Try
                oProc.Kill()
            Catch
            End Try

        End Try

        'see if we can get out
        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Process has exited but Exited not fired")
        ' Reached when HasExited is True but the Exited handler has not closed the window yet.
        KillProcChecker()
        Close()

    End Sub

    ''' <summary>
    ''' Exited is raised off the UI thread, so Invoke runs CloseMe on the dispatcher at Render
    ''' priority. If there is no application or dispatcher, the End statement stops the whole
    ''' program.
    ''' </summary>
    Private Sub oProc_Exited(sender As Object, e As EventArgs)

        'need to be careful here as we are not granted access to the current UI thread
        If Not System.Windows.Application.Current Is Nothing Then
            If Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                System.Windows.Application.Current.Dispatcher.Invoke(Sub() Me.CloseMe(),
                                                                     System.Windows.Threading.DispatcherPriority.Render)
                Exit Sub
            End If
        End If

        'last chance
        End
    End Sub

    Private Sub CloseMe()
        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Process has exited")
        KillProcChecker()
        Close()


    End Sub

    Private Sub WaitForProcessToExit_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' oProc must be assigned before the window loads, because the handler is attached here.
        AddHandler oProc.Exited, AddressOf oProc_Exited
    End Sub
End Class
