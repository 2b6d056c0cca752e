''' <summary>
''' The header of Document Assist's dialogs: KHSkins' dialog header, whose Body is the dialog's
''' content.
''' </summary>
Public Class DialogControl
    Inherits KHSkins.DialogControl

    Public Property Body As Object
        Get
            Return Content
        End Get
        Set(ByVal value As Object)
            Content = value
        End Set
    End Property

End Class
