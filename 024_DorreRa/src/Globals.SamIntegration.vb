' Shared helpers on the Globals class that connect the main window to the SAM accounting side and
' to saved UI state. One group maps one-letter action codes to tooltip text and removes saved
' window placement values from the application's registry key. Matter selection is debounced
' through a shared 50 ms WinForms timer, whose Tick handler refreshes the ribbon view for the
' visible center page and defers while Threaders reports background work. Another group copies SAM
' notification settings from the older "Notify" store into configuration settings once per
' settings version, and reads the client's approval date. The last routine chooses which account
' ledger screen to open: an external program or one of two WPF dialogs.
Imports System.Windows
Imports KHCommonControls
Imports Microsoft.Win32

Partial Public Class Globals

#Region " Processing "
#Region " Delete "

    ''' <summary>
    ''' Maps a one-letter action code to a readable label for tooltips. The match ignores case, so
    ''' "p" and "P" both give "Appointment", and any code not listed, including an empty string,
    ''' falls through to "Unknown Type". A Nothing argument raises on ToUpper before the Select
    ''' runs.
    ''' </summary>
    Public Shared Function ActionTypeToolTip(ACTIONTYPE As String) As String

        Dim sFunctip As String = "Unknown Type"
        Select Case ACTIONTYPE.ToUpper
            Case "P" : sFunctip = "Appointment"
            Case "N" : sFunctip = "Note"
            Case "E" : sFunctip = "Email"
            Case "T" : sFunctip = "Phone Message"
            Case "U" : sFunctip = "Undertaking"
            Case "S" : sFunctip = "Statute Date"
            Case "M" : sFunctip = "Scanned Post/Mail"
            Case "C" : sFunctip = "Critical Date"
            Case "O" : sFunctip = "Court Date"
            Case "F" : sFunctip = "Fixed Date Action"
            Case "A" : sFunctip = "Action"
            Case "K" : sFunctip = "Photo ID"
            Case "I" : sFunctip = "Non-Photo ID"
            Case "Q" : sFunctip = "Cheque Request"
            Case "R" : sFunctip = "Reminder"
            Case "D" : sFunctip = "Dictation"
            Case "V" : sFunctip = "Corporate Entity"
        End Select
        Return sFunctip

    End Function
    ''' <summary>
    ''' Deletes every value in the application registry key whose name ends in one of the window
    ''' placement suffixes (height, width, left, top, maximized, docked, visible, pinned,
    ''' resizable). The next time a window opens, it has no saved layout to read back.
    ''' </summary>
    Public Shared Sub DoResetWindowLocations()

        ' clear out window positions from registry
        Dim oRKey As Microsoft.Win32.RegistryKey
        oRKey = Nothing
        Try
            ' If the key can't be opened, the error is swallowed and the method does nothing.
            oRKey = RegCode.GetAppRegistryKey()
        Catch
        End Try

        If (oRKey Is Nothing) = False Then
            Dim sKeyValues() As String
            sKeyValues = Nothing
            Try
                ' GetValueNames returns an array, and the loop walks that array rather than the
                ' key itself, so values can be deleted inside the loop.
                sKeyValues = oRKey.GetValueNames
            Catch
            End Try
            If (sKeyValues Is Nothing) = False Then
                For Each sLine As String In sKeyValues
                    ' Each Case tests "ends with" by checking whether the first, case-insensitive
                    ' occurrence of the suffix sits exactly at the end of the name. For
                    ' "WindowHeight", the name is 12 long, IndexOf("height") is 6, and 12 - 6 = 6,
                    ' so it matches. Select Case True stops at the first Case that is true.
                    Select Case True
                        Case (sLine.ToLower.IndexOf("height") = sLine.Length - "height".Length)
                            ' The > 0 check keeps a value whose whole name is only the suffix
                            ' (IndexOf returns 0). It also ignores a name one character shorter
                            ' than the suffix that doesn't contain it, where -1 happens to equal
                            ' Length - suffix length.
                            If (sLine.ToLower.IndexOf("height") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("width") = sLine.Length - "width".Length)
                            If (sLine.ToLower.IndexOf("width") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("left") = sLine.Length - "left".Length)
                            If (sLine.ToLower.IndexOf("left") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("top") = sLine.Length - "top".Length)
                            If (sLine.ToLower.IndexOf("top") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("maximized") = sLine.Length - "maximized".Length)
                            If (sLine.ToLower.IndexOf("maximized") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("docked") = sLine.Length - "docked".Length)
                            If (sLine.ToLower.IndexOf("docked") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("visible") = sLine.Length - "visible".Length)
                            If (sLine.ToLower.IndexOf("visible") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("pinned") = sLine.Length - "pinned".Length)
                            If (sLine.ToLower.IndexOf("pinned") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                        Case (sLine.ToLower.IndexOf("resizable") = sLine.Length - "resizable".Length)
                            If (sLine.ToLower.IndexOf("resizable") > 0) Then
                                oRKey.DeleteValue(sLine)
                            End If
                    End Select
                Next
            End If

        End If

    End Sub

#End Region
#Region " NewMatterSelected "

    ''' <summary>
    ''' Debounces matter selection. Each call throws away any pending timer and starts a new 50 ms
    ''' one, so a quick run of selections produces only one refresh after the last selection. The
    ''' Tick handler is attached through the Handles clause on the shared field, so assigning a new
    ''' timer to that field connects it.
    ''' </summary>
    Public Shared Sub NewMatterSelected()

        Try

            ' Stop and Dispose are wrapped separately so that a failure in one still lets the
            ' other run and the field still be cleared.
            If dtNewMatterSelected IsNot Nothing Then
                Try
                    dtNewMatterSelected.Stop()
                Catch : End Try
                Try
                    dtNewMatterSelected.Dispose()
                Catch : End Try
                dtNewMatterSelected = Nothing
            End If

            ' While Threaders reports work in progress, no timer is started, so the selection
            ' leads to no refresh from here.
            If (Threaders.IsThreading = True) Then Return

            dtNewMatterSelected = New System.Windows.Forms.Timer()
            dtNewMatterSelected.Interval = 50
            dtNewMatterSelected.Start()

        Catch : End Try

    End Sub
    ''' <summary>
    ''' Runs once for each debounced selection. It tears the timer down first so it can't tick
    ''' again, then works on the page that is showing.
    ''' </summary>
    Private Shared Sub dtNewMatterSelected_Tick(sender As Object, e As EventArgs) Handles dtNewMatterSelected.Tick

        ' We come here when 50 ms have elapsed since the last matter got selected.
        ' We can assume the most recent matter in the selection list is the one we want to refresh the screens against.

        If dtNewMatterSelected IsNot Nothing Then

            Try
                dtNewMatterSelected.Stop()
            Catch : End Try
            Try
                dtNewMatterSelected.Dispose()
            Catch : End Try
            dtNewMatterSelected = Nothing

        End If

        ' Shows the please-wait handling while threading is active. It gives up only if the work
        ' is still running when that returns; otherwise it goes on with the refresh.
        If (Threaders.IsThreading = True) Then

            ThreadingPleaseWait.DoThreadingPleaseWait()

            If (Threaders.IsThreading = True) Then

                Exit Sub

            End If

        End If

        ' Checks every child of the center page grid. Each visible one sets the ribbon's Home view
        ' that belongs to its page type.
        For Each oChild In oMainWindow.MainCenterForm.gCenterPage.Children

            Dim iThisVis As Visibility = Visibility.Collapsed
            Try
                ' The visibility value goes through CByte before it is stored. If that conversion
                ' fails, the child is treated as Collapsed and skipped.
                iThisVis = CByte(oChild.Visibility)
            Catch : End Try

            If iThisVis = Visibility.Visible Then

                Select Case TypeName(oChild)

                    Case "CaseDiaryPage"

                        oMainWindow.MainRibbonBar.grbHome.SetView("ClientCase")
                        ' The case diary is the only page here that also reloads its data, and it
                        ' tells FetchDiaryAction that a new matter was selected.
                        TryCast(oChild, CaseDiaryPage).FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.NewMatterSelected)

                    Case "CaseSummaryPage" : oMainWindow.MainRibbonBar.grbHome.SetView("CaseSummary")
                    Case "CaseAssociatesPage" : oMainWindow.MainRibbonBar.grbHome.SetView("CaseAssociates")
                    Case "CaseDocumentsPage" : oMainWindow.MainRibbonBar.grbHome.SetView("CaseDocuments")
                    Case "TasksMain" : oMainWindow.MainRibbonBar.grbHome.SetView("Tasks")
                    Case "ACLedgerPage" : oMainWindow.MainRibbonBar.grbHome.SetView("ACLedger")
                    Case "TimeLedgerPage" : oMainWindow.MainRibbonBar.grbHome.SetView("TimeLedger")
                    Case "DebtLedgerPage" : oMainWindow.MainRibbonBar.grbHome.SetView("DebtLedger")
                    Case "UndertakingsPage" : oMainWindow.MainRibbonBar.grbHome.SetView("Undertakings")
                    Case "ReserveLedgerPage" : oMainWindow.MainRibbonBar.grbHome.SetView("ReserveLedger")
                    Case "OtherCaseDetailsPage" : oMainWindow.MainRibbonBar.grbHome.SetView("OtherCase")
                    Case "StrongRoomFileManager" : oMainWindow.MainRibbonBar.grbHome.SetView("ClientStrongRoomItemEnquiry")

                End Select

                ' The ribbon is made visible for any visible child, even one whose type matched no
                ' Case above.
                oMainWindow.MainRibbonBar.Visibility = Visibility.Visible

            End If

        Next

    End Sub

#End Region
#Region " WPF SAM Integration changes "
#Region "MoveSAMSettingsToDB"
    ''' <summary>
    ''' This function will read the SAM settings stored previously in registry and move them to the database.
    ''' We check if the last functioning version of SAM settings which was previously stored in registry
    ''' This function will read the setting values from SAM settings key, store it to database and then delete the key from registry.
    ''' </summary>
    Public Shared Sub MoveSAMSettingsToDB()
        ' iSAMVersion is the settings version this code migrates to. Raising it makes the block
        ' below run again on installs whose stored version is lower.
        Dim iSAMVersion As Integer = 1
        Dim bDoSTUpdates As Boolean = False
        Dim _SAMSettingCheck As String = String.Empty  ' New SAM Settings ST

        Try

            _SAMSettingCheck = KHCommonControls.SharedProc.GetConfigurationSetting("SAMSettingsVersion")

        Catch : End Try

        ' A missing or empty SAMSettingsVersion is treated as never migrated.
        If String.IsNullOrEmpty(_SAMSettingCheck) Then bDoSTUpdates = True 'Is it first run after upgrade to V5


        If bDoSTUpdates = False Then
            Try
                ' The implicit string-to-Integer conversion decides the numeric case. A stored "0"
                ' gives 0 < 1, so the migration runs, while "1" skips it. A value that can't
                ' convert, such as "FALSE", throws, and the migration runs.
                Dim iTabSAM4 As Integer = _SAMSettingCheck
                If iTabSAM4 < iSAMVersion Then bDoSTUpdates = True
            Catch
                ' maybe "FALSE" ?
                bDoSTUpdates = True
            End Try
        End If

        If bDoSTUpdates = True Then

            ' set tab version so it does not happen again
            ' Update the version every time before finishing to previous updates, to reflect in DB also.
            KHCommonControls.SharedProc.SetConfigurationSetting("SAMSettingsVersion", iSAMVersion.ToString)


            Dim InvoiceApprover As String = String.Empty

            'Read Invoice approver from settings
            Try
                ' Each setting follows the same pattern. An existing configuration value wins, and
                ' only an empty one is filled from the "Notify" section through GetSAMValue.
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("InvoiceApprover")
            Catch : End Try

            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings file/registry and insert to database
                Try

                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "InvoiceApprover")

                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("InvoiceApprover", InvoiceApprover)
                    Else
                        ' For InvoiceApprover, an empty fallback is still written as an empty
                        ' string, so the setting exists afterwards. The Y/N flags below write
                        ' nothing at this point and leave it to the check that follows.
                        KHCommonControls.SharedProc.SetConfigurationSetting("InvoiceApprover", String.Empty)
                    End If
                Catch ex As Exception
                End Try
            End If
            'KHD settings file/registry will have 2 parameters
            InvoiceApprover = String.Empty
            Try
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("NotifyReleasedInv")
            Catch : End Try
            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings files/registry and insert to database
                Try
                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "NotifyReleasedInv")
                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("NotifyReleasedInv", InvoiceApprover)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' The notify flags must end up as exactly "Y" or "N". Anything else, including empty
            ' or a failed read, is stored as "N". This check uses whatever value was read or
            ' copied above.
            If InvoiceApprover <> "N" And InvoiceApprover <> "Y" Then
                InvoiceApprover = "N"
                KHCommonControls.SharedProc.SetConfigurationSetting("NotifyReleasedInv", InvoiceApprover)
            End If


            InvoiceApprover = String.Empty
            Try
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("NotifyApprovedInv")
            Catch
            End Try
            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings file/registry entry and insert to database
                Try
                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "NotifyApprovedInv")
                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("NotifyApprovedInv", InvoiceApprover)
                    End If
                Catch ex As Exception
                End Try
            End If

            If InvoiceApprover <> "N" And InvoiceApprover <> "Y" Then
                InvoiceApprover = "N"
                KHCommonControls.SharedProc.SetConfigurationSetting("NotifyApprovedInv", InvoiceApprover)
            End If


            'cheque approver
            InvoiceApprover = String.Empty
            Try
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("ChequeApprover")
            Catch
            End Try
            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings setup file/registry entry and insert to database
                Try
                    ' ChequeApprover follows the InvoiceApprover rule: an empty fallback is stored
                    ' as an empty string.
                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "ChequeApprover")
                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("ChequeApprover", InvoiceApprover)
                    Else
                        KHCommonControls.SharedProc.SetConfigurationSetting("ChequeApprover", String.Empty)
                    End If
                Catch ex As Exception
                End Try
            End If

            InvoiceApprover = String.Empty
            Try
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("NotifyReleasedChq")
            Catch
            End Try
            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings setup file/registry entry and insert to database
                Try
                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "NotifyReleasedChq")
                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("NotifyReleasedChq", InvoiceApprover)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Same Y/N normalisation for the cheque release notification.
            If InvoiceApprover <> "N" And InvoiceApprover <> "Y" Then
                InvoiceApprover = "N"
                KHCommonControls.SharedProc.SetConfigurationSetting("NotifyReleasedChq", InvoiceApprover)
            End If

            InvoiceApprover = String.Empty
            Try
                InvoiceApprover = KHCommonControls.SharedProc.GetConfigurationSetting("NotifyApprovedChq")
            Catch
            End Try
            If String.IsNullOrEmpty(InvoiceApprover) Then
                'get value from KHD settings setup file/registry entry and insert to database
                Try
                    InvoiceApprover = DBCode.moKHD.GetSAMValue("Notify", "NotifyApprovedChq")
                    If Not (String.IsNullOrEmpty(InvoiceApprover)) Then
                        KHCommonControls.SharedProc.SetConfigurationSetting("NotifyApprovedChq", InvoiceApprover)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Same Y/N normalisation for the cheque approval notification.
            If InvoiceApprover <> "N" And InvoiceApprover <> "Y" Then
                InvoiceApprover = "N"
                KHCommonControls.SharedProc.SetConfigurationSetting("NotifyApprovedChq", InvoiceApprover)
            End If

        End If


    End Sub
#End Region
#Region "Get Client approved date from SAM tables using mattercode"
    ''' <summary>
    ''' Get Client approved date from SAM tables using the current client code
    ''' </summary>
    ''' <param name="bAllowNull">If true, today's date is returned when no value can be read from SAM tables</param>
    ''' <returns>The approved date; if none is found, today's date when bAllowNull is true, otherwise an empty string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetClientApprovedDate(ByVal bAllowNull As Boolean) As String


        ' The default result is today's date as day, abbreviated month name and four-digit year
        ' when bAllowNull is True, and an empty string otherwise.
        Dim sReturn As String = String.Empty
        If bAllowNull = True Then
            sReturn = Now.Date.ToString("dd MMM yyyy")
        End If

        Dim param1 = New System.Data.OleDb.OleDbParameter("@mattercode", OleDb.OleDbType.VarChar, 20)
        Dim param2 = New System.Data.OleDb.OleDbParameter("@clientcode", OleDb.OleDbType.VarChar, 10)

        ' The matter code is sent as DBNull, so the lookup in the "GetNotificationApprovalData"
        ' statement depends only on the current matter's client code.
        param1.Value = DBNull.Value
        param2.Value = oMainWindow.moCurrentMatter.ClientCode

        Dim params() As OleDb.OleDbParameter = {param1, param2}

        Dim ds As DataSet = Nothing
        Try
            ds = KHCommonControls.DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetNotificationApprovalData"), params, True)
        Catch ex As Exception

        End Try

        If Not ds Is Nothing Then
            If Not ds.Tables Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If Not ds.Tables(0).Columns Is Nothing Then
                        If ds.Tables(0).Columns.Contains("ApprovedDate") Then
                            If Not ds.Tables(0).Rows Is Nothing Then
                                If ds.Tables(0).Rows.Count > 0 Then
                                    ' Only the first row of the first table is used. A DBNull
                                    ' ApprovedDate gives an empty string from ToString, so the
                                    ' default is kept. A real value is returned exactly as
                                    ' ToString renders it, which may not match the default format.
                                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("ApprovedDate").ToString) Then
                                        Try
                                            sReturn = ds.Tables(0).Rows(0)("ApprovedDate").ToString
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Try
                ' The DataSet is disposed on every path where it was filled, whether or not a date
                ' was found.
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Return sReturn
    End Function
#End Region
#End Region
#Region "WPF SAM light ACLEDGER screen"
    ''' <summary>
    ''' This function will show either the older SAM04ShowDocs ACLEDGER screen or the new WPF ACLEDGER dialog screen based on the options selected
    ''' </summary>
    ''' <param name="wWindow">parent and owner for WPF window</param>
    ''' <param name="sMatter">matter reference</param>
    Public Shared Sub ShowACLedgerDialog(ByRef wWindow As Window, sMatter As String)
        ' UseDotNetSAM4Billing chooses the ledger screen. A value of 1 always selects the new
        ' dialog, and 2 selects it only when the user preference is set. Any other value keeps the
        ' external program when IsSAM4 is True.
        Dim bUseNewDialog As Boolean = False
        'Responsible for which display to show - To verify if new dot net screen to be shown, or continue with COM based screen
        If UseDotNetSAM4Billing = 1 Then
            bUseNewDialog = True
        ElseIf UseDotNetSAM4Billing = 2 And UseDotNetSAM4BillingUserPreference = True Then
            bUseNewDialog = True
        End If

        If IsSAM4 And bUseNewDialog = False Then
            ' If no program location is configured, this branch shows nothing at all.
            If Not String.IsNullOrEmpty(SAM4AccFunctionsLocation) Then
                Dim oProcess As System.Diagnostics.Process = Nothing
                Dim startProcess As Boolean = False
                Try
                    oProcess = New System.Diagnostics.Process
                    oProcess.StartInfo.FileName = SAM4AccFunctionsLocation
                    oProcess.StartInfo.UseShellExecute = False
                    oProcess.StartInfo.RedirectStandardOutput = False
                    ' The working directory is the folder part of the configured path, up to the
                    ' last backslash. A path without a backslash makes Substring throw, which the
                    ' Catch swallows, so the process is never started.
                    oProcess.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))

                    ' Quote characters are stripped from the matter before it is wrapped in
                    ' quotes. For example, ABC"1 becomes Matter="ABC1" action=LEDGER user=<current
                    ' handler>.
                    oProcess.StartInfo.Arguments = "Matter=" & Chr(34) & Replace(sMatter, Chr(34), "") & Chr(34) &
                                                   " action=LEDGER user=" & CurrentUser.msCurrentHandler

                    startProcess = oProcess.Start()
                Catch
                End Try

                If (oProcess Is Nothing) = False Then

                    Try
                        If startProcess = True Then
                            ' The caller is blocked until the external ledger program exits. The
                            ' wait is tied to wWindow.
                            WaitForProcessToExit.DoWaitForProcessToExit(oProcess, wWindow)
                        End If
                    Catch : End Try

                    Try
                        ' Close and Dispose run even if Start failed or returned False, because
                        ' the Process object was still created.
                        oProcess.Close()
                    Catch : End Try
                    Try
                        oProcess.Dispose()
                    Catch : End Try
                    oProcess = Nothing

                End If
            End If

        ElseIf IsSAM4 Then
            ' The new WPF ledger dialog is used for SAM4 when bUseNewDialog is True.
            Dim oACLedgerDialog As New DotNetACLedgerWindow(sMatter)
            ' The owner is the window that contains wWindow. This keeps the modal dialog on top of
            ' it and centred against it.
            oACLedgerDialog.Owner = Window.GetWindow(wWindow)
            oACLedgerDialog.ShowDialog()
        Else

            ' When IsSAM4 is False, the older WPF ledger window is shown modally, whatever
            ' UseDotNetSAM4Billing is set to.
            Dim oACLedgerDialog As New ACLedgerWindow(sMatter)
            oACLedgerDialog.Owner = Window.GetWindow(wWindow)
            oACLedgerDialog.ShowDialog()

        End If
    End Sub
#End Region

#End Region
#Region " Properties "

#End Region

End Class
