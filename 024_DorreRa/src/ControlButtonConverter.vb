Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' The case associate window's button state: a button bound through it is enabled while its source
''' (a grid's selected item) holds something.
''' </summary>
Public Class ControlButtonConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing AndAlso Not TypeOf value Is DBNull
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
