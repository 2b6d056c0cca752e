' Fills the system configuration dialog from several stores, and writes one group of client and
' bank settings back to the database. FetchSystemConfigurationFromFile reads console and SAM
' entries through moKHD and puts them into text boxes, check boxes, radio buttons and lookups.
' Notification settings are read first from SharedProc's configuration store and otherwise from
' the SAM "Notify" section. Values found in SAM are copied into that store, so the next load takes
' the first path. SaveRevenueClientCode sends the dialog's client, referral and EFT fields to a
' named SQL statement, then calls GetRevenueClientCode to reload the related variables.
Imports System.Data.OleDb
Imports EvlavelData
Imports KHCommonControls
Imports DevExpress.Xpf.Editors

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window

#Region "Members"


#End Region

#Region "Fetch total system configuration"

    ''' <summary>
    ''' Reads every setting and assigns it to its control, one control at a time; nothing is saved
    ''' here except the notification settings copied or normalised into SharedProc's store.
    ''' </summary>
    Private Sub FetchSystemConfigurationFromFile()
        ' Any exception caught by the outer handler is logged and ends the method, so the controls
        ' after the failing read keep their previous or default values.
        Try

            'console
            txtOutlookTPSPath.Text = moKHD.GetConsoleValue("console", "Path")
            txtClarionExePath.Text = moKHD.GetConsoleValue("console", "ExePath")
            txtOutlookExe.Text = moKHD.GetConsoleValue("console", "OutlookExepath")
            ' The box is checked only when the entry is exactly "1"; an empty or missing entry
            ' leaves it unchecked.
            chkAutoCreateTask.IsChecked = moKHD.GetConsoleValue("console", "AutoCreateTask") = "1"

            ' AlarmSystem
            chkLaunchAlarmSystemAtStartup.IsChecked = moKHD.GetConsoleValue("AlarmSystem", "Launch") = "1"

            ' Risk Management
            txtStatuteDateWarning.Text = moKHD.GetSAMValue("Risk Management", "StatuteWarning")
            txtUndertaking.Text = moKHD.GetSAMValue("Risk Management", "UndertakingWarning")
            txtUndertakingActionCode.Text = moKHD.GetSAMValue("Risk Management", "UndertakingActionCode")
            txtStatuteDateActionCode.Text = moKHD.GetSAMValue("Risk Management", "StatuteActionCode")

            ' Database 
            txtSqlIsolationLevel.EditValue = moKHD.GetSAMValue("database", "ISOLATION_LEVEL")
            ' The lock timeout text is copied as read, with no numeric check, so an invalid entry
            ' shows in the field unchanged.
            SELockTimeOut.Text = moKHD.GetSAMValue("database", "LockTimeOut")

            ' These flags use "Y" rather than the "1" used by the console entries, so each read
            ' must compare against the marker its own section uses.
            chkCloseMatterTimeBarred.IsChecked = moKHD.GetSAMValue("TimeBarred", "TimeBarred") = "Y"
            chkSupplierRemittance.IsChecked = moKHD.GetSAMValue("SupplierRemittance", "On") = "Y"

            ' One variable is reused for all six notification settings and reset to empty before
            ' each read, so a value from one setting cannot carry into the next.
            Dim NotifyValue As String = String.Empty

            ' A failure reading the store is swallowed, which leaves the value empty and sends it
            ' to the SAM fallback below.
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("InvoiceApprover")
            Catch
            End Try
            ' SAM is read only when the store gives nothing, so once the store holds a value,
            ' later changes to the SAM entry are not picked up.
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "InvoiceApprover")
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("InvoiceApprover", NotifyValue)
                    Else
                        ' For the approver addresses the store is written even when SAM is empty,
                        ' so the key exists; its empty value still sends the next load back to
                        ' SAM.
                        SharedProc.SetConfigurationSetting("InvoiceApprover", String.Empty)
                    End If
                Catch ex As Exception
                End Try
            End If
            ' The text is trimmed for display, but the copy written to the store above keeps any
            ' surrounding spaces.
            txtInvoiceApproverEmail.Text = NotifyValue.Trim

            NotifyValue = String.Empty
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("NotifyReleasedInv")
            Catch
            End Try
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "NotifyReleasedInv")
                    ' For yes/no settings an empty SAM value is not written here; the check below
                    ' writes "N" instead.
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("NotifyReleasedInv", NotifyValue)
                    End If
                Catch ex As Exception
                End Try
            End If
            NotifyValue = NotifyValue.Trim
            ' Anything other than "Y" or "N" after trimming is forced to "N" and written back,
            ' e.g. a SAM value "1" is first copied to the store, then replaced with "N" and shown
            ' unchecked.
            If NotifyValue <> "N" And
               NotifyValue <> "Y" Then
                NotifyValue = "N"
                SharedProc.SetConfigurationSetting("NotifyReleasedInv", NotifyValue)
            End If
            ' The box is checked only for "Y"; after normalisation the only other value is "N".
            chkNotifyReleasedReturnedInvoice.IsChecked = (NotifyValue = "Y")

            NotifyValue = String.Empty
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("NotifyApprovedInv")
            Catch
            End Try
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "NotifyApprovedInv")
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("NotifyApprovedInv", NotifyValue)
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Same normalisation as for released invoices, applied to the approved-invoice setting
            ' under its own key.
            NotifyValue = NotifyValue.Trim
            If NotifyValue <> "N" And
               NotifyValue <> "Y" Then
                NotifyValue = "N"
                SharedProc.SetConfigurationSetting("NotifyApprovedInv", NotifyValue)
            End If
            chkNotifyApprovedInvoice.IsChecked = (NotifyValue = "Y")

            NotifyValue = String.Empty
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("ChequeApprover")
            Catch
            End Try
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "ChequeApprover")
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("ChequeApprover", NotifyValue)
                    Else
                        SharedProc.SetConfigurationSetting("ChequeApprover", String.Empty)
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Same pattern as the invoice approver, reading the cheque approver address under its
            ' own key.
            txtChequeApproverEmail.Text = NotifyValue.Trim

            NotifyValue = String.Empty
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("NotifyReleasedChq")
            Catch
            End Try
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "NotifyReleasedChq")
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("NotifyReleasedChq", NotifyValue)
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Same yes/no normalisation, applied to the released/returned cheque setting.
            NotifyValue = NotifyValue.Trim
            If NotifyValue <> "N" And
               NotifyValue <> "Y" Then
                NotifyValue = "N"
                SharedProc.SetConfigurationSetting("NotifyReleasedChq", NotifyValue)
            End If
            chkNotifyReleasedReturnedCheque.IsChecked = (NotifyValue = "Y")

            NotifyValue = String.Empty
            Try
                NotifyValue = SharedProc.GetConfigurationSetting("NotifyApprovedChq")
            Catch
            End Try
            If String.IsNullOrEmpty(NotifyValue) = True Then
                Try
                    NotifyValue = moKHD.GetSAMValue("Notify", "NotifyApprovedChq")
                    If String.IsNullOrEmpty(NotifyValue) = False Then
                        SharedProc.SetConfigurationSetting("NotifyApprovedChq", NotifyValue)
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Same yes/no normalisation, applied to the approved-cheque setting.
            NotifyValue = NotifyValue.Trim
            If NotifyValue <> "N" And
               NotifyValue <> "Y" Then
                NotifyValue = "N"
                SharedProc.SetConfigurationSetting("NotifyApprovedChq", NotifyValue)
            End If
            chkNotifyApprovedCheque.IsChecked = (NotifyValue = "Y")

            ' Only "0", "1" and "2" select a radio button; any other value leaves all three as
            ' they were. The entry is read again for each branch.
            If moKHD.GetSAMValue("Money Laundering", "MoneyLaunderingCheck") = "0" Then
                rbMoneyLaunderingNoCheck.IsChecked = True
            ElseIf moKHD.GetSAMValue("Money Laundering", "MoneyLaunderingCheck") = "1" Then
                rbMoneyLaunderingCheck.IsChecked = True
            ElseIf moKHD.GetSAMValue("Money Laundering", "MoneyLaunderingCheck") = "2" Then
                rbMoneyLaunderingCheck0000Matter.IsChecked = True
            End If

            Dim MLDepartment As String = moKHD.GetSAMValue("Money Laundering", "Dept")
            ' The lookup's item source is assigned before its EditValue, so the list is in place
            ' when the stored code is applied.
            lkDepartmentCode.ItemsSource = LoadGrid("Departments", MLDepartment)
            lkDepartmentCode.EditValue = MLDepartment

            Dim MLFeeEarner As String = moKHD.GetSAMValue("Money Laundering", "FeeEarner")
            lkFECode.ItemsSource = LoadGrid("FeeEarners", MLFeeEarner)
            lkFECode.EditValue = MLFeeEarner

            Dim MLWorkType As String = moKHD.GetSAMValue("Money Laundering", "WorkType")
            lkWorkType.ItemsSource = LoadGrid("Worktypes", MLWorkType)
            lkWorkType.EditValue = MLWorkType

            Dim MLCasePlan As String = moKHD.GetSAMValue("Money Laundering", "CasePlan")
            lkCasePlan.ItemsSource = LoadGrid("Case Plan", MLCasePlan)
            lkCasePlan.EditValue = MLCasePlan

            ' Unlike the money laundering lookups, this lookup's items are not loaded here; only
            ' its value is set.
            lkHSEClientGroup.EditValue = moKHD.GetSAMValue("HSE ClientGroup", "ClientGroup")

            ' Only "6" or "2" select a button; any other value changes neither.
            If moKHD.GetSAMValue("Time Charges", "DecimalPlaces") = "6" Then
                rbDecimalPlacesSix.IsChecked = True
            ElseIf moKHD.GetSAMValue("Time Charges", "DecimalPlaces") = "2" Then
                rbDecimalPlacesTwo.IsChecked = True
            End If

            ' IIf returns an Object, so the Boolean is boxed and then converted to the check box's
            ' nullable Boolean.
            chkEnableDiaryDateShuffling.IsChecked = IIf(moKHD.GetSAMValue("ActionSettings", "ShuffleDates") = "Y", True, False)

            ' The document folder and Azure storage settings come from existing members rather
            ' than moKHD reads. The account name and key go into password boxes so they stay
            ' masked on screen.
            chkUseDocFolders.IsChecked = UseDocFolders
            txtDocFolderDefaultRootName.Text = DocFolderDefaultRootName
            cbAzureCloudStorage.IsChecked = UseAzureBlobStorage
            tbAzureAccountName.Password = AzureBlobStorageAccountName
            tbAzureAccountKey.Password = AzureBlobStorageAccountKey
            tbAzureClientContainer.Text = AzureBlobStorageClientFolder
            tbAzureClientVersionsContainer.Text = AzureBlobStorageClientVersionsFolder
            tbAzureTemplatesContainer.Text = AzureBlobStorageTemplatesFolder
            tbAzureBriefMirrorContainer.Text = AzureBlobStorageBriefMirrors
            tbAzureBriefsContainer.Text = AzureBlobStorageBriefs

            ' CASE
            txtLabelNo.Text = moKHD.GetSAMValue("CASE", "LabelNo")

            ' Smtp
            txtMailServer.Text = SMTPServer

            ' This entry is read through GetINIValue with an explicit file location and section,
            ' not through GetSAMValue; it counts as enabled only for "1".
            chkEnableTextSearch.IsChecked = IIf(moKHD.GetINIValue(KHData.INIFileLocations.SAM, "keysearch", "DocumentSearch", "Enable") = "1", True, False)

            ' Defaults to "0" so that, if the entry is missing and the read throws, the trusted
            ' connection box ends up unchecked.
            Dim ldblSamTrusted As String = "0"
            Try
                ldblSamTrusted = moKHD.GetSAMValue("database", "WindowsLogon")
            Catch '(silently fail if entry is not present)
            End Try
            ' Only "1" checks the box; every other value, including empty, clears it explicitly.
            If ldblSamTrusted = "1" Then
                cbTrustedConnection.IsChecked = True
            Else
                cbTrustedConnection.IsChecked = False
            End If

        Catch ex As Exception
            ' Errors are logged and not shown, so the dialog still opens with whatever was filled
            ' before the failure.
            Application.LogHandledError(ex)
        End Try
    End Sub


#End Region

#Region "Save"

    ''' <summary>
    ''' Saves all 29 revenue client fields in one statement run, then reloads them.
    ''' </summary>
    Private Sub SaveRevenueClientCode()
        Try

            ' OleDb binds parameters by position rather than by name, so this order must match the
            ' placeholders in the SaveRevenueClientCode2 statement. Text boxes send raw text, and
            ' the claim system flag is sent as the string "True" or "False".
            Dim loParams() As OleDbParameter = New OleDbParameter() {
                New OleDbParameter("@CLIENTNO1", lueClientCode1.EditValue),
                New OleDbParameter("@CLIENTNO2", lueClientCode2.EditValue),
                New OleDbParameter("@CLIENTNO3", lueClientCode3.EditValue),
                New OleDbParameter("@ClientGroup", lueClientGroup.EditValue),
                New OleDbParameter("@HoldDays", txtHoldDays.Text),
                New OleDbParameter("@Team", lueTeam.EditValue),
                New OleDbParameter("@FE", lueFe.EditValue),
                New OleDbParameter("@Dept", lueDept.EditValue),
                New OleDbParameter("@WorkType", lueWorkType.EditValue),
                New OleDbParameter("@LastOutlay", txtLastOutlay.Text),
                New OleDbParameter("@CasePlan", lueCasePlan.EditValue),
                New OleDbParameter("@NewReferral", lueNewReferral.EditValue),
                New OleDbParameter("@AmdReferral", lueAmdReferral.EditValue),
                New OleDbParameter("@RejReferral", lueRejReferral.EditValue),
                New OleDbParameter("@MandateNo", txtMandateNo.Text),
                New OleDbParameter("@SolicitorNo", txtSolicitorNo.Text),
                New OleDbParameter("@BankAcc", lueBankAcc.EditValue),
                New OleDbParameter("@EnableClaimSystem", IIf(chkEnableClaimSystem.IsChecked.Value = True, "True", "False")),
                New OleDbParameter("@EFTSheriffBankName", txtEFTSheriffBankName.Text),
                New OleDbParameter("@EFTSheriffSortCode", txtEFTSheriffSortCode.Text),
                New OleDbParameter("@EFTSheriffAccountNumber", txtEFTSheriffAccountNumber.Text),
                New OleDbParameter("@EFTSheriffIBAN", txtEFTSheriffIBAN.Text),
                New OleDbParameter("@EFTSheriffBIC", txtEFTSheriffBIC.Text),
                New OleDbParameter("@EFTSheriffOriginalIDNumber", txtEFTSheriffOriginalIDNumber.Text),
                New OleDbParameter("@EFTPayeeBankName", txtEFTPayeeBankName.Text),
                New OleDbParameter("@EFTPayeeSortCode", txtEFTPayeeSortCode.Text),
                New OleDbParameter("@EFTPayeeAccountNumber", txtEFTPayeeAccountNumber.Text),
                New OleDbParameter("@EFTPayeeIBAN", txtEFTPayeeIBAN.Text),
                New OleDbParameter("@EFTPayeeBIC", txtEFTPayeeBIC.Text)}

            ' If ExecuteNonQuery throws, the reload after it is skipped and the error is only
            ' logged, so the related variables keep their values from before the save.
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveRevenueClientCode2"), loParams, True)

            'Reload all the relevant variables.
            GetRevenueClientCode()

        Catch ex As Exception
            ' A failed save gives no message to the user; the exception goes only to the
            ' handled-error log.
            Application.LogHandledError(ex)
        End Try

    End Sub

#End Region

End Class
