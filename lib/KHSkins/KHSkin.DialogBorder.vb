''' <summary>
''' The border of a dialog that cannot be maximised (DorreRa's dialogControl gives such a window a
''' fixed border of this width and colour).
''' </summary>
Partial Public NotInheritable Class KHSkin

    Public Shared ReadOnly Property DialogBorderWidth As Integer
        Get
            Return 1
        End Get
    End Property

    Public Shared ReadOnly Property DialogBorderColour As String
        Get
            Return "#FFB9B9B9"
        End Get
    End Property

End Class
