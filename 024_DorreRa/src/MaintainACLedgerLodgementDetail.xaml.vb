''' <summary>
''' Shows a read-only detail view of one ledger lodgement. The constructor copies the posting fields
''' into labels and checks one account-type radio button. It then loads the matter's current
''' balances through the GetBillingDetails query and shows what the affected balance would be once
''' the gross value is added. Any failure during loading is logged, and the dialog still opens with
''' whatever was filled. The IDialog members only hold the cancelled flag, and the dialog closes
''' through the Close button or Escape.
''' </summary>
Public Class LedgerLodgementDetailDialog

    Implements IDialog

    Public Sub New(ByVal strPostingReference As String, ByVal strDate As String, ByVal strRef As String, ByVal strType As String, ByVal StrOutlayCode As String, ByVal strMatter As String, ByVal strMatterDetails As String, ByVal strGrossValue As String, ByVal strNarrative As String, ByVal strVatValue As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            lblPostingRef.Content = strPostingReference
            lblDate.Content = strDate
            lblRef.Content = strRef

            ' The radio buttons cover only O, C and F, so any other code, including D, B and N,
            ' shows as Office.
            If strType = "O" Then
                ' Outlay Account 
                rbtnOutlay.IsChecked = True
            ElseIf strType = "C" Then
                ' Client account
                rbtnClient.IsChecked = True
            ElseIf strType = "F" Then
                ' Billing account 
                rbtnFees.IsChecked = True
            Else
                rbtnOffice.IsChecked = True
            End If

            lblMatter.Content = strMatter
            lblNarrative.Content = strNarrative
            ' Positive values show with two decimals and negatives in brackets without a sign, so
            ' -12.5 gives (12.50).
            Dim amntFormat As String = "########0.00;(########0.00)"
            lblValue.Content = Convert.ToDouble(strGrossValue).ToString(amntFormat)

            Dim Datatb As New DataTable
            Dim oParams() As OleDb.OleDbParameter
            ReDim oParams(0)
            oParams(0) = New OleDb.OleDbParameter("@MatterCode", strMatter)


            Datatb = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetBillingDetails"), oParams)
            ' With no row for the matter, every balance label keeps its designed content.
            If Datatb.Rows.Count > 0 Then


                lblbill1.Content = Convert.ToDouble(Datatb.Rows(0).Item("BillingAc")).ToString(amntFormat)
                lbloutlay1.Content = Convert.ToDouble(Datatb.Rows(0).Item("OutlayAc")).ToString(amntFormat)
                lblcurrent1.Content = Convert.ToDouble(Datatb.Rows(0).Item("ClientAc")).ToString(amntFormat)
                lblDeposit1.Content = Convert.ToDouble(Datatb.Rows(0).Item("ClientDepBal")).ToString(amntFormat)

                ' Type N shows current balances only, with no projected figure.
                If strType = "N" Then

                Else
                    If strType = "C" Then
                        ' ClientAc 100 with a gross value of 25.5 gives 125.50 in the projected
                        ' client column.
                        lblcurrent2.Content = (Convert.ToDouble(Datatb.Rows(0).Item("ClientAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(amntFormat)
                    ElseIf strType = "O" Then
                        lbloutlay2.Content = (Convert.ToDouble(Datatb.Rows(0).Item("OutlayAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(amntFormat)
                    ElseIf strType = "D" Or strType = "B" Then
                        lblDeposit2.Content = (Convert.ToDouble(Datatb.Rows(0).Item("ClientDepBal").ToString()) + Convert.ToDouble(strGrossValue)).ToString(amntFormat)
                    Else
                        lblbill2.Content = (Convert.ToDouble(Datatb.Rows(0).Item("BillingAc").ToString()) + Convert.ToDouble(strGrossValue)).ToString(amntFormat)
                    End If
                End If

            End If


        Catch ex As Exception
            ' The error is logged rather than rethrown, so the caller still receives a constructed
            ' dialog.
            Application.LogHandledError(ex)
        End Try

    End Sub


    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(ByVal value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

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

    Private Sub MaintainACLedgerLodgementDetail_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog the same way as the Close button.
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
