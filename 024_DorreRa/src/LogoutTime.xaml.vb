' Counts down to an automatic logout and lets the user cancel it. The constructor records the
' start time and starts a 10 ms Windows Forms timer. Each tick works out the remaining time from
' that start instead of counting ticks, so a late tick does not skew the display. Once about 30
' seconds have passed, the tick handler stops and disposes the timer, flags the main window for
' restart as an auto-logoff, kills the popup timers and closes the main window. Cancel tears the
' timer down the same way and then reports activity to the main window.
Imports DorreRa.DBCode
Imports System.Data.OleDb
Imports System.Windows

Public Class LogoutTimeWindow
    Implements IDialog

    Private lStart As Long
    Private WithEvents mdtTick As System.Windows.Forms.Timer

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        If Not mdtTick Is Nothing Then mdtTick.Stop()
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        If Not mdtTick Is Nothing Then mdtTick.Stop()
        Me.Close()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        lStart = DateTime.Now.Ticks
        mdtTick = New System.Windows.Forms.Timer
        mdtTick.Interval = 10
        mdtTick.Start()
        dcLoad.DoLoaded(Me)

    End Sub

    Private Sub mdtTick_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtTick.Tick
        Dim ts As TimeSpan = TimeSpan.FromTicks(DateTime.Now.Ticks - lStart)
        ' The remaining time is measured against 130000 ms and logout fires once it drops below
        ' 100000, so the visible countdown lasts 30 seconds; 5 s after start the value is 125000.
        Dim lMilisecondsLeft As Integer = CInt(130000 - ts.TotalMilliseconds)
        If lMilisecondsLeft < 100000 Then
            oMainWindow.Restart = True
            IsAutoLoggingOff = True
            Try
                mdtTick.Stop()
            Catch

            End Try
            Try
                mdtTick.Dispose()
            Catch

            End Try
            ' Set to Nothing so that the Cancel button and the accept/cancel handlers skip the
            ' already-disposed timer.
            mdtTick = Nothing
            Call NewTimerPopup.KillAllTimers()
            oMainWindow.Close()
            Exit Sub
        End If
        Dim sLapse As String
        ' With 125000 ms left, dividing by 10 gives "12500". Skipping the leading "1" and taking
        ' the next two character pairs gives "25.00", the seconds left before the 100000
        ' threshold. This relies on the value staying between 100000 and 130000, so the string
        ' always has five leading digits.
        sLapse = (lMilisecondsLeft / 10).ToString
        sLapse = sLapse.Substring(1, 2) & "." & sLapse.Substring(3, 2)
        txtTimeLeft.Text = sLapse
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If Not mdtTick Is Nothing Then
            Try
                mdtTick.Stop()
            Catch

            End Try
            Try
                mdtTick.Dispose()
            Catch

            End Try
            mdtTick = Nothing
        End If
        ' Reports activity to the main window, passing Nothing for both sender and event args.
        oMainWindow.ProcessActivity(Nothing, Nothing)
        Window.GetWindow(Me).Close()
    End Sub

End Class
