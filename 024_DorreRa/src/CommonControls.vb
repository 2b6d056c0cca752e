''' <summary>
''' The attached property that the case associate window's bank buttons set in their styles: whether
''' the check mark (adorner) of a radio button is drawn in the inverted colour.
''' </summary>
Public Class CommonControls

    Public Shared ReadOnly InvertAdornerColorProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("InvertAdornerColor", GetType(Boolean), GetType(CommonControls), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetInvertAdornerColor(ByVal oElement As DependencyObject) As Boolean
        Return CBool(oElement.GetValue(InvertAdornerColorProperty))
    End Function

    Public Shared Sub SetInvertAdornerColor(ByVal oElement As DependencyObject, ByVal bValue As Boolean)
        oElement.SetValue(InvertAdornerColorProperty, bValue)
    End Sub

End Class
