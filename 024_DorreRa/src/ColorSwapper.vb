Imports System.Windows

Public Class ColorSwapper
	Implements System.Windows.Data.IValueConverter


	''' <summary>
	''' A Nothing value makes ToString throw, which returns black; any other value's text goes to
	''' Globals.GetTextForegroundColour, whose result is returned unchanged.
	''' </summary>
	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		Dim sBackColor As String = ""

		Try
			sBackColor = value.ToString
		Catch ex As Exception
			Return "black"
		End Try

		Return Globals.GetTextForegroundColour(sBackColor)


	End Function

	''' <summary>
	''' Conversion is one-way; writing back through a binding always throws NotSupportedException.
	''' </summary>
	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException
	End Function
End Class
