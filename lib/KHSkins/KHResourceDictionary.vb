''' <summary>
''' The skin's resources (KHSkin.xaml) as one dictionary a view can place in its Resources.
''' </summary>
Public Class KHResourceDictionary
    Inherits ResourceDictionary

    Public Sub New()
        Source = New Uri("pack://application:,,,/KHSkins;component/KHSkin.xaml", UriKind.Absolute)
    End Sub
End Class
