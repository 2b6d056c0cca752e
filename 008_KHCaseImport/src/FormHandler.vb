' Emulates the title bar of a borderless WPF window. It wires drag, double-click, maximise/restore
' and minimise handlers to header labels, images and buttons passed in by the owning window, and
' it keeps position, size and maximised state in the application registry key. Maximising resizes
' the window to a monitor's working area rather than going through WindowState, so mMyWindowState
' holds the real state. The constructor reads the saved state and places the window, ToggleMax and
' the mouse handlers change it, and SaveWindowState writes it back. mbProgrammaticalSizeChange is
' raised around programmatic moves so the LocationChanged handler can tell them apart from user
' drags.
Option Explicit On

Imports System.Windows.Forms
Imports System.Windows

Public Class FormHandler
    ''' <summary>
    ''' Typed view of the owning window, used for geometry, events and DragMove. m_oMEObj holds the
    ''' same argument as a plain Object so that owner-specific members such as KillMyTimers can be
    ''' called late-bound.
    ''' </summary>
    Private WithEvents m_oME As Windows.Window
    Private m_oMEObj As Object
    Private WithEvents FormHeaderCaption As Controls.Label
    Private SizeButtonImg As Controls.Image

    ''' <summary>
    ''' Set by a MouseDown that falls within the double-click interval, and read by
    ''' FormHeader_MouseUp to toggle maximise. Each header MouseDown clears it first.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' Despite its name, holds the DateTime tick count of the last left-button press on any header
    ''' element. All the MouseDown handlers share it, so a press on one element followed by a press
    ''' on another can still count as a double click.
    ''' </summary>
    Private mnLastHeaderLeftButtonUp As Long
    Private WithEvents FormHeaderGrid As Controls.Label
    Private WithEvents FormHeader As Controls.Image
    Private WithEvents FormSubHeaderCaption As Controls.Label
    Private WithEvents FormTopLeft As Controls.Image
    Private WithEvents xButton As Controls.Button
    Private WithEvents SizeButton As Controls.Button
    Private WithEvents MinButton As Controls.Button
    ''' <summary>
    ''' Tracked window state. It differs from the window's own WindowState because maximising only
    ''' resizes the window to a working area, so this can read Maximized while WindowState does not.
    ''' </summary>
    Public mMyWindowState As Windows.WindowState
    ''' <summary>
    ''' Restore geometry in window units. It is loaded from the registry and refreshed by ToggleMax
    ''' just before it maximises.
    ''' </summary>
    Private mnNormalTop As Integer
    Private mnNormalLeft As Integer
    Private mnNormalHeight As Integer
    Private mnNormalWidth As Integer
    ''' <summary>
    ''' True only while this class itself moves or resizes the window. While it is set,
    ''' m_oME_LocationChanged neither copies WindowState into mMyWindowState nor drops the maximised
    ''' state.
    ''' </summary>
    Private mbProgrammaticalSizeChange As Boolean
    ''' <summary>
    ''' ResizeMode the window had when constructed. Maximising forces NoResize, and restoring or
    ''' dragging out of the maximised area puts this value back.
    ''' </summary>
    Private moDefaultResizeMode As System.Windows.ResizeMode

    ''' <summary>
    ''' Stores the controls, adds a stretching header strip when the layout allows, then restores
    ''' the saved placement. Maximized = "yes" gives a maximised layout on the screen holding the
    ''' saved top-left. Otherwise the saved rectangle is applied if its top-left lies on a screen.
    ''' Every exit path sets MaxHeight to a working-area height.
    ''' </summary>
    Public Sub New(ByVal oME As Object, _
                    ByVal oFormHeaderCaption As Controls.Label, _
                    ByVal oSizeButtonImg As Controls.Image, _
                    ByVal oFormHeader As Controls.Image, _
                    ByVal oFormSubHeaderCaption As Controls.Label, _
                    ByVal oFormTopLeft As Controls.Image, _
                    ByVal oxButton As Controls.Button, _
                    ByVal oSizeButton As Controls.Button, _
                    ByVal oMinButton As Controls.Button)

        Dim oRegKey As Microsoft.Win32.RegistryKey
        oRegKey = RegCode.GetAppRegistryKey

        m_oME = DirectCast(oME, Windows.Window)
        m_oMEObj = oME
        FormHeaderCaption = oFormHeaderCaption
        SizeButtonImg = oSizeButtonImg
        FormHeader = oFormHeader
        FormSubHeaderCaption = oFormSubHeaderCaption
        FormTopLeft = oFormTopLeft
        xButton = oxButton
        SizeButton = oSizeButton
        MinButton = oMinButton

        If TypeOf (oME) Is Windows.Window Then
            moDefaultResizeMode = CType(oME, Windows.Window).ResizeMode
        Else
            moDefaultResizeMode = Windows.ResizeMode.NoResize
        End If

        ' A full-width label is added only when the caption sits in a StackPanel that has a
        ' parent, and that parent is expected to be a Grid. The label stretches across the header,
        ' and its own handlers give drag and double-click over the empty header area.
        If Not FormHeaderCaption.Parent Is Nothing AndAlso _
            TypeOf (FormHeaderCaption.Parent) Is Controls.StackPanel AndAlso _
            Not CType(FormHeaderCaption.Parent, Controls.StackPanel).Parent Is Nothing Then

            FormHeaderGrid = New Controls.Label
            TryCast(DirectCast(FormHeaderCaption.Parent, Controls.StackPanel).Parent, Controls.Grid).Children.Add(FormHeaderGrid)
            FormHeaderGrid.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        End If

        FormHeaderCaption.Content = oME.Title
        ' Registry values are named after the window's Name plus a suffix (Maximized, Left, Top,
        ' Height, Width). A missing Maximized value counts as "no".
        If oRegKey.GetValue(m_oME.Name & "Maximized", "no") = "yes" Then

            ' A missing value falls back to the window's current Left, or to 0 when Left is unset
            ' (NaN). An unparsable value leaves the field at its default of 0 because the
            ' exception is swallowed.
            Try
                If Not Double.IsNaN(m_oME.Left) Then
                    Me.mnNormalLeft = CInt(oRegKey.GetValue(m_oME.Name & "Left", m_oME.Left.ToString))
                Else
                    Me.mnNormalLeft = CInt(oRegKey.GetValue(m_oME.Name & "Left", "0"))
                End If
            Catch
            End Try
            Try
                If Not Double.IsNaN(m_oME.Top) Then
                    Me.mnNormalTop = CInt(oRegKey.GetValue(m_oME.Name & "Top", m_oME.Top.ToString))
                Else
                    Me.mnNormalTop = CInt(oRegKey.GetValue(m_oME.Name & "Top", "0"))
                End If
            Catch
            End Try

            ' Saved Height and Width are ignored here. SaveWindowState writes the filled
            ' working-area size while maximised, so the restore size comes from the window's
            ' declared size instead, or its actual size when it sizes to its content (NaN).
            mnNormalHeight = If(Double.IsNaN(m_oME.Height), CInt(m_oME.ActualHeight), CInt(m_oME.Height))
            mnNormalWidth = If(Double.IsNaN(m_oME.Width), CInt(m_oME.ActualWidth), CInt(m_oME.Width))
            ' The user cannot resize a maximised window; ToggleMax or a drag out of the area
            ' restores moDefaultResizeMode.
            m_oME.ResizeMode = Windows.ResizeMode.NoResize
            ' WorkingArea is in device pixels; Left, Top, Width and Height are in 1/96 inch units.
            Dim oDpi As Windows.DpiScale = Windows.Media.VisualTreeHelper.GetDpi(m_oME)
            '-----------------------------------------------------
            'See if window should be popped out on screen
            'If the top left corder is on an existing monitor
            For Each oScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                ' A screen matches when the saved top-left falls inside its working area, widened
                ' by 5 pixels on the left and top and narrowed by 5 on the right and bottom.
                ' Example: a working area with Left 0 and Width 1920 accepts Left values from -5
                ' up to 1914.
                If Me.mnNormalLeft >= oScreen.WorkingArea.Left - 5 And _
                    Me.mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And _
                    Me.mnNormalTop >= oScreen.WorkingArea.Top - 5 And _
                    Me.mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                    Me.mbProgrammaticalSizeChange = True
                    ' Working-area pixels divided by the DPI scale give window units. A
                    ' 1920-pixel-wide area at DpiScaleX 1.5 gives Width 1280.
                    m_oME.Left = oScreen.WorkingArea.Left / oDpi.DpiScaleX
                    m_oME.Width = (oScreen.WorkingArea.Right - oScreen.WorkingArea.Left) / oDpi.DpiScaleX
                    m_oME.Top = oScreen.WorkingArea.Top / oDpi.DpiScaleY
                    m_oME.Height = (oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top) / oDpi.DpiScaleY
                    m_oME.MaxHeight = oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top
                    Me.mMyWindowState = Windows.WindowState.Maximized
                    SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
                    Me.mbProgrammaticalSizeChange = False
                    ' The first matching screen wins and the remaining screens are not checked.
                    Return
                End If
            Next
            '-----------------------------------------------------
            '-----------------------------------------------------
            'We should not be here, screen layout changed or last
            'time screen was not maximized
            Me.mbProgrammaticalSizeChange = True
            ' No screen held the saved top-left, so the window fills the primary screen's working
            ' area instead and is still marked maximised.
            m_oME.Left = My.Computer.Screen.WorkingArea.Left / oDpi.DpiScaleX
            m_oME.Width = (My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left) / oDpi.DpiScaleX
            m_oME.Top = My.Computer.Screen.WorkingArea.Top / oDpi.DpiScaleY
            m_oME.Height = (My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top) / oDpi.DpiScaleY
            m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
            Me.mMyWindowState = Windows.WindowState.Maximized
            SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
            Me.mbProgrammaticalSizeChange = False
            '-----------------------------------------------------
        Else

            ' Same fallback rules as the maximised branch: missing values use the current Left or
            ' Top, or 0 when unset, and parse errors leave 0.
            Try
                If Not Double.IsNaN(m_oME.Left) Then
                    Me.mnNormalLeft = CInt(oRegKey.GetValue(m_oME.Name & "Left", m_oME.Left.ToString))
                Else
                    Me.mnNormalLeft = CInt(oRegKey.GetValue(m_oME.Name & "Left", "0"))
                End If
            Catch
            End Try
            Try
                If Not Double.IsNaN(m_oME.Top) Then
                    Me.mnNormalTop = CInt(oRegKey.GetValue(m_oME.Name & "Top", m_oME.Top.ToString))
                Else
                    Me.mnNormalTop = CInt(oRegKey.GetValue(m_oME.Name & "Top", "0"))
                End If
            Catch
            End Try
            ' Here the saved size is used as is. It defaults to the declared size or, when the
            ' window sizes to its content, to its actual size.
            Me.mnNormalHeight = CInt(oRegKey.GetValue(m_oME.Name & "Height", If(Double.IsNaN(m_oME.Height), m_oME.ActualHeight, m_oME.Height).ToString))
            Me.mnNormalWidth = CInt(oRegKey.GetValue(m_oME.Name & "Width", If(Double.IsNaN(m_oME.Width), m_oME.ActualWidth, m_oME.Width).ToString))

            '-----------------------------------------------------
            'See if window should be popped out on screen
            'If the top left corder is on an existing monitor
            For Each oScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If Me.mnNormalLeft >= oScreen.WorkingArea.Left - 5 And _
                    Me.mnNormalLeft < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And _
                    Me.mnNormalTop >= oScreen.WorkingArea.Top - 5 And _
                    Me.mnNormalTop < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                    Me.mbProgrammaticalSizeChange = True
                    ' The saved rectangle is applied unchanged and its size is not clamped to the
                    ' screen; only the top-left was checked.
                    m_oME.Left = Me.mnNormalLeft
                    m_oME.Top = Me.mnNormalTop
                    m_oME.Height = Me.mnNormalHeight
                    m_oME.Width = Me.mnNormalWidth
                    m_oME.MaxHeight = oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top
                    Me.mbProgrammaticalSizeChange = False
                    Return
                End If
            Next
            '-----------------------------------------------------

            '-----------------------------------------------------
            'We should not be here, screen layout changed or last
            'time screen was not maximized
            If Me.mnNormalLeft >= My.Computer.Screen.WorkingArea.Left - 5 And _
                    Me.mnNormalLeft < My.Computer.Screen.WorkingArea.Left + My.Computer.Screen.WorkingArea.Width - 5 And _
                    Me.mnNormalTop >= My.Computer.Screen.WorkingArea.Top - 5 And _
                    Me.mnNormalTop < My.Computer.Screen.WorkingArea.Top + My.Computer.Screen.WorkingArea.Height - 5 Then
                ' Primary-screen check with the same 5-pixel tolerance; a match applies the saved
                ' rectangle as above.
                Me.mbProgrammaticalSizeChange = True
                m_oME.Left = Me.mnNormalLeft
                m_oME.Top = Me.mnNormalTop
                m_oME.Height = Me.mnNormalHeight
                m_oME.Width = Me.mnNormalWidth
                m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                Me.mbProgrammaticalSizeChange = False
                Return
            End If
            ' Nothing matched, so the window keeps the position and size it was created with. Only
            ' the primary screen's working-area height is applied, as its height limit.
            m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
            '-----------------------------------------------------
        End If


    End Sub

    ''' <summary>
    ''' Handles a press on the caption. A press within 2,000,000 ticks (0.2 s) of the previous
    ''' header press marks a double click and skips DragMove; any other press drags the window.
    ''' Example: presses at ticks 10,000,000 and 11,500,000 differ by 1,500,000, so the second
    ''' counts as a double click.
    ''' </summary>
    Private Sub FormHeaderCaption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderCaption.MouseDown
        Try    'Stop the timers from triggering a timeout
            ' Late-bound call on the owner. If the owner has no such method or the call fails, the
            ' error is ignored.
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        gbHeaderDoubleClicked = False
        Dim DblClick As Boolean

        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim l_nNow As Long = Now.Ticks
            ' The clock moved backwards, so only the timestamp is resynchronised. This press
            ' neither drags nor counts as a double click.
            If l_nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = l_nNow
            Else
                If (l_nNow - mnLastHeaderLeftButtonUp) < 2000000 Then   'One second is 10,000,000
                    DblClick = True
                End If
                mnLastHeaderLeftButtonUp = l_nNow
                If Not DblClick Then
                    ' DragMove only works while the left button is down, which is why it sits
                    ' inside this check.
                    m_oME.DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A native double click on the caption toggles maximise directly and marks the event handled.
    ''' </summary>
    Private Sub FormHeaderCaption_MouseDoubleClick(ByVal sender As System.Object, _
                ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderCaption.MouseDoubleClick
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same press logic as the caption, but the double click is acted on later in
    ''' FormHeader_MouseUp through gbHeaderDoubleClicked. The event is marked handled unless the
    ''' clock moved backwards, which exits early.
    ''' </summary>
    Private Sub FormHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        gbHeaderDoubleClicked = False
        Dim DblClick As Boolean
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim l_nNow As Long = Now.Ticks
            If l_nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = l_nNow
                Exit Sub
            Else
                If (l_nNow - mnLastHeaderLeftButtonUp) < 2000000 Then   'One second is 10,000,000
                    DblClick = True
                End If
                mnLastHeaderLeftButtonUp = l_nNow
                If Not DblClick Then
                    m_oME.DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If

        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Completes a double click detected by FormHeader_MouseDown. The toggle happens on release,
    ''' after the second press was kept from starting a drag.
    ''' </summary>
    Private Sub FormHeader_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseUp
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        If gbHeaderDoubleClicked Then
            ToggleMax()
        End If

    End Sub

    ''' <summary>
    ''' A double click on the sub-caption toggles maximise. Unlike the caption handler, this one
    ''' leaves the event unhandled.
    ''' </summary>
    Private Sub FormSubHeaderCaption_MouseDoubleClick(ByVal sender As System.Object, _
            ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDoubleClick
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
    End Sub

    ''' <summary>
    ''' Same drag and double-click detection as the caption. The flag it may set is only consumed by
    ''' FormHeader_MouseUp.
    ''' </summary>
    Private Sub FormSubHeaderCaption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormSubHeaderCaption.MouseDown
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        gbHeaderDoubleClicked = False
        Dim DblClick As Boolean
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim l_nNow As Long = Now.Ticks
            If l_nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = l_nNow
            Else
                If (l_nNow - mnLastHeaderLeftButtonUp) < 2000000 Then   'One second is 10,000,000
                    DblClick = True
                End If
                mnLastHeaderLeftButtonUp = l_nNow
                If Not DblClick Then
                    m_oME.DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The top-left image only drags the window and takes no part in double-click timing.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            m_oME.DragMove()
        End If

    End Sub

    ''' <summary>
    ''' The size button toggles between the maximised and restored layouts.
    ''' </summary>
    Private Sub SizeButton_Click(ByVal sender As System.Object, ByVal e As Windows.RoutedEventArgs) Handles SizeButton.Click
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
    End Sub

    ''' <summary>
    ''' Toggles between the emulated maximised layout and the stored normal rectangle, then saves
    ''' the result. It does nothing when there is no size button or the button is hidden, so windows
    ''' that hide it cannot be maximised this way.
    ''' </summary>
    Public Sub ToggleMax()

        If Not SizeButton Is Nothing Then
            If SizeButton.Visibility = Windows.Visibility.Visible Then
                If mMyWindowState = Windows.WindowState.Maximized Then
                    ' Restore returns to the resize mode captured at construction.
                    m_oME.ResizeMode = moDefaultResizeMode
                    m_oME.WindowStyle = System.Windows.WindowStyle.None
                    Me.mMyWindowState = Windows.WindowState.Normal
                    mbProgrammaticalSizeChange = True
                    ' Restoring reuses mnNormal*, which the maximise branch captured, or which the
                    ' constructor loaded when the window started maximised.
                    m_oME.Left = mnNormalLeft
                    m_oME.Top = mnNormalTop
                    m_oME.Width = mnNormalWidth
                    m_oME.Height = mnNormalHeight
                    SizeButtonImg.Source = KHSkins.KHSkin.bgMaxButtonImage
                    mbProgrammaticalSizeChange = False
                Else
                    ' The current rectangle is captured before it is overwritten, so the next
                    ' restore returns here. Actual sizes are used because declared ones may be
                    ' NaN.
                    mnNormalLeft = CInt(m_oME.Left)
                    mnNormalTop = CInt(m_oME.Top)
                    mnNormalHeight = CInt(m_oME.ActualHeight)
                    mnNormalWidth = CInt(m_oME.ActualWidth)
                    m_oME.ResizeMode = System.Windows.ResizeMode.NoResize
                    Dim oDpi As Windows.DpiScale = Windows.Media.VisualTreeHelper.GetDpi(m_oME)

                    For Each oScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                        ' Unlike the constructor, this check treats the right and bottom limits as
                        ' inclusive (<=).
                        If m_oME.Left >= oScreen.WorkingArea.Left - 5 And _
                            m_oME.Left <= oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And _
                            m_oME.Top >= oScreen.WorkingArea.Top - 5 And _
                            m_oME.Top <= oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then
                            mbProgrammaticalSizeChange = True
                            m_oME.Left = oScreen.WorkingArea.Left / oDpi.DpiScaleX
                            m_oME.Width = (oScreen.WorkingArea.Right - oScreen.WorkingArea.Left) / oDpi.DpiScaleX
                            m_oME.Top = oScreen.WorkingArea.Top / oDpi.DpiScaleY
                            m_oME.Height = (oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top) / oDpi.DpiScaleY
                            Me.mMyWindowState = Windows.WindowState.Maximized
                            SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
                            mbProgrammaticalSizeChange = False
                            ' Saved inside the loop because Return skips the save at the end of
                            ' the branch.
                            SaveWindowState()
                            Return
                        End If
                    Next

                    ' No screen contained the top-left, so the primary screen's working area is
                    ' used.
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = My.Computer.Screen.WorkingArea.Left / oDpi.DpiScaleX
                    m_oME.Width = (My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left) / oDpi.DpiScaleX
                    m_oME.Top = My.Computer.Screen.WorkingArea.Top / oDpi.DpiScaleY
                    m_oME.Height = (My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top) / oDpi.DpiScaleY
                    Me.mMyWindowState = Windows.WindowState.Maximized
                    SizeButtonImg.Source = KHSkins.KHSkin.bgRstButtonImage
                    mbProgrammaticalSizeChange = False
                End If
                ' Reached after a restore or after the primary-screen fallback; the per-screen
                ' path has already saved.
                SaveWindowState()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Minimises through the real WindowState and records Minimized in the tracked state. Nothing
    ''' happens while the button is hidden.
    ''' </summary>
    Private Sub MinButton_Click(ByVal sender As System.Object, ByVal e As Windows.RoutedEventArgs) Handles MinButton.Click
        If MinButton.Visibility = Windows.Visibility.Visible Then
            Try    'Stop the timers from triggering a timeout
                m_oMEObj.KillMyTimers(False)
            Catch
            End Try
            m_oME.WindowStyle = System.Windows.WindowStyle.None
            Me.mMyWindowState = Windows.WindowState.Minimized
            m_oME.WindowState = System.Windows.WindowState.Minimized
        End If
    End Sub

    ''' <summary>
    ''' Writes the tracked maximised flag and the window's current Left, Top and actual size as
    ''' strings. The value names are built from the window's Name, so the constructor can read them
    ''' back.
    ''' </summary>
    Public Sub SaveWindowState()
        Dim oRegKey As Microsoft.Win32.RegistryKey
        oRegKey = RegCode.GetAppRegistryKey

        If Me.mMyWindowState = Windows.WindowState.Maximized Then
            oRegKey.SetValue(m_oME.Name & "Maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            oRegKey.SetValue(m_oME.Name & "Maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
        oRegKey.SetValue(m_oME.Name & "Left", m_oME.Left.ToString, Microsoft.Win32.RegistryValueKind.String)
        oRegKey.SetValue(m_oME.Name & "Top", m_oME.Top.ToString, Microsoft.Win32.RegistryValueKind.String)
        oRegKey.SetValue(m_oME.Name & "Height", m_oME.ActualHeight.ToString, Microsoft.Win32.RegistryValueKind.String)
        oRegKey.SetValue(m_oME.Name & "Width", m_oME.ActualWidth.ToString, Microsoft.Win32.RegistryValueKind.String)
        Try
            ' Forwards to the owner's own SaveWindowState only when m_oMEObj is a different object
            ' from m_oME. A failure of that late-bound call is ignored.
            If Not m_oME Is m_oMEObj Then
                m_oMEObj.SaveWindowState()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A double click on the added full-width header label toggles maximise.
    ''' </summary>
    Private Sub FormHeaderGrid_MouseDoubleClick(ByVal sender As System.Object, _
            ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderGrid.MouseDoubleClick
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        ToggleMax()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Same press handling as FormHeader_MouseDown, including the early exit when the clock moved
    ''' backwards.
    ''' </summary>
    Private Sub FormHeaderGrid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeaderGrid.MouseDown
        Try    'Stop the timers from triggering a timeout
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        gbHeaderDoubleClicked = False
        Dim DblClick As Boolean
        If e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            Dim l_nNow As Long = Now.Ticks
            If l_nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = l_nNow
                Exit Sub
            Else
                If (l_nNow - mnLastHeaderLeftButtonUp) < 2000000 Then   'One second is 10,000,000
                    DblClick = True
                End If
                mnLastHeaderLeftButtonUp = l_nNow
                If Not DblClick Then
                    m_oME.DragMove()
                Else
                    gbHeaderDoubleClicked = True
                End If
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs on every move, including moves made by this class. It keeps MaxHeight tied to the
    ''' screen holding the top-left and decides whether the window still counts as maximised.
    ''' Example: with a 1920 by 1040 working area at the origin and scale 1.0, a window at 0,0 sized
    ''' 1920 by 1040 stays Maximized. Dragged to Left 100, it becomes Normal and gets its default
    ''' resize mode back.
    ''' </summary>
    Private Sub m_oME_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oME.LocationChanged
        If Not mbProgrammaticalSizeChange Then
            ' User moves copy the window's own WindowState into the tracked state before the
            ' checks below refine it.
            mMyWindowState = m_oME.WindowState
        End If

        For Each oScreen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
            If m_oME.Left >= oScreen.WorkingArea.Left - 5 And _
                m_oME.Left < oScreen.WorkingArea.Left + oScreen.WorkingArea.Width - 5 And _
                m_oME.Top >= oScreen.WorkingArea.Top - 5 And _
                m_oME.Top < oScreen.WorkingArea.Top + oScreen.WorkingArea.Height - 5 Then

                ' Only the first screen containing the top-left is used, with the same 5-pixel
                ' tolerance as elsewhere.
                m_oME.MaxHeight = oScreen.WorkingArea.Bottom - oScreen.WorkingArea.Top

                Dim oDpi As Windows.DpiScale = Windows.Media.VisualTreeHelper.GetDpi(m_oME)
                ' VB's And binds tighter than Or, so this reads as (window exactly fills the
                ' working area) Or (a programmatic change is in progress). The first case keeps the
                ' window marked maximised and the second leaves the state alone.
                If m_oME.Left = oScreen.WorkingArea.Left / oDpi.DpiScaleX And _
                    m_oME.Top = oScreen.WorkingArea.Top / oDpi.DpiScaleY And _
                    m_oME.Height = oScreen.WorkingArea.Height / oDpi.DpiScaleY And _
                    m_oME.Width = oScreen.WorkingArea.Width / oDpi.DpiScaleX _
                Or Me.mbProgrammaticalSizeChange Then
                    'Keep the maximized state in the case of maximized screen
                    'Do nothing for programmical size change (maximized screen)
                    If Not Me.mbProgrammaticalSizeChange Then
                        Me.mMyWindowState = Windows.WindowState.Maximized
                    End If
                Else
                    ' The window no longer fills the working area, so it is treated as restored
                    ' without changing its size.
                    m_oME.ResizeMode = moDefaultResizeMode

                    m_oME.WindowStyle = System.Windows.WindowStyle.None
                    Me.mMyWindowState = Windows.WindowState.Normal
                    ' The maximise image is shown only for resizable windows; otherwise the button
                    ' image is left as it was.
                    If moDefaultResizeMode = System.Windows.ResizeMode.CanResize Or _
                        moDefaultResizeMode = System.Windows.ResizeMode.CanResizeWithGrip Then
                        SizeButtonImg.Source = KHSkins.KHSkin.bgMaxButtonImage
                    End If
                End If
                Exit For
            End If
        Next
    End Sub

End Class
