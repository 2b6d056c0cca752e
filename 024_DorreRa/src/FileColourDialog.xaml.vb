''' <summary>
''' The file colours (master FileColour), opened from the Maintenance ribbon's File Colours. A change
''' passes "Edit" and the stored RGB value, as the entry window reads them for FileColour.
''' </summary>
Public Class FileColourDialog

    Public Sub New()
        InitializeComponent()
        SetUp("FileColour", gvFileColours, "File Colour")
    End Sub

    Protected Overrides Sub ChangeCode()
        Edit(New MaintenanceEntryWindow(Cell("File Colour"), "FileColour", Cell("Colour Description"), "Edit", Cell("Retired"), "", RgbValue(), 0, 0D, 0D), Cell("File Colour"))
    End Sub

    ''' <summary>The focused colour's RGB value; -1 (white) when it has none.</summary>
    Private Function RgbValue() As Integer
        Dim nRGB As Integer
        If Not Integer.TryParse(Cell("RGB Value"), nRGB) Then nRGB = -1
        Return nRGB
    End Function

End Class
