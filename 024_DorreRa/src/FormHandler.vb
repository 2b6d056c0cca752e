' Gives a borderless WPF window its own title-bar behaviour: dragging and double-click maximizing
' from header elements, minimize, maximize/restore and close buttons, and saving of its bounds in
' the application's registry key under value names prefixed with the window's Name. Maximizing
' does not use WPF's WindowState. The constructor and ToggleMax instead size the window to a
' monitor's working area, scaled by that monitor's DPI, and record the result in mMyWindowState.
' The constructor restores the saved state and ToggleMax saves it through SaveWindowState. The
' LocationChanged handler marks the window normal again when the user moves it off a filled
' working area, while mbProgrammaticalSizeChange brackets the class's own bounds changes so that
' handler leaves the recorded state alone.
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

''' <summary>
''' Adds Min. Max. Restore and Close buttons and header dragging,
'''      restores size and location at startup,
'''      and saves them when the window state is toggled
''' </summary>
Public Class FormHandler

    ''' <summary>
    ''' Typed reference used for events and bounds; m_oMEObj holds the same instance untyped, so
    ''' members that only some windows define (KillMyTimers, Cancelled, HandleCancel) can be called
    ''' late-bound, each call wrapped in an empty Try so windows lacking them carry on.
    ''' </summary>
    Private WithEvents m_oME As System.Windows.Window
    Private m_oMEObj As Object

    Private WithEvents FormHeaderCaption As System.Windows.Controls.Label
    ''' <summary>
    ''' Image inside SizeButton whose Source switches between the skin's maximize and restore
    ''' pictures to match mMyWindowState.
    ''' </summary>
    Private SizeButtonImg As System.Windows.Controls.Image

    ''' <summary>
    ''' Set by a header mouse-down that falls within the double-click interval; FormHeader_MouseUp
    ''' reads it to toggle, and every header mouse-down clears it first.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' Despite its name, holds the DateTime ticks of the most recent left-button press on any
    ''' header element, shared by all four header mouse-down handlers.
    ''' </summary>
    Private mnLastHeaderLeftButtonUp As Long

    ''' <summary>
    ''' Created in the constructor rather than passed in, so it stays Nothing when the caption is
    ''' not nested in a StackPanel that has a parent.
    ''' </summary>
    Private WithEvents FormHeaderGrid As System.Windows.Controls.Label
    Private WithEvents FormHeader As System.Windows.Controls.Image

    Private WithEvents FormSubHeaderCaption As System.Windows.Controls.Label
    Private WithEvents FormTopLeft As System.Windows.Controls.Image
    Private WithEvents xButton As System.Windows.Controls.Button
    Private WithEvents SizeButton As System.Windows.Controls.Button
    Private WithEvents MinButton As System.Windows.Controls.Button
    ''' <summary>
    ''' The class's own record of Normal, Maximized or Minimized; only Minimized is also pushed to
    ''' the WPF WindowState.
    ''' </summary>
    Public mMyWindowState As System.Windows.WindowState

    ''' <summary>
    ''' Bounds to return to when restoring from maximized, in the same units as
    ''' Window.Left/Top/Width/Height; filled at startup and again from the live window just before
    ''' each maximize.
    ''' </summary>
    Private mnNormalTop As Integer
    Private mnNormalLeft As Integer
    Private mnNormalHeight As Integer
    Private mnNormalWidth As Integer

    ''' <summary>
    ''' True while this class assigns bounds itself, so m_oME_LocationChanged does not treat those
    ''' moves as user moves.
    ''' </summary>
    Private mbProgrammaticalSizeChange As Boolean
    ''' <summary>
    ''' The window's resize mode at construction; maximizing sets NoResize and restoring puts this
    ''' value back.
    ''' </summary>
    Private moDefaultResizeMode As ResizeMode

    ''' <summary>
    ''' Opens a device context for a named display so Graphics.FromHdc can read that monitor's DPI;
    ''' each handle is released with DeleteDC straight after.
    ''' </summary>
    Private Declare Ansi Function CreateDCA Lib "gdi32.dll" (ByRef lpszDriver As String, ByRef lpszDevice As String, ByRef lpszOutput As String, ByVal lpInitData As IntPtr) As IntPtr
    Private Declare Ansi Function DeleteDC Lib "gdi32" (ByVal hDC As IntPtr) As Integer

    ''' <summary>
    ''' Wires the passed controls to the WithEvents fields, then positions the window from the
    ''' registry; each path that finds a place for the window leaves through Exit Sub at once.
    ''' </summary>
    Sub New(ByVal oME As Object,
            ByVal oFormHeaderCaption As System.Windows.Controls.Label,
            ByVal oSizeButtonImg As System.Windows.Controls.Image,
            ByVal oFormHeader As System.Windows.Controls.Image,
            ByVal oFormSubHeaderCaption As System.Windows.Controls.Label,
            ByVal oFormTopLeft As System.Windows.Controls.Image,
            ByVal oxButton As System.Windows.Controls.Button,
            ByVal oSizeButton As System.Windows.Controls.Button,
            ByVal oMinButton As System.Windows.Controls.Button)

        ' Registry values come back as strings with a default and are converted implicitly to
        ' Integer when assigned to the mn fields.
        Dim oAppReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey

        m_oME = oME
        m_oMEObj = oME

        Me.FormHeaderCaption = oFormHeaderCaption
        Me.SizeButtonImg = oSizeButtonImg
        FormHeader = oFormHeader
        FormSubHeaderCaption = oFormSubHeaderCaption
        FormTopLeft = oFormTopLeft
        xButton = oxButton
        SizeButton = oSizeButton
        MinButton = oMinButton

        If TypeOf oME Is System.Windows.Window Then
            moDefaultResizeMode = CType(oME, System.Windows.Window).ResizeMode
        Else
            moDefaultResizeMode = ResizeMode.NoResize
        End If

        ' Adds a new Label, stretched horizontally, to the Grid that holds the caption's
        ' StackPanel, so clicks on the rest of that header row reach the FormHeaderGrid drag and
        ' double-click handlers.
        If Not FormHeaderCaption.Parent Is Nothing Then
            If TypeOf FormHeaderCaption.Parent Is System.Windows.Controls.StackPanel Then
                If Not CType(FormHeaderCaption.Parent, System.Windows.Controls.StackPanel).Parent Is Nothing Then
                    FormHeaderGrid = New System.Windows.Controls.Label
                    TryCast(CType(FormHeaderCaption.Parent, System.Windows.Controls.StackPanel).Parent, System.Windows.Controls.Grid).Children.Add(FormHeaderGrid)
                    FormHeaderGrid.HorizontalAlignment = HorizontalAlignment.Stretch
                End If
            End If
        End If

        FormHeaderCaption.Content = oME.Title

        Dim oScreen As Forms.Screen

        ' Saved state was maximized: only Left and Top are read from the registry, to pick the
        ' monitor, and the normal size kept for a later restore is the window's current size.
        If oAppReg.GetValue(m_oME.Name & "Maximized", "no") = "yes" Then
            'Presets

            Try 'A problem during debugging program sometimes leaves bogus values for left and top
                ' While Left is NaN (no explicit position) the default is "0", so the lookup lands
                ' on the monitor at the origin; a value that will not convert leaves mnNormalLeft
                ' unchanged because the Catch is empty.
                If Not Double.IsNaN(m_oME.Left) Then
                    mnNormalLeft = oAppReg.GetValue(m_oME.Name & "Left", m_oME.Left.ToString)
                Else
                    mnNormalLeft = oAppReg.GetValue(m_oME.Name & "Left", "0")
                End If

            Catch 'Probably a string

            End Try
            Try 'A problem during debugging program sometimes leaves bogus values for left and top
                If Not Double.IsNaN(m_oME.Top) Then
                    mnNormalTop = oAppReg.GetValue(m_oME.Name & "Top", m_oME.Top.ToString)
                Else
                    mnNormalTop = oAppReg.GetValue(m_oME.Name & "Top", "0")
                End If

            Catch 'Probably a string

            End Try

            mnNormalHeight = m_oME.Height
            mnNormalWidth = m_oME.Width

            ' The filled window gets a fixed size so its edges cannot be dragged while it counts
            ' as maximized.
            m_oME.ResizeMode = ResizeMode.NoResize

            Dim nScreenHandle As IntPtr = IntPtr.Zero
            Dim oScreenXDpi As Double = 1
            Dim oScreenYDpi As Double = 1
            ' The scale factors are reset to 1 for each monitor, so a failed DC or Graphics call
            ' on one monitor does not reuse another monitor's DPI.
            For Each oScreen In Forms.Screen.AllScreens
                nScreenHandle = IntPtr.Zero
                oScreenXDpi = 1
                oScreenYDpi = 1
                Try
                    ' If no DC is obtained, the factors stay at 1 and the working-area pixel
                    ' values are used unscaled.
                    nScreenHandle = CreateDCA("DISPLAY", oScreen.DeviceName, vbNullString, IntPtr.Zero)
                Catch
                End Try

                If nScreenHandle <> IntPtr.Zero Then
                    Try
                        Dim gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(nScreenHandle)
                        ' Converts pixels to WPF device-independent units: at 144 DPI the factor
                        ' is 1.5, so a 2560-pixel-wide working area gives a Width of 2560 / 1.5 ≈
                        ' 1706.7.
                        oScreenXDpi = gfx.DpiX / 96
                        oScreenYDpi = gfx.DpiY / 96
                        gfx.Dispose()
                    Catch ex As Exception

                    End Try

                    DeleteDC(nScreenHandle)

                End If

                ' A monitor matches when the saved top-left lies in its working area shifted 5
                ' pixels up and left: for a working area with Left 1920 and Width 1920, Left
                ' values from 1915 to 3834 match, so a window saved at 1918 goes to this monitor.
                If (mnNormalLeft >= oScreen.WorkingArea.Left - 5) And
                    (mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And
                    (mnNormalTop >= oScreen.WorkingArea.Top - 5) And
                    (mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                    ' The flag stays set through all four assignments and the state update, so the
                    ' LocationChanged events they raise keep the Maximized state.
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = oScreen.WorkingArea.Left / oScreenXDpi
                    m_oME.Width = (oScreen.WorkingArea.Right - oScreen.WorkingArea.Left) / oScreenXDpi
                    m_oME.Top = oScreen.WorkingArea.Top / oScreenYDpi
                    m_oME.Height = (oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top) / oScreenYDpi
                    mMyWindowState = WindowState.Maximized
                    SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
                    mbProgrammaticalSizeChange = False

                    Exit Sub
                End If

            Next
            ' No monitor contains the saved point, so the window fills the primary screen's
            ' working area (My.Computer.Screen), scaled by that screen's DPI.
            mbProgrammaticalSizeChange = True
            nScreenHandle = IntPtr.Zero
            oScreenXDpi = 1
            oScreenYDpi = 1
            Try
                nScreenHandle = CreateDCA("DISPLAY", My.Computer.Screen.DeviceName, vbNullString, IntPtr.Zero)
            Catch
            End Try

            If nScreenHandle <> IntPtr.Zero Then
                Try
                    Dim gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(nScreenHandle)
                    oScreenXDpi = gfx.DpiX / 96
                    oScreenYDpi = gfx.DpiY / 96
                    gfx.Dispose()
                Catch ex As Exception

                End Try

                DeleteDC(nScreenHandle)

            End If

            m_oME.Left = My.Computer.Screen.WorkingArea.Left / oScreenXDpi
            m_oME.Width = (My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left) / oScreenXDpi
            m_oME.Top = My.Computer.Screen.WorkingArea.Top / oScreenYDpi
            m_oME.Height = (My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top) / oScreenYDpi
            mMyWindowState = WindowState.Maximized
            SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
            mbProgrammaticalSizeChange = False
            Exit Sub

        Else
            ' Normal branch: saved Left, Top, Height and Width are all applied when the saved
            ' top-left falls on some monitor; Height and Width default to the window's current
            ' size.
            Try 'A problem during debugging program sometimes leaves bogus values for left and top
                If Not Double.IsNaN(m_oME.Left) Then
                    mnNormalLeft = oAppReg.GetValue(m_oME.Name & "Left", m_oME.Left.ToString)
                Else
                    mnNormalLeft = oAppReg.GetValue(m_oME.Name & "Left", "0")
                End If

            Catch 'Probably a string

            End Try
            Try 'A problem during debugging program sometimes leaves bogus values for left and top
                If Not Double.IsNaN(m_oME.Top) Then
                    mnNormalTop = oAppReg.GetValue(m_oME.Name & "Top", m_oME.Top.ToString)
                Else
                    mnNormalTop = oAppReg.GetValue(m_oME.Name & "Top", "0")
                End If

            Catch 'Probably a string

            End Try

            mnNormalHeight = oAppReg.GetValue(m_oME.Name & "Height", m_oME.Height.ToString)
            mnNormalWidth = oAppReg.GetValue(m_oME.Name & "Width", m_oME.Width.ToString)

            Dim nScreenHandle As IntPtr
            For Each oScreen In System.Windows.Forms.Screen.AllScreens
                nScreenHandle = IntPtr.Zero
                nScreenHandle = CreateDCA("DISPLAY", oScreen.DeviceName, vbNullString, IntPtr.Zero)
                If nScreenHandle <> IntPtr.Zero Then DeleteDC(nScreenHandle)
                If (mnNormalLeft >= oScreen.WorkingArea.Left - 5) And
                    (mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And
                    (mnNormalTop >= oScreen.WorkingArea.Top - 5) And
                    (mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = CDbl(mnNormalLeft)
                    m_oME.Top = CDbl(mnNormalTop)
                    m_oME.Height = CDbl(mnNormalHeight)
                    m_oME.Width = CDbl(mnNormalWidth)
                    ' Caps the height at the matched monitor's working-area height so the window
                    ' cannot grow past that area.
                    m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                    mbProgrammaticalSizeChange = False
                    Exit Sub
                End If
            Next

            ' Same test against the primary screen.
            oScreen = My.Computer.Screen
            If (mnNormalLeft >= oScreen.WorkingArea.Left - 5) And
                (mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And
                (mnNormalTop >= oScreen.WorkingArea.Top - 5) And
               (mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                mbProgrammaticalSizeChange = True
                m_oME.Left = CDbl(mnNormalLeft)
                m_oME.Top = CDbl(mnNormalTop)
                m_oME.Height = CDbl(mnNormalHeight)
                m_oME.Width = CDbl(mnNormalWidth)
                m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                mbProgrammaticalSizeChange = False
                Exit Sub
            End If

            ' No saved position fits any monitor, so the window's own current position is tried
            ' next.
            m_oME.MaxHeight = CDbl(My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top)
            Dim bErr As Boolean = False
            ' CInt of a rounded NaN raises an overflow, so a window without an explicit Left or
            ' Top sets bErr and goes straight to the primary-screen fill below.
            Try
                mnNormalLeft = CInt(Math.Round(m_oME.Left))
                mnNormalTop = CInt(Math.Round(m_oME.Top))
                mnNormalHeight = CInt(Math.Round(m_oME.Height))
                mnNormalWidth = CInt(Math.Round(m_oME.Width))
            Catch
                bErr = True
            End Try

            ' Same monitor search as above, now with the window's current rounded position.
            If Not bErr Then
                For Each oScreen In System.Windows.Forms.Screen.AllScreens
                    If (mnNormalLeft >= oScreen.WorkingArea.Left - 5) And
                        (mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And
                        (mnNormalTop >= oScreen.WorkingArea.Top - 5) And
                        (mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                        mbProgrammaticalSizeChange = True
                        m_oME.Left = CDbl(mnNormalLeft)
                        m_oME.Top = CDbl(mnNormalTop)
                        m_oME.Height = CDbl(mnNormalHeight)
                        m_oME.Width = CDbl(mnNormalWidth)
                        m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                        mbProgrammaticalSizeChange = False
                        Exit Sub
                    End If
                Next

                oScreen = My.Computer.Screen
                If (mnNormalLeft >= oScreen.WorkingArea.Left - 5) And
                    (mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And
                    (mnNormalTop >= oScreen.WorkingArea.Top - 5) And
                    (mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = CDbl(mnNormalLeft)
                    m_oME.Top = CDbl(mnNormalTop)
                    m_oME.Height = CDbl(mnNormalHeight)
                    m_oME.Width = CDbl(mnNormalWidth)
                    m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                    mbProgrammaticalSizeChange = False
                    Exit Sub
                End If
            End If

            ' Last resort: fill the working area of the monitor flagged Primary, with Height and
            ' MaxHeight both set to its working height.
            For Each oScreen In System.Windows.Forms.Screen.AllScreens
                If oScreen.Primary Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = CDbl(oScreen.WorkingArea.Left)
                    m_oME.Top = CDbl(oScreen.WorkingArea.Top)
                    m_oME.Height = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                    m_oME.Width = CDbl(oScreen.WorkingArea.Right - oScreen.WorkingArea.Left)
                    m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
                    mbProgrammaticalSizeChange = False
                    Exit Sub
                End If
            Next

            ' Reached only if no monitor in AllScreens reports Primary.
            oScreen = My.Computer.Screen

            mbProgrammaticalSizeChange = True

            m_oME.Left = CDbl(oScreen.WorkingArea.Left)
            m_oME.Top = CDbl(oScreen.WorkingArea.Top)
            m_oME.Height = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)
            m_oME.Width = CDbl(oScreen.WorkingArea.Right - oScreen.WorkingArea.Left)
            m_oME.MaxHeight = CDbl(oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top)

            mbProgrammaticalSizeChange = False

        End If

    End Sub

    ''' <summary>
    ''' Header drag with its own double-click detection; the same logic is repeated for FormHeader,
    ''' FormSubHeaderCaption and FormHeaderGrid, all sharing mnLastHeaderLeftButtonUp, so quick
    ''' presses on two different header parts also count as a double click.
    ''' </summary>
    Private Sub FormHeaderCaption_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormHeaderCaption.MouseDown
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lNow As Long = Now.Ticks
            ' The clock went backwards since the last press, so only the stored time is reset and
            ' this press is ignored.
            If lNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lNow

                Exit Sub
            Else
                Dim bDblClick As Boolean
                ' Ticks are 100-nanosecond units, so dividing by 10000 gives milliseconds; presses
                ' at ticks 10,000,000 and 11,500,000 are 150 ms apart, under 200, and count as a
                ' double click.
                If CLng((lNow - mnLastHeaderLeftButtonUp) / 10000) < 200 Then bDblClick = True
                mnLastHeaderLeftButtonUp = lNow
                ' A first press starts a window drag; a quick second press only sets the flag and
                ' does not drag again.
                If Not bDblClick Then m_oME.DragMove() Else gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The caption toggles on WPF's own MouseDoubleClick event; Handled keeps that double click
    ''' from routing any further.
    ''' </summary>
    Private Sub FormHeaderCaption_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles FormHeaderCaption.MouseDoubleClick
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        ToggleMax()
        e.Handled = True
    End Sub

    Private Sub FormHeader_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormHeader.MouseDown
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lNow As Long = Now.Ticks
            If lNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lNow

                Exit Sub
            Else
                Dim bDblClick As Boolean
                If CLng((lNow - mnLastHeaderLeftButtonUp) / 10000) < 200 Then bDblClick = True
                mnLastHeaderLeftButtonUp = lNow
                If Not bDblClick Then m_oME.DragMove() Else gbHeaderDoubleClicked = True
            End If
        End If
        ' Marks the press handled so it does not route on to the mouse handlers of parent
        ' elements.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' FormHeader is the only header element that toggles on the mouse-up after a fast second
    ''' press; the others toggle through MouseDoubleClick.
    ''' </summary>
    Private Sub FormHeader_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles FormHeader.MouseUp
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        If gbHeaderDoubleClicked Then ToggleMax()
    End Sub

    Private Sub FormSubHeaderCaption_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDoubleClick
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        ToggleMax()
    End Sub

    Private Sub FormSubHeaderCaption_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDown
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lNow As Long = Now.Ticks
            If lNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lNow

                Exit Sub
            Else
                Dim bDblClick As Boolean
                If CLng((lNow - mnLastHeaderLeftButtonUp) / 10000) < 200 Then bDblClick = True
                mnLastHeaderLeftButtonUp = lNow
                If Not bDblClick Then m_oME.DragMove() Else gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The top-left image only drags the window and has no double-click toggle.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        If e.LeftButton = MouseButtonState.Pressed Then
            m_oME.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' Before closing, the window is told to stop its timers (with True, while every other handler
    ''' passes False), marked Cancelled and asked to HandleCancel, each attempt ignored if the
    ''' window lacks that member.
    ''' </summary>
    Private Sub xButton_Click(sender As Object, e As RoutedEventArgs) Handles xButton.Click
        Try : m_oMEObj.KillMyTimers(True) : Catch : End Try
        Try
            m_oMEObj.Cancelled = True
        Catch ex As Exception
        End Try

        Try : m_oMEObj.HandleCancel() : Catch ex As Exception : End Try

        ' Only a DatabaseWindow may ask for confirmation, and only it closes the database
        ' connection before the window closes.
        If TypeOf m_oME Is DatabaseWindow Then
            If ShowClosePrompt Then
                Dim nRes As Integer
                Dim bHideAndDontShowAgain As Boolean

                Dim oOptions As New List(Of String)
                oOptions.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                oOptions.Add(ResCode.GetResourceString("AreYouSureExitRestart"))
                oOptions.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))

                ' A result of 1 goes on to close, 2 sets oMainWindow.Restart and goes on to close,
                ' and any other result cancels; bHideAndDontShowAgain returns the "don't show
                ' again" choice.
                nRes = ShowMessageWithOptions(oMainWindow, ResCode.GetResourceString("AreYouSureExit"), ResCode.GetResourceString("AreYouSureExitHeader"), MessageDialog.IconType.Exclamation, oOptions, Nothing, 1, True, False, bHideAndDontShowAgain, False, True)

                If nRes = 1 Then
                Else
                    If nRes = 2 Then
                        oMainWindow.Restart = True
                    Else
                        ' A cancelled close still records the "don't show again" choice before
                        ' returning, so the preference is kept whichever option was picked.
                        If bHideAndDontShowAgain Then
                            DatabaseWindow.UpdateUserSettings("ClosePrompt", "False")
                            ShowClosePrompt = False
                        End If

                        Exit Sub
                    End If
                End If
                If bHideAndDontShowAgain = True Then
                    DatabaseWindow.UpdateUserSettings("ClosePrompt", "False")
                    ShowClosePrompt = False
                End If

            End If

            ' Reached only when the close goes ahead; a cancel has already returned.
            CloseDBConnection()
        End If

        Try : m_oME.Close() : Catch : End Try
    End Sub

    Private Sub SizeButton_Click(sender As Object, e As RoutedEventArgs) Handles SizeButton.Click
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        ToggleMax()
    End Sub
    ''' <summary>
    ''' Does nothing unless SizeButton exists and is visible, so windows without a visible size
    ''' button cannot be maximized by header double-clicks either.
    ''' </summary>
    Sub ToggleMax()
        If Not SizeButton Is Nothing Then
            If SizeButton.Visibility = Windows.Visibility.Visible Then
                Dim oScreen As Forms.Screen

                ' Restoring applies the bounds captured just before maximizing, or those loaded at
                ' startup, and puts back the construction-time resize mode.
                If mMyWindowState = WindowState.Maximized Then
                    'Unmaximize
                    m_oME.ResizeMode = moDefaultResizeMode
                    m_oME.WindowStyle = Windows.WindowStyle.None
                    mMyWindowState = WindowState.Normal
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = mnNormalLeft
                    m_oME.Top = mnNormalTop
                    m_oME.Width = mnNormalWidth
                    m_oME.Height = mnNormalHeight
                    SizeButtonImg.Source = KHSkin.bgMaxButtonImage
                    mbProgrammaticalSizeChange = False

                Else
                    ' The current bounds are captured first; a restore applies these rounded
                    ' integers, so a Left of 100.6 comes back as 101.
                    mnNormalLeft = CInt(Math.Round(m_oME.Left))
                    mnNormalTop = CInt(Math.Round(m_oME.Top))
                    mnNormalHeight = CInt(Math.Round(m_oME.Height))
                    mnNormalWidth = CInt(Math.Round(m_oME.Width))

                    m_oME.ResizeMode = ResizeMode.NoResize

                    Dim nScreenHandle As IntPtr = IntPtr.Zero
                    Dim oScreenXDpi As Double = 1
                    Dim oScreenYDpi As Double = 1

                    For Each oScreen In Forms.Screen.AllScreens
                        nScreenHandle = IntPtr.Zero
                        oScreenXDpi = 1
                        oScreenYDpi = 1
                        Try
                            nScreenHandle = CreateDCA("DISPLAY", oScreen.DeviceName, vbNullString, IntPtr.Zero)
                        Catch
                        End Try

                        If nScreenHandle <> IntPtr.Zero Then
                            Try
                                Dim gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(nScreenHandle)
                                oScreenXDpi = gfx.DpiX / 96
                                oScreenYDpi = gfx.DpiY / 96
                                gfx.Dispose()
                            Catch ex As Exception

                            End Try

                            DeleteDC(nScreenHandle)

                        End If

                        ' Unlike the startup test, the upper bounds here are inclusive (<=), and
                        ' the live window's Left and Top are compared rather than saved values.
                        If (m_oME.Left >= oScreen.WorkingArea.Left - 5) And (m_oME.Left <= oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And (m_oME.Top >= oScreen.WorkingArea.Top - 5) And (m_oME.Top <= oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                            mbProgrammaticalSizeChange = True
                            m_oME.Left = oScreen.WorkingArea.Left / oScreenXDpi
                            m_oME.Width = (oScreen.WorkingArea.Right - oScreen.WorkingArea.Left) / oScreenXDpi
                            m_oME.Top = oScreen.WorkingArea.Top / oScreenYDpi
                            m_oME.Height = (oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top) / oScreenYDpi
                            mMyWindowState = WindowState.Maximized
                            SizeButtonImg.Source = KHSkin.bgRstButtonImage
                            mbProgrammaticalSizeChange = False

                            ' Saves while the window fills the working area, so the registry Left
                            ' and Top become that area's origin, which selects the same monitor at
                            ' the next startup.
                            SaveWindowState()

                            Exit Sub
                        End If
                    Next
                    ' Fallback when the window's top-left is on no monitor: fill the primary
                    ' screen, with the flag already set for these assignments.
                    mbProgrammaticalSizeChange = True
                    nScreenHandle = IntPtr.Zero
                    oScreenXDpi = 1
                    oScreenYDpi = 1
                    Try
                        nScreenHandle = CreateDCA("DISPLAY", My.Computer.Screen.DeviceName, vbNullString, IntPtr.Zero)
                    Catch
                    End Try

                    If nScreenHandle <> IntPtr.Zero Then
                        Try
                            Dim gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(nScreenHandle)
                            oScreenXDpi = gfx.DpiX / 96
                            oScreenYDpi = gfx.DpiY / 96
                            gfx.Dispose()
                        Catch ex As Exception

                        End Try

                        DeleteDC(nScreenHandle)

                    End If

                    m_oME.Left = My.Computer.Screen.WorkingArea.Left / oScreenXDpi
                    m_oME.Width = (My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left) / oScreenXDpi
                    m_oME.Top = My.Computer.Screen.WorkingArea.Top / oScreenYDpi
                    m_oME.Height = (My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top) / oScreenYDpi
                    mMyWindowState = WindowState.Maximized
                    SizeButtonImg.Source = KHSkin.bgRstButtonImage
                    mbProgrammaticalSizeChange = False

                End If

                ' Reached after a restore or after the primary-screen fallback; the
                ' matched-monitor path has already saved and returned.
                SaveWindowState()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Minimizing is the one state handed to WPF's WindowState as well as recorded in
    ''' mMyWindowState; nothing happens while MinButton is hidden.
    ''' </summary>
    Private Sub MinButton_Click(sender As Object, e As RoutedEventArgs) Handles MinButton.Click
        If MinButton.Visibility = Windows.Visibility.Visible Then
            Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
            m_oME.WindowStyle = Windows.WindowStyle.None
            mMyWindowState = WindowState.Minimized
            m_oME.WindowState = WindowState.Minimized
        End If
    End Sub

    ''' <summary>
    ''' Writes every value as a string under the window's Name prefix, for the constructor to read
    ''' back; Height and Width come from ActualHeight and ActualWidth, so a maximized save stores
    ''' the filled area's size, which the constructor's maximized path does not read.
    ''' </summary>
    Sub SaveWindowState()
        Dim oAppReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        If mMyWindowState = WindowState.Maximized Then
            oAppReg.SetValue(m_oME.Name & "Maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oAppReg.SetValue(m_oME.Name & "Maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        oAppReg.SetValue(m_oME.Name & "Left", m_oME.Left.ToString, Microsoft.Win32.RegistryValueKind.String)
        oAppReg.SetValue(m_oME.Name & "Top", m_oME.Top.ToString, Microsoft.Win32.RegistryValueKind.String)
        oAppReg.SetValue(m_oME.Name & "Height", m_oME.ActualHeight.ToString, Microsoft.Win32.RegistryValueKind.String)
        oAppReg.SetValue(m_oME.Name & "Width", m_oME.ActualWidth.ToString, Microsoft.Win32.RegistryValueKind.String)

        Try
            If CType(m_oME, Object) IsNot m_oMEObj Then
                m_oMEObj.SaveWindowState()
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' FormHeaderGrid exists only if the constructor created it; WithEvents attaches these handlers
    ''' once the field is assigned.
    ''' </summary>
    Private Sub FormHeaderGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles FormHeaderGrid.MouseDoubleClick
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        ToggleMax()
        e.Handled = True
    End Sub

    Private Sub FormHeaderGrid_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormHeaderGrid.MouseDown
        Try : m_oMEObj.KillMyTimers(False) : Catch : End Try
        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lNow As Long = Now.Ticks
            If lNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lNow

                Exit Sub
            Else
                Dim bDblClick As Boolean
                If CLng((lNow - mnLastHeaderLeftButtonUp) / 10000) < 200 Then bDblClick = True
                mnLastHeaderLeftButtonUp = lNow
                If Not bDblClick Then m_oME.DragMove() Else gbHeaderDoubleClicked = True
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub m_oME_LocationChanged(sender As Object, e As EventArgs) Handles m_oME.LocationChanged
        ' A user move copies the WPF WindowState, which stays Normal because WPF maximizing is not
        ' used; a window that still fills the working area is marked maximized again below.
        If Not mbProgrammaticalSizeChange Then mMyWindowState = m_oME.WindowState

        ' The first monitor whose working area holds the window's top-left sets MaxHeight to that
        ' monitor's working height, during the class's own moves as well.
        Dim oScreen As Forms.Screen
        For Each oScreen In Forms.Screen.AllScreens
            If (m_oME.Left >= oScreen.WorkingArea.Left - 5) And (m_oME.Left < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5) And (m_oME.Top >= oScreen.WorkingArea.Top - 5) And (m_oME.Top < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5) Then
                m_oME.MaxHeight = oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top
                ' A window whose bounds equal the working area exactly stays marked maximized and
                ' keeps its resize mode.
                If m_oME.Left = oScreen.WorkingArea.Left And m_oME.Top = oScreen.WorkingArea.Top And m_oME.Height = oScreen.WorkingArea.Height And m_oME.Width = oScreen.WorkingArea.Width Then
                    If Not mbProgrammaticalSizeChange Then mMyWindowState = WindowState.Maximized
                Else
                    ' Any other position on that monitor counts as a user restore: the default
                    ' resize mode returns, and the size button shows the maximize picture only
                    ' when that mode allows resizing.
                    If Not mbProgrammaticalSizeChange Then
                        m_oME.ResizeMode = moDefaultResizeMode
                        m_oME.WindowStyle = Windows.WindowStyle.None
                        mMyWindowState = WindowState.Normal
                        If moDefaultResizeMode = ResizeMode.CanResize Or
                           moDefaultResizeMode = ResizeMode.CanResizeWithGrip Then
                            SizeButtonImg.Source = KHSkin.bgMaxButtonImage
                        End If
                    End If
                End If
                Exit For
            End If
        Next

    End Sub

End Class
