Imports System.Windows.Data

''' <summary>
''' A button with a small image and a text, the text placed by TextHorizzontalAlign.
''' </summary>
Public Class KhTextButton
    Inherits Button

    Public Shared ReadOnly ImageProperty As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(KhTextButton))
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(KhTextButton), New PropertyMetadata(""))
    Public Shared ReadOnly TextHorizzontalAlignProperty As DependencyProperty = DependencyProperty.Register("TextHorizzontalAlign", GetType(HorizontalAlignment), GetType(KhTextButton), New PropertyMetadata(HorizontalAlignment.Left))

    Public Sub New()
        Dim oImage As New Controls.Image With {.Width = 16, .Height = 16, .Margin = New Thickness(4, 0, 4, 0)}
        oImage.SetBinding(Controls.Image.SourceProperty, New Binding("Image") With {.Source = Me})
        Dim oText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 4, 0)}
        oText.SetBinding(TextBlock.TextProperty, New Binding("Text") With {.Source = Me})
        oText.SetBinding(TextBlock.HorizontalAlignmentProperty, New Binding("TextHorizzontalAlign") With {.Source = Me})
        Dim oPanel As New DockPanel
        DockPanel.SetDock(oImage, Dock.Left)
        oPanel.Children.Add(oImage)
        oPanel.Children.Add(oText)
        Content = oPanel
        HorizontalContentAlignment = HorizontalAlignment.Stretch
    End Sub

    Public Property Image As ImageSource
        Get
            Return CType(GetValue(ImageProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageProperty, value)
        End Set
    End Property

    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property TextHorizzontalAlign As HorizontalAlignment
        Get
            Return CType(GetValue(TextHorizzontalAlignProperty), HorizontalAlignment)
        End Get
        Set(ByVal value As HorizontalAlignment)
            SetValue(TextHorizzontalAlignProperty, value)
        End Set
    End Property
End Class
