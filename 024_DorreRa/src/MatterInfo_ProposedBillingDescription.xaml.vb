' Validates the matter details form and saves it to the database. UpdateMatterDetails first checks
' the required lookups and the description, warning and returning False on the first gap.
' Otherwise it may ask whether to clear the statute date, turns radio buttons into rate and
' billing codes, and sends every control's value in one parameter array to MATUpdateMatterDetails,
' which reports back through an output @Result. It then logs rate changes, can run the statute
' clear statement, can offer a case field import when the case plan changed, and reloads the
' current matter through Globals.
Imports System.Data.OleDb
Imports System.Windows

Partial Public Class MatterDetailsWindow
    Inherits Window
    Implements ICenterForm, IDialog

    ''' <summary>
    ''' Returns a Boolean boxed as Object. It is False when a validation check stops the save and
    ''' True in every other case, including when a later step throws, because the Catch block logs
    ''' the error and falls through to Return True. Callers that need to know whether the database
    ''' write ran cannot learn it from this value.
    ''' </summary>
    Private Function UpdateMatterDetails() As Object
        ' The list is shared by the validation branches, but only one branch can run, so it never
        ' holds more than the single OK caption.
        Dim lstButtons As New List(Of String)
        Dim iResult As Integer
        Dim oResultParam As OleDbParameter
        Dim bClearStatute As Boolean
        Dim sBillingMethod As String
        Dim sBillingType As String
        Dim lStatuteWarning As Long
        Dim sLocation As String
        Dim aParams() As OleDbParameter
        Dim oCaseDiary As CaseDiaryPage
        Dim lClearWarning As Long

        ' The checks run in a fixed order, so the user is only told about the first missing field.
        ' Work type and case plan are compared to "" rather than tested for Nothing; VB's
        ' late-bound comparison treats Nothing as equal to "", so an unset lookup also fails those
        ' checks.
        If lkFeeEarner.EditValue Is Nothing Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        ElseIf lkPartner.EditValue Is Nothing Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("selectPartner", Globals.PartnerLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        ElseIf lkDepartment.EditValue Is Nothing Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectDept"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        ElseIf lkWorkType.EditValue = "" Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("WorkType"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        ElseIf lkCasePlan.EditValue = "" Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CasePlan", Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        ElseIf txtDescription.Text.Trim() = "" Then
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotSaveDraftBillNoDescription"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 2)
            Return False
        Else
            ' The result parameter is created before the array so the same object can be placed
            ' last in it and read back after execution.
            oResultParam = New OleDbParameter("@Result", 0)
            bClearStatute = False

            ' The prompt appears only when the statute editor is empty and
            ' _StatusDate still holds the date loaded earlier. Answering No leaves
            ' bClearStatute False, and only the main update runs.
            If (Not deStatute.DateTime.HasValue) And Convert.ToString(_StatusDate) <> "" Then
                Dim lstYesNo As New List(Of String)
                lstYesNo.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                lstYesNo.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim iAnswer As Integer = Globals.ShowMessage(Window.GetWindow(Me), "Are you sure you want complete the statute date on this " & Globals.CaseLabel, ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstYesNo, Nothing, 2)
                ' Yes is added first to lstYesNo, and the code treats a reply of 1 as that choice.
                ' Any other reply leaves the statute date in place.
                If iAnswer = 1 Then
                    bClearStatute = True
                End If
            End If

            ' When neither radio button in a group is checked, an empty string is sent for that
            ' code.
            sBillingMethod = ""
            sBillingType = ""

            ' If no rate button is checked, ChargeRateLevel keeps whatever value it already had.
            ' For example, with rb3 checked it becomes 3 and is sent as @ChargeRateLevel.
            If rb1.IsChecked = True Then
                ChargeRateLevel = 1
            ElseIf rb2.IsChecked = True Then
                ChargeRateLevel = 2
            ElseIf rb3.IsChecked = True Then
                ChargeRateLevel = 3
            ElseIf rb4.IsChecked = True Then
                ChargeRateLevel = 4
            ElseIf rb5.IsChecked = True Then
                ChargeRateLevel = 5
            End If

            ' Billing type is sent as "M" or "N" and billing method as "C" or "T".
            If rbBillingTypeMonthly.IsChecked Then
                sBillingType = "M"
            ElseIf rbBillingTypeNormal.IsChecked Then
                sBillingType = "N"
            End If

            If rbBillingMethodCharge.IsChecked Then
                sBillingMethod = "C"
            ElseIf rbBillingMethodTime.IsChecked Then
                sBillingMethod = "T"
            End If

            Try
                ' An empty StatuteWarning setting gives 0. Text that cannot convert, such as
                ' "abc", throws inside the inner Try; that exception is swallowed, and
                ' lStatuteWarning keeps its default of 0.
                If String.IsNullOrEmpty(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning")) Then
                    lStatuteWarning = 0
                Else
                    Try
                        lStatuteWarning = Convert.ToInt64(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning"))
                    Catch ex As Exception
                    End Try
                End If

                ' If nothing is selected in the location box, the typed text is sent as it is;
                ' otherwise the selected item's Code is sent.
                If cmLocation.SelectedItem Is Nothing Then
                    sLocation = cmLocation.Text
                Else
                    sLocation = CType(cmLocation.SelectedItem, ItemLocation).Code
                End If

                ' startDate is brought into line with the editor. When the editor is empty, the
                ' lifted nullable comparison yields Nothing, which If treats as False, so
                ' startDate keeps its earlier value and .Value is never read.
                If Not startDate.Date = deStarted.DateTime Then
                    startDate = deStarted.DateTime.Value
                End If

                ' OleDb matches parameters by position, not name, so this order, with oResultParam
                ' last, must follow the statement. Unset lookups become "". Empty numeric boxes
                ' become 0.0, and other text is passed as entered for the provider to convert.
                ' @Started is "" when startDate is DateTime.MinValue. The statute limit and
                ' @ClDateAccept join the chosen date with the current short time; for example, a
                ' picked date plus the time of saving becomes one DateTime. The other empty dates
                ' are sent as DBNull.
                aParams = {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                           New OleDbParameter("@ClientCode", txtClientCode.Text),
                           New OleDbParameter("@Matter", txtMatter.Text),
                           New OleDbParameter("@Description", txtDescription.Text),
                           New OleDbParameter("@FeeEarner", If(lkFeeEarner.EditValue Is Nothing, "", lkFeeEarner.EditValue)),
                           New OleDbParameter("@Secretary", If(lkSecretary.EditValue Is Nothing, "", lkSecretary.EditValue)),
                           New OleDbParameter("@Partner", If(lkPartner.EditValue Is Nothing, "", lkPartner.EditValue)),
                           New OleDbParameter("@Department", If(lkDepartment.EditValue Is Nothing, "", lkDepartment.EditValue)),
                           New OleDbParameter("@WorkType", If(lkWorkType.EditValue Is Nothing, "", lkWorkType.EditValue)),
                           New OleDbParameter("@OldRef", txtOldReference.Text),
                           New OleDbParameter("@UserPrompt1", txtFileReference.Text),
                           New OleDbParameter("@UserPrompt2", txtReference2.Text),
                           New OleDbParameter("@UserPrompt3", txtReference3.Text),
                           New OleDbParameter("@YourRef", txtYourReference.Text),
                           New OleDbParameter("@Statement", chkIsStatement.IsChecked),
                           New OleDbParameter("@MarkAsImportance", chkIsImportant.IsChecked),
                           New OleDbParameter("@CasePlan", If(lkCasePlan.EditValue Is Nothing, "", lkCasePlan.EditValue)),
                           New OleDbParameter("@CaseStatus", If(lkCaseStatus.EditValue Is Nothing, "", lkCaseStatus.EditValue)),
                           New OleDbParameter("@FileColour", If(lkFileColour.EditValue Is Nothing, "", lkFileColour.EditValue)),
                           New OleDbParameter("@ValueToClient", If(txtValidToClient.Text = "", 0.0, txtValidToClient.Text)),
                           New OleDbParameter("@Started", If(startDate = DateTime.MinValue, "", startDate)),
                           New OleDbParameter("@StatuteLimit", If(deStatute.DateTime.HasValue, Convert.ToDateTime(CStr(deStatute.DateTime.Value) & " " & Now.ToShortTimeString()), DBNull.Value)),
                           New OleDbParameter("@DepositName", txtDepositName.Text),
                           New OleDbParameter("@EstimatedFees", If(txtEstimatedFees.Text = "", 0.0, txtEstimatedFees.Text)),
                           New OleDbParameter("@FixedFee", If(chkFixedFees.IsChecked = True, "Y", "N")),
                           New OleDbParameter("@ExpBillDate", If(deExpBillDate.DateTime.HasValue, DateTime.Parse(CStr(deExpBillDate.DateTime.Value)), DBNull.Value)),
                           New OleDbParameter("@IsEstimateGiven", chkIsEstimateGiven.IsChecked),
                           New OleDbParameter("@IsSection13", chkIsSection13.IsChecked),
                           New OleDbParameter("@OutlayBudget", If(txtOutLayBudget.Text = "", 0.0, txtOutLayBudget.Text)),
                           New OleDbParameter("@Type", If(lkDepositType.EditValue Is Nothing, "", lkDepositType.EditValue)),
                           New OleDbParameter("@Comments", txtComments.Text),
                           New OleDbParameter("@ChargeRateLevel", ChargeRateLevel),
                           New OleDbParameter("@EffectivelyComplete", chkEffectivelyComplete.IsChecked),
                           New OleDbParameter("@Premises", txtPremises.Text),
                           New OleDbParameter("@Overridename", txtOverrideClientName.Text),
                           New OleDbParameter("@OverrideSalutation", txtOverrideSalutation.Text),
                           New OleDbParameter("@OverrideAddress", txtOverrideClientAddress.Text),
                           New OleDbParameter("@ChargeArrangement", If(lkChargeArrangement.EditValue Is Nothing, "", lkChargeArrangement.EditValue)),
                           New OleDbParameter("@DebtCollectedUnderCurrentArrangement", If(txtCurrentArrangement.Text = "", 0.0, txtCurrentArrangement.Text)),
                           New OleDbParameter("@TotalDebtAmountCollected", If(txtAmountCollected.Text = "", "0", txtAmountCollected.Text)),
                           New OleDbParameter("@ChargeOutRateIndicator", chkMatterChargeOutRateIndicator.IsChecked),
                           New OleDbParameter("@BillingType", sBillingType),
                           New OleDbParameter("@BillingMethod", sBillingMethod),
                           New OleDbParameter("@Publish", chkPublish.IsChecked),
                           New OleDbParameter("@ClBenYn", If(chkIsBeneficary.IsChecked = True, "Y", "N")),
                           New OleDbParameter("@ClExeYn", If(chkIsExecutor.IsChecked = True, "Y", "N")),
                           New OleDbParameter("@ClDateAccept", If(ddDateofDeath.DateTime.HasValue, Convert.ToDateTime(CStr(ddDateofDeath.DateTime.Value) & " " & Now.ToShortTimeString()), "")),
                           New OleDbParameter("@CSBalDept", If(txtBalanceOfDebt.Text = "", 0.0, txtBalanceOfDebt.Text)),
                           New OleDbParameter("@CsOrgDebt", If(txtOrginalDebt.Text = "", 0.0, txtOrginalDebt.Text)),
                           New OleDbParameter("@CsRecordNo", If(txtRecordNo.Text = "", 0, txtRecordNo.Text)),
                           New OleDbParameter("@CsInterestCode", If(lkInterestCode.EditValue Is Nothing, "", lkInterestCode.EditValue)),
                           New OleDbParameter("@ShowInAlert", IIf(ShowCommentinAlert.IsChecked.Value, "Y", "N")),
                           New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@TeamCode", CurrentUser.msCurrentHandlerTeam),
                           New OleDbParameter("@ActionCode", DBCode.moKHD.GetSAMValue("Risk Management", "StatuteActionCode")),
                           New OleDbParameter("@SatuteWarning", lStatuteWarning),
                           New OleDbParameter("@CompositeBillingMatter", If(lkCompositeBillingMatter.EditValue Is Nothing, "", lkCompositeBillingMatter.EditValue)),
                           New OleDbParameter("@Branch", If(lkBranch.EditValue Is Nothing, "", lkBranch.EditValue)),
                           New OleDbParameter("@DateFileClosed", If(txtDateFileClosed.Text <> "", txtDateFileClosed.Text, DBNull.Value)),
                           New OleDbParameter("@location", sLocation),
                           New OleDbParameter("@Archivelocation", txtArchiveLocation.Text),
                           New OleDbParameter("@FileBarCodeNo", txtFileBarCodeNo.Text),
                           New OleDbParameter("@BoxBarCodeNo", txtBoxBarCodeNo.Text),
                           New OleDbParameter("@BoxNumber", txtBoxNo.Text),
                           New OleDbParameter("@ExpectedDestroyDate", If(deExpectedDestroyedDate.DateTime.HasValue, DateTime.Parse(CStr(deExpectedDestroyedDate.DateTime.Value)), DBNull.Value)),
                           New OleDbParameter("@ActualDestroyDate", If(deActualDestroyedDate.DateTime.HasValue, DateTime.Parse(CStr(deActualDestroyedDate.DateTime.Value)), DBNull.Value)),
                           New OleDbParameter("@DestroyedBy", If(lkDestroyedBy.EditValue Is Nothing, "", lkDestroyedBy.EditValue)),
                           New OleDbParameter("@CheckCharacter", txtRevenueCheckCharacter.Text),
                           New OleDbParameter("@AdditionalCheckCharacter", txtRevenueAdditionalCheckCharacter.Text),
                           New OleDbParameter("@BillingFEe", If(lkBillingFeeEarner.EditValue Is Nothing, "", lkBillingFeeEarner.EditValue)),
                           New OleDbParameter("@NoWinNoFee", If(chkNowinnofee.IsChecked, "Y", "N")),
                           New OleDbParameter("@FeeType", If(lueFeeType.EditValue Is Nothing, DBNull.Value, lueFeeType.EditValue)),
                           oResultParam}

                ' The output direction and a 255 size are set before execution so that @Result can
                ' carry a value back.
                oResultParam.Direction = ParameterDirection.Output
                oResultParam.Size = 255
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATUpdateMatterDetails"), aParams, True)
                ' iResult is checked further down. A value of 0 triggers GetExceptionLog after the
                ' other follow-up steps.
                iResult = CInt(oResultParam.Value)

                ' The rate change log is written after the main update, whatever @Result holds.
                SaveRateChangesLog()

                If bClearStatute Then
                    ' The warning setting is read again and parsed the same way as before: empty
                    ' or non-numeric values leave 0.
                    If String.IsNullOrEmpty(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning")) Then
                        lClearWarning = 0
                    Else
                        Try
                            lClearWarning = Convert.ToInt64(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning"))
                        Catch ex As Exception
                        End Try
                    End If
                    ' @StatuteLimit comes from _StatusDate, the previously stored date,
                    ' because the editor is now empty. The clear step runs only after
                    ' the main update has executed without throwing.
                    Dim aClearParams() As OleDbParameter = {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                                                            New OleDbParameter("@StatuteLimit", Convert.ToDateTime(_StatusDate)),
                                                            New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler),
                                                            New OleDbParameter("@TeamCode", CurrentUser.msCurrentHandlerTeam),
                                                            New OleDbParameter("@SatuteWarning", lClearWarning)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATClearStatueDate"), aClearParams, True)
                End If

                ' Only the first child that is a CaseDiaryPage is kept. Once oCaseDiary is set,
                ' the Nothing check stops later matches from replacing it.
                oCaseDiary = Nothing
                For Each oChild As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If oCaseDiary Is Nothing Then
                        oCaseDiary = TryCast(oChild, CaseDiaryPage)
                    End If
                Next

                ' The import prompt only appears when the case plan at load differs from the one
                ' at close, and only when UDFCount for the matter is not zero. ImportCaseUDF runs
                ' only when the reply is 1, which matches Yes, the first button.
                If OnLoadCasePlan <> OnCloseCasePlan Then
                    Dim aCountParams() As OleDbParameter = {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)}
                    If Not DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("UDFCount"), aCountParams, True) = 0 Then
                        Dim lstImportButtons As New List(Of String)
                        lstImportButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                        lstImportButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                        Dim iImport As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RibbonOtherCaseImport"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Question, lstImportButtons, Nothing, 1)
                        If iImport = 1 Then
                            Dim aImportParams() As OleDbParameter = {New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)}
                            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ImportCaseUDF"), aImportParams, True)
                        End If
                    End If
                End If

                ' A zero @Result is taken as grounds to call GetExceptionLog. The matter is still
                ' reloaded afterwards.
                If iResult = 0 Then
                    GetExceptionLog()
                End If

                With Globals.oMainWindow
                    ' The matter is reloaded after all database writes so the form fields show the
                    ' saved data. The closed icon is only ever made visible here; this method
                    ' never hides it.
                    Globals.SetCurrentMatterAndFormFields(Globals.oMainWindow.moCurrentMatter.MatterCode, False, True)
                    If IsMatterClosed Then
                        .ctrTopBar.ctrTopBarClientCase.ImgCaseClosed.Visibility = Visibility.Visible
                    End If
                End With
            Catch ex As Exception
                ' An exception from any step after validation is logged, and every step after it
                ' is skipped, including the matter reload.
                Application.LogHandledError(ex)
            End Try

            ' This line is reached only once every validation check has passed.
            Return True
        End If
    End Function
End Class
