' A dialog for adding or editing one debt detail line on a matter, where a RecordID of 0 means a
' new line and any other value names the row being edited. The constructor fills the tax head
' lookup, stores the id, then puts in the current matter code and, for an edit, loads the stored
' row through EditDebt, keeping its tax and interest amounts as a baseline. Choosing a tax head
' reloads the charge type lookup. Saving runs the same InsertDebtDetailLines statement for new and
' edited lines; for an edit whose amounts differ from the baseline it also writes a diary entry.
Option Explicit On
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input

Partial Public Class RevenueAddDebtDetailLines
    Inherits Window
    Implements IDialog

    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled

    ''' <summary>
    ''' Zero for a new line, otherwise the row being edited. It is set in the constructor before
    ''' LoadInitialSetup, which reads it to decide whether to call EditDebt.
    ''' </summary>
    Dim RecordID As Integer
    ''' <summary>
    ''' Tax amount as loaded by EditDebt; it stays zero for a new line. Its text form is compared
    ''' with the tax box to detect an edit.
    ''' </summary>
    Dim _TaxAmt As Decimal
    ''' <summary>
    ''' Interest amount as loaded by EditDebt, compared as text with the interest box in the same
    ''' way as _TaxAmt.
    ''' </summary>
    Dim _InterestAmt As Decimal

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub


    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' The date editors expose an inner DateDisplay, and its tab order is set here rather than
        ' on the outer control.
        Me.txtStartPeriod.DateDisplay.TabIndex = 3
        Me.txtEndPeriod.DateDisplay.TabIndex = 4

    End Sub

    ''' <summary>
    ''' LoadGrid runs first so the tax head list exists before EditDebt sets lkTaxHead.EditValue,
    ''' and RecordID must be set before LoadInitialSetup reads it.
    ''' </summary>
    Public Sub New(ByVal RID As Integer)
        InitializeComponent()
        LoadGrid()
        RecordID = RID
        LoadInitialSetup()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnCase_Click(sender As Object, e As RoutedEventArgs) Handles btnCase.Click
        LoadCasePopup()
    End Sub

    Private Sub lkTaxHead_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkTaxHead.SelectedIndexChanged
        ' Charge types are filtered by the chosen tax head, which is passed trimmed in lkBind's
        ' Retired slot; with no tax head chosen an empty string is passed.
        Me.lkChargeType.ItemsSource = lkBind("Charge Type", If(Me.lkTaxHead.EditValue Is Nothing, "", Me.lkTaxHead.EditValue.ToString.Trim))
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            If RecordID = 0 Then
                SaveDetails()
            Else
                ' The comparison is on text. Decimal keeps the scale of the text it was parsed
                ' from, so a box left as "150.50" still equals _TaxAmt.ToString and saves without
                ' asking.
                If Me.txtTaxAmount.Text <> _TaxAmt.ToString Or Me.txtInterestAmount.Text <> _InterestAmt.ToString Then
                    Dim buttons As New List(Of String)
                    buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                    buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                    ' Yes is added first, so a result of 1 saves; any other result writes nothing
                    ' and the dialog stays open.
                    Dim result As Integer = ShowMessage(Window.GetWindow(Me), "Are you sure want to update?", "Edit Debt Details", MessageDialog.IconType.Question, buttons, Nothing, 2)
                    If result = 1 Then
                        SaveDetails()
                    End If
                    buttons = Nothing
                Else
                    SaveDetails()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub SaveDetails()
        Try
            ' Only an empty box or the exact text "0.00" is rejected here; the user is sent back
            ' to the tax box and nothing is saved.
            If Me.txtTaxAmount.Text = "" Or Me.txtTaxAmount.Text = "0.00" Then
                Dim buttons As New List(Of String) From
                {KHSkins.KHSkin.GetResourceString("OkButton")}
                ShowMessage(Window.GetWindow(Me), "Please enter the tax amount", "Edit Debt Details", MessageDialog.IconType.Warning, buttons, Nothing, 1)
                Me.txtTaxAmount.Focus()
                Exit Sub
            End If
            ' Missing dates fall back to today, missing lookups to an empty string and an empty
            ' sequence to 0. RecordID is passed even when it is 0, which is how one statement
            ' serves both add and edit.
            Dim params As OleDbParameter() = {
         New OleDbParameter("@MatterCode", Me.txtMatterCode.Text.Trim()),
         New OleDbParameter("@StartPeriod", If(Not txtStartPeriod.EditValue Is Nothing, txtStartPeriod.EditValue, Now.Date)),
         New OleDbParameter("@EndPeriod", If(Not txtEndPeriod.EditValue Is Nothing, txtEndPeriod.EditValue, Now.Date)),
         New OleDbParameter("@TaxHead", If(Me.lkTaxHead.EditValue Is Nothing, "", Me.lkTaxHead.EditValue)),
         New OleDbParameter("@TaxHeadRegistration", Me.txtTaxHeadRegistration.Text.Trim()),
         New OleDbParameter("@CheckCharacter", Me.txtCheckCharater.Text.Trim()),
         New OleDbParameter("@TaxAmount", Me.txtTaxAmount.Text.Trim()),
         New OleDbParameter("@Interest", Me.txtInterestAmount.Text),
         New OleDbParameter("@ChargeType", If(Me.lkChargeType.EditValue Is Nothing, "", Me.lkChargeType.EditValue)),
         New OleDbParameter("@Sequence", IIf(Me.txtSequence.Text = "", 0, Me.txtSequence.Text)),
         New OleDbParameter("@OSTaxAmount", Me.txtOSTax.Text),
         New OleDbParameter("@OSInterestAmt", Me.txtOSInterest.Text),
         New OleDbParameter("@RecordID", RecordID),
         New OleDbParameter("@OriginalTax", Me.txtOriginalTax.Text),
         New OleDbParameter("@OriginalInterest", Me.txtOriginalInterest.Text),
         New OleDbParameter("@OUTFileNo", 0),
         New OleDbParameter("@CustCheckCharacter", Me.txtCustomerCheckCharater.Text),
         New OleDbParameter("@AddCustCheckCharacter", Me.txtAddCustomerCC.Text),
         New OleDbParameter("@AddCheckCharacter", Me.txtAddCheckCharater.Text)
             }
            ' The scalar result is not used; the call is made only for its effect.
            DBCode.moKHD.ExecuteScalar(GetSQLStatement("InsertDebtDetailLines"), params, True)
            If RecordID <> 0 Then
                ' The baseline values are still those from EditDebt, so a diary entry is written
                ' only for an edit whose tax or interest changed. Empty amount boxes are sent as
                ' 0.
                If Me.txtTaxAmount.Text <> _TaxAmt.ToString Or Me.txtInterestAmount.Text <> _InterestAmt.ToString Then
                    Dim params1 As OleDbParameter() = {
             New OleDbParameter("@CASECODE", Me.txtMatterCode.Text.Trim()),
             New OleDbParameter("@value", Me.txtSequence.Text),
             New OleDbParameter("@principal", IIf(Me.txtTaxAmount.Text = "", 0, Me.txtTaxAmount.Text)),
             New OleDbParameter("@intrest", IIf(Me.txtInterestAmount.Text = "", 0, Me.txtInterestAmount.Text)),
             New OleDbParameter("@From", "AddDebtDetails"),
             New OleDbParameter("@DebtDescription", ""),
             New OleDbParameter("@RecordId", 0)
                         }
                    DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("RevenueInsertintoDiary"), params1, True)
                End If
            End If
            ' The dialog closes only after both writes succeed. Any exception is logged, and the
            ' window stays open with the user's input intact.
            Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub TabOriginal_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles TabOriginal.PreviewMouseDown
        ' The Original tab is refreshed each time it is pressed, so it shows the current, possibly
        ' unsaved, values from the main tab.
        Me.txtOriginalMatterCode.Text = Me.txtMatterCode.Text
        Me.txtOriginalSequence.Text = Me.txtSequence.Text
        Me.txtOriginalStartPeriod.EditValue = Me.txtStartPeriod.EditValue
        Me.txtOriginalEndPeriod.EditValue = Me.txtEndPeriod.EditValue
        Me.txtOriginalInterest1.Text = Me.txtOriginalInterest.Text
        Me.txtOriginalTax1.Text = Me.txtOriginalTax.Text
    End Sub

    Public Sub LoadGrid()
        Me.lkTaxHead.ItemsSource = lkBind("Tax Head", "")
    End Sub


    Public Sub LoadInitialSetup()

        Try
            ' This is the default for a new line; EditDebt overwrites it with the matter code
            ' stored on the row.
            Me.txtMatterCode.Text = Globals.oMainWindow.moCurrentMatter.MatterCode
            If RecordID <> 0 Then
                EditDebt()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadCasePopup()
        Dim omatter As KHWPFMatSearch.MatterListEntry = Nothing
        ' The fields change only when a matter entry comes back; otherwise the existing matter
        ' code and label are kept.
        DoMatterSearch(Window.GetWindow(Me), omatter)
        If omatter IsNot Nothing Then
            Me.txtMatterCode.Text = omatter.Matter
            Me.lblMatter.Text = omatter.Description
        End If
    End Sub

    Private Function lkBind(ByVal MasterName As String, ByVal Retired As String) As DataTable
        Try
            Dim spa As OleDbParameter() = {New OleDbParameter("@mastername", MasterName),
                    New OleDbParameter("@retired", Retired)}
            ' On failure the error is logged and Nothing is returned, leaving the bound lookup
            ' with no items.
            Return DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), spa)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub EditDebt()
        Try
            Dim param As OleDbParameter() = {
        New OleDbParameter("@RecordID", RecordID)}
            ' Only the first row is read. An empty result throws at Rows(0), is logged, and the
            ' form keeps the current matter code with the Add title.
            Dim ds As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetEditDebtBreakDown"), param)
            Me.txtMatterCode.Text = ds.Rows(0)("MatterCode").ToString.Trim
            Me.txtSequence.Text = ds.Rows(0)("Seq").ToString.Trim
            ' CDate on the trimmed text throws if the stored value is empty, which stops loading
            ' every field below it.
            Me.txtStartPeriod.EditValue = CDate(ds.Rows(0)("StartPeriod").ToString.Trim)
            Me.txtEndPeriod.EditValue = CDate(ds.Rows(0)("EndPeriod").ToString.Trim)
            Me.lkTaxHead.EditValue = ds.Rows(0)("TaxHead").ToString.Trim
            Me.lkChargeType.EditValue = ds.Rows(0)("ChargeType").ToString.Trim
            Me.txtCheckCharater.Text = ds.Rows(0)("CheckCharacter").ToString.Trim
            Me.txtAddCheckCharater.Text = ds.Rows(0)("AddCheckCharacter").ToString.Trim
            Me.txtCustomerCheckCharater.Text = ds.Rows(0)("CustCheckCharacter").ToString.Trim
            Me.txtOriginalInterest.Text = ds.Rows(0)("OriginalInterest").ToString.Trim
            Me.txtOriginalTax.Text = ds.Rows(0)("OriginalTax").ToString.Trim
            Me.txtTaxAmount.Text = ds.Rows(0)("TaxAmount").ToString.Trim
            ' This baseline is what btnSave_Click and SaveDetails compare against.
            ' Convert.ToDecimal throws on empty text, halting the load before the remaining
            ' fields.
            _TaxAmt = Convert.ToDecimal(Me.txtTaxAmount.Text)
            Me.txtOSInterest.Text = ds.Rows(0)("OSInterestAmt").ToString.Trim
            Me.txtOSTax.Text = ds.Rows(0)("OSTaxAmount").ToString.Trim
            Me.txtTaxHeadRegistration.Text = ds.Rows(0)("TaxHeadRegistration").ToString.Trim
            Me.txtAddCustomerCC.Text = ds.Rows(0)("AddCustCheckCharacter").ToString.Trim
            Me.txtInterestAmount.Text = ds.Rows(0)("Interest").ToString.Trim
            _InterestAmt = Convert.ToDecimal(Me.txtInterestAmount.Text)
            ' The title changes only when every field has loaded without error.
            Me.Title = GetResourceString("EditDebtDetailLines")
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtTaxAmount_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtTaxAmount.LostFocus
        Try
            ' For a new line, the original tax mirrors what was typed. For an edit, the loaded
            ' original value is kept.
            If RecordID = 0 Then
                Me.txtOriginalTax.Text = Me.txtTaxAmount.Text
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtInterestAmount_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtInterestAmount.LostFocus
        Try
            ' For a new line, the original interest follows the typed interest. For an edit, it is
            ' left as loaded.
            If RecordID = 0 Then
                Me.txtOriginalInterest.Text = Me.txtInterestAmount.Text
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
