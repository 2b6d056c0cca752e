Imports System.Windows

''' <summary>
''' The tasks (master Tasks), opened from the Maintenance ribbon's Tasks. The entry window takes a
''' task's default value in its retired argument and its charge level, Axle flag, department and
''' retired flag packed with "**" in its childcare argument.
''' </summary>
Public Class MaintainTasksWindow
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
        moTable = New MasterCodeTable(Me, "Tasks", gvTasks, AddressOf AddCode, AddressOf ChangeCode)
    End Sub

    Private Sub AddCode()
        moTable.Edit(New MaintenanceEntryWindow("", "Tasks", "", "", "", "", -1, 0, 0D, 0D), "")
    End Sub

    Private Sub ChangeCode()
        Dim sRetired As String = If(moTable.Cell("IsRetired") = "1" OrElse moTable.Cell("IsRetired").ToLower = "true", "1", "0")
        Dim sPacked As String = moTable.Cell("ChargeLevel") & "**" & moTable.Cell("Axle") & "**" & moTable.Cell("Department") & "**" & sRetired
        moTable.Edit(New MaintenanceEntryWindow(moTable.Cell("Code"), "Tasks", moTable.Cell("Description"), "", moTable.Cell("Default"), sPacked, -1, 0, 0D, 0D), moTable.Cell("Code"))
    End Sub

End Class
