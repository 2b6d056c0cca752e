''' <summary>
''' A purchase bill posting ("B") of the ledgers without SAM4 (ACLedgerPage, ACLedgerPageSAM4 without
''' SAM4, CreditorsLedgerWindow, NominalLedgerDialog): the purchase bill window, whose lines open the
''' detail window of those ledgers (PurchaseBillDetailDialog2).
''' </summary>
Public Class BankDetailWindow
    Inherits PurchaseBillMaintenanceDialog

    Public Sub New(ByVal ds As DataSet)
        MyBase.New(ds)
    End Sub

    Protected Overrides Function NewDetailDialog(ByVal sPostingRef As String, ByVal sDate As String, ByVal sRef As String, ByVal sType As String, ByVal sOutlayCode As String,
                                                 ByVal sMatter As String, ByVal sMatterDetails As String, ByVal sVatCode As String, ByVal sGross As String, ByVal sVat As String, ByVal sNarrative As String) As Window
        Return New PurchaseBillDetailDialog2(sPostingRef, sDate, sRef, sType, sOutlayCode, sMatter, sMatterDetails, sVatCode, sGross, sVat, sNarrative)
    End Function

End Class
