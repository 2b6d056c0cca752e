''' <summary>
''' A grid cell's value shown as text that can wrap (TextWrapping).
''' </summary>
Public Class GridCellContentPresenter
    Inherits TextBlock

    Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(Object), GetType(GridCellContentPresenter), New PropertyMetadata(Nothing, AddressOf OnContentChanged))

    Public Property Content As Object
        Get
            Return GetValue(ContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ContentProperty, value)
        End Set
    End Property

    Private Shared Sub OnContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, GridCellContentPresenter).Text = If(e.NewValue Is Nothing, "", e.NewValue.ToString)
    End Sub
End Class
