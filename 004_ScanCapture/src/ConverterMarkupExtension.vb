Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

''' <summary>
''' A value converter that a view can name as a markup extension; every use shares one converter
''' of type T.
''' </summary>
Public MustInherit Class ConverterMarkupExtension(Of T As {Class, New})
    Inherits MarkupExtension
    Implements IValueConverter

    Private Shared converterCore As T

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        If converterCore Is Nothing Then
            converterCore = New T()
        End If
        Return converterCore
    End Function

    Public MustOverride Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

    Public MustOverride Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
End Class
