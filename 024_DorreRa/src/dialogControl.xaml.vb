' Supplies the custom title bar for a borderless WPF dialog and emulates window maximising by
' sizing the host window to a screen's working area rather than setting its WindowState. On first
' load, DoLoaded finds the host window, picks its border and resize mode, and restores the saved
' position, size and maximised flag from the application registry key, under value names prefixed
' with the window's Name. SaveWindowState writes those same values back, and the close button and
' ToggleMax call it. The tracked state lives in mMyWindowState and the mn* normal bounds.
' mbProgrammaticalSizeChange is raised around code-driven moves so that the LocationChanged
' handler does not reclassify the state.
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports KHSkins.KHSkin

Public Class DialogControl

    ''' <summary>
    ''' Raised last in AfterLoad, after the host's own AfterLoad and the access settings have run.
    ''' </summary>
    Public Event LoadComplete()

    Public Property Cancelled As Boolean
    ''' <summary>
    ''' When False, the close button still cancels and notifies the host, but leaves the window open
    ''' and does not save its state.
    ''' </summary>
    Public Property FormClosed As Boolean = True

    ''' <summary>
    ''' WithEvents, so the Closing and LocationChanged handlers attach as soon as DoLoaded assigns
    ''' the host window.
    ''' </summary>
    Private WithEvents m_oME As System.Windows.Window
    ''' <summary>
    ''' DoLoaded assigns this from m_oME, so it is the same window object, reached through IDialog
    ''' for host callbacks such as AfterLoad, KillMyTimers and HandleCancel.
    ''' </summary>
    Private m_oMEObj As IDialog

    ''' <summary>
    ''' Tracked apart from the window's real WindowState, because maximising only resizes the window
    ''' and leaves WindowState at Normal; only MinButton sets the real state too.
    ''' </summary>
    Public mMyWindowState As WindowState

    ''' <summary>
    ''' Bounds that ToggleMax returns to when leaving the emulated maximised state; a height or
    ''' width of -1 marks a size that was left to the content.
    ''' </summary>
    Private mnNormalTop As Integer
    Private mnNormalLeft As Integer
    Private mnNormalHeight As Integer
    Private mnNormalWidth As Integer
    ''' <summary>
    ''' True only while code moves or resizes the window, so m_oME_LocationChanged ignores those
    ''' moves.
    ''' </summary>
    Private mbProgrammaticalSizeChange As Boolean
    ''' <summary>
    ''' The resize mode chosen at load; LocationChanged reapplies it once the user drags the window
    ''' out of the maximised bounds.
    ''' </summary>
    Private moDefaultResizeMode As ResizeMode

    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' Holds the Ticks of the last left-button press on the header, not a release; it is compared
    ''' with the next press to detect a double click.
    ''' </summary>
    Private mnLastHeaderLeftButtonUp As Long

    Private mbCanMinimize As Boolean = True
    ''' <summary>
    ''' The flag is stored before the button is touched, and any failure while updating the button
    ''' is swallowed, so the stored value always holds.
    ''' </summary>
    Public Property CanMinimize As Boolean
        Get
            Return mbCanMinimize
        End Get
        Set(ByVal Value As Boolean)
            mbCanMinimize = Value
            Try
                If mbCanMinimize Then
                    Me.MinButton.Visibility = Windows.Visibility.Visible
                Else
                    Me.MinButton.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Private mbCanMaximize As Boolean = True

    ''' <summary>
    ''' Needs to be set before DoLoaded runs, because DoLoaded reads it to choose the border and
    ''' resize mode. When True, only one of Max and Restore shows, depending on the tracked state;
    ''' when False, both are collapsed.
    ''' </summary>
    Public Property CanMaximize As Boolean
        Get
            Return mbCanMaximize
        End Get
        Set(ByVal Value As Boolean)
            mbCanMaximize = Value
            Try
                If mbCanMaximize Then
                    If mMyWindowState = WindowState.Maximized Then
                        Me.RestoreButton.Visibility = Windows.Visibility.Visible
                        Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                    Else
                        Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                        Me.MaxButton.Visibility = Windows.Visibility.Visible
                    End If
                Else
                    Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                    Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Sub HandleCancel()
    End Sub
    Public Sub HandleAccepted()
    End Sub

    Private mbLoaded As Boolean = False

    ''' <summary>
    ''' The subheader is cleared before the host's AfterLoad, so text the host sets there is kept.
    ''' Access control is applied after the host has built its controls, and LoadComplete fires
    ''' last.
    ''' </summary>
    Private Sub AfterLoad()
        FormSubHeaderCaption.Text = ""
        m_oMEObj.AfterLoad()
        CurrentUser.SetControlAccess(m_oMEObj)
        RaiseEvent LoadComplete()
    End Sub

    Public Sub New()

        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean)
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_oME.Closing
        KillMyTimers(True)
    End Sub
    ''' <summary>
    ''' Passes no window, so DoLoaded finds the host itself; when the host has already called
    ''' DoLoaded and passed itself, the mbLoaded guard turns this call into a no-op.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        DoLoaded()
    End Sub
    ''' <summary>
    ''' Runs its body once: mbLoaded is set before the host lookup, so a failed lookup is not
    ''' retried on later calls. The registry key is fetched before that guard.
    ''' </summary>
    Public Sub DoLoaded(Optional ByVal oME As Window = Nothing)
        Dim oReg As RegistryKey = RegCode.GetAppRegistryKey()

        If Not mbLoaded Then
            mbLoaded = True

            If m_oME Is Nothing Then
                If Not oME Is Nothing Then
                    m_oME = oME
                Else
                    m_oME = Nothing
                    Try
                        m_oME = Window.GetWindow(Me)
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If

                If Not m_oME Is Nothing Then
                    ' A dialog that cannot maximise gets a fixed border and cannot be resized;
                    ' every other dialog gets a resize grip. Either mode becomes the default that
                    ' LocationChanged restores.
                    If Not mbCanMaximize Then
                        m_oME.BorderThickness = New Thickness(DialogBorderWidth)
                        m_oME.BorderBrush = New System.Windows.Media.BrushConverter().ConvertFromString(DialogBorderColour)
                        m_oME.ResizeMode = ResizeMode.NoResize
                    Else
                        m_oME.ResizeMode = ResizeMode.CanResizeWithGrip
                    End If

                    m_oMEObj = m_oME

                    If Not m_oME Is Nothing Then
                        moDefaultResizeMode = m_oME.ResizeMode
                    Else
                        moDefaultResizeMode = ResizeMode.NoResize
                    End If
                    FormHeaderCaption.Text = m_oME.Title
                    ' The saved flag is only honoured while maximising is allowed; a missing value
                    ' reads as "no".
                    If (oReg.GetValue(m_oME.Name & "Maximized", "no") = "yes") AndAlso mbCanMaximize Then
                        Try
                            ' Left is NaN when the window declares no position, so "0" is used as
                            ' the fallback. A saved value that CInt cannot convert is swallowed,
                            ' leaving mnNormalLeft unchanged.
                            If Not Double.IsNaN(m_oME.Left) Then
                                mnNormalLeft = CInt(oReg.GetValue(m_oME.Name & "Left", m_oME.Left.ToString))
                            Else
                                mnNormalLeft = CInt(oReg.GetValue(m_oME.Name & "Left", "0"))
                            End If
                        Catch
                        End Try
                        Try
                            If Not Double.IsNaN(m_oME.Top) Then
                                mnNormalTop = CInt(oReg.GetValue(m_oME.Name & "Top", m_oME.Top.ToString))
                            Else
                                mnNormalTop = CInt(oReg.GetValue(m_oME.Name & "Top", "0"))
                            End If
                        Catch
                        End Try
                        ' When the window opens maximised, the size used by Restore is the
                        ' window's own declared size, not the saved size, or its actual size where
                        ' none is declared (NaN) because it sizes to its content.
                        mnNormalHeight = If(Double.IsNaN(m_oME.Height), CInt(m_oME.ActualHeight), CInt(m_oME.Height))
                        mnNormalWidth = If(Double.IsNaN(m_oME.Width), CInt(m_oME.ActualWidth), CInt(m_oME.Width))
                        m_oME.ResizeMode = ResizeMode.NoResize
                        ' Picks the screen whose working area holds the saved top-left corner,
                        ' allowing 5 pixels of slack on each side. For example, with a working
                        ' area of Left 1920 and Width 1920, a Left from 1915 up to 3834 matches.
                        For Each scrn As Screen In Screen.AllScreens
                            If mnNormalLeft >= scrn.WorkingArea.Left - 5 And mnNormalLeft < scrn.WorkingArea.Left + scrn.WorkingArea.Width - 5 And mnNormalTop >= scrn.WorkingArea.Top - 5 And mnNormalTop < scrn.WorkingArea.Top + scrn.WorkingArea.Height - 5 Then
                                ' Filling the working area instead of setting WindowState keeps
                                ' the taskbar visible. MaxHeight is capped so the window cannot
                                ' grow past that screen.
                                mbProgrammaticalSizeChange = True
                                m_oME.Left = scrn.WorkingArea.Left
                                m_oME.Width = scrn.WorkingArea.Right - scrn.WorkingArea.Left
                                m_oME.Top = scrn.WorkingArea.Top
                                m_oME.Height = scrn.WorkingArea.Bottom - scrn.WorkingArea.Top
                                m_oME.MaxHeight = scrn.WorkingArea.Bottom - scrn.WorkingArea.Top
                                mMyWindowState = WindowState.Maximized
                                If mbCanMaximize Then
                                    Me.RestoreButton.Visibility = Windows.Visibility.Visible
                                Else
                                    Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                                End If
                                Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                                mbProgrammaticalSizeChange = False
                                ' Jumps past the primary-screen fallback once a matching screen
                                ' has been maximised.
                                GoTo HandleMaximized
                            End If
                        Next
                        ' No screen holds the saved corner, for example after a monitor is
                        ' removed, so the window is maximised on the primary screen instead.
                        mbProgrammaticalSizeChange = True
                        m_oME.Left = My.Computer.Screen.WorkingArea.Left
                        m_oME.Width = My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left
                        m_oME.Top = My.Computer.Screen.WorkingArea.Top
                        m_oME.Height = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                        m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                        mMyWindowState = WindowState.Maximized
                        If mbCanMaximize Then
                            Me.RestoreButton.Visibility = Windows.Visibility.Visible
                        Else
                            Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                        End If
                        Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                        mbProgrammaticalSizeChange = False
HandleMaximized:
                    Else
                        ' Not maximised: a dialog that can maximise restores all four saved
                        ' bounds, and falls back to its current values when nothing is saved.
                        If mbCanMaximize Then
                            Try
                                If Not Double.IsNaN(m_oME.Left) Then
                                    mnNormalLeft = CInt(oReg.GetValue(m_oME.Name & "Left", m_oME.Left.ToString))
                                Else
                                    mnNormalLeft = CInt(oReg.GetValue(m_oME.Name & "Left", "0"))
                                End If
                            Catch
                            End Try
                            Try
                                If Not Double.IsNaN(m_oME.Top) Then
                                    mnNormalTop = CInt(oReg.GetValue(m_oME.Name & "Top", m_oME.Top.ToString))
                                Else
                                    mnNormalTop = CInt(oReg.GetValue(m_oME.Name & "Top", "0"))
                                End If
                            Catch
                            End Try
                            Try
                                mnNormalHeight = CInt(oReg.GetValue(m_oME.Name & "Height", m_oME.Height.ToString))
                            Catch
                            End Try
                            Try
                                mnNormalWidth = CInt(oReg.GetValue(m_oME.Name & "Width", m_oME.Width.ToString))
                            Catch
                            End Try
                        Else
                            ' A dialog that cannot maximise ignores saved bounds and keeps its
                            ' declared ones. An undeclared (NaN) size becomes -1, so the size is
                            ' left to the content.
                            If Not Double.IsNaN(m_oME.Left) Then
                                mnNormalLeft = CInt(m_oME.Left)
                            End If
                            If Not Double.IsNaN(m_oME.Top) Then
                                mnNormalTop = CInt(m_oME.Top)
                            End If
                            If Not Double.IsNaN(m_oME.Height) Then
                                mnNormalHeight = CInt(m_oME.Height)
                            Else
                                mnNormalHeight = -1
                            End If
                            If Not Double.IsNaN(m_oME.Width) Then
                                mnNormalWidth = CInt(m_oME.Width)
                            Else
                                mnNormalWidth = -1
                            End If
                        End If
                        For Each scrn As Screen In Screen.AllScreens
                            If mnNormalLeft >= scrn.WorkingArea.Left - 5 And mnNormalLeft < scrn.WorkingArea.Left + scrn.WorkingArea.Width - 5 And mnNormalTop >= scrn.WorkingArea.Top - 5 And mnNormalTop < scrn.WorkingArea.Top + scrn.WorkingArea.Height - 5 Then
                                mbProgrammaticalSizeChange = True
                                m_oME.Left = mnNormalLeft
                                m_oME.Top = mnNormalTop
                                ' -1 skips the assignment, so a window that sizes to its content
                                ' keeps doing so.
                                If mnNormalHeight >= 0 Then
                                    m_oME.Height = mnNormalHeight
                                End If
                                If mnNormalWidth >= 0 Then
                                    m_oME.Width = mnNormalWidth
                                End If
                                m_oME.MaxHeight = scrn.WorkingArea.Bottom - scrn.WorkingArea.Top
                                Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                                If mbCanMaximize Then
                                    Me.MaxButton.Visibility = Windows.Visibility.Visible
                                Else
                                    Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                                End If
                                mbProgrammaticalSizeChange = False
                                GoTo HandleMinTop
                            End If
                        Next
                        ' Repeats the same corner test against the primary screen's working area
                        ' when no screen in AllScreens matched.
                        With My.Computer.Screen
                            If mnNormalLeft >= .WorkingArea.Left - 5 And mnNormalLeft < .WorkingArea.Left + .WorkingArea.Width - 5 And mnNormalTop >= .WorkingArea.Top - 5 And mnNormalTop < .WorkingArea.Top + .WorkingArea.Height - 5 Then
                                mbProgrammaticalSizeChange = True
                                m_oME.Left = mnNormalLeft
                                m_oME.Top = mnNormalTop
                                m_oME.Height = mnNormalHeight
                                m_oME.Width = mnNormalWidth
                                m_oME.MaxHeight = .WorkingArea.Bottom - .WorkingArea.Top
                                Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                                If mbCanMaximize Then
                                    Me.MaxButton.Visibility = Windows.Visibility.Visible
                                Else
                                    Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                                End If
                                mbProgrammaticalSizeChange = False
                                GoTo HandleMinTop
                            End If
                        End With
                        ' The saved corner is off every screen, so the position is left alone and
                        ' only the height is capped to the primary screen.
                        m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
HandleMinTop:
                    End If

                    AfterLoad()

                    ' When ClosingDown is True, the window closes straight after loading, and any
                    ' failure is logged rather than raised.
                    If ClosingDown Then
                        Try
                            KillMyTimers(True)
                            Window.GetWindow(Me).Close()
                        Catch ex As Exception
                            Application.LogHandledError(ex)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the flag and the bounds as strings, using the names DoLoaded reads. Actual sizes are
    ''' saved, so a window that sized to its content reopens at the size it showed.
    ''' </summary>
    Public Sub SaveWindowState()
        Dim oReg As RegistryKey = RegCode.GetAppRegistryKey()

        If mMyWindowState = WindowState.Maximized Then
            oReg.SetValue(m_oME.Name & "Maximized", "yes", RegistryValueKind.String)
        Else
            oReg.SetValue(m_oME.Name & "Maximized", "no", RegistryValueKind.String)
        End If

        oReg.SetValue(m_oME.Name & "Left", m_oME.Left.ToString, RegistryValueKind.String)
        oReg.SetValue(m_oME.Name & "Top", m_oME.Top.ToString, RegistryValueKind.String)
        oReg.SetValue(m_oME.Name & "Height", m_oME.ActualHeight.ToString, RegistryValueKind.String)
        oReg.SetValue(m_oME.Name & "Width", m_oME.ActualWidth.ToString, RegistryValueKind.String)
        Try
            ' Forwarded only when the IDialog object differs from the window; after DoLoaded they
            ' are the same object, so the call is skipped, and any failure from the host is
            ' swallowed.
            If Not m_oME Is m_oMEObj Then m_oMEObj.SaveWindowState()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles only moves made by the user. It finds the screen holding the new top-left corner and
    ''' caps MaxHeight to that screen. Bounds that exactly equal the working area count as
    ''' maximised; any other position puts the window back to Normal with its default resize mode.
    ''' </summary>
    Private Sub m_oME_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oME.LocationChanged
        If Not mbProgrammaticalSizeChange Then
            mMyWindowState = m_oME.WindowState
            For Each scrn As Screen In Screen.AllScreens
                If m_oME.Left >= scrn.WorkingArea.Left - 5 And m_oME.Left < scrn.WorkingArea.Left + scrn.WorkingArea.Width - 5 And m_oME.Top >= scrn.WorkingArea.Top - 5 And m_oME.Top < scrn.WorkingArea.Top + scrn.WorkingArea.Height - 5 Then
                    m_oME.MaxHeight = scrn.WorkingArea.Bottom - scrn.WorkingArea.Top
                    ' For example, dragging a window that fills a 0,0 to 1920 by 1040 working area
                    ' changes its Left, so this test fails and the window is treated as Normal
                    ' again.
                    If ((m_oME.Left = scrn.WorkingArea.Left) And (m_oME.Top = scrn.WorkingArea.Top) And (m_oME.Height = scrn.WorkingArea.Height) And (m_oME.Width = scrn.WorkingArea.Width)) OrElse mbProgrammaticalSizeChange Then
                        mMyWindowState = WindowState.Maximized
                        Exit Sub
                    End If
                    m_oME.ResizeMode = moDefaultResizeMode
                    m_oME.WindowStyle = WindowStyle.None
                    mMyWindowState = WindowState.Normal
                    ' The Max and Restore buttons are only swapped for windows that can be
                    ' resized; fixed dialogs keep both buttons as they are.
                    If moDefaultResizeMode = ResizeMode.CanResize Or moDefaultResizeMode = ResizeMode.CanResizeWithGrip Then
                        If mbCanMaximize Then
                            Me.MaxButton.Visibility = Windows.Visibility.Visible
                        Else
                            Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                        End If
                        Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                    End If
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shared by the header grid, both captions and the logo, so a press anywhere on the header can
    ''' drag the window or start a double click.
    ''' </summary>
    Private Sub gHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gHeader.MouseDown, FormHeaderCaption.MouseDown, FormSubHeaderCaption.MouseDown, imgLogo.MouseDown
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        gbHeaderDoubleClicked = False
        Dim bDoubleClick As Boolean
        ' Two left presses less than 200 ms apart count as a double click. The first press
        ' compares against 0, so it is always a single press, and a clock that runs backwards
        ' resets the timer and ignores that press.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim nNow As Long = Now.Ticks
            If nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = nNow
                Exit Sub
            End If
            If CLng((nNow - mnLastHeaderLeftButtonUp) / TimeSpan.TicksPerMillisecond) < 200 Then
                bDoubleClick = True
            End If
            mnLastHeaderLeftButtonUp = nNow
            If (Not bDoubleClick) Then
                ' DragMove is only started on a single press; it runs until the button is
                ' released, which would swallow the second press of a double click.
                m_oME.DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    Private Sub gHeader_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gHeader.MouseUp
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ' The toggle happens on release, after MouseDown has flagged a double click; windows that
        ' cannot maximise ignore it.
        If gbHeaderDoubleClicked Then
            If mbCanMaximize Then
                ToggleMax()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps run in order: stop the host timers, mark it cancelled, let it react, and only then
    ''' close. Each host call is wrapped so a failure cannot keep the window from closing.
    ''' </summary>
    Private Sub XButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles XButton.Click
        Try
            m_oMEObj.KillMyTimers(True)    ' Kill any code timers
        Catch
        End Try

        Try
            m_oMEObj.Cancelled = True
        Catch ex As Exception
        End Try

        Try
            m_oMEObj.HandleCancel()
        Catch ex As Exception
        End Try

        If FormClosed Then
            ' Database windows release their connection before the window is closed.
            If TypeOf m_oME Is DatabaseWindow Then
                CloseDBConnection()
            End If

            SaveWindowState()

            m_oME.Close()
        End If
    End Sub

    Private Sub MaxButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MaxButton.Click
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
    End Sub

    Private Sub RestoreButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RestoreButton.Click
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
    End Sub

    ''' <summary>
    ''' Switches between the emulated maximised state and the saved normal bounds, then saves the
    ''' result, so the next DoLoaded reopens the window the same way.
    ''' </summary>
    Public Sub ToggleMax()
        Dim scrn As Screen

        If mMyWindowState = WindowState.Maximized Then
            ' The restore path reapplies the grip mode and the bounds captured on the last
            ' maximise, whatever the dialog's default resize mode was.
            m_oME.ResizeMode = ResizeMode.CanResizeWithGrip
            m_oME.WindowStyle = WindowStyle.None
            mMyWindowState = WindowState.Normal
            mbProgrammaticalSizeChange = True
            m_oME.Left = mnNormalLeft
            m_oME.Top = mnNormalTop
            m_oME.Width = mnNormalWidth
            m_oME.Height = mnNormalHeight
            Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
            If mbCanMaximize Then
                Me.MaxButton.Visibility = Windows.Visibility.Visible
            Else
                Me.MaxButton.Visibility = Windows.Visibility.Collapsed
            End If
            mbProgrammaticalSizeChange = False
        Else
            ' Actual sizes are captured, so restoring works for a window whose declared Height or
            ' Width is NaN.
            mnNormalLeft = CInt(m_oME.Left)
            mnNormalTop = CInt(m_oME.Top)
            mnNormalHeight = CInt(m_oME.ActualHeight)
            mnNormalWidth = CInt(m_oME.ActualWidth)
            m_oME.ResizeMode = ResizeMode.NoResize
            For Each scrn In Screen.AllScreens
                ' Uses <= at the far edges, so the range here is one pixel wider than in DoLoaded
                ' and LocationChanged. For example, a Left of -3 still matches a screen whose
                ' working area starts at 0.
                If m_oME.Left >= scrn.WorkingArea.Left - 5 And m_oME.Left <= scrn.WorkingArea.Left + scrn.WorkingArea.Width - 5 And m_oME.Top >= scrn.WorkingArea.Top - 5 And m_oME.Top <= scrn.WorkingArea.Top + scrn.WorkingArea.Height - 5 Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = scrn.WorkingArea.Left
                    m_oME.Width = scrn.WorkingArea.Right - scrn.WorkingArea.Left
                    m_oME.Top = scrn.WorkingArea.Top
                    m_oME.Height = scrn.WorkingArea.Bottom - scrn.WorkingArea.Top
                    mMyWindowState = WindowState.Maximized
                    If mbCanMaximize Then
                        Me.RestoreButton.Visibility = Windows.Visibility.Visible
                    Else
                        Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
                    End If
                    Me.MaxButton.Visibility = Windows.Visibility.Collapsed
                    mbProgrammaticalSizeChange = False
                    ' This branch saves the state itself and exits, because it skips the
                    ' SaveWindowState call at the end.
                    SaveWindowState()
                    Exit Sub
                End If
            Next
            ' Falls back to the primary screen when the window's corner lies on no screen.
            mbProgrammaticalSizeChange = True

            m_oME.Left = My.Computer.Screen.WorkingArea.Left
            m_oME.Width = My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left
            m_oME.Top = My.Computer.Screen.WorkingArea.Top
            m_oME.Height = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
            mMyWindowState = WindowState.Maximized
            If mbCanMaximize Then
                Me.RestoreButton.Visibility = Windows.Visibility.Visible
            Else
                Me.RestoreButton.Visibility = Windows.Visibility.Collapsed
            End If
            Me.MaxButton.Visibility = Windows.Visibility.Collapsed
            mbProgrammaticalSizeChange = False
        End If
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' Minimising, unlike maximising, uses the real WindowState. A collapsed button does nothing
    ''' here, so CanMinimize = False also blocks the action.
    ''' </summary>
    Private Sub MinButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        If Me.MinButton.Visibility = Windows.Visibility.Visible Then
            Try
                m_oMEObj.KillMyTimers(False)
            Catch
            End Try
            m_oME.WindowStyle = WindowStyle.None
            mMyWindowState = WindowState.Minimized
            m_oME.WindowState = WindowState.Minimized
        End If
    End Sub

End Class
