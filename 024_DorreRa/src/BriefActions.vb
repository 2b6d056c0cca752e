' One action option: its text, whether to perform it, and checkbox visibility.
Imports System.Windows

Public Class BriefActions
    Public Property DoAction As Boolean
    Public Property ShowCheckbox As Visibility
    Public Property Action As String
End Class
