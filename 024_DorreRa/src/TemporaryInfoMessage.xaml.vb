' Shows a title-and-message panel each time Globals.ShowTemporaryMessage is raised, and hides it
' when a timer runs out. Every call replaces the text and starts a new DispatcherTimer for
' nSeconds. A newer message therefore gets its full time, and the older timer can no longer hide
' it.
Imports System.Windows.Threading

Public Class TemporaryInfoMessage

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Globals.ShowTemporaryMessage, AddressOf ShowTemporaryMessage

    End Sub
    Private WithEvents dtTemporaryMessageTimer As DispatcherTimer
    Private Sub ShowTemporaryMessage(sTitle As String, sMessage As String, nSeconds As Integer)

        tbTitle.Text = sTitle
        tbMessage.Text = sMessage
        gTemporaryInfoMessage.Visibility = Visibility.Visible
        If dtTemporaryMessageTimer IsNot Nothing Then
            Try
                dtTemporaryMessageTimer.Stop()
            Catch ex As Exception
            End Try
        End If
        ' Because the field is WithEvents, assigning a new timer moves the Tick handler onto it.
        dtTemporaryMessageTimer = New DispatcherTimer(DispatcherPriority.Normal)
        dtTemporaryMessageTimer.Interval = TimeSpan.FromSeconds(nSeconds)
        dtTemporaryMessageTimer.Start()

    End Sub

    Private Sub dtTemporaryMessageTimer_Tick(sender As Object, e As EventArgs) Handles dtTemporaryMessageTimer.Tick

        If dtTemporaryMessageTimer IsNot Nothing Then
            Try
                dtTemporaryMessageTimer.Stop()
            Catch ex As Exception

            End Try
            ' Clearing the field lets the next message start from a fresh timer.
            dtTemporaryMessageTimer = Nothing
        End If
        ' Hidden keeps the panel's layout space reserved.
        gTemporaryInfoMessage.Visibility = Visibility.Hidden

    End Sub

End Class
