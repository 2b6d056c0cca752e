' Shows one ledger journal entry as a read-only WPF dialog: the posting reference, date,
' reference, matter, narrative and gross value arrive as strings, and the entry type selects one
' of the radio buttons. For most types the dialog also looks up the matter's billing, outlay,
' client and deposit balances and shows one of them with the gross value added. All of the work
' happens in the constructor. Errors during that work are logged, and the dialog still opens with
' whatever was filled in before the error. Only the Close button or Escape closes it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

#Region " Maintain AC Ledger Journal Detail "

Partial Public Class MaintainACLedgerJournalDetailDialog
    Implements IDialog

#Region " Constructors "

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strType As String, ByVal StrOutlayCode As String,
                   ByVal strMatter As String, ByVal strMatterDetails As String, ByVal strGrossValue As String, ByVal strNarrative As String, ByVal strVatValue As String,
                   ByVal strBranch As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Try
            Me.lblPostingRef.Content = strPostingReference
            Me.lblDate.Content = strDate
            Me.lblRef.Content = strRef
            ' Only "O", "C" and "F" have their own radio buttons, so any other code, including
            ' "N", "D" and "B", checks Office.
            If strType = "O" Then
                Me.rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                Me.rbtnClient.IsChecked = True
            ElseIf strType = "F" Then
                Me.rbtnFees.IsChecked = True
            Else
                Me.rbtnOffice.IsChecked = True
            End If
            Me.lblMatter.Content = strMatter
            Me.lblNarrative.Content = strNarrative.Trim

            ' Positive values show two decimals with no grouping, and negatives show in
            ' parentheses with no minus sign, so -12.5 becomes "(12.50)" and 0 becomes "0.00".
            Dim CURRENCY_FORMAT As String = "########0.00;(########0.00)"

            ' An empty gross value counts as 0. Non-numeric text throws, which skips everything
            ' below and leaves those labels as the designer set them.
            Me.lblValue.Content = Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue)).ToString(CURRENCY_FORMAT)

            '-- get matter funding Bill, Outlay and client balance code 
            If strType = "N" Then
                ' then this is the date entry update 
                Me.lblbill1.Visibility = Windows.Visibility.Collapsed
                ' Both the current (1) and adjusted (2) label of every balance are hidden, so type
                ' "N" never queries the database.
                Me.lblbill2.Visibility = Windows.Visibility.Collapsed
                Me.lbloutlay1.Visibility = Windows.Visibility.Collapsed
                Me.lbloutlay2.Visibility = Windows.Visibility.Collapsed
                Me.lblcurrent1.Visibility = Windows.Visibility.Collapsed
                Me.lblcurrent2.Visibility = Windows.Visibility.Collapsed
                Me.lblDeposit1.Visibility = Windows.Visibility.Collapsed
                Me.lblDeposit2.Visibility = Windows.Visibility.Collapsed
            Else
                Dim oDT As New DataTable
                Dim keys(0) As OleDb.OleDbParameter
                keys(0) = New OleDb.OleDbParameter("@MatterCode", strMatter)
                ' The matter code is the only parameter. Only the first row is read, and if there
                ' are no rows all balance labels keep their designer content.
                oDT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetBillingDetails"), keys)
                If oDT.Rows.Count > 0 Then
                    Me.lblbill1.Content = Convert.ToDouble(oDT.Rows(0)("BillingAc")).ToString(CURRENCY_FORMAT)
                    Me.lbloutlay1.Content = Convert.ToDouble(oDT.Rows(0)("OutlayAc")).ToString(CURRENCY_FORMAT)
                    Me.lblcurrent1.Content = Convert.ToDouble(oDT.Rows(0)("ClientAc")).ToString(CURRENCY_FORMAT)
                    Me.lblDeposit1.Content = Convert.ToDouble(oDT.Rows(0)("ClientDepBal")).ToString(CURRENCY_FORMAT)

                    ' Only one adjusted label gets a value, which is the balance plus the gross
                    ' value. For example, type "C" with ClientAc 100 and gross "-25.5" gives
                    ' "74.50". "D" and "B" adjust the deposit balance, while "F", "Office" and any
                    ' other code adjust the billing balance.
                    If strType = "C" Then
                        Me.lblcurrent2.Content = (Convert.ToDouble(oDT.Rows(0)("ClientAc").ToString) + Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(CURRENCY_FORMAT)
                    ElseIf strType = "O" Then
                        Me.lbloutlay2.Content = (Convert.ToDouble(oDT.Rows(0)("OutlayAc").ToString) + Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(CURRENCY_FORMAT)
                    ElseIf strType = "D" Or strType = "B" Then
                        Me.lblDeposit2.Content = (Convert.ToDouble(oDT.Rows(0)("ClientDepBal").ToString) + Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(CURRENCY_FORMAT)
                    Else
                        Me.lblbill2.Content = (Convert.ToDouble(oDT.Rows(0)("BillingAc").ToString) + Convert.ToDouble(If(strGrossValue = "", 0, strGrossValue))).ToString(CURRENCY_FORMAT)
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and not rethrown, so construction still completes.
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region " Methods "


    ''' <summary>
    ''' This dialog does nothing in AfterLoad, HandleAccepted, HandleCancel, KillMyTimers or
    ''' SaveWindowState.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' Backing field for Cancelled, which only the property reads or writes here.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


#End Region

#Region " Control Events "

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        ' Closes without changing Cancelled.
        Me.Close()
    End Sub


    Private Sub MaintainACLedgerJournalDetail_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog, and every other key is left unhandled.
        Select Case e.Key
            Case Key.Escape : ' trapping Esc/Enter will allow us to suppress the default Beep sound
                Me.Close()
        End Select
    End Sub

#End Region

End Class

#End Region
