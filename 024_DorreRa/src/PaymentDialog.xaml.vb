Imports System.Data.OleDb

''' <summary>
''' A payment on the debt ledger of the current matter (DebtLedgerPage's Post Payment, and a payment
''' opened from the ledger): its date, amount, the bank it was paid into and a description. In "ADD"
''' mode it fills the payment that DebtCreatePostPayment has just made for it, and cancelling removes
''' that payment again; in any other mode it edits the payment. A revenue client's saved payment is
''' then allocated to the debt (DebtAllocationDialog).
''' </summary>
Public Class PaymentDialog

    Private ReadOnly moLedger As DebtLedgerPage
    Private ReadOnly mnPostingRef As Integer
    Private ReadOnly mbAdd As Boolean
    Private msBankCode As String = String.Empty

    Public Sub New(ByVal oLedger As DebtLedgerPage, ByVal sMatter As String, ByVal oPostingRef As Object, ByVal sMode As String)
        InitializeComponent()
        moLedger = oLedger
        mbAdd = (sMode = "ADD")
        If oPostingRef IsNot Nothing AndAlso IsNumeric(oPostingRef) Then mnPostingRef = CInt(oPostingRef)
        lblMatter.Text = sMatter
        PaymentDate.EditValue = Date.Today
        txtAmount.Text = "0.00"
        If Not mbAdd Then LoadPayment()
    End Sub

    Private Sub LoadPayment()
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@postref", mnPostingRef), New OleDbParameter("@type", "Payment")}
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment"), oParams)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
            Dim oRow As DataRow = dt.Rows(0)
            If dt.Columns.Contains("Date") AndAlso IsDate(oRow("Date")) Then PaymentDate.EditValue = CDate(oRow("Date"))
            If dt.Columns.Contains("Payment") AndAlso IsNumeric(oRow("Payment")) Then txtAmount.Text = CDec(oRow("Payment")).ToString("0.00")
            If dt.Columns.Contains("Description") Then txtDescription.Text = oRow("Description").ToString.Trim
            If dt.Columns.Contains("Bank") Then
                msBankCode = oRow("Bank").ToString.Trim
                txtBank.Text = msBankCode
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnBank_Click(sender As Object, e As RoutedEventArgs) Handles btnBank.Click
        Dim oSelect As New SelectBankDialog With {.Owner = Me}
        oSelect.ShowDialog()
        If Not oSelect.Cancelled AndAlso oSelect.SelectedBank IsNot Nothing Then
            msBankCode = oSelect.SelectedBank.Code
            txtBank.Text = oSelect.SelectedBank.Description
        End If
        oSelect.Dispose()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If Not IsNumeric(txtAmount.Text) OrElse CDec(txtAmount.Text) <= 0 OrElse PaymentDate.EditValue Is Nothing Then
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(Me, ResCode.GetResourceString("EnterAmount"), ResCode.GetResourceString("DebtLedger"), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            txtAmount.Focus()
            Exit Sub
        End If
        Try
            Dim nAmount As Decimal = CDec(txtAmount.Text)
            Dim oParams() As OleDbParameter = {New OleDbParameter("@Pref", mnPostingRef),
                                                New OleDbParameter("@date", PaymentDate.EditValue.Value),
                                                New OleDbParameter("@payment", nAmount),
                                                New OleDbParameter("@bank", msBankCode),
                                                New OleDbParameter("@mattercode", lblMatter.Text),
                                                New OleDbParameter("@description", txtDescription.Text.Trim),
                                                New OleDbParameter("@User", CurrentUser.msCurrentHandler)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtSpPostPayment"), oParams, True)

            If Globals.IsRevenueClient Then
                ' The payment can go to the debt and to its interest, the latter no further than the interest to date.
                Dim nInterest As Decimal = If(IsNumeric(moLedger.lbl_InterestToDate.Text), Math.Min(nAmount, CDec(moLedger.lbl_InterestToDate.Text)), 0D)
                Dim oAllocate As New DebtAllocationDialog(nAmount, nInterest, mnPostingRef) With {.Owner = Me}
                oAllocate.ShowDialog()
            End If

            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If mbAdd AndAlso DialogResult <> True Then
            Try
                Dim oParams() As OleDbParameter = {New OleDbParameter("@postref", mnPostingRef), New OleDbParameter("@IsRevenue", Globals.IsRevenueClient)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtLedgerDeleteCostingLedger"), oParams, True)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

End Class
