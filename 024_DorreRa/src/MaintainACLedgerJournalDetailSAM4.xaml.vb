' Shows the details of one ledger journal posting, filled entirely in the constructor from strings
' the caller passes in. The type code selects a radio button and decides whether matter balances
' are looked up. For types that show balances, the first row of a billing query supplies the
' current balances, and one projected balance adds the gross value to a stored balance. Any
' failure while filling is logged and swallowed. The Close button and the Escape key both close
' the window.
Imports System.Windows
Imports System.Windows.Input

Public Class LedgerJournalDetailDialog

    Implements IDialog


#Region "Dialog Members"
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(ByVal value As Boolean)
            Me._Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' The interface members here are empty because this dialog holds no timers or window state,
    ''' and accepting or cancelling needs no extra work.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
#End Region
    Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strType As String, _
            ByVal StrOutlayCode As String, ByVal strMatter As String, ByVal strMatterDetails As String, _
            ByVal strGrossValue As String, ByVal strNarrative As String, ByVal strVatValue As String, ByVal strBranch As String)

        InitializeComponent()

        Try
            lblPostingRef.Text = strPostingReference
            lblDate.Text = strDate
            lblRef.Text = strRef


            ' Only "O", "C" and "F" pick their own button; any other code, including "N", "D" and
            ' "B", falls through to the office button.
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
            lblNarrative.Text = strNarrative.Trim()


            ' Positive values print as digits with two decimals, and negative values print in
            ' parentheses without a sign, so -12.5 becomes "(12.50)" and 1234.5 becomes "1234.50";
            ' there is no thousands separator.
            Dim stringformat As String = "########0.00;(########0.00)"
            ' An empty gross value is read as zero; any other non-numeric text throws and is
            ' caught below.
            lblValue.Text = System.Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue)).ToString(stringformat)

            ' Type "N" hides both the current and projected balance labels, and no query runs.
            If strType = "N" Then
                lblbill1.Visibility = Visibility.Collapsed
                lblbill2.Visibility = Visibility.Collapsed
                lbloutlay1.Visibility = Visibility.Collapsed
                lbloutlay2.Visibility = Visibility.Collapsed
                lblcurrent1.Visibility = Visibility.Collapsed
                lblcurrent2.Visibility = Visibility.Collapsed
                lblDeposit1.Visibility = Visibility.Collapsed
                lblDeposit2.Visibility = Visibility.Collapsed
            Else
                Dim dtb As New DataTable
                Dim dp() As System.Data.OleDb.OleDbParameter = _
                               {New System.Data.OleDb.OleDbParameter("@MatterCode", strMatter)}

                ' The matter code is the query's only parameter; when no row comes back, the
                ' balance labels keep their designed content.
                dtb = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetBillingDetails"), dp)

                If dtb.Rows.Count > 0 Then
                    lblbill1.Content = System.Convert.ToDouble(dtb.Rows(0).Item("BillingAc")).ToString(stringformat)
                    lbloutlay1.Content = System.Convert.ToDouble(dtb.Rows(0).Item("OutlayAc")).ToString(stringformat)
                    lblcurrent1.Content = System.Convert.ToDouble(dtb.Rows(0).Item("ClientAc")).ToString(stringformat)
                    lblDeposit1.Content = System.Convert.ToDouble(dtb.Rows(0).Item("ClientDepBal")).ToString(stringformat)

                    If strType = "C" Then
                        ' Each projected figure is the stored balance plus the gross value, so a
                        ' balance of 100.00 with a gross of -25 shows 75.00; only one of the four
                        ' projected labels is set for each type.
                        lblcurrent2.Content = (System.Convert.ToDouble(dtb.Rows(0).Item("ClientAc").ToString) + System.Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(stringformat)
                    ElseIf strType = "O" Then
                        lbloutlay2.Content = (System.Convert.ToDouble(dtb.Rows(0).Item("OutlayAc").ToString) + System.Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(stringformat)
                    ElseIf strType = "D" Or strType = "B" Then
                        lblbill2.Content = (System.Convert.ToDouble(dtb.Rows(0).Item("ClientDepBal").ToString) + System.Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(stringformat)
                    Else
                        lblDeposit2.Content = (System.Convert.ToDouble(dtb.Rows(0).Item("BillingAc").ToString) + System.Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(stringformat)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Because the error is caught here, a bad value or failed query leaves the later
            ' fields unfilled instead of stopping the dialog from opening.
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Private Sub MaintainACLedgerJournalDetailSAM4_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
