Imports System.Windows

''' <summary>
''' The work types (master Worktypes), opened from the Maintenance ribbon's Work Types.
''' </summary>
Public Class MaintainWorkTypesWindow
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
        moTable = New MasterCodeTable(Me, "Worktypes", gvWorkTypes, AddressOf AddCode, AddressOf ChangeCode)
    End Sub

    Private Sub AddCode()
        moTable.Edit(New MaintenanceEntryWindow("", "Worktypes", "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    Private Sub ChangeCode()
        moTable.Edit(New MaintenanceEntryWindow(moTable.Cell("Code"), "Worktypes", moTable.Cell("Description"), "", moTable.Cell("Retired"), moTable.Cell("ChildCare"), -1, 0, 0D, 0D), moTable.Cell("Code"))
    End Sub

End Class
