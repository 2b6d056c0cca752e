' Lets a user post a time or charge entry, either against a matter or as a non-chargeable
' administrative entry, and write it with one database insert. The constructor stores the matter
' code, handler and description, builds the window and runs Load_Page, which fills the lookups and
' fetches the matter's name and description. Editing minutes, units, hours or days runs
' CalculateTime, which rewrites the other three boxes and then CaluculateCharge to refresh the
' displayed hours and the charge. The post button validates the editors and the chosen mode, then
' calls InsertTime, which reads every value straight from the controls.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Threading
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports EvlaVelAzure.EvlaVelData
Public Class TasksPostTime
    Inherits System.Windows.Window
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Private iMasterID As Integer
    Private iTimeUnit As Integer = 1
    Private WithEvents m_oME As Window

    ''' <summary>
    ''' Values passed to the constructor; Load_Page and LoadFeeEarn read them to seed the matter
    ''' code, the description and the selected fee earner.
    ''' </summary>
    Private CaseCode, Handler, notes As String

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' When the current matter in the main window is closed, matter search and posting are both
    ''' disabled, so the dialog can only be viewed or cancelled.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            btnMatterSearch.IsEnabled = False
            btnPostTime.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The fields are assigned before InitializeComponent and Load_Page because Load_Page reads
    ''' them straight away.
    ''' </summary>
    Public Sub New(Case1 As String, feecode As String, description As String)

        CaseCode = Case1
        Handler = feecode
        notes = description
        InitializeComponent()
        Load_Page()

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Column 1 of the selected work type row replaces whatever description the user had typed.
    ''' </summary>
    Private Sub cmbWorkType_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        Dim dv As DataRowView = CType(cmbWorkType.SelectedItem, DataRowView)
        If dv IsNot Nothing Then
            txtDescription.Text = dv(1).ToString().Trim
        End If

    End Sub

    ''' <summary>
    ''' Sets defaults (rate 0, one minute, today's date) and fills the three lookups, then resolves
    ''' the matter. lMatterDetails is only filled when the lookup returns a row, and
    ''' btnPostTime_Click treats empty details as "no matter chosen". A code with no match therefore
    ''' blocks posting until a search is done.
    ''' </summary>
    Public Sub Load_Page()
        lMatterDetails.Content = ""
        lMatterCode.Content = CaseCode
        txtDescription.Text = notes
        txtRate.Text = 0
        txtMinutes.Text = 1
        oDayBookDate.DateTime = DateTime.Now
        LoadTasksCodes()
        LoadFeeEarn()
        LoadNonCharge()
        lMatterCode.Content = CaseCode
        If Not String.IsNullOrEmpty(lMatterCode.Content) Then

            Dim oTbl As DataTable
            Dim oParam As OleDbParameter() = {
                New OleDbParameter("@Matter", lMatterCode.Content)}
            oTbl = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetMatterDatailsForTimeDayBook"), oParam)
            If oTbl IsNot Nothing AndAlso oTbl.Rows.Count > 0 Then
                lMatterCode.Content = oTbl.Rows(0)("Matter").ToString
                ' The name line is added only when the trimmed name is non-blank, giving "Name" +
                ' newline + description, or just the description.
                lMatterDetails.Content = IIf(oTbl.Rows(0)("Name").ToString().Trim().Length > 0, oTbl.Rows(0)("Name").ToString() & Environment.NewLine, "") + oTbl.Rows(0)("MatterDecription").ToString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Comparing a string to Nothing in VB is the same as comparing it to "", so a blank or
    ''' whitespace code returns Nothing without querying the database.
    ''' </summary>
    Public Function ValidateCaseCode() As String
        If lMatterCode.Content.ToString().Trim <> Nothing Then
            Dim oParam As OleDbParameter() = {
                New OleDbParameter("@Code", lMatterCode.Content.ToString().Trim)}
            ValidateCaseCode = moKHD.ExecuteScalar(GetSQLStatement("ValidateEnteredCase"), oParam, True)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Nothing is posted unless every editor passes validation. The matter path needs resolved
    ''' matter details and a work type other than Nothing or "0", and it clears the admin code. The
    ''' admin path needs an admin code, and it clears the work type, matter, rate and charge so none
    ''' of them reach the insert. Setting DialogResult closes the dialog only after a successful
    ''' insert. An exception is logged and the window stays open.
    ''' </summary>
    Private Sub btnPostTime_Click(sender As Object, e As RoutedEventArgs)
        Try
            If ValidateInvalidError() Then
                If (Not chkAdministrator.IsChecked) Then
                    If lMatterDetails.Content = "" Then
                        lblErrorMessage.Content = GetResourceString("EnterCase", Globals.CaseLabel)
                    ElseIf cmbWorkType.EditValue Is Nothing Or cmbWorkType.EditValue = "0" Then
                        lblErrorMessage.Content = GetResourceString("SelectWorkType")
                    Else
                        lkNonchargable.EditValue = Nothing
                        Call InsertTime()
                        Me.DialogResult = True
                    End If
                Else
                    If lkNonchargable.EditValue Is Nothing Then
                        lblErrorMessage.Content = GetResourceString("SelectAdminCode")
                    Else
                        cmbWorkType.EditValue = Nothing
                        txtRate.Text = "0"
                        txtCharge.Text = "0"
                        lMatterCode.Content = ""
                        Call InsertTime()
                        Me.DialogResult = True
                    End If

                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The item source is only replaced when the query returns rows, so an empty result leaves the
    ''' lookup as it was.
    ''' </summary>
    Public Sub LoadNonCharge()
        Try
            Dim dtTable As New DataTable
            dtTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTimeAdminCodes"))
            If dtTable IsNot Nothing Then
                If dtTable.Rows.Count > 0 Then
                    lkNonchargable.ItemsSource = dtTable
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the insert from the current control values. OleDb binds parameters by position, so
    ''' their order must match the placeholders in the InsertPostTime statement. With no work type,
    ''' sTask is a single space; that is not null or empty, so a space is sent rather than DBNull.
    ''' </summary>
    Public Sub InsertTime()
        Dim sTime, sTask As String
        sTime = ConvertToShortTime(Date.Now)
        If cmbWorkType.EditValue Is Nothing Then
            sTask = " "
        Else
            sTask = cmbWorkType.EditValue.ToString.Trim
        End If
        ' In charge mode @Time is 0 whatever the minutes box shows. Blank rate or charge boxes are
        ' sent as 0. @Rec_Irr is "N" for administrative entries and "C" otherwise. @TimeorCharge
        ' is "C" or "T" depending on the mode.
        Dim params() As OleDbParameter = {
            New OleDbParameter("@Matter", IIf(lMatterCode Is Nothing, String.Empty, IIf(lMatterCode.Content Is Nothing, String.Empty, lMatterCode.Content))),
            New OleDbParameter("@FeeEarn", IIf(String.IsNullOrEmpty(lkFeeEarner.EditValue), DBNull.Value, lkFeeEarner.EditValue)),
            New OleDbParameter("@Date", oDayBookDate.DateTime.Date.ToString()),
            New OleDbParameter("@Time", Convert.ToInt32(IIf(rbtnCharge.IsChecked, 0, IIf(txtMinutes.Text.Trim.Length > 0, txtMinutes.Text.Trim, 0)))),
            New OleDbParameter("@Rate", Convert.ToDouble(IIf(txtRate.Text.Trim.Length > 0, txtRate.Text.Trim, 0))),
            New OleDbParameter("@Charge", Convert.ToDouble(IIf(txtCharge.Text.Trim.Length > 0, txtCharge.Text.Trim, 0))),
            New OleDbParameter("@Task", IIf(String.IsNullOrEmpty(sTask), DBNull.Value, sTask)),
            New OleDbParameter("@TimeorCharge", IIf(rbtnCharge.IsChecked, "C", "T")),
            New OleDbParameter("@Comment", txtDescription.Text.Trim),
            New OleDbParameter("@NccCode", IIf(String.IsNullOrEmpty(lkNonchargable.EditValue), "", lkNonchargable.EditValue)),
            New OleDbParameter("@Team", ""),
            New OleDbParameter("@TrackRef", 0),
            New OleDbParameter("@Rec_Irr", IIf(chkAdministrator.IsChecked, "N", "C"))
        }
        Call moKHD.ExecuteNonQuery(GetSQLStatement("InsertPostTime"), params, True)
    End Sub

    ''' <summary>
    ''' In charge mode the charge is a flat amount equal to the rate, so all quantity boxes are
    ''' disabled and the hours display is hidden. chkIsChargeable is also cleared.
    ''' </summary>
    Private Sub rbtnCharge_Checked(sender As Object, e As RoutedEventArgs)
        txtCharge.Text = txtRate.Text.Trim
        txtDisplayHours.Visibility = Visibility.Hidden
        lblX.Visibility = Visibility.Hidden
        chkIsChargeable.IsChecked = False
        txtMinutes.IsEnabled = False
        txtHours.IsEnabled = False
        txtDays.IsEnabled = False
        txtUnits.IsEnabled = False
    End Sub
    ''' <summary>
    ''' The unit radio handlers act only in time mode. Each enables its own box alone and
    ''' recalculates from it: 2 for units, 3 for hours, 4 for days.
    ''' </summary>
    Private Sub rbtnHours_Checked(sender As Object, e As RoutedEventArgs)
        If rbtnTime.IsChecked Then
            txtMinutes.IsEnabled = False
            txtUnits.IsEnabled = False
            txtHours.IsEnabled = True
            txtDays.IsEnabled = False
            CalculateTime(3)
        End If
    End Sub
    Private Sub rbtnDays_Checked(sender As Object, e As RoutedEventArgs)
        If rbtnTime.IsChecked Then
            txtMinutes.IsEnabled = False
            txtHours.IsEnabled = False
            txtUnits.IsEnabled = False
            txtDays.IsEnabled = True
            CalculateTime(4)
        End If
    End Sub
    ''' <summary>
    ''' Back in time mode, the box matching the selected unit is re-enabled. The charge is then
    ''' recomputed from the minutes box, which holds the total in minutes.
    ''' </summary>
    Private Sub rbtnCharge_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbtnCharge.Unchecked
        txtDisplayHours.Visibility = Visibility.Visible
        lblX.Visibility = Visibility.Visible
        If rbtnMinutes.IsChecked Then
            txtMinutes.IsEnabled = True
            txtHours.IsEnabled = False
            txtDays.IsEnabled = False
            txtUnits.IsEnabled = False
        ElseIf rbtnHours.IsChecked Then
            txtMinutes.IsEnabled = False
            txtHours.IsEnabled = True
            txtDays.IsEnabled = False
            txtUnits.IsEnabled = False
        ElseIf rbtnUnits.IsChecked Then
            txtMinutes.IsEnabled = False
            txtHours.IsEnabled = False
            txtDays.IsEnabled = False
            txtUnits.IsEnabled = True
        ElseIf rbtnDays.IsChecked Then
            txtMinutes.IsEnabled = False
            txtHours.IsEnabled = False
            txtDays.IsEnabled = True
            txtUnits.IsEnabled = False
        End If
        CalculateTime(1)
    End Sub
    Private Sub rbtnUnits_Checked(sender As Object, e As RoutedEventArgs)
        If rbtnTime.IsChecked Then
            txtMinutes.IsEnabled = False
            txtUnits.IsEnabled = True
            txtHours.IsEnabled = False
            txtDays.IsEnabled = False
            CalculateTime(2)
        End If
    End Sub
    ''' <summary>
    ''' These unchecked handlers restore minutes entry only when minutes is the newly checked unit.
    ''' Moves between the other units are handled by the target's checked handler.
    ''' </summary>
    Private Sub rbtnUnits_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbtnUnits.Unchecked
        If rbtnTime.IsChecked Then
            If rbtnMinutes.IsChecked Then
                txtMinutes.IsEnabled = True
                txtUnits.IsEnabled = False
                txtHours.IsEnabled = False
                txtDays.IsEnabled = False
                CalculateTime(1)
            End If
        End If
    End Sub
    Private Sub rbtnHours_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbtnHours.Unchecked
        If rbtnTime.IsChecked Then
            If rbtnMinutes.IsChecked Then
                txtMinutes.IsEnabled = True
                txtUnits.IsEnabled = False
                txtHours.IsEnabled = False
                txtDays.IsEnabled = False
                CalculateTime(1)
            End If
        End If
    End Sub
    Private Sub rbtnDays_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbtnDays.Unchecked
        If rbtnTime.IsChecked Then
            If rbtnMinutes.IsChecked Then
                txtMinutes.IsEnabled = True
                txtUnits.IsEnabled = False
                txtHours.IsEnabled = False
                txtDays.IsEnabled = False
                CalculateTime(1)
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The matter is replaced only when the search leaves MatterDetails set, so cancelling the
    ''' search keeps the current matter.
    ''' </summary>
    Private Sub btnMatterSearch_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim MatterDetails As KHWPFMatSearch.MatterListEntry
            MatterDetails = Nothing
            DoMatterSearch(Window.GetWindow(Me), MatterDetails)
            If MatterDetails IsNot Nothing Then
                lMatterCode.Content = MatterDetails.Matter
                lMatterDetails.Content = IIf(MatterDetails.Name.Length > 0, MatterDetails.Name & Environment.NewLine, "") + MatterDetails.Description
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each quantity box recalculates from itself, using the code that matches its unit in
    ''' CalculateTime.
    ''' </summary>
    Private Sub txtMinutes_KeyDown(sender As Object, e As EditValueChangedEventArgs) Handles txtMinutes.EditValueChanged
        CalculateTime(1)
    End Sub

    Private Sub txtUnits_KeyDown(sender As Object, e As EditValueChangedEventArgs) Handles txtUnits.EditValueChanged
        CalculateTime(2)
    End Sub
    Private Sub txtHours_KeyDown(sender As Object, e As EditValueChangedEventArgs) Handles txtHours.EditValueChanged
        CalculateTime(3)
    End Sub
    Private Sub txtDays_KeyDown(sender As Object, e As EditValueChangedEventArgs) Handles txtDays.EditValueChanged
        CalculateTime(4)
    End Sub
    ''' <summary>
    ''' Keeps the charge in step with the rate. In time mode it is the displayed hours times the
    ''' rate, rounded to 2 places; for example 0.75 hours at 200 gives 150. In charge mode it is
    ''' simply the rate.
    ''' </summary>
    Private Sub txtRate_KeyDown(sender As Object, e As Input.KeyEventArgs)
        Try
            If rbtnTime.IsChecked Then
                txtCharge.Text = Math.Round(IIf(txtDisplayHours.Text.Trim.Length > 0, txtDisplayHours.Text.Trim, 0) * (IIf(txtRate.Text.Trim.Length > 0, txtRate.Text.Trim, 0)), 2)
            Else
                txtCharge.Text = txtRate.Text.Trim
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub lkFeeEarner_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Loads non-retired entries from the "Handlers" master list, then preselects the handler given
    ''' to the constructor; EditValue is set after ItemsSource so it can match an item.
    ''' </summary>
    Private Sub LoadFeeEarn()
        Try
            Dim oTbl As New DataTable
            Dim oParam() As OleDbParameter = {
                New OleDbParameter("@mastername", "Handlers"),
                New OleDbParameter("@retired", "N")}
            oTbl = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), oParam)
            lkFeeEarner.ItemsSource = oTbl
            lkFeeEarner.EditValue = Handler
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parameters are typed and bound by position: PostDay true, with empty Code and HandlerCode
    ''' values.
    ''' </summary>
    Public Sub LoadTasksCodes()
        Try

            Dim dtTable As DataTable = Nothing
            Dim params() As OleDbParameter = {New OleDbParameter("PostDay", OleDbType.Boolean), _
                                              New OleDbParameter("Code", OleDbType.VarChar, 20), _
                                              New OleDbParameter("HandlerCode", OleDbType.VarChar, 10)}
            params(0).Value = True
            params(1).Value = String.Empty
            params(2).Value = String.Empty


            dtTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTasksCodes"), params, True)
            If dtTable IsNot Nothing Then
                If dtTable.Rows.Count > 0 Then
                    cmbWorkType.ItemsSource = dtTable
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches to time mode in minutes before filling, so that only the minutes box needs loading.
    ''' A blank stored time becomes 0. If the stored entry is a charge, charge mode is switched on
    ''' afterwards. CalculateTime(1) then rebuilds units, hours, days and the charge from the loaded
    ''' minutes.
    ''' </summary>
    Public Sub GetTimeDayBookDetails(iRecordID As Integer)
        Try
            rbtnTime.IsChecked = True
            rbtnMinutes.IsChecked = True
            Dim oTbl As New DataTable
            Dim oParam() As OleDbParameter = {
                New OleDbParameter("@RecordID", iRecordID)}

            oTbl = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTimeDayBookDetails"), oParam)
            If oTbl IsNot Nothing Then
                If oTbl.Rows.Count > 0 Then
                    lMatterCode.Content = oTbl.Rows(0)("Matter").ToString
                    lMatterDetails.Content = IIf(oTbl.Rows(0)("Name").ToString().Trim().Length > 0, oTbl.Rows(0)("Name").ToString() & Environment.NewLine, "") + oTbl.Rows(0)("MatterDecription").ToString()
                    txtMinutes.Text = IIf(oTbl.Rows(0)("Time").ToString.Trim.Length = 0, 0, oTbl.Rows(0)("Time").ToString().Trim())
                    rbtnMinutes.IsChecked = True
                    cmbWorkType.EditValue = oTbl.Rows(0)("Task").ToString.Trim()
                    txtDescription.Text = oTbl.Rows(0)("Comment").ToString()
                    oDayBookDate.DateTime = Convert.ToDateTime(oTbl.Rows(0)("Date").ToString())
                    ' The chargeable flag is true only when the stored value is exactly "C" after
                    ' trimming.
                    chkIsChargeable.IsChecked = IIf(oTbl.Rows(0)("IsChargeable").ToString.Trim = "C", True, False)
                    If oTbl.Rows(0)("TimeOrCharge").ToString.Trim = "C" Then rbtnCharge.IsChecked = True
                    CalculateTime(1)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts between units using 1 unit = 6 minutes, 1 hour = 60 minutes and 1 day = 7.5 hours
    ''' (450 minutes). The total is held as an Integer, so fractional minutes are rounded on
    ''' assignment. For example, 2.5 units gives 15 minutes, 0.25 hours and 0.03 days; 0.3 hours
    ''' gives 18 minutes and 3 units.
    ''' </summary>
    Private Sub CalculateTime(ByVal iTimeUnits As Short)
        Dim iTotalMinutes As Integer = 0
        Select Case iTimeUnits
            Case 1
                ' Non-numeric text in the source box throws on the implicit conversion, and this
                ' method has no handler of its own.
                iTotalMinutes = IIf(txtMinutes.Text.Trim.Length > 0, txtMinutes.Text.Trim, 0)
                txtUnits.Text = Math.Round(iTotalMinutes / 6, 2)
                txtHours.Text = Math.Round(iTotalMinutes / 60, 2)
                txtDays.Text = Math.Round(iTotalMinutes / (60 * 7.5), 2)
            Case 2
                iTotalMinutes = IIf(txtUnits.Text.Trim.Length > 0, txtUnits.Text.Trim, 0) * 6
                txtMinutes.Text = iTotalMinutes
                txtHours.Text = Math.Round(iTotalMinutes / 60, 2)
                txtDays.Text = Math.Round(iTotalMinutes / (60 * 7.5), 2)
            Case 3
                iTotalMinutes = IIf(txtHours.Text.Trim.Length > 0, txtHours.Text.Trim, 0) * 60
                txtMinutes.Text = iTotalMinutes
                txtUnits.Text = Math.Round(iTotalMinutes / 6, 2)
                txtDays.Text = Math.Round(iTotalMinutes / (60 * 7.5), 2)
            Case 4
                iTotalMinutes = IIf(txtDays.Text.Trim.Length > 0, txtDays.Text.Trim, 0) * (60 * 7.5)
                txtMinutes.Text = iTotalMinutes
                txtUnits.Text = Math.Round(iTotalMinutes / 6, 2)
                txtHours.Text = Math.Round(iTotalMinutes / 60, 2)
        End Select
        CaluculateCharge()
    End Sub

    ''' <summary>
    ''' Leaving admin mode shows the task, hours and matter groups again and hides the
    ''' non-chargeable group. These are the reverse of chkAdministrator_Checked.
    ''' </summary>
    Private Sub chkAdministrator_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAdministrator.Unchecked
        GrpTask.Visibility = Visibility.Visible
        Grphours.Visibility = Visibility.Visible
        lMatterCode.Visibility = Visibility.Visible
        grpNonchargable.Visibility = Visibility.Collapsed
        GrpMatter.Visibility = Visibility.Visible
    End Sub

    Private Sub chkAdministrator_Checked(sender As Object, e As RoutedEventArgs) Handles chkAdministrator.Checked
        GrpTask.Visibility = Visibility.Collapsed
        lMatterCode.Visibility = Visibility.Collapsed
        Grphours.Visibility = Visibility.Collapsed
        grpNonchargable.Visibility = Visibility.Visible
        GrpMatter.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Hours are rounded to 2 places before being multiplied by the rate, so 20 minutes shows 0.33
    ''' hours and gives a charge of 33 at a rate of 100, not 33.33.
    ''' </summary>
    Private Sub CaluculateCharge()
        Try
            Dim iTotalMinutes As Integer = 0
            iTotalMinutes = IIf(txtMinutes.Text.Trim.Length > 0, txtMinutes.Text.Trim, 0)
            txtDisplayHours.Text = Math.Round(iTotalMinutes / 60, 2)
            txtCharge.Text = Math.Round(IIf(txtDisplayHours.Text.Trim.Length > 0, txtDisplayHours.Text.Trim, 0) * (IIf(txtRate.Text.Trim.Length > 0, txtRate.Text.Trim, 0)), 2)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the stored rate for the selected fee earner, then recomputes the charge the same
    ''' way as txtRate_KeyDown.
    ''' </summary>
    Private Sub btnDefaultRate_Click(sender As Object, e As RoutedEventArgs) Handles btnDefaultRate.Click
        Try
            Dim oParam() As OleDbParameter = {
                                          New OleDbParameter("@HandlerCode", lkFeeEarner.EditValue)}
            txtRate.Text = moKHD.ExecuteScalar(GetSQLStatement("GETHandlerRate"), oParam, True).ToString.Trim

            If rbtnTime.IsChecked Then
                txtCharge.Text = Math.Round(IIf(txtDisplayHours.Text.Trim.Length > 0, txtDisplayHours.Text.Trim, 0) * (IIf(txtRate.Text.Trim.Length > 0, txtRate.Text.Trim, 0)), 2)
            Else
                txtCharge.Text = txtRate.Text.Trim
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub lkNonchargable_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkNonchargable.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Returns False if any date, quantity, rate or charge editor reports a validation error, and
    ''' True otherwise.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        Dim blnValidate As Boolean = True
        If oDayBookDate.HasValidationError = True Or txtMinutes.HasValidationError = True Or txtRate.HasValidationError = True Or txtCharge.HasValidationError = True Or _
            txtHours.HasValidationError = True Or txtUnits.HasValidationError = True Or txtHours.HasValidationError = True Or txtDays.HasValidationError = True Then
            Return False
        End If
        Return blnValidate
    End Function

End Class
