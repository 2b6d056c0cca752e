Imports System.Windows

''' <summary>
''' The fee earners (master FeeEarners), opened from the Maintenance ribbon's Fee Earners; the title
''' takes the practice's fee earner label, as the ribbon's caption does.
''' </summary>
Public Class FeeEarnerDialog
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
        Title = KHCommonControls.SharedProc.FeeEarnerLabel & "s"
        moTable = New MasterCodeTable(Me, "FeeEarners", gvFeeEarners, AddressOf AddCode, AddressOf ChangeCode)
    End Sub

    Private Sub AddCode()
        moTable.Edit(New MaintenanceEntryWindow("", "FeeEarners", "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    Private Sub ChangeCode()
        moTable.Edit(New MaintenanceEntryWindow(moTable.Cell("Code"), "FeeEarners", moTable.Cell("Description"), "", moTable.Cell("Retired"), "", -1, 0, 0D, 0D), moTable.Cell("Code"))
    End Sub

End Class
