' Maps a measured width to a target width for a binding: under 200 gives 0, so the element takes
' no width, and 200 or more gives NaN, WPF's automatic size.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports System.Globalization
Imports DevExpress.Xpf.Grid.TreeList

Class DateWidthConverter
    Inherits ConverterMarkupExtension(Of DateWidthConverter)

    Public Overrides Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object
        Dim renderSize As Double = CDbl(value)
        If renderSize < 120 Then
            Return 0
        End If
        If renderSize < 160 Then
            Return 0
        End If
        If renderSize < 200 Then
            Return 0
        End If
        ' For example, 150 stops at the second test with 0, while 250 passes all three tests and
        ' reaches here.
        Return Double.NaN
    End Function

    Public Overloads Overrides Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object
        Return Nothing
    End Function
End Class
