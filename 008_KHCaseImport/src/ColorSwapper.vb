' Converts a bound background colour value into a text foreground colour by passing its string
' form to GetTextForegroundColour. If the value cannot be turned into a string, it returns "black"
' instead. Only Convert is implemented, so the converter supports one-way bindings only.
Imports KHCaseImport.Globals
Imports System.Windows.Data
Imports System.Globalization
''' <summary>
''' This class is used to simply swap text color according to background color.
''' </summary>
Public Class ColorSwapper
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim colorName As String
        Try
            ' A Nothing value throws here, so that case lands in the Catch and falls back to
            ' "black".
            colorName = value.ToString()
        Catch ex As Exception
            Return "black"
        End Try
        Return GetTextForegroundColour(colorName)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
