''' <summary>
''' The views' left-image button (local:LeftImageButton: OK and Cancel of the advanced document
''' search, Print Draft, Add Narrative): KHButtons' bordered left-image button.
''' </summary>
Public Class LeftImageButton
    Inherits KHButtons.BorderedLeftImageButton
End Class
