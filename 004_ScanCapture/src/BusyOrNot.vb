' Shows the wait cursor until the WPF dispatcher next goes idle, then puts the arrow back. SetBusy
' sets the cursor and starts a timer at ApplicationIdle priority. The shared bBusy flag makes
' repeat calls do nothing while that timer is pending. The first Tick arrives only after
' higher-priority work has drained; it drops the timer, clears the flag and resets the cursor
' through the dispatcher.
Imports System.Windows
Imports System.Windows.Input

Class BusyOrNot

    Shared WithEvents moDT As Threading.DispatcherTimer = Nothing
    Shared bBusy As Boolean

    Public Shared Sub SetBusy()
        If bBusy = True Then
            Exit Sub
        End If

        ' Any leftover timer is stopped and dropped before a new one is made, so a single Tick
        ' handler resets the state.
        If Not moDT Is Nothing Then
            Try
                moDT.Stop()
            Catch
            End Try
            Try
                moDT.IsEnabled = False
            Catch
            End Try
            moDT = Nothing
        End If
        Try
            moDT = New Threading.DispatcherTimer(Threading.DispatcherPriority.ApplicationIdle)


        Catch
        End Try
        If Not moDT Is Nothing Then
            Try
                moDT.Interval = TimeSpan.FromMilliseconds(100)
            Catch
            End Try
            Try
                moDT.Start()
                ' bBusy is set only after Start succeeds, so a failed start leaves the class ready
                ' for another call.
                bBusy = True
                Input.Mouse.SetCursor(Cursors.Wait)
            Catch
            End Try
        End If

    End Sub

    Private Shared Sub HandleDT(ByVal sender As Object, ByVal e As EventArgs) Handles moDT.Tick
        If Not moDT Is Nothing Then
            Try
                moDT.Stop()
            Catch
            End Try
            Try
                moDT.IsEnabled = False
            Catch
            End Try
            moDT = Nothing
        End If
        bBusy = False
        Try
            If Not Application.Current Is Nothing Then
                If Not Application.Current.Dispatcher Is Nothing Then
                    Application.Current.Dispatcher.Invoke(Sub() KillMouse(), Threading.DispatcherPriority.Background)
                End If
            End If
        Catch
        End Try
    End Sub

    Private Shared Sub KillMouse()
        Try
            Input.Mouse.SetCursor(Cursors.Arrow)
        Catch
        End Try
        Try
            ' Setting OverrideCursor to Nothing also clears an override that other code may have
            ' set.
            Input.Mouse.OverrideCursor = Nothing
        Catch
        End Try
    End Sub

End Class
