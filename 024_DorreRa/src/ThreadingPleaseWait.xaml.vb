' Shows a modal "please wait" window that stays open while background work runs.
' DoThreadingPleaseWait records the shared start time, then shows the window owned by the main
' window. A half-second timer polls Threaders.IsThreading and closes the window once it is False.
' After more than five seconds, the timer reveals a cancel button that lets the user close early.
Imports System.Windows
Imports System.Windows.Threading

Public Class ThreadingPleaseWait

    Private WithEvents mdtWaiting As DispatcherTimer
    ''' <summary>
    ''' Shared so DoThreadingPleaseWait can set it before the window instance exists.
    ''' </summary>
    Private Shared mdStart As Date

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        mdtWaiting = New DispatcherTimer
        mdtWaiting.Interval = TimeSpan.FromMilliseconds(500)
        mdtWaiting.Start()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Shared Sub DoThreadingPleaseWait()

        mdStart = Date.Now
        Dim o As New ThreadingPleaseWait
        o.Owner = Globals.oMainWindow

        Try
            ' Blocks until the tick handler or the cancel button closes the window; any exception
            ' from showing it is swallowed.
            o.ShowDialog()
        Catch
        End Try

        o = Nothing

    End Sub

    Private Sub mdtWaiting_Tick(sender As Object, e As EventArgs) Handles mdtWaiting.Tick

        ' DateDiff counts whole-second boundaries, so a gap of 5.9 seconds may still count as 5.
        If DateDiff(DateInterval.Second, mdStart, Date.Now) > 5 Then
            Me.btnCancel.Visibility = Visibility.Visible
        End If

        If Threaders.IsThreading = False Then
            Killtimer()
            Me.Close()
        End If

    End Sub

    Private Sub Killtimer()

        ' Guarded because both the tick handler and the cancel button call this.
        If Not mdtWaiting Is Nothing Then
            mdtWaiting.Stop()
            mdtWaiting = Nothing
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Killtimer()
        Me.Close()
    End Sub
End Class
