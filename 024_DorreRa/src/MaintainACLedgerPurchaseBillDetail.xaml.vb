' Shows a read-only summary of one purchase bill posting, along with the matter's account balances
' before and after that posting. The constructor fills the labels from its string arguments and
' selects a radio button from the type code. It then runs the "GetBillingDetails" statement for
' the matter, formats four balances, and adds the gross value to one of them as a projected
' figure. Any exception during loading is logged and swallowed, so the dialog still opens. The
' Close button or Escape closes it, and most IDialog members do nothing.
Imports System.Windows.Input

Public Class PurchaseBillDetailDialog2

    Implements IDialog

    Private _Cancelled As Boolean

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strType As String, ByVal StrOutlayCode As String, ByVal strMatter As String, ByVal strMatterDetails As String, ByVal strVatCode As String, ByVal strGrossValue As String, ByVal strVatValue As String, ByVal strNarrative As String)
        ' This call is required by the designer.
        InitializeComponent()

        Try
            lblPostingRef.Content = strPostingReference
            lblDate.Content = strDate
            lblRef.Content = strRef

            ' Any type code other than "O" or "C", including "N", "D" and "B", selects the Office
            ' button.
            If strType = "O" Then
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                rbtnClient.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If

            lblMatter.Content = strMatter
            lblVatCode.Content = strVatCode
            lblVatValue.Content = strVatValue
            lblNarrative.Content = strNarrative
            lblGrossValue.Content = strGrossValue

            'Add code to get balances
            Dim DT As New DataTable
            Dim strSQL As String
            Dim params(0) As System.Data.OleDb.OleDbParameter
            ' OleDb binds parameters by position, so the one placeholder in the fetched statement
            ' receives strMatter.
            params(0) = New System.Data.OleDb.OleDbParameter("@MatterCode", strMatter)
            strSQL = ResCode.GetSQLStatement("GetBillingDetails")
            DT = DBCode.moKHD.FillDataTableWithoutTransaction(strSQL, params)

            ' Only the first row is read; with no rows, every balance label keeps its designer
            ' content.
            If DT.Rows.Count > 0 Then
                ' Positive values show two decimals and negatives are wrapped in brackets, for
                ' example 1234.5 gives "1234.50" and -12.3 gives "(12.30)".
                Dim fmt As String = "########0.00;(########0.00)"

                lblbill1.Content = Convert.ToDouble(DT.Rows(0).Item("BillingAc")).ToString(fmt)
                lbloutlay1.Content = Convert.ToDouble(DT.Rows(0).Item("OutlayAc")).ToString(fmt)
                lblcurrent1.Content = Convert.ToDouble(DT.Rows(0).Item("ClientAc")).ToString(fmt)
                lblDeposit1.Content = Convert.ToDouble(DT.Rows(0).Item("ClientDepBal")).ToString(fmt)

                ' With type "N" only the current balances are shown, and no projected figure is
                ' filled.
                If strType <> "N" Then
                    If strType = "C" Then
                        lblcurrent2.Content = (Convert.ToDouble(DT.Rows(0).Item("ClientAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(fmt)
                    ElseIf strType = "O" Then
                        lbloutlay2.Content = (Convert.ToDouble(DT.Rows(0).Item("OutlayAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(fmt)
                    ElseIf strType = "D" Or strType = "B" Then
                        lblbill2.Content = (Convert.ToDouble(DT.Rows(0).Item("ClientDepBal").ToString) + Convert.ToDouble(strGrossValue)).ToString(fmt)
                    Else
                        lblDeposit2.Content = (Convert.ToDouble(DT.Rows(0).Item("BillingAc").ToString) + Convert.ToDouble(strGrossValue)).ToString(fmt)
                    End If
                End If
            End If
        Catch err As System.Exception
            ' Labels set before the failure keep their values, and the remaining labels stay
            ' unchanged.
            Application.LogHandledError(err)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'Do Nothing
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'Do Nothing
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes the window the same way the Close button does.
    ''' </summary>
    Private Sub MaintainACLedgerPurchaseBillDetail_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If

    End Sub

End Class
