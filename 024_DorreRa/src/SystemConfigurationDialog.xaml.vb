' Copies the settings shown in this system configuration dialog back to the stores they come from:
' moKHD console values, SAM values and INI entries, SharedProc configuration settings, and
' properties set directly. Check boxes are stored as "1"/"0" or "Y"/"N" flags, and radio-button
' groups as single codes. A separate helper fetches the unretired rows of a named master list as a
' DataTable using a stored SQL statement.
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports KHCommonControls
Imports KHDocFolderTree
Imports TelleVia
Imports KHPreviewControl
Imports KHWPFMatSearch
Imports KeyhouseData
Imports ScanCapture
Imports DevExpress.Xpf.Printing

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Every write sits in one Try block, so an exception part-way through leaves the earlier
    ''' settings saved and skips the later ones; the error is then logged and not rethrown.
    ''' </summary>
    Private Sub UpdateConfigurationSettings()
        Try

            moKHD.SetConsoleValue("console", "Path", txtOutlookTPSPath.Text)
            moKHD.SetConsoleValue("console", "ExePath", txtClarionExePath.Text)
            moKHD.SetConsoleValue("console", "OutlookExepath", txtOutlookExe.Text)

            moKHD.SetConsoleValue("console", "AutoCreateTask", IIf(chkAutoCreateTask.IsChecked, "1", "0"))
            moKHD.SetConsoleValue("AlarmSystem", "Launch", IIf(chkLaunchAlarmSystemAtStartup.IsChecked,
                "1", "0"))
            ' Called only after the AlarmSystem Launch flag has been written.
            oMainWindow.StartRMAlarmNotify()

            moKHD.SetSAMValue("Risk Management", "StatuteWarning", txtStatuteDateWarning.Text)
            moKHD.SetSAMValue("Risk Management", "UndertakingWarning", txtUndertaking.Text)
            moKHD.SetSAMValue("Risk Management", "StatuteActionCode", txtStatuteDateActionCode.Text)
            moKHD.SetSAMValue("Risk Management", "UndertakingActionCode", txtUndertakingActionCode.Text)
            ' The isolation level comes from the editor's EditValue rather than its Text.
            moKHD.SetSAMValue("database", "ISOLATION_LEVEL", txtSqlIsolationLevel.EditValue)
            moKHD.SetSAMValue("database", "LockTimeOut", SELockTimeOut.Text)
            moKHD.SetSAMValue("TimeBarred", "TimeBarred", IIf(chkCloseMatterTimeBarred.IsChecked, "Y", "N"))
            moKHD.SetSAMValue("SupplierRemittance", "On", IIf(chkSupplierRemittance.IsChecked, "Y", "N"))

            SharedProc.SetConfigurationSetting("InvoiceApprover", txtInvoiceApproverEmail.Text)
            SharedProc.SetConfigurationSetting("NotifyReleasedInv", IIf(chkNotifyReleasedReturnedInvoice.IsChecked, "Y", "N"))
            SharedProc.SetConfigurationSetting("NotifyApprovedInv", IIf(chkNotifyApprovedInvoice.IsChecked, "Y", "N"))
            SharedProc.SetConfigurationSetting("ChequeApprover", txtChequeApproverEmail.Text)
            SharedProc.SetConfigurationSetting("NotifyReleasedChq", IIf(chkNotifyReleasedReturnedCheque.IsChecked, "Y", "N"))
            SharedProc.SetConfigurationSetting("NotifyApprovedChq", IIf(chkNotifyApprovedCheque.IsChecked, "Y", "N"))

            ' The mail server name is trimmed of surrounding spaces before it is assigned.
            SMTPServer = txtMailServer.Text.Trim
            ' Codes are 1 for check, 2 for the 0000-matter option and 0 for no check; if no option
            ' is selected, the stored value is left unchanged.
            If rbMoneyLaunderingCheck.IsChecked = True Then
                moKHD.SetSAMValue("Money Laundering", "MoneyLaunderingCheck", "1")
            ElseIf rbMoneyLaunderingCheck0000Matter.IsChecked = True Then
                moKHD.SetSAMValue("Money Laundering", "MoneyLaunderingCheck", "2")
            ElseIf rbMoneyLaunderingNoCheck.IsChecked = True Then
                moKHD.SetSAMValue("Money Laundering", "MoneyLaunderingCheck", "0")
            End If

            ' The lookup EditValues are stored as they are, which is usually the selected key
            ' rather than the display text.
            moKHD.SetSAMValue("Money Laundering", "Dept", lkDepartmentCode.EditValue)
            moKHD.SetSAMValue("Money Laundering", "FeeEarner", lkFECode.EditValue)
            moKHD.SetSAMValue("Money Laundering", "WorkType", lkWorkType.EditValue)
            moKHD.SetSAMValue("Money Laundering", "CasePlan", lkCasePlan.EditValue)

            moKHD.SetSAMValue("HSE ClientGroup", "ClientGroup", lkHSEClientGroup.EditValue)

            ' Only 2 or 6 decimal places can be saved; with neither option selected, the existing
            ' value is kept.
            If rbDecimalPlacesTwo.IsChecked = True Then
                moKHD.SetSAMValue("Time Charges", "DecimalPlaces", "2")
            ElseIf rbDecimalPlacesSix.IsChecked = True Then
                moKHD.SetSAMValue("Time Charges", "DecimalPlaces", "6")
            End If
            moKHD.SetSAMValue("ActionSettings", "ShuffleDates",
                IIf(chkEnableDiaryDateShuffling.IsChecked, "Y", "N"))

            'All Direct Properties setting now:

            UseDocFolders = chkUseDocFolders.IsChecked.Value
            DocFolderDefaultRootName = txtDocFolderDefaultRootName.Text


            ' The Azure account name and key are read from password boxes, so the values are taken
            ' from Password rather than Text.
            UseAzureBlobStorage = cbAzureCloudStorage.IsChecked.Value
            AzureBlobStorageAccountName = tbAzureAccountName.Password
            AzureBlobStorageAccountKey = tbAzureAccountKey.Password
            AzureBlobStorageClientFolder = tbAzureClientContainer.Text
            AzureBlobStorageClientVersionsFolder = tbAzureClientVersionsContainer.Text
            AzureBlobStorageTemplatesFolder = tbAzureTemplatesContainer.Text
            AzureBlobStorageBriefs = tbAzureBriefsContainer.Text
            AzureBlobStorageBriefMirrors = tbAzureBriefMirrorContainer.Text

            moKHD.SetSAMValue("CASE", "LabelNo", txtLabelNo.Text)
            ClientManualCode = chkDesktopOptionManualClientCode.IsChecked.Value

            'All Console INI properties:

            moKHD.SetINIValue(KHData.INIFileLocations.KeySearch_ini, "keysearch", "DocumentSearch", "Enable", _
                IIf(chkEnableTextSearch.IsChecked, "1", "0"))


            ' The trusted-connection box sets the database WindowsLogon flag to "1", and to "0"
            ' otherwise.
            If cbTrustedConnection.IsChecked Then
                moKHD.SetSAMValue("database", "WindowsLogon", "1")
            Else
                moKHD.SetSAMValue("database", "WindowsLogon", "0")
            End If

            'End All Console INI properties:

        Catch ex As Exception

            Application.LogHandledError(ex)

        End Try

    End Sub

    Private Function LoadGrid(ByVal MasterName As String, Optional ByVal Code As String = "") As DataTable
        ' Upper bound 2 gives a three-element array, one slot for each parameter below.
        Dim params(2) As OleDb.OleDbParameter

        params(0) = New OleDbParameter("@mastername", MasterName)
        ' Retired is always "N", so only active master entries are returned.
        params(1) = New OleDbParameter("@retired", "N")
        ' With Code omitted, an empty string is sent; for example, LoadGrid("X") passes "X", "N"
        ' and "".
        params(2) = New OleDbParameter("@Code", Code)

        ' The named SQL is run outside any transaction with the parameters in this order, and the
        ' resulting table is returned to the caller.
        Return moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), params)


    End Function


End Class
