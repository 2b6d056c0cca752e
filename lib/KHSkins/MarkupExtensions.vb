Imports System.Windows.Markup

''' <summary>
''' {kh:GetResourceString Key=...}: the UI text of a key, as KHSkin.GetResourceString gives it.
''' </summary>
<MarkupExtensionReturnType(GetType(String))>
Public Class GetResourceStringExtension
    Inherits MarkupExtension

    Public Property Key As String

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return KHSkin.GetResourceString(Key)
    End Function
End Class

''' <summary>
''' {kh:GetImageResource Key=...}: an image of the skin's Images folder by file name.
''' </summary>
<MarkupExtensionReturnType(GetType(ImageSource))>
Public Class GetImageResourceExtension
    Inherits MarkupExtension

    Public Property Key As String

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Return KHSkin.GetImageSource(Key)
    End Function
End Class
