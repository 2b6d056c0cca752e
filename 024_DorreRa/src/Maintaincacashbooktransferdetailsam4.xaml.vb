' Shows a read-only window with the details of one bank transfer posting, filled from strings
' passed to the constructor. It also runs a parameterized query for the matter's billing, outlay,
' client and deposit balances, and shows the first row returned in the same number format as the
' gross value. The IDialog members have empty bodies. The Close button and the Escape key both
' close the window.
Imports System.Data.OleDb

Public Class BankTransferDetailDialog
    Inherits System.Windows.Window
    Implements IDialog

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, _
                   ByVal strRef As String, ByVal strType As String, ByVal StrOutlayCode As String, _
                   ByVal strMatter As String, ByVal strMatterDetails As String, ByVal strGrossValue As String, ByVal strNarrative As String, ByVal strVatValue As String, ByVal strFEE As String)

        ' This call is required by the designer.
        InitializeComponent()

        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 550, 370)

        Try
            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef
            lblFE.Text = strFEE
            ' Type codes map to radio buttons. Any value other than O, C or D, including an empty
            ' string, selects Office.
            If strType = "O" Then
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                rbtnClient.IsChecked = True
            ElseIf strType = "D" Then
                rbtnDebetor.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If
            lblMatter.Text = strMatter

            lNarrative.Text = strNarrative
            ' Positive values show two decimals. Negatives show in parentheses with no minus sign,
            ' so -12.5 becomes (12.50). Zero shows as 0.00.
            Dim strFormat As String = "########0.00;(########0.00)"

            lblValue.Text = Convert.ToDouble(strGrossValue).ToString(strFormat)

            Dim dtBill As New DataTable
            Dim oParams(0) As OleDbParameter
            oParams(0) = New OleDbParameter("@MatterCode", strMatter)
            dtBill = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetBillingDetails"), oParams)
            ' With no matching row, the balance labels keep their designer defaults. Rows after
            ' the first are ignored.
            If dtBill.Rows.Count > 0 Then
                lblbill1.Content = Convert.ToDouble(dtBill.Rows(0).Item("BillingAc")).ToString(strFormat)
                lbloutlay1.Content = Convert.ToDouble(dtBill.Rows(0).Item("OutlayAc")).ToString(strFormat)
                lblcurrent1.Content = Convert.ToDouble(dtBill.Rows(0).Item("ClientAc")).ToString(strFormat)
                lblDeposit1.Content = Convert.ToDouble(dtBill.Rows(0).Item("ClientDepBal")).ToString(strFormat)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' Insert code required on object creation below this point.
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click

        Me.Close()

    End Sub

    Private Sub MaintainACLedgerBankTransferDetailSAM4_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown

        ' Escape closes the window just as the Close button does.
        If e.Key = System.Windows.Input.Key.Escape Then

            Me.Close()

        End If

    End Sub

End Class
