Imports System.Windows.Controls.Primitives

''' <summary>
''' A flat button with its image left of its caption.
''' </summary>
Public Class BorderlessLeftImageButton
    Inherits Button
    Implements KHBtn

    Private ReadOnly moImage As New Image With {.Stretch = Stretch.Uniform, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly moCaption As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
    Private msEnabledToolTip As String
    Private msDisabledTooltip As String

    Public Event BtnDisabled(ByVal sender As Object) Implements KHBtn.BtnDisabled
    Public Event BtnVisiblityChanged(ByVal sender As Object, ByVal visibility As Visibility) Implements KHBtn.BtnVisiblityChanged

    Public Sub New()
        Dim oPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        oPanel.Children.Add(moImage)
        oPanel.Children.Add(moCaption)
        Content = oPanel
        Background = Brushes.Transparent
        BorderThickness = New Thickness(0)
        ' The disabled tooltip says why the button is off, so it shows while the button is disabled.
        ToolTipService.SetShowOnDisabled(Me, True)
    End Sub

    Public Property Caption As String Implements KHBtn.Caption
        Get
            Return moCaption.Text
        End Get
        Set(ByVal value As String)
            moCaption.Text = If(value, "")
            moCaption.Margin = New Thickness(If(String.IsNullOrEmpty(moCaption.Text), 0, 4), 0, 0, 0)
        End Set
    End Property

    Public Property ImageSource As ImageSource Implements KHBtn.ImageSource
        Get
            Return moImage.Source
        End Get
        Set(ByVal value As ImageSource)
            moImage.Source = value
        End Set
    End Property

    Public Property ImageWidth As Double Implements KHBtn.ImageWidth
        Get
            Return moImage.Width
        End Get
        Set(ByVal value As Double)
            moImage.Width = value
        End Set
    End Property

    Public Property ImageHeight As Double Implements KHBtn.ImageHeight
        Get
            Return moImage.Height
        End Get
        Set(ByVal value As Double)
            moImage.Height = value
        End Set
    End Property

    Public Property EnabledToolTip As String Implements KHBtn.EnabledToolTip
        Get
            Return msEnabledToolTip
        End Get
        Set(ByVal value As String)
            msEnabledToolTip = value
            ShowStateToolTip()
        End Set
    End Property

    Public Property DisabledTooltip As String Implements KHBtn.DisabledTooltip
        Get
            Return msDisabledTooltip
        End Get
        Set(ByVal value As String)
            msDisabledTooltip = value
            ShowStateToolTip()
        End Set
    End Property

    ''' <summary>
    ''' BtnDisabled is raised when the state changes, so a listener that sets the state again
    ''' does not start another round.
    ''' </summary>
    Public Sub SetEnabled(ByVal bValue As Boolean) Implements KHBtn.SetEnabled
        If IsEnabled <> bValue Then
            IsEnabled = bValue
            ShowStateToolTip()
            RaiseEvent BtnDisabled(Me)
        End If
    End Sub

    Public Function GetEnabled() As Boolean Implements KHBtn.GetEnabled
        Return IsEnabled
    End Function

    Private Sub ShowStateToolTip()
        ToolTip = If(IsEnabled, msEnabledToolTip, msDisabledTooltip)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is VisibilityProperty Then RaiseEvent BtnVisiblityChanged(Me, CType(e.NewValue, Visibility))
    End Sub
End Class

''' <summary>
''' The same button with a border, for a dialog's OK and Cancel.
''' </summary>
Public Class BorderedLeftImageButton
    Inherits BorderlessLeftImageButton

    Public Sub New()
        BorderThickness = New Thickness(1)
        BorderBrush = Brushes.Gray
        Padding = New Thickness(6, 2, 6, 2)
    End Sub
End Class
