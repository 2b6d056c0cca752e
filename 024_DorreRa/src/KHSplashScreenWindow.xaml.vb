' A splash window driven through the DevExpress splash-screen interface: progress calls go
' straight to the progress bar, and a close request plays the "board" storyboard, with the window
' closing itself only when that animation completes.
Imports DevExpress.Xpf.Core

Public Class KHSplashScreenWindow
	Implements ISplashScreen

    Public Sub Progress(value As Double) Implements ISplashScreen.Progress
        progressBar.Value = value
    End Sub

    Public Sub CloseSplashScreen() Implements ISplashScreen.CloseSplashScreen
        ' Only starts the fade; the window stays open until the storyboard's Completed event
        ' reaches OnAnimationCompleted.
        board.Begin(Me)
    End Sub

    Public Sub SetProgressState(isIndeterminate As Boolean) Implements ISplashScreen.SetProgressState
        progressBar.IsIndeterminate = isIndeterminate
    End Sub

    ''' <summary>The fade-out, a resource of the window.</summary>
    Private ReadOnly Property board As Media.Animation.Storyboard
        Get
            Return CType(Resources("board"), Media.Animation.Storyboard)
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Shows the four-part version of the executing assembly.
        txtVersionNumber.Text = "Version No: " + Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        AddHandler board.Completed, AddressOf OnAnimationCompleted
    End Sub
    Private Sub OnAnimationCompleted(sender As Object, e As EventArgs)
        RemoveHandler board.Completed, AddressOf OnAnimationCompleted
        Close()
    End Sub

End Class
