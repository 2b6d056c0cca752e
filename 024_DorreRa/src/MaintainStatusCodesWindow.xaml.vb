''' <summary>
''' The status codes (master StatusCodes), opened from the Maintenance ribbon's Status Codes.
''' </summary>
Public Class MaintainStatusCodesWindow

    Public Sub New()
        InitializeComponent()
        SetUp("StatusCodes", gvStatusCodes)
    End Sub

End Class
