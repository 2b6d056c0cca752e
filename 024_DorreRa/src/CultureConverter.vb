Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

Namespace Utils

    ''' <summary>
    ''' A button's text by its key in the current skin's culture ({util:CultureConverter} with the key
    ''' as ConverterParameter, bound to KHSkin.CurrentThemeName so that the text follows a change of
    ''' skin).
    ''' </summary>
    Public Class CultureConverter
        Inherits MarkupExtension
        Implements IValueConverter

        Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
            Return Me
        End Function

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return KHSkins.KHSkin.GetResourceString(CStr(parameter))
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function

    End Class

End Namespace
