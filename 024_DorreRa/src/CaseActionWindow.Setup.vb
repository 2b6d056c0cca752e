Imports System.Data.OleDb
Imports System.Windows
Imports KHSkins

''' <summary>
''' The action template window of the work-flow set-up: loading the action and its lists (follow-up actions, associated
''' documents, commands, e-mails and dependent tasks), its lookups, saving it, and the buttons of each list.
''' </summary>
Partial Public Class CaseActionWindow

#Region "Loading"

    ''' <summary>
    ''' Fills the lookups, then (in "Modify") the action itself through BindValue, and the lists. A new action
    ''' starts on the case plan it was opened from; its code can be typed only while it is new.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            dxlookupCaseTypes.ValueMember = "WKCODE"
            dxlookupCaseTypes.DisplayMember = "WKDESC"
            lkFeehandler.ValueMember = "Code" : lkFeehandler.DisplayMember = "Name"
            lkhandler.ValueMember = "Code" : lkhandler.DisplayMember = "Name"
            lkTeam.ValueMember = "Code" : lkTeam.DisplayMember = "Name"

            dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup("N", CasePlan)
            lkStatus.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetActionStatusLookup"))
            lkFlag.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FlagGetDetails"))
            lkFeehandler.ItemsSource = LoadHandlersLookup()
            lkhandler.ItemsSource = LoadHandlersLookup()
            lkTeam.ItemsSource = LoadTeam()

            If String.Equals(AccessStatus, "Modify", StringComparison.OrdinalIgnoreCase) Then
                Me.Title = ResCode.GetResourceString("ModifyAction")
                dsAction = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetCaseActionTemplate"), {New OleDbParameter("@ActionCode", ActionID)}, True)
                If dsAction IsNot Nothing AndAlso dsAction.Tables.Count > 0 Then BindValue(dsAction.Tables(0))
                txtActionCode.IsReadOnly = True
                For Each oTab As DevExpress.Xpf.Core.DXTabItem In {tabAssociated, tabAutoChanging, tabCommands, tabEmail, tabTask}
                    oTab.Visibility = Visibility.Visible
                Next
                RefreshGrid()
            Else
                Me.Title = ResCode.GetResourceString("AddAction")
                txtActionCode.Text = ActionID
                If Not String.IsNullOrEmpty(CasePlan) Then dxlookupCaseTypes.EditValue = CasePlan
                RaAction.IsChecked = True
                RaProcessAssociation.IsChecked = True
                ' The lists hang on the saved action, so only its own settings are shown until it is saved.
                tabFollowupAction.Visibility = Visibility.Collapsed
                tabAutoChanging.Visibility = Visibility.Visible
                tabTask.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>Reloads the five lists of the action from the database.</summary>
    Private Sub RefreshGrid()
        Dim sCode As String = txtActionCode.Text.Trim
        If sCode = String.Empty Then Exit Sub
        Try
            gvFollowUp.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.AddNew
            gvFollowUp.ItemsSource = ListOf("FetchFollowupActions", "@Action", sCode)
            gvAssociatedDocuments.ItemsSource = ListOf("FetchActionDocuments", "@ActionCode", sCode)
            gvRecord.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.AddNew
            gvRecord.ItemsSource = ListOf("FetchActionCommands", "@ActionCode", sCode)
            gvEmail.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.AddNew
            gvEmail.ItemsSource = ListOf("FetchWorkFlowEmails", "@ActionCode", sCode)
            gvTask.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.AddNew
            gvTask.ItemsSource = ListOf("FetchDependentActions", "@ActionCode", sCode)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Shared Function ListOf(sSqlID As String, sParameter As String, sValue As String) As DataTable
        Return DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement(sSqlID), {New OleDbParameter(sParameter, sValue)})
    End Function

    ''' <summary>
    ''' The handlers to assign an action to or to authorise it (codes and names), from the same list as the task pages.
    ''' BindValue passes the handler the action names; the list holds every handler, so that one is in it.
    ''' </summary>
    Public Function LoadHandlersLookup(Optional ByVal sHandler As String = "") As DataTable
        Return DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetHandlersLookupList"))
    End Function

#End Region

#Region "Save and Cancel"

    ''' <summary>
    ''' Checks the code, description and case plan, then saves the action template with SaveCaseActionTemplate (its
    ''' fields as parameters, in the order of the case plan import's template actions, after the mode) and closes with
    ''' True.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            Dim sMessage As String = String.Empty
            If txtActionCode.Text.Trim = String.Empty Then
                sMessage = ResCode.GetResourceString("EnterCode")
            ElseIf txtAction.Text.Trim = String.Empty Then
                sMessage = ResCode.GetResourceString("EnterDescription")
            ElseIf dxlookupCaseTypes.EditValue Is Nothing Then
                sMessage = ResCode.GetResourceString("SelectCaseType")
            End If
            If sMessage <> String.Empty Then
                lblErrorMessage.Content = sMessage
                lblErrorMessage.Visibility = Visibility.Visible
                Exit Sub
            End If
            lblErrorMessage.Visibility = Visibility.Hidden

            Dim sWorkType As String = dxlookupCaseTypes.EditValue.ToString.Trim
            Dim sCategory As String = If(GetActionCategory(), "A")
            Dim oParams As OleDbParameter() = {
                New OleDbParameter("@Mode", If(String.Equals(AccessStatus, "Modify", StringComparison.OrdinalIgnoreCase), "Modify", "Add")),
                New OleDbParameter("@ACTIONCODE", txtActionCode.Text.Trim),
                New OleDbParameter("@DESC", txtAction.Text.Trim),
                New OleDbParameter("@WKTCODE", sWorkType),
                New OleDbParameter("@ACTTYPE", sCategory),
                New OleDbParameter("@ACTIONCATEGORY", sCategory),
                New OleDbParameter("@STATUS", ValueOf(lkStatus.EditValue)),
                New OleDbParameter("@PROCESSTYPE", If(GetProcessType(), String.Empty)),
                New OleDbParameter("@PUBLISHER", If(GetPublisher(), "N")),
                New OleDbParameter("@UPDATEFIELD", YesNo(chkAutoAlarm.IsChecked)),
                New OleDbParameter("@UPDATEVALUE", String.Empty),
                New OleDbParameter("@HIGHLIGHTED", YesNo(PMileStone.IsChecked)),
                New OleDbParameter("@MILESTONETYPE", String.Empty),
                New OleDbParameter("@PRIORITY", cmbPriority.Text),
                New OleDbParameter("@NEXTACTIONOPTIONAL", YesNo(RaProcessAssociation.IsChecked)),
                New OleDbParameter("@BILLABLE", YesNo(PBillable.IsChecked)),
                New OleDbParameter("@EMAIL", YesNo(RaEmail.IsChecked)),
                New OleDbParameter("@BILLDESCRIPTION", String.Empty),
                New OleDbParameter("@AssignActionTo", AssignTo()),
                New OleDbParameter("@ASSIGNHANDLER", ValueOf(lkFeehandler.EditValue)),
                New OleDbParameter("@AssignTeamActionTo", AssignTeamTo()),
                New OleDbParameter("@ASSIGNTEAM", ValueOf(lkTeam.EditValue)),
                New OleDbParameter("@ChargeValue", If(txtRecoverable.Text.Trim = String.Empty, "0", txtRecoverable.Text.Trim)),
                New OleDbParameter("@Arrangement", txtChargeArrangement.Text.Trim),
                New OleDbParameter("@ChargeInterest", If(RaPost.IsChecked = True, "1", "0")),
                New OleDbParameter("@Description", txtAction.Text.Trim),
                New OleDbParameter("@AutoPopulate", YesNo(chkAutoPopulate.IsChecked)),
                New OleDbParameter("@RequiredAction", YesNo(chkRequired.IsChecked)),
                New OleDbParameter("@AuthorisationRequired", CompletedBy()),
                New OleDbParameter("@Authby", ValueOf(lkhandler.EditValue)),
                New OleDbParameter("@ConfirmByPW", YesNo(chkPasswordRequired.IsChecked)),
                New OleDbParameter("@CASEWORKCODE", sWorkType),
                New OleDbParameter("@Flag", If(lkFlag.EditValue Is Nothing, "0", lkFlag.EditValue.ToString)),
                New OleDbParameter("@KYC", YesNo(PKYC.IsChecked)),
                New OleDbParameter("@HoldCasePlan", YesNo(chkHoldCurrentCase.IsChecked))}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveCaseActionTemplate"), oParams, True)
            Cancelled = False
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Cancelled = True
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Shared Function YesNo(bValue As Boolean?) As String
        Return If(bValue = True, "Y", "N")
    End Function

    Private Shared Function ValueOf(oValue As Object) As String
        Return If(oValue Is Nothing, String.Empty, oValue.ToString.Trim)
    End Function

    ''' <summary>The fee earner the action goes to: the letters BindValue reads back.</summary>
    Private Function AssignTo() As String
        If RaLogged.IsChecked = True Then Return "L"
        If RaCaseFee.IsChecked = True Then Return "C"
        If RaCasePartner.IsChecked = True Then Return "P"
        If RaClientFee.IsChecked = True Then Return "F"
        If RaCaseSecretary.IsChecked = True Then Return "S"
        If RaClientDelegate.IsChecked = True Then Return "D"
        If RaOther.IsChecked = True Then Return "O"
        Return String.Empty
    End Function

    Private Function AssignTeamTo() As String
        If RaLoggedTeam.IsChecked = True Then Return "L"
        If RaCaseTeam.IsChecked = True Then Return "C"
        If RaTeamOther.IsChecked = True Then Return "O"
        Return String.Empty
    End Function

    ''' <summary>Who may complete the action: the letters BindValue reads back.</summary>
    Private Function CompletedBy() As String
        If RaLoggedcompletion.IsChecked = True Then Return "L"
        If RaCaseFeecompletion.IsChecked = True Then Return "C"
        If RaCasePartnercompletion.IsChecked = True Then Return "P"
        If RaClientFeecompletion.IsChecked = True Then Return "F"
        If RaAnyPartner.IsChecked = True Then Return "A"
        If RaCaseSecretarycompletion.IsChecked = True Then Return "S"
        If RaClientDelegatecompletion.IsChecked = True Then Return "D"
        If RaOthercompletion.IsChecked = True Then Return "O"
        Return String.Empty
    End Function

#End Region

#Region "The lists' buttons"

    Private Sub barAddFollowUp_Click(sender As Object, e As RoutedEventArgs) Handles barAddFollowUp.Click
        FollowupAdd()
    End Sub

    Private Sub barModifyFollowUp_Click(sender As Object, e As RoutedEventArgs) Handles barModifyFollowUp.Click
        FollowupModify()
    End Sub

    Private Sub barDeleteFollowUp_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteFollowUp.Click
        FollowupDelete()
    End Sub

    Private Sub barAddAction_Click(sender As Object, e As RoutedEventArgs) Handles barAddAction.Click
        AddAssociated()
    End Sub

    Private Sub barChangeAction_Click(sender As Object, e As RoutedEventArgs) Handles barChangeAction.Click
        DoModifyAssociated()
    End Sub

    Private Sub AssociatedView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles AssociatedView.RowDoubleClick
        DoModifyAssociated()
    End Sub

    Private Sub barDeleteAction_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteAction.Click
        DeleteAssociated()
    End Sub

    Private Sub barAddCommands_Click(sender As Object, e As RoutedEventArgs) Handles barAddCommands.Click
        AddActionRecord()
    End Sub

    Private Sub barModifyCommands_Click(sender As Object, e As RoutedEventArgs) Handles barModifyCommands.Click
        Modify()
    End Sub

    Private Sub barDeleteCommands_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteCommands.Click
        delete()
    End Sub

    Private Sub barAddEmail_Click(sender As Object, e As RoutedEventArgs) Handles barAddEmail.Click
        AddEmail()
    End Sub

    Private Sub barModifyEmail_Click(sender As Object, e As RoutedEventArgs) Handles barModifyEmail.Click
        ModifyEmail()
    End Sub

    Private Sub barDeleteEmail_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteEmail.Click
        DeleteEmail()
    End Sub

    Private Sub barAddTask_Click(sender As Object, e As RoutedEventArgs) Handles barAddTask.Click
        AddTask()
    End Sub

    Private Sub barModifyTask_Click(sender As Object, e As RoutedEventArgs) Handles barModifyTask.Click
        ModifyTask()
    End Sub

    Private Sub barDeleteTask_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteTask.Click
        DeleteTask()
    End Sub

#End Region

End Class
