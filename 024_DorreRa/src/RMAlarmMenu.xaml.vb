' Shows a small alarm menu in the bottom-right corner of the working area of the screen that holds
' the main window, scaled by that monitor's DPI. Each menu item calls into RMAlarmHandler, then
' calls ResumeRMAlarmSystem on the main window, then closes the menu. While the menu is open it
' listens to the main window's LocationChanged event. The first move while the main window is not
' minimized makes it the owner, hides the menu and shows it again from a one-shot timer. Closing
' stops that timer and sets a flag so a late tick cannot show the window again.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class RMAlarmMenuWindow

#Region "Variables"

    ''' <summary>
    ''' Holding the main window in a WithEvents field hooks its LocationChanged event, and setting
    ''' the field to Nothing on close unhooks it.
    ''' </summary>
    Private WithEvents oMain As DatabaseWindow
    ''' <summary>
    ''' One-shot timer: a new one replaces any pending one, and each tick stops and clears it.
    ''' </summary>
    Private WithEvents dtRedisplay As Forms.Timer
    ''' <summary>
    ''' Set on close so that a timer tick already queued does not make the window visible again.
    ''' </summary>
    Private mbClosed As Boolean

#End Region

#Region "Properties"

#End Region

#Region "Windows Events"

    Private Sub RMAlarmMenu_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If dtRedisplay IsNot Nothing Then
            dtRedisplay.Stop()
            dtRedisplay = Nothing
        End If
        mbClosed = True
        oMain = Nothing
    End Sub

    Private Sub RMAlarmMenu_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim bFound As Boolean = False

        ' A screen matches when its working area contains the main window, with 5 units of slack
        ' at the top and left edges. If several screens match, the last one's position stands
        ' because the loop does not stop.
        For Each Screen In Forms.Screen.AllScreens
            If Screen.WorkingArea.Top <= Globals.oMainWindow.Top + 5 AndAlso Screen.WorkingArea.Left <= Globals.oMainWindow.Left + 5 AndAlso Screen.WorkingArea.Bottom >= (Globals.oMainWindow.Top + Globals.oMainWindow.Height) AndAlso Screen.WorkingArea.Right >= (Globals.oMainWindow.Left + Globals.oMainWindow.Width) Then
                Dim hdesktopdc As IntPtr = IntPtr.Zero
                Dim xscale As Double = 1
                Dim yscale As Double = 1
                hdesktopdc = IntPtr.Zero
                xscale = 1
                yscale = 1
                Try
                    ' A device context for this monitor is needed only to read its DPI. If
                    ' creation fails, the scale stays 1, as at 96 DPI.
                    hdesktopdc = CreateDCA("DISPLAY",
                                           Screen.DeviceName,
                                           Nothing,
                                           IntPtr.Zero)
                Catch
                End Try
                If hdesktopdc <> IntPtr.Zero Then
                    Try
                        Dim screenGraphics As System.Drawing.Graphics =
                                System.Drawing.Graphics.FromHdc(hdesktopdc)
                        ' At 120 DPI the scale is 120 / 96 = 1.25.
                        xscale = screenGraphics.DpiX / 96
                        yscale = screenGraphics.DpiY / 96
                        screenGraphics.Dispose()
                    Catch ex As Exception
                    End Try
                    ' Released after the Graphics object is disposed, because that Graphics was
                    ' built on this device context.
                    DeleteDC(hdesktopdc)
                End If
                ' Divides the pixel edge by the DPI scale to get WPF units, then subtracts the size.
                ' At 144 DPI (scale 1.5), Bottom 1080 and ActualHeight 100 give a Top of
                ' 1080 / 1.5 - 100 = 620.
                Me.Top = Screen.WorkingArea.Bottom / yscale - Me.ActualHeight
                ' Same conversion horizontally: Right 1920 at scale 1.25 and ActualWidth 200 give
                ' a Left of 1920 / 1.25 - 200 = 1336.
                Me.Left = Screen.WorkingArea.Right / xscale - Me.ActualWidth
                bFound = True
            End If
        Next

        ' When no screen holds the main window, the same DPI lookup and corner placement are done
        ' on the primary screen.
        If Not bFound Then
            With Forms.Screen.PrimaryScreen
                Dim hdesktopdc As IntPtr = IntPtr.Zero
                Dim xscale As Double = 1
                Dim yscale As Double = 1
                hdesktopdc = IntPtr.Zero
                xscale = 1
                yscale = 1
                Try
                    hdesktopdc = CreateDCA("DISPLAY",
                                           .DeviceName,
                                           Nothing,
                                           IntPtr.Zero)
                Catch
                End Try
                If hdesktopdc <> IntPtr.Zero Then
                    Try
                        Dim screenGraphics As System.Drawing.Graphics =
                                System.Drawing.Graphics.FromHdc(hdesktopdc)
                        xscale = screenGraphics.DpiX / 96
                        yscale = screenGraphics.DpiY / 96
                        screenGraphics.Dispose()
                    Catch ex As Exception
                    End Try
                    DeleteDC(hdesktopdc)
                End If
                Me.Top = .WorkingArea.Bottom / yscale - Me.ActualHeight
                Me.Left = .WorkingArea.Right / xscale - Me.ActualWidth
            End With
        End If

        ' Topmost was set in the constructor so the menu opens above other windows, and it is
        ' dropped once the menu is placed.
        Me.Topmost = False
    End Sub

    Private Sub RMAlarmMenu_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Exactly one of Mute and Reactivate is visible, matching whether the alarm system is
        ' currently active.
        If RMAlarmHandler.mbAlarmSystemActive Then
            gRMReactivate.Visibility = Visibility.Collapsed
            gRMMute.Visibility = Visibility.Visible
        Else
            gRMMute.Visibility = Visibility.Collapsed
            gRMReactivate.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Hiding the menu changes no alarm state; it only resumes the alarm system and closes.
    ''' </summary>
    Private Sub gHideForm_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gHideForm.MouseUp
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub gRMMute_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMMute.MouseLeftButtonUp
        RMAlarmHandler.mbAlarmSystemActive = False
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub gRMReactivate_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMReactivate.MouseLeftButtonUp
        RMAlarmHandler.mbAlarmSystemActive = True
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub gRMActive_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMActive.MouseLeftButtonUp
        RMAlarmHandler.ShowActiveAlarms()
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub gRMMaintenance_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMMaintenance.MouseLeftButtonUp
        RMAlarmHandler.ShowAlarmMaintenanceDialog()
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub gRMSet_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMSet.MouseLeftButtonUp
        ' When SetAlarm returns False, the menu stays open and the alarm system is not resumed.
        If RMAlarmHandler.SetAlarm() Then
            Globals.oMainWindow.ResumeRMAlarmSystem()
            Close()
        End If
    End Sub

    Private Sub gRMPrompts_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gRMPrompts.MouseLeftButtonUp
        RMAlarmHandler.ResetAlarmPromptQuestions()
        Globals.oMainWindow.ResumeRMAlarmSystem()
        Close()
    End Sub

    Private Sub MenuGrid_MouseEnter(sender As Object, e As MouseEventArgs) Handles gRMMute.MouseEnter, gRMReactivate.MouseEnter, gRMActive.MouseEnter, gRMSet.MouseEnter, gRMMaintenance.MouseEnter, gRMPrompts.MouseEnter, gHideForm.MouseEnter
        ' Every handled source must be a Grid, or the cast throws InvalidCastException.
        Dim oMenuGrid As Controls.Grid = CType(sender, Controls.Grid)
        oMenuGrid.Background = Brushes.LightCyan
    End Sub

    ''' <summary>
    ''' Clears the hover highlight set in MenuGrid_MouseEnter.
    ''' </summary>
    Private Sub MenuGrid_(sender As Object, e As MouseEventArgs) Handles gRMMute.MouseLeave, gRMReactivate.MouseLeave, gRMActive.MouseLeave, gRMSet.MouseLeave, gRMMaintenance.MouseLeave, gRMPrompts.MouseLeave, gHideForm.MouseLeave
        Dim oMenuGrid As Controls.Grid = CType(sender, Controls.Grid)
        oMenuGrid.Background = Brushes.Transparent
    End Sub

#End Region

#Region "Methods"

    Public Sub New()
        mbClosed = False
        InitializeComponent()
        ' Assigning the WithEvents field subscribes to the main window's LocationChanged before
        ' the menu is shown.
        oMain = Globals.oMainWindow
        Me.Topmost = True
    End Sub

    Private Sub oMain_LocationChanged(sender As Object, e As EventArgs) Handles oMain.LocationChanged
        ' Runs only while this window has no owner, so the body runs once at most. An owned window
        ' is kept above its owner by WPF and minimizes along with it.
        If oMain.WindowState <> WindowState.Minimized AndAlso Me.Owner Is Nothing Then
            Me.Owner = oMain
            Me.Visibility = Visibility.Collapsed
            If dtRedisplay IsNot Nothing Then
                dtRedisplay.Stop()
                dtRedisplay = Nothing
            End If
            dtRedisplay = New Forms.Timer
            ' 10 ms interval; the tick is raised on the UI thread through the message loop.
            dtRedisplay.Interval = 10
            dtRedisplay.Start()
        End If
    End Sub

    Private Sub dtRedisplay_Tick(sender As Object, e As EventArgs) Handles dtRedisplay.Tick
        If dtRedisplay IsNot Nothing Then
            dtRedisplay.Stop()
            dtRedisplay = Nothing
        End If
        ' A tick delivered after close would otherwise try to show a closed window.
        If Not mbClosed Then
            Me.Visibility = Visibility.Visible
        End If
    End Sub

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Ansi marshals the strings as ANSI text, matching the A-suffixed GDI entry point.
    ''' </summary>
    Private Declare Ansi Function CreateDCA Lib "gdi32.dll" (ByVal lpszDriver As String,
                                                            ByVal lpszDevice As String,
                                                            ByVal lpszOutput As String,
                                                            ByVal lpInitData As IntPtr) As IntPtr

    ''' <summary>
    ''' Frees the device context returned by CreateDCA; its return value is ignored here.
    ''' </summary>
    Private Declare Ansi Function DeleteDC Lib "gdi32" (ByVal hDC As IntPtr) As Integer

#End Region

End Class
