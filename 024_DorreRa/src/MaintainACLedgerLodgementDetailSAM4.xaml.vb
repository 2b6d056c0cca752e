' Shows one ledger lodgement posting in a read-only WPF dialog, alongside the matter's account
' balances before and after the posting's gross value is added. All the work happens in the
' constructor. It fills the posting labels and picks a radio button from the type code. It then
' loads the matter's balances through the named SQL statement "GetBillingDetails" and adds the
' gross value to the one balance the type code selects. The dialog closes from the close button or
' the Escape key, and most IDialog members do nothing.
Imports EvlaVelDocManagement.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input

Public Class LedgerLodgementDetailWindow
    Implements IDialog
    ''' <summary>
    ''' Backing field for Cancelled; nothing in this class writes it except the property setter.
    ''' </summary>
    Private _Cancelled As Boolean
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strType As String, ByVal StrOutlayCode As String, _
                  ByVal strMatter As String, ByVal strMatterDetails As String, ByVal strGrossValue As String, ByVal strNarrative As String, ByVal strVatValue As String)


        InitializeComponent()
        ' Any failure is logged and swallowed so the window still opens, and labels filled before
        ' the failing step keep their values.
        Try
            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef
            ' O, C and F select Outlay, Client and Fees, and every other code, including an empty
            ' one, selects Office.
            If strType = "O" Then
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                rbtnClient.IsChecked = True
            ElseIf strType = "F" Then
                rbtnFees.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If
            lblMatter.Text = strMatter
            lblNarrative.Text = strNarrative
            ' Positive amounts show two decimals, e.g. 1234.5 becomes 1234.50, and negatives go in
            ' parentheses, e.g. -12.5 becomes (12.50).
            Dim strstandard = "########0.00;(########0.00)"
            lblValue.Text = Convert.ToDouble(strGrossValue).ToString(strstandard)

            Dim dt As New DataTable
            Dim SQLparams(0) As OleDbParameter
            SQLparams(0) = New OleDbParameter("@MatterCode", strMatter)

            dt = moKHD.FillDataTableWithoutTransaction(
                ResCode.GetSQLStatement("GetBillingDetails"), SQLparams)

            ' Only the first returned row is used, and with no rows every balance label is left
            ' unset.
            If dt.Rows.Count > 0 Then
                lblbill1.Content = Convert.ToDouble(dt.Rows(0)("BillingAc")).ToString(strstandard)
                lbloutlay1.Content = Convert.ToDouble(dt.Rows(0)("OutlayAc")).ToString(strstandard)
                lblcurrent1.Content = Convert.ToDouble(dt.Rows(0)("ClientAc")).ToString(strstandard)
                lblDeposit1.Content = Convert.ToDouble(dt.Rows(0)("ClientDepBal")).ToString(strstandard)

                ' N adds nothing, C updates client, O outlay, D or B deposit, and anything else
                ' (including F) billing; e.g. ClientAc 100 with gross 25.5 and type C shows
                ' 125.50.
                If strType = "N" Then
                ElseIf strType = "C" Then
                    lblcurrent2.Content = (Convert.ToDouble(dt.Rows(0).Item("ClientAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strstandard)
                ElseIf strType = "O" Then
                    lbloutlay2.Content = (Convert.ToDouble(dt.Rows(0).Item("OutlayAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strstandard)
                ElseIf strType = "D" Or strType = "B" Then
                    lblDeposit2.Content = (Convert.ToDouble(dt.Rows(0).Item("ClientDepBal").ToString) + Convert.ToDouble(strGrossValue)).ToString(strstandard)
                Else
                    lblbill2.Content = (Convert.ToDouble(dt.Rows(0).Item("BillingAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(strstandard)
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub MaintainACLedgerLodgementDetailSAM4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub
End Class
