Imports System.Windows

''' <summary>
''' The file colours (master FileColour), opened from the Maintenance ribbon's File Colours. A change
''' passes "Edit" and the stored RGB value, as the entry window reads them for FileColour.
''' </summary>
Public Class FileColourDialog
    Implements IDialog

    Private moTable As MasterCodeTable

#Region "Dialog Support"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The grid is first filled here, after the dialog has loaded.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        moTable.LoadGrid()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
        moTable = New MasterCodeTable(Me, "FileColour", gvFileColours, AddressOf AddCode, AddressOf ChangeCode, "File Colour")
    End Sub

    Private Sub AddCode()
        moTable.Edit(New MaintenanceEntryWindow("", "FileColour", "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    Private Sub ChangeCode()
        moTable.Edit(New MaintenanceEntryWindow(moTable.Cell("File Colour"), "FileColour", moTable.Cell("Colour Description"), "Edit", moTable.Cell("Retired"), "", RgbValue(), 0, 0D, 0D), moTable.Cell("File Colour"))
    End Sub

    ''' <summary>The focused colour's RGB value; -1 (white) when it has none.</summary>
    Private Function RgbValue() As Integer
        Dim nRGB As Integer
        If Not Integer.TryParse(moTable.Cell("RGB Value"), nRGB) Then nRGB = -1
        Return nRGB
    End Function

End Class
