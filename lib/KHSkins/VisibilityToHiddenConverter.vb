Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows what is visible (a Visibility of Visible, or True) and hides anything else without
''' collapsing it, so the layout keeps its place.
''' </summary>
Public Class VisibilityToHiddenConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible) OrElse (TypeOf value Is Boolean AndAlso CBool(value)) Then
            Return Visibility.Visible
        End If
        Return Visibility.Hidden
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
