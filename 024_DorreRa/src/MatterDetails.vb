''' <summary>
''' A list of MatterCodes. DataStorage keeps one shared instance, clearing and refilling it on each
''' load.
''' </summary>
Public Class MatterDetails
    Inherits Generic.List(Of MatterCodes)

    Public Sub New()

    End Sub

End Class
