''' <summary>
''' Holds nothing but a reference to a DatabaseWindow in oWindow.
''' </summary>
Public Class MaintainPreferenceHeight

    Public Property oWindow As DatabaseWindow

End Class
