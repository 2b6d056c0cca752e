' Dialog for entering or editing one interest posting on a debt ledger. It reads an existing
' posting when given a nonzero reference, and recomputes interest whenever the rate, period, dates
' or amount change. The figure is amount × days × daily rate ÷ 100, rounded to two places. The
' rate box always ends in "%", and the calculations strip that last character before parsing. Save
' checks the period and the date order, then sends all fields to one stored statement and closes
' the window with a true result.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class PostInterestDialog
    Inherits Window
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    ''' <summary>
    ''' Set back to True by each LostFocus handler, so the first click after the user returns to a
    ''' text box selects all of its text.
    ''' </summary>
    Dim _GotFocus As Boolean = True
    Dim _PostingRef As Integer = 0

    ''' <summary>
    ''' With a nonzero reference, only the first returned row fills the fields. Empty date columns
    ''' leave the date pickers unset.
    ''' </summary>
    Sub New(Optional ByVal postref As Integer = 0)
        ' This call is required by the designer.
        InitializeComponent()
        comboPeriod.Items.Add("Yearly")
        comboPeriod.Items.Add("Monthly")
        comboPeriod.Items.Add("Weekly")
        comboPeriod.Items.Add("Daily")
        txt_rate.Text = "0.0000%"
        txt_amt.Text = "0.00"
        txt_interest.Text = "0.00"

        ' Kept so that the later save targets the same posting that was loaded here.
        _PostingRef = postref
        If postref <> 0 Then
            Dim params As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@postref", postref), New OleDb.OleDbParameter("@type", "Interest")}
            Dim dt As New DataTable()
            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment"), params)
            If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then

                If Not String.IsNullOrEmpty(dt.Rows(0).Item("FROMDATE").ToString) Then
                    DateFrom.EditValue = CDate(dt.Rows(0).Item("FROMDATE").ToString())
                End If
                If Not String.IsNullOrEmpty(dt.Rows(0).Item("TODATE").ToString) Then
                    DateTo.EditValue = CDate(dt.Rows(0).Item("TODATE").ToString)
                End If

                comboPeriod.EditValue = dt.Rows(0).Item("TYPE")
                txt_rate.Text = dt.Rows(0).Item("RATE").ToString & "%"
                txt_amt.Text = dt.Rows(0).Item("AMOUNT")
                txt_Description.Text = dt.Rows(0).Item("DESCRIPTION").ToString.Trim
                txt_interest.Text = dt.Rows(0).Item("INTEREST")
            End If
        End If

        ' The amount and interest boxes share the rate box's click-selection handler, so all three
        ' behave alike.
        AddHandler txt_amt.PreviewMouseLeftButtonUp, AddressOf txt_rate_PreviewMouseLeftButtonUp
        AddHandler txt_interest.PreviewMouseLeftButtonUp, AddressOf txt_rate_PreviewMouseLeftButtonUp
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Closing always calls KillMyTimers, which has no body in this class.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Normalises the rate to four decimals plus "%". For example, "5" is formatted to "5.0000",
    ''' converted to a Decimal that keeps that scale, and shown as "5.0000%".
    ''' </summary>
    Private Sub txt_rate_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txt_rate.LostFocus
        Try
            ' A nonzero length counts as True here. An empty box becomes "0.0000" and then gets
            ' its "%" below.
            If txt_rate.Text.Length Then
                Dim rated As Decimal = Format(Convert.ToDecimal(txt_rate.Text.Trim("%"c)), "0.0000")
                txt_rate.Text = Convert.ToString(rated)
            Else
                txt_rate.Text = "0.0000"
            End If

            ' Adding the sign here keeps the invariant that the calculations rely on when they
            ' drop the last character.
            If txt_rate.Text.Contains("%") = False Then txt_rate.Text = txt_rate.Text & "%"
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        _GotFocus = True
        CalInterest()
    End Sub

    ''' <summary>
    ''' Repeats CalInterest's formula, but only when every input is present. A blank amount is reset
    ''' to "0.00" without a recalculation.
    ''' </summary>
    Private Sub txt_amt_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txt_amt.LostFocus
        Try
            If txt_amt.Text.Trim.Length = 0 Then
                txt_amt.Text = "0.00"
            Else
                If Not (comboPeriod.EditValue = "" Or txt_rate.Text = "" Or DateFrom.EditValue Is Nothing Or DateTo.EditValue Is Nothing Or txt_amt.Text = "") Then
                    Dim numberofdays As Integer = 0
                    Dim rated As Decimal
                    Select Case comboPeriod.EditValue
                        Case "Monthly"
                            ' Daily rate = period rate ÷ days in period. For example, 3% monthly
                            ' is 3 ÷ 30 = 0.1% per day.
                            rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 30)
                        Case "Yearly"
                            rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 365)
                        Case "Weekly"
                            rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 7)
                        Case "Daily"
                            ' Daily uses Convert rather than Val, so text that is not a number
                            ' throws and is logged by the Catch.
                            rated = Convert.ToDecimal(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1))
                    End Select

                    ' Whole days from the From date to the To date. A reversed range gives a
                    ' negative count, and so a negative interest.
                    numberofdays = DateDiff(DateInterval.Day, System.Convert.ToDateTime(DateFrom.EditValue), System.Convert.ToDateTime(DateTo.EditValue))
                    ' Example: amount 1000, 5% yearly, 73 days gives 1000 × 73 × (5 ÷ 365 ÷ 100) =
                    ' 10.00.
                    txt_interest.Text = Convert.ToString(Math.Round(Val(txt_amt.Text) * numberofdays * CDbl(Decimal.Divide(rated, 100)), 2))
                End If
            End If
            _GotFocus = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user override the computed interest. The value is reformatted to two decimals and
    ''' saved exactly as shown.
    ''' </summary>
    Private Sub txt_interest_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txt_interest.LostFocus
        Try
            If txt_interest.Text.Length Then
                Dim interest As Decimal = Format(Convert.ToDecimal(txt_interest.Text), "0.00")
                txt_interest.Text = Convert.ToString(interest)
            Else
                txt_interest.Text = "0.00"
            End If
            _GotFocus = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The period must be chosen first. After that, the save goes ahead only if the error label is
    ''' empty.
    ''' </summary>
    Private Sub btn_save_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_save.Click
        Try
            Dim datefromstring As String
            Dim datetostring As String
            If comboPeriod.EditValue = "" Then
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectPeriod"), ResCode.GetResourceString("DebtLedgerPostInterest"), MessageDialog.IconType.Information, New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                Return
            End If
            If DateTo.EditValue IsNot Nothing Then
                ' The From/To comparison runs only when the string form of MaximumDate is not 22
                ' characters long. Otherwise the label keeps whatever value it had before.
                If DateTo.MaximumDate.ToString.Count() <> 22 Then
                    If DateFrom.EditValue > DateTo.EditValue Then
                        lblErrorMessage.Content = ResCode.GetResourceString("ToDate")
                    Else
                        lblErrorMessage.Content = ""
                    End If
                End If
            End If

            ' The label may also have been set by DateTo_EditValueChanged, so a stale message
            ' blocks saving until the dates are changed again.
            If lblErrorMessage.Content.ToString.Trim = "" Then
                If DateFrom.EditValue Is Nothing Then
                    datefromstring = ""
                Else
                    ' Dates are sent as yyyyMMdd strings, or as empty strings when unset.
                    datefromstring = System.Convert.ToDateTime(DateFrom.EditValue).ToString("yyyyMMdd")
                End If
                If DateTo.EditValue Is Nothing Then
                    datetostring = ""
                Else
                    datetostring = System.Convert.ToDateTime(DateTo.EditValue).ToString("yyyyMMdd")
                End If
                ' The rate goes out without its trailing "%". The interest is the box's current
                ' text, which may be a manual override, and @date is today's date.
                Dim params As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@date", Date.Today),
                                                     New OleDb.OleDbParameter("@Pref", _PostingRef),
                                                     New OleDb.OleDbParameter("@rate", Convert.ToDecimal(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1))),
                                                     New OleDb.OleDbParameter("@rateperiod", comboPeriod.EditValue),
                                                     New OleDb.OleDbParameter("@Fromdate", datefromstring),
                                                     New OleDb.OleDbParameter("@todate", datetostring),
                                                     New OleDb.OleDbParameter("@interest", Convert.ToDecimal(txt_interest.Text)),
                                                     New OleDb.OleDbParameter("@rateamt", Convert.ToDecimal(txt_amt.Text)),
                                                     New OleDb.OleDbParameter("@mattercode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                                                     New OleDb.OleDbParameter("@description", txt_Description.Text.Trim),
                                                     New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler)}
                ' Only after this statement succeeds does the dialog report True and close. An
                ' exception is logged and the window stays open.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtSpPostInterest"), params, True)
                Me.DialogResult = True
                Me.Close()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_cancel.Click
        ' A false DialogResult tells the caller nothing was posted.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub comboPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comboPeriod.SelectedIndexChanged
        CalInterest()
    End Sub

    ''' <summary>
    ''' The first click after focus returns selects everything. Later clicks keep a full selection
    ''' if text is already selected, and otherwise clear the selection length.
    ''' </summary>
    Private Sub txt_rate_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txt_rate.PreviewMouseLeftButtonUp
        If (_GotFocus) Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False
        Else
            If (TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0) Then
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            Else
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0

            End If
        End If
    End Sub

    Private Sub MaintainDebLedgerPostInterest_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            ' Escape closes the window without assigning DialogResult.
            Me.Close()
        End If
    End Sub

    Private Sub DateFrom_EditValueChanged(sender As Object, e As EventArgs) Handles DateFrom.EditValueChanged
        CalInterest()
    End Sub

    ''' <summary>
    ''' Rechecks the date order on each To change, sets or clears the error shown to the user, and
    ''' then recalculates.
    ''' </summary>
    Private Sub DateTo_EditValueChanged(sender As Object, e As EventArgs) Handles DateTo.EditValueChanged
        If DateTo.EditValue IsNot Nothing Then
            If DateTo.MaximumDate.ToString.Count() <> 22 Then
                If DateFrom.EditValue > DateTo.EditValue Then
                    lblErrorMessage.Content = ResCode.GetResourceString("ToDate")
                Else
                    lblErrorMessage.Content = ""
                End If
            End If
        End If
        CalInterest()
    End Sub

    ''' <summary>
    ''' Shared recalculation, called on rate focus loss, period change and both date changes. It
    ''' returns early while either date is unset.
    ''' </summary>
    Private Sub CalInterest()
        Dim rated As Decimal
        Try
            If Not (comboPeriod.EditValue = "" And txt_rate.Text = "" And txt_amt.Text = "") Then
                If DateTo.EditValue Is Nothing Then Return
                If DateFrom.EditValue Is Nothing Then Return

                ' A period outside the four options leaves rated at zero, which gives zero
                ' interest.
                Select Case comboPeriod.EditValue
                    Case "Monthly"
                        rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 30)
                    Case "Yearly"
                        rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 365)
                    Case "Weekly"
                        rated = Convert.ToDecimal(Val(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1)) / 7)
                    Case "Daily"
                        rated = Convert.ToDecimal(txt_rate.Text.Substring(0, txt_rate.Text.Length - 1))
                End Select

                If DateFrom.EditValue Is Nothing And DateTo.EditValue Is Nothing Then
                    Return
                Else
                    Dim numberofdays As Integer = 0
                    numberofdays = DateDiff(DateInterval.Day, System.Convert.ToDateTime(DateFrom.EditValue), System.Convert.ToDateTime(DateTo.EditValue))
                    ' Val reads the amount's leading number. Math.Round to two places is applied
                    ' before the result is written back as text.
                    txt_interest.Text = Convert.ToString(Math.Round(Val(txt_amt.Text) * numberofdays * CDbl(Decimal.Divide(rated, 100)), 2))
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
