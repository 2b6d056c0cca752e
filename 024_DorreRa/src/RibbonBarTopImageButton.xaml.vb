' A WPF image-and-caption button that implements KHButtons.KHBtn and raises its own Click event
' from raw mouse handlers. One flag, mbIsDisabled, controls three things: the dimming, which
' tooltip appears on hover and whether a press becomes a click. A click needs the press to start
' on the control, and the release to follow before the mouse leaves. SetEnabled reports each
' change through BtnDisabled. Visibility changes are passed on through BtnVisiblityChanged, except
' while Globals.ClosingDown is set.
Option Strict On

Public Class ImageButton
    Implements KHButtons.KHBtn
    Public Event Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

#Region "KHBTn Interface Implementations"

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

    Public Sub SetEnabled(bValue As Boolean) Implements KHButtons.KHBtn.SetEnabled
        ' The flag is stored inverted and starts False, so the button counts as enabled until
        ' SetEnabled(False) is called.
        mbIsDisabled = Not bValue
        If bValue Then
            imgIcon.Opacity = 1
            lblCaption.Opacity = 1
        Else
            imgIcon.Opacity = 0.5
            lblCaption.Opacity = 0.5
        End If
        ' This is raised on every call, whether enabling or disabling, even if the state did not
        ' change.
        RaiseEvent BtnDisabled(Me)
    End Sub

    Public Function GetEnabled() As Boolean Implements KHButtons.KHBtn.GetEnabled
        Return Not mbIsDisabled
    End Function

    Private mnImageWidth As Integer

    Public Property ImageWidth As Double Implements KHButtons.KHBtn.ImageWidth
        Get
            Return mnImageWidth
        End Get
        Set(value As Double)
            ' CInt rounds the value, so 48.6 is stored as 49. A value of -1 selects the skin's
            ' default width, and the getter then returns -1 rather than the actual image width.
            mnImageWidth = CInt(value)
            If mnImageWidth = -1 Then
                imgIcon.Width = CDbl(KHSkins.KHSkin.bgRibbonItemBigButtonImageWidth)
            Else
                imgIcon.Width = mnImageWidth
            End If
        End Set
    End Property

    Public Property ImageHeight As Double Implements KHButtons.KHBtn.ImageHeight
        Get
            ' Unlike ImageWidth, the height is read back straight from the image, with no stored
            ' copy.
            Return imgIcon.Height
        End Get
        Set(value As Double)
            imgIcon.Height = value
        End Set
    End Property

    Public Property ImageSource As System.Windows.Media.ImageSource Implements KHButtons.KHBtn.ImageSource
        Get
            Return imgIcon.Source
        End Get
        Set(value As System.Windows.Media.ImageSource)
            imgIcon.Source = value
        End Set
    End Property

    Public Property Caption As String Implements KHButtons.KHBtn.Caption
        Get
            Return lblCaption.Text.ToString
        End Get
        Set(value As String)
            ' Nothing and an empty string both leave the caption showing "".
            If value Is Nothing Then
                lblCaption.Text = ""
            Else
                If String.IsNullOrEmpty(value) Then
                    lblCaption.Text = ""
                Else
                    lblCaption.Text = value
                End If
            End If
        End Set
    End Property

    Private Sub GridMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' The tooltip is picked again on each entry from the current state, so a changed tooltip
        ' or enabled state shows on the next hover. Nothing or an empty string removes the
        ' tooltip. Only an enabled button gets the hover highlight.
        If Not mbIsDisabled Then
            bdrBtn.Background = System.Windows.Media.Brushes.AliceBlue
            If msEnabledTooltip Is Nothing Then
                ToolTip = Nothing
            Else
                If String.IsNullOrEmpty(msEnabledTooltip) Then
                    ToolTip = Nothing
                Else
                    ToolTip = msEnabledTooltip
                End If
            End If
        Else
            If msDisabledTooltip Is Nothing Then
                ToolTip = Nothing
            Else
                If String.IsNullOrEmpty(msDisabledTooltip) Then
                    ToolTip = Nothing
                Else
                    ToolTip = msDisabledTooltip
                End If
            End If
        End If
    End Sub
    Private Sub GridMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' Leaving cancels a pending press, so a release outside the button never raises Click.
        mbMouseDownOnMe = False
        bdrBtn.Background = System.Windows.Media.Brushes.Transparent
    End Sub

    Private Sub Grid_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Not mbIsDisabled Then
            ' This pressed color replaces the hover highlight until the mouse leaves.
            bdrBtn.Background = DirectCast(New System.Windows.Media.BrushConverter().ConvertFromString("#FFE0E8FF"), System.Windows.Media.Brush)
            mbMouseDownOnMe = True
        End If
    End Sub
    Private mbMouseDownOnMe As Boolean

    Private Sub Grid_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If mbMouseDownOnMe Then
            ' Being enabled is checked again, so a button disabled between press and release
            ' raises no click. The press flag is cleared either way.
            If Not mbIsDisabled Then
                ' The new args carry the mouse event's routed event and source.
                RaiseEvent Click(Me, New System.Windows.RoutedEventArgs(e.RoutedEvent, e.Source))
            End If
            mbMouseDownOnMe = False
        End If
    End Sub

#End Region
    Private mbIsDisabled As Boolean = False
    Private msDisabledTooltip As String
    Private msEnabledTooltip As String
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub MyVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        If Not Globals.ClosingDown Then
            ' The Boolean NewValue maps to Visible or Hidden, never Collapsed.
            RaiseEvent BtnVisiblityChanged(sender, If(CBool(e.NewValue), System.Windows.Visibility.Visible, System.Windows.Visibility.Hidden))
        End If
    End Sub

    Public Event BtnDisabled As KHButtons.KHBtn.BtnDisabledEventHandler Implements KHButtons.KHBtn.BtnDisabled
    Public Event BtnVisiblityChanged As KHButtons.KHBtn.BtnVisiblityChangedEventHandler Implements KHButtons.KHBtn.BtnVisiblityChanged
End Class
