Imports System.Windows

Public Class BoolInverterConverter
    Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		' Only Boolean input is negated, True to False and False to True; Nothing or a value of
		' any other type returns Nothing.
		If TypeOf (value) Is Boolean Then
			Return Not CBool(value)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Only the forward direction is supported; a two-way binding that writes back gets
	''' NotSupportedException.
	''' </summary>
	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException
	End Function
End Class
