' Shows the wait cursor for a short busy spell and restores the arrow once the UI thread goes
' idle. SetBusy creates a DispatcherTimer at ApplicationIdle priority and sets the wait cursor;
' the timer's Tick handler, HandleDT, tears the timer down, clears the busy flag and resets the
' cursor through KillMouse. Setting StayBusy to True makes SetBusy do nothing and stops HandleDT
' from resetting the cursor. All state is shared, and the timer belongs to the dispatcher of the
' thread that calls SetBusy.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Public Class BusyOrNot
    Private Shared bBusy As Boolean
    Public Shared StayBusy As Boolean = False

    Private Shared WithEvents moDT As DispatcherTimer = Nothing

    'Set to busy, returning after a certain period of time
    Public Shared Sub SetBusy()

        If StayBusy = False Then
            ' A second call while busy is ignored, so the pending timer is not restarted.
            If bBusy = False Then

                'make sure the timer is off
                If moDT IsNot Nothing Then
                    Try
                        moDT.Stop()
                    Catch ex As Exception
                    End Try
                    Try
                        moDT.IsEnabled = False
                    Catch ex As Exception
                    End Try
                    moDT = Nothing
                End If
                'now add a new dispatcher timer
                Try
                    ' ApplicationIdle priority means Tick runs only once the dispatcher has no
                    ' higher-priority work, so a long UI-thread job keeps the wait cursor up until
                    ' it ends, and for at least 100 ms.
                    moDT = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
                Catch ex As Exception
                End Try
                If moDT IsNot Nothing Then
                    Try
                        moDT.Interval = TimeSpan.FromMilliseconds(100)
                    Catch ex As Exception
                    End Try
                    Try
                        'start the moDT, and turn the WAIT_CURSOR on
                        moDT.Start()
                        bBusy = True
                        System.Windows.Input.Mouse.SetCursor(Cursors.Wait)
                    Catch ex As Exception
                    End Try
                End If

            End If
        End If
    End Sub

    Private Shared Sub HandleDT(ByVal sender As Object, ByVal e As EventArgs) Handles moDT.Tick
        'stop the timer
        If moDT IsNot Nothing Then
            Try
                moDT.Stop()
            Catch ex As Exception
            End Try
            Try
                moDT.IsEnabled = False
            Catch ex As Exception
            End Try
            ' Clearing the field lets the next SetBusy build a fresh timer.
            moDT = Nothing
        End If
        '1st turn BUSY off
        bBusy = False
        If StayBusy = False Then
            'then reset the WAIT_CURSOR
            Try
                If (Application.Current IsNot Nothing) AndAlso (Application.Current.Dispatcher IsNot Nothing) Then
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              KillMouse()
                                                          End Sub, DispatcherPriority.Background)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Shared Sub KillMouse()
        Try
            System.Windows.Input.Mouse.SetCursor(Cursors.Arrow)
        Catch ex As Exception
        End Try
        Try
            ' Also clears any cursor forced application-wide.
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Catch ex As Exception
        End Try
    End Sub
End Class
