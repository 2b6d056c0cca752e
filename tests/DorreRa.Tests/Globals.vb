''' <summary>
''' The one member of the program's Globals that its DBCode names: the application name its
''' connections carry.
''' </summary>
Public Class Globals
    Public Shared Function GetMyAppName() As String
        Return "DorreRa.Tests"
    End Function
End Class
