Imports System.Windows

''' <summary>
''' The tax heads (master Tax Head), opened from the Maintenance ribbon's Tax Head.
''' </summary>
Public Class MaintainTaxHeadWindow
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
        moTable = New MasterCodeTable(Me, "Tax Head", gvTaxHeads, AddressOf AddCode, AddressOf ChangeCode, "Tax Head")
    End Sub

    Private Sub AddCode()
        moTable.Edit(New MaintenanceEntryWindow("", "Tax Head", "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    Private Sub ChangeCode()
        moTable.Edit(New MaintenanceEntryWindow(moTable.Cell("Tax Head"), "Tax Head", moTable.Cell("Description"), "", "", "", -1, 0, 0D, 0D), moTable.Cell("Tax Head"))
    End Sub

End Class
