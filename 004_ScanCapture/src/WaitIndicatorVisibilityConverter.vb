' WPF value converter that collapses the bound element only when the value's text equals
' "Calculating", and shows it otherwise. It works in one direction only.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class WaitIndicatorVisibilityConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value throws here, because ToString is called before the comparison.
        If value.ToString <> "Calculating" Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function
    ''' <summary>
    ''' Any binding that uses this converter must stay one-way.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
