''' <summary>
''' One-way converter that picks a readable foreground colour for the bound background value.
''' </summary>
Public Class ColorSwapper
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Sets the foreground color based on the background color
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Calling ToString on Nothing throws, so a null binding value falls back to black.
        Try
            value.ToString()
        Catch ex As Exception
            Return "black"
        End Try
        Return Globals.GetTextForegroundColour(value)
    End Function

    ''' <summary>
    ''' One-way only; a two-way binding that writes back will throw.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
