' A WPF dialog that posts a new costs entry to the current matter's debt ledger, or edits an
' existing one when it is built with a non-zero posting reference. The constructor fills the fee
' lookup, sets defaults and, for an existing posting, restores the stored row, including the
' claim-system fee code, payment method and bounced flag. Picking a fee copies its description,
' amount, client charge and code into the form and into sSelectedCode. Saving runs an update for
' existing postings, or an insert plus, when the claim system is on, a revenue diary entry. The
' pay-costs checkbox switches the title and the bounced checkbox's visibility.
Imports System.Windows
Imports System.Windows.Input

Public Class DebtLedgerPostCostsDialog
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

    ''' <summary>
    ''' Zero means a new posting. Any other value makes the constructor load that posting and makes
    ''' btn_Save_Click run the update statement instead of the insert.
    ''' </summary>
    Private _PostingRef As Integer
    ''' <summary>
    ''' Starts True and is reset to True each time the client charge box loses focus, so only the
    ''' first click afterwards selects all of its text.
    ''' </summary>
    Private _GotFocus As Boolean = True
    'This variable will store the currently selected code!!!
    Public sSelectedCode As String = String.Empty

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' With the default postref of 0 the dialog opens blank, with zero amounts and today's date.
    ''' </summary>
    Public Sub New(Optional ByVal postref As Integer = 0)
        ' This call is required by the designer.
        InitializeComponent()
        ' The lookup gets its fee rows here, before its EditValue is assigned below.
        LoadCombo()
        ' Add any initialization after the InitializeComponent() call.
        txt_clientcharge.Text = "0.00"
        txt_costs.Text = "0.00"
        LookupCosts.EditValue = ""
        CostsDate.EditValue = DateTime.Now.ToString()
        lbl_mattercode.Content = Globals.oMainWindow.moCurrentMatter.MatterCode
        _PostingRef = postref
        ' Stays hidden until pay costs is checked, through chkPayCosts_Changed or SetPayCosts.
        chkBounced.Visibility = Visibility.Hidden
        If Globals.ClaimSystemEnabled Then
            chkPayCosts.Visibility = Visibility.Visible
        Else
            chkPayCosts.Visibility = Visibility.Hidden
        End If
        If postref <> 0 Then
            Dim costsParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
            {
                New OleDb.OleDbParameter("@postref", postref),
                New OleDb.OleDbParameter("@type", "Costs")
            }
            Dim costsTable As New DataTable()
            costsTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment2"), costsParams)
            ' Rows.Count is used as a Boolean, so with no matching row the form keeps the defaults
            ' set above.
            If costsTable.Rows.Count Then
                LookupCosts.Text = costsTable.Rows(0).Item("COST")
                ' The stored fee code is used only when the claim system is on and the column
                ' exists, is not null and is not empty. Otherwise sSelectedCode stays empty and
                ' the lookup is cleared.
                If Globals.ClaimSystemEnabled AndAlso costsTable.Columns.Contains("CourtFeeCode") AndAlso Not IsDBNull(costsTable.Rows(0).Item("CourtFeeCode")) AndAlso Not String.IsNullOrEmpty(costsTable.Rows(0).Item("CourtFeeCode")) Then
                    sSelectedCode = costsTable.Rows(0).Item("CourtFeeCode").Trim
                End If
                LookupCosts.EditValue = sSelectedCode
                ' An empty stored date leaves the default of now in place.
                If Not String.IsNullOrEmpty(costsTable.Rows(0).Item("Date").ToString) Then
                    CostsDate.EditValue = costsTable.Rows(0).Item("Date").ToString
                End If

                ' These fields are set after the lookup so the stored amount and description
                ' replace anything the fee selection filled in.
                txt_costs.Text = costsTable.Rows(0).Item("COST")
                txt_description.Text = costsTable.Rows(0).Item("DESCRIPTION").Trim
                ' "C" marks a cost charged to the client, and only then is the stored charge
                ' restored.
                If costsTable.Rows(0).Item("TimeOrCharge") = "C" Then
                    chk_charge.IsChecked = True
                    txt_clientcharge.EditValue = costsTable.Rows(0).Item("Charge")
                Else
                    ' Undoes the fee defaults that selecting the stored fee above filled in.
                    chk_charge.IsChecked = False
                    txt_clientcharge.Text = "0.00"
                End If
                If Globals.ClaimSystemEnabled Then
                    'Load Cost Code!
                    If costsTable.Columns.Contains("CourtFeeCode") AndAlso Not IsDBNull(costsTable.Rows(0).Item("CourtFeeCode")) AndAlso Not String.IsNullOrEmpty(costsTable.Rows(0).Item("CourtFeeCode")) Then
                        lblSelectedCosts.Content = sSelectedCode
                        If costsTable.Columns.Contains("CourtFeeCodeDesc") AndAlso Not IsDBNull(costsTable.Rows(0).Item("CourtFeeCodeDesc")) AndAlso Not String.IsNullOrEmpty(costsTable.Rows(0).Item("CourtFeeCodeDesc")) Then
                            lblSelectedCosts.Content += " - " + costsTable.Rows(0).Item("CourtFeeCodeDesc").Trim
                        End If
                    End If
                    'Load Payment Method
                    If costsTable.Columns.Contains("PaymentMethod") AndAlso Not IsDBNull(costsTable.Rows(0).Item("PaymentMethod")) AndAlso Not String.IsNullOrEmpty(costsTable.Rows(0).Item("PaymentMethod")) Then
                        ' "Receipt" maps to pay costs and any other non-empty value to plain
                        ' costs. SetPayCosts also shows or hides the bounced checkbox.
                        If costsTable.Rows(0).Item("PaymentMethod").Trim = "Receipt" Then
                            Me.SetPayCosts(True)
                        Else
                            Me.SetPayCosts(False)
                        End If
                    End If
                    'Load Bounced Payment
                    If costsTable.Columns.Contains("Bounced") AndAlso Not IsDBNull(costsTable.Rows(0).Item("Bounced")) AndAlso Not String.IsNullOrEmpty(costsTable.Rows(0).Item("Bounced")) Then
                        ' Bounced is ticked only when paying costs and the stored bounced value
                        ' differs from the cost. For example, Bounced 0 with COST 50 ticks it,
                        ' while Bounced 50 with COST 50 does not.
                        If Me.chkPayCosts.IsChecked And Convert.ToDecimal(costsTable.Rows(0).Item("Bounced")) <> Convert.ToDecimal(costsTable.Rows(0).Item("COST")) Then
                            Me.chkBounced.IsChecked = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' KillMyTimers has no body in this class, so closing does no extra cleanup here.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_Save_Click(sender As Object, e As RoutedEventArgs) Handles btn_Save.Click
        'If there is no code selected and the costs field contains a positive decimal value
        If String.IsNullOrEmpty(sSelectedCode) And Globals.ClaimSystemEnabled Then
            Dim lstButtons As New List(Of String)
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CostsNoCodeSelected"), ResCode.GetResourceString("DebtLedger"), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            lstButtons = Nothing
            txt_costs.Focus()
            Exit Sub
        End If
        Try
            ' An existing posting is updated in place, and no revenue diary entry is written for
            ' it.
            If _PostingRef <> 0 Then
                Dim UpdateDeleteParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                {
                    New OleDb.OleDbParameter("@postref", _PostingRef),
                    New OleDb.OleDbParameter("@function", "Update"),
                    New OleDb.OleDbParameter("@type", IIf(chkPayCosts.IsChecked, "PayCosts", "Costs")),
                    New OleDb.OleDbParameter("@date", If(CostsDate.EditValue Is Nothing, DBNull.Value, Convert.ToDateTime(CostsDate.EditValue))),
                    New OleDb.OleDbParameter("@description", txt_description.Text),
                    New OleDb.OleDbParameter("@cost", Convert.ToDecimal(txt_costs.Text)),
                    New OleDb.OleDbParameter("@mattercode", lbl_mattercode.Content),
                    New OleDb.OleDbParameter("@feeearner", Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.Text),
                    New OleDb.OleDbParameter("@rate", 0),
                    New OleDb.OleDbParameter("@chargevalue", Convert.ToDecimal(txt_clientcharge.Text)),
                    New OleDb.OleDbParameter("@timeorcharge", IIf(chk_charge.IsChecked, "C", "")),
                    New OleDb.OleDbParameter("@time", 0),
                    New OleDb.OleDbParameter("@CourtFeeCode", sSelectedCode),
                    New OleDb.OleDbParameter("@Bounced", IIf(chkBounced.IsChecked AndAlso chkPayCosts.IsChecked, 1, 0))
                }
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtLedgerUpdateDeleteCosting2"), UpdateDeleteParams, True)
            Else
                Dim Params As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                    {
                        New OleDb.OleDbParameter("@date", If(CostsDate.EditValue Is Nothing, DBNull.Value, Convert.ToDateTime(CostsDate.EditValue))),
                        New OleDb.OleDbParameter("@mattercode", lbl_mattercode.Content),
                        New OleDb.OleDbParameter("@description", txt_description.Text),
                        New OleDb.OleDbParameter("@costs", Convert.ToDecimal(txt_costs.Text)),
                        New OleDb.OleDbParameter("@entryby", ""),
                        New OleDb.OleDbParameter("@feeearner", Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.Text),
                        New OleDb.OleDbParameter("@rate", 0),
                        New OleDb.OleDbParameter("@chargevalue", Convert.ToDecimal(txt_clientcharge.Text)),
                        New OleDb.OleDbParameter("@timeorcharge", IIf(chk_charge.IsChecked, "C", "")),
                        New OleDb.OleDbParameter("@time", 0),
                        New OleDb.OleDbParameter("@CourtFeeCode", sSelectedCode),
                        New OleDb.OleDbParameter("@Type", IIf(chkPayCosts.IsChecked, "PayCosts", "Costs")),
                        New OleDb.OleDbParameter("@Bounced", IIf(chkBounced.IsChecked AndAlso chkPayCosts.IsChecked, 1, 0))
                    }
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtSpPostCosts2"), Params, True)
                'Added Revenue stuff
                If Globals.ClaimSystemEnabled Then
                    Dim RevParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                    {
                        New OleDb.OleDbParameter("@CASECODE", lbl_mattercode.Content),
                        New OleDb.OleDbParameter("@value", Convert.ToDecimal(IIf(txt_costs.Text = "", 0, txt_costs.Text))),
                        New OleDb.OleDbParameter("@principal", "0"),
                        New OleDb.OleDbParameter("@intrest", "0"),
                        New OleDb.OleDbParameter("@From", "Cost"),
                        New OleDb.OleDbParameter("@DebtDescription", txt_description.Text),
                        New OleDb.OleDbParameter("@TimeEntryId", 0)}

                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("RevenueInsertintoDiary"), RevParams, True)
                End If
            End If
            ' DialogResult is set to True only after every statement above has run without an
            ' exception.
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LookupCosts_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles LookupCosts.SelectedIndexChanged
        Try
            ' SelectedItems(0) is the row chosen from the DebtFetchCourtFee table, and its columns
            ' fill the form.
            If LookupCosts.SelectedItems IsNot Nothing And LookupCosts.SelectedItems.Count > 0 Then
                txt_description.Text = LookupCosts.SelectedItems(0)("Description").ToString.Trim
                ' The amount comes from the lookup's display text, which is the Value column set
                ' in LoadCombo.
                txt_costs.Text = LookupCosts.Text
                txt_clientcharge.Text = LookupCosts.SelectedItems(0)("CLIENTVALUE")
                ' A ChargeClient value of 1 ticks the charge box, and any other value clears it.
                chk_charge.IsChecked = CBool(LookupCosts.SelectedItems(0)("ChargeClient") = 1)
                'Code Integration (Cost Code!!!)
                If String.IsNullOrEmpty(LookupCosts.SelectedItems(0)("Code").ToString.Trim) Then
                    lblSelectedCosts.Content = "None"
                    sSelectedCode = String.Empty
                Else
                    ' The label reads "code - description", or just the code when the description
                    ' is blank.
                    lblSelectedCosts.Content = LookupCosts.SelectedItems(0)("Code").Trim
                    If Not String.IsNullOrEmpty(LookupCosts.SelectedItems(0)("Description").Trim) Then
                        lblSelectedCosts.Content += " - " + LookupCosts.SelectedItems(0)("Description").Trim
                    End If
                    sSelectedCode = LookupCosts.SelectedItems(0)("Code").Trim
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub txt_costs_LostFocus(sender As Object, e As RoutedEventArgs) Handles txt_costs.LostFocus
        Try
            ' A length of zero counts as False, so empty text becomes "0.00".
            If txt_costs.Text.Length Then
                ' This rounds to two places. For example, "7" becomes "7.00". Non-numeric text
                ' throws, is logged, and is left unchanged.
                Dim dblAmt As Decimal = CDec(Format(Convert.ToDecimal(txt_costs.Text), "0.00"))
                txt_costs.Text = System.Convert.ToString(dblAmt)
            Else
                txt_costs.Text = "0.00"
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txt_clientcharge_LostFocus(sender As Object, e As RoutedEventArgs) Handles txt_clientcharge.LostFocus
        Try
            ' Uses the same two-decimal normalising as txt_costs_LostFocus.
            If txt_clientcharge.Text.Length Then
                Dim dblAmt As Decimal = CDec(Format(Convert.ToDecimal(txt_clientcharge.Text), "0.00"))
                txt_clientcharge.Text = System.Convert.ToString(dblAmt)
            Else
                txt_clientcharge.Text = "0.00"
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' This runs even when the conversion failed, so the next click into the box selects all of
        ' its text again.
        _GotFocus = True
    End Sub

    Private Sub txt_clientcharge_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles txt_clientcharge.PreviewMouseLeftButtonUp
        ' The first click after focus returns selects the whole amount so it can be overtyped.
        ' Later clicks keep a full selection if there is one, or otherwise leave only the caret.
        If _GotFocus Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False ' no more auto select
        Else
            If TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0 Then
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            Else
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0
            End If
        End If
    End Sub


    Private Sub MaintainDebtLedgerPostCosts_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes without setting DialogResult, the same as the window's own close box.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub chkPayCosts_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkPayCosts.Checked, chkPayCosts.Unchecked
        ' The title tells the user which kind of entry will be saved. Save sends "PayCosts" or
        ' "Costs" from this same checkbox.
        If chkPayCosts.IsChecked Then
            chkBounced.Visibility = Visibility.Visible
            Me.Title = "Pay Costs"
        Else
            chkBounced.Visibility = Visibility.Hidden
            Me.Title = "Post Costs"
        End If
    End Sub

    ''' <summary>
    ''' A failed fetch is logged and leaves the lookup empty, so no fee can be picked and
    ''' claim-system saves stay blocked.
    ''' </summary>
    Private Sub LoadCombo()
        Try
            LookupCosts.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtFetchCourtFee"))
            LookupCosts.DisplayMember = "Value"
            LookupCosts.ValueMember = "Code"
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing IsChecked here also raises Checked or Unchecked, so chkPayCosts_Changed updates the
    ''' title too.
    ''' </summary>
    Public Sub SetPayCosts(ByVal State As Boolean)
        If State Then
            chkPayCosts.IsChecked = True
            chkBounced.Visibility = Visibility.Visible
        Else
            chkPayCosts.IsChecked = False
            chkBounced.Visibility = Visibility.Hidden
        End If
    End Sub


End Class
