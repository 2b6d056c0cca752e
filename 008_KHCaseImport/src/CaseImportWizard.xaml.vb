' Drives a six-page wizard that turns ticked rows of an Excel sheet into matters for an existing
' client or a newly saved one. MoveNext and MovePrevious move between the pages, and
' ValidateFields must pass for the current page before MoveNext advances. AfterLoad opens the
' database connection, and LoadClientInfo then fills the lookup lists and field definitions held
' in form-level tables. The sheet is read through OLE DB and its columns are renamed to letters.
' The user maps those letters to matter, associate or user-defined fields, and can save or load
' that mapping as an XML profile. On Finish, ImportCase saves a new client if needed, then
' ImportCaseProcess creates or looks up one matter per row, optionally adds a first step or a
' difference action, and writes each mapped value through SQL statements fetched by key from
' ResCode.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports DevExpress
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports KHCommonControls
Imports KHCommonControls.ucSilverStylePanel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports DevExpress.Xpf.Grid.LookUp

Partial Public Class CaseImportWizard
    Implements IDialog
    Implements IDisposable

#Region "Local Variable And Properties"
    'Local variable of client code
    Private gClientCode As String = String.Empty
    ''' <summary>
    ''' Holds the first-step action code read from a loaded profile until the case plan handler
    ''' reloads the first-step list and can select it. UnloadProfileData sets it back to Nothing.
    ''' </summary>
    Private FirstAction As String = String.Empty
    'Set IsAutoNumberClient to N by default
    Private IsAutoNumberClient As Char = "N"c
    ''' <summary>
    ''' Message text set by SelectProfileData when the loaded profile reports its file colour as
    ''' retired. MoveNext shows it on the error label when entering the defaults page, and an empty
    ''' string means nothing is shown.
    ''' </summary>
    Private _Retired As String = ""
    ''' <summary>
    ''' Second output of CreateMatter, overwritten each time a matter is created. After the import
    ''' loop, a non-empty value makes ImportCaseProcess show an information message, so it reflects
    ''' only the most recent matter.
    ''' </summary>
    Private _AssignedFECode As String = ""
    ''' <summary>
    ''' Excel column letter recorded by ValidateExcelDataProfileLoading when a value fails its type
    ''' check. It is passed into the message SelectProfileData shows after unloading the profile.
    ''' </summary>
    Private ErrorColumn As String = String.Empty

    'Dataset for importing case diary
    Private dtImportFormat As New DataTable()
    ''' <summary>
    ''' Import target tables copied from result table 14 of the load query and bound to cmbTables.
    ''' Its columns are added inside LoadClientInfo, so that method must run only once per instance.
    ''' </summary>
    Private dtTables As New DataTable()
    ''' <summary>
    ''' Copy of dtTables without the CaseAssociatesNames entry, bound to cmbDiffTables. The
    ''' difference-check table list therefore offers no associate table.
    ''' </summary>
    Private dtDiffTables As New DataTable()
    ''' <summary>
    ''' Field definitions whose table is "matters", each with Field, Description and Type. It feeds
    ''' the mapping field list, the update-existing lookup combo and the difference-field type
    ''' search in ImportCaseProcess.
    ''' </summary>
    Private dtMatterField As New DataTable()
    ''' <summary>
    ''' Field definitions whose table is CaseAssociatesNames, offered in cmbFields only when the
    ''' Case Associates table is chosen.
    ''' </summary>
    Private dtCaseAssociateField As New DataTable()
    ''' <summary>
    ''' User-defined field list. LoadClientInfo replaces it with result table 12 when that table has
    ''' rows; otherwise it stays an empty table with no columns.
    ''' </summary>
    Private dtUserDefinedField As New DataTable()
    Private dtAssociateType As New DataTable()
    ''' <summary>
    ''' Set by btnValidate_Click once matter codes have been looked up for the source rows. It is
    ''' cleared when the lookup field, the lookup column or the update option changes, and MoveNext
    ''' will not leave the mapping page with update-existing ticked while it is False.
    ''' </summary>
    Private bValidateMattersToUpdate As Boolean = False
    Private _LastMatterCreated As String
    ''' <summary>
    ''' Receives the matter code of each mapping row as ImportCaseProcess writes it, whether that
    ''' matter was created or found by lookup, so it ends as the final row's matter.
    ''' </summary>
    Public Property LastMatterCreated() As String
        Get
            Return _LastMatterCreated
        End Get
        Set(ByVal value As String)
            _LastMatterCreated = value
        End Set
    End Property

    Private _LoggedInUser As String

    ''' <summary>
    ''' Login code sent with the load query, the new contact insert and matter creation, so it needs
    ''' to be set before AfterLoad runs.
    ''' </summary>
    Public Property LoggedInUser() As String
        Get
            Return _LoggedInUser
        End Get
        Set(ByVal value As String)
            _LoggedInUser = value
        End Set
    End Property
    Private _Cancelled As Boolean

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
#Region "IDisposable"
    ''' <summary>
    ''' Guards Dispose so the connection close and table disposal run at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup runs only when called from Dispose(). Each table is disposed inside its
        ' own empty catch so one failure does not stop the rest, and the field is then set to
        ' Nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' Closes the connection that AfterLoad opened with DBCode.OpenDBConnection, which
                ' has stayed open for the wizard's whole life.
                DBCode.CloseDBConnection()
                If dtImportFormat IsNot Nothing Then
                    Try
                        dtImportFormat.Dispose()
                    Catch
                    End Try
                    dtImportFormat = Nothing
                End If
                If dtTables IsNot Nothing Then
                    Try
                        dtTables.Dispose()
                    Catch
                    End Try
                    dtTables = Nothing
                End If
                If dtDiffTables IsNot Nothing Then
                    Try
                        dtDiffTables.Dispose()
                    Catch
                    End Try
                    dtDiffTables = Nothing
                End If
                If dtMatterField IsNot Nothing Then
                    Try
                        dtMatterField.Dispose()
                    Catch
                    End Try
                    dtMatterField = Nothing
                End If
                If dtCaseAssociateField IsNot Nothing Then
                    Try
                        dtCaseAssociateField.Dispose()
                    Catch
                    End Try
                    dtCaseAssociateField = Nothing
                End If
                If dtUserDefinedField IsNot Nothing Then
                    Try
                        dtUserDefinedField.Dispose()
                    Catch
                    End Try
                    dtUserDefinedField = Nothing
                End If
                If dtAssociateType IsNot Nothing Then
                    Try
                        dtAssociateType.Dispose()
                    Catch
                    End Try
                    dtAssociateType = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region 'IDisposable

#End Region

#Region "Window Event Handlers"
    ''' <summary>
    ''' Logs on before InitializeComponent, but the controls are built either way. When the logon
    ''' fails the window closes straight away and the permission-dependent setup below is skipped.
    ''' </summary>
    Public Sub New()
        '-----------------------------------------------------------
        'Purpose: Constructor
        '-----------------------------------------------------------
        Dim bLoggedIn As Boolean = ComponentLogon.LogonHandler.LogonToEvlavel("DorreRa")
        InitializeComponent()
        If bLoggedIn = False Then
            Me.Close()
            Exit Sub
        End If
        'InitializeComponent() method must be called first to initialise components
        'We allow user to have access to import case without AUTHMATER priviledge
        If Globals.CanDoAMLApproval = False Then
            ' Without anti-money-laundering approval rights the approval checkbox on the new
            ' client page is locked, so SaveContact sends whatever value it already holds for
            ' @IsApproved.
            chkIsMoneyLaundering.IsEnabled = False
        End If
        'If user does not have access to NEWCLIENT
        'we should not allow them to have access to activity
        If Globals.CanDoNewClient = False Then
            ' Without new-client rights the existing-client option is forced and the new-client
            ' panel is collapsed, so MoveNext takes the existing-client branch from page 0 to the
            ' source page.
            rbExistingClient.IsChecked = True
            vbNewClient.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

#End Region



#Region "Wizard's Button"
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Calls the function to move to next screen
        '-----------------------------------------------------------
        MoveNext()
    End Sub

    ''' <summary>
    ''' Finish is disabled and the busy indicator set before the import. The window closes
    ''' afterwards whatever the outcome, because ImportCase logs its own errors instead of throwing
    ''' them.
    ''' </summary>
    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Imports the case data to matters and closes the wizard
        '-----------------------------------------------------------        
        'Disable Finsh button until user clicks on back button
        btnFinish.IsEnabled = False
        BusyOrNot.SetBusy()
        ImportCase()
        'End the action before closing the form
        Me.Close()

    End Sub

    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: calls the function to move to previous screen
        '-----------------------------------------------------------
        MovePrevious()
    End Sub

#End Region

#Region "Pageview changes and Validates "
    ''' <summary>
    ''' Page indexes are fixed: 0 choose client, 1 new client, 2 select source, 3 mapping, 4
    ''' defaults, 5 save profile. ValidateFields checks the current page first; only then does the
    ''' branch for that index move forward, enable the next tab and retitle the header.
    ''' </summary>
    Private Sub MoveNext()
        '-----------------------------------------------------------
        'Purpose: Performs validatation on inputs and 
        'navigates to next screen.
        '-----------------------------------------------------------
        If ValidateFields() = True Then 'saves information in existing or new client
            'reset the error label to empty
            lblError.Text = ""

            'Check for pageview selected index
            If pvWizard.SelectedIndex = 0 Then
                ' The new-client path goes to page 1. The existing-client path skips it, so the
                ' client code and profile list are loaded here instead of on leaving page 1.
                If rbNewClient.IsChecked Then
                    'Create New Client
                    pvWizard.SelectedIndex = 1
                    'Enable New Client tab
                    pviWizardNewClient.IsEnabled = True
                    pvWizard.Header = "New Client"
                Else
                    'Select source
                    pvWizard.SelectedIndex = 2
                    'Enable Select Source tab
                    pviWizardSelctSource.IsEnabled = True
                    'Change Header section of Form
                    pvWizard.Header = "Select Source"
                    ' SelectClientCode must run before FetchProfileList because the profile query
                    ' is filtered by gClientCode, which SaveProfile, CreateMatter and
                    ' btnValidate_Click also use later.
                    SelectClientCode()
                    FetchProfileList()
                End If
                'Make Previous Button Visible
                btnPrevious.Visibility = Windows.Visibility.Visible
            ElseIf pvWizard.SelectedIndex = 1 Then
                '------------------------------------------------------------------------
                'For New Client Option
                '------------------------------------------------------------------------
                pvWizard.SelectedIndex = 2
                pviWizardSelctSource.IsEnabled = True
                pvWizard.Header = "Select Source"
                ' Same loading as the existing-client path, but gClientCode now comes from the
                ' typed client code rather than the grid selection.
                SelectClientCode()
                FetchProfileList()
            ElseIf pvWizard.SelectedIndex = 2 Then
                '------------------------------------------------------------------------
                'For Source Selection
                '------------------------------------------------------------------------
                pvWizard.SelectedIndex = 3
                pviWizardMapping.IsEnabled = True
                pvWizard.Header = "Mapping"
            ElseIf pvWizard.SelectedIndex = 3 Then
                '------------------------------------------------------------------------
                'For Mapping
                '------------------------------------------------------------------------
                Dim bAddError As Boolean = False
                ' The update-existing checks and the create-new-action checks are independent.
                ' When both fail, the create-new-action message and focus win because they are
                ' assigned last.
                Dim AddErrorMsg As String = ""
                'Validate the conditons before proceed to next phase
                'If update existing matter checked, user have to validate data
                If chkUpdateExistingMatter.IsChecked = True Then
                    ' Matter codes must have been looked up by btnValidate_Click with the current
                    ' field and column. Changing either clears the flag and forces another
                    ' validation before this page can be left.
                    If bValidateMattersToUpdate = False Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_UpdateExisting_MustValidate_Msg"
                        btnValidate.Focus()
                    ElseIf String.IsNullOrEmpty(CStr(cmbCheckField.EditValue)) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_UpdateExisting_NeedField_Msg"
                        cmbCheckField.Focus()
                    ElseIf String.IsNullOrEmpty(txtLookupColumn.Text) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_UpdateExisting_NeedColumn_Msg"
                        txtLookupColumn.Focus()
                    End If
                End If
                'If create new action checked, user have to fill a lot fields
                If chkCreateNewAction.IsChecked = True Then
                    ' Each field of the difference action is required in turn: Excel column,
                    ' table, field, handler, then action code. Only the first empty one is
                    ' reported and focused.
                    If String.IsNullOrEmpty(txtDiffExcelColumn.Text) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_CheckDiff_NeedColumn_Msg"
                        txtDiffExcelColumn.Focus()
                    ElseIf String.IsNullOrEmpty(CStr(cmbDiffTables.EditValue)) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_CheckDiff_NeedTable_Msg"
                        cmbDiffTables.Focus()
                    ElseIf String.IsNullOrEmpty(CStr(cmbDiffFields.EditValue)) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_CheckDiff_NeedField_Msg"
                        cmbDiffFields.Focus()
                    ElseIf String.IsNullOrEmpty(CStr(lkActionHandler.EditValue)) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_CheckDiff_NeedHandler_Msg"
                        lkActionHandler.Focus()
                    ElseIf String.IsNullOrEmpty(txtActionCode.Text) Then
                        bAddError = True
                        AddErrorMsg = "CaseImport_CheckDiff_NeedAction_Msg"
                        txtActionCode.Focus()
                    End If
                End If
                'If these conditions passed then alert user
                If bAddError Then
                    ' The stored value is a resource key, resolved to display text only at this
                    ' point.
                    lblError.Text = ResCode.GetResourceString(AddErrorMsg)
                    Exit Sub
                End If
                'We pass validation so ok to go through
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Select Defaults"
                btnNext.Visibility = Windows.Visibility.Visible
                btnPrevious.Visibility = Windows.Visibility.Visible
                pviWizarSelectDefault.IsEnabled = True
                ' A retired-colour warning from a loaded profile is shown on arrival at the
                ' defaults page. It does not stop the user from moving on.
                If Not _Retired = "" Then
                    lblError.Text = _Retired
                End If
            ElseIf pvWizard.SelectedIndex = 4 Then
                '------------------------------------------------------------------------
                'For Select Default
                '------------------------------------------------------------------------
                pvWizard.SelectedIndex = 5
                pvWizard.Header = "Save Time"
                ' On the last page Next is replaced by Finish, which runs the import through
                ' btnFinish_Click.
                btnNext.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Visible
                pviWizardSaveTime.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps back one page without validating, disabling the tab being left so it can only be
    ''' reached again through MoveNext. Values entered on later pages are kept.
    ''' </summary>
    Private Sub MovePrevious()
        '-----------------------------------------------------------
        'Purpose: navigates to previous screen.
        '-----------------------------------------------------------
        If pvWizard.SelectedIndex = 5 Then
            '------------------------------------------------------------------------
            'For Save Time Profile
            '------------------------------------------------------------------------
            pvWizard.SelectedIndex = 4
            pvWizard.Header = "Save Defaults"
            ' Leaving the last page swaps Finish back for Next, reversing what MoveNext did on
            ' arrival.
            btnFinish.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Visible
            pviWizardSaveTime.IsEnabled = False
        ElseIf pvWizard.SelectedIndex = 4 Then
            '------------------------------------------------------------------------
            'For Select Default
            '------------------------------------------------------------------------
            pvWizard.SelectedIndex = 3
            pvWizard.Header = "Mapping"
            btnNext.Visibility = Windows.Visibility.Visible
            pviWizarSelectDefault.IsEnabled = False
        ElseIf pvWizard.SelectedIndex = 3 Then
            '------------------------------------------------------------------------
            'For Mapping
            '------------------------------------------------------------------------
            'Select source
            pvWizard.SelectedIndex = 2
            'Disable Mapping tab
            pviWizardMapping.IsEnabled = False
            'Change Header section of Form
            pvWizard.Header = "Select Source"
        ElseIf pvWizard.SelectedIndex = 2 Then

            '------------------------------------------------------------------------
            'For Create New Client
            '------------------------------------------------------------------------
            If rbNewClient.IsChecked Then
                'Create New Client
                pvWizard.SelectedIndex = 1
                'Disable Select Source tab
                pviWizardSelctSource.IsEnabled = False
                'Change Header section of Form
                pvWizard.Header = "New Client"
            Else
                'Select client
                pvWizard.SelectedIndex = 0
                'Disable Select Source tab
                pviWizardSelctSource.IsEnabled = False
                'Change Header section of Form
                pvWizard.Header = "Select Client"
                ' Previous is hidden on page 0 because there is no earlier page; MoveNext shows it
                ' again when leaving page 0.
                btnPrevious.Visibility = Windows.Visibility.Hidden
            End If
        ElseIf pvWizard.SelectedIndex = 1 Then

            '------------------------------------------------------------------------
            'For Select Client
            '------------------------------------------------------------------------
            pvWizard.SelectedIndex = 0
            'Disable Select Source tab
            pviWizardSelctSource.IsEnabled = False
            'Change Header section of Form
            pvWizard.Header = "Select Client"
            btnPrevious.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

#End Region

#Region "Validates fields in Wizard"
    ''' <summary>
    ''' Checks only the controls of the current page, writes the failing reason to lblError and
    ''' returns False. MoveNext clears the label only after a pass.
    ''' </summary>
    Function ValidateFields() As Boolean
        '-----------------------------------------------------------
        'Purpose: Performs validatation on inputs.
        '-----------------------------------------------------------
        Dim bValid As Boolean = True

        If pvWizard.SelectedIndex = 0 Then
            'This is the first page
            'Check if the radio button is selected
            If Not (rbExistingClient.IsChecked OrElse rbNewClient.IsChecked) Then
                bValid = False
                lblError.Text = "Select option "
            End If
            ' This requires the client grid to contain rows, not that a row is selected;
            ' SelectClientCode later reads the first selected item. The check applies to the
            ' new-client option as well.
            If gvClientList.VisibleRowCount <= 0 Then
                bValid = False
                lblError.Text = ResCode.GetResourceString("SelectClientToImport", Globals.ClientLabel, Globals.CaseLabel)
                lblError.Visibility = Windows.Visibility.Visible
            End If

        ElseIf pvWizard.SelectedIndex = 1 Then
            '------------------------------------------------------------------------
            'For New Client
            '------------------------------------------------------------------------
            If txtClientCode.Text = String.Empty Then
                txtClientCode.Focus()
                txtClientName.Focus()
            End If
            ' Code, name and fee earner are checked in that order, and only the first missing one
            ' is reported.
            If txtClientCode.Text = String.Empty Then
                bValid = False
                lblError.Text = "Please enter " + Globals.ClientLabel + " code"
            ElseIf txtClientName.Text = String.Empty Then
                bValid = False
                lblError.Text = "Please enter " + Globals.ClientLabel + " name"
            ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
                'No Client Fee earnwer has been selected
                bValid = False
                lblError.Text = "Please enter " + SharedProc.FeeEarnerLabel
            End If
        ElseIf pvWizard.SelectedIndex = 2 Then
            '------------------------------------------------------------------------
            'For Source Selection
            '------------------------------------------------------------------------
            'Excel File has been opened
            If txtFileName.Text = String.Empty Then
                bValid = False
                lblError.Text = "Select excel file to import"
            Else
                ' A file alone is not enough: at least one preview row must be ticked. This call
                ' also copies the ticked rows into the source preview that every later page works
                ' on.
                bValid = GetValidRowsFromExcelPreview()
                If bValid = False Then
                    lblError.Text = "Select valid rows to import"
                End If
            End If

        ElseIf pvWizard.SelectedIndex = 3 Then
            '------------------------------------------------------------------------
            'For Mapping
            '------------------------------------------------------------------------
            If txtMatterDescriptionFormula.Text = String.Empty Then
                ' The description formula must be present and at least one mapping row must exist
                ' before defaults can be chosen. ImportCaseProcess uses the formula for every new
                ' matter's description.
                lblError.Text = "Please enter a valid " + Globals.MatterLabel + " description formula"
                bValid = False
            ElseIf dxgDestination.VisibleRowCount < 1 Then
                lblError.Text = "Invalid excel file mapping"
                bValid = False
            End If
        ElseIf pvWizard.SelectedIndex = 4 Then
            '------------------------------------------------------------------------
            'For Select Default
            '------------------------------------------------------------------------
            '08/02/2017 - validate Fee Earner
            If cmbFeeEarner.EditValue Is Nothing Then
                'No Fee earnwer has been selected
                bValid = False
                ' Fee earner, partner, department, work type and case plan are required in that
                ' order. Secretary, branch, file colour and first step are optional, and
                ' CreateMatter sends empty strings for missing ones.
                lblError.Text = "Please select " + SharedProc.FeeEarnerLabel
                'validate Fee Earner: end
            ElseIf cmbPartner.EditValue Is Nothing Then
                'No Partner has been selected
                bValid = False
                lblError.Text = "Please select " + Globals.PartnerLabel

            ElseIf cmbDepartment.EditValue Is Nothing Then
                'No Department has been selected
                bValid = False
                lblError.Text = "Please select department"

            ElseIf cmbWorkType.EditValue Is Nothing Then
                'No worktype has been selected
                bValid = False
                lblError.Text = "Please select work type"

            ElseIf cmbCasePlan.EditValue Is Nothing Then
                'No Case plan has been selected
                bValid = False
                lblError.Text = "Please select " + Globals.CaseLabel + " plan"
            ElseIf Not cmbFirstStep.EditValue Is Nothing Then
                ' A handler is demanded only when a non-empty first step is chosen, because
                ' AddFirstStepForHandler reads the selected handler row for that step.
                If Not cmbFirstStep.EditValue.Equals("") Then
                    If cmbHandleFirstStep.EditValue Is Nothing Then
                        'No first step handler selected
                        bValid = False
                        lblError.Text = "Please select handler for first step"
                    End If
                End If
            End If
        ElseIf pvWizard.SelectedIndex = 5 Then
            ' A profile name is needed only when saving the profile is ticked, matching the
            ' condition SaveProfile checks before it writes.
            If chkSaveProfileCB.IsChecked = True Then
                If txtProfileName.Text = String.Empty Then
                    bValid = False
                    lblError.Text = "Please enter profile name"
                End If

            End If
        End If

        Return bValid
    End Function


#End Region

#Region "Data Loading"

    ''' <summary>
    ''' The connection opened here stays open until Dispose. The update-existing lookup combo shares
    ''' dtMatterField, which LoadClientInfo has just filled.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        DBCode.OpenDBConnection()
        LoadClientInfo()
        cmbCheckField.ItemsSource = dtMatterField
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Loads Client information
        '-----------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Runs one query keyed by the logged-in user that returns tables in fixed positions. They are:
    ''' 0 clients, 1 fee earners, 2 partners, 3 departments, 4 work types, 5 case plans, 6 branches,
    ''' 7 default branch, 8 secretaries, 9 file colours, 10 handlers, 11 associate types, 12
    ''' user-defined fields, 13 auto-number flag, 14 import tables, 15 field definitions, and
    ''' optionally 16, maximum client code length.
    ''' </summary>
    Public Sub LoadClientInfo()
        '-----------------------------------------------------------
        'Purpose: Loads Client information
        '-----------------------------------------------------------
        Dim ds As New DataSet
        Try
            'Add a parameters for a query
            Dim Params() As OleDb.OleDbParameter = _
                {
                    New OleDb.OleDbParameter("@LoginHandlerCode", LoggedInUser)
                }

            'Set text for Process
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("WizFetchCaseImportWizardData"), Params, True)

            ' Once any table exists, tables 1 to 15 are indexed directly. A result with fewer
            ' tables throws, the catch logs it, and every list after the missing one stays
            ' unbound.
            If ds.Tables.Count > 0 Then
                'Retrieve data from datables for clientfile information
                If ds.Tables(0).Rows.Count > 0 Then gvClientList.ItemsSource = ds.Tables(0)
                'Fill up Fee Earner Combobox
                If ds.Tables(1).Rows.Count > 0 Then
                    ' One fee earner list feeds both the matter default on page 4 and the new
                    ' client's fee earner on page 1.
                    cmbFeeEarner.ItemsSource = ds.Tables(1)
                    cmbClientFeeEarner.ItemsSource = ds.Tables(1)
                End If
                'Fill up Partner in matter table
                If ds.Tables(2).Rows.Count > 0 Then cmbPartner.ItemsSource = ds.Tables(2)
                'Fill up Department in matter table
                If ds.Tables(3).Rows.Count > 0 Then cmbDepartment.ItemsSource = ds.Tables(3)
                'Fill up work type in matter table
                If ds.Tables(4).Rows.Count > 0 Then cmbWorkType.ItemsSource = ds.Tables(4)
                'Fill up case plan in matter table
                If ds.Tables(5).Rows.Count > 0 Then cmbCasePlan.ItemsSource = ds.Tables(5)
                'Fill up branch in matter table
                If ds.Tables(6).Rows.Count > 0 Then
                    ' The default branch from table 7 is applied only when a branch list exists to
                    ' select it from.
                    cmbBranch.ItemsSource = ds.Tables(6)
                    If ds.Tables(7).Rows.Count > 0 Then cmbBranch.EditValue = ds.Tables(7).Rows(0)("branch").ToString.Trim
                End If
                'Fill up Secretary in matter table
                If ds.Tables(8).Rows.Count > 0 Then cmbSecretary.ItemsSource = ds.Tables(8)
                'Fill up FileColor in matter table
                If ds.Tables(9).Rows.Count > 0 Then
                    ' Two computed columns are added so the colour picker can show each entry: a
                    ' colour code string and the ARGB integer of the same colour.
                    ds.Tables(9).Columns.Add("BackgroundColour", Type.GetType("System.String"))
                    ds.Tables(9).Columns.Add("BackgroundColourInt", Type.GetType("System.Int32"))
                    Dim iRGBColour As Integer
                    Dim cFileColor As System.Drawing.Color

                    For Each drow In ds.Tables(9).Rows
                        ' A null stored colour becomes -1 before being passed, with the file
                        ' description, to Globals.GetColour.
                        If IsDBNull(drow.Item("RGBColour")) Then
                            iRGBColour = -1
                        Else
                            iRGBColour = drow.Item("RGBColour")
                        End If

                        cFileColor = Globals.GetColour(drow.item("FileDescription"), iRGBColour)
                        drow.item("BackgroundColour") = Globals.GetColourCode(cFileColor)


                        cFileColor = Globals.GetColour(drow.item("FileDescription"), iRGBColour)
                        drow.Item("BackgroundColourInt") = cFileColor.ToArgb
                    Next drow

                    cmbFileColor.ItemsSource = ds.Tables(9)
                End If
                'Fill up handler for in matter table
                If ds.Tables(10).Rows.Count > 0 Then
                    cmbHandleFirstStep.ItemsSource = ds.Tables(10)
                    lkActionHandler.ItemsSource = ds.Tables(10)
                End If
                'Fill up Associate type
                If ds.Tables(11).Rows.Count > 0 Then cmbAssociateType.ItemsSource = ds.Tables(11)
                'Fill up User Defined Fields
                If ds.Tables(12).Rows.Count > 0 Then dtUserDefinedField = ds.Tables(12)
                'Check for AutoNumber
                If ds.Tables(13).Rows.Count > 0 Then
                    ' With auto-numbering on, the client code box is locked and filled at once by
                    ' LoadClientCode, which uses whatever the box holds as its prefix.
                    If ds.Tables(13).Rows(0)("AutoNumber").ToString = "Y" Then
                        IsAutoNumberClient = "Y"c
                        txtClientCode.IsEnabled = False
                        LoadClientCode()
                    End If
                End If

                'Set the max length of the client code
                If ds.Tables.Count > 16 AndAlso Not ds.Tables(16).Rows Is Nothing AndAlso ds.Tables(16).Rows.Count > 0 Then
                    ' The maximum length drives a regular-expression mask of letters, digits and
                    ' spaces. For example, a stored 8 gives the mask [a-zA-Z0-9 ]{0,8}.
                    txtClientCode.MaxLength = CType(ds.Tables(16).Rows(0)("MaxClientCode").ToString, Integer)
                    Dim sMask As String = Chr(91) & "a-zA-Z0-9 " & Chr(93) & "{0," & txtClientCode.MaxLength.ToString & "}"

                    txtClientCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                    txtClientCode.Mask = sMask
                End If
                'Initialize datatable for Table mapping

                dtTables.Columns.Add("Table")
                ' These column additions are not guarded, so a second call on the same instance
                ' would fail on duplicate column names.
                dtTables.Columns.Add("Description")
                dtMatterField.Columns.Add("Field")
                dtMatterField.Columns.Add("Description")
                dtMatterField.Columns.Add("Type")
                dtCaseAssociateField.Columns.Add("Field")
                dtCaseAssociateField.Columns.Add("Description")
                dtCaseAssociateField.Columns.Add("Type")
                dtDiffTables.Columns.Add("Table")
                dtDiffTables.Columns.Add("Description")

                'Fill up table name case imports
                If CommonMethods.DataSetSafeToUse(ds, 14) = 0 Then
                    If CommonMethods.ColumnSafeToUse(ds, "Table", 14, 0) = 0 Then
                        For Each drow As DataRow In ds.Tables(14).Rows
                            dtTables.Rows.Add(drow("Table"), drow("Description"))
                        Next
                    End If
                End If
                'Fill up fields loaded from XML
                If CommonMethods.DataSetSafeToUse(ds, 15) = 0 Then
                    If CommonMethods.ColumnSafeToUse(ds, "RecordID", 15, 0) = 0 Then
                        For Each drow As DataRow In ds.Tables(15).Rows
                            ' Rows are split by their Table value using case-sensitive string
                            ' matching. Values other than matters and CaseAssociatesNames are
                            ' added to neither list.
                            Select Case drow("Table")
                                'Retrieve data fields in Matter table
                                Case "matters"
                                    dtMatterField.Rows.Add(drow("Field"), drow("Description"), drow("Type"))

                                Case "CaseAssociatesNames"
                                    'Retrieve data fields in CaseAssociate table. 
                                    dtCaseAssociateField.Rows.Add(drow("Field"), drow("Description"), drow("Type"))

                            End Select
                        Next
                    End If
                End If

                'Initialize the datatable for importing format
                dtImportFormat.Columns.Add("ExcelColumn")
                ' These columns define the mapping row layout that btnAdd_Click fills by position
                ' and that profiles store as XML: ExcelColumn, Table, Field, AssociateType,
                ' AssociateNo, Code and Type.
                dtImportFormat.Columns.Add("Table")
                dtImportFormat.Columns.Add("Field")
                dtImportFormat.Columns.Add("AssociateType")
                dtImportFormat.Columns.Add("AssociateNo")
                dtImportFormat.Columns.Add("Code")
                dtImportFormat.Columns.Add("Type")

                'Fill up tables in left destination
                cmbTables.ItemsSource = dtTables
                For Each drow In dtTables.Rows

                    ' Associates are left out of the difference tables;
                    ' cmbDiffTables_SelectedIndexChanged has field lists only for Matters and User
                    ' Defined.
                    If drow("Table") <> "CaseAssociatesNames" Then
                        dtDiffTables.Rows.Add(drow("Table"), drow("Description"))
                    End If

                Next

                'Fill up tables in left Difference table
                cmbDiffTables.ItemsSource = dtDiffTables
            End If

        Catch ex As Exception
            ' Any failure during loading is logged, and the wizard stays open with whatever was
            ' bound before the error.
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub
#End Region

#Region "Select Source"


#Region "Data Reading"
    ''' <summary>
    ''' Next is disabled while the file dialog and the read run, and is re-enabled afterwards even
    ''' when no file was chosen.
    ''' </summary>
    Private Sub btnSelectSource_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Opens excel document to process
        '-----------------------------------------------------------
        'Set busy to prevent any interaction 
        BusyOrNot.SetBusy()
        'Temporary Disable the next button
        'until the source has been selected
        btnNext.IsEnabled = False
        'Open Document
        OpenCaseDiaryDocument()
        btnNext.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Records the Excel processes already running in this Windows session, lets the user pick a
    ''' workbook and reads it. It then kills any Excel process in the session that was not in that
    ''' record, so instances the user had open beforehand are left alone.
    ''' </summary>
    Private Sub OpenCaseDiaryDocument()
        'Open Documents
        Dim ds As DataSet = Nothing
        Dim dicConnected As New Dictionary(Of Integer, System.Diagnostics.Process)
        Dim CurrentSessionID As Integer = Process.GetCurrentProcess().SessionId
        'Get all the prcess that are currently running for excel
        For Each dicProcess As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName("excel")
            'To only work with the curent session
            If dicProcess.SessionId = CurrentSessionID Then
                ' Keyed by process id so the later pass can test membership with ContainsKey.
                dicConnected.Add(dicProcess.Id, dicProcess)
            End If

        Next

        Dim d As New System.Windows.Forms.OpenFileDialog()
        d.DefaultExt = ".xls|.xlsx"
        d.Filter = "Excel documents (*.xls, *.xlsx)|*.xls;*.xlsx"
        d.Title = "Open " + Globals.CaseLabel + " Diary Spreadsheet"
        If d.ShowDialog Then
            ' An empty file name means nothing was picked, and the preview grid keeps its previous
            ' content.
            If d.FileName <> "" Then
                ' Only the bare name is shown; ReadDataFromExcel opens the full path held in
                ' tbFilepath.
                txtFileName.Text = d.SafeFileName
                tbFilepath.Text = d.FileName
                'This function reads data from excel can return a dataset of tables in sheets
                ds = ReadDataFromExcel()
                'Returns excel's sheets
                If ds.Tables.Count > 0 Then
                    ' Only the first table of the dataset is previewed. Its provider column names
                    ' are replaced by spreadsheet-style letters from ConvertBase10To26, so index 0
                    ' becomes A, 25 becomes Z and 26 becomes AA; mapping entries and formulas
                    ' refer to these letters.
                    If ds.Tables(0).Rows.Count > 0 Then
                        For iCount As Integer = 0 To ds.Tables(0).Columns.Count - 1
                            ds.Tables(0).Columns(iCount).ColumnName = ConvertBase10To26(iCount).ToUpper

                        Next
                        ' Checked marks the rows chosen for import, and MatterCode later receives
                        ' codes from btnValidate_Click. Every row starts unticked, and the first
                        ' column is made editable so ticks can be set.
                        ds.Tables(0).Columns.Add("Checked")
                        ds.Tables(0).Columns.Add("MatterCode")
                        For iCount As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            ds.Tables(0).Rows(iCount).Item("Checked") = False
                        Next
                        dxgExcelPreview.ItemsSource = ds.Tables(0)
                        dxgExcelPreview.Columns(0).ReadOnly = False
                    End If
                End If
            End If
        End If

        ' The second pass kills only the processes in this session that are missing from the
        ' record; failures to kill are ignored.
        For Each dicProcess As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName("excel")
            If dicProcess.SessionId = CurrentSessionID Then
                If Not dicConnected.ContainsKey(dicProcess.Id) Then
                    Try
                        dicProcess.Kill()
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        dicConnected = Nothing
    End Sub

    ''' <summary>
    ''' Opens the workbook through the ACE OLE DB provider. HDR=NO makes the first row read as data
    ''' with default column names, and IMEX=1 makes mixed columns come back as text. Each sheet
    ''' listed in the schema becomes one table named after the sheet.
    ''' </summary>
    Private Function ReadDataFromExcel() As DataSet
        '-----------------------------------------------------------
        'Purpose: Reads each sheets of excel as a dataset.
        '-----------------------------------------------------------
        'Set busy to prevent any interaction
        BusyOrNot.SetBusy()

        Dim ds As New DataSet
        Dim adapter As OleDb.OleDbDataAdapter = Nothing
        Dim schemaTable As DataTable = Nothing
        Dim hdr As String = "NO"
        Dim myConn As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + tbFilepath.Text + ";Extended Properties=""Excel 12.0 Xml;HDR=" + hdr + ";IMEX=1;""")
        Try
            myConn.Open()

            schemaTable = New DataTable()
            'Get all sheets from the excel reading
            schemaTable = myConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
            'Read each sheet in the excel
            If Not schemaTable Is Nothing OrElse schemaTable.Rows.Count > 0 Then

                ' A sheet that cannot be read is written to the console and skipped, so the
                ' returned dataset may hold fewer tables than the workbook has sheets.
                For i As Integer = 0 To schemaTable.Rows.Count - 1
                    Try
                        Dim sheet As String = schemaTable.Rows(i)("table_name").ToString()
                        adapter = New OleDb.OleDbDataAdapter("SELECT * FROM [" + sheet + "]", myConn)
                        adapter.Fill(ds, sheet)
                    Catch exex As DataException
                        Console.WriteLine(exex.Message)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next
            End If

            Try
                myConn.Close()
            Catch
            End Try

        Catch ex As OleDb.OleDbException
            Dim lstButtons As New List(Of String)
            lstButtons = New List(Of String)
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' An OLE DB error is reported as the file being in use and an
            ' InvalidOperationException as missing drivers. In both cases the method still returns
            ' the empty or partial dataset.
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileInUseException"), ResCode.GetResourceString("ImportCaseDiary", Globals.CaseLabel), IconType.Warning, lstButtons, Nothing, 1)
        Catch ex As InvalidOperationException
            Dim lstButtons As New List(Of String)
            lstButtons = New List(Of String)
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InstallDrivers"), ResCode.GetResourceString("ImportCaseDiary", Globals.CaseLabel), IconType.Warning, lstButtons, Nothing, 1)
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
        'Close the connection
        If Not myConn Is Nothing Then
            ' The connection, adapter and schema table are released here on every path, each
            ' inside its own empty catch. The adapter released is the last one created in the
            ' sheet loop.
            Try
                myConn.Close()
            Catch
            End Try
            Try
                myConn.Dispose()
            Catch
            End Try
            myConn = Nothing
        End If
        If Not adapter Is Nothing Then
            Try
                adapter.Dispose()
            Catch
            End Try
            adapter = Nothing
        End If
        If Not schemaTable Is Nothing Then
            Try
                schemaTable.Dispose()
            Catch
            End Try
            schemaTable = Nothing
        End If
        ' Callers always get a dataset, never Nothing; OpenCaseDiaryDocument checks its table
        ' count before using it.
        Return ds
    End Function

    ''' <summary>
    ''' Filters the preview to ticked rows and binds a copy of them to the source preview, hiding
    ''' the Checked column there. Ticks changed later on page 2 reach the source preview only when
    ''' this runs again on leaving that page. It returns False when nothing is ticked.
    ''' </summary>
    Public Function GetValidRowsFromExcelPreview() As Boolean
        '-----------------------------------------------------------
        'Purpose: Copies the checked rows to the source preview
        '-----------------------------------------------------------
        Dim bValid As Boolean = True
        'Get values from the excel preview
        Dim dt As New DataView(DirectCast(dxgExcelPreview.ItemsSource, DataTable))
        dt.RowFilter = "Checked = True"
        If dt.Count > 0 Then
            dxgSourcePreview.ItemsSource = dt.ToTable
            'Hide the Checked column
            dxgSourcePreview.Columns("Checked").Visible = False
        Else
            bValid = False
        End If
        Return bValid
    End Function
#End Region

#Region "Validates Format of Flies for Excel"
    ''' <summary>
    ''' Compares the selected value with the display strings Matters, Case Associates and User
    ''' Defined to choose the field list. Only Case Associates enables associate type and number,
    ''' and any other value leaves the field list empty.
    ''' </summary>
    Private Sub cmbTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbTables.SelectedIndexChanged
        cmbFields.ItemsSource = Nothing

        'Fill fields in field combobox
        If cmbTables.EditValue = "Matters" Then
            cmbFields.ItemsSource = dtMatterField
            txtAssociateNumber.IsEnabled = False
            cmbAssociateType.IsEnabled = False
        ElseIf cmbTables.EditValue = "Case Associates" Then
            cmbFields.ItemsSource = dtCaseAssociateField
            txtAssociateNumber.IsEnabled = True
            cmbAssociateType.IsEnabled = True

        ElseIf cmbTables.EditValue = "User Defined" Then
            cmbFields.ItemsSource = dtUserDefinedField
            txtAssociateNumber.IsEnabled = False
            cmbAssociateType.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only Matters and User Defined have field lists, matching dtDiffTables, which leaves out
    ''' associates.
    ''' </summary>
    Private Sub cmbDiffTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbDiffTables.SelectedIndexChanged
        cmbDiffFields.ItemsSource = Nothing

        'Fill fields in field combobox
        If cmbDiffTables.EditValue = "Matters" Then
            cmbDiffFields.ItemsSource = dtMatterField
        ElseIf cmbDiffTables.EditValue = "User Defined" Then
            cmbDiffFields.ItemsSource = dtUserDefinedField
        End If
    End Sub


    ''' <summary>
    ''' ValidateExcelData runs only when the entry itself is complete, because it reads the selected
    ''' field row. The new row is appended to the grid's current table when the grid has rows, so
    ''' rows loaded from a profile are kept.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Adds the mapping to the import definition
        '-----------------------------------------------------------
        If ValidateDefiniationAdd() = True AndAlso ValidateExcelData() = True Then
            lblError.Text = String.Empty
            If dxgDestination.VisibleRowCount > 0 Then
                dtImportFormat = DirectCast(dxgDestination.ItemsSource, DataTable)
            End If
            ' Type holds the field's data type text, such as text/50, which ValidateExcelData,
            ' ValidateExcelDataProfileLoading and UpdateMatterInformation parse later.
            Dim FieldType As String = DirectCast(cmbFields.SelectedItems(0), DataRowView).Item("Type").ToString
            ' Values follow dtImportFormat's column order. Table and Field store display text,
            ' while Code stores the field value that UpdateMatterInformation sends as the column
            ' name.
            dtImportFormat.Rows.Add(txtExcelColumn.Text, cmbTables.Text, cmbFields.Text, cmbAssociateType.EditValue, txtAssociateNumber.Text, cmbFields.EditValue, FieldType)
            dxgDestination.ItemsSource = dtImportFormat
            ClearData()
        End If
    End Sub

    ''' <summary>
    ''' Reports only the first missing entry from the first chain, but the associate check runs
    ''' afterwards anyway and can overwrite that message. Both operands of its condition are always
    ''' evaluated.
    ''' </summary>
    Function ValidateDefiniationAdd() As Boolean
        '-----------------------------------------------------------
        'Purpose: Performs validatation for selected field format
        '-----------------------------------------------------------
        Dim bValid As Boolean = True
        If txtExcelColumn.Text = String.Empty Then
            bValid = False
            lblError.Text = "Please enter valid Excel column name between A-Z."

        ElseIf cmbTables.EditValue Is Nothing Then
            bValid = False
            lblError.Text = "Please select tables name to be updated"

        ElseIf cmbFields.EditValue Is Nothing Then
            bValid = False
            lblError.Text = "Please select fields to be updated."
        End If

        If cmbTables.EditValue = "Case Associates" And (String.IsNullOrEmpty(cmbAssociateType.EditValue) Or String.IsNullOrEmpty(txtAssociateNumber.EditValue)) Then
            bValid = False
            lblError.Text = "Please select associate type and number"
        End If
        Return bValid
    End Function

    ''' <summary>
    ''' Resets the entry controls after a mapping is added, so the next mapping starts blank.
    ''' </summary>
    Private Sub ClearData()
        txtExcelColumn.Text = ""
        cmbTables.EditValue = ""
        cmbFields.EditValue = ""
        cmbAssociateType.EditValue = ""
        txtAssociateNumber.Text = ""
        cmbFields.EditValue = ""

    End Sub

#End Region

#Region "Procedure To Import Case Importing"
    ''' <summary>
    ''' For a new client, nothing is saved or imported unless SaveContact returns 1. The profile is
    ''' saved before any matter is created, so a failing import can still leave a saved profile
    ''' behind.
    ''' </summary>
    Private Sub ImportCase()
        Try
            If rbNewClient.IsChecked = True Then
                If SaveContact() = 1 Then
                    If chkSaveProfileCB.IsChecked Then
                        SaveProfile()
                    End If
                    ImportCaseProcess()
                End If
            Else
                If chkSaveProfileCB.IsChecked Then
                    SaveProfile()
                End If
                ImportCaseProcess()
            End If
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Serialises the grid's mapping table, with its schema, to an XML string. Renaming the table
    ''' to Profile matters because SelectProfileData reads this XML into a table of the same name.
    ''' </summary>
    Private Sub SaveProfile()
        '-----------------------------------------------------------
        'Purpose: Save Profile to be reused at later time
        '-----------------------------------------------------------
        If dxgDestination.VisibleRowCount > 0 AndAlso txtProfileName.Text <> String.Empty Then
            Dim ds As New DataTable
            ds = DirectCast(dxgDestination.ItemsSource, DataTable)
            ds.TableName = "Profile"
            Dim value As New StringWriter()
            ds.WriteXml(value, XmlWriteMode.WriteSchema)

            ' The publish flag is stored as P when ticked and N otherwise, the same codes
            ' CreateMatter receives.
            Dim sPublish As String = "N"
            If Not chkPublishMatters.IsChecked Is Nothing AndAlso chkPublishMatters.IsChecked Then
                sPublish = "P"
            End If

            Dim Params() As OleDb.OleDbParameter = _
                {
                    New OleDb.OleDbParameter("@ClientCode", gClientCode),
                    New OleDb.OleDbParameter("@ProfileName", txtProfileName.Text),
                    New OleDb.OleDbParameter("@DescriptionFormula", txtMatterDescriptionFormula.Text),
                    New OleDb.OleDbParameter("@XMLData", value.ToString),
                    New OleDb.OleDbParameter("@FeeEarner", If(cmbFeeEarner.EditValue Is Nothing, String.Empty, cmbFeeEarner.EditValue)),
                    New OleDb.OleDbParameter("@Partner", If(cmbPartner.EditValue Is Nothing, String.Empty, cmbPartner.EditValue)),
                    New OleDb.OleDbParameter("@Department", If(cmbDepartment.EditValue Is Nothing, String.Empty, cmbDepartment.EditValue)),
                    New OleDb.OleDbParameter("@WorkType", If(cmbWorkType.EditValue Is Nothing, String.Empty, cmbWorkType.EditValue)),
                    New OleDb.OleDbParameter("@CasePlan", If(cmbCasePlan.EditValue Is Nothing, String.Empty, cmbCasePlan.EditValue)),
                    New OleDb.OleDbParameter("@Secretary", If(cmbSecretary.EditValue Is Nothing, String.Empty, cmbSecretary.EditValue)),
                    New OleDb.OleDbParameter("@Branch", If(cmbBranch.EditValue Is Nothing, String.Empty, cmbBranch.EditValue)),
                    New OleDb.OleDbParameter("@FileColour", If(cmbFileColor.EditValue Is Nothing, String.Empty, cmbFileColor.EditValue)),
                    New OleDb.OleDbParameter("@Publish", If(sPublish Is Nothing, "N", sPublish)),
                    New OleDb.OleDbParameter("@FirstAction", If(cmbFirstStep.EditValue Is Nothing, String.Empty, cmbFirstStep.EditValue)),
                    New OleDb.OleDbParameter("@HandlerFor", If(cmbHandleFirstStep.EditValue Is Nothing, String.Empty, cmbHandleFirstStep.EditValue)),
                    New OleDb.OleDbParameter("@UpdateExistingMatter", chkUpdateExistingMatter.IsChecked()),
                    New OleDb.OleDbParameter("@UpdateExistingFieldLookup", If(cmbCheckField.EditValue Is Nothing, String.Empty, cmbCheckField.EditValue)),
                    New OleDb.OleDbParameter("@UpdateExistingExcelLookup", If(txtLookupColumn.EditValue Is Nothing, String.Empty, txtLookupColumn.EditValue)),
                    New OleDb.OleDbParameter("@CheckDiff", chkCreateNewAction.IsChecked()),
                    New OleDb.OleDbParameter("@CheckDiffColumn", If(txtDiffExcelColumn.EditValue Is Nothing, String.Empty, txtDiffExcelColumn.EditValue)),
                    New OleDb.OleDbParameter("@CheckDiffTable", If(cmbDiffTables.EditValue Is Nothing, String.Empty, cmbDiffTables.EditValue)),
                    New OleDb.OleDbParameter("@CheckDiffField", If(cmbDiffFields.EditValue Is Nothing, String.Empty, cmbDiffFields.EditValue)),
                    New OleDb.OleDbParameter("@CheckDiffHandler", If(lkActionHandler.EditValue Is Nothing, String.Empty, lkActionHandler.EditValue)),
                    New OleDb.OleDbParameter("@CheckDiffAction", If(txtActionCode.EditValue Is Nothing, String.Empty, txtActionCode.EditValue))
                }
            ' Every default, the update-existing settings and the difference-action settings are
            ' stored with the profile, so SelectProfileData can restore the whole wizard state
            ' from one row.
            Dim query As String = ResCode.GetSQLStatement("SaveAndUpdateCaseImportProfile")
            DBCode.moKHD.ExecuteNonQuery(query, Params, True)
        End If
    End Sub

    ''' <summary>
    ''' The profile name box is shown only while save-profile is ticked, matching the page 5 check
    ''' in ValidateFields.
    ''' </summary>
    Private Sub chkSaveProfile_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If chkSaveProfileCB.IsChecked = True Then
            txtProfileName.Visibility = Windows.Visibility.Visible
        Else
            txtProfileName.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' With load-all ticked an empty client code is sent in place of gClientCode. The combo is
    ''' rebound only when rows come back, so an empty result leaves the previous list in place.
    ''' </summary>
    Private Sub FetchProfileList()
        '-----------------------------------------------------------
        'Purpose: Retrieves list of Profiles for current Client.
        '-----------------------------------------------------------
        Dim dt As New DataTable
        Dim sClientCode As String = String.Empty
        If chkLoadAllProfileCB.IsChecked = True Then
            sClientCode = ""
        Else
            sClientCode = gClientCode
        End If
        Dim Params() As OleDb.OleDbParameter = _
            {
                New OleDb.OleDbParameter("@ClientCode", sClientCode)
            }
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchProfileListbyClientCode"), Params, True)
        If dt.Rows.Count > 0 Then
            cmbProfileName.ItemsSource = dt
        End If
    End Sub

    ''' <summary>
    ''' Restores one profile row into the default combos, the update and difference settings and the
    ''' mapping grid. It then checks the mapping against the ticked source rows and unloads
    ''' everything if any value fails its type.
    ''' </summary>
    Private Sub SelectProfileData()
        Dim dt As New DataTable
        Dim Params() As OleDb.OleDbParameter = _
            {
                New OleDb.OleDbParameter("@ProfileId", If(cmbProfileName.EditValue Is Nothing, String.Empty, cmbProfileName.EditValue))
            }
        ' An empty selection sends an empty profile id; when no row comes back, nothing on the
        ' form changes.
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchCaseImportProfileData"), Params, True)

        If dt.Rows.Count > 0 Then
            'Loads default values
            txtMatterDescriptionFormula.Text = CType(dt.Rows(0)("DescriptionFormula"), String)
            cmbFeeEarner.EditValue = dt.Rows(0)("FeeEarner")
            txtProfileName.Text = CType(dt.Rows(0)("ProfileName"), String)
            cmbPartner.EditValue = dt.Rows(0)("Partner")
            cmbDepartment.EditValue = dt.Rows(0)("Department")
            cmbWorkType.EditValue = dt.Rows(0)("WorkType")
            ' FirstAction is assigned before the case plan, so that when the first-step list is
            ' reloaded for that plan, cmbCasePlan_SelectedIndexChanged can reselect the stored
            ' step.
            FirstAction = CType(dt.Rows(0)("FirstAction"), String)
            cmbCasePlan.EditValue = dt.Rows(0)("CasePlan")
            cmbSecretary.EditValue = dt.Rows(0)("Secretary")
            cmbBranch.EditValue = dt.Rows(0)("Branch")
            cmbFileColor.EditValue = dt.Rows(0)("FileColour")
            If dt.Rows(0)("Retired").ToString() = "Y" Then
                _Retired = ResCode.GetResourceString("ActionStatusRetired", "file colour")
            End If
            ' Profiles store P for published, as SaveProfile writes it; any other value leaves the
            ' checkbox as it was.
            If Not dt.Rows(0)("Publish") Is Nothing AndAlso dt.Rows(0)("Publish") = "P" Then
                chkPublishMatters.IsChecked = True
            End If

            ' Loading a profile ticks save-profile and fills in its name, so Finish writes the
            ' profile back under that name unless the user changes it.
            chkSaveProfileCB.IsChecked = True
            cmbHandleFirstStep.EditValue = dt.Rows(0)("HandlerFor")

            'Load key fields for profiles
            If dt.Columns.Contains("UpdateExistingMatter") Then
                ' Each of these settings is read only when its column exists in the returned row;
                ' otherwise the control keeps its current value.
                If CBool(dt.Rows(0)("UpdateExistingMatter")) Then
                    chkUpdateExistingMatter.IsChecked = True
                Else
                    chkUpdateExistingMatter.IsChecked = False
                End If
            End If

            If dt.Columns.Contains("UpdateExistingFieldLookup") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("UpdateExistingFieldLookup")) Then
                    cmbCheckField.EditValue = dt.Rows(0)("UpdateExistingFieldLookup")
                Else
                    cmbCheckField.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("UpdateExistingExcelLookup") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("UpdateExistingExcelLookup")) Then
                    txtLookupColumn.EditValue = dt.Rows(0)("UpdateExistingExcelLookup")
                Else
                    txtLookupColumn.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("CheckDiff") Then
                ' Create-new-action is restored only when the profile has it set and
                ' update-existing, restored just above, is ticked; the update-existing checked
                ' handler is what enables it.
                If CBool(dt.Rows(0)("CheckDiff") And chkUpdateExistingMatter.IsChecked) Then
                    chkCreateNewAction.IsChecked = True
                Else
                    chkCreateNewAction.IsChecked = False
                End If
            End If

            If dt.Columns.Contains("CheckDiffColumn") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffColumn")) Then
                    txtDiffExcelColumn.EditValue = dt.Rows(0)("CheckDiffColumn")
                End If
            End If

            If dt.Columns.Contains("CheckDiffTable") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffTable")) Then
                    cmbDiffTables.EditValue = dt.Rows(0)("CheckDiffTable")
                Else
                    cmbDiffTables.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("CheckDiffField") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffField")) Then
                    cmbDiffFields.EditValue = dt.Rows(0)("CheckDiffField")
                Else
                    cmbDiffFields.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("CheckDiffHandler") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffHandler")) Then
                    lkActionHandler.EditValue = dt.Rows(0)("CheckDiffHandler")
                Else
                    lkActionHandler.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("CheckDiffAction") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffAction")) Then
                    txtActionCode.EditValue = dt.Rows(0)("CheckDiffAction")
                Else
                    txtActionCode.EditValue = String.Empty
                End If
            End If

            If dt.Columns.Contains("CheckDiffActionDesc") Then
                If Not String.IsNullOrEmpty(dt.Rows(0)("CheckDiffActionDesc")) Then
                    txtActionDesc.Text = dt.Rows(0)("CheckDiffActionDesc")
                Else
                    txtActionDesc.Text = String.Empty
                End If
            End If

            'Loads Field Values
            Dim ds As New DataTable
            ' A clone of dtImportFormat supplies the mapping columns, and naming it Profile lets
            ' ReadXml match the table SaveProfile wrote.
            ds = dtImportFormat.Clone()

            ds.TableName = "Profile"
            ds.Clear()
            'Read from xml
            Dim theReader As New StringReader(dt.Rows(0)("XmlData").ToString())
            ds.ReadXml(theReader)

            dxgDestination.ItemsSource = ds

            ' Validate if the profile data are correct with current report
            If Not ValidateExcelDataProfileLoading() Then
                UnloadProfileData()

                Dim listButtons As List(Of String) = New List(Of String)
                listButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Nothing, ResCode.GetResourceString("UnloadProfileError", ErrorColumn), ResCode.GetResourceString("ErrorHeader"), IconType.Exclamation, listButtons, Nothing, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the profile selection, every default, the mapping grid and the update and difference
    ''' settings. The update-existing and create-new-action checkboxes themselves are left as they
    ''' are.
    ''' </summary>
    Private Sub UnloadProfileData()
        cmbProfileName.EditValue = Nothing
        txtMatterDescriptionFormula.Text = ""
        cmbFeeEarner.EditValue = Nothing
        txtProfileName.Text = Nothing
        cmbPartner.EditValue = Nothing
        cmbDepartment.EditValue = Nothing
        cmbWorkType.EditValue = Nothing
        FirstAction = Nothing
        cmbCasePlan.EditValue = Nothing
        cmbSecretary.EditValue = Nothing
        cmbBranch.EditValue = Nothing
        cmbFileColor.EditValue = Nothing
        chkPublishMatters.IsChecked = False
        chkSaveProfileCB.IsChecked = False
        cmbHandleFirstStep.EditValue = Nothing

        dxgDestination.ItemsSource = Nothing

        cmbCheckField.EditValue = Nothing
        txtLookupColumn.EditValue = Nothing

        txtDiffExcelColumn.EditValue = Nothing
        cmbDiffTables.EditValue = Nothing
        cmbDiffFields.EditValue = Nothing
        lkActionHandler.EditValue = Nothing
        txtActionCode.EditValue = Nothing
        txtActionDesc.Text = Nothing
    End Sub

    ''' <summary>
    ''' For an existing client, the code comes from the first selected grid row, and if the grid is
    ''' empty gClientCode keeps its earlier value. For a new client it is the typed code, which
    ''' SaveContact inserts later.
    ''' </summary>
    Private Sub SelectClientCode()
        If rbExistingClient.IsChecked = True Then
            If gvClientList.VisibleRowCount > 0 Then
                Dim drv As DataRowView = DirectCast(gvClientList.SelectedItems(0), DataRowView)
                gClientCode = drv("Code").ToString
            End If
        Else
            gClientCode = txtClientCode.Text
        End If
    End Sub
    Private Sub cmbProfileName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Choosing a profile immediately overwrites the current settings and mapping through
        ' SelectProfileData.
        SelectProfileData()
    End Sub

    ''' <summary>
    ''' Walks the source preview rows in display order. For each row it finds or creates a matter,
    ''' then applies every mapping row to it. An exception anywhere ends the remaining rows and is
    ''' logged, leaving rows already processed written.
    ''' </summary>
    Private Sub ImportCaseProcess()
        '-----------------------------------------------------------
        'Purpose: Loops through source table
        'retrieve each row and create a case.
        '-----------------------------------------------------------
        Dim iSourceRows As Integer = 0
        Dim iDestinationRows As Integer = 0
        Dim sPublish As String = "N"

        Try
            iSourceRows = dxgSourcePreview.VisibleRowCount
            iDestinationRows = dxgDestination.VisibleRowCount
            If iSourceRows > 0 AndAlso iDestinationRows > 0 Then
                For iCount As Integer = 0 To iSourceRows - 1
                    'Retrieve each row from the preview
                    Dim sMatterCode As String = String.Empty
                    Dim bJustCreatedMatter As Boolean = False
                    Dim currentRow As DataRowView = DirectCast(dxgSourcePreview.GetRow(iCount), DataRowView)
                    ' Once the publish box is found ticked, sPublish stays P, so every row gets
                    ' the same flag.
                    If Not chkPublishMatters.IsChecked Is Nothing AndAlso chkPublishMatters.IsChecked Then
                        sPublish = "P"
                    End If
                    ' Check if this row need to be checked against existing matters
                    If Not chkUpdateExistingMatter.IsChecked Is Nothing AndAlso chkUpdateExistingMatter.IsChecked Then
                        sMatterCode = currentRow("MatterCode").ToString
                    End If

                    If sMatterCode = "" Then
                        ' The description is built from the formula; for example, A+C with A =
                        ' Smith and C = Lease gives "Smith, Lease".
                        sMatterCode = CreateMatter(GetDataFromExcelRows(currentRow, txtMatterDescriptionFormula.Text, "Description") _
                                                           , cmbFeeEarner.EditValue, cmbPartner.EditValue, cmbDepartment.EditValue, cmbWorkType.EditValue, cmbCasePlan.EditValue _
                                                           , cmbSecretary.EditValue, cmbBranch.EditValue, cmbFileColor.EditValue, sPublish _
                                                           , cmbFirstStep.EditValue, cmbHandleFirstStep.EditValue)
                        ' Remember that we just created this matter so FirstAction should not be added after updated matter datas
                        bJustCreatedMatter = True
                        ' A first step is added only for matters created in this pass, and only
                        ' when CreateMatter returned a code.
                        If Not String.IsNullOrEmpty(sMatterCode) Then
                            If Not cmbFirstStep.EditValue Is Nothing AndAlso Not cmbFirstStep.EditValue.Equals("") Then
                                AddFirstStepForHandler(sMatterCode)
                            End If
                        End If
                    End If

                    For iPreviewCount As Integer = 0 To iDestinationRows - 1
                        'Retrieve column from the preview
                        Dim currentPreviewRow As DataRowView = DirectCast(dxgDestination.GetRow(iPreviewCount), DataRowView)
                        Dim sColumnName As String = currentPreviewRow("ExcelColumn").ToString.Trim
                        Dim sTableName As String = currentPreviewRow("Table").ToString.Trim
                        Dim sColumnCode As String = currentPreviewRow("Code").ToString.Trim
                        Dim sAssociateType As String = currentPreviewRow("AssociateType").ToString.Trim
                        Dim sAssociateNo As String = currentPreviewRow("AssociateNo").ToString.Trim
                        Dim sFieldType As String = currentPreviewRow("Type").ToString.Trim

                        ' Each mapping reads its column in Address mode, so an entry naming
                        ' several columns would be joined with new lines. Single quotes are
                        ' doubled before the value is sent.
                        Dim sColumnValue As String = GetDataFromExcelRows(currentRow, sColumnName, "Address").Replace("'", "''")
                        ' Difference checks run only for matters found by lookup, not ones created
                        ' in this pass, and only for the mapping whose Excel column matches the
                        ' chosen difference column. The difference field's type comes from the
                        ' matter or user-defined field list.
                        If Not bJustCreatedMatter And chkCreateNewAction.IsChecked.GetValueOrDefault() And sColumnName = txtDiffExcelColumn.EditValue Then
                            Dim sDiffFieldType As String = String.Empty
                            If cmbDiffTables.EditValue = "Matters" Then
                                For Each dtRow As DataRow In dtMatterField.Rows
                                    If dtRow("Field") = cmbDiffFields.EditValue Then
                                        sDiffFieldType = dtRow("Type")
                                        Exit For
                                    End If
                                Next
                            ElseIf cmbDiffTables.EditValue = "User Defined" Then
                                For Each dtRow As DataRow In dtUserDefinedField.Rows
                                    If dtRow("Field") = cmbDiffFields.EditValue Then
                                        sDiffFieldType = dtRow("Type")
                                        Exit For
                                    End If
                                Next
                            End If
                            CheckDataForDiff(sMatterCode, sTableName, sColumnCode,
                                             cmbDiffTables.EditValue, cmbDiffFields.EditValue, sDiffFieldType, sColumnValue,
                                             txtActionCode.Text, lkActionHandler.EditValue)
                        End If


                        ' Every mapping is written, including the one compared above, so the
                        ' comparison runs before this update replaces the stored value.
                        UpdateMatterInformation(gClientCode, sMatterCode, sTableName, sColumnCode, sColumnValue, sAssociateType, sAssociateNo, sFieldType)
                        LastMatterCreated = sMatterCode
                    Next iPreviewCount
                Next iCount
            End If

            ' _AssignedFECode holds only what the last CreateMatter call returned; a non-empty
            ' value triggers a single information message after all rows are done.
            If _AssignedFECode <> "" Then
                Dim lstButtons As New List(Of String)
                lstButtons = New List(Of String)
                lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseImportEmptyFEMsg", Globals.CaseLabel), ResCode.GetResourceString("Caseimport", Globals.CaseLabel), IconType.Information, lstButtons, Nothing, 1)
            End If


        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Normalises the value by the mapping's type, then sends it with the matter, table, column and
    ''' associate details. Empty or whitespace values skip formatting but are still sent. The client
    ''' code sent is the gClientCode field.
    ''' </summary>
    Private Sub UpdateMatterInformation(ByVal ClientCode As Object, ByVal MatterCode As Object, ByVal TableName As Object, ByVal ColumnName As Object, ByVal FieldValue As Object, ByVal AssociateType As Object, ByVal AssociateNo As Object, ByVal FieldType As Object)
        '-----------------------------------------------------------
        'Purpose: Updates information (values) for the case.   
        '-----------------------------------------------------------
        'First validate the fieldtype
        If Not FieldValue.ToString.Trim.Length <= 0 Then
            'Format the Value into numeric with two decimal places if numeric
            If FieldType.ToString.ToLower.IndexOf("numeric") = 0 Then
                Try
                    ' Types whose text starts with numeric are parsed in currency style after
                    ' double quotes are removed. For example, $1,234.50 under a culture using $
                    ' becomes 1234.50.
                    FieldValue = Decimal.Parse(FieldValue.Replace("""", ""), NumberStyles.Currency).ToString


                Catch ex As Exception
                    '$€¥₹
                    Dim strRegex As String = "[$€¥₹]"
                    ' If that parse fails, the first symbol found among $, €, ¥ and ₹ is removed
                    ' wherever it occurs and the rest is parsed again, so €12 under a culture
                    ' using $ becomes 12. A failure in this second parse is not caught here and
                    ' ends the import through ImportCaseProcess's handler.
                    If Regex.Match(FieldValue, strRegex).Success Then
                        FieldValue = Decimal.Parse(FieldValue.Replace(Regex.Match(FieldValue, strRegex).Value, "")).ToString
                    End If
                End Try
            End If

            ' Date types become yyyyMMdd using the current culture's parsing; for example,
            ' 2021-03-05 becomes 20210305. An unparseable date is logged and sent unchanged.
            If FieldType.ToString.ToLower.IndexOf("date") = 0 Then
                Try
                    'Returns four digits for Year, two digits month, two digits for day.
                    FieldValue = Date.Parse(FieldValue).ToString("yyyyMMdd")
                Catch ex As Exception
                    Globals.RaiseLogHandledError(ex)
                End Try

            End If

        End If

        Dim oOLEParameters() As OleDb.OleDbParameter = _
                {
                     New OleDb.OleDbParameter("@ClientCode", gClientCode),
                        New OleDb.OleDbParameter("@MatterCode", MatterCode),
                        New OleDb.OleDbParameter("@TableName", TableName),
                        New OleDb.OleDbParameter("@ColumnName", ColumnName),
                        New OleDb.OleDbParameter("@FieldValue", FieldValue),
                        New OleDb.OleDbParameter("@AssociateType", AssociateType),
                        New OleDb.OleDbParameter("@AssociateNo", AssociateNo)
                }

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseImportUpdateData"), oOLEParameters, True)

    End Sub

    ''' <summary>
    ''' Only the new value's date formatting happens here. Comparison and action creation belong to
    ''' the CaseImportCheckDiff statement, which gets the mapped field, the difference field, the
    ''' action code and the handler. Errors are logged so the import continues.
    ''' </summary>
    Private Sub CheckDataForDiff(ByVal MatterCode As Object, ByVal CurTable As Object, ByVal CurField As Object, ByVal NewTable As Object, ByVal NewField As Object, ByVal NewFieldType As Object, ByVal NewValue As Object, ByVal ActionCode As Object, ByVal ActionHandler As Object)
        '-----------------------------------------------------------
        'Purpose: Checks the new value against the case and
        'creates an action when it differs.
        '-----------------------------------------------------------
        ' Format NewValue according to NewFieldType

        If NewFieldType.ToString.ToLower.IndexOf("date") = 0 Then
            Try
                'Returns four digits for Year, two digits month, two digits for day.
                NewValue = Date.Parse(NewValue).ToString("yyyyMMdd")
            Catch ex As Exception
                Globals.RaiseLogHandledError(ex)
            End Try

        End If

        'Check difference
        Try
            Dim oOLEParameters() As OleDb.OleDbParameter = _
                    {
                            New OleDb.OleDbParameter("@MatterCode", MatterCode),
                            New OleDb.OleDbParameter("@CurTable", CurTable),
                            New OleDb.OleDbParameter("@CurField", CurField),
                            New OleDb.OleDbParameter("@NewTable", NewTable),
                            New OleDb.OleDbParameter("@NewField", NewField),
                            New OleDb.OleDbParameter("@NewValue", NewValue),
                            New OleDb.OleDbParameter("@ActionCode", ActionCode),
                            New OleDb.OleDbParameter("@ActionHandler", ActionHandler)
                    }

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseImportCheckDiff"), oOLEParameters, True)
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one matter for gClientCode from the description and defaults, sending a missing
    ''' default as an empty string and a missing publish flag as N. The statement returns the new
    ''' matter code and a fee-earner result, which is stored in _AssignedFECode; ImportCaseProcess
    ''' skips the first step when the code is empty.
    ''' </summary>
    Function CreateMatter(ByVal MatterDescription As Object, ByVal FeeEarner As Object, ByVal Partner As Object, ByVal Department As Object, ByVal WorkType As Object, ByVal CasePlan As Object, ByVal Secretary As Object, ByVal Branch As Object, ByVal FileColour As Object, ByVal Publish As Object, ByVal FirstAction As Object, ByVal HandlerForFirstAction As Object) As String
        Dim strMatterCode As String = String.Empty

        ' Matters created by the import are flagged as OldMatter to differentiate them from other matters
        Dim oBatOut As New OleDb.OleDbParameter("@Result", "")
        Dim oBatOutFECode As New OleDb.OleDbParameter("@ResultFECode", "")
        Dim oOLEParameters() As OleDb.OleDbParameter = _
            {
                            New OleDb.OleDbParameter("@ClientCode", gClientCode),
                            New OleDb.OleDbParameter("@MatterDescription", MatterDescription),
                            New OleDb.OleDbParameter("@FeeEarner", If(FeeEarner Is Nothing, String.Empty, FeeEarner)),
                            New OleDb.OleDbParameter("@Partner", If(Partner Is Nothing, String.Empty, Partner)),
                            New OleDb.OleDbParameter("@Department", If(Department Is Nothing, String.Empty, Department)),
                            New OleDb.OleDbParameter("@WorkType", If(WorkType Is Nothing, String.Empty, WorkType)),
                            New OleDb.OleDbParameter("@CasePlan", If(CasePlan Is Nothing, String.Empty, CasePlan)),
                            New OleDb.OleDbParameter("@Secretary", If(Secretary Is Nothing, String.Empty, Secretary)),
                            New OleDb.OleDbParameter("@Branch", If(Branch Is Nothing, String.Empty, Branch)),
                            New OleDb.OleDbParameter("@FileColour", If(FileColour Is Nothing, String.Empty, FileColour)),
                            New OleDb.OleDbParameter("@Publish", If(Publish Is Nothing, "N", Publish)),
                            New OleDb.OleDbParameter("@FirstAction", If(FirstAction Is Nothing, String.Empty, FirstAction)),
                            New OleDb.OleDbParameter("@HandlerForFirstAction", If(HandlerForFirstAction Is Nothing, String.Empty, HandlerForFirstAction)),
                            New OleDb.OleDbParameter("@LoginCode", LoggedInUser),
                            New OleDb.OleDbParameter("@BillingMatter", "OldMatter"),
                            oBatOut,
                            oBatOutFECode
            }

        ' Output string parameters need a direction and size before execution; the matter code
        ' output is sized for up to 20 characters.
        oBatOut.Direction = ParameterDirection.Output
        oBatOut.Size = 20                           ' size of matter code
        oBatOutFECode.Direction = ParameterDirection.Output
        oBatOutFECode.Size = 8000
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseImportCreateMatter"), oOLEParameters, True)
        strMatterCode = oBatOut.Value
        _AssignedFECode = oBatOutFECode.Value
        Return strMatterCode
    End Function

    ''' <summary>
    ''' Maps a single letter A to Z onto the provider's default column names F1 to F26, so C gives
    ''' F3. Any other input, including AA, gives an empty string.
    ''' </summary>
    Function GetColumnName(ByVal ColumnName As Object) As String
        '----------------------------------------------------
        'Purpose: converts column letter A - Z and returns F1 - F26 
        '----------------------------------------------------
        Dim result As String = String.Empty
        Try
            Select Case ColumnName
                Case "A" : result = "F1"
                Case "B" : result = "F2"
                Case "C" : result = "F3"
                Case "D" : result = "F4"
                Case "E" : result = "F5"
                Case "F" : result = "F6"
                Case "G" : result = "F7"
                Case "H" : result = "F8"
                Case "I" : result = "F9"
                Case "J" : result = "F10"
                Case "K" : result = "F11"
                Case "L" : result = "F12"
                Case "M" : result = "F13"
                Case "N" : result = "F14"
                Case "O" : result = "F15"
                Case "P" : result = "F16"
                Case "Q" : result = "F17"
                Case "R" : result = "F18"
                Case "S" : result = "F19"
                Case "T" : result = "F20"
                Case "U" : result = "F21"
                Case "V" : result = "F22"
                Case "W" : result = "F23"
                Case "X" : result = "F24"
                Case "Y" : result = "F25"
                Case "Z" : result = "F26"
            End Select
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Splits the formula on + and appends the value of each token that names a column of the row.
    ''' Tokens are matched exactly as written, so spaces around + stop a match. Parts are joined by
    ''' a new line in Address mode and by a comma and space otherwise.
    ''' </summary>
    Function GetDataFromExcelRows(ByVal CurrentRows As DataRowView, ByVal Formula As String, ByVal DataType As String) As String
        'For the current row in the excel preview , concatenate the data as per the formula.

        '----------------------------------------------------
        'Purpose: Return concatened value of data
        '----------------------------------------------------
        Dim result As String = String.Empty
        Dim FieldStr As String = String.Empty
        Try
            If Formula <> String.Empty Then
                Dim str() As String = Formula.Split("+")
                Dim dt As DataTable
                ' The row's view is copied to a table only to test which column names exist.
                dt = CurrentRows.DataView.ToTable

                For i As Integer = 0 To str.Count - 1
                    FieldStr = str(i)
                    If FieldStr <> String.Empty AndAlso dt.Columns.Contains(FieldStr) Then
                        result += CurrentRows.Item(FieldStr).ToString
                        ' A separator follows every matched part except one from the last token.
                        ' A+B gives two parts joined once, while A+XX with no XX column leaves a
                        ' trailing separator.
                        If i <> str.Count - 1 Then
                            result += IIf(DataType = "Address", Environment.NewLine, ", ")
                        End If
                    End If
                Next i
            End If
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Loads the actions for the chosen case plan as first-step choices and reapplies FirstAction,
    ''' which a loaded profile sets. When the plan has no actions the list is cleared.
    ''' </summary>
    Private Sub cmbCasePlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dt As New DataTable
        Dim Params() As OleDb.OleDbParameter = _
            {
                    New OleDb.OleDbParameter("@ActionCode", If(cmbCasePlan.EditValue Is Nothing, String.Empty, cmbCasePlan.EditValue))
            }
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CASEDIARYFetchActionWorkTypebyActionCode"), Params, True)
        If dt.Rows.Count > 0 Then
            cmbFirstStep.ItemsSource = dt

            cmbFirstStep.EditValue = FirstAction
        Else
            cmbFirstStep.ItemsSource = Nothing
        End If
    End Sub


#End Region

#End Region

#Region "Save Time Profile"

    ''' <summary>
    ''' Leaving the client code box asks LoadClientCode for the next free code, using the typed text
    ''' as the prefix and replacing what was typed.
    ''' </summary>
    Private Sub txtClientCode_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadClientCode()
    End Sub

    ''' <summary>
    ''' Returns through two output parameters: a code of up to 8 characters and an error text of up
    ''' to 100. An error text longer than one character clears the box, an empty code also clears
    ''' it, and otherwise the code is shown upper-cased.
    ''' </summary>
    Public Sub LoadClientCode()
        '----------------------------------------------------
        'Purpose: This function will return the next available client code
        '----------------------------------------------------
        Dim result As String = ""
        Dim sError As String = ""

        Dim oBatOut As New OleDb.OleDbParameter("@Result", result)
        Dim oERROut As New OleDb.OleDbParameter("@Error", sError)
        Try
            Dim oOLEParameters() As OleDb.OleDbParameter = { _
                New OleDb.OleDbParameter("@ClientCodePrefix", txtClientCode.Text), _
                oBatOut, oERROut}

            oBatOut.Size = 8
            oBatOut.Direction = ParameterDirection.Output

            oERROut.Size = 100
            oERROut.Direction = ParameterDirection.Output

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizFetchContactCode"), oOLEParameters, True)

            result = CType(oBatOut.Value, String)
            sError = CType(oERROut.Value, String)

            ' An error value of 0 has length 1, so it reaches the code branch below and also skips
            ' the label update.
            If sError.Length > 1 Then
                'Error try to remove client code that has been entered except case number issue
                txtClientCode.Text = String.Empty

            ElseIf result.Trim.Length = 0 Then
                txtClientCode.Text = String.Empty
            Else
                txtClientCode.Text = result.ToUpper
            End If
            If Not sError = "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Text = sError
            End If

        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the new client from the page 1 fields and returns the statement's result code;
    ''' ImportCase continues only on 1. A result of 2 raises a message about the code: with
    ''' auto-numbering the user may accept the next code from LoadClientCode, otherwise they are
    ''' told to change it.
    ''' </summary>
    Public Function SaveContact() As Integer

        '-----------------------------------------------------------
        'Purpose: Save information in client file
        '-----------------------------------------------------------
        Dim result As Integer
        Dim oBatOut As New OleDb.OleDbParameter("@Result", result)
        'Create parameters for the Query use to insert the data in case table
        Dim oOLEParameters() As OleDb.OleDbParameter = _
           {
               New OleDb.OleDbParameter("@Code", txtClientCode.Text),
               New OleDb.OleDbParameter("@Name", txtClientName.Text),
               New OleDb.OleDbParameter("@Address", txtAddress.Text),
               New OleDb.OleDbParameter("@Salut", txtSalutation.Text),
               New OleDb.OleDbParameter("@Tel", txtTelephone.Text),
               New OleDb.OleDbParameter("@Mobile", txtMobile.Text),
               New OleDb.OleDbParameter("@Fax", txtFax.Text),
               New OleDb.OleDbParameter("@Email", txtEmail.Text),
               New OleDb.OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue)),
               New OleDb.OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked),
              New OleDb.OleDbParameter("@SecondaryEmail", ""),
               New OleDb.OleDbParameter("@RSINo", txtContactPPSNO.Text),
               New OleDb.OleDbParameter("@LoginCode", LoggedInUser),
               oBatOut
            }
        oBatOut.Size = 8
        oBatOut.Direction = ParameterDirection.Output
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizInsertNewContact"), oOLEParameters, True)
        ' The output is read as text and converted, so a non-numeric result throws, and
        ' ImportCase's handler logs it.
        Dim returnvalue As Integer = CInt(oBatOut.Value.ToString)
        If returnvalue = 2 Then
            If IsAutoNumberClient = "Y" Then
                'the contact code that is generated is already available so load the new client code
                Dim listButtons As List(Of String) = New List(Of String)
                listButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                listButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim x As Integer = Globals.ShowMessage(Nothing, ResCode.GetResourceString("ConfirmNextClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), IconType.Exclamation, listButtons, Nothing, 1)
                ' A value of 1 is the first button, Yes.
                If x = 1 Then
                    LoadClientCode()
                End If
            Else
                Dim listButtons As List(Of String) = New List(Of String)
                listButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Nothing, ResCode.GetResourceString("ChangeClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), IconType.Exclamation, listButtons, Nothing, 1)
            End If
        End If
        Return returnvalue
    End Function


#End Region

#Region "Common Functions , Clear/Change Selected Row process "
    ''' <summary>
    ''' Copies the selected mapping's values back into the entry controls and deletes the row, so
    ''' the user re-adds it with btnAdd_Click. The field combo receives the stored Code value.
    ''' </summary>
    Private Sub biChange_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        'Accepts data from preview to the import definition, copy 
        'Get Currently Selected Row
        Dim currentRow As DataRowView = DirectCast(dxgDestination.SelectedItems(0), DataRowView)
        'Load values in the source
        txtExcelColumn.Text = currentRow("ExcelColumn").ToString
        cmbTables.EditValue = currentRow("Table").ToString
        cmbFields.EditValue = currentRow("Code").ToString
        cmbAssociateType.EditValue = currentRow("AssociateType").ToString

        txtAssociateNumber.Text = currentRow("AssociateNo").ToString

        ' We would like to edit, let's delete current row
        DeleteCurrentRow()
    End Sub

    Private Sub biDelete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        'delete the row in the preview from the destination
        DeleteCurrentRow()
    End Sub

    ''' <summary>
    ''' Deletes the table row whose index equals the focused row handle, which matches the grid only
    ''' while its rows are shown in table order. Any error, such as an empty grid, is logged.
    ''' </summary>
    Private Sub DeleteCurrentRow()
        Try
            Dim dtDestination As New DataTable
            dtDestination = DirectCast(dxgDestination.ItemsSource, DataTable)
            dtDestination.Rows(dxgDestination.View.FocusedRowHandle).Delete()
            dxgDestination.ItemsSource = dtDestination
            dtDestination.Dispose()
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub

    Private Sub btnUnload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        UnloadProfileData()
    End Sub


    ''' <summary>
    ''' Ticks rows in the preview so that GetValidRowsFromExcelPreview copies them into the source
    ''' preview when page 2 is left.
    ''' </summary>
    Private Sub TagAll(ByVal oGridName As GridControl)
        '-----------------------------------------------------------
        'Purpose: Tag All checkbox to be checked
        '-----------------------------------------------------------
        Try
            If oGridName.VisibleRowCount > 0 Then
                Dim iCurrentRow As Integer = oGridName.View.FocusedRowHandle
                For iCount As Integer = 0 To oGridName.VisibleRowCount - 1
                    oGridName.SetCellValue(iCount, "Checked", True)
                Next
            End If
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the ticks so that GetValidRowsFromExcelPreview finds no rows and page 2 cannot be
    ''' left until some are ticked again.
    ''' </summary>
    Private Sub UnTagAll(ByVal oGridName As GridControl)
        '-----------------------------------------------------------
        'Purpose: UnTag All checkbox to be checked
        '-----------------------------------------------------------
        Try
            If oGridName.VisibleRowCount > 0 Then
                For iCount As Integer = 0 To oGridName.VisibleRowCount - 1
                    'Update value in the datatable
                    oGridName.SetCellValue(iCount, "Checked", False)
                Next
            End If
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try

    End Sub

    Private Sub dxgExcelPreviewTagAll_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        TagAll(dxgExcelPreview)
    End Sub

    Private Sub dxgExcelPreviewUnTagAll_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        UnTagAll(dxgExcelPreview)
    End Sub

    ''' <summary>
    ''' Toggling load-all reloads the profile list, switching between this client's profiles and all
    ''' profiles.
    ''' </summary>
    Private Sub chkLoadAllProfile_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        FetchProfileList()
    End Sub

    ''' <summary>
    ''' Shows the conversion error message naming the Excel column and the expected type;
    ''' ValidateExcelData calls it on a failed check.
    ''' </summary>
    Private Sub ShowConvertionError(ByVal ColumnToLookup As String, ByVal FieldType As String)
        Dim listButtons As List(Of String) = New List(Of String)
        listButtons = New List(Of String)
        listButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConvertionError", ColumnToLookup, FieldType), ResCode.GetResourceString("ErrorHeader"), IconType.Exclamation, listButtons, Nothing, 1)
    End Sub
#End Region

#Region "Original implementation, may want to delete"

    ''' <summary>
    ''' Checks the column being mapped against every source row, using the chosen field's Type text
    ''' split on / into a data type and a length; text/50 gives text and 50. A numeric or date value
    ''' that cannot be read shows an error and returns False.
    ''' </summary>
    Function ValidateExcelData() As Boolean
        '-----------------------------------------------------------
        'Purpose: Validates data, if text field value exceeds in 
        'length then truncate otherswise date field value conversion
        'Numeric value conversion as per the column definition
        '-----------------------------------------------------------
        Dim bValid As Boolean = True
        Dim sColumnName As String = txtExcelColumn.Text 'A - Z
        Dim stable As String = cmbTables.EditValue 'Matter, Casemaster etc..
        Dim sfields As String = cmbFields.EditValue
        Dim sFieldType As String = DirectCast(cmbFields.SelectedItems(0), DataRowView).Item("Type").ToString
        Dim columnval() As String = sFieldType.Split("/")
        Dim sDataType As String = columnval(0)
        ' The length defaults to 0 when Type has no / part.
        Dim sDataLength As String = 0
        If columnval.Length > 1 Then
            sDataLength = columnval(1)
        End If
        For icount As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1
            Dim sColumnToLookup As String = sColumnName
            Dim sColumnValue As String = String.Empty
            If Not dxgSourcePreview.GetCellValue(icount, sColumnToLookup) Is Nothing Then
                sColumnValue = dxgSourcePreview.GetCellValue(icount, sColumnToLookup).ToString
            End If
            If sColumnToLookup = String.Empty Then
                Dim currentRow As DataRowView = DirectCast(dxgSourcePreview.GetRow(icount), DataRowView)
                sColumnValue = GetDataFromExcelRows(currentRow, sColumnName, "Address")
            End If
            If sColumnValue.Trim.Length <> 0 Then
                'Format the Value into numeric with two decimal places if numeric
                Try
                    If sDataType.ToLower.IndexOf("numeric") = 0 Then
                        Try
                            Decimal.Parse(sColumnValue.Replace("""", ""), NumberStyles.Currency)
                        Catch ex As Exception
                            Dim strRegex As String = "[$€¥₹]"
                            ' A value containing one of these currency symbols is accepted without
                            ' a second parse; only when none is present does the row fail.
                            If Regex.Match(sColumnValue, strRegex).Success Then
                                sColumnValue = sColumnValue.Replace(Regex.Match(sColumnValue, strRegex).Value, "")
                            Else
                                bValid = False
                                ShowConvertionError(sColumnName, sDataType)
                                Exit For
                            End If

                        End Try
                    ElseIf sDataType.ToLower.IndexOf("date") = 0 Then
                        DateTime.Parse(sColumnValue)
                    Else
                        Convert.ToString(sColumnValue)
                    End If
                Catch ex As Exception
                    ShowConvertionError(sColumnName, sDataType)
                    bValid = False
                    Exit For
                End Try

                Try
                    ' Text longer than the field length selects and focuses the row and warns
                    ' about truncation, then stops checking further rows. For example, 60
                    ' characters against text/50 triggers it. This warning leaves the result True,
                    ' so the mapping is still added.
                    If sDataType.ToLower.IndexOf("text") = 0 AndAlso sColumnValue.Length > sDataLength Then
                        dxgSourcePreview.SelectItem(icount)
                        dxgSourcePreview.View.Focus()
                        dxgSourcePreview.View.FocusedRowHandle = icount
                        Dim listButtons As List(Of String) = New List(Of String)
                        listButtons = New List(Of String)
                        listButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TruncatedError", sColumnName, cmbFields.EditValue, sDataLength), ResCode.GetResourceString("Warning"), IconType.Warning, listButtons, Nothing, 1)
                        Exit For
                    End If
                Catch ex As Exception
                    Globals.RaiseLogHandledError(ex)
                End Try
            End If
        Next icount
        Return bValid
    End Function
#End Region

#Region "Final Save Time Profiling - IsChecked Function"

    ''' <summary>
    ''' Reads the first selected first-step action row and handler row and inserts that action for
    ''' the new matter. It passes the action's status, category, process type, description,
    ''' priority, highlight, milestone type and flag, plus the handler's code and team.
    ''' ValidateFields requires a handler whenever a first step is chosen.
    ''' </summary>
    Private Sub AddFirstStepForHandler(ByVal CaseCode As String)
        Dim drvAction As DataRowView = DirectCast(cmbFirstStep.SelectedItems(0), DataRowView)
        Dim drvTeam As DataRowView = DirectCast(cmbHandleFirstStep.SelectedItems(0), DataRowView)

        Dim oBatOut As New OleDb.OleDbParameter("@RESULT", "")
        oBatOut.Size = 20
        oBatOut.Direction = ParameterDirection.Output

        Dim oOLEParameters() As OleDb.OleDbParameter = _
                {
                            New OleDb.OleDbParameter("@CASECODE", CaseCode),
                            New OleDb.OleDbParameter("@ActionCode", Convert.ToString(drvAction("ACTIONCODE"))),
                            New OleDb.OleDbParameter("@ACTIONSTATUS", Convert.ToString(drvAction("STATUS"))),
                            New OleDb.OleDbParameter("@ACTIONTYPE", Convert.ToString(drvAction("ACTIONCATEGORY"))),
                            New OleDb.OleDbParameter("@PROCESSTYPE", Convert.ToString(drvAction("PROCESSTYPE"))),
                            New OleDb.OleDbParameter("@TEXT1", Convert.ToString(drvAction("DESCRIPTION"))),
                            New OleDb.OleDbParameter("@TEXT2", DBNull.Value),
                            New OleDb.OleDbParameter("@PRIORITY", Convert.ToString(drvAction("PRIORITY"))),
                            New OleDb.OleDbParameter("@HIGHLIGHTED", Convert.ToString(drvAction("HIGHLIGHTED"))),
                            New OleDb.OleDbParameter("@MILESTEONETYPE", Convert.ToString(drvAction("MILESTONETYPE"))),
                            New OleDb.OleDbParameter("@FNCODE", cmbHandleFirstStep.EditValue),
                            New OleDb.OleDbParameter("@TEAMCODE", Convert.ToString(drvTeam("Team"))),
                            New OleDb.OleDbParameter("@FLAG", drvAction("Flag")),
                            oBatOut
                }

        DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryInsertAction"), oOLEParameters, True)

    End Sub

#End Region

    Private Sub btnClearBranch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing the branch makes CreateMatter send an empty branch for every new matter.
        cmbBranch.EditValue = ""
    End Sub
    ''' <summary>
    ''' Unticking update-existing also unticks and locks create-new-action, and clears looked-up
    ''' matter codes through ResetRows, so earlier lookups do not carry into ImportCaseProcess.
    ''' </summary>
    Private Sub chkUpdateExistingMatter_Checked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUpdateExistingMatter.Checked, chkUpdateExistingMatter.Unchecked
        If chkUpdateExistingMatter.IsChecked Then
            spUpdateExistingMatter.Visibility = Windows.Visibility.Visible
            chkCreateNewAction.IsEnabled = True
        Else
            spUpdateExistingMatter.Visibility = Windows.Visibility.Collapsed
            chkCreateNewAction.IsChecked = False
            chkCreateNewAction.IsEnabled = False
            ResetRows()
        End If
    End Sub
    Private Sub chkCreateNewAction_Checked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCreateNewAction.Checked, chkCreateNewAction.Unchecked
        ' The difference-action panel is shown only while the option is ticked; MoveNext validates
        ' its fields only then.
        If chkCreateNewAction.IsChecked Then
            spCreateNewAction.Visibility = Windows.Visibility.Visible
        Else
            spCreateNewAction.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnValidate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If chkUpdateExistingMatter.IsChecked Then
            spRemark.Visibility = Windows.Visibility.Visible
        Else
            spRemark.Visibility = Windows.Visibility.Collapsed
        End If
        Dim oBatOut As String = String.Empty
        If dxgSourcePreview.VisibleRowCount > 0 Then
            If Not (cmbCheckField.EditValue Is Nothing Or txtLookupColumn.Text = String.Empty) Then
                lblError.Text = String.Empty
                For iRows As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1
                    Dim oBatResult As New OleDb.OleDbParameter("@MatterCode", "")
                    Dim currentRow As DataRowView = DirectCast(dxgSourcePreview.GetRow(iRows), DataRowView)
                    Dim oSelectParamaters() As OleDb.OleDbParameter = _
                {
                        New OleDb.OleDbParameter("@CASECODE", gClientCode),
                        New OleDb.OleDbParameter("@FieldLookup", cmbCheckField.EditValue),
                        New OleDb.OleDbParameter("@ValueLookup", GetDataFromExcelRows(currentRow, txtLookupColumn.Text, "Description")),
                        oBatResult
                }
                    oBatResult.Direction = ParameterDirection.Output
                    oBatResult.Size = 20

                    DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseValidateRecords"), oSelectParamaters, True)
                    ' An empty result leaves MatterCode empty, so ImportCaseProcess creates a new
                    ' matter for that row.
                    oBatOut = oBatResult.Value.ToString
                    dxgSourcePreview.SetCellValue(iRows, "MatterCode", oBatOut)
                    dxgSourcePreview.RefreshRow(iRows)
                Next
                bValidateMattersToUpdate = True
            Else
                lblError.Text = ResCode.GetResourceString("FieldsRequired")
                spRemark.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            lblError.Text = ResCode.GetResourceString("NoRowsToValidate")
        End If
    End Sub

    ''' <summary>
    ''' Clears the validation flag, puts a single space in each row's MatterCode and hides the
    ''' remark panel.
    ''' </summary>
    Private Sub ResetRows()
        '-----------------------------------------------------------
        'Purpose: Reset validated rows
        '-----------------------------------------------------------
        bValidateMattersToUpdate = False
        For iRows As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1
            dxgSourcePreview.SetCellValue(iRows, "MatterCode", " ")
            dxgSourcePreview.RefreshRow(iRows)
        Next
        spRemark.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Applies the same checks as ValidateExcelData, but to every loaded mapping row, taking type
    ''' and length from each row's Type text. A failure records the column in ErrorColumn and ends
    ''' only the inner row loop, so checking goes on with the next mapping and ErrorColumn ends as
    ''' the last failing column.
    ''' </summary>
    Function ValidateExcelDataProfileLoading() As Boolean
        '-----------------------------------------------------------
        'Purpose: Validates data from profile loading, if text field value exceeds in 
        'length then truncate otherswise date field value conversion
        'Numeric value conversion as per the column definition
        '-----------------------------------------------------------
        Dim bValid As Boolean = True
        For icount1 As Integer = 0 To dxgDestination.VisibleRowCount - 1
            Dim sColumnName As String = dxgDestination.GetCellValue(icount1, "ExcelColumn").ToString 'A - Z
            Dim stable As String = dxgDestination.GetCellValue(icount1, "Table").ToString 'Matter, Casemaster etc..
            Dim sfields As String = dxgDestination.GetCellValue(icount1, "Code").ToString
            Dim columnval() As String = dxgDestination.GetCellValue(icount1, "Type").ToString.Split("/")
            Dim sDataType As String = columnval(0)
            Dim sDataLength As String = 0
            If columnval.Length > 1 Then
                sDataLength = columnval(1)
            End If

            For icount As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1
                Dim sColumnToLookup As String = sColumnName
                Dim sColumnValue As String = String.Empty
                If Not dxgSourcePreview.GetCellValue(icount, sColumnToLookup) Is Nothing Then
                    sColumnValue = dxgSourcePreview.GetCellValue(icount, sColumnToLookup).ToString
                End If
                If sColumnToLookup = String.Empty Then
                    Dim currentRow As DataRowView = DirectCast(dxgSourcePreview.GetRow(icount), DataRowView)
                    sColumnValue = GetDataFromExcelRows(currentRow, sColumnName, "Address")
                End If
                If sColumnValue.Trim.Length <> 0 Then
                    'Format the Value into numeric with two decimal places if numeric
                    Try
                        If sDataType.ToLower.IndexOf("numeric") = 0 Then
                            Try
                                Decimal.Parse(sColumnValue.Replace("""", ""), NumberStyles.Currency)
                            Catch ex As Exception
                                Dim strRegex As String = "[$€¥₹]"
                                ' With no currency symbol the value fails, but the loop carries on
                                ' with the remaining rows of this mapping.
                                If Regex.Match(sColumnValue, strRegex).Success Then
                                    sColumnValue = sColumnValue.Replace(Regex.Match(sColumnValue, strRegex).Value, "")
                                Else
                                    bValid = False
                                    ErrorColumn = sColumnName
                                End If
                            End Try
                        ElseIf sDataType.ToLower.IndexOf("date") = 0 Then
                            DateTime.Parse(sColumnValue)
                        Else
                            Convert.ToString(sColumnValue)
                        End If
                    Catch ex As Exception
                        bValid = False
                        ErrorColumn = sColumnName
                        Exit For
                    End Try

                    Try
                        ' Text longer than the stored length warns once per mapping and moves on
                        ' to the next mapping without failing the load.
                        If sDataType.ToLower.IndexOf("text") = 0 AndAlso sColumnValue.Length > sDataLength Then
                            dxgSourcePreview.SelectItem(icount)
                            dxgSourcePreview.View.Focus()

                            dxgSourcePreview.View.FocusedRowHandle = icount

                            Dim listButtons As List(Of String) = New List(Of String)
                            listButtons = New List(Of String)
                            listButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TruncatedError", sColumnName, sfields, sDataLength), ResCode.GetResourceString("Warning"), IconType.Warning, listButtons, Nothing, 1)
                            Exit For
                        End If
                    Catch ex As Exception
                        Globals.RaiseLogHandledError(ex)
                    End Try
                End If
            Next icount
        Next icount1
        Return bValid
    End Function

    ''' <summary>
    ''' Any click on the client grid selects the existing-client option.
    ''' </summary>
    Private Sub dxggvClientList_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dxggvClientList.PreviewMouseDown
        rbExistingClient.IsChecked = True
    End Sub

    ''' <summary>
    ''' Turns a zero-based column index into lowercase spreadsheet letters, which the caller
    ''' upper-cases. Each step takes the remainder mod 26 as the next letter to the left, subtracts
    ''' it, divides by 26 and subtracts 1. So 0 gives a, 25 gives z, 26 gives aa, and 27 gives b
    ''' then a, making ab. A negative input returns an empty string.
    ''' </summary>
    Function ConvertBase10To26(num As Integer)
        '-----------------------------------------------------------
        'Purpose: value A - Z; AA - FF; AAA - FFF 
        '-----------------------------------------------------------
        Dim returnvalue As String = ""
        Dim n As Integer

        While (num > -1)
            n = num Mod 26
            returnvalue = Convert.ToChar(n + 97) & returnvalue
            num = (num - n) / 26 - 1
        End While

        Return returnvalue
    End Function



    ''' <summary>
    ''' Opens the action search as an owned dialog. On confirmation the chosen code and description
    ''' are read from frmActionSearch through its type name, not the instance, and fill the
    ''' difference-action fields.
    ''' </summary>
    Private Sub btnActionCode_Click(sender As Object, e As RoutedEventArgs)
        '-----------------------------------------------------------
        'Purpose: Call Action selection
        '-----------------------------------------------------------
        Try
            'call action selection form
            Dim frmSearch As New frmActionSearch("")
            frmSearch.Owner = Window.GetWindow(Me)
            If frmSearch.ShowDialog() = True Then
                'show new action code if select
                txtActionCode.Text = frmActionSearch.code
                txtActionDesc.Text = frmActionSearch.Description
            End If
        Catch ex As Exception
            Globals.RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing the lookup field or column discards earlier matter lookups, so MoveNext requires
    ''' validating again.
    ''' </summary>
    Private Sub cmbCheckField_EditValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbCheckField.EditValueChanged
        bValidateMattersToUpdate = False
    End Sub

    Private Sub txtLookupColumn_EditValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtLookupColumn.EditValueChanged
        bValidateMattersToUpdate = False
    End Sub
End Class
