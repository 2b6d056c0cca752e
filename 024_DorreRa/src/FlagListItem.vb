''' <summary>
''' Carries one action flag's number, description and image.
''' </summary>
Public Class FlagListItem

    Public Property Flag As Integer

    Public Property FlagImage As System.Windows.Media.ImageSource

    Public Property Description As String

End Class
