Imports System.Windows

''' <summary>
''' The single timer popup that the Timer class drives (CallTimer): it shows the matter and the time
''' since the timer started, saves the minutes to the day book each minute through Timer, and shows the
''' day's total and remaining time.
''' </summary>
Partial Public Class TimerPopup
    Inherits Window

    Public Sub New(ByVal strMatterCode As String)
        InitializeComponent()
        Timer.strTimerMatter = strMatterCode
        lTimerMatter.Content = strMatterCode
        Timer.AddTimer(strMatterCode)
        Timer.dpTimer = New System.Windows.Forms.Timer With {.Interval = 1000}
        AddHandler Timer.dpTimer.Tick, AddressOf dpTimer_Tick
        Timer.dpTimer.Start()
        GetMyDayBook()
    End Sub

    Private Sub dpTimer_Tick(sender As Object, e As EventArgs)
        If Not Timer.iTimerRunning Then Exit Sub
        Dim tsRunning As TimeSpan = Date.Now - Timer.TimerStartDate
        lblTimer.Content = tsRunning.ToString("hh\:mm\:ss")
        Timer.iSeconds = tsRunning.Seconds
        If CInt(Math.Floor(tsRunning.TotalMinutes)) > Timer.iMinutes Then
            Timer.iMinutes = CInt(Math.Floor(tsRunning.TotalMinutes))
            Timer.AddTimerFromTick(Timer.strTimerMatter)
            GetMyDayBook()
        End If
    End Sub

    ''' <summary>Refreshes the day's totals (Timer.GetMyDayBook) and shows them.</summary>
    Public Sub GetMyDayBook()
        Timer.GetMyDayBook()
        tbDayBook.Text = Timer.strTotalTime & " / " & Timer.strRemainingTime
    End Sub

    Public Sub StopTimer()
        If Timer.dpTimer IsNot Nothing Then Timer.dpTimer.Stop()
        Timer.iTimerRunning = False
    End Sub

    ''' <summary>The popup without the day's totals.</summary>
    Public Sub ShowLess()
        tbDayBook.Visibility = Visibility.Collapsed
    End Sub

End Class
