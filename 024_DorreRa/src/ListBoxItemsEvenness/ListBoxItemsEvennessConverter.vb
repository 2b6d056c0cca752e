' Lets a multi-binding report whether an item sits at an even index in a list, for example to
' style alternate rows. values(0) is the item and values(1) is the list it belongs to.
Imports System.Globalization
Imports System.Windows.Data


Namespace ListBoxItemsEvenness
    Public Class ListBoxItemsEvennessConverter
        Implements IMultiValueConverter

        Public Function Convert(ByVal values() As Object, ByVal targetType As Type,
          ByVal parameter As Object,
          ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim cItem As Object = values(0)
            Dim lst As IList = CType(values(1), IList)

            If Not lst Is Nothing Then
                ' Example: index 0 or 2 gives True and index 3 gives False. An item missing from
                ' the list gets index -1, and -1 Mod 2 is -1, so it gives False.
                Return lst.IndexOf(cItem) Mod 2 = 0
            End If
            ' Returned when values(1) is not an IList, since CType then yields Nothing.
            Return Nothing
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type,
          ByVal parameter As Object,
          ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            ' Only the one-way conversion is supported.
            Throw New NotImplementedException()
        End Function

    End Class
End Namespace
