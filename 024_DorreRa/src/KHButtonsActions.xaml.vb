' Fills the case action window from a single action record and handles the window's follow-up and
' associated-document grids. BindValue reads only the first row of the table it is given. It loads
' each lookup's item list before setting that lookup's value, and maps one-letter codes onto check
' boxes and radio buttons. The follow-up and associated-document methods either open a modal
' dialog owned by this window or confirm and run a delete. They call RefreshGrid only when the
' dialog or the delete reports success. ModifyAssociated can be called directly, or deferred
' through DoModifyAssociated, which runs it once on an idle-priority dispatcher timer.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports DevExpress.Xpf.Editors
Imports EvlavelData
Imports KHSkins
Imports DorreRa.Forms.Document

Partial Public Class CaseActionWindow
    Inherits Window


    ''' <summary>
    ''' Only row 0 of dtAction is read. The action code box is filled from ActionID even when the
    ''' table is empty; in that case every other control keeps whatever it showed before.
    ''' </summary>
    Public Sub BindValue(ByVal dtAction As DataTable)
        txtActionCode.Text = ActionID
        If dtAction.Rows.Count <> 0 Then
            ' Case types are loaded with the retired flag "N" and the current CasePlan before the
            ' stored WKTCODE is assigned, so the lookup already has its list when its value is
            ' set.
            dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup("N", CasePlan)
            dxlookupCaseTypes.EditValue = dtAction.Rows(0).Item("WKTCODE").ToString.Trim
            lkStatus.EditValue = dtAction.Rows(0).Item("STATUS").ToString.Trim
            txtAction.Text = dtAction.Rows(0).Item("DESC").ToString.Trim

            cmbPriority.Text = dtAction.Rows(0).Item("PRIORITY").ToString.Trim

            ' The handler and team lookups follow the same order. The stored code is passed to the
            ' loader, and then the same code is set as the edit value.
            lkFeehandler.ItemsSource = LoadHandlersLookup(dtAction.Rows(0).Item("ASSIGNHANDLER").ToString.Trim)
            lkFeehandler.EditValue = dtAction.Rows(0).Item("ASSIGNHANDLER").ToString.Trim
            lkTeam.ItemsSource = LoadTeam(dtAction.Rows(0).Item("ASSIGNTEAM").ToString.Trim)
            lkTeam.EditValue = dtAction.Rows(0).Item("ASSIGNTEAM").ToString.Trim

            txtChargeArrangement.Text = dtAction.Rows(0).Item("Arrangement").ToString.Trim
            lkFlag.EditValue = Convert.ToByte(dtAction.Rows(0).Item("Flag"))
            ' Each Y/N column checks its box only for "Y". Any other value, including an empty
            ' one, unchecks it.
            If dtAction.Rows(0).Item("HIGHLIGHTED").ToString.Trim = "Y" Then
                PMileStone.IsChecked = True
            Else
                PMileStone.IsChecked = False
            End If
            If dtAction.Rows(0).Item("KYC").ToString = "Y" Then
                PKYC.IsChecked = True
            Else
                PKYC.IsChecked = False
            End If
            If dtAction.Rows(0).Item("BILLABLE").ToString.Trim = "Y" Then
                PBillable.IsChecked = True
            Else
                PBillable.IsChecked = False
            End If

            ' The code is trimmed before matching, so " E " checks RaEmail. A code with no
            ' matching Case, including an empty one, leaves every radio in the group as it was
            ' rather than clearing them. The last three codes set CPhotoID, CNonPhotoID and
            ' CCorporateID.
            Select Case dtAction.Rows(0).Item("ACTIONCATEGORY").ToString.Trim
                Case "A"
                    RaAction.IsChecked = True
                Case "F"
                    RaFixedDate.IsChecked = True
                Case "N"
                    RaNote.IsChecked = True
                Case "P"
                    RaAppoinment.IsChecked = True
                Case "R"
                    RaRemainder.IsChecked = True
                Case "E"
                    RaEmail.IsChecked = True
                Case "L"
                    RaLink.IsChecked = True
                Case "T"
                    RaPhone.IsChecked = True
                Case "D"
                    RaDictation.IsChecked = True
                Case "U"
                    Raundertaking.IsChecked = True
                Case "S"
                    RaStatute.IsChecked = True
                Case "C"
                    RaCritical.IsChecked = True
                Case "O"
                    RaCourt.IsChecked = True
                Case "M"
                    RaScanned.IsChecked = True
                Case "Q"
                    RaCheque.IsChecked = True
                Case "K"
                    CPhotoID.IsChecked = True
                Case "I"
                    CNonPhotoID.IsChecked = True
                Case "V"
                    CCorporateID.IsChecked = True
            End Select

            If dtAction.Rows(0).Item("HoldCasePlan").ToString = "Y" Then
                chkHoldCurrentCase.IsChecked = True
            Else
                chkHoldCurrentCase.IsChecked = False
            End If

            ' The publisher and process type groups behave the same way: an unmatched code selects
            ' nothing.
            Select Case dtAction.Rows(0).Item("PUBLISHER").ToString.Trim
                Case "P"
                    RaWEB.IsChecked = True
                Case "N"
                    RaNone.IsChecked = True
                Case "A"
                    RaAll.IsChecked = True
                Case "E"
                    RaExport.IsChecked = True
            End Select

            Select Case dtAction.Rows(0).Item("PROCESSTYPE").ToString.Trim
                Case "I"
                    RaIn.IsChecked = True
                Case "O"
                    RaOut.IsChecked = True
                Case "P"
                    RaProcess.IsChecked = True
            End Select


            If dtAction.Rows(0).Item("AutoPopulate").ToString.Trim = "Y" Then
                chkAutoPopulate.IsChecked = True
            Else
                chkAutoPopulate.IsChecked = False
            End If

            If dtAction.Rows(0).Item("RequiredAction").ToString.Trim = "Y" Then
                chkRequired.IsChecked = True
            Else
                chkRequired.IsChecked = False
            End If

            If dtAction.Rows(0).Item("UPDATEFIELD").ToString.Trim = "Y" Then
                chkAutoAlarm.IsChecked = True
            Else
                chkAutoAlarm.IsChecked = False
            End If

            ' Unlike the Select Case groups, this pair always ends with one radio checked. "Y"
            ' selects RaProcessAssociation, and every other value selects RaAssociateAction.
            If dtAction.Rows(0).Item("NEXTACTIONOPTIONAL").ToString.Trim = "Y" Then
                RaProcessAssociation.IsChecked = True
            Else
                RaAssociateAction.IsChecked = True
            End If

            txtRecoverable.Text = dtAction.Rows(0).Item("ChargeValue").ToString.Trim

            ' ChargeInterest uses "1" as its true value rather than "Y".
            If dtAction.Rows(0).Item("ChargeInterest").ToString.Trim = "1" Then
                RaPost.IsChecked = True
            Else
                RaPost.IsChecked = False
            End If

            ' AssignActionTo and AuthorisationRequired below share the letters L, C, P, F, O, S
            ' and D. The authorisation group also accepts "A", and the team group accepts only L,
            ' C and O.
            Select Case dtAction.Rows(0).Item("AssignActionTo").ToString.Trim
                Case "L"
                    RaLogged.IsChecked = True
                Case "C"
                    RaCaseFee.IsChecked = True
                Case "P"
                    RaCasePartner.IsChecked = True
                Case "F"
                    RaClientFee.IsChecked = True
                Case "O"
                    RaOther.IsChecked = True
                Case "S"
                    RaCaseSecretary.IsChecked = True
                Case "D"
                    RaClientDelegate.IsChecked = True

            End Select


            Select Case dtAction.Rows(0).Item("AuthorisationRequired").ToString.Trim
                Case "L"
                    RaLoggedcompletion.IsChecked = True
                Case "C"
                    RaCaseFeecompletion.IsChecked = True
                Case "P"
                    RaCasePartnercompletion.IsChecked = True
                Case "F"
                    RaClientFeecompletion.IsChecked = True
                Case "A"
                    RaAnyPartner.IsChecked = True
                Case "O"
                    RaOthercompletion.IsChecked = True
                Case "S"
                    RaCaseSecretarycompletion.IsChecked = True
                Case "D"
                    RaClientDelegatecompletion.IsChecked = True
            End Select

            Select Case dtAction.Rows(0).Item("AssignTeamActionTo").ToString.Trim
                Case "L"
                    RaLoggedTeam.IsChecked = True
                Case "C"
                    RaCaseTeam.IsChecked = True
                Case "O"
                    RaTeamOther.IsChecked = True
            End Select

            If dtAction.Rows(0).Item("ConfirmByPW").ToString.Trim = "Y" Then
                chkPasswordRequired.IsChecked = True
            Else
                chkPasswordRequired.IsChecked = False
            End If

            ' The authorising handler lookup is filled the same way as lkFeehandler: its list is
            ' loaded with the stored Authby code, and then that code is set as the value.
            lkhandler.ItemsSource = LoadHandlersLookup(dtAction.Rows(0).Item("Authby").ToString.Trim)
            lkhandler.EditValue = dtAction.Rows(0).Item("Authby").ToString.Trim
        End If
    End Sub

    ''' <summary>
    ''' Runs the statement stored under "GetCaseTypeLookupList". OleDb commands bind parameters by
    ''' position, so the order of Params must match the statement's placeholders.
    ''' </summary>
    Public Function LoadCaseTypeLookup(Optional ByVal Retired As String = "N", Optional ByVal CP As String = "") As DataTable

        Dim moDs As DataTable
        Dim Params(1) As OleDbParameter
        Params(0) = New OleDbParameter("@Retired", Retired)
        Params(1) = New OleDbParameter("@CasePlan", CP)

        moDs = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseTypeLookupList"), Params)
        Return moDs


    End Function

    ''' <summary>
    ''' Runs the "GetHandlersTeam" statement with a single team parameter, which defaults to an
    ''' empty string.
    ''' </summary>
    Public Function LoadTeam(Optional ByVal Team As String = "") As DataTable

        Dim moDs As DataTable
        Dim Params(0) As OleDbParameter
        Params(0) = New OleDbParameter("@Team", Team)

        moDs = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetHandlersTeam"), Params)
        Return moDs


    End Function

    ''' <summary>
    ''' Opens the follow-up dialog in "Add" mode with the current action code and description, and
    ''' an empty fourth argument. The grid is refreshed only when ShowDialog returns True.
    ''' </summary>
    Public Sub FollowupAdd()
        Dim setitem As New FollowUpAction("Add", txtActionCode.Text, txtAction.Text, "")

        setitem.Owner = Window.GetWindow(Me)
        Dim isAdded As Boolean? = setitem.ShowDialog
        If isAdded Then
            RefreshGrid()
        End If
    End Sub
    Public Sub FollowupModify()
        Dim setitem As FollowUpAction

        ' The check on the focused row's ACTION keeps the dialog from opening when the grid has no
        ' focused row. That row's trimmed NEXTACTION identifies the follow-up to edit.
        If gvFollowUp.GetFocusedRowCellValue("ACTION") IsNot Nothing Then

            setitem = New FollowUpAction("Modify", txtActionCode.Text, txtAction.Text, gvFollowUp.GetFocusedRowCellValue("NEXTACTION").ToString.Trim)

            setitem.Owner = Window.GetWindow(Me)
            Dim isModify As Boolean? = setitem.ShowDialog
            If isModify Then
                RefreshGrid()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Asks for confirmation with the Yes button first and the No button second. The delete runs
    ''' only when ShowMessage returns 1.
    ''' </summary>
    Public Sub FollowupDelete()
        If gvFollowUp.GetFocusedRowCellValue("ACTION") IsNot Nothing Then
            Dim ret As Integer
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkin.GetResourceString("NoButton"))

            ret = ShowMessage(Window.GetWindow(Me), GetResourceString("DeleteFollowup"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, buttons, Nothing, 2)

            If ret = 1 Then
                Dim Params(1) As OleDbParameter
                ' The follow-up row is keyed by the trimmed ActionID and the focused row's
                ' NEXTACTION.
                Params(0) = New OleDbParameter("@Action", ActionID.Trim)
                Params(1) = New OleDbParameter("@NextAction", gvFollowUp.GetFocusedRowCellValue("NEXTACTION").ToString.Trim)

                ' The delete counts as successful only when ExecuteScalar's result equals "True".
                ' For any other result the grid is left unrefreshed.
                If moKHD.ExecuteScalar(GetSQLStatement("DelteFollowupActions"), Params, True) = "True" Then
                    RefreshGrid()

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the associated-document dialog in "Add" mode for the trimmed action code with no
    ''' document chosen, and refreshes the grid when it returns True.
    ''' </summary>
    Public Sub AddAssociated()
        Dim setitem As New AssociatedDocumentDialog("Add", txtActionCode.Text.Trim, "")

        setitem.Owner = Window.GetWindow(Me)
        Dim isAdded As Boolean? = setitem.ShowDialog
        If isAdded Then
            RefreshGrid()
        End If
    End Sub

    ''' <summary>
    ''' Stops and discards any timer still pending, so repeated calls before the application goes
    ''' idle still produce one dialog. tModifyAssociate is the event source of a Handles clause, so
    ''' assigning a new timer to it wires that timer's Tick to tModifyAssociate_Tick.
    ''' </summary>
    Private Sub DoModifyAssociated()
        If Not tModifyAssociate Is Nothing Then
            Try
                tModifyAssociate.Stop()
            Catch
            End Try
            tModifyAssociate = Nothing
        End If

        tModifyAssociate = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        tModifyAssociate.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped and cleared before ModifyAssociated runs, so each DoModifyAssociated
    ''' call opens the dialog at most once, after the dispatcher has finished its higher-priority
    ''' work.
    ''' </summary>
    Private Sub tModifyAssociate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tModifyAssociate.Tick
        If Not tModifyAssociate Is Nothing Then
            Try
                tModifyAssociate.Stop()
            Catch
            End Try
            tModifyAssociate = Nothing
        End If
        ModifyAssociated()

    End Sub

    ''' <summary>
    ''' Does nothing when no row is focused, judged by the CODE cell. Otherwise it passes the
    ''' focused row's trimmed DOCUMENT to the dialog in "Modify" mode.
    ''' </summary>
    Public Sub ModifyAssociated()
        Dim setitem As AssociatedDocumentDialog
        If gvAssociatedDocuments.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            setitem = New AssociatedDocumentDialog("Modify", txtActionCode.Text.Trim, gvAssociatedDocuments.GetFocusedRowCellValue("DOCUMENT").ToString.Trim)

            setitem.Owner = Window.GetWindow(Me)
            Dim isAdded As Boolean? = setitem.ShowDialog
            If isAdded Then
                RefreshGrid()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same focused-row check and Yes/No confirmation as FollowupDelete. Here the action
    ''' key comes from the trimmed text box rather than from ActionID.
    ''' </summary>
    Public Sub DeleteAssociated()
        If gvAssociatedDocuments.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim ret As Integer
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkin.GetResourceString("NoButton"))

            ret = ShowMessage(Window.GetWindow(Me), GetResourceString("DeleteAssociates"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, buttons, Nothing, 2)

            If ret = 1 Then
                Dim Params(1) As OleDbParameter
                Params(0) = New OleDbParameter("@ActionID", txtActionCode.Text.Trim)
                Params(1) = New OleDbParameter("@Document", gvAssociatedDocuments.GetFocusedRowCellValue("DOCUMENT").ToString.Trim)

                ' As with follow-ups, the grid is refreshed only when the scalar result equals
                ' "True".
                If moKHD.ExecuteScalar(GetSQLStatement("DeleteAssociateAction"), Params, True) = "True" Then
                    RefreshGrid()

                End If

            End If
        End If
    End Sub

End Class
