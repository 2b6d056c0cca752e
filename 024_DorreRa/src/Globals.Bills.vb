' Keeps billing-related shared state and actions on the Globals class: two yes/no control
' indicators, a per-user time-grouping preference, resolving the logged-in handler from an email
' address, opening new or existing bills, and emailing report attachments. The indicator and
' preference getters query the database once, cache the result in a shared string field and return
' the cache afterwards, while their setters update the cache and write back. DraftBill and
' EditBill either show an in-process bill window or launch the external program at
' SAM4AccFunctionsLocation, depending on IsSAM4 and UseDotNetSAM4Billing, and then bring the
' top-bar matter selector back in line with the current matter. SetAzureHandler can block for up
' to ten minutes retrying a lookup, and it ends the application when access for the IP is refused.
Imports Microsoft.Win32
Imports KHLITERA.TextMarkup
Imports DorreRa.DBCode
Imports KHDataType
Imports DorreRa.CommonTypes
Imports DorreRa.SecureHandling
Imports DorreRa.SecurityFlagSet
Imports KHSkins
Imports ScanCapture.My.Resources
Imports PdfFileWriter
Imports LanneVan
Imports KHNetworkSecurity
Imports KeyhouseData
Imports OyezHandler
Imports KHDestroyMatter
Imports KHCommonControls

Partial Public Class Globals

    ''' <summary>
    ''' Cached preference value; Nothing or empty means it has not been loaded yet, and once set it
    ''' is always one of the three accepted option names.
    ''' </summary>
    Private Shared msBillingGuide_TimeGrouping As String

    ''' <summary>
    ''' Cache for the AUTONUMBER indicator: "Y", "N", or Nothing before the first read or write.
    ''' </summary>
    Private Shared msAutoNumber As String

    Public Shared Property IsAutoNumber() As Boolean
        Get
            ' Once the cache holds any value the database is not queried again, and any string
            ' other than "Y" reads as False.
            If Not String.IsNullOrEmpty(msAutoNumber) Then
                If msAutoNumber = "Y" Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' "N" remains the result when the query throws, returns no rows, or holds an
                ' unrecognised value.
                Dim sTemp As String = "N"
                Dim oDataSet As DataSet = Nothing
                Try
                    ' A failed query is swallowed and leaves oDataSet as Nothing, so the default
                    ' "N" is cached.
                    oDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetControlIndicator", "AUTONUMBER", "N")
                Catch
                End Try
                ' The AndAlso chain short-circuits, so no table or row is touched unless a first
                ' row exists.
                If oDataSet IsNot Nothing AndAlso oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                    Try
                        ' Accepted true forms, compared upper-cased: "Y", "1", or anything
                        ' starting with "T" ("True", "t"). "N", "0", "false" and a DBNull value,
                        ' whose ToString is empty, all leave "N".
                        If oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "Y" Then
                            sTemp = "Y"
                        ElseIf oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "N" Then
                            'Do nothing as this is default setting as N
                        ElseIf oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "1" Then
                            sTemp = "Y"
                        ElseIf Not String.IsNullOrEmpty(oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString()) AndAlso oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper().Substring(0, 1) = "T" Then
                            sTemp = "Y"
                        End If
                    Catch

                    End Try
                End If
                ' The "N" result is cached as well, so later changes to the stored indicator are
                ' not seen through this getter until the setter runs.
                msAutoNumber = sTemp
                If msAutoNumber = "Y" Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
        Set(value As Boolean)
            ' The cache is updated before the write, so if ExecuteNonQueryStayConnected throws,
            ' the exception reaches the caller but the cache already holds the new value.
            msAutoNumber = "N"
            If Not String.IsNullOrEmpty(value) Then
                If value Then
                    msAutoNumber = "Y"
                End If
            End If
            DBCode.ExecuteNonQueryStayConnected("SetControlIndicator", "AUTONUMBER", msAutoNumber)
        End Set
    End Property

    ''' <summary>
    ''' Cache for the NOBAR indicator, with the same "Y" / "N" / Nothing states as msAutoNumber.
    ''' </summary>
    Private Shared msNoBar As String

    ''' <summary>
    ''' Same read-once caching and true-value rules as IsAutoNumber, keyed on NOBAR instead of
    ''' AUTONUMBER.
    ''' </summary>
    Public Shared Property IsNoBar() As Boolean
        Get
            If Not String.IsNullOrEmpty(msNoBar) Then
                If msNoBar = "Y" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Dim sTemp As String = "N"
                Dim oDataSet As DataSet = Nothing
                Try
                    ' Query failures are swallowed here too, which leads to "N" being cached.
                    oDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetControlIndicator", "NOBAR", "N")
                Catch
                End Try
                If oDataSet IsNot Nothing AndAlso oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                    Try
                        If oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "Y" Then
                            sTemp = "Y"
                        ElseIf oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "N" Then
                            'Do nothing as this is default setting as N
                        ElseIf oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper() = "1" Then
                            sTemp = "Y"
                        ElseIf Not String.IsNullOrEmpty(oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString()) AndAlso oDataSet.Tables(0).Rows(0)("IndicatorValue").ToString().ToUpper().Substring(0, 1) = "T" Then
                            sTemp = "Y"
                        End If
                    Catch

                    End Try
                End If
                msNoBar = sTemp
                If msNoBar = "Y" Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
        Set(value As Boolean)
            msNoBar = "N"
            If Not String.IsNullOrEmpty(value) Then
                If value Then
                    msNoBar = "Y"
                End If
            End If
            ' Persists the indicator under the NOBAR key with the value just cached.
            DBCode.ExecuteNonQueryStayConnected("SetControlIndicator", "NOBAR", msNoBar)
        End Set
    End Property

    ''' <summary>
    ''' Looks up the handler code for an email address and returns it through sAzureHandlerCode.
    ''' When the lookup throws and an AzureIP is known, it checks the IP with the authentication
    ''' class, retries, and may stop the application.
    ''' </summary>
    Public Shared Sub SetAzureHandler(sAzureEmailAddress As String, ByRef sAzureHandlerCode As String)
        ' Cleared first, so every path that finds no row returns an empty handler code.
        sAzureHandlerCode = String.Empty

        Dim oDataSet As DataSet = Nothing
        Dim oParams() As OleDb.OleDbParameter
        Dim oParamEmail As New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
        oParamEmail.Value = sAzureEmailAddress
        oParams = {
                    oParamEmail
                }

        Try
            ' Only a thrown exception leaves oDataSet as Nothing. A dataset with no rows skips the
            ' whole IP handling below.
            oDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetHandlerFromEmailAddress"), oParams, False)
        Catch

        End Try

        'If dataset empty then fetch ip and check if the we can let ip address into core system
        If oDataSet Is Nothing AndAlso DBCode.moKHD IsNot Nothing AndAlso Not String.IsNullOrEmpty(DBCode.moKHD.AzureIP) Then
            ' Reached only when the first lookup failed and DBCode.moKHD has an AzureIP. Every
            ' step inside is wrapped, so errors here never escape the method.
            Try
                'Check if the IP address exists in the authorised domain IPs
                Dim bIsAuthenticated As Boolean = False
                Try
                    ' An exception during authentication leaves bIsAuthenticated False, which
                    ' sends control into the single retry below.
                    bIsAuthenticated = KHAzureAuthentication.Keyhouse365Authentication.AuthenticateIPAddress(DBCode.moKHD.AzureIP)
                Catch
                End Try
                ' One retry: drop the connection, pause a second, query again, and re-check the IP
                ' only if that query also failed.
                If Not bIsAuthenticated Then
                    Try
                        'If not exists it could be because the services have not been refreshed with new ip addresses for this particular client.
                        'Close connection
                        DBCode.CloseDBConnection()
                    Catch
                    End Try

                    ' One-second pause between closing the connection and the retried query.
                    Threading.Thread.Sleep(1000)

                    oParamEmail = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
                    oParamEmail.Value = sAzureEmailAddress
                    oParams = {
                        oParamEmail
                    }

                    Try
                        oDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetHandlerFromEmailAddress"), oParams, False)
                    Catch

                    End Try

                    'Check to see if changes have been made
                    If oDataSet Is Nothing AndAlso DBCode.moKHD IsNot Nothing AndAlso Not String.IsNullOrEmpty(DBCode.moKHD.AzureIP) Then
                        Try
                            'Check if the IP address exists in the authorised domain IPs
                            bIsAuthenticated = KHAzureAuthentication.Keyhouse365Authentication.AuthenticateIPAddress(DBCode.moKHD.AzureIP)
                        Catch
                        End Try
                    End If
                End If

                'if ip address exist retry filling dataset every minute for up to 10 minutes
                If bIsAuthenticated Then
                    ' The ten-minute window is measured from this moment. Each pass waits on a
                    ' modal message box, so the pace depends on when the user clicks OK; the loop
                    ' checks the clock only before each pass.
                    Dim sTempDate As Date = Date.Now

                    'Keep going until ten minutes is up, or we get the handler returned
                    While Date.Now <= sTempDate.AddMinutes(10)
                        Try
                            ' Dropping the connection before each attempt makes the next query
                            ' open a fresh one.
                            DBCode.CloseDBConnection()
                        Catch

                        End Try

                        MsgBox("Please Note:" & vbCrLf & vbCrLf & "The system is currently granting access to your IP address" & vbCrLf & vbCrLf & "It may be a couple of minutes before your system can be used" & vbCrLf & vbCrLf & "Please wait a minute and click OK to proceed", MsgBoxStyle.Information, "Please wait while we get you connected")

                        oParamEmail = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
                        oParamEmail.Value = sAzureEmailAddress
                        oParams = {
                            oParamEmail
                        }

                        Try
                            oDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetHandlerFromEmailAddress"), oParams, False)
                        Catch

                        End Try

                        ' Any non-Nothing dataset ends the waiting, even one with no rows. If ten
                        ' minutes pass without one, the check at the end still finds oDataSet
                        ' Nothing and terminates.
                        If oDataSet IsNot Nothing Then Exit While
                    End While
                ElseIf oDataSet Is Nothing Then
                    ' The IP was not authenticated after the retry and no dataset came back, so
                    ' End terminates the whole application here.
                    MsgBox("Your IP address " & DBCode.moKHD.AzureIP & " has not been authorised to access this service. Please contact your administrator.", MsgBoxStyle.Exclamation, "Cannot log in")
                    End
                End If
            Catch ex As Exception

            End Try
        End If

        ' A returned dataset counts as success even when it has no rows; the handler code then
        ' stays empty and the application keeps running.
        If oDataSet IsNot Nothing Then
            If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                ' The HandlerCode column is converted implicitly to String and is also stored in
                ' the shared AzureHandler for the rest of the session.
                sAzureHandlerCode = oDataSet.Tables(0).Rows(0)("HandlerCode")
                'Set GlobalAzurehandler so this can be used as a global value for logged in user
                AzureHandler = sAzureHandlerCode
            End If
            Try
                oDataSet.Dispose()
            Catch

            End Try
            oDataSet = Nothing
        ElseIf Not String.IsNullOrEmpty(DBCode.moKHD.AzureIP) Then
            MsgBox("Your IP address " & DBCode.moKHD.AzureIP & " has not been authorised to access this service. Please contact your administrator.", MsgBoxStyle.Exclamation, "Cannot log in")
            End
        End If

        ' For any non-empty email, the main window receives the email and code, and
        ' NetworkSecurity is marked as an Azure database, even when no handler was found.
        If Not String.IsNullOrEmpty(sAzureEmailAddress) Then
            ScanCapture.MainWindow.SetAzureHandler(sAzureEmailAddress, sAzureHandlerCode)

            KHNetworkSecurity.NetworkSecurity.IsAzureDatabase = True

        End If
    End Sub

    ''' <summary>
    ''' Starts a new bill for the current matter. It either shows an in-process window after
    ''' checking for open invoices and drafts, or runs the external accounts program with action
    ''' NEWINVOICE.
    ''' </summary>
    Public Shared Sub DraftBill(ByRef wWindow As System.Windows.Window, Optional bDefault As Boolean = False)
        ' New billing is on when UseDotNetSAM4Billing is 1, or when it is 2 and the user
        ' preference is set. Any other value leaves it off.
        Dim bUseNewDraftBilling As Boolean = False
        If UseDotNetSAM4Billing = 1 Then
            bUseNewDraftBilling = True
        ElseIf UseDotNetSAM4Billing = 2 And UseDotNetSAM4BillingUserPreference Then
            bUseNewDraftBilling = True
        End If

        Dim bCanCreateNewBill As Boolean = False
        ' The in-process path serves non-SAM4 systems, and SAM4 systems with new billing on.
        ' Everything else goes to the external program.
        If Globals.IsSAM4 = False Or bUseNewDraftBilling Then

            'Check if we have open draft bills
            Dim oParamDraftBillCount As New OleDb.OleDbParameter("@ResultCount", 0)
            ' The three output parameters are filled by the statement with counts for the matter:
            ' draft bills, approved open invoices and open invoices.
            Dim oParamApprovedOpenInvoice As New OleDb.OleDbParameter("@ApprovedOpenInovice", 0)
            Dim oParamOpenInvoice As New OleDb.OleDbParameter("@OpenInvoiceNo", 0)
            Dim oTmpParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode), oParamDraftBillCount, oParamApprovedOpenInvoice, oParamOpenInvoice}
            ' Size and Direction are set after the array is built; they take effect because the
            ' array holds these same parameter objects.
            oParamDraftBillCount.Size = 3
            oParamDraftBillCount.Direction = ParameterDirection.Output
            oParamApprovedOpenInvoice.Size = 5
            oParamApprovedOpenInvoice.Direction = ParameterDirection.Output
            oParamOpenInvoice.Size = 5
            oParamOpenInvoice.Direction = ParameterDirection.Output
            ' SAM4 systems count through a separate statement that has the same parameter layout.
            Dim sSql = "GetInProgressDraftBillCount"
            If IsSAM4 Then
                sSql = "GetInProgressDraftBillCountSAM4"
            End If
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(sSql), oTmpParams, True)
            ' The checks run in a fixed order: an approved open invoice blocks first, then an open
            ' invoice, then existing drafts. Only the draft check depends on a setting. For
            ' example, counts of 0, 0 and 2 create a bill only when NotAllowMulipleDraftBill is
            ' false.
            If oParamApprovedOpenInvoice.Value > 0 Then
                Dim lstButtons As New List(Of String)
                lstButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(wWindow, ResCode.GetResourceString("ApprovedInvoiceExist"), ResCode.GetResourceString("CannotSaveDraftBillHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                Return
            Else
                If oParamOpenInvoice.Value > 0 Then
                    Dim lstButtons As New List(Of String)
                    lstButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(wWindow, ResCode.GetResourceString("OpenInvoiceExist"), ResCode.GetResourceString("CannotSaveDraftBillHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                    Return
                Else
                    If oParamDraftBillCount.Value > 0 Then
                        If CommonMethods.GetSystemSettingsBool("NotAllowMulipleDraftBill", True) Then
                            Dim lstButtons As New List(Of String)
                            lstButtons.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(wWindow, ResCode.GetResourceString("AllowMulitpleDraftBill"), ResCode.GetResourceString("CannotSaveDraftBillHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                        Else
                            bCanCreateNewBill = True
                        End If
                    Else
                        ' With no drafts, invoices or approved invoices, creation is always
                        ' allowed.
                        bCanCreateNewBill = True
                    End If
                End If
            End If

            If bCanCreateNewBill Then
                Dim frmBill As BillEditWindow = Nothing
                Dim frmBillNew As BillRequestDialog = Nothing
                ' SAM4 systems get BillRequestDialog and others get BillEditWindow. Both are built
                ' with bDefault and Nothing, meaning no existing bill.
                If Globals.IsSAM4 Then
                    frmBillNew = New BillRequestDialog(bDefault, Nothing)
                Else
                    frmBill = New BillEditWindow(bDefault, Nothing)
                End If


                If frmBill Is Nothing And frmBillNew Is Nothing Then Exit Sub
                If frmBill IsNot Nothing Then
                    ' Cancelled can already be true after construction, in which case the window
                    ' is never shown.
                    If frmBill.Cancelled Then
                        frmBill = Nothing
                        frmBillNew = Nothing
                        Exit Sub
                    Else
                        frmBill.Owner = wWindow
                        frmBill.ShowDialog()
                    End If
                    ' When the dialog was cancelled without a refresh request and the matter
                    ' changed meanwhile, the selector is forced to re-select so the screen follows
                    ' the new matter.
                    If frmBill.Cancelled And Not frmBill.MustRefresh Then
                        If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                        End If
                    End If
                ElseIf frmBillNew IsNot Nothing Then
                    If frmBillNew.Cancelled Then
                        frmBill = Nothing
                        frmBillNew = Nothing
                        Exit Sub
                    Else
                        frmBillNew.Owner = wWindow
                        frmBillNew.ShowDialog()
                    End If
                    If frmBillNew.Cancelled And Not frmBillNew.MustRefresh Then
                        If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                        End If
                    End If
                End If
                frmBill = Nothing
                frmBillNew = Nothing
                ' Final step on every shown-dialog path: the selector's CurrentMatter is set back
                ' to the main window's current matter when the two differ.
                If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                    Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
                End If
            End If
        Else
            ' The external path needs the program location. Without it the user only gets a
            ' message.
            If String.IsNullOrEmpty(Globals.SAM4AccFunctionsLocation) Then
                Dim lstButtons As New List(Of String)
                lstButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(wWindow, ResCode.GetResourceString("SAM4AcFunNotSetMessage"), ResCode.GetResourceString("SAM4AcFunNotSetHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
            Else
                Dim p As System.Diagnostics.Process = Nothing
                Dim pStarted As Boolean = False
                Try
                    p = New System.Diagnostics.Process
                    p.StartInfo.FileName = Globals.SAM4AccFunctionsLocation
                    p.StartInfo.UseShellExecute = False
                    p.StartInfo.RedirectStandardOutput = False
                    ' The working directory is the path up to the last backslash, e.g.
                    ' "C:\Apps\Acc.exe" gives "C:\Apps". A path with no backslash makes Substring
                    ' throw, which is logged before the method exits.
                    p.StartInfo.WorkingDirectory = Globals.SAM4AccFunctionsLocation.Substring(0, Globals.SAM4AccFunctionsLocation.LastIndexOf("\"))
                    ' The argument string looks like: Matter="M001" action=NEWINVOICE user=ABC.
                    ' Only the matter code is quoted.
                    p.StartInfo.Arguments = "Matter=""" & Globals.oMainWindow.moCurrentMatter.MatterCode & """" & _
                                            " action=NEWINVOICE" & _
                                            " user=" & CurrentUser.msCurrentHandler
                    ' pStarted decides below whether to wait for the process; the handle is
                    ' released either way.
                    pStarted = p.Start()
                Catch ex As Exception
                    Application.LogHandledError(ex)
                    Exit Sub
                End Try
                ' Waits with wWindow as owner until the external program exits, then closes and
                ' disposes the process. Each step swallows its own errors, so a failed wait does
                ' not skip cleanup.
                If p IsNot Nothing Then
                    Try
                        If pStarted Then WaitForProcessToExit.DoWaitForProcessToExit(p, wWindow)
                    Catch
                    End Try
                    Try
                        p.Close()
                    Catch
                    End Try
                    Try
                        p.Dispose()
                    Catch
                    End Try
                    p = Nothing
                    Exit Sub
                Else
                    Dim lstButtons As New List(Of String)
                    lstButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(wWindow, ResCode.GetResourceString("SAM4AcFunCouldNotStartMessage"), ResCode.GetResourceString("SAM4AcFunCouldNotStartHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens an existing bill given as either a BillListItem or a BillListItemSAM4. Any other
    ''' object, or Nothing, does nothing.
    ''' </summary>
    Public Shared Sub EditBill(ByRef wWindow As System.Windows.Window, _oBill As Object)
        Dim _oBillSam3 As BillListItem = Nothing
        Dim _oBillSam4 As BillListItemSAM4 = Nothing

        Try
            ' TryCast returns Nothing instead of throwing on a type mismatch. BillListItem is
            ' tried first, and the SAM4 type only if that fails.
            _oBillSam3 = TryCast(_oBill, BillListItem)
        Catch
        End Try
        If _oBillSam3 Is Nothing Then
            Try
                _oBillSam4 = TryCast(_oBill, BillListItemSAM4)
            Catch
            End Try
        End If


        ' Neither type matched, so there is nothing to open.
        If _oBillSam4 Is Nothing And _oBillSam3 Is Nothing Then Exit Sub
        Dim bUseNewDraftBilling As Boolean = False
        If UseDotNetSAM4Billing = 1 Then
            bUseNewDraftBilling = True
        ElseIf UseDotNetSAM4Billing = 2 And UseDotNetSAM4BillingUserPreference Then
            bUseNewDraftBilling = True
        End If

        ' Uses the same billing-mode rule as DraftBill. With an empty SAM4AccFunctionsLocation
        ' this branch silently does nothing.
        If IsSAM4 And Not bUseNewDraftBilling Then
            If Not String.IsNullOrEmpty(SAM4AccFunctionsLocation) Then
                Dim p As System.Diagnostics.Process = Nothing
                Dim pStarted As Boolean = False
                Try
                    p = New System.Diagnostics.Process
                    p.StartInfo.FileName = SAM4AccFunctionsLocation
                    p.StartInfo.UseShellExecute = False
                    p.StartInfo.RedirectStandardOutput = False
                    p.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                    ' Arguments add the draft number, e.g. Matter="M001" action=INVOICE
                    ' actionID=42 user=ABC.
                    p.StartInfo.Arguments = "Matter=""" & Globals.oMainWindow.moCurrentMatter.MatterCode & """" & _
                                            " action=INVOICE" & _
                                            " actionID=" & _oBillSam4.DraftNo.ToString() & " user=" & CurrentUser.msCurrentHandler
                    ' Start failures are swallowed without logging. p is still set, so the cleanup
                    ' below runs without waiting.
                    pStarted = p.Start()
                Catch

                End Try
                ' Waits for the external program, then closes and disposes the handle, each step
                ' wrapped on its own.
                If p IsNot Nothing Then
                    Try
                        If pStarted Then WaitForProcessToExit.DoWaitForProcessToExit(p, wWindow)
                    Catch

                    End Try
                    Try
                        p.Close()
                    Catch
                    End Try
                    Try
                        p.Dispose()
                    Catch
                    End Try
                    p = Nothing
                    Exit Sub
                End If
            End If
        Else
            Dim frmBill As BillEditWindow = Nothing
            Dim frmBillSam4 As BillRequestDialog = Nothing
            ' The window is chosen by the item's type, not by IsSAM4: a BillListItem always opens
            ' BillEditWindow and a BillListItemSAM4 always opens BillRequestDialog.
            If _oBillSam3 IsNot Nothing Then
                frmBill = New BillEditWindow(False, _oBillSam3)
                If frmBill Is Nothing Then Exit Sub
                If frmBill.Cancelled Then
                    frmBill = Nothing
                    Exit Sub
                Else
                    frmBill.Owner = wWindow
                    ' ShowDialog returns a nullable Boolean. The cancelled check runs only when
                    ' the result is True; False or Nothing go straight to the final selector
                    ' resync.
                    If frmBill.ShowDialog() Then
                        ' A cancel without a refresh request forces the selector to re-select if
                        ' the matter changed, then returns without the final resync.
                        If frmBill.Cancelled And Not frmBill.MustRefresh Then
                            frmBill = Nothing
                            If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                            End If
                            Exit Sub
                        Else
                            frmBill = Nothing
                        End If
                    End If
                End If
            ElseIf _oBillSam4 IsNot Nothing Then
                ' Same flow as the BillEditWindow branch above, for SAM4 items.
                frmBillSam4 = New BillRequestDialog(False, _oBillSam4)
                If frmBillSam4 Is Nothing Then Exit Sub
                If frmBillSam4.Cancelled Then
                    frmBillSam4 = Nothing
                    Exit Sub
                Else
                    frmBillSam4.Owner = wWindow
                    If frmBillSam4.ShowDialog() Then
                        If frmBillSam4.Cancelled And Not frmBillSam4.MustRefresh Then
                            frmBillSam4 = Nothing
                            If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                            End If
                            Exit Sub
                        Else
                            frmBillSam4 = Nothing
                        End If
                    End If
                End If
            End If


            ' Reached after a dialog that was not cancelled-without-refresh. It puts the selector
            ' back on the main window's current matter.
            If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
            End If
            _oBillSam3 = Nothing
            _oBillSam4 = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Emails all attachments in one message once the last one is ready, then deletes the files.
    ''' nAttachmentIndex is the position of the attachment just produced.
    ''' </summary>
    Public Shared Sub HandleEmailReports(sRecipient As String, sSubject As String, sBody As String, lAttachments As List(Of String), nAttachmentIndex As Integer)

        ' An empty recipient means nothing is sent and no files are deleted.
        If Not String.IsNullOrEmpty(sRecipient) Then
            ' Sends only when the index is at or past the last position. With 3 attachments,
            ' indexes 0 and 1 do nothing and index 2 sends all three. An empty list with index 0
            ' also passes, since 1 >= 0.
            If lAttachments IsNot Nothing AndAlso ((nAttachmentIndex + 1) >= lAttachments.Count) Then
                ' If sending throws, the exception leaves the method before the files below are
                ' deleted.
                MailOut.OLSendEmailWithAttachments(sRecipient, sSubject, sBody, True, MailOut.MailPriority.Normal, lAttachments)

                'Clean up attachment after we have sent the email.
                For Each sFile In lAttachments
                    ' Only files that still exist are deleted, so a missing path does not stop the
                    ' loop.
                    If IO.File.Exists(sFile) Then
                        IO.File.Delete(sFile)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Per-user time-grouping choice, stored under the BillingGuide_TimeGrouping key. Only
    ''' "rbTimeSingleLineOfFees", "rbTimeByFeeEarner" and "rbTimeNoGrouping" are accepted.
    ''' </summary>
    Public Shared Property BillingGuide_TimeGrouping As String
        Get
            If msBillingGuide_TimeGrouping Is Nothing Or String.IsNullOrEmpty(msBillingGuide_TimeGrouping) Then
                'Retrieve setting
                Dim oParams() As OleDb.OleDbParameter = {
                    New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                    New OleDb.OleDbParameter("@key", "BillingGuide_TimeGrouping")
                }
                ' The query is keyed on the current handler, so the cache reflects whichever user
                ' was current at the first read.
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams, True)
                ' Reads the first column of the first row only when DataSetSafeToUse reports 0 for
                ' table 0 and that table has rows.
                If CommonMethods.DataSetSafeToUse(oData, 0) = 0 AndAlso oData.Tables(0).Rows.Count > 0 Then
                    Dim sResult As String = oData.Tables(0).Rows(0)(0).ToString().Trim()
                    If sResult = "rbTimeSingleLineOfFees" Or sResult = "rbTimeByFeeEarner" Or sResult = "rbTimeNoGrouping" Then
                        msBillingGuide_TimeGrouping = sResult
                        ' Only accepted names are cached. An unknown or missing value is not
                        ' cached, so every later get queries the database again.
                        Return sResult
                    End If
                End If
                ' Default when nothing valid is stored. It is returned but not cached.
                Return "rbTimeSingleLineOfFees"
            Else
                'Use previously cached setting for more speed and efficiency
                Return msBillingGuide_TimeGrouping
            End If
        End Get
        Set(value As String)
            ' Skips the write when the value equals the cache. An unloaded cache compares as
            ' empty, so the first valid set always writes.
            If msBillingGuide_TimeGrouping <> value Then
                Try
                    ' Names outside the three accepted options are ignored silently, and the cache
                    ' stays as it was.
                    If value = "rbTimeSingleLineOfFees" Or value = "rbTimeByFeeEarner" Or value = "rbTimeNoGrouping" Then
                        ' The cache changes before the write, so a failed write is logged but the
                        ' in-memory value still holds the new choice.
                        msBillingGuide_TimeGrouping = value
                        Dim oParams() As OleDb.OleDbParameter = {
                            New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                            New OleDb.OleDbParameter("@key", "BillingGuide_TimeGrouping"),
                            New OleDb.OleDbParameter("@value", value)
                        }
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oParams, True)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End Set
    End Property


End Class
