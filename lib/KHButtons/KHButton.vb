Namespace Global.KHCustomControls

    ''' <summary>
    ''' The skin's plain text button.
    ''' </summary>
    Public Class KHButton
        Inherits Button
    End Class

End Namespace
