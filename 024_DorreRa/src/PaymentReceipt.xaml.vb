' Records a payment receipt against a matter in a WPF dialog. AfterLoad builds a default
' ChequeListItem and fills the bank, fee earner, narrative and matter fields from the current
' matter. Both the OK and Print buttons first require an approved contact on the selected matter,
' then call AddReceipt, which runs Validate and inserts the row. AddReceipt returns -1 to close as
' cancelled, 0 to stay on screen, or the value returned by the insert; Print also opens the
' receipt report for that value before closing. The narrative lookup, the typed narrative box and
' the insert all share the same value, m_oCheque.Narrative.
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins

Public Class PaymentReceiptDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Built in AfterLoad when not already set. In this file only its Narrative and MatterCode are
    ''' read back: Narrative by the narrative handlers and the insert, MatterCode as the ledger
    ''' fallback. The whole object is also passed to the bank list query.
    ''' </summary>
    Dim m_oCheque As ChequeListItem

    Private WithEvents ShowRetiredSuppliersCheck As CheckBox
    Private WithEvents mchkShowRetiredFeeEarners As CheckBox
    Private WithEvents mchkShowThirdPartySuppliersOnly As CheckBox
    Dim mdClientBal As Double

    Private WithEvents mtxtPayee As TextBox
    Private WithEvents mtxtNarr As TextBox
    Private WithEvents mtxtLedgerNarr As TextBox
    Dim Clientcode As String = ""
    Dim msChequeApprover As String = ""
    Dim chkbankflag As Boolean = True
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Result of Validate. AddReceipt maps ExitScreen to -1, maps ValidationPassed to going on with
    ''' the insert, and maps anything else to 0.
    ''' </summary>
    Private Enum ValidationResult
        StayOnScreen
        ExitScreen
        ValidationPassed
    End Enum

    ''' <summary>
    ''' Set to True on the cancel and exit paths and to False after a successful insert, so whoever
    ''' shows this dialog can tell which way it closed.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Must run before the narrative handlers fire, because they read m_oCheque.Narrative and use
    ''' mtxtNarr.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        ' An existing cheque is kept; only a missing one is replaced with defaults. The string
        ' fields are set to "" rather than left as Nothing, because the narrative handler calls
        ' IndexOf with the narrative and appends to it.
        If m_oCheque Is Nothing Then
            m_oCheque = New ChequeListItem

            m_oCheque.RequestedByCode = CurrentUser.msCurrentHandler
            m_oCheque.RequestedBy = CurrentUser.msCurrentHandlerName

            m_oCheque.ID = 0

            m_oCheque.RequestDate = System.DateTime.Today

            m_oCheque.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            m_oCheque.ClientOrOfficeAccount = ""
            m_oCheque.Supplier = ""
            m_oCheque.Payee = ""
            m_oCheque.Notes = ""
            m_oCheque.Narrative = ""
            m_oCheque.LedgerNarrative = ""

            m_oCheque.OutlayCode = ""
            m_oCheque.EFTyorN = ""
            m_oCheque.Payclient = ""
            m_oCheque.OnceOffPayment = ""
            m_oCheque.ClientCode = ""
            m_oCheque.CaseAssCode = ""

        End If

        ' Assigning the WithEvents field attaches mtxtNarr_KeyUp to the lookup's own text box, so
        ' typing there updates m_oCheque.Narrative.
        mtxtNarr = Me.leNarratives.oText

        Dim lsActiveBanks As List(Of BankListItem) = Nothing

        ' The bank query takes the cheque as input, so m_oCheque must already exist at this point.
        lsActiveBanks = BankListItem.ListBanksForChequeRequest(m_oCheque)
        Me.leBanks.ItemsSource = lsActiveBanks

        Me.deRequestDate.EditValue = DateTime.Now
        ' The value starts at 0.0, so Validate rejects the form until the user enters a positive
        ' amount.
        txtValue.EditValue = 0.0
        leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlersWithAllOption(True)
        leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner

        leNarratives.ItemsSource = NarrativeListItem.ListNarratives

        msCase.CurrentMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
        msCase.ContactCode = Globals.oMainWindow.moCurrentMatter.ClientCode
        tbClientName.Text = Globals.oMainWindow.moCurrentMatter.ClientName
        tbMatterDescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription

        ' A configured default bank takes priority. Only when the setting is empty and at least
        ' one bank is listed is the first bank's Code used instead. For example, with an empty
        ' setting and banks A and B, the dialog preselects A.
        Dim defaultBank As String = KHCommonControls.SharedProc.GetConfigurationSetting("DefaultPaymentReceiptBank")
        If CBool(lsActiveBanks.Count > 0) And String.IsNullOrEmpty(defaultBank) Then defaultBank = lsActiveBanks.First.Code

        Me.leBanks.EditValue = defaultBank

    End Sub


    Private Sub btnClearCode_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)


    End Sub

    Private Sub btnSelectContact_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub


    Private Sub chkClientPayment_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub chkThirdParty_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)



    End Sub


    Private Sub chkThirdParty_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub txtClientCode_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub

    Private Sub txtClientCode_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)

    End Sub


    ''' <summary>
    ''' Blocks saving unless the selected matter's contact exists and has Approved = 1. Both
    ''' failures show the same message.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        If msCase.Contact Is Nothing Then
            Dim sOKLabel As String = KHSkin.GetResourceString("OkButton")
            Dim alButtonLabels As List(Of String) = New List(Of String)
            alButtonLabels.Add(sOKLabel)

            Dim eButtonPressed As Integer
            eButtonPressed = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotPostHeader"), MessageDialog.IconType.Exclamation, alButtonLabels, Nothing, 1)
            Exit Sub
        ElseIf msCase.Contact.Approved <> 1 Then
            Dim sOKLabel As String = KHSkin.GetResourceString("OkButton")
            Dim alButtonLabels As List(Of String) = New List(Of String)
            alButtonLabels.Add(sOKLabel)

            Dim eButtonPressed As Integer
            eButtonPressed = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotPostHeader"), MessageDialog.IconType.Exclamation, alButtonLabels, Nothing, 1)
            Exit Sub
        End If

        ' AddReceipt returns -1 when the user chose to leave, 0 when validation failed or the
        ' insert threw, and any other value after a successful insert.
        Dim lID As Integer = AddReceipt()

        If lID = -1 Then
            ' exit screen
            Me.Cancelled = True
            Me.Close()
            Exit Sub
        ElseIf lID = 0 Then
            ' stay on screen
            Exit Sub
        Else
            Me.Cancelled = False
            ' Setting DialogResult on a modal window also closes it. The explicit Close keeps the
            ' same flow on every path.
            Me.DialogResult = True
            Me.Close()
        End If

    End Sub


    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: matter, bank chosen, bank valid, value, narrative, fee earner.
    ''' The first failure shows a message with one OK label. When ShowMessage returns button 1, the
    ''' offending field gets focus and the result is StayOnScreen; when it returns 2, the result is
    ''' ExitScreen.
    ''' </summary>
    Private Function Validate() As ValidationResult

        Dim oSelectedBank As BankListItem = Nothing
        Dim eButtonPressed As Integer
        Dim lsButtonLabels As List(Of String)

        ' Either the matter selector or txtMatterCode is enough to pass here. The insert uses
        ' txtMatterCode when msCase.CurrentMatter is empty.
        If String.IsNullOrEmpty(msCase.CurrentMatter) And String.IsNullOrEmpty(Me.txtMatterCode.EditValue) Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoMatter", Globals.MatterLabel), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                msCase.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If

        End If

        ' SelectedItem is used rather than EditValue, so the ValidBank flag of the chosen bank can
        ' be checked next.
        oSelectedBank = leBanks.SelectedItem

        If oSelectedBank Is Nothing Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoBank"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                leBanks.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If


        If Not oSelectedBank.ValidBank Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedInvalidBank"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                leBanks.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' Zero fails as well as negative amounts. For example, the default 0.0 is rejected and
        ' 0.01 passes.
        If Me.txtValue.EditValue <= 0 Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoValue"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                txtValue.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' narrative is required
        If leNarratives.DisplayValue = "" Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoNarrative"), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                leNarratives.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' AfterLoad prefills this from the current matter's fee earner. The check only fails if
        ' the user clears it.
        If leFeeEarner.EditValue = "" Then
            lsButtonLabels = New List(Of String)
            lsButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            eButtonPressed = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChequeValidationFailedNoFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel), ResCode.GetResourceString("ChequeValidationFailedHeader"), MessageDialog.IconType.Exclamation, lsButtonLabels, Nothing, 1)
            If eButtonPressed = 1 Then
                leFeeEarner.Focus()
                Return ValidationResult.StayOnScreen
            ElseIf eButtonPressed = 2 Then
                Return ValidationResult.ExitScreen
            End If
        End If

        ' pass validation
        Return ValidationResult.ValidationPassed
    End Function

    ''' <summary>
    ''' Returns -1 or 0 when validation stops the save. Otherwise it returns the scalar from
    ''' InsertPaymentDetails, or 0 after an error that has been logged and shown.
    ''' </summary>
    Private Function AddReceipt() As Integer

        Dim lReturn As Integer = 0

        Dim eValidationResult As ValidationResult = Validate()

        ' The ValidationPassed case is left empty on purpose, so execution continues below the
        ' Select.
        Select Case eValidationResult
            Case ValidationResult.ValidationPassed
                'drop out of the select statement and out of the sub
            Case ValidationResult.ExitScreen
                Return -1
            Case Else
                Return 0
        End Select

        ' if we get to here then all validation has been passed IE we can write the payment receipt
        Try
            ' OleDb binds parameters by position, not by name. The array order below must
            ' therefore match the placeholder order in the InsertPaymentDetails statement.
            Dim oRefParam As New OleDb.OleDbParameter("Ref", OleDb.OleDbType.Char, 10)
            Dim oReqDateParam As New OleDb.OleDbParameter("Date", OleDb.OleDbType.Date)
            Dim oBankParam As New OleDb.OleDbParameter("BankCode", OleDb.OleDbType.Char, 10)
            Dim oNarrParam As New OleDb.OleDbParameter("Narr", OleDb.OleDbType.Char, 100)
            Dim oValueParam As New OleDb.OleDbParameter("Value", OleDb.OleDbType.Decimal)
            Dim oFeeEarnerParam As New OleDb.OleDbParameter("Fee", OleDb.OleDbType.VarChar, 10)
            Dim oMatterParam As New OleDb.OleDbParameter("MatterCode", OleDb.OleDbType.VarChar, 20)
            Dim oCurrentUserParam As New OleDb.OleDbParameter("CurrentUser", OleDb.OleDbType.VarChar, 20)

            oRefParam.Value = txtRef.Text.ToString
            oReqDateParam.Value = deRequestDate.DateTime
            oBankParam.Value = leBanks.EditValue.ToString
            ' The narrative comes from m_oCheque rather than from the control, so it includes text
            ' appended by the lookup handler and text typed into mtxtNarr.
            oNarrParam.Value = Me.m_oCheque.Narrative
            oValueParam.Value = txtValue.EditValue
            oFeeEarnerParam.Value = leFeeEarner.EditValue.ToString
            ' Follows the same rule as the matter check in Validate. The selector's matter wins,
            ' and the typed txtMatterCode is used only when the selector is empty.
            oMatterParam.Value = If(String.IsNullOrEmpty(msCase.CurrentMatter), CStr(Me.txtMatterCode.EditValue), msCase.CurrentMatter)
            oCurrentUserParam.Value = CurrentUser.msCurrentHandler

            Dim laPRParams(7) As OleDb.OleDbParameter
            laPRParams(0) = oRefParam
            laPRParams(1) = oReqDateParam
            laPRParams(2) = oBankParam
            laPRParams(3) = oNarrParam
            laPRParams(4) = oValueParam
            laPRParams(5) = oFeeEarnerParam
            laPRParams(6) = oMatterParam
            laPRParams(7) = oCurrentUserParam

            ' The scalar is stored in an Integer. The buttons treat any result other than -1 or 0
            ' as the new receipt number.
            lReturn = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertPaymentDetails"), laPRParams, True)

        Catch oError As System.Exception
            Application.LogHandledError(oError)
            Dim lsErrButtonLabels As New List(Of String)
            lsErrButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), oError.Message, ResCode.GetResourceString("CannotPostHeader"), MessageDialog.IconType.Exclamation, lsErrButtonLabels, Nothing, 1)
            ' False converts to 0, so after the error message both buttons keep the dialog open.
            lReturn = False
        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Looks up the report ID by the report name "Payment Receipt" and opens the parameter form
    ''' modally. The receipt number is passed as a "name;value" string, for example "ReceiptNo;152".
    ''' Failures are logged only; the user is not shown a message.
    ''' </summary>
    Private Sub CallPaymentReceiptReport(ByVal PR_ID As String)
        Try
            ' we then need to print the report here

            ' set the cursor to busy
            BusyOrNot.SetBusy()

            ' set up the parameter that we are going to pass to the ExecuteScalar
            Dim oParam(0) As OleDb.OleDbParameter
            oParam(0) = New OleDb.OleDbParameter("@reportname", "Payment Receipt")

            ' get the report id
            Dim iReportID As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), oParam, True)

            ' When the lookup returns Nothing, report ID 0 is passed on.
            Dim frm As New obdanor.DynamicParameter(CInt(IIf(iReportID = Nothing, 0, Convert.ToInt64(iReportID))), Nothing, Nothing, Nothing, "ReceiptNo;" & PR_ID, "Yes", "", True)
            frm.Owner = Window.GetWindow(Me)
            frm.ShowDialog()

        Catch oEx As System.Exception
            Application.LogHandledError(oEx)

        End Try

    End Sub

    ''' <summary>
    ''' Makes the matter picked in the selector the application's current matter if none is set or
    ''' if it differs, then refreshes the client and description labels from it.
    ''' </summary>
    Private Sub msCase_NewMatterSelected(sMatterCode As String) Handles msCase.NewMatterSelected
        Globals.NewMatterSelected()
        Try
            If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
                'set current matter to what has been selected from lookup..

                If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                    ' no current matter set, set this one as current
                    Globals.SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                Else
                    If Globals.oMainWindow.moCurrentMatter.MatterCode <> msCase.CurrentMatter Then
                        Globals.SetCurrentMatterAndFormFields(msCase.CurrentMatter)
                    End If
                End If
            End If

            tbClientName.Text = Globals.oMainWindow.moCurrentMatter.ClientName
            tbMatterDescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription

        Catch oEx As Exception
            Application.LogHandledError(oEx)
        End Try

    End Sub

    ''' <summary>
    ''' In SAM4 mode, starts the external accounts program on this matter's ledger and waits for it
    ''' to exit. Otherwise it opens the built-in ledger window. If SAM4 is on but no program
    ''' location is configured, nothing is shown.
    ''' </summary>
    Private Sub ShowAcLedgerDialog(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If Globals.IsSAM4 Then

            If Not String.IsNullOrEmpty(Globals.SAM4AccFunctionsLocation) Then
                Dim oAccProcess As System.Diagnostics.Process = Nothing
                Dim bProcessStarted As Boolean
                Try
                    oAccProcess = New System.Diagnostics.Process()
                    oAccProcess.StartInfo.FileName = Globals.SAM4AccFunctionsLocation
                    oAccProcess.StartInfo.UseShellExecute = False
                    oAccProcess.StartInfo.RedirectStandardOutput = False
                    ' need to set the working directory so that Sage's accfunctions.exe can find l120us.dll to load!
                    oAccProcess.StartInfo.WorkingDirectory = Globals.SAM4AccFunctionsLocation.Substring(0, Globals.SAM4AccFunctionsLocation.LastIndexOf("\"))
                    ' Double quotes are stripped from the matter code so that it stays inside its
                    ' quoted argument. For example, matter M1 gives: Matter="M1" action=LEDGER
                    ' user=<current handler>.
                    oAccProcess.StartInfo.Arguments = "Matter=""" & Replace(msCase.CurrentMatter, """", "") & """ action=LEDGER user=" & CurrentUser.msCurrentHandler
                    bProcessStarted = oAccProcess.Start()
                Catch oStartEx As System.Exception
                    Application.LogHandledError(oStartEx)
                End Try

                ' Each cleanup step has its own Try, so a failure while waiting or closing does
                ' not skip disposing.
                If oAccProcess IsNot Nothing Then
                    Try
                        If bProcessStarted Then WaitForProcessToExit.DoWaitForProcessToExit(oAccProcess, Window.GetWindow(sender))
                    Catch
                    End Try

                    Try
                        oAccProcess.Close()
                    Catch
                    End Try

                    Try
                        oAccProcess.Dispose()
                    Catch
                    End Try

                    oAccProcess = Nothing

                    Exit Sub
                End If

            End If

            ' SAM4 not detected so display our ledger
        Else

            Dim oLedgerDialog As ACLedgerWindow
            ' When the selector is missing or empty, the matter stored on the cheque is used
            ' instead.
            If msCase Is Nothing Then
                oLedgerDialog = New ACLedgerWindow(m_oCheque.MatterCode)
            ElseIf String.IsNullOrEmpty(msCase.CurrentMatter) Then
                oLedgerDialog = New ACLedgerWindow(m_oCheque.MatterCode)
            Else
                oLedgerDialog = New ACLedgerWindow(msCase.CurrentMatter)
            End If

            oLedgerDialog.Owner = Window.GetWindow(Me)
            oLedgerDialog.ShowDialog()
            oLedgerDialog = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Merges the chosen narrative into the running narrative. If the current text is found inside
    ''' the choice (case-insensitive), the choice replaces it; an empty narrative always matches,
    ''' since IndexOf("") is 0. If the choice is already inside the current text, nothing is
    ''' appended. Otherwise the choice is appended after a space. For example, "Fee" followed by
    ''' choosing "Fee received" gives "Fee received"; choosing "Costs" next gives "Fee received
    ''' Costs".
    ''' </summary>
    Private Sub leNarratives_EditValueChanged() Handles leNarratives.EditValueChanged
        If Not leNarratives.SelectedItem Is Nothing Then
            Dim selectedNarrative As NarrativeListItem = leNarratives.SelectedItem

            If selectedNarrative.Narrative.IndexOf(m_oCheque.Narrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                ' This containment test is case-sensitive, unlike the one above it.
                If m_oCheque.Narrative.IndexOf(selectedNarrative.Narrative) >= 0 Then
                    If selectedNarrative.Narrative <> m_oCheque.Narrative Then
                        leNarratives.EditValue = "" 'so same narrative can be selected again and current narr box appended to
                        mtxtNarr.Text = m_oCheque.Narrative
                    End If
                Else
                    If m_oCheque.Narrative <> "" Then
                        leNarratives.EditValue = "" 'so same narrative can be selected again and current narr box appended to
                        m_oCheque.Narrative = m_oCheque.Narrative + " "
                    End If
                    m_oCheque.Narrative = m_oCheque.Narrative + selectedNarrative.Narrative
                    mtxtNarr.Text = m_oCheque.Narrative
                End If
            Else
                ' Only the stored narrative changes here. The lookup already shows the chosen
                ' item, so the text box is not rewritten.
                m_oCheque.Narrative = selectedNarrative.Narrative
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies typed edits back to the cheque so that the insert, which reads m_oCheque.Narrative,
    ''' sees them.
    ''' </summary>
    Private Sub mtxtNarr_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles mtxtNarr.KeyUp
        m_oCheque.Narrative = mtxtNarr.Text
    End Sub

    ''' <summary>
    ''' Applies the same approved-contact gate and AddReceipt outcomes as OK. It also prints the
    ''' receipt before closing, but only after a successful insert.
    ''' </summary>
    Private Sub btnPrint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPrint.Click

        If msCase.Contact Is Nothing Then
            Dim sOKLabel As String = KHSkin.GetResourceString("OkButton")
            Dim alButtonLabels As List(Of String) = New List(Of String)
            alButtonLabels.Add(sOKLabel)

            Dim eButtonPressed As Integer
            eButtonPressed = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotPostHeader"), MessageDialog.IconType.Exclamation, alButtonLabels, Nothing, 1)
            Exit Sub
        ElseIf msCase.Contact.Approved <> 1 Then
            Dim sOKLabel As String = KHSkin.GetResourceString("OkButton")
            Dim alButtonLabels As List(Of String) = New List(Of String)
            alButtonLabels.Add(sOKLabel)

            Dim eButtonPressed As Integer
            eButtonPressed = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotReleaseUnapproved", Globals.ClientLabel), ResCode.GetResourceString("CannotPostHeader"), MessageDialog.IconType.Exclamation, alButtonLabels, Nothing, 1)
            Exit Sub
        End If


        Try
            Dim lReceiptNo As Integer = AddReceipt()

            If lReceiptNo = -1 Then
                ' exit screen
                Me.Cancelled = True
                Me.Close()
                Exit Sub
            ElseIf lReceiptNo = 0 Then
                ' stay on screen
                Exit Sub
            Else
                ' The Integer receipt number is converted to the String parameter the report
                ' method expects.
                CallPaymentReceiptReport(lReceiptNo)

                Me.Cancelled = False
                Me.DialogResult = True
                Me.Close()



            End If

        Catch ex As Exception
            ' Errors thrown while printing or closing are logged without a message to the user.
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
