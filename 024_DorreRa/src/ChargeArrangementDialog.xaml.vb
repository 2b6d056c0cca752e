Imports System.Windows

''' <summary>
''' The charge arrangements, opened from the Maintenance ribbon's Charge Arrangements with the master
''' name its rows are listed and deleted by. An arrangement, its bands and its charge codes are added
''' and changed in the charge arrangement window (WorkFlowAddChargeArragement).
''' </summary>
Public Class ChargeArrangementDialog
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

    Public Sub New(ByVal sMasterName As String)
        InitializeComponent()
        moTable = New MasterCodeTable(Me, sMasterName, gvChargeArrangements, AddressOf AddCode, AddressOf ChangeCode)
    End Sub

    ''' <summary>The arrangement window saves with DialogResult True; its code is then selected.</summary>
    Private Sub AddCode()
        Dim oArrangement As WorkFlowAddChargeArragement = ArrangementWindow("Add", "")
        If oArrangement.ShowDialog = True Then
            moTable.LoadGrid()
            moTable.SelectCode(oArrangement.txtCode.Text.Trim.ToUpper)
        End If
    End Sub

    Private Sub ChangeCode()
        moTable.Edit(ArrangementWindow("Modify", moTable.Cell("Code")), moTable.Cell("Code"))
    End Sub

    ''' <summary>
    ''' The arrangement window has no dialog control to call its AfterLoad, which loads the arrangement,
    ''' the completion actions and the charge codes, so it is called here before the window shows.
    ''' </summary>
    Private Function ArrangementWindow(ByVal sStatus As String, ByVal sCode As String) As WorkFlowAddChargeArragement
        Dim oArrangement As New WorkFlowAddChargeArragement(sStatus, sCode) With {.Owner = Me}
        CType(oArrangement, IDialog).AfterLoad()
        Return oArrangement
    End Function

End Class
