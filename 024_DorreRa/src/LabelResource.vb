Imports System.Windows.Markup

''' <summary>
''' A label's text by its key ({Shared:LabelResource Id=key}): the UI text under that key.
''' </summary>
Public Class LabelResource
    Inherits MarkupExtension

    Public Property Id As String

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return ResCode.GetResourceString(Id)
    End Function

End Class
