' Runs a three-page wizard that creates a new matter, either under an existing client picked from
' a grid or under a new client typed in on the second page. AfterLoad starts a BackgroundWorker
' that loads the contact list and the lookup tables, and Next stays disabled until that load
' finishes. The pages share state in fields: oSelectedClient is set by the validation steps, while
' lUDFs and lAssociates are filled from the case-plan grid and the associate dialog. ClearFields
' resets all of these whenever the client choice changes. Finish validates the matter page, builds
' one XML document and passes it to a single stored statement, then switches the main window to
' the new matter and closes.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports KHCommonControls.SharedProc

Public Class NewCaseWizard
    Implements IDialog

    ''' <summary>
    ''' Holds the field prompt only while EditUDF shows it. EditUDF sets it back to Nothing once the
    ''' dialog returns.
    ''' </summary>
    Dim WithEvents m_oMaintainOtherCaseDetail As UdfFieldPrompt = Nothing
    Dim WithEvents m_oME As Window
    ''' <summary>
    ''' Stays "N" until lookup table 6 reports "Y". After that the client code box is disabled and
    ''' the code is generated by CreateClientCode.
    ''' </summary>
    Dim IsAutoNumberClient As Char = "N"c
    ''' <summary>
    ''' Set from lookup table 14, but only when branches exist. ValidateMatterDetails then demands a
    ''' branch only if this is True.
    ''' </summary>
    Dim IsBranchMandatory As Boolean = False
    ''' <summary>
    ''' Read from lookup table 16. It decides whether a blank, visible matter number is rejected at
    ''' Finish.
    ''' </summary>
    Dim AutoNumberIfBlank As Boolean = False
    ''' <summary>
    ''' When True, the matter number LostFocus handler keeps the typed value and only pads it.
    ''' </summary>
    Dim AllowMatterCodeManual As Boolean = False
    Dim ShowMatterCode As Boolean = True
    ''' <summary>
    ''' Filled on the worker thread in FetchData_DoWork and bound to the client grid in the
    ''' completion handler.
    ''' </summary>
    Dim lContacts As List(Of ContactInfo) = Nothing
    ''' <summary>
    ''' The client the matter will be created under. It comes from the grid for an existing client,
    ''' or is built by ValidateClientDetails for a new one. ClearFields resets it to Nothing, and
    ''' CreateMatter reads its Code.
    ''' </summary>
    Dim oSelectedClient As ContactInfo = Nothing
    ''' <summary>
    ''' Replaced as a whole by LoadCasePlan. The grid edits write into its items, and CreateMatter
    ''' turns each item into a udfs field node.
    ''' </summary>
    Dim lUDFs As List(Of UserDefinedField) = Nothing
    Dim lAssociates As List(Of CaseContactItem) = Nothing
    Dim bgwWorker As BackgroundWorker = Nothing
    ''' <summary>
    ''' Rebuilt on every CreateMatter call. AddXMLField always appends under the root's last child,
    ''' so the order in which elements are created decides where each field lands.
    ''' </summary>
    Dim oXML As Xml.XmlDocument = Nothing
    Dim IsControlGenerated As Boolean = False
    ''' <summary>
    ''' Lengths are kept as text from lookup tables 9 and 10. MaxMatterNumberLength is also the pad
    ''' width used in the matter number LostFocus handler.
    ''' </summary>
    Dim MaxClientCodeLength As String = ""
    Dim MaxMatterNumberLength As String = ""
    Dim _AssignFECode As String = ""

    ''' <summary>
    ''' Sets the result of the dialog.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Handle default Cancel action.
    ''' </summary>
    Sub HandleCancel() Implements IDialog.HandleCancel
        'Nothing to do on cancel.
    End Sub

    ''' <summary>
    ''' Handle the Accepted functionality.
    ''' </summary>
    Sub HandleAccepted() Implements IDialog.HandleAccepted
        'Nothing to do when accepted.
    End Sub

    ''' <summary>
    ''' Create selection changed event after the form loaded.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        'Register selection changed event after the form loaded.
        'So we can change button text ect. based on the page selected.
        AddHandler pvWizard.SelectionChanged, AddressOf pvWizard_SelectionChanged

        'Switch to page 1
        pvWizard.SelectedIndex = 0
        ' The handler is called directly so that the page-0 state is applied even if setting the
        ' index raised no change. That state is the new-client page disabled, Previous hidden and
        ' Finish hidden.
        pvWizard_SelectionChanged(Nothing, Nothing)

        IsControlGenerated = True
        ' The loading panel and the disabled Next stay in place until FetchData_RunWorkerCompleted
        ' reverses them, so the user cannot move on before the lookups are bound.
        gvClientList.ShowLoadingPanel = True
        btnNext.IsEnabled = False

        'if ShowMatterCode? Config is true and Allow Matter Code Manual Entry? is enable then Matter Number field is available for user to entry
        'ShowMatterCode Config option is turn off the Matter Number option on all the Sheriff modules. However, it is no effect in workflow and frmMatterMaster
        bgwWorker = New BackgroundWorker
        ' DoWork only fetches data. All control binding happens in RunWorkerCompleted, which
        ' BackgroundWorker raises back on the thread that started it.
        AddHandler bgwWorker.DoWork, AddressOf FetchData_DoWork
        AddHandler bgwWorker.RunWorkerCompleted, AddressOf FetchData_RunWorkerCompleted
        bgwWorker.RunWorkerAsync()

        ' ShowMatterCode keeps its True default when the setting is empty. Convert.ToBoolean
        ' accepts only "True" or "False" text, ignoring case.
        Dim sShowMatterCode As String = SharedProc.GetConfigurationSetting("ShowMatterCode")

        If Not String.IsNullOrEmpty(sShowMatterCode) Then
            ShowMatterCode = Convert.ToBoolean(sShowMatterCode)
        End If

        If ShowMatterCode = True Then
            lblMatterNumber.Visibility = Windows.Visibility.Visible
            teMatterNumber.Visibility = Windows.Visibility.Visible
        Else
            lblMatterNumber.Visibility = Windows.Visibility.Collapsed
            teMatterNumber.Visibility = Windows.Visibility.Collapsed
        End If

        ' Fresh lists are created here so that adding associates or loading a case plan works
        ' before any ClearFields call.
        lUDFs = New List(Of UserDefinedField)
        lAssociates = New List(Of CaseContactItem)

    End Sub


    Public Sub New()

        '' This call is required by the designer.
        InitializeComponent()

        '' Defaulting heading Titile of the form along with CaseLabel
        Title = "New " & CaseLabel & " Wizard"

        '' Add any initialization after the InitializeComponent() call.
        '' Setting max length of description field as per database column's size.
        teDescription.MaxLength = GetTableColumnSize("matters", "Description")
        ' Focus is requested here, but AfterLoad later disables Next until the background load
        ' completes.
        btnNext.Focus()
    End Sub


    ''' <summary>
    ''' Handle kill any timers issued in this window
    ''' </summary>
    ''' <param name="bClearPreview"></param>
    ''' <remarks></remarks>
    Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'Cannot do due to models being applied
    End Sub

    ''' <summary>
    ''' KillMyTimers does nothing, so closing needs no cleanup step.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


    ''' <summary>
    ''' Escape closes the window straight away: no validation runs and nothing is written.
    ''' </summary>
    Private Sub NewCaseWizard_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            'Cancel wizard on escape key press
            CloseWizard()
        End If
    End Sub

    ''' <summary>
    ''' These click and lost-focus handlers have no Handles clause, so they are attached elsewhere.
    ''' Each one only forwards to its procedure.
    ''' </summary>
    Private Sub txtClientCode_LostFocus_1(sender As Object, e As RoutedEventArgs)
        CreateClientCode()
    End Sub

    Private Sub btnFinish_Click_1(sender As Object, e As RoutedEventArgs)
        ClickFinish()
    End Sub

    Private Sub btnPrevious_Click_1(sender As Object, e As RoutedEventArgs)
        ClickPrevious()
    End Sub

    Private Sub btnNext_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ClickNext()
    End Sub

    ''' <summary>
    ''' Picking another case plan reloads the UDF list, which discards any values entered for the
    ''' previous plan.
    ''' </summary>
    Private Sub cmbCasePlan_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lueCasePlan.SelectedIndexChanged
        LoadCasePlan()
    End Sub

    Private Sub gvCasePlan_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gvCasePlan.MouseDoubleClick
        'Handle specific mouse click types Only.
        If e.ChangedButton = Input.MouseButton.Left Then
            ' Only a left double-click opens the UDF prompt.
            EditUDF()
        End If
    End Sub

    Private Sub dxggvClientList_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        'Ensure that the Existing Client radio button is set prior to any mouse activity against the grid
        'this is due to the Serach Filter causing Me.Refresh events and collapsing the treeGrid.
        rbExistingClient.IsChecked = True
    End Sub


    Private Sub gvClientList_FilterChanged(sender As Object, e As RoutedEventArgs)
        'Enclose the string by quote. In that way, if the user enter the
        'namecode "ABC123"  The grid won't break by trying to convert ABC123 to a number
        If Not String.IsNullOrEmpty(gvClientList.View.SearchString) Then
            ' The quote check keeps this handler from wrapping the text again when assigning
            ' SearchString raises FilterChanged once more. For example, ABC123 becomes "ABC123",
            ' and the next event sees the quote and leaves it alone.
            If Not gvClientList.View.SearchString.Contains(Chr(34)) Then
                gvClientList.View.SearchString = Chr(34) & gvClientList.View.SearchString & Chr(34)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out the matter number shown on page 3. ValidateClientSelection and ClickNext also call
    ''' this handler directly to fill the field before the page opens.
    ''' </summary>
    Private Sub teMatterNumber_LostFocus(sender As Object, e As RoutedEventArgs) Handles teMatterNumber.LostFocus

        Dim sNewMatterCode As String = ""

        ''If AllowMatterCodeManual? Config is enabled, user can manually enter new matter code
        If AllowMatterCodeManual Then
            sNewMatterCode = teMatterNumber.EditValue.ToString()
        Else

            ' Inside this Else branch AllowMatterCodeManual is always False, so the first operand
            ' holds and the number is always regenerated here.
            If AllowMatterCodeManual = False Or ShowMatterCode = False Or (AutoNumberIfBlank = True And String.IsNullOrEmpty(teMatterNumber.EditValue)) Then
                'Existing client, put next available matter number in field or put 1 if new client.
                If rbNewClient.IsChecked = True Then
                    sNewMatterCode = "1"
                Else
                    ' For an existing client the next number follows the last one used. With
                    ' LastMatter 7 this gives "8".
                    sNewMatterCode = (oSelectedClient.LastMatter + 1).ToString
                End If
            End If

        End If

        ' Pads with leading zeros to the configured width. With MaxMatNum 4, "8" becomes "0008". A
        ' value already that long or longer is left unchanged.
        teMatterNumber.EditValue = sNewMatterCode.PadLeft(CInt(MaxMatterNumberLength), "0"c)

    End Sub

    ''' <summary>
    ''' Picking another client clears every entry, including the associates and UDFs chosen for the
    ''' previous client.
    ''' </summary>
    Private Sub gvClientList_SelectedItemChanged(sender As Object, e As EventArgs) Handles gvClientList.SelectedItemChanged
        'If you select a different client clear the defaults and start again.
        ClearFields()
    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler, so switching between an existing and a new client
    ''' also clears all entries.
    ''' </summary>
    Private Sub RadioButtonSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbExistingClient.Checked, rbNewClient.Checked
        ClearFields()

    End Sub

    ''' <summary>
    ''' The toolbar buttons and the bInsert/bDelete buttons run the same add and delete procedures.
    ''' </summary>
    Private Sub btnInsertAssociate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertAssociate.Click
        AddAssociate()
    End Sub

    Private Sub btnDeleteAssociate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteAssociate.Click
        DeleteAssociate()
    End Sub

    Private Sub bInsert_Click(sender As Object, e As EventArgs) Handles bInsert.Click
        AddAssociate()
    End Sub

    Private Sub bDelete_Click(sender As Object, e As EventArgs) Handles bDelete.Click
        DeleteAssociate()
    End Sub

    ''' <summary>
    ''' Fills the description from whichever associates are selected in the grid.
    ''' </summary>
    Private Sub btnUseAssociateForDesc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUseAssociateForDesc.Click
        SetMatterDescription()
    End Sub

#Region "Control Procedures"

    Private Sub ClearFields()
        ' The IsLoaded guard makes checked or selection events raised before the window has loaded
        ' do nothing.
        If IsLoaded Then
            oSelectedClient = Nothing
            txtClientCode.Text = ""
            txtClientName.Text = ""
            txtSalutation.Text = ""
            txtAddress.Text = ""
            txtContactPPSNo.Text = ""
            txtTelephone.Text = ""
            txtFax.Text = ""
            txtMobile.Text = ""
            txtEmail.Text = ""
            cmbClientFeeEarner.EditValue = ""
            txtSecondaryEmail.Text = ""
            chkIsMoneyLaundering.IsChecked = False
            teMatterNumber.EditValue = ""
            teDescription.EditValue = ""
            lueFeeEarner.EditValue = ""
            lueBranch.EditValue = ""
            teUser1.EditValue = ""
            teUser2.EditValue = ""
            teUser3.EditValue = ""
            lueCasePlan.EditValue = ""
            lueDepartment.EditValue = ""
            lueWorkType.EditValue = ""
            lUDFs = New List(Of UserDefinedField)
            lAssociates = New List(Of CaseContactItem)
            ' ItemsSource is set to Nothing first so the grid rebinds. The grid is not told when a
            ' plain List(Of T) changes.
            gvCaseAssociates.ItemsSource = Nothing
            gvCaseAssociates.ItemsSource = lAssociates
        End If
    End Sub

    Private Sub ClickPrevious()
        ' From the matter page, Previous skips the new-client page when an existing client was
        ' chosen.
        If pvWizard.SelectedIndex = 2 Then
            If rbExistingClient.IsChecked = True Then
                pvWizard.SelectedIndex = 0
            Else
                pvWizard.SelectedIndex = 1
            End If

        ElseIf pvWizard.SelectedIndex = 1 Then
            pvWizard.SelectedIndex = 0
        End If
    End Sub

    Private Sub ClickNext()
        'Validate that a client has been selected.

        If pvWizard.SelectedIndex = 0 Then
            ' From page 0, an existing client goes straight to the matter page (index 2) and a new
            ' client goes to the details page (index 1). Nothing moves if validation fails.
            If ValidateClientSelection() Then
                If rbExistingClient.IsChecked = True Then
                    pvWizard.SelectedIndex = 2
                Else
                    pvWizard.SelectedIndex = 1
                End If
            End If
        ElseIf pvWizard.SelectedIndex = 1 Then
            If ValidateClientDetails() Then
                pvWizard.SelectedIndex = 2
                ' At this point oSelectedClient is the object just built by ValidateClientDetails.
                ' With the new-client radio checked, the matter number handler sets "1", padded.
                teClientName.Text = oSelectedClient.Name
                teMatterNumber_LostFocus(Nothing, Nothing)
            End If
        End If

        ' Runs whenever Next ends on the matter page. Finish replaces Next there, so it runs once
        ' per arrival and loads the user's last-used case plan, department, fee earner, work type
        ' and partner.
        If pvWizard.SelectedIndex = 2 Then
            'Default last values in matter the first time.
            lueCasePlan.EditValue = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastCasePlan")
            lueDepartment.EditValue = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastDepartment")
            lueFeeEarner.EditValue = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastFeeEarner")
            lueWorkType.EditValue = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastWorkType")
            luePartner.EditValue = CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastPartner")

            'if there is  1 branch then set the only branch.
            If Globals.Branches.Count = 1 Then
                lueBranch.EditValue = Globals.Branches(0).Code
            End If

        End If

    End Sub


    ''' <summary>
    ''' Nothing is written unless every matter-page check passes. The first failing check shows its
    ''' message and takes focus.
    ''' </summary>
    Public Sub ClickFinish()
        ''if ValidateMatterDetails() Then this method is called,then the user provided values are validated 
        If ValidateMatterDetails() Then
            ''Create matter gets csll when clciked on Finsihed Button.
            CreateMatter()
        End If

    End Sub

    ''' <summary>
    ''' Asks a stored statement for a client code, using the typed text as the prefix. The code
    ''' comes back in an 8-character output parameter and error text in a 100-character one.
    ''' </summary>
    Public Sub CreateClientCode()
        Dim sResult As String = ""
        Dim sError As String = ""

        'Determine the highest file number for this client name
        Dim oRes As New System.Data.OleDb.OleDbParameter("@Result", sResult)
        oRes.Size = 8
        oRes.Direction = ParameterDirection.Output
        Dim oErr As New System.Data.OleDb.OleDbParameter("@Error", sError)
        oErr.Size = 100
        oErr.Direction = ParameterDirection.Output
        Try
            Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@ClientCodePrefix", txtClientCode.Text),
                                                                oRes, oErr}
            moKHD.ExecuteNonQuery(GetSQLStatement("WizFetchContactCode"), params, True)
            sResult = oRes.Value
            sError = oErr.Value
            ' Error text longer than one character, or a blank result, clears the box. Otherwise
            ' the code is shown in upper case.
            If sError.Length > 1 Then
                txtClientCode.Text = String.Empty
            ElseIf sResult.Trim.Length = 0 Then
                txtClientCode.Text = String.Empty
            Else
                txtClientCode.Text = sResult.ToUpper
            End If
            ' "0" marks success. Any other error text, including a single character, is shown to
            ' the user.
            If Not sError = "0" Then
                DisplayCriticalError(sError)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' On Finish of Wizard, create the appropriate records
    ''' and add fields to CaseMaster and relevant UDFS.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateMatter()
        Try
            ' Each default is written back only when it differs from the stored setting. The next
            ' ClickNext then preloads these values.
            FWDoEvents()

            'Write all the user defaults.
            If lueCasePlan.EditValue <> CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastCasePlan") Then CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastCasePlan", lueCasePlan.EditValue)
            If lueDepartment.EditValue <> CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastDepartment") Then CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastDepartment", lueDepartment.EditValue)
            If lueFeeEarner.EditValue <> CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastFeeEarner") Then CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastFeeEarner", lueFeeEarner.EditValue)
            If lueWorkType.EditValue <> CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastWorkType") Then CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastWorkType", lueWorkType.EditValue)
            If luePartner.EditValue <> CommonMethods.GetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastPartner") Then CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "CreateMatterLastPartner", luePartner.EditValue)

            'Add Case Details to the database.
            oXML = New Xml.XmlDocument

            Dim nodeData As Xml.XmlElement

            ' The root "data" element records the user. The client, matter, associates and udfs
            ' elements become its children, in that order.
            nodeData = oXML.CreateElement("data")
            nodeData.SetAttribute("user", CurrentUser.msCurrentHandler)
            oXML.AppendChild(nodeData)

            nodeData = oXML.CreateElement("client")
            nodeData.SetAttribute("code", oSelectedClient.Code)
            ' The newclient flag is "1" for a new client and "0" for an existing one.
            nodeData.SetAttribute("newclient", IIf(rbNewClient.IsChecked, "1", "0"))
            oXML.FirstChild.AppendChild(nodeData)

            ' Client columns are sent only for a new client. For an existing client the client
            ' element carries just the code and the flag.
            If rbNewClient.IsChecked Then
                ' Most values go out twice: once with no table attribute and once with table
                ' "client" under that table's own column name.
                AddXMLField("Code", oSelectedClient.Code)
                AddXMLField("CLCODE", oSelectedClient.Code, "client")
                AddXMLField("Name", txtClientName.Text)
                AddXMLField("CLNAME", txtClientName.Text, "client")
                AddXMLField("Salut", txtSalutation.Text)
                AddXMLField("RSINo", txtContactPPSNo.Text)
                AddXMLField("Address", txtAddress.Text)
                AddXMLField("Address", txtAddress.Text, "client")
                AddXMLField("Tel", txtTelephone.Text)
                AddXMLField("CLTEL", txtTelephone.Text, "client")
                AddXMLField("Fax", txtFax.Text)
                AddXMLField("CLFAX", txtFax.Text, "client")
                AddXMLField("CLMOBNO", txtMobile.Text, "client")
                AddXMLField("email", txtEmail.Text)
                AddXMLField("CLEMAIL", txtEmail.Text, "client")
                ''This is the Feeearner csode which is been selected in the combo box
                AddXMLField("FE", cmbClientFeeEarner.EditValue)
                AddXMLField("CLFNR", cmbClientFeeEarner.EditValue, "client")
                AddXMLField("SecondaryEmail", txtSecondaryEmail.Text)

                ' Approved is "1" when the checkbox is ticked and "0" otherwise.
                AddXMLField("Approved", IIf(chkIsMoneyLaundering.IsChecked, "1", "0"))
                AddXMLField("Client", "Y")
                AddXMLField("CompFrequency", "N")
            End If


            'Add Case Code information.
            nodeData = oXML.CreateElement("matter")
            ' The matter code is the client code, a slash and the padded matter number. Client
            ' "ABC" with number "0008" gives "ABC/0008".
            nodeData.SetAttribute("code", oSelectedClient.Code + "/" + teMatterNumber.EditValue)
            oXML.FirstChild.AppendChild(nodeData)

            ' These fields are appended to the matter element because it is now the root's last
            ' child.
            AddXMLField("Code", oSelectedClient.Code + "/" + teMatterNumber.EditValue)
            AddXMLField("ClientCode", oSelectedClient.Code)
            AddXMLField("Matter", teMatterNumber.EditValue)
            AddXMLField("CSCODE", oSelectedClient.Code + "/" + teMatterNumber.EditValue, "CaseMaster")
            AddXMLField("CSCLIENTCDE", oSelectedClient.Code, "CaseMaster")
            AddXMLField("Description", teDescription.EditValue)
            AddXMLField("CSDESC", teDescription.EditValue, "CaseMaster")
            AddXMLField("FECode", lueFeeEarner.EditValue)
            AddXMLField("Partner", luePartner.EditValue)
            AddXMLField("CSFNR", lueFeeEarner.EditValue, "CaseMaster")
            AddXMLField("Branch", lueBranch.EditValue)
            AddXMLField("User1", teUser1.EditValue)
            AddXMLField("User2", teUser2.EditValue)
            AddXMLField("User3", teUser3.EditValue)

            AddXMLField("CSWKTCODE", lueCasePlan.EditValue, "CaseMaster")
            AddXMLField("Dept", lueDepartment.EditValue)
            AddXMLField("WType", lueWorkType.EditValue)
            ''If the user enters no debt amount then 0.00 is used
            AddXMLField("OriginalDebt", IIf(String.IsNullOrEmpty(teDebtAmount.EditValue), "0.00", teDebtAmount.EditValue))

            ' The start time uses year-month-day digits followed by a 24-hour time, and the same
            ' text fills both started columns.
            Dim sStartedDate As String = Date.Now.ToString("yyyyMMdd HH:mm:ss")
            AddXMLField("Started", sStartedDate)
            AddXMLField("CSDATEENTERRED_DATE", sStartedDate, "CaseMaster")
            ' The matter is sent with CompFrequency "D", while a new client's own fields carry
            ' "N".
            AddXMLField("CompFrequency", "D")

            'Cycle through associates
            nodeData = oXML.CreateElement("associates")
            ' Each associate node goes under the associates element, because that element is the
            ' root's last child while the loop runs.
            oXML.FirstChild.AppendChild(nodeData)

            ' Each associate is sent with its name code and contact type.
            For Each oAssociate As CaseContactItem In lAssociates
                nodeData = oXML.CreateElement("associate")
                nodeData.SetAttribute("namecode", oAssociate.NameCode)
                nodeData.SetAttribute("contype", oAssociate.ConType)
                oXML.FirstChild.LastChild.AppendChild(nodeData)
            Next

            'Cycle through udfs
            nodeData = oXML.CreateElement("udfs")
            oXML.FirstChild.AppendChild(nodeData)

            For Each iudf As UserDefinedField In lUDFs
                nodeData = oXML.CreateElement("field")
                nodeData.SetAttribute("UDFFILE", iudf.FILEPREFIX)
                nodeData.SetAttribute("UDFNAME", iudf.FIELDNAME)
                ' These are the defaults written when a value is skipped: empty text, number "0"
                ' and an empty date.
                Dim sUDFtextvalue As String = String.Empty
                Dim sUDFnumericvalue As String = "0"
                Dim oUDFDatevalue As Object = ""

                'Functionality has selective logic to convert date to the days since the calendar base date (i.e. 1800 - 12 - 28)
                'This calculation was originally part of the ConvertDateForDB function and has simply been added as a step in this process.
                Select Case iudf.FieldType.Trim.ToLower

                    Case "text"
                        sUDFtextvalue = iudf.Value

                    Case "date"
                        Dim sUDFdatevalue As DateTime
                        ' A value that fails to parse leaves the DateTime at MinValue, so the
                        ' field falls through to the defaults.
                        DateTime.TryParse(iudf.Value, sUDFdatevalue)

                        If sUDFdatevalue = Date.MinValue Then
                            GoTo SkipWriteValue

                        Else
                            oUDFDatevalue = sUDFdatevalue.ToString("yyyyMMdd")
                            ' Stores the count of days since the base date as text. For example,
                            ' 1801-01-01 is 4 days after 1800-12-28, so "4" is written. A time
                            ' part would make the count fractional.
                            sUDFtextvalue = CStr(sUDFdatevalue.Subtract(New DateTime(1800, 12, 28)).TotalDays) 'This is the correct calculation to align with BS.
                            ' A date field carries the day count in both the text and the number
                            ' attribute, and the yyyyMMdd form in DateValue.
                            sUDFnumericvalue = sUDFtextvalue
                        End If

                    Case "numeric"

                        If String.IsNullOrEmpty(iudf.Value) Then
                            ' A blank numeric field is still sent, with NumberValue "0" and empty
                            ' text.
                            GoTo SkipWriteValue
                        Else
                            sUDFnumericvalue = iudf.Value
                            sUDFtextvalue = iudf.Value
                        End If

                    Case Else 'Default to text
                        sUDFtextvalue = iudf.Value

                End Select

' Reached both after the Select and by the GoTo jumps. Every UDF gets a node, and skipped ones
' carry only the defaults.
SkipWriteValue:
                nodeData.SetAttribute("DateValue", oUDFDatevalue)
                nodeData.SetAttribute("NumberValue", sUDFnumericvalue)
                nodeData.SetAttribute("TEXT1", sUDFtextvalue)
                oXML.FirstChild.LastChild.AppendChild(nodeData)
            Next


            ' The whole document goes out as one XML string parameter. The statement named
            ' "CreateNewMatterXML" does all the inserts.
            Dim oParams() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@XML", oXML.OuterXml)}
            moKHD.ExecuteNonQuery(GetSQLStatement("CreateNewMatterXML"), oParams, True)

            ' Both calls use the same matter code that was written into the XML.
            CallDummyCallToDocFolderTree(oSelectedClient.Code + "/" + teMatterNumber.EditValue)
            SetCurrentMatterAndFormFields(oSelectedClient.Code + "/" + teMatterNumber.EditValue)

            ' Reached only when the insert raised no exception. On an exception the wizard stays
            ' open.
            RedirecttoCaseDiary()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub RedirecttoCaseDiary()
        ' Applies the main window's current matter code rather than rebuilding it from the wizard
        ' fields, then makes the client/case view active.
        SetCurrentMatterAndFormFields(oMainWindow.moCurrentMatter.MatterCode)
        oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")

        CloseWizard()
    End Sub

    Public Sub CloseWizard()
        Me.Close()
    End Sub

    'Grid Events

    Private Sub LoadCasePlan()
        Try
            'Loads the UDF record according to the selected case user selects 
            lUDFs = UserDefinedField.GetCasePlanFields(lueCasePlan.EditValue)
            gvCasePlan.ItemsSource = lUDFs
            ' The Value column is made editable only when the plan has at least one field.
            If lUDFs.Count > 0 Then
                'If user clicks on the value column of the grid then it is enable
                gvCasePlan.Columns("Value").ReadOnly = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub EditUDF()

        ' Acts only when the focused row has a file prefix and exactly one row is selected.
        If gvCasePlan.GetFocusedRowCellValue("FILEPREFIX") IsNot Nothing AndAlso gvCasePlan.GetSelectedRowHandles IsNot Nothing AndAlso gvCasePlan.GetSelectedRowHandles.Length = 1 Then
            Dim iRow As Integer = gvCasePlan.GetSelectedRowHandles.First
            Dim sFileName As String = gvCasePlan.GetCellValue(iRow, "FILEPREFIX")
            Dim sFieldName As String = gvCasePlan.GetCellValue(iRow, "FIELDNAME")

            m_oMaintainOtherCaseDetail = New UdfFieldPrompt(sFileName, sFieldName, UdfFieldPrompt.MatterStatus.MatterDoesNotExist)
            m_oMaintainOtherCaseDetail.Owner = Window.GetWindow(Me)

            'Set the value - the prompt checks the field value to set the FIeldType will swap data types when 1st character of value is matched.
            Dim sValue As String = gvCasePlan.GetCellValue(iRow, "Value")
            ' Seeds the prompt with the current cell value, using the setter that matches the
            ' prompt's field type. A blank cell leaves the prompt empty.
            If Not String.IsNullOrEmpty(sValue) Then
                Select Case m_oMaintainOtherCaseDetail.FieldType
                    Case "NUMERIC"
                        m_oMaintainOtherCaseDetail.NumericValue = sValue
                    Case "DATE"
                        m_oMaintainOtherCaseDetail.DateValue = sValue
                    Case Else
                        m_oMaintainOtherCaseDetail.TextValue = sValue
                End Select
            End If

            m_oMaintainOtherCaseDetail.ShowDialog()
            If Not m_oMaintainOtherCaseDetail.Cancelled Then
                ' The row is a UserDefinedField, so setting Value raises PropertyChanged and
                ' refreshes the cell. A cancelled prompt leaves the value unchanged.
                gvCasePlan.GetRow(iRow).Value = m_oMaintainOtherCaseDetail.ValueAsString
            End If

            m_oMaintainOtherCaseDetail = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Sets the current row to where the ID value is equal to RowID
    ''' </summary>
    ''' <param name="RowID"></param>
    ''' <remarks></remarks>
    Public Sub SelectCaseAssociateRecord(ByVal RowID As String)
        ' Scans the visible rows for a NAMECODE equal to RowID. The loop index is used as the row
        ' handle, and when there is no match nothing changes.
        Dim iIndex As Integer = 0
        Dim bFound As Boolean = False
        If Not gvCaseAssociates.ItemsSource Is Nothing Then
            If gvCaseAssociates.VisibleRowCount <> 0 Then
                ' Exit For leaves iIndex on the matching row, and the selection and focus steps
                ' below rely on that.
                For iIndex = 0 To gvCaseAssociates.VisibleRowCount - 1
                    If gvCaseAssociates.GetCellValue(iIndex, "NAMECODE") = RowID Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = True Then
                    gvCaseAssociates.UnselectAll()
                    gvCaseAssociates.SelectItem(iIndex)
                    gvCaseAssociates.View.Focus()
                    gvCaseAssociates.View.FocusedRowHandle = iIndex
                End If
            End If
        End If
    End Sub

    Private Sub AddAssociate()
        ' The dialog opens with an empty matter code and a status saying the matter does not exist
        ' yet.
        Dim oDlg As CaseAssociatesDialog = New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterDoesNotExist)

        oDlg.Owner = Window.GetWindow(Me)

        Dim DResult As Boolean? = oDlg.ShowDialog()
        If DResult = True Then
            ' Every returned associate is appended as given, with no duplicate check.
            Dim lContacts As List(Of CaseContactItem) = oDlg.SelectedAssociates
            If Not lContacts Is Nothing Then
                For Each Cont As CaseContactItem In lContacts
                    lAssociates.Add(Cont)
                Next
            End If
        End If

        ' The grid rebinds even after a cancel, which leaves the list as it was.
        gvCaseAssociates.ItemsSource = Nothing
        gvCaseAssociates.ItemsSource = lAssociates

        oDlg = Nothing
    End Sub


    Private Sub DeleteAssociate()
        If Not gvCaseAssociates Is Nothing AndAlso Not gvCaseAssociates.SelectedItems Is Nothing Then
            If gvCaseAssociates.SelectedItems.Count > 0 Then
                Dim lButtons As New List(Of String)
                lButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                lButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                ' Asks for confirmation with Yes as button 1 and No as button 2. Only 1 deletes.
                Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("ConfirmDeleteMessage"), GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 2)

                If iResult = 1 Then
                    ' Items are removed from lAssociates while looping over the grid's selection,
                    ' which is a separate collection. The grid is rebound afterwards.
                    For Each oAssociate As CaseContactItem In gvCaseAssociates.SelectedItems
                        lAssociates.Remove(oAssociate)
                    Next

                    gvCaseAssociates.UnselectAll()
                    gvCaseAssociates.ItemsSource = Nothing
                    gvCaseAssociates.ItemsSource = lAssociates
                End If
            End If
        End If
    End Sub

#End Region

#Region "Validation Procedures"
    Private Function ValidateClientSelection() As Boolean
        Try
            If rbExistingClient.IsChecked Then
                ' An existing client needs exactly one selected row, so zero or several rows show
                ' an error.
                If gvClientList.SelectedItems.Count <> 1 Then
                    DisplayCriticalError(GetResourceString("DestinationClientCode", Globals.ClientLabel))
                    Return False
                End If

                oSelectedClient = gvClientList.SelectedItem

                ' A client flagged DisallowNewMatter is rejected, and its warning message is
                ' passed to the resource lookup.
                If oSelectedClient.DisallowNewMatter = True Then
                    DisplayCriticalError(GetResourceString("DisallowNewMatter", oSelectedClient.WarningMessage, "This client is in blacklist, hence new matter cannot be created."))
                    Return False
                End If
                teClientName.Text = oSelectedClient.Name

                ' Fills the matter number before the matter page opens. With LastMatter 7 this
                ' gives "8", padded.
                teMatterNumber_LostFocus(Nothing, Nothing)

                Return True
            ElseIf rbNewClient.IsChecked Then
                Return True
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' This is reached when neither radio is checked or an exception was logged, and it keeps
        ' the wizard on page 0.
        Return False
    End Function

    Private Function ValidateClientDetails() As Boolean

        ' Checks run in order: code, then name, then fee earner. Only the first failure is shown,
        ' and its control takes focus.
        If String.IsNullOrEmpty(txtClientCode.Text) Then
            DisplayCriticalError(GetResourceString("EnterClientCode", Globals.ClientLabel))
            txtClientCode.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(txtClientName.Text) Then
            DisplayCriticalError(GetResourceString("EnterName"))
            txtClientName.Focus()
            Return False
        ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
            DisplayCriticalError(GetResourceString("SelectFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel))
            cmbClientFeeEarner.Focus()
            Return False
        End If

        ' A fresh ContactInfo is built from the page fields. Its LastMatter is not set, but for a
        ' new client the matter number comes from the "1" branch instead.
        oSelectedClient = New ContactInfo
        oSelectedClient.Code = txtClientCode.Text
        oSelectedClient.Name = txtClientName.Text
        oSelectedClient.Salut = txtSalutation.Text
        oSelectedClient.PPSNo = txtContactPPSNo.Text
        oSelectedClient.Address = txtAddress.Text
        oSelectedClient.PhoneNo = txtTelephone.Text
        oSelectedClient.FaxNo = txtFax.Text
        oSelectedClient.MobileNo = txtMobile.Text
        oSelectedClient.email = txtEmail.Text
        oSelectedClient.FeeEarner = cmbClientFeeEarner.EditValue
        oSelectedClient.SecondaryEmail = txtSecondaryEmail.Text
        ' Approved becomes 1 when the checkbox is ticked and 0 otherwise.
        oSelectedClient.Approved = CInt(IIf(chkIsMoneyLaundering.IsChecked.Value = True, 1, 0))

        Return True
    End Function

    
    ''' <summary>
    ''' Validate that any required fields exist.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateMatterDetails() As Boolean
        ''If AutoNumberIfBlank is true and teMatterNumber is visible and empty.
        If AutoNumberIfBlank = True And teMatterNumber.Visibility = Windows.Visibility.Visible And String.IsNullOrEmpty(teMatterNumber.Text) Then
            DisplayCriticalError(GetResourceString("CorrectMatterCode", Globals.MatterLabel))
            teMatterNumber.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(teDescription.Text) Then
            DisplayCriticalError(GetResourceString("DescriptionMandatory"))
            teDescription.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(lueFeeEarner.EditValue) Then
            DisplayCriticalError(GetResourceString("FeeEearnerMandatory", KHCommonControls.SharedProc.FeeEarnerLabel))
            lueFeeEarner.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(lueDepartment.EditValue) Then
            DisplayCriticalError(GetResourceString("DepartmentMandatory"))
            lueDepartment.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(lueWorkType.EditValue) Then
            DisplayCriticalError(GetResourceString("WorkTypeMandaTory"))
            lueWorkType.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(lueCasePlan.EditValue) Then
            DisplayCriticalError(GetResourceString("CasePlanMandatory", Globals.CaseLabel))
            lueCasePlan.Focus()
            Return False
        ElseIf IsBranchMandatory = True And String.IsNullOrEmpty(lueBranch.EditValue) Then
            DisplayCriticalError(GetResourceString("BranchMandatory", Globals.BranchLabel))
            lueBranch.Focus()
            Return False
        ElseIf String.IsNullOrEmpty(luePartner.EditValue) Then
            DisplayCriticalError(GetResourceString("PartnerMandatory", Globals.PartnerLabel))
            luePartner.Focus()
            Return False
        End If
        Return True
    End Function

    Private Sub DisplayCriticalError(ByVal sBody As String, Optional ByVal sHeader As String = Nothing)
        ' An empty or Nothing body shows nothing. An empty or missing header falls back to the
        ' ErrorHeader resource.
        If sBody IsNot Nothing AndAlso sBody.Length > 0 Then
            If sHeader Is Nothing Then sHeader = GetResourceString("ErrorHeader")
            If sHeader.Length <= 0 Then sHeader = GetResourceString("ErrorHeader")

            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

            ShowMessage(Window.GetWindow(Me), sBody, sHeader, MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)

        End If

    End Sub

#End Region

#Region "Page Selection Event"

    Private Sub pvWizard_SelectionChanged(sender As Object, e As EventArgs)

        ' Page 0 disables the new-client page so that it can only be reached through Next with the
        ' new-client radio checked.
        If pvWizard.SelectedIndex = 0 Then
            'Disable the new client page.
            pviWizardNewClient.IsSelected = False
            pviWizardNewClient.IsEnabled = False
            pviWizardNewClient.Focusable = False
            btnPrevious.Visibility = Windows.Visibility.Collapsed
            pvWizard.SelectedItem = pviWizardSelectClient
        Else
            btnPrevious.Visibility = Windows.Visibility.Visible
        End If

        If pvWizard.SelectedIndex = 1 Then
            'Enable the new client page.
            pviWizardNewClient.IsSelected = True
            pviWizardNewClient.IsEnabled = True
            pviWizardNewClient.Focusable = True
            pvWizard.SelectedItem = pviWizardNewClient
        End If

        ' Only the matter page shows Finish instead of Next. Every other page keeps the matter
        ' page disabled, so Finish can never be clicked early.
        If pvWizard.SelectedIndex = 2 Then

            'Enable the new matter page.
            pviWizardNewMatter.IsSelected = True
            pviWizardNewMatter.IsEnabled = True
            pviWizardNewMatter.Focusable = True
            btnNext.Visibility = Windows.Visibility.Collapsed
            btnFinish.Visibility = Windows.Visibility.Visible
            pvWizard.SelectedItem = pviWizardNewMatter
        Else
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
            pviWizardNewMatter.IsSelected = False
            pviWizardNewMatter.IsEnabled = False
            pviWizardNewMatter.Focusable = False
        End If
    End Sub
#End Region

#Region "Data Functions"

    Private Sub FetchData_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            ' The handler code and the number 2000 are passed unchanged to ContactsForHandler. The
            ' lookup tables come back together as one DataSet in e.Result.
            lContacts = ContactInfo.ContactsForHandler(CurrentUser.msCurrentHandler, "", "", "", 2000)
            Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@LoginHandlerCode", CurrentUser.msCurrentHandler)}
            e.Result = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("WizFetchMatterWizardData"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Retrieve Options in the background.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FetchData_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            ' The contacts are bound before the dataset check, so the client grid fills even when
            ' the lookup query failed.
            gvClientList.ItemsSource = lContacts

            Dim ds As DataSet = e.Result

            ' With no dataset the handler returns early, leaving Next disabled and the loading
            ' panel shown.
            If ds Is Nothing Then Exit Sub

            ''If datasets has records 
            If ds.Tables.Count > 0 Then

                ''If Dataset retrives FeeEarnerList 
                If ds.Tables(1).Rows.Count > 0 Then
                    lueFeeEarner.ItemsSource = ds.Tables(1)
                    cmbClientFeeEarner.ItemsSource = ds.Tables(1)
                End If

                ''If Datset Retrieves Partnerlist
                If ds.Tables(2).Rows.Count > 0 Then
                    luePartner.ItemsSource = ds.Tables(2)
                End If

                ''If Dataset Retrieves Department List
                If ds.Tables(3).Rows.Count > 0 Then
                    lueDepartment.ItemsSource = ds.Tables(3)
                End If

                ''If Dataset Retrieves WorkType List
                If ds.Tables(4).Rows.Count > 0 Then
                    lueWorkType.ItemsSource = ds.Tables(4)
                End If

                ''If DataSet Retrieves Caseplan List 
                If ds.Tables(5).Rows.Count > 0 Then
                    lueCasePlan.ItemsSource = ds.Tables(5)
                End If

                ''If AutoIncreMentCLCode Config is set to Y then IsAutoNumberClient flag is set to Y
                If ds.Tables(6).Rows.Count > 0 Then
                    ' Column 3 of table 6 equal to "Y" turns on client auto-numbering and fetches
                    ' a code straight away.
                    If ds.Tables(6).Rows(0).Item(3).ToString = "Y" Then
                        IsAutoNumberClient = "Y"c
                        txtClientCode.IsEnabled = False
                        CreateClientCode()
                    End If
                End If

                ''Setting the Max Length of ClientCode and MatterNumber as per the config MaxCLCode and MaxMatNum.
                If ds.Tables(9).Rows.Count > 0 Then
                    ' With MaxCLCode 6, the mask becomes [a-zA-Z0-9 ]{0,6}, which accepts up to
                    ' six letters, digits or spaces.
                    MaxClientCodeLength = ds.Tables(9).Rows(0)("MaxCLCode")
                    txtClientCode.MaxLength = Convert.ToInt32(MaxClientCodeLength)
                    Dim sMaxClientCodeLength As String = "[a-zA-Z0-9 ]{0," & MaxClientCodeLength & "}"
                    txtClientCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                    txtClientCode.Mask = sMaxClientCodeLength
                End If

                If ds.Tables(10).Rows.Count > 0 Then
                    MaxMatterNumberLength = ds.Tables(10).Rows(0)("MaxMatNum")
                    teMatterNumber.MaxLength = CInt(MaxMatterNumberLength)
                    teMatterNumber.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                    teMatterNumber.Mask = "[a-zA-Z0-9 ]{0," & MaxMatterNumberLength & "}"
                End If

                ''If dataset has branches then bind it with cmbox
                If ds.Tables(11).Rows.Count > 0 Then
                    lueBranch.ItemsSource = ds.Tables(11)
                    ' The text from table 14 is converted to Boolean when assigned. This happens
                    ' only when table 11 has branch rows.
                    IsBranchMandatory = ds.Tables(14).Rows(0).Item(0).ToString

                    ''If a default branch is set for a user then it displays it
                    If ds.Tables(12).Rows.Count > 0 Then
                        lueBranch.EditValue = ds.Tables(12).Rows(0).Item("Branch").ToString.Trim
                    End If
                End If
            End If

            ' A return of 0 from ColumnSafeToUse is taken to mean the AutoNumberIfBlank column in
            ' table 16 can be read.
            If CommonMethods.ColumnSafeToUse(ds, "AutoNumberIfBlank", 16, 0) = 0 Then
                Dim sAutoNumberIfBlank As String = ds.Tables(16).Rows(0).Item("AutoNumberIfBlank").ToString
                If String.IsNullOrEmpty(sAutoNumberIfBlank) Then
                    AutoNumberIfBlank = False
                Else
                    AutoNumberIfBlank = Convert.ToBoolean(sAutoNumberIfBlank)
                End If
            End If

            btnNext.IsEnabled = True
            gvClientList.ShowLoadingPanel = False

            ''if NewCaseWizardDefaultClient Config is set to a Client then that needs to be selected in Client List
            Dim sWizardClient As String = GetConfigurationSetting("NewCaseWizardDefaultClient")

            If Not String.IsNullOrEmpty(sWizardClient) Then
                Dim iCont As Integer = 0
                ' Walks the bound contacts looking for the configured default client code. With no
                ' match the wizard stays on page 0.
                Do While iCont < gvClientList.ItemsSource.Count
                    Dim cont As ContactInfo = gvClientList.ItemsSource.Item(iCont)
                    If cont.Code = sWizardClient Then
                        gvClientList.UnselectAll()
                        gvClientList.SelectedItem = cont
                        teClientName.EditValue = cont.Name
                        ' Checking the radio raises ClearFields, which resets oSelectedClient.
                        ' That is why oSelectedClient is assigned after this line, and why
                        ' ClickNext then moves on to the matter page.
                        rbExistingClient.IsChecked = True
                        oSelectedClient = cont
                        ClickNext()
                        Exit Do
                    End If
                    iCont += 1
                Loop

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

    Private Sub SetMatterDescription()
        ' Joins the names of the selected associates with ", ". Two associates named A and B give
        ' "A, B". With no selection the description is cleared.
        If Not gvCaseAssociates Is Nothing AndAlso Not gvCaseAssociates.SelectedItems Is Nothing Then
            Dim sDescription As String = ""
            For Each oAssociate As CaseContactItem In gvCaseAssociates.SelectedItems
                If Not sDescription = "" Then sDescription += ", "
                sDescription += oAssociate.Name
            Next

            teDescription.EditValue = sDescription
        End If

    End Sub

    ''' <summary>
    ''' Adds a field element holding the column and the value, with a table attribute only when one
    ''' is given. The caller must already have appended the target element, because the field goes
    ''' under the root's last child.
    ''' </summary>
    Private Sub AddXMLField(ByVal sColumnName As String, ByVal sValue As String, Optional sTableName As String = "")
        Dim ndField As Xml.XmlElement

        ndField = oXML.CreateElement("field")

        If Not String.IsNullOrEmpty(sTableName) Then
            ndField.SetAttribute("table", sTableName)
        End If
        ndField.SetAttribute("column", sColumnName)
        ndField.SetAttribute("value", sValue)
        oXML.FirstChild.LastChild.AppendChild(ndField)
    End Sub

#Region "User Defined Fields"

    ''' <summary>
    ''' User Defined class to maintain all the UDF information.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class UserDefinedField
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' The backing value. GetCasePlanFields writes it directly so that loading raises no change
        ''' event.
        ''' </summary>
        Private Property sValue As String

        Public Property UDFCategory As String
        Public Property PROMPT As String
        Public Property FILEPREFIX As String
        Public Property FIELDNAME As String
        Public Property Category As String
        Public Property Value As String
            Get
                Return sValue
            End Get
            Set(value As String)
                ' PropertyChanged is raised only when the value really changes.
                If Not value = sValue Then
                    sValue = value
                    NotifyPropertyChanged("Value")
                End If
            End Set
        End Property
        Public Property SEQ As Integer
        Public Property RunningSeq As Integer
        Public Property UDFILE As String
        Public Property UDUVCODE As String
        Public Property UdfWkCode As String
        Public Property ValueType As String
        Public Property ValidationType As String
        Public Property FieldType As String

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Sub NotifyPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
        End Sub

        ''' <summary>
        ''' Returns an empty list when the query fails or its first table is not usable, so callers
        ''' always get a list.
        ''' </summary>
        Public Shared Function GetCasePlanFields(ByVal sCasePlan As String) As List(Of UserDefinedField)
            Dim retVal As New List(Of UserDefinedField)
            Try
                Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@CasePlan", sCasePlan)}

                Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("WizUDFActions"), params, True)

                If CommonMethods.DataSetSafeToUse(ds, 0) = 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim iudf As New UserDefinedField
                        iudf.UDFCategory = dr("UDFCategory")
                        iudf.PROMPT = dr("PROMPT")
                        iudf.FILEPREFIX = dr("FILEPREFIX")
                        iudf.FIELDNAME = dr("FIELDNAME")
                        iudf.Category = dr("Category")
                        iudf.sValue = dr("Value")
                        iudf.SEQ = dr("SEQ")
                        iudf.RunningSeq = dr("RunningSeq")
                        iudf.UDFILE = dr("UDFILE")
                        iudf.UDUVCODE = dr("UDUVCODE")
                        iudf.UdfWkCode = dr("UDWKCODE")
                        iudf.ValidationType = dr("ValidationType")

                        ' CreateMatter trims and lowercases this value to choose between the text,
                        ' date and numeric handling.
                        iudf.FieldType = dr("FieldType")

                        retVal.Add(iudf)
                    Next
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            Return retVal
        End Function
    End Class


#End Region


End Class
