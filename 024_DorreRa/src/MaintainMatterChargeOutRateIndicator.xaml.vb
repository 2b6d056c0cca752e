' A dialog that adds or changes a fee earner's charge-out rate on the matter currently open in the
' main window. The one-argument constructor opens it in add mode. The four-argument constructor
' fills in an existing row's fee earner, rate and effective date, looks up the previous rate, and
' switches to edit mode. Both constructors first load the fee earner list and the current date
' from the database, then ChangeVisibilityControls shows or hides the edit-only rows. Saving runs
' an insert or an update and reads a one-character output result. A result of 1 closes the dialog
' with DialogResult True, and a successful edit also logs a rate change.
Imports System.Data
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Partial Public Class MaintainMatterChargeOutRateIndicatorWindow : Inherits System.Windows.Window
    Implements IDialog
    Private _Cancelled As Boolean
    Private _ClientCode As String
    ''' <summary>
    ''' False in add mode. Only the edit constructor sets it True, after FetchMatterOldRates and
    ''' before ChangeVisibilityControls reads it.
    ''' </summary>
    Private _IsEdit As Boolean = False
    ''' <summary>
    ''' These three fields hold the edited row's original values. The update statement uses them as
    ''' the old key, and SaveRateChangesLog compares the stored rate with the new one.
    ''' </summary>
    Private _chargeoutRateIndFeCode As String
    Private _chargeoutRateIndRate As String
    Private _chargeoutRateIndModifyDate As String
    ''' <summary>
    ''' Shared by all instances. It holds the fee earner code from the last save attempt in any
    ''' instance, so it can still be read after the window has closed.
    ''' </summary>
    Public Shared _Fecode As String
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property


    Public Sub New(ByVal ClientCode As String)

        ' This call is required by the designer.
        InitializeComponent()
        MatterCharageOutRateIndicatorLoad()

        ' Add any initialization after the InitializeComponent() call.
        _ClientCode = ClientCode
        Title = ResCode.GetResourceString("AddMatterChargeOutRate", {Globals.MatterLabel})
        ChangeVisibilityControls()

    End Sub
    Public Sub New(ByVal ClientCode As String, ByVal ChargeoutRateIndFeCode As String, ByVal ChargeoutRateIndRate As String, ByVal ChargeOutRateModifyDate As String)

        ' This call is required by the designer.
        InitializeComponent()
        ' The list and the current date are loaded before the fields below are filled in. A stored
        ' effective date then replaces the date set by the load.
        MatterCharageOutRateIndicatorLoad(ChargeoutRateIndFeCode)
        ' Add any initialization after the InitializeComponent() call.
        _ClientCode = ClientCode
        _chargeoutRateIndFeCode = ChargeoutRateIndFeCode
        _chargeoutRateIndRate = ChargeoutRateIndRate
        _chargeoutRateIndModifyDate = ChargeOutRateModifyDate
        lkFeeEarner.EditValue = ChargeoutRateIndFeCode.Trim
        txtRate.Text = ChargeoutRateIndRate
        ' An empty stored date leaves the current date from the load in place.
        If _chargeoutRateIndModifyDate <> "" Then
            txtModifyDate.EditValue = _chargeoutRateIndModifyDate
        End If
        ' Runs after _chargeoutRateIndFeCode is assigned, because that field is sent as the fee
        ' earner parameter.
        FetchMatterOldRates()
        _IsEdit = True
        ' Must come after _IsEdit is set True, or the edit-only rows stay collapsed and the fee
        ' earner stays editable.
        ChangeVisibilityControls()
        Title = ResCode.GetResourceString("ChangeMatterChargeOutRate", {Globals.MatterLabel})

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing

        Call KillMyTimers(True)

    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub Window_Loaded_1(ByVal sender As Object, ByVal e As RoutedEventArgs)


    End Sub

    Private Sub txtRate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtRate.KeyDown

    End Sub
    Private Sub txtLastRate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtLastRate.KeyDown

    End Sub
    ''' <summary>
    ''' The fee earner is checked before the rate, so only one validation message appears at a time
    ''' and nothing is sent to the database.
    ''' </summary>
    Private Sub btnChargeOutRateIndicator_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim matcode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
        If lkFeeEarner.EditValue = "" Or txtRate.Text = "" Then
            If lkFeeEarner.EditValue = "" Then
                lblError.Content = ResCode.GetResourceString("SelectFeeEarner", {KHCommonControls.SharedProc.FeeEarnerLabel})
                Exit Sub
            ElseIf txtRate.Text = "" Then
                lblError.Content = ResCode.GetResourceString("EnterRate")
                Exit Sub
            End If
        Else
            Dim result As Integer = 0
            ' This single output parameter is used by both branches. The statement writes a
            ' one-character status into it, which is compared with 1 below.
            Dim ResultPar As OleDbParameter = New OleDbParameter("@Result", 0)
            Try
                Dim Params As OleDb.OleDbParameter()
                If _IsEdit = False Then
                    ' A rate of "." is sent as 0.0, and so is an empty rate, although validation
                    ' already rejects that. A missing date is sent as DBNull, and an empty last
                    ' rate as 0.0.
                    Params = {New OleDbParameter("MatterCode", matcode), New OleDbParameter("@ClientCode", _ClientCode),
                              New OleDbParameter("@FeCode", lkFeeEarner.EditValue.ToString.Trim),
                                        New OleDbParameter("@Rate", If(txtRate.Text = "" Or txtRate.Text = ".", 0.0, txtRate.Text)),
                                         New OleDbParameter("@EffectiveDate", If(txtModifyDate.EditValue Is Nothing, System.DBNull.Value, Convert.ToDateTime(txtModifyDate.EditValue))),
                                         New OleDbParameter("@ModifyBy", CurrentUser.msCurrentHandler),
                                         New OleDbParameter("@LastRate", If(txtLastRate.Text = "", 0.0, txtLastRate.Text)),
                                         ResultPar}
                    ' Direction and Size are set after the array is built. This still works
                    ' because the array holds the same parameter object.
                    ResultPar.Direction = ParameterDirection.Output
                    ResultPar.Size = 1
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATInsertMatterChargeOutRates"), Params, True)
                    result = ResultPar.Value
                Else
                    ' The existing row is matched by the old fee earner code and the old rate. The
                    ' old rate has ".00" stripped, so "150.00" is sent as "150" while "150.50" is
                    ' sent unchanged.
                    Params = {New OleDbParameter("@MatterCode", matcode), New OleDbParameter("@ClientCode", _ClientCode),
                              New OleDbParameter("@OldFeeEarnerCode", _chargeoutRateIndFeCode),
                               New OleDbParameter("@OldRate", _chargeoutRateIndRate.Replace(".00", "")),
                               New OleDbParameter("@NewFeeEarnerCode", lkFeeEarner.EditValue),
                                         New OleDbParameter("@EffectiveDate", If(txtModifyDate.EditValue Is Nothing, System.DBNull.Value, Convert.ToDateTime(txtModifyDate.EditValue))),
                                         New OleDbParameter("@NewRate", If(txtRate.Text = "" Or txtRate.Text = ".", 0.0, txtRate.Text)),
                                         New OleDbParameter("@ModifyBy", CurrentUser.msCurrentHandler),
                                         ResultPar}
                    ResultPar.Direction = ParameterDirection.Output
                    ResultPar.Size = 1
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATUpdateMatterChargeOutRates"), Params, True)
                    result = ResultPar.Value
                End If
                ' Any result other than 1 is reported to the user as a duplicate charge-out rate.
                If result = 1 Then
                    If _IsEdit = True Then
                        ' A log entry is written only after the update reports success.
                        SaveRateChangesLog()
                    End If
                    Me.DialogResult = True
                    Me.Close()
                Else
                    Dim sButtons As New List(Of String)
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DuplicateChargeOutRates"), ResCode.GetResourceString("DuplicateChargeOutRateHeader"), MessageDialog.IconType.Information, sButtons, Nothing, 1)
                End If
                ' Reached on both success and duplicate, but skipped if an exception is thrown
                ' earlier in the Try block.
                _Fecode = lkFeeEarner.EditValue
            Catch ex As Exception
                ' Errors are only logged, and the dialog stays open without any message to the
                ' user.
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    Private Sub btnCancel_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Escape closes the window without saving and leaves DialogResult unset.
    ''' </summary>
    Private Sub MaintainMatterChargeOutRateIndicator_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

#Region "Methods"
    ''' <summary>
    ''' The query returns fee earners in the first table and a CurrentDate value in the second. With
    ''' no code given, the optional parameter sends an empty string.
    ''' </summary>
    Private Sub MatterCharageOutRateIndicatorLoad(Optional ByVal _code As String = "")
        Dim ds As DataSet = New DataSet

        Dim params As OleDbParameter() =
                          {New OleDbParameter("@Code", _code)}
        Try

            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CONFetchAllFeeEarners"), params, True)
            If ds.Tables.Count > 0 Then


                If ds.Tables(0).Rows.Count > 0 Then
                    ' An empty first table clears the lookup rather than leaving an earlier list
                    ' in place.
                    lkFeeEarner.ItemsSource = ds.Tables(0)
                Else
                    lkFeeEarner.ItemsSource = Nothing
                End If
                If ds.Tables(1).Rows.Count > 0 Then
                    ' CurrentDate arrives as yyyyMMdd text and is re-formatted with the current
                    ' culture's short date pattern. An empty value clears the field.
                    txtModifyDate.EditValue = If(String.IsNullOrEmpty(ds.Tables(1).Rows(0)("CurrentDate").ToString),
                        "", DateTime.ParseExact(ds.Tables(1).Rows(0)("CurrentDate").ToString, "yyyyMMdd", Nothing).ToString(
                                                  System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    txtModifyBy.Text = CurrentUser.msCurrentHandlerName
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the matter's earlier rate for the original fee earner through an output parameter of
    ''' up to 18 characters.
    ''' </summary>
    Private Sub FetchMatterOldRates()
        Dim oldrate As String = ""
        Dim ResultPar As OleDbParameter = New OleDbParameter("@OldRates", oldrate)
        Try
            Dim Params As OleDb.OleDbParameter() =
                  {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                  New OleDbParameter("@FeCode", _chargeoutRateIndFeCode),
                   ResultPar}

            ResultPar.Direction = ParameterDirection.Output
            ResultPar.Size = 18
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATFetchOldChargeRates"), Params, True)
            oldrate = ResultPar.Value
            ' The comparison is on text, so only the exact string "0.0" leaves the last rate field
            ' blank. Any other returned text is shown as it is.
            If oldrate <> "0.0" Then
                txtLastRate.Text = oldrate
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Auto height shows the modify-by and last-rate rows, and a height of 0 collapses them. In
    ''' edit mode the fee earner is locked because its original code identifies the row being
    ''' updated.
    ''' </summary>
    Private Sub ChangeVisibilityControls()

        If _IsEdit = True Then
            rwModifyby.Height = New GridLength(1, GridUnitType.Auto)
            rwLastRate.Height = New GridLength(1, GridUnitType.Auto)
            lkFeeEarner.IsReadOnly = True
            lkFeeEarner.IsHitTestVisible = False
            lkFeeEarner.Focusable = False
            lkFeeEarner.IsTabStop = False
            lkFeeEarner.Background = SystemColors.InfoBrush
        Else
            rwModifyby.Height = New GridLength(0)
            rwLastRate.Height = New GridLength(0)
        End If
    End Sub
    ''' <summary>
    ''' Both rates are compared as decimals, so "150.00" and "150" count as equal and no entry is
    ''' written. A new rate of "." counts as 0.
    ''' </summary>
    Private Sub SaveRateChangesLog()
        Dim event_log As String = ""
        If Convert.ToDecimal(_chargeoutRateIndRate) <> Convert.ToDecimal(If(txtRate.Text.Trim = ".", "0", txtRate.Text.Trim)) Then
            ' The message records the original rate text and the trimmed new text, not the decimal
            ' values.
            event_log = "Updated Matter Charge Out Rate Level from ( " + _chargeoutRateIndRate.ToString + " ) to (" + txtRate.Text.Trim + " )"
        End If
        If event_log <> "" Then
            Dim Params = {New OleDbParameter("@User", CurrentUser.msCurrentHandler),
                          New OleDbParameter("@Event", event_log),
                          New OleDbParameter("@FromWhere", "Matter Charge Out Rate Indicator"),
                          New OleDbParameter("@AffectedTo", Globals.oMainWindow.moCurrentMatter.MatterCode)}
            ' The log entry records the current handler, the event text, this dialog as its
            ' source, and the current matter code.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveRateChangesLog"), Params, True)
        End If
    End Sub
#End Region

End Class
