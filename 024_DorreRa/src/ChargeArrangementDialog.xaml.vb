''' <summary>
''' The charge arrangements, opened from the Maintenance ribbon's Charge Arrangements with the master
''' name its rows are listed and deleted by. An arrangement, its bands and its charge codes are added
''' and changed in the charge arrangement window (WorkFlowAddChargeArragement).
''' </summary>
Public Class ChargeArrangementDialog

    Public Sub New(ByVal sMasterName As String)
        InitializeComponent()
        SetUp(sMasterName, gvChargeArrangements)
    End Sub

    ''' <summary>The arrangement window saves with DialogResult True; its code is then selected.</summary>
    Protected Overrides Sub AddCode()
        Dim oArrangement As WorkFlowAddChargeArragement = ArrangementWindow("Add", "")
        If oArrangement.ShowDialog = True Then
            LoadGrid()
            SelectCode(oArrangement.txtCode.Text.Trim.ToUpper)
        End If
    End Sub

    Protected Overrides Sub ChangeCode()
        Edit(ArrangementWindow("Modify", Cell("Code")), Cell("Code"))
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
