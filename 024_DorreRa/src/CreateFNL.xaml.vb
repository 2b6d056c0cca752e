Imports System.Data.OleDb

''' <summary>
''' Creates (or, given its id, updates) an FNL entry of a matter: the fees, outlay and VAT that the
''' ribbon's FNL group totals for the matter (GetFNLMatters), with its date, narrative, fee earner,
''' reference and notes. The account ledgers open it empty (ACLedgerPage.CreateFNL); an empty matter,
''' date or fee earner is the current matter's, today and the matter's fee earner. Save closes it with
''' True and leaves the new ledger entry's reference where the ledgers select it after their reload.
''' </summary>
Public Class CreateFNL

    Private ReadOnly mnID As Integer

    Public Sub New(ByVal nID As Integer, ByVal sMatter As String, ByVal sDate As String, ByVal sNarrative As String,
                   ByVal nFees As Decimal, ByVal nOutlay As Decimal, ByVal nVat As Decimal,
                   ByVal sFeeEarner As String, ByVal sReference As String, ByVal sNotes As String)
        InitializeComponent()
        mnID = nID
        txtMatter.Text = If(sMatter <> "", sMatter, Globals.oMainWindow.moCurrentMatter.MatterCode)
        dtDate.EditValue = If(IsDate(sDate), CDate(sDate), Date.Today)
        txtNarrative.Text = sNarrative
        txtFees.Text = nFees.ToString("0.00")
        txtOutlay.Text = nOutlay.ToString("0.00")
        txtVat.Text = nVat.ToString("0.00")
        txtFeeEarner.Text = If(sFeeEarner <> "", sFeeEarner, Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.Text)
        txtReference.Text = sReference
        txtNotes.Text = sNotes
        ShowTotal()
    End Sub

    Private Shared Function Amount(ByVal sText As String) As Decimal
        Return If(IsNumeric(sText), CDec(sText), 0D)
    End Function

    Private Sub ShowTotal() Handles txtFees.EditValueChanged, txtOutlay.EditValueChanged, txtVat.EditValueChanged
        If lblTotal Is Nothing Then Exit Sub
        lblTotal.Text = (Amount(txtFees.Text) + Amount(txtOutlay.Text) + Amount(txtVat.Text)).ToString("0.00")
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If txtMatter.Text.Trim = "" OrElse dtDate.EditValue Is Nothing OrElse Amount(lblTotal.Text) = 0 Then
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(Me, ResCode.GetResourceString("EnterAmount"), Title, MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            Exit Sub
        End If
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@ID", mnID),
                                                New OleDbParameter("@MatterCode", txtMatter.Text.Trim),
                                                New OleDbParameter("@Date", dtDate.EditValue.Value),
                                                New OleDbParameter("@Narrative", txtNarrative.Text.Trim),
                                                New OleDbParameter("@Fees", Amount(txtFees.Text)),
                                                New OleDbParameter("@Outlay", Amount(txtOutlay.Text)),
                                                New OleDbParameter("@Vat", Amount(txtVat.Text)),
                                                New OleDbParameter("@FeeEarner", txtFeeEarner.Text.Trim),
                                                New OleDbParameter("@Reference", txtReference.Text.Trim),
                                                New OleDbParameter("@Notes", txtNotes.Text.Trim),
                                                New OleDbParameter("@User", CurrentUser.msCurrentHandler)}
            Dim oRef As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CreateFNL"), oParams, True)
            If IsNumeric(oRef) Then
                ' Either ledger may have opened it; each selects its own shared reference after reloading.
                ACLedgerPage.oRefNumber = CInt(oRef)
                ACLedgerPageSAM4.oRefNumber = CInt(oRef)
            End If
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
