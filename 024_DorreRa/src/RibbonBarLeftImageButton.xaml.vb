' A ribbon-style button that implements KHBtn and is built from an icon image, a caption label and
' a border. SetEnabled keeps a disabled flag, dims the icon and caption, and raises BtnDisabled.
' The mouse handlers read that flag to choose the hover tooltip and to hold back highlighting and
' Click. A click needs a mouse-down and then a mouse-up on the button, with no mouse-leave between
' them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports KHButtons

Partial Public Class RibbonImageButton
    Implements KHButtons.KHBtn

    Public Event Click(sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' SetEnabled writes this enabled state, and GetEnabled and the mouse handlers read it.
    ''' </summary>
    Private mbIsDisabled As Boolean = False
    Private msDisabledTooltip As String
    Private msEnabledTooltip As String


    Public Property EnabledToolTip As String Implements KHButtons.KHBtn.EnabledToolTip
        Get
            Return msEnabledTooltip
        End Get
        Set(value As String)
            msEnabledTooltip = value
        End Set
    End Property

    Public Property DisabledTooltip As String Implements KHButtons.KHBtn.DisabledTooltip
        Get
            Return msDisabledTooltip
        End Get
        Set(value As String)
            msDisabledTooltip = value
        End Set
    End Property

    ''' <summary>
    ''' Half opacity marks the disabled look. BtnDisabled is raised on every call, even when the
    ''' state does not change.
    ''' </summary>
    Public Sub SetEnabled(bValue As Boolean) Implements KHButtons.KHBtn.SetEnabled
        mbIsDisabled = Not bValue
        If bValue Then
            imgIcon.Opacity = 1.0
            lblCaption.Opacity = 1.0
        Else
            imgIcon.Opacity = 0.5
            lblCaption.Opacity = 0.5
        End If
        RaiseEvent BtnDisabled(Me)
    End Sub

    ''' <summary>
    ''' True when enabled.
    ''' </summary>
    Public Function GetEnabled() As Boolean Implements KHButtons.KHBtn.GetEnabled
        GetEnabled = Not (mbIsDisabled)
    End Function

    Public Property ImageWidth As Double Implements KHButtons.KHBtn.ImageWidth
        Get
            Return imgIcon.Width
        End Get
        Set(value As Double)
            imgIcon.Width = value
        End Set
    End Property

    Public Property ImageHeight As Double Implements KHButtons.KHBtn.ImageHeight
        Get
            Return imgIcon.Height
        End Get
        Set(value As Double)
            imgIcon.Height = value
        End Set
    End Property


    Public Property ImageSource As ImageSource Implements KHButtons.KHBtn.ImageSource
        Get
            Return imgIcon.Source
        End Get
        Set(value As ImageSource)
            imgIcon.Source = value
        End Set
    End Property

    Public Property Caption As String Implements KHButtons.KHBtn.Caption
        Get
            Return lblCaption.Text.ToString
        End Get
        Set(value As String)
            ' Nothing and empty both become an empty caption, so the getter does not return
            ' Nothing after this setter runs.
            If value Is Nothing Then
                lblCaption.Text = ""
            ElseIf String.IsNullOrEmpty(value) Then
                lblCaption.Text = ""
            Else
                lblCaption.Text = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' An enabled button is highlighted and shows EnabledToolTip. A disabled one keeps its
    ''' background and shows DisabledTooltip. Nothing or empty text clears the tooltip.
    ''' </summary>
    Private Sub GridMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If Not (mbIsDisabled) Then
            bdrBtn.Background = Brushes.AliceBlue
            If msEnabledTooltip Is Nothing Then
                Me.ToolTip = Nothing
            ElseIf String.IsNullOrEmpty(msEnabledTooltip) Then
                Me.ToolTip = Nothing
            Else
                Me.ToolTip = msEnabledTooltip
            End If
        Else
            If msDisabledTooltip Is Nothing Then
                Me.ToolTip = Nothing
            ElseIf String.IsNullOrEmpty(msDisabledTooltip) Then
                Me.ToolTip = Nothing
            Else
                Me.ToolTip = msDisabledTooltip
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the pressed flag here means that pressing inside, dragging out and releasing does
    ''' not raise Click.
    ''' </summary>
    Private Sub GridMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        mbMouseDownOnMe = False
        bdrBtn.Background = Brushes.Transparent
    End Sub

    Private Sub Grid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not (mbIsDisabled) Then
            ' A light pressed colour is shown only when the button is enabled. The flag it sets is
            ' what Grid_MouseUp checks before raising Click.
            bdrBtn.Background = New BrushConverter().ConvertFromString("#FFE0E8FF")
            mbMouseDownOnMe = True
        End If
    End Sub

    Private mbMouseDownOnMe As Boolean

    ''' <summary>
    ''' Click fires only when the press started on this button, the button is still enabled, and the
    ''' released mouse button is not the right one. The pressed flag is reset whether or not Click
    ''' fires.
    ''' </summary>
    Private Sub Grid_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If mbMouseDownOnMe Then
            If Not (mbIsDisabled) Then
                If (e.ChangedButton <> MouseButton.Right) Then
                    ' The new args reuse the routed event and source of the mouse event.
                    RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent, e.Source))
                End If
            End If
            mbMouseDownOnMe = False
        End If
    End Sub

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Event BtnDisabled(sender As Object) Implements KHButtons.KHBtn.BtnDisabled

    Public Event BtnVisiblityChanged(sender As Object, visibility As Visibility) Implements KHButtons.KHBtn.BtnVisiblityChanged

    ''' <summary>
    ''' A true new value maps to Visible and anything else to Hidden, so Collapsed is never
    ''' reported.
    ''' </summary>
    Private Sub MyVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        RaiseEvent BtnVisiblityChanged(sender, If(CBool(e.NewValue), Visibility.Visible, Visibility.Hidden))
    End Sub
End Class
